Partial Public Class xPage_Frame

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Me.SuspendLayout()
		Me.ResumeLayout(False)
	End Sub
End Class
