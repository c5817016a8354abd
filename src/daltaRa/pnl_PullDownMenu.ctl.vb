Option Explicit On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports daltaRa.Common

<System.Serializable()>
Public Class pnl_PullDownMenu
    Inherits System.Windows.Forms.Control
    Implements ICloneable

#Region "Variables"

    'renaming of variables
    Dim Imagept As PointF
    Dim ButtonArea As RectangleF  'area fot buttton
    Dim TextArea As RectangleF    'area for text
    Dim TextArea2 As RectangleF    'area for text
    Dim TextArea3 As RectangleF    'area for text
    Dim TextArea4 As RectangleF    'area for text
    Dim ImageArea As RectangleF      'area for image
    Dim ImageSizeUse As Size
    Dim LineOffset As Single = 0
    'ColorBlends array
    Dim _HoverColorBlend() As Color 'Hovering Colors
    Dim _ClickColorBlend() As Color
    Dim _DisabledBlend() As Color
    'SolidPath color
    Dim _HoverColorSolid As Color
    Dim _ClickColorSolid As Color
    Dim _DisabledSolid As Color
    Dim rectSideImage As Rectangle

    Dim TempDat As String

    Dim TempMoving As Boolean
    Dim DefaultFillType As eFillType

#End Region

#Region "Events"

    'On ButtonClick 
    Public Event ButCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)

    Private StartYVal, StartXVal As Single
    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_MBUTTONDBLCLK As Integer = &H209
    Private Const WM_MBUTTONDOWN As Integer = &H207
    Private Const WM_MBUTTONUP As Integer = &H208
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_RBUTTONDBLCLK As Integer = &H206
    Private Const WM_RBUTTONDOWN As Integer = &H204
    Private Const WM_RBUTTONUP As Integer = &H205

#End Region

#Region "Declarations"
    Dim fnt() As Font
    Dim CurrentFont As Font
    Dim ButPressed As Boolean = False

    'Variables for Property Corners
    Dim _Corners As New CornersProperty
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Invalidate()
        End Set
    End Property

#End Region

#Region "PropertySection"

