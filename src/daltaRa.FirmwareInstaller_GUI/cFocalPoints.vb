''' <summary>
''' All four values are fractions clamped to the range 0 to 1.
''' </summary>
Public Class cFocalPoints
    Private _CenterPointX As Single = 0.5
    Private _CenterPointY As Single = 0.5
    Private _FocusPointX As Single = 0
    Private _FocusPointY As Single = 0

    Public Property CenterPointX() As Single
        Get
            Return _CenterPointX
        End Get
        Set(value As Single)
            ' Clamps the value, e.g. 1.5 becomes 1 and -0.2 becomes 0; NaN passes through because
            ' both comparisons are false.
            If value < 0 Then value = 0
            If value > 1 Then value = 1
            _CenterPointX = value
        End Set
    End Property
    Public Property CenterPointY() As Single
        Get
            Return _CenterPointY
        End Get
        Set(value As Single)
            If value < 0 Then value = 0
            If value > 1 Then value = 1
            _CenterPointY = value
        End Set
    End Property
    Public Property FocusPointX() As Single
        Get
            Return _FocusPointX
        End Get
        Set(value As Single)
            If value < 0 Then value = 0
            If value > 1 Then value = 1
            _FocusPointX = value
        End Set
    End Property
    Public Property FocusPointY() As Single
        Get
            Return _FocusPointY
        End Get
        Set(value As Single)
            If value < 0 Then value = 0
            If value > 1 Then value = 1
            _FocusPointY = value
        End Set
    End Property
    Public Function CenterPoint() As System.Drawing.PointF
        Return New System.Drawing.PointF(CenterPointX, CenterPointY)
    End Function
    Public Function FocusScales() As System.Drawing.PointF
        Return New System.Drawing.PointF(FocusPointX, FocusPointY)
    End Function
    Public Sub New()
        CenterPointX = 0.5
        CenterPointY = 0.5
        FocusPointX = 0.0
        FocusPointY = 0.0
    End Sub
    Public Sub New(c_X As Single, c_Y As Single, f_X As Single, f_Y As Single)

        ' Goes through the properties, so constructor arguments are clamped too.
        CenterPointX = c_X
        CenterPointY = c_Y
        FocusPointX = f_X
        FocusPointY = f_Y
    End Sub
    Public Sub New(pointC As System.Drawing.PointF, pointF As System.Drawing.PointF)

        CenterPointX = pointC.X
        CenterPointY = pointC.Y
        FocusPointX = pointF.X
        FocusPointY = pointF.Y
    End Sub

    Public Overrides Function ToString() As String
        ' Prints in the order centre X, centre Y, focus X, focus Y, e.g. "0.5, 0.5, 0, 0" for the
        ' default constructor.
        Return String.Format("{0}, {1}, {2}, {3}", _CenterPointX, _CenterPointY, _FocusPointX, _FocusPointY)
    End Function
End Class
