''' <summary>
''' A task of a task group in the workflow editor: a list button of the kit.
''' </summary>
Public Class but_TaskButton
    Inherits but_ListButton

    Private _linkLineColor As Color = Color.Transparent

    ''' <summary>
    ''' The colour of the line that links the task to the next of its group.
    ''' </summary>
    Public Property LinkLineColor As Color
        Get
            Return _linkLineColor
        End Get
        Set(ByVal value As Color)
            _linkLineColor = value
            Invalidate()
        End Set
    End Property

End Class
