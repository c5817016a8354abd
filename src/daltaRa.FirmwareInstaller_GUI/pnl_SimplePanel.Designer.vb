Partial Class pnl_SimplePanel
    Inherits Control

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'pnlMainPanel
        '

        Me.ResumeLayout(False)

    End Sub
End Class
