Partial Class pnl_SimpleText
    Inherits System.Windows.Forms.Control

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()

        Me.ResumeLayout(False)
    End Sub

End Class
