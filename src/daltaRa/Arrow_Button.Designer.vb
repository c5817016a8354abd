Partial Class Arrow_Button
    Inherits System.Windows.Forms.Control

    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Timer_Click As System.Windows.Forms.Timer

    'Required by the Windows Form Designer
    'Do not modify the following code
    'using the Windows Form Designer
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer_Click = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
