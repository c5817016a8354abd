Partial Class but_ArrowButtonX

    Friend WithEvents Timer1 As System.Windows.Forms.Timer   'For Button Flashing
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Timer As System.Windows.Forms.Timer

    '### IMPORTANT NOTE ###
    '### IMPORTANT NOTE: The Initialize Component Procedure should not be altered. ####################################
    '### IMPORTANT NOTE: The Initialize Component Procedure should not be altered. ####################################
    '### IMPORTANT NOTE: The Initialize Component Procedure should not be altered. ####################################

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
