''' <summary>
''' The Options menu of the page header (settings, user accounts). It belongs to the header's
''' work; until that is written it says so when opened.
''' </summary>
Public Class Menu_Settings
    Inherits System.Windows.Forms.Form

    Public Sub Loadform(ByVal sender As Object)
        Throw New NotImplementedException("Menu_Settings.Loadform")
    End Sub

End Class
