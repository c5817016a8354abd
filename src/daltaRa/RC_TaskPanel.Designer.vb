Partial Class RC_TaskPanel

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()

        SuspendLayout()
        ResumeLayout(False)
    End Sub

End Class