#Region "Appearance"

    'Shape Of ComboBox
    Public Enum eShape
        Rectangle
        Line
    End Enum

    Dim _Shape As eShape = pnl_PullDownMenu.eShape.Rectangle
    'property style
    Public Property Shape() As eShape
        Get
            Return _Shape
        End Get
        Set(ByVal Value As eShape)
            _Shape = Value
            Invalidate()
        End Set
    End Property

    'HighLight Options
    Public Enum eHLStyle
        Normal
    End Enum

    Dim _HLStyle As eHLStyle = pnl_PullDownMenu.eHLStyle.Normal
    'property style
    Public Property HLStyle() As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(ByVal Value As eHLStyle)
            _HLStyle = Value
            Invalidate()
        End Set
    End Property

    'Highlight On Click Event
    Dim _HLState As Boolean = False

    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal Value As Boolean)
            _HLState = Value
            Invalidate()
        End Set
    End Property

    'Variable for State Index
    Dim _Index As Int32 = 0

    ''' <summary>
    ''' Setting Index stores the value only and does not repaint.
    ''' </summary>
    Public Property Index() As Int32
        Get
            Return _Index
        End Get
        Set(ByVal Value As Int32)
            _Index = Value
        End Set
    End Property

    Dim _Locked As Boolean = False

    ''' <summary>
    ''' While this is True, MouseDown writes an audit line and does not raise ButCLick.
    ''' </summary>
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = Value
            Invalidate()
        End Set
    End Property

    'Button Shape Options
    Dim _BorderShow As Boolean = True
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal Value As Boolean)
            _BorderShow = Value
            Invalidate()
        End Set
    End Property

    Dim _BorderWidth As Int32 = 1
    Public Property BorderWidth() As Int32
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Int32)
            _BorderWidth = Value
            Invalidate()
        End Set
    End Property

    Dim _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Public Property BorderShadeType() As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal Value As LinearGradientMode)
            _BorderShadeType = Value
            Invalidate()
        End Set
    End Property

    Dim _BorderFillBlend As New DaltaraControlClass _
       (New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _BorderFillBlend = Value
            Invalidate()
        End Set
    End Property

#End Region

#Region "ForeEND"

    Dim _FillType As eFillType = pnl_PullDownMenu.eFillType.GradientLinear
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal Value As eFillType)
            _FillType = Value
            ' Setting FillType also updates the fill type that the next enabled paint uses.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    Dim _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal Value As LinearGradientMode)
            _FillTypeLinear = Value
            Invalidate()
        End Set
    End Property

    'Properties for Fill Color

    Dim _ColorFillSolid As Color = Color.Transparent
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _ColorFillSolid = Value
            Invalidate()
        End Set
    End Property

    Dim _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, _
                                             New Single() {0.0F, 0.5F, 1.0F})
    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _ColorFillBlend = Value
            Invalidate()
        End Set
    End Property

    'Properties for Highlight
    Dim _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 0.5F, 1.0F})
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("The ColorBlend used to fill the Button when the Mouse is down")> _
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal Value As DaltaraControlClass)
            ' No repaint is requested here. A new click blend shows at the next paint, for example
            ' on the next Timer1 tick.
            _HLColorCLick = Value
        End Set
    End Property

    Dim _HLColorCLickSolid As Color = SystemColors.Control
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("The Solid Color used to fill the Button when the Mouse is down")> _
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal Value As Color)
            ' Like HLColorClick, this takes effect only at the next paint.
            _HLColorCLickSolid = Value
        End Set
    End Property

    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    'Button Shape Options
    Dim _FrameShow As Boolean = True
    Public Property FrameShow() As Boolean
        Get
            Return _FrameShow
        End Get
        Set(ByVal Value As Boolean)
            _FrameShow = Value
            Invalidate()
        End Set
    End Property

    Dim _FrameWidth As Int32 = 1
    Public Property FrameWidth() As Int32
        Get
            Return _FrameWidth
        End Get
        Set(ByVal Value As Int32)
            _FrameWidth = Value
            Invalidate()
        End Set
    End Property

    Dim _FrameShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Public Property FrameShadeType() As LinearGradientMode
        Get
            Return _FrameShadeType
        End Get
        Set(ByVal Value As LinearGradientMode)
            _FrameShadeType = Value
            Invalidate()
        End Set
    End Property

    Dim _FrameBlend As New DaltaraControlClass _
       (New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
    Public Property FrameBlend() As DaltaraControlClass
        Get
            Return _FrameBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _FrameBlend = Value
            Invalidate()
        End Set
    End Property

    Dim _FrameCorners As New CornersProperty
    Public Property FrameCorners() As CornersProperty
        Get
            Return _FrameCorners
        End Get
        Set(ByVal Value As CornersProperty)
            _FrameCorners = Value
            Invalidate()
        End Set
    End Property

    Dim _frameOffsetLeft As Integer = 1
    Dim _frameOffsetTop As Integer = 1
    Dim _frameOffsetRight As Integer = 1
    Dim _frameOffsetBottom As Integer = 1
    Public Sub FrameOffsets(ByVal FrameOffsetLeft As Integer, ByVal FrameOffsetTop As Integer, ByVal FrameOffsetRight As Integer, ByVal FrameOffsetBottom As Integer)
        'Property Set
        _frameOffsetLeft = FrameOffsetLeft
        _frameOffsetTop = FrameOffsetTop
        _frameOffsetRight = FrameOffsetRight
        _frameOffsetBottom = FrameOffsetBottom
    End Sub

    Dim _FrameFillType As eFillType = pnl_PullDownMenu.eFillType.GradientLinear
    Public Property FrameFillType() As eFillType
        Get
            Return _FrameFillType
        End Get
        Set(ByVal Value As eFillType)
            _FrameFillType = Value
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    Dim _FrameFillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    Public Property FrameFillTypeLinear() As LinearGradientMode
        Get
            Return _FrameFillTypeLinear
        End Get
        Set(ByVal Value As LinearGradientMode)
            _FrameFillTypeLinear = Value
            Invalidate()
        End Set
    End Property

    'Properties for Fill Color
    Dim _frameColorFillSolid As Color = SystemColors.Control
    Public Property FrameColorFillSolid() As Color
        Get
            Return _frameColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _frameColorFillSolid = Value
            Invalidate()
        End Set
    End Property

    Dim _frameColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, _
                                             New Single() {0.0F, 0.5F, 1.0F})
    Public Property FrameColorFillBlend() As DaltaraControlClass
        Get
            Return _frameColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _frameColorFillBlend = Value
            Invalidate()
        End Set
    End Property

#End Region

#Region "PointerLine"
    Dim _pointerLineWidth As Integer = 1
    Public Property PointerLineWidth() As Integer
        Get
            Return _pointerLineWidth
        End Get
        Set(ByVal Value As Integer)
            _pointerLineWidth = Value
            Invalidate()
        End Set
    End Property

    Dim _pointerLineColor As Color = Color.White
    Public Property PointerLineColor() As Color
        Get
            Return _pointerLineColor
        End Get
        Set(ByVal Value As Color)
            _pointerLineColor = Value
            Invalidate()
        End Set
    End Property

    Dim _pointerLinePos As Integer = 1
    Public Property PointerLinePos() As Integer
        Get
            Return _pointerLinePos
        End Get
        Set(ByVal Value As Integer)
            _pointerLinePos = Value
            Invalidate()
        End Set
    End Property

    Dim _pointerStartPos As Integer = 1
    Public Property PointerStartPos() As Integer
        Get
            Return _pointerStartPos
        End Get
        Set(ByVal Value As Integer)
            _pointerStartPos = Value
            Invalidate()
        End Set
    End Property

    Dim _pointerIntervals As Integer = 1
    Public Property PointerIntervals() As Integer
        Get
            Return _pointerIntervals
        End Get
        Set(ByVal Value As Integer)
            _pointerIntervals = Value
            Invalidate()
        End Set
    End Property
