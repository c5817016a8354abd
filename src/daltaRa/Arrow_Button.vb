Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports daltaRa.Common

Public Class Arrow_Button
    Implements ICloneable

    'Copy object copy method avoids declaring new object and then setting each property
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Shallow copy. Reference fields such as Corners, the blends, fonts, timers and event
        ' handlers are shared with the original, not duplicated.
        Return Me.MemberwiseClone
    End Function

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
                                  (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long,
                                  ByVal lParam As IntPtr) As Long
    Private Declare Function SendMessagePtr Lib "user32" Alias "SendMessageA" _
                                  (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr,
                                  ByVal lParam As IntPtr) As IntPtr
    Const WM_LBUTTONDBLCLK As Integer = 515  'Per MSDN page for windows messages.

    'Control Colors
    Private ButtonArea As RectangleF

    Private _ClickColorBlend As Color()
    Private _DisabledBlend As Color()

    Private _HoverColorSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color
    Private rectSideImage As Rectangle
    Private TempDat As String, TempMoving As Boolean

    Private DefaultFillType As eFillType

    'Side Image Click Event
    Public Event SideImageClicked(ByVal sender As Object, ByVal e As MouseEventArgs)


    'Mouse Drag to Scroll
    Dim StartYVal As Single
    Dim StartXVal As Single

    Dim fnt As Font()
    Dim fcolor As Color()

    'Button Click Event
    Public Event ButArrowCLick(ByVal sender As Arrow_Button,
                   ByVal e As System.Windows.Forms.MouseEventArgs)

    Dim CurrentFont As Font
    Dim ButPressed As Boolean
    Private _Corners As New CornersProperty(6)   'Corner Rounding Class

    'Button Click

    Private _ScrollPause As Integer = 300   ' Delay before button accelerating ButClick event
    Private _ScrollAccelRate As Integer = 30
    'Button highlight
    Private _HLState As Boolean = False
    'Arrow
    Private _ArrowDir As eArrow_Dir = eArrow_Dir.Up
    'Disabled
    Private _Locked As Boolean = False


    Private _AuthTask As EnumPermission = Nothing

    ' Button Colors

    Private _DimFactorHover As Integer = 50
    Private _DimFactorClick As Integer = -25

    'Border
    Private _BorderShow As Boolean = True
    Private _BorderWidth As Integer = 1
    Private _BorderShadeType As LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private BCOL_1 As Color = Color.LightGreen 'Shade Color 1
    Private BCOL_2 As Color = Color.Green 'Shade Color 2

    Private BorderFillBlend_UP As New DaltaraControlClass({BCOL_1, BCOL_2}, {0.0F, 1.0F})
    Private BorderFillBlend_DOWN As New DaltaraControlClass({BCOL_2, BCOL_1}, {0.0F, 1.0F})
    Private BorderFillBlend_LEFT As New DaltaraControlClass({BCOL_1, BCOL_2}, {0.0F, 1.0F})
    Private BorderFillBlend_RIGHT As New DaltaraControlClass({BCOL_2, BCOL_1}, {0.0F, 1.0F})
    Private _BorderFillBlend As DaltaraControlClass = Nothing

    'Fill-Face-Back Color
    Private _FillType As eFillType = eFillType.GradientLinear 'Default

    Private _FillTypeLinear As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical '(Used with LinearColorBlend or Solid Type)- Default
    Private _ColorFillSolid As Color = SystemColors.Control 'Default

    ''' <summary>
    ''' These colour fields must stay declared above the blends built from them, because instance
    ''' initialisers run in declaration order. Changing them later does not rebuild the blends.
    ''' </summary>
    Private FCOL_1 As Color = Color.LightGreen 'Shade Color 1
    Private FCOL_2 As Color = Color.Green 'Shade Color 2
    Private FCOL_3 As Color = Color.DarkGreen 'Shade Color 3

    ''' <summary>
    ''' Up puts colour 1 at the apex and colour 2 at 0.83. Down reverses the order and uses 0.17, so
    ''' with a vertical gradient the middle colour sits close to the arrow's base in both
    ''' directions. Left and Right reuse the Up layout.
    ''' </summary>
    Private ColorFillBlend_UP As New DaltaraControlClass({FCOL_1, FCOL_2, FCOL_3}, {0.0F, 0.83F, 1.0F})
    Private ColorFillBlend_DOWN As New DaltaraControlClass({FCOL_3, FCOL_2, FCOL_1}, {0.0F, 0.17F, 1.0F})
    Private ColorFillBlend_LEFT As New DaltaraControlClass({FCOL_1, FCOL_2, FCOL_3}, {0.0F, 0.83F, 1.0F})
    Private ColorFillBlend_RIGHT As New DaltaraControlClass({FCOL_1, FCOL_2, FCOL_3}, {0.0F, 0.83F, 1.0F})

    Private _ColorFillBlend As DaltaraControlClass = Nothing

    'Highlight Type
    Private HCOL_1 As Color = Color.RoyalBlue 'Highlight Color 1
    Private HCOL_2 As Color = Color.Blue 'Highlight Color 2
    Private HCOL_3 As Color = Color.DarkBlue 'Highlight Color 3

    Private HLColorCLick_UP As New DaltaraControlClass({HCOL_1, HCOL_2, HCOL_3}, {0.0F, 0.83F, 1.0F})
    Private HLColorCLick_DOWN As New DaltaraControlClass({HCOL_3, HCOL_2, HCOL_1}, {0.0F, 0.17F, 1.0F})
    Private HLColorCLick_LEFT As New DaltaraControlClass({HCOL_1, HCOL_2, HCOL_3}, {0.0F, 0.83F, 1.0F})
    Private HLColorCLick_RIGHT As New DaltaraControlClass({HCOL_1, HCOL_2, HCOL_3}, {0.0F, 0.83F, 1.0F})

    Private _HLColorCLick As DaltaraControlClass = Nothing
    Private _HLColorCLickSolid As Color = SystemColors.Control 'Default

    Private _HelpIndex As String

    Private _CanLock As Boolean = True

    Private _DisColorFillBlend As DaltaraControlClass = Nothing



    Private _DisBorderFillBlend As New DaltaraControlClass({Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, {0.0F, 1.0F})
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)

    Private _FocalPoints As New cFocalPoints(0.5F, 0.5F, 0.0F, 0.0F)

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        UpdateDimColors()

        '
        'Force Double Buffering
        '
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.UserPaint Or
                    ControlStyles.DoubleBuffer Or
                     ControlStyles.SupportsTransparentBackColor, True)

        Me.Size = New System.Drawing.Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub

#Region " Public Property "

    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Invalidate()
        End Set
    End Property

    Public Property ScrollPause As Integer
        Get
            Return _ScrollPause
        End Get
        Set(value As Integer)
            _ScrollPause = value
        End Set
    End Property

    Public Property ScrollAccelRate As Integer
        Get
            Return _ScrollAccelRate
        End Get
        Set(value As Integer)
            _ScrollAccelRate = value
        End Set
    End Property
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal Value As Boolean)
            _HLState = Value
            Invalidate()
        End Set
    End Property
    Public Property ArrowDir As eArrow_Dir
        Get
            Return _ArrowDir
        End Get
        Set(value As eArrow_Dir)
            ' Changing direction replaces any custom ColorFillBlend and HLColorClick with the
            ' defaults for that direction. The border blend is left unchanged.
            _ArrowDir = value
            Select Case _ArrowDir
                Case eArrow_Dir.Up
                    Me.ColorFillBlend = ColorFillBlend_UP
                    Me.HLColorClick = HLColorCLick_UP
                Case eArrow_Dir.Down
                    Me.ColorFillBlend = ColorFillBlend_DOWN
                    Me.HLColorClick = HLColorCLick_DOWN
                Case eArrow_Dir.Left
                    Me.ColorFillBlend = ColorFillBlend_LEFT
                    Me.HLColorClick = HLColorCLick_LEFT
                Case eArrow_Dir.Right
                    Me.ColorFillBlend = ColorFillBlend_RIGHT
                    Me.HLColorClick = HLColorCLick_RIGHT
            End Select
            Invalidate()
        End Set
    End Property
    Public Enum eArrow_Dir
        Up = 0
        Down = 1
        Right = 2
        Left = 3

    End Enum
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = Value
            Invalidate()
        End Set
    End Property
    Public Property AuthTask As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(value As EnumPermission)
            _AuthTask = value
            Invalidate()
        End Set
    End Property
    Public Property DimFactorHover As Integer
        Get
            Return _DimFactorHover
        End Get
        Set(value As Integer)
            _DimFactorHover = value
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property
    Public Property DimFactorClick As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(value As Integer)
            _DimFactorClick = value
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property
    Public Property BorderShow As Boolean
        Get
            Return _BorderShow
        End Get
        Set(value As Boolean)
            _BorderShow = value
            Invalidate()
        End Set
    End Property
    Public Property BorderWidth As Integer
        Get
            Return _BorderWidth
        End Get
        Set(value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property
    Public Property BorderShadeType As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(value As LinearGradientMode)
            _BorderShadeType = value
            Invalidate()
        End Set
    End Property

    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _BorderFillBlend = value
            UpdateDimBlends()
            Invalidate()

        End Set
    End Property
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal Value As eFillType)
            _FillType = Value
            ' OnPaint overwrites DefaultFillType on every paint, so this assignment only matters
            ' until the next repaint.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    Public Property FillTypeLinear() As LinearGradientMode
        Get

            Return _FillTypeLinear
        End Get
        Set(ByVal Value As LinearGradientMode)
            _FillTypeLinear = Value
            Invalidate()
        End Set
    End Property

    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _ColorFillSolid = Value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _ColorFillBlend = Value
            UpdateDimBlends()
            Invalidate()

        End Set
    End Property

    Public Property HLColorClick As DaltaraControlClass
        Get

            Return _HLColorCLick
        End Get
        Set(value As DaltaraControlClass)
            _HLColorCLick = value

        End Set
    End Property

    Public Property HLColorClickSolid As Color
        Get

            Return _HLColorCLickSolid
        End Get
        Set(value As Color)
            _HLColorCLickSolid = value

        End Set
    End Property


    Public Property HelpIndex As String
        Get
            Return _HelpIndex
        End Get
        Set(value As String)
            _HelpIndex = value
        End Set
    End Property

    Public Property CanLock As Boolean
        Get
            Return _CanLock
        End Get
        Set(value As Boolean)
            _CanLock = value
        End Set
    End Property

    Public Property DisColorFillBlend As DaltaraControlClass
        Get
            Return _DisColorFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _DisColorFillBlend = value
            UpdateDimBlends()
            Invalidate()

        End Set
    End Property

    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get

            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Public Property DisabledTextCol As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

    Public Property FocalPoints As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(value As cFocalPoints)
            _FocalPoints = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Overrides"

    'Paint method handles both Control Types
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Forced back to transparent on every paint so the area outside the triangle shows the
        ' parent; this relies on SupportsTransparentBackColor being set in the constructor.
        Me.BackColor = Color.Transparent

        If BorderShow And BorderWidth > 0 Then
            ' With a border, one pixel is taken off the width and height so the right and bottom
            ' edges of the pen stay inside the control.
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If

        '*** Declare Temp Border Fill Blend ***
        Dim TempDimBorder As Pen   'Dim Border Pen in user def color
        '-----------------------------------------------------------------
        Dim iPath As GraphicsPath = GetPath()

        Dim TempBorderFillBlend As DaltaraControlClass


        ' Which Border Fill Blend
        If Me.Enabled Then
            ' Locked is recomputed from the permission check on every paint while enabled, so a
            ' value set through the Locked property is overwritten at the next repaint.
            If Global.daltaRa.Data.Authority.IsAuthorised(_AuthTask) Then
                _Locked = False
                TempBorderFillBlend = _BorderFillBlend
                DefaultFillType = FillType
            Else
                _Locked = True
                TempBorderFillBlend = _DisBorderFillBlend
                ' An unauthorised but enabled button is drawn with a solid fill and the disabled
                ' border blend, whatever FillType is set.
                DefaultFillType = eFillType.Solid
            End If
        Else 'Not Enabled
            TempBorderFillBlend = _DisBorderFillBlend
            DefaultFillType = FillType
        End If

        If Me.BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using solidBrush As Brush = New SolidBrush(GetFill())
                        ' Draw a  smooth path.
                        e.Graphics.FillPath(solidBrush, iPath)
                    End Using
                Case eFillType.GradientPath

                    Using pthGrBrush As New PathGradientBrush(iPath)

                        Dim colors As New ColorBlend()
                        ' Colours come from the active blend (normal, highlight or disabled), but
                        ' positions always come from ColorFillBlend. All three must have the same
                        ' number of colours as those positions, and the positions must start at 0
                        ' and end at 1, or assigning InterpolationColors throws.
                        colors.Colors = GetFillBlend()

                        colors.Positions = _ColorFillBlend.iPoint
                        pthGrBrush.FocusScales = _FocalPoints.FocusScales
                        ' CenterPoint is a fraction of the control size. With the default 0.5, 0.5
                        ' on a 90 x 25 control the centre is at (45, 12.5).
                        pthGrBrush.CenterPoint = New PointF(Width * _FocalPoints.CenterPoint.X, Height * _FocalPoints.CenterPoint.Y)


                        pthGrBrush.InterpolationColors = colors
                        e.Graphics.FillPath(pthGrBrush, iPath)

                    End Using
                Case eFillType.GradientLinear
                    Using linGrBrush As New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)

                        Dim colors As New ColorBlend()
                        colors.Colors = GetFillBlend()
                        colors.Positions = _ColorFillBlend.iPoint
                        linGrBrush.InterpolationColors = colors
                        e.Graphics.FillPath(linGrBrush, iPath)

                    End Using
            End Select
        End If

        If BorderShow And BorderWidth > 0 Then
            Using LinBorderBrush As New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)

                Dim colorsp As New ColorBlend()
                colorsp.Colors = TempBorderFillBlend.iColor
                colorsp.Positions = TempBorderFillBlend.iPoint
                '
                'Like Paint Pen declared with shade color
                LinBorderBrush.InterpolationColors = colorsp
                TempDimBorder = New Pen(LinBorderBrush, _BorderWidth)
                TempDimBorder.Alignment = Drawing2D.PenAlignment.Inset

            End Using
            e.Graphics.DrawPath(TempDimBorder, iPath)
            TempDimBorder.Dispose()
        End If
        iPath.Dispose()

    End Sub

#End Region


#Region "Function Routines"

    Private Function GetShadeColor(C As Color, Optional DisShadeFactor As Int32 = -1) As Color

        Dim iShadeFactor As Integer

        If DisShadeFactor <> -1 Then
            iShadeFactor = DisShadeFactor
        Else
            iShadeFactor = 50
        End If

        Dim R, G, B As Integer

        R = C.R - iShadeFactor
        If R < 0 Then R = 0
        G = C.B - iShadeFactor
        If G < 0 Then G = 0
        B = C.G - iShadeFactor
        If B < 0 Then B = 0

        Return Color.FromArgb(R, B, G)
    End Function

#Region "Paint Routines"

    Private Function GetPath() As GraphicsPath

        Dim nPath As New GraphicsPath

        Dim UpdateNeeded As Boolean
        '-----------------------------------------------------
        Dim TempPt As PointF() = Nothing

        '-----------------------------------------------------
        Select Case ArrowDir
            Case (eArrow_Dir.Up)

                TempPt = {New PointF(ButtonArea.X + ButtonArea.Width / 2, ButtonArea.Y),
                          New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y + ButtonArea.Height),
                          New PointF(ButtonArea.X, ButtonArea.Y + ButtonArea.Height)}


                If BorderFillBlend Is Nothing Then
                    _BorderFillBlend = BorderFillBlend_UP
                    UpdateNeeded = True
                End If
                If ColorFillBlend Is Nothing Then
                    _ColorFillBlend = ColorFillBlend_UP
                    UpdateNeeded = True
                End If
                If HLColorClick Is Nothing Then
                    _HLColorCLick = HLColorCLick_UP
                    UpdateNeeded = True
                End If
                nPath.AddPolygon(TempPt)

            Case (eArrow_Dir.Down)

                TempPt = {New PointF(ButtonArea.X, ButtonArea.Y),
                          New PointF(ButtonArea.X + ButtonArea.Width / 2, ButtonArea.Y + ButtonArea.Height),
                          New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y)}


                If BorderFillBlend Is Nothing Then
                    _BorderFillBlend = BorderFillBlend_DOWN
                    UpdateNeeded = True
                End If
                If ColorFillBlend Is Nothing Then
                    _ColorFillBlend = ColorFillBlend_DOWN
                    UpdateNeeded = True
                End If
                If HLColorClick Is Nothing Then
                    _HLColorCLick = HLColorCLick_DOWN
                    UpdateNeeded = True
                End If
                nPath.AddPolygon(TempPt)

            Case (eArrow_Dir.Left)

                TempPt = {New PointF(ButtonArea.X, ButtonArea.Y + (ButtonArea.Height / 2)),
                          New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y),
                          New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y + ButtonArea.Height)}


                If BorderFillBlend Is Nothing Then
                    _BorderFillBlend = BorderFillBlend_LEFT
                    UpdateNeeded = True
                End If
                If ColorFillBlend Is Nothing Then
                    _ColorFillBlend = ColorFillBlend_LEFT
                    UpdateNeeded = True
                End If
                If HLColorClick Is Nothing Then
                    _HLColorCLick = HLColorCLick_LEFT
                    UpdateNeeded = True
                End If
                nPath.AddPolygon(TempPt)

            Case (eArrow_Dir.Right)

                TempPt = {New PointF(ButtonArea.X, ButtonArea.Y),
                          New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y + (ButtonArea.Height / 2)),
                          New PointF(ButtonArea.X, ButtonArea.Y + ButtonArea.Height)}


                If BorderFillBlend Is Nothing Then
                    _BorderFillBlend = BorderFillBlend_RIGHT
                    UpdateNeeded = True
                End If
                If ColorFillBlend Is Nothing Then
                    _ColorFillBlend = ColorFillBlend_RIGHT
                    UpdateNeeded = True
                End If
                If HLColorClick Is Nothing Then
                    _HLColorCLick = HLColorCLick_RIGHT
                    UpdateNeeded = True
                End If
                nPath.AddPolygon(TempPt)

        End Select

        If UpdateNeeded Then UpdateDimBlends()
        Return nPath

    End Function
    ''' <summary>
    ''' Scales each pair of adjacent radii down to fit the side they share. For a width of 20 with
    ''' UpperLeft and UpperRight at 15, the ratio is 0.667 and both become 10. A pair summing to
    ''' zero gives a non-finite ratio and is left unchanged.
    ''' </summary>
    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        'Make sure corners aren't larger than button area

        Dim ratio As Single = butRect.Width / (c.UpperLeft + c.UpperRight)
        If ratio < 1 Then
            c.UpperLeft = c.UpperLeft * ratio
            c.UpperRight = c.UpperRight * ratio
        End If

        ratio = butRect.Height / (c.UpperRight + c.LowerRight)
        If ratio < 1 Then
            c.UpperRight = c.UpperRight * ratio
            c.LowerRight = c.LowerRight * ratio
        End If

        ratio = butRect.Width / (c.LowerRight + c.LowerLeft)
        If ratio < 1 Then
            c.LowerRight = c.LowerRight * ratio
            c.LowerLeft = c.LowerLeft * ratio
        End If

        ratio = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If ratio < 1 Then
            c.UpperLeft = c.UpperLeft * ratio
            c.LowerLeft = c.LowerLeft * ratio
        End If


        Return c
    End Function

    ''' <summary>
    ''' Does nothing until _ColorFillBlend is set. The click and disabled arrays are rebuilt with the same
    ''' length as the fill blend, one entry per colour.
    ''' </summary>
    Private Sub UpdateDimBlends()
        If _ColorFillBlend Is Nothing Then Exit Sub
        _ClickColorBlend = _ColorFillBlend.iColor.Clone
        _DisabledBlend = _ColorFillBlend.iColor.Clone

        Dim TempColor As Color

        For I As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            TempColor = _ColorFillBlend.iColor(I)
            _ClickColorBlend(I) = GroupColors.DimTheColorByFactor(TempColor, _DimFactorClick)
            _DisabledBlend(I) = GrayTheColor(TempColor)

        Next

    End Sub

    Private Sub UpdateDimColors()

        _HoverColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorHover)
        _ClickColorSolid = GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GrayTheColor(_ColorFillSolid)

    End Sub

