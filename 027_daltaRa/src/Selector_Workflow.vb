''' <summary>
''' The list of the workflows in the database, to open one for editing or running, or to save the
''' workflow being edited under a name (Workflow > Open and Run, the editor's Save As). It belongs
''' to the workflow editor's work; until that is written it says so when opened.
''' </summary>
Public Class Selector_Workflow
    Inherits System.Windows.Forms.Form

    Public Sub LoadForm(ByVal owner As Form, ByVal display As Declarations.ListDisplay, Optional ByVal data As Object = Nothing)
        Throw New NotImplementedException("Selector_Workflow.LoadForm")
    End Sub

End Class
