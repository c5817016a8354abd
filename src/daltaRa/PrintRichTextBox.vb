''' <summary>
''' Print preview of a rich text box (the workflow summary's Print). It belongs to the workflow
''' editor's work; until that is written it says so when called.
''' </summary>
Public Module PrintRichTextBox

    Public Sub rtfPrintPreview(ByVal rtf As RichTextBox, ByVal header As String, ByVal footer As String)
        Throw New NotImplementedException("PrintRichTextBox.rtfPrintPreview")
    End Sub

End Module