#End Region

#Region "Color Manipulation"

    Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color

        'Returns a color that is brighter or darker than the specified color
        'DimDegree can be be negative for darker colors, positive for lighter colors, 
        'or 0 to return the same color.  The range for DimDegree decides how drastic the change in color will be.

        'Example:
        'DimTheColor(mcolor,128)
        'DimTheColor(mcolor,-150)

        If (DimColor = Color.Transparent) Or DimDegree = 0 Then Return DimColor

        Dim R As Integer = DimColor.R + DimDegree
        Dim G As Integer = DimColor.G + DimDegree
        Dim B As Integer = DimColor.B + DimDegree

        ' Each channel is clamped separately. For example, R = 200 with +128 gives 255, and R =
        ' 100 with -150 gives 0.
        If R > 255 Then R = 255
        If G > 255 Then G = 255
        If B > 255 Then B = 255

        If R < 0 Then R = 0
        If G < 0 Then G = 0
        If B < 0 Then B = 0

        Return Color.FromArgb(R, G, B)

    End Function

    Function GrayTheColor(ByVal GrayColor As Color) As Color

        ' Luma weights sum to 1.0, so the result stays within 0 to 255. For example, (0, 128, 0)
        ' gives 75.52, which converts to 76. Alpha is kept.
        Dim GColor As Integer = (GrayColor.R * 0.3) + (GrayColor.G * 0.59) + (GrayColor.B * 0.11)
        Return Color.FromArgb(GrayColor.A, GColor, GColor, GColor)

    End Function