#End Region

#Region "TextImage"

    Dim _Text As String = ""
    ''' <summary>
    ''' The text is kept in _Text and painted by OnPaint. It does not go through the base Text
    ''' property.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Invalidate()
        End Set
    End Property

    Dim _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _TextAlign = Value
            Invalidate()
        End Set
    End Property

    Dim _TextMargin As New System.Windows.Forms.Padding(2)
    Public Property TextMargin() As System.Windows.Forms.Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As System.Windows.Forms.Padding)
            _TextMargin = Value
            Invalidate()
        End Set
    End Property

#Region "Property AuxiliaryText"

    Dim _AuxText As String = ""
    Public Property AuxText() As String
        Get
            Return _AuxText
        End Get
        Set(ByVal value As String)
            _AuxText = value
            Invalidate()
        End Set
    End Property

    Dim _AuxFont As Font = daltaRa.eFont.Font("Calibri", CSng(SysTools.sn(10)), FontStyle.Regular)
    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Invalidate()
        End Set
    End Property

    Dim _AuxForeColor As Color = Color.Gray
    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal value As Color)
            _AuxForeColor = value
            Invalidate()
        End Set
    End Property

    Dim _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _AuxTextAlign = value
            Invalidate()
        End Set
    End Property

    Dim _AuxTextMargin As New System.Windows.Forms.Padding(2)
    Public Property AuxTextMargin() As System.Windows.Forms.Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal value As System.Windows.Forms.Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property

    Dim _AuxSpacePercent As Single
    Public Property AuxSpacePercent() As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            ' The value is stored as a fraction and read back as a percent. Setting 25 stores 0.25
            ' and reads back as 25.
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property

#End Region

    Dim _TextSmoothingMode As TextRenderingHint = TextRenderingHint.ClearTypeGridFit
    Public Property TextSmoothingMode() As TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As TextRenderingHint)
            _TextSmoothingMode = Value
            Invalidate()
        End Set
    End Property

#End Region

    Dim _HelpIndex As String
    <System.ComponentModel.Category("Appearance Button")> _
    <System.ComponentModel.Description("Get or Set the Help file message index")> _
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal value As String)
            _HelpIndex = value
        End Set
    End Property


    Dim _CanLock As Boolean = True
    ''' <summary>
    ''' When this is False, a locked session does not block presses, but Locked still does.
    ''' </summary>
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal Value As Boolean)
            _CanLock = Value
        End Set
    End Property

#Region "Disabled"

    Dim _DisBorderFillBlend As New DaltaraControlClass _
       (New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _DisBorderFillBlend = Value
            Invalidate()
        End Set
    End Property

    'Disabled text color
    Dim _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal Value As Color)
            _DisabledTextCol = Value
            Invalidate()
        End Set
    End Property

#End Region

#Region "FocalPoints"

    Dim _FocalPoints As New cFocalPoints(0.5F, 0.5F, 0.0F, 0.0F)
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal Value As cFocalPoints)
            _FocalPoints = Value
            Invalidate()
        End Set
    End Property

#End Region


#End Region

#Region "Constructor"

    Public Sub New()

        MyBase.New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent; Windows
        ' Forms throws ArgumentException otherwise. UserPaint, AllPaintingInWmPaint and
        ' DoubleBuffer together let OnPaint draw everything without flicker.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)

        ' These defaults run after InitializeComponent, so they win over anything it sets.
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = daltaRa.eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub

#End Region

