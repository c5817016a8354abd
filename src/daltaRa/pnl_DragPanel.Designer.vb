<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Naming", "CA1726")> _
Partial Class pnl_DragPanel
    Inherits System.Windows.Forms.Control

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        ' 
        ' pnl_DragPanel
        ' 
        Me.SuspendLayout()
        Me.ResumeLayout(False)
    End Sub
End Class
