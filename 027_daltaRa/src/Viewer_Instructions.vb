''' <summary>
''' Shows an instruction document (System > Service > Instructions, the installation guide). It
''' belongs to the service pages' work; until that is written it says so when opened.
''' </summary>
Public Class Viewer_Instructions
    Inherits System.Windows.Forms.Form

    Public Sub LoadForm(ByVal owner As Form, ByVal instructionName As String)
        Throw New NotImplementedException("Viewer_Instructions.LoadForm")
    End Sub

End Class