#End Region

    Private Function GetFillBlend() As Color()

        If Me.Enabled Then

            If _HLState Then
                Return _HLColorCLick.iColor

            Else
                Return _ColorFillBlend.iColor

            End If
        Else
            ' When disabled, the gradient uses the greyed copy built by UpdateDimBlends, so the
            ' fill blend must have been set before the control is disabled.
            Return _DisabledBlend
        End If

    End Function

    Private Function GetFill() As Color

        If Me.Enabled Then

            If _HLState Then
                Return _HLColorCLickSolid
            Else
                Return _ColorFillSolid
            End If
        Else
            ' The disabled solid colour is only refreshed when ColorFillSolid or a dim factor
            ' changes.
            Return _DisabledSolid
        End If

    End Function


    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF

        BaseRect.Width = BaseRect.Width - Pad.Horizontal
        BaseRect.Height = BaseRect.Height - Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)

        Return BaseRect

    End Function

#Region "Adjust Routines"

    Private Function AdjustRectMan(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF

        BaseRect.Width = BaseRect.Width - Pad.Horizontal
        BaseRect.Height = BaseRect.Height - Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)

        Return BaseRect

    End Function
    Private Function AdjustRect(ByVal BaseRect As Rectangle, ByVal Pad As Padding) As Rectangle

        BaseRect.Width = BaseRect.Width - Pad.Horizontal
        BaseRect.Height = BaseRect.Height - Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)

        Return BaseRect

    End Function

