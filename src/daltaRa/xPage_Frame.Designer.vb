Partial Public Class xPage_Frame

    ''' <summary>
    ''' Class Initialize
    ''' </summary>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'xPage_Frame
        '
        Me.ResumeLayout(False)

    End Sub

End Class