#Region "Paint"

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        LineOffset = 0
        Dim BClr As DaltaraControlClass
        Dim Clr1, clr2 As Color
        If Me.Enabled = True Then
            BClr = _BorderFillBlend
            Clr1 = Me.ForeColor
            clr2 = _AuxForeColor
            ' DefaultFillType is refreshed from FillType only while the control is enabled. A
            ' disabled control keeps whichever fill type was last set.
            DefaultFillType = FillType
        Else
            BClr = _DisBorderFillBlend
            Clr1 = _DisabledTextCol
            clr2 = _DisabledTextCol
        End If


        ' With a border, the rectangle is one pixel smaller so that the right and bottom strokes
        ' of the inset pen stay inside the client area.
        If _BorderShow And _BorderWidth > 0 Then
            ButtonArea = daltaRa.Controls.AdjustRect(New System.Drawing.RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
        Else
            ButtonArea = daltaRa.Controls.AdjustRect(New System.Drawing.RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        End If

        Dim pen As System.Drawing.Pen
        Dim ButtonPath As Drawing2D.GraphicsPath = GetPath()

        ' The body fill is skipped when a BackgroundImage is set, so the image shows through.
        ' Borders, frame and text are still drawn over it.
        If Me.BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using Br As SolidBrush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(Br, ButtonPath)
                    End Using
                Case eFillType.GradientPath
                    Using PG As PathGradientBrush = New PathGradientBrush(ButtonPath)
                        Dim Colors As New ColorBlend
                        Colors.Colors = GetFillBlend()
                        ' Positions always come from ColorFillBlend, even when GetFillBlend
                        ' returns the click or disabled colors. Those arrays must have the same
                        ' length as ColorFillBlend's positions, because a ColorBlend whose colors
                        ' and positions differ in count is rejected when it is assigned to the
                        ' brush.
                        Colors.Positions = Me.ColorFillBlend.iPoint

                        PG.FocusScales = FocalPoints.FocusScales
                        ' FocalPoints.CenterPoint holds fractions of the control size. The default
                        ' of 0.5, 0.5 on a 90x25 control gives the point (45, 12.5).
                        PG.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint.X, Me.Height * FocalPoints.CenterPoint.Y)
                        PG.InterpolationColors = Colors
                        e.Graphics.FillPath(PG, ButtonPath)
                    End Using
                Case eFillType.GradientLinear
                    Using VGradientBrush As LinearGradientBrush = New Drawing2D.LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim Colors As New ColorBlend
                        Colors.Colors = GetFillBlend()
                        Colors.Positions = Me.ColorFillBlend.iPoint
                        VGradientBrush.InterpolationColors = Colors
                        e.Graphics.FillPath(VGradientBrush, ButtonPath)
                    End Using
            End Select
        End If


        ' The body is filled first and the border is stroked over its edge. Swapping the two would
        ' let the fill cover the inner half of the border.
        If _BorderShow And _BorderWidth > 0 Then
            Using gradBrush As LinearGradientBrush = New Drawing2D.LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim ci As New ColorBlend
                ci.Colors = BClr.iColor()
                ci.Positions = BClr.iPoint
                gradBrush.InterpolationColors = ci
                pen = New Pen(gradBrush, _BorderWidth)
                pen.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(pen, ButtonPath)
            pen.Dispose()
        End If

        Dim framePath As Drawing2D.GraphicsPath = GetFramePath()
        If _FrameShow And _FrameWidth > 0 Then
            Using gradBrush As LinearGradientBrush = New Drawing2D.LinearGradientBrush(ButtonArea, Color.White, Color.White, FrameShadeType)
                Dim ci As New ColorBlend
                ci.Colors = _FrameBlend.iColor()
                ci.Positions = _FrameBlend.iPoint
                gradBrush.InterpolationColors = ci
                pen = New Pen(gradBrush, _FrameWidth)
                pen.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(pen, framePath)
            pen.Dispose()
        End If

        '
        ' The FrameFillType determines how to fill the frame: GradientPath uses a
        ' color blend and a center for focusing the path, GradientLinear uses a
        ' color blend and a LinearGradientBrush, Solid uses the fill color
        ' and a SolidBrush
        '

        Select Case _FrameFillType
            ' This frame fill runs whether or not FrameShow is set, and it comes after the frame
            ' outline has been drawn.
            Case eFillType.Solid
                Using backBrush As SolidBrush = New SolidBrush(Me.FrameColorFillSolid())
                    e.Graphics.FillPath(backBrush, framePath)
                End Using
            Case eFillType.GradientPath
                Using backBrush As PathGradientBrush = New PathGradientBrush(framePath)
                    Dim ci As New ColorBlend
                    ci.Colors = Me.FrameColorFillBlend.iColor()
                    ci.Positions = Me.FrameColorFillBlend.iPoint
                    backBrush.FocusScales = FocalPoints.FocusScales
                    backBrush.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint.X, Me.Height * FocalPoints.CenterPoint.Y)
                    backBrush.InterpolationColors = ci
                    e.Graphics.FillPath(backBrush, framePath)
                End Using
            Case eFillType.GradientLinear
                Using backBrush As LinearGradientBrush = New Drawing2D.LinearGradientBrush(ButtonArea, Color.White, Color.White, FrameFillTypeLinear)
                    Dim ci As New ColorBlend
                    ci.Colors = Me.FrameColorFillBlend.iColor()
                    ci.Positions = Me.FrameColorFillBlend.iPoint
                    backBrush.InterpolationColors = ci
                    e.Graphics.FillPath(backBrush, framePath)
                End Using
        End Select

        'paint pointer or fill
        '
        ' This handles the drawing of the Pointer which is a part of the shape.pointer
        ' when selected as Line.
        '
        Dim LinePath As New Drawing2D.GraphicsPath
        ' PointerIntervals must not be zero. The division gives Double infinity, and CInt then
        ' throws OverflowException during paint.
        If Shape = pnl_PullDownMenu.eShape.Line Then
            'Get the intervals and adjusts the startposition
            Dim intervals As Integer = CInt((Me.Height - _pointerStartPos) / _pointerIntervals)

            ' CInt rounds rather than truncates. Example: Height 25, PointerStartPos 1,
            ' PointerIntervals 5 gives intervals = CInt(4.8) = 5 and top = 1 + 4 * 5 = 21.
            Dim top As Integer = _pointerStartPos + ((intervals - 1) * _pointerIntervals)

            LinePath.AddLine(New Drawing.Point(_pointerLinePos, 0), New Drawing.Point(_pointerLinePos, top))

            Dim linePen As Pen = New Pen(_pointerLineColor, _pointerLineWidth)
            Try
                e.Graphics.DrawPath(linePen, LinePath)
                '
                ' THIS PAINTS THE INDICATOR LINES
                '
                Dim start As Integer = CInt(_pointerLinePos - ((_pointerLineWidth / 2) - 0.5))
                Dim position As Integer = Nothing

                ' Each tick runs left from start to x = _frameOffsetLeft. start shifts the tick
                ' onto the middle of the vertical line: width 3 at PointerLinePos 10 gives 10 -
                ' (1.5 - 0.5) = 9. The loop draws intervals + 1 ticks, from PointerStartPos upward
                ' in steps of PointerIntervals.
                For i As Integer = 0 To intervals
                    position = _pointerStartPos + (i * _pointerIntervals)
                    e.Graphics.DrawLine(linePen, New Point(start, position), New Point(_frameOffsetLeft, position))
                Next
            Finally
                If linePen IsNot Nothing Then
                    linePen.Dispose()
                End If
            End Try
        End If

        ' TextArea is computed here, so this must run before the DrawString below.
        SetImageAndText(e.Graphics)

        'Dispose the path objects
        ButtonPath.Dispose()
        framePath.Dispose()
        LinePath.Dispose()
        ' The text is drawn last so that it sits above the fills, frame and pointer lines. The
        ' disabled colour is chosen at the top of OnPaint.
        Using textBrush As New SolidBrush(Clr1), textFormat As StringFormat = GetStringFormat(_TextAlign)
            e.Graphics.DrawString(Text, Font, textBrush, TextArea, textFormat)
        End Using

    End Sub

