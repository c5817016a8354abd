Partial Public Class Plunger

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Plunger
        '
        Me.ResumeLayout(False)

    End Sub

End Class
