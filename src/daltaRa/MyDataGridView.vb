Public Class MyDataGridView
    Inherits DataGridView
    ''' <summary>
    ''' Double buffering reduces flicker when the grid repaints.
    ''' </summary>
    Public Sub New()
        Me.DoubleBuffered = True
    End Sub
End Class
