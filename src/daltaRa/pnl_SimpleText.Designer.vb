Partial Class pnl_SimpleText
    Inherits System.Windows.Forms.Control

    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    Private components As System.ComponentModel.IContainer

#Region " Component Designer generated code "
    ' initialise the control
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()


        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
