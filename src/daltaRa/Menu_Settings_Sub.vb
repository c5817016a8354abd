''' <summary>
''' The sub-menu of the Options menu. It belongs to the header's work.
''' </summary>
Public Class Menu_Settings_Sub
    Inherits System.Windows.Forms.Form
End Class
