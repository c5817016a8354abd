Partial Class Foot
    Inherits System.Windows.Forms.Control

    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' foot
        ' 
        ResumeLayout(False)

    End Sub

End Class
