<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Deck_Confirm
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.GenTimer = New System.Windows.Forms.Timer(Me.components)
		Me.ConfirmTimer = New System.Windows.Forms.Timer(Me.components)
		Me.FlashTimer = New System.Windows.Forms.Timer(Me.components)
		Me.SuspendLayout()
		'
		'ConfirmTimer
		'
		Me.ConfirmTimer.Interval = 2000
		'
		'FlashTimer
		'
		Me.FlashTimer.Interval = 5000
		'
		'Deck_Confirm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(278, 244)
		Me.Name = "Deck_Confirm"
		Me.Text = "Deck_Confirm"
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents GenTimer As System.Windows.Forms.Timer
	Friend WithEvents ConfirmTimer As System.Windows.Forms.Timer
	Friend WithEvents FlashTimer As System.Windows.Forms.Timer
End Class