#End Region

#Region "Changer"

    ''' <summary>
    ''' Any failure, such as fnt being Nothing or Index being out of range, falls back to Calibri 12
    ''' regular.
    ''' </summary>
    Private Sub SetCurrentFont(ByVal Index As Int32)
        Try
            CurrentFont = daltaRa.eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        Catch ex As Exception
            CurrentFont = daltaRa.eFont.Font("Calibri", 12, FontStyle.Regular)
            Exit Sub
        End Try
    End Sub

    Private Sub ChangeFontName(ByVal fname As String)
        CurrentFont = daltaRa.eFont.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub

    Private Sub ChangeFontSize(ByVal fsize As Int32)
        CurrentFont = daltaRa.eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub

    ''' <summary>
    ''' A Val of 1 adds the style bits. Any other value toggles them with Xor, so a style that is
    ''' already present is removed.
    ''' </summary>
    Private Sub ChangeFontStyle(ByVal FStyle As FontStyle, Optional ByVal Val As Integer = 1)
        If Val = 1 Then
            CurrentFont = daltaRa.eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = daltaRa.eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub

    ''' <summary>
    ''' -1 is the marker for "use the default of 50", so -1 itself cannot be passed as a factor.
    ''' Each channel is clamped at 0, and the result is opaque whatever alpha C had. Example: (120,
    ''' 30, 200) becomes (70, 0, 150).
    ''' </summary>
    Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Int32 = -1) As Color
        'The Default shade, used to shade the borders and other areas
        Dim ShadeFactor As Integer
        If Not DisShadeFactor = -1 Then
            ShadeFactor = DisShadeFactor
        Else
            ShadeFactor = 50
        End If
        'The ShadeColor when Disabled
        Dim R As Int32 = C.R - ShadeFactor
        If R < 0 Then R = 0
        Dim B As Int32 = C.B - ShadeFactor
        If B < 0 Then B = 0
        Dim G As Int32 = C.G - ShadeFactor
        If G < 0 Then G = 0

        Return Color.FromArgb(R, G, B)
    End Function

    ''' <summary>
    ''' GetPath method returns the path for the button to be filled and used to create a clip object for disabled buttons
    ''' </summary>
    ''' <returns>Graphics path</returns>
    ''' <remarks></remarks>
    Private Function GetPath() As Drawing2D.GraphicsPath
        Return daltaRa.Controls.GetRoundedRectPath(ButtonArea, Corners, True)
    End Function

    Public Function GetFramePath() As Drawing2D.GraphicsPath
        'Declare variables
        Dim RetPath As New Drawing2D.GraphicsPath

        Dim PathWidth As Int32 = 0
        Dim pathHeight As Int32 = 0
        ' Example: with ButtonArea (0,0,89,24) and all offsets at 1, the frame runs from x 1 to 88
        ' and from y 1 to 23. The width and height are ButtonArea's minus both offsets on that
        ' axis, measured from the shifted X and Y.
        Dim XPathLoc As Int32 = CInt(Me.ButtonArea.X + _frameOffsetLeft)
        Dim YPathLoc As Int32 = CInt(Me.ButtonArea.Y + _frameOffsetTop)
        Dim pathNewWidth As Int32 = CInt(Me.ButtonArea.Width - _frameOffsetLeft - _frameOffsetRight)
        Dim pathNewHeight As Int32 = CInt(Me.ButtonArea.Height - _frameOffsetTop - _frameOffsetBottom)
        Dim Cut As Int32
        Dim tmpRadius As Int32
        ' Corner radii are checked against the whole ButtonArea, not against the smaller frame
        ' rectangle.
        Dim FrameCornersUse As CornersProperty = CheckCorners(Me.FrameCorners, ButtonArea)
        ' The path is traced clockwise from the top-left. Each side starts after the previous
        ' corner's value (Cut) and stops short of the next corner's radius. Radii are doubled
        ' because AddArc takes the arc's bounding square.
        With RetPath
            Cut = FrameCornersUse.UpperLeft
            tmpRadius = FrameCornersUse.UpperRight
            .AddLine(XPathLoc + Cut, YPathLoc, XPathLoc + pathNewWidth - tmpRadius, YPathLoc)
            If tmpRadius > 0 Then
                tmpRadius *= 2
                .AddArc(XPathLoc + pathNewWidth - tmpRadius, YPathLoc, tmpRadius, tmpRadius, 270, 90)
            End If
            Cut = FrameCornersUse.UpperRight
            tmpRadius = FrameCornersUse.LowerRight
            .AddLine(XPathLoc + pathNewWidth, YPathLoc + Cut, XPathLoc + pathNewWidth, YPathLoc + pathNewHeight - tmpRadius)
            If tmpRadius > 0 Then
                tmpRadius *= 2
                .AddArc(XPathLoc + pathNewWidth - tmpRadius, YPathLoc + pathNewHeight - tmpRadius, tmpRadius, tmpRadius, 0, 90)
            End If
            Cut = FrameCornersUse.LowerRight
            tmpRadius = FrameCornersUse.LowerLeft
            .AddLine(XPathLoc + pathNewWidth - Cut, YPathLoc + pathNewHeight, XPathLoc + tmpRadius, YPathLoc + pathNewHeight)
            If tmpRadius > 0 Then
                tmpRadius *= 2
                .AddArc(XPathLoc, YPathLoc + pathNewHeight - tmpRadius, tmpRadius, tmpRadius, 90, 90)
            End If
            Cut = FrameCornersUse.LowerLeft
            tmpRadius = FrameCornersUse.UpperLeft
            .AddLine(XPathLoc, YPathLoc + pathNewHeight - Cut, XPathLoc, YPathLoc + tmpRadius)
            If tmpRadius > 0 Then
                tmpRadius *= 2
                .AddArc(XPathLoc, YPathLoc, tmpRadius, tmpRadius, 180, 90)
            End If
        End With
        Return RetPath
    End Function

    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim ratio As Single
        ' Each pair of radii that shares a side is scaled down by the same ratio when their sum
        ' exceeds that side. Example: width 20 with UpperLeft 15 and UpperRight 15 gives a ratio
        ' of 0.667, so both become 10. If both are 0, the Single division gives infinity, the
        ' ratio is not below 1, and nothing changes.
        ratio = butRect.Width / (c.UpperLeft + c.UpperRight)
        If ratio < 1 Then
            c.UpperLeft = CShort(CInt(c.UpperLeft * ratio))
            c.UpperRight = CShort(CInt(c.UpperRight * ratio))
        End If
        ' UpperRight and the other corners each belong to two sides, so a later height check can
        ' shrink a value that the width check already reduced.
        ratio = butRect.Height / (c.UpperRight + c.LowerRight)
        If ratio < 1 Then
            c.UpperRight = CShort(CInt(c.UpperRight * ratio))
            c.LowerRight = CShort(CInt(c.LowerRight * ratio))
        End If
        ratio = butRect.Width / (c.LowerRight + c.LowerLeft)
        If ratio < 1 Then
            c.LowerRight = CShort(CInt(c.LowerRight * ratio))
            c.LowerLeft = CShort(CInt(c.LowerLeft * ratio))
        End If
        ratio = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If ratio < 1 Then
            c.UpperLeft = CShort(CInt(c.UpperLeft * ratio))
            c.LowerLeft = CShort(CInt(c.LowerLeft * ratio))
        End If
        Return c
    End Function

    ''' <summary>
    ''' The caller owns the StringFormat that is returned. Each ContentAlignment is mapped to a
    ''' horizontal Alignment and a vertical LineAlignment.
    ''' </summary>
    Private Function GetStringFormat(ByVal ctrlalign As ContentAlignment) As StringFormat
        'Declare variables
        Dim RetStrFmt As New StringFormat

        ' Set the alignment for the Text string
        Select Case ctrlalign
            Case ContentAlignment.MiddleCenter
                RetStrFmt.LineAlignment = StringAlignment.Center
                RetStrFmt.Alignment = StringAlignment.Center
            Case ContentAlignment.MiddleLeft
                RetStrFmt.LineAlignment = StringAlignment.Center
                RetStrFmt.Alignment = StringAlignment.Near
            Case ContentAlignment.MiddleRight
                RetStrFmt.LineAlignment = StringAlignment.Center
                RetStrFmt.Alignment = StringAlignment.Far
            Case ContentAlignment.TopCenter
                RetStrFmt.LineAlignment = StringAlignment.Near
                RetStrFmt.Alignment = StringAlignment.Center
            Case ContentAlignment.TopLeft
                RetStrFmt.LineAlignment = StringAlignment.Near
                RetStrFmt.Alignment = StringAlignment.Near
            Case ContentAlignment.TopRight
                RetStrFmt.LineAlignment = StringAlignment.Near
                RetStrFmt.Alignment = StringAlignment.Far
            Case ContentAlignment.BottomCenter
                RetStrFmt.LineAlignment = StringAlignment.Far
                RetStrFmt.Alignment = StringAlignment.Center
            Case ContentAlignment.BottomLeft
                RetStrFmt.LineAlignment = StringAlignment.Far
                RetStrFmt.Alignment = StringAlignment.Near
            Case ContentAlignment.BottomRight
                RetStrFmt.LineAlignment = StringAlignment.Far
                RetStrFmt.Alignment = StringAlignment.Far
        End Select

        Return (RetStrFmt)
    End Function

    Private Sub SetImageAndText(ByVal g As System.Drawing.Graphics)
        TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
    End Sub

    ''' <summary>
    ''' Near and Far keep a 2-pixel gap from the edge. Example: an area of 90x25 with a 16x16 image
    ''' at MiddleCenter gives (37, 4.5).
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim retPoint As PointF
        Dim LeftBoundOffset As Int32 = 2
        Dim TopBoundOffset As Int32 = 2
        Select Case sf.Alignment
            Case StringAlignment.Center
                retPoint.X = ((Area.Width - ImageArea.Width) / 2)
            Case StringAlignment.Near
                retPoint.X = LeftBoundOffset
            Case StringAlignment.Far
                retPoint.X = Area.Width - ImageArea.Width - LeftBoundOffset
        End Select
        Select Case sf.LineAlignment
            Case StringAlignment.Center
                retPoint.Y = ((Area.Height - ImageArea.Height) / 2)
            Case StringAlignment.Near
                retPoint.Y = TopBoundOffset
            Case StringAlignment.Far
                retPoint.Y = Area.Height - ImageArea.Height - TopBoundOffset
        End Select
        Return retPoint
    End Function

    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Int32) As Color
        Dim tempRB As Int32
        Dim tempB As Int32
        Dim tempGB As Int32
        ' A Transparent colour or a degree of 0 is returned unchanged. Otherwise the result is
        ' fully opaque, because FromArgb is given only R, G and B.
        If DimColor = Color.Transparent Or DimDegree = 0 Then
            Return DimColor
        End If
        ' A positive degree lightens and a negative degree darkens. Each channel is clamped to
        ' 0..255. Example: (250, 100, 10) with a degree of 20 becomes (255, 120, 30).
        tempRB = CInt(DimColor.R) + DimDegree
        ' tempB holds green and tempGB holds blue. The final FromArgb still passes them in R, G, B
        ' order.
        tempB = CInt(DimColor.G) + DimDegree
        tempGB = CInt(DimColor.B) + DimDegree
        'Make sure we are within the limits
        If tempRB > CInt(255) Then tempRB = CInt(255)
        If tempB > CInt(255) Then tempB = CInt(255)
        If tempGB > CInt(255) Then tempGB = CInt(255)
        If tempRB < CInt(0) Then tempRB = CInt(0)
        If tempB < CInt(0) Then tempB = CInt(0)
        If tempGB < CInt(0) Then tempGB = CInt(0)
        'Return ColorDimmed
        Return Color.FromArgb(tempRB, tempB, tempGB)
    End Function

    ''' <summary>
    ''' The weights add up to 1, so white stays white. Alpha is kept. Example: pure red gives
    ''' CInt(76.5), which rounds to even, so 76.
    ''' </summary>
    Public Function GrayTheColor(ByVal GrayColor As Color) As Color
        ' perceptual grayscale 
        Dim C As Int32 = CInt(GrayColor.R * 0.3R + GrayColor.G * 0.59R + GrayColor.B * 0.11R)
        Return Color.FromArgb(CInt(GrayColor.A), C, C, C)
    End Function

    ''' <summary>
    ''' When disabled, this returns _DisabledBlend (the normal blend while none is set) whatever
    ''' HLState is. When enabled, HLState (toggled by Timer1) chooses between the click blend and
    ''' the normal blend.
    ''' </summary>
    Private Function GetFillBlend() As Color()
        If Me.Enabled = True Then
            If _HLState Then
                Return _HLColorCLick.iColor
            Else
                Return Me._ColorFillBlend.iColor()
            End If
        ElseIf _DisabledBlend Is Nothing Then
            Return Me._ColorFillBlend.iColor()
        Else
            Return _DisabledBlend
        End If
    End Function

    ''' <summary>
    ''' This follows the same selection as GetFillBlend, but for the Solid fill type.
    ''' </summary>
    Private Function GetFill() As Color
        If Me.Enabled = True Then
            If _HLState Then
                Return _HLColorCLickSolid
            Else
                Return Me._ColorFillSolid
            End If
        Else
            Return _DisabledSolid
        End If
    End Function

#End Region

#Region "InternalEvents"

    Private Sub Button_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
    End Sub

    Private Sub Button_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
    End Sub

    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
    End Sub

    ''' <summary>
    ''' Press handling runs on MouseDown, so ButCLick fires on press rather than on release.
    ''' </summary>
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A press is refused when this control is Locked, or when CanLock is set and the session
        ' user is locked. The refusal is written to the audit trail, and it returns before
        ' ButCLick is raised or any press state changes.
        If Me.Locked Or (_CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & Chr(9) & " Button Locked: " & Chr(9) & "Arrow")
            Exit Sub
        End If
        ' This runs for every press that gets past the lock check, including presses made while
        ' help mode is active.
        ActiveSession.SetNextLogoff(0)
        TempDat = AppGlobals.MyActiveForm & Chr(9) & " Button Press: " & Chr(9) & "Arrow"
        ' In help mode the press is not raised and ButPressed stays False, so the matching MouseUp
        ' takes the help branch and logs no "Button Up".
        If Help_ButMode Then Exit Sub
        ' This must be set before the event is raised, because MouseUp writes the "Button Up"
        ' audit line only when this flag is True.
        ButPressed = True
        RaiseEvent ButCLick(Me, e)
        ' Refresh paints at once rather than waiting for the queue, so any state the ButCLick
        ' handler changed is shown right away. The audit write comes after the handler has
        ' returned.
        Me.Refresh()
        SysAudit.WriteAuditButton(TempDat)
    End Sub

    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    End Sub

    Private Sub Button_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' When help mode is active, the release ends it: the help button's flashing and highlight
        ' are cleared, and no "Button Up" line is logged for this control.
        If Help_ButMode Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & Chr(9) & " Help Active")
            ActiveHelpBut_New.Flashrate = 0.0
            ActiveHelpBut_New.HLState = False
            Help_ButMode = False
            Dim h As New frmHelp()
            h.Dispose()
            h = Nothing
        Else
            If ButPressed = True Then
                TempDat = AppGlobals.MyActiveForm & Chr(9) & " Button Up: " & Chr(9) & "Arrow"
                SysAudit.WriteAuditButton(TempDat)
            End If
            ' This is reset after every release outside help mode, so a later MouseUp without a
            ' matching accepted MouseDown logs nothing.
            ButPressed = False
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Each tick flips _HLState. GetFill and GetFillBlend then switch between the normal and
        ' click colors, which makes the button flash. The field is written directly, so the paint
        ' has to be requested here.
        If _HLState Then
            _HLState = False
        Else
            _HLState = True
        End If
        Invalidate()
    End Sub

    <DllImport("user32", EntryPoint:="SendMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    End Function

#End Region

#Region "Clone"

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is a shallow copy. Fonts, blend objects, corner settings and timers are
        ' shared with the original, not duplicated.
        Return MemberwiseClone()
    End Function

#End Region


End Class
