Partial Class pnl_SimplePanel
    Inherits System.Windows.Forms.Control

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        SuspendLayout()
        ResumeLayout(False)

    End Sub
End Class