#End Region

#End Region
#Region "Event Routines"

    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDoubleClick

        ' A locked press is still audited, then ignored.
        If Locked Or (CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        ActiveSession.SetNextLogoff(0)
        If Not Locked Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Text & vbTab & "( ButDoubleClick Event)")
            ' The double-click is passed to the parent only when it lands outside the triangle and
            ' outside the side image rectangle, so clicks on the transparent corners behave as
            ' clicks on the parent.
            Using hitPath As GraphicsPath = GetPath()
                If Not hitPath.IsVisible(e.X, e.Y) Then
                    If Not rectSideImage.Contains(e.Location) Then
                        Call SendMessagePtr(Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
                    End If
                End If
            End Using
        End If
    End Sub

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

        If Locked Or (CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & "Arrow")
            Exit Sub
        End If

        ActiveSession.SetNextLogoff(0)
        TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & "Arrow"

        ' In help mode the press is neither raised nor highlighted; the matching MouseUp opens
        ' help instead.
        If Declarations.Help_ButMode Then Exit Sub

        ButPressed = True
        If Not Locked Then
            HLState = True
            ' The first click is raised immediately on press; the timer only supplies the repeats.
            RaiseEvent ButArrowCLick(Me, e)
            ' Held-press repeat starts only when ScrollPause is non-zero and the OS version test
            ' passes; otherwise the press fires once. A negative ScrollPause would make the
            ' Interval assignment throw, because a Windows Forms timer interval must be at least
            ' 1.
            If _ScrollPause <> 0 And (Environment.OSVersion.Version.Major < 8 And Environment.OSVersion.Version.MajorRevision < 2) Then
                Timer_Click.Interval = _ScrollPause
                Timer_Click.Enabled = True
            Else
                Timer_Click.Enabled = False
            End If
        End If
        ' Refresh repaints synchronously so the highlight shows at once, unlike the Invalidate
        ' queued by the HLState setter.
        Refresh()
        SysAudit.WriteAuditButton(TempDat)


    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        ' Help mode is cleared here, so only one press is diverted to help; the dialog is modal
        ' and opens with this button's HelpIndex.
        If Declarations.Help_ButMode Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")
            Declarations.ActiveHelpBut_New.Flashrate = 0
            Declarations.ActiveHelpBut_New.HLState = False
            Declarations.Help_ButMode = False
            Dim HlpForm As New frmHelp
            HlpForm.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
            HlpForm.ShowDialog()
            HlpForm.Dispose()
            HlpForm = Nothing

            Exit Sub
        End If

        ' Release is audited only for a press that got past the lock and help checks. ButPressed
        ' is cleared either way.
        If ButPressed = True Then

            TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & "Arrow"
            Timer_Click.Enabled = False
            HLState = False
            SysAudit.WriteAuditButton(TempDat)
        End If
        ButPressed = False

    End Sub

#End Region

#Region "Button Click"

    Private Sub Timer_Click_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer_Click.Tick

        ' Each tick shortens the interval by ScrollAccelRate, down to a floor of 100 ms. With the
        ' defaults 300 and 30, repeats come after 300, 270, 240, 210, 180, 150, 120, then every
        ' 100 ms. A negative rate makes the repeats slow down instead.
        If Enabled = True And _ScrollPause <> 0 Then
            ' Repeat clicks pass Nothing as the MouseEventArgs, so ButArrowCLick handlers must not
            ' read e unconditionally.
            RaiseEvent ButArrowCLick(Me, Nothing)
            Timer_Click.Interval -= _ScrollAccelRate
            If Timer_Click.Interval < 100 Then Timer_Click.Interval = 100
        Else
            ' Disabling the control or setting ScrollPause to 0 during a hold stops the repeat and
            ' clears the highlight on the next tick.
            Timer_Click.Enabled = False
            HLState = False
        End If

    End Sub
#End Region


End Class
