''' <summary>
''' The corner radii of the rounded controls (buttons, panels, frames), in pixels. The four-value
''' form takes UpperLeft, UpperRight, LowerLeft, LowerRight; All sets every corner and reads
''' -1 when the corners differ, as Padding.All does.
''' </summary>
Public Class CornersProperty
    Public Property UpperLeft As Integer
    Public Property UpperRight As Integer
    Public Property LowerLeft As Integer
    Public Property LowerRight As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal radius As Integer)
        All = radius
    End Sub

    Public Sub New(ByVal upperLeft As Integer, ByVal upperRight As Integer, ByVal lowerLeft As Integer, ByVal lowerRight As Integer)
        Me.UpperLeft = upperLeft
        Me.UpperRight = upperRight
        Me.LowerLeft = lowerLeft
        Me.LowerRight = lowerRight
    End Sub

    Public Property All As Integer
        Get
            If UpperLeft = UpperRight AndAlso UpperLeft = LowerLeft AndAlso UpperLeft = LowerRight Then Return UpperLeft
            Return -1
        End Get
        Set(ByVal value As Integer)
            UpperLeft = value
            UpperRight = value
            LowerLeft = value
            LowerRight = value
        End Set
    End Property
End Class
