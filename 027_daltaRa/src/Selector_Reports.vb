''' <summary>
''' The list of the workflow run reports (System > Records > Workflow Reports). It belongs to the
''' records' work; until that is written it says so when opened.
''' </summary>
Public Class Selector_Reports
    Inherits System.Windows.Forms.Form

    Public Sub LoadForm(ByVal owner As Form)
        Throw New NotImplementedException("Selector_Reports.LoadForm")
    End Sub

End Class
