''' <summary>
''' The notes of a task in the workflow editor. It belongs to the workflow editor's work; until
''' that is written it says so when opened.
''' </summary>
Public Class Note
    Inherits System.Windows.Forms.Form

    Public Sub LoadForm(ByVal owner As Form, ByVal task As Object)
        Throw New NotImplementedException("Note.LoadForm")
    End Sub

End Class
