Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
<Serializable()> Partial Public Class pnl_PullDownMenu
    Inherits Control
    Implements ICloneable
    Private Imagept As PointF
    Private ButtonArea As RectangleF
    Private TextArea As RectangleF
    Private TextArea2 As RectangleF
    Private TextArea3 As RectangleF
    Private TextArea4 As RectangleF
    Private ImageArea As RectangleF
    Private ImageSizeUse As Size
    Private LineOffset As Single = 0
    Private _HoverColorBlend() As Color
    Private _ClickColorBlend() As Color
    Private _DisabledBlend() As Color
    Private _HoverColorSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color
    Private rectSideImage As Rectangle
    Private TempDat As String
    Private TempMoving As Boolean
    Private DefaultFillType As eFillType
    Public Event ButCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Private StartYVal As Single
    Private StartXVal As Single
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
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)
    Private fnt() As Font

    Private CurrentFont As Font
    ''' <summary>
    ''' True from mouse down until mouse up.
    ''' </summary>
    Private ButPressed As Boolean = False
    'Button properties Private   
    Private _Corners As New CornersProperty
    Private _Shape As eShape = eShape.Rectangle
    Private _HLStyle As eHLStyle = eHLStyle.Normal
    Private _HLState As Boolean = False
    Private _Index As Integer = 0
    Private _Locked As Boolean = False
    'button border Private properties
    Private _BorderShow As Boolean = True
    Private _BorderWidth As Integer = 1
    Private _BorderShadeType As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    'Fill Type
    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
    'button background  Private properties
    Private _FillType As eFillType = eFillType.GradientLinear
    Private _FillTypeLinear As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = Color.Transparent
    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, _
                                New Single() {0.0F, 0.5F, 1.0F})
    'hlColorClick   
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                New Single() {0.0F, 0.5F, 1.0F})
    Private _HLColorCLickSolid As Color = SystemColors.Control
    'button Frame  Private Properties
    Private _FrameShow As Boolean = True
    Private _FrameWidth As Integer = 1
    Private _FrameShadeType As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _FrameBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
    'Frame path Corners  Private Properties
    Private _FrameCorners As New CornersProperty
    Private _frameOffsetLeft As Integer = 1
    Private _frameOffsetTop As Integer = 1
    Private _frameOffsetRight As Integer = 1
    Private _frameOffsetBottom As Integer = 1
    'button interior Private Properties
    Private _FrameFillType As eFillType = eFillType.GradientLinear
    Private _FrameFillTypeLinear As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _frameColorFillSolid As Color = SystemColors.Control
    Private _frameColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, _
                                New Single() {0.0F, 0.5F, 1.0F})
    'Pointer Private Properties
    Private _pointerLineWidth As Integer = 1
    Private _pointerLineColor As Color = Color.White
    Private _pointerLinePos As Integer = 1
    Private _pointerStartPos As Integer = 1
    Private _pointerIntervals As Integer = 1

    'Text area Private properties
    Private _Text As String = ""
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As New Padding(2)

    'text auxiliary properties
    Private _AuxText As String = ""
    Private _AuxFont As Font = New System.Drawing.Font("Calibri", CSng(SysTools.sn(10)), System.Drawing.FontStyle.Regular)
    Private _AuxForeColor As Color = Color.Gray
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _AuxTextMargin As New Padding(2)
    Private _AuxSpacePercent As Single
    'others button  Private properties
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
    Private _HelpIndex As String
    Private _CanLock As Boolean = True
    '-------------Disabled property
    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    'Private Fill Blend properties
    Private _FocalPoints As New cFocalPoints(0.5F, 0.5F, 0.0F, 0.0F)
    Sub New()
        InitializeComponent()
        ' UserPaint and AllPaintingInWmPaint leave all drawing to OnPaint.
        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent below,
        ' or that assignment throws.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        Me.Size = New System.Drawing.Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Bold)
    End Sub
    ''' <summary>
    ''' MemberwiseClone is shallow, so fonts, blends, corner objects and timers are shared between a
    ''' clone and its source.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MyBase.MemberwiseClone()
    End Function
    '----------------------------------- Button Properties 
    ''' <summary>
    ''' Corners of the button path.
    ''' </summary>
    Public Property Corners() As CornersProperty
        Get
            Return Me._Corners
        End Get
        Set(ByVal Value As CornersProperty)
            Me._Corners = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary> ShapeBtn specifies button shape.
    ''' Can be Rectangle or Line.</summary>
    Public Property Shape() As eShape
        Get
            Return Me._Shape
        End Get
        Set(ByVal value As eShape)
            Me._Shape = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Button Highlight style
    ''' </summary>
    ''' <value>Normal</value>
    Public Property HLStyle() As eHLStyle
        Get
            Return Me._HLStyle
        End Get
        Set(ByVal value As eHLStyle)
            Me._HLStyle = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>Highlight the Button</summary>
    Public Property HLState() As Boolean
        Get
            Return Me._HLState
        End Get
        Set(ByVal value As Boolean)
            Me._HLState = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary> Control Index on the form </summary>
    Public Property Index() As Integer
        Get
            Return Me._Index
        End Get
        Set(ByVal value As Integer)
            ' Index is only stored and does not affect painting.
            Me._Index = value
        End Set
    End Property
    ''' <summary>Locked button True or False</summary>
    Public Property Locked() As Boolean
        Get
            Return Me._Locked
        End Get
        Set(ByVal value As Boolean)
            Me._Locked = value
            Me.Invalidate()
        End Set
    End Property
#Region " Button border Property "
    ''' <summary>
    ''' Show Button Border?
    ''' </summary>
    Public Property BorderShow() As Boolean
        Get
            Return Me._BorderShow
        End Get
        Set(ByVal value As Boolean)
            Me._BorderShow = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>Button border Pen width?</summary>
    Public Property BorderWidth() As Integer
        Get
            Return Me._BorderWidth
        End Get
        Set(ByVal value As Integer)
            Me._BorderWidth = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the direction in which the border gradient is drawn
    ''' </summary>
    ''' <returns>An enumeration value: LinearGradientMode.Horizontal,Vertical, ForwardDiagonal,BackwardDiagonal,Default</returns>
    Public Property BorderShadeType() As LinearGradientMode
        Get
            Return Me._BorderShadeType
        End Get
        Set(ByVal value As LinearGradientMode)
            Me._BorderShadeType = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or get the Blend for a gradient
    ''' </summary>
    ''' <value> ColorBlend</value>
    ''' <remarks>
    ''' With Blends you can create muli-colored gradients and set positioning
    ''' </remarks>
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return Me._BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            Me._BorderFillBlend = value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region " Button background Property "
    '***** Gradients can be Linear,Path.
    '***** Linear gradients fill paths using a Linear Blend.
    '***** Path  gradients blend colors from the center point of a path 
    '***** to the points on the bound path.
    '***** A solid color fill uses a Solid brush.

    ''' <summary>
    ''' Gets or sets the Path interior
    '''   Can be Solid, GradientLinear or GradientPath  
    ''' ***** Linear gradients fill paths using a Linear Blend.
    ''' ***** Path  gradients blend colors from the center point of a path 
    ''' ***** to the points on the bound path.
    ''' ***** A solid color fill uses a Solid brush. 
    ''' </summary>
    Public Property FillType() As eFillType
        Get
            Return Me._FillType
        End Get
        Set(ByVal value As eFillType)
            Me._FillType = value
            ' Keeps DefaultFillType in step with FillType so a change shows on the next paint even
            ' before OnPaint resyncs it.
            DefaultFillType = _FillType
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the direction in which the linear gradient is drawn
    ''' Return : An enumeration value: LinearGradientMode.Horizontal,Vertical,
    ''' ForwardDiagonal,BackwardDiagonal,Default
    ''' </summary>
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return Me._FillTypeLinear
        End Get
        Set(ByVal value As LinearGradientMode)
            Me._FillTypeLinear = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or get the ColorFill a Solid Brush Color
    ''' </summary>
    Public Property [ColorFillSolid]() As Color
        Get
            Return Me._ColorFillSolid
        End Get
        Set(ByVal value As Color)
            Me._ColorFillSolid = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or get the ColorFill blend for this button
    ''' </summary>
    Public Property [ColorFillBlend]() As DaltaraControlClass
        Get
            Return Me._ColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            Me._ColorFillBlend = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or get the Blend for the Button Clicking.
    ''' </summary>
    ''' <remarks>Colors and positions for clicked button</remarks>
    <Category("Appearance Button"), Description("The ColorBlend used to fill the Button when the Mouse is down")> _
     Public Property HLColorClick() As DaltaraControlClass
        Get
            Return Me._HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            ' Unlike most setters, this one does not invalidate. A new click blend shows only on
            ' the next repaint.
            Me._HLColorCLick = value
        End Set
    End Property
    ''' <summary>
    ''' Set or get the Solid Color for the Button Clicking.
    ''' </summary>
    ''' <remarks>Solid color for clicked button</remarks>
    <Category("Appearance Button"), Description("The Solid Color used to fill the Button when the Mouse is down")>
    Public Property HLColorClickSolid() As Color
        Get
            Return Me._HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            ' No Invalidate here either. The new color appears at the next repaint.
            Me._HLColorCLickSolid = value
        End Set
    End Property

#End Region

#Region " Button Frame Property "
    ''' <summary>
    ''' Show Button Frame? Border inside button with 3D effect
    ''' </summary>
    Public Property FrameShow() As Boolean
        Get
            Return Me._FrameShow
        End Get
        Set(ByVal value As Boolean)
            Me._FrameShow = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Button frame inside border Pen width.
    ''' </summary>
    Public Property FrameWidth() As Integer
        Get
            Return Me._FrameWidth
        End Get
        Set(ByVal value As Integer)
            Me._FrameWidth = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the direction in which the Frame gradient is drawn
    ''' </summary>
    ''' <returns>An enumeration value: LinearGradientMode.Horizontal,Vertical, ForwardDiagonal,BackwardDiagonal,Default</returns>
    Public Property FrameShadeType() As LinearGradientMode
        Get
            Return Me._FrameShadeType
        End Get
        Set(ByVal value As LinearGradientMode)
            Me._FrameShadeType = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or get the Blend for a gradient
    ''' return : ColorBlend
    ''' With Blends you can create muli-colored gradients and set positioning
    ''' </summary>
    Public Property FrameBlend() As DaltaraControlClass
        Get
            Return Me._FrameBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            Me._FrameBlend = value
            Me.Invalidate()
        End Set
    End Property
#End Region

#Region " Frame Path Corners Property "
    ''' <summary>
    ''' Corners of the inner frame path. Works separately from border
    ''' </summary>
    Public Property FrameCorners() As CornersProperty
        Get
            Return Me._FrameCorners
        End Get
        Set(ByVal Value As CornersProperty)
            Me._FrameCorners = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Set the Interior offsets
    ''' FrameOffsets(Left,Top,Right,Bottom)
    ''' </summary>
    Public Sub FrameOffsets(ByVal FrameOffsetLeft As Integer, ByVal FrameOffsetTop As Integer, ByVal FrameOffsetRight As Integer, ByVal FrameOffsetBottom As Integer)
        ' Offsets are stored without Invalidate. Call Invalidate or Refresh afterwards to see the
        ' new frame.
        _frameOffsetLeft = FrameOffsetLeft
        _frameOffsetTop = FrameOffsetTop
        _frameOffsetRight = FrameOffsetRight
        _frameOffsetBottom = FrameOffsetBottom
    End Sub
#End Region

#Region " Background Frame Property "
    ''' <summary>
    ''' Gets or sets the background type to draw in the Interior of the button.
    ''' Can be Solid, GradientLinear or GradientPath  
    ''' ***** Linear gradients fill paths using a Linear Blend.
    ''' ***** Path  gradients blend colors from the center point of a path 
    ''' ***** to the points on the bound path.
    ''' ***** A solid color fill uses a Solid brush. 
    ''' </summary>
    Public Property FrameFillType() As eFillType
        Get
            Return Me._FrameFillType
        End Get
        Set(ByVal value As eFillType)
            Me._FrameFillType = value
            DefaultFillType = _FillType
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Sets the direction in which the Interior linear gradient is drawn. 
    ''' Can be Horizontal, Vertical, ForwardDiagonal, BackwardDiagonal or Default
    ''' </summary>
    Public Property [FrameFillTypeLinear]() As Drawing2D.LinearGradientMode
        Get
            Return Me._FrameFillTypeLinear
        End Get
        Set(ByVal value As Drawing2D.LinearGradientMode)
            Me._FrameFillTypeLinear = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    '''Set or get the Interior a Solid Brush Color
    ''' </summary>
    Public Property [FrameColorFillSolid]() As Color
        Get
            Return Me._frameColorFillSolid
        End Get
        Set(ByVal value As Color)
            Me._frameColorFillSolid = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set for get the Interior path gradient generated by multiple colors
    ''' </summary>
    Public Property FrameColorFillBlend() As DaltaraControlClass
        Get
            Return Me._frameColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            Me._frameColorFillBlend = Value
            Me.Invalidate()
        End Set
    End Property
#End Region

#Region " Pointer Properties "
    Public Property PointerLineWidth() As Integer
        Get
            Return Me._pointerLineWidth
        End Get
        Set(ByVal Value As Integer)
            Me._pointerLineWidth = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property PointerLineColor() As Color
        Get
            Return Me._pointerLineColor
        End Get
        Set(ByVal Value As Color)
            Me._pointerLineColor = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property PointerLinePos() As Integer
        Get
            Return Me._pointerLinePos
        End Get
        Set(ByVal Value As Integer)
            Me._pointerLinePos = Value
            Me.Invalidate()
        End Set
    End Property

    Public Property PointerStartPos() As Integer
        Get
            Return Me._pointerStartPos
        End Get
        Set(ByVal Value As Integer)
            Me._pointerStartPos = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property PointerIntervals() As Integer
        Get
            Return Me._pointerIntervals
        End Get
        Set(ByVal Value As Integer)
            Me._pointerIntervals = Value
            Me.Invalidate()
        End Set
    End Property
#End Region

#Region "Text properties of the button "
    ''' <summary>
    ''' Set or get the Text of the button
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return Me._Text
        End Get
        Set(ByVal Value As String)
            Me._Text = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Text alignment
    ''' </summary>
    Public Property TextAlign() As ContentAlignment
        Get
            Return Me._TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            Me._TextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Text Margin
    ''' </summary>
    Public Property TextMargin() As Padding
        Get
            Return Me._TextMargin
        End Get

        Set(ByVal Value As Padding)
            Me._TextMargin = Value
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "Auxiliary Text "
    '**** Get or Set the Auxiliary text for the Button
    Public Property AuxText() As String
        Get
            Return Me._AuxText
        End Get
        Set(ByVal Value As String)
            Me._AuxText = Value
            Me.Invalidate()
        End Set
    End Property
    '*** Get or Set the Aux Text Font 
    Public Property AuxFont() As System.Drawing.Font
        Get
            Return Me._AuxFont
        End Get
        Set(ByVal Value As Font)
            Me._AuxFont = Value
            Me.Invalidate()
        End Set
    End Property
    '*** Get or Set the AuxText Font color
    Public Property AuxForeColor() As System.Drawing.Color
        Get
            Return Me._AuxForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me._AuxForeColor = Value
            Me.Invalidate()
        End Set
    End Property
    ' Set or Get the Alignment for Auxiliary text in the Button
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return Me._AuxTextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            Me._AuxTextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or Get the margin for Auxiliary text 
    ''' </summary>
    Public Property AuxTextMargin() As Padding
        Get
            Return Me._AuxTextMargin
        End Get
        Set(ByVal Value As Padding)
            Me._AuxTextMargin = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or Get the AuxiliaryText %, space betwenn user text and auxiliary text
    ''' </summary>
    Public Property AuxSpacePercent() As Single
        Get
            ' Stored as a fraction and exposed as a percentage. For example, setting 25 stores
            ' 0.25 and reading returns 25.
            Return Me._AuxSpacePercent * 100
        End Get
        Set(ByVal Value As Single)
            Me._AuxSpacePercent = Value / 100
            Me.Invalidate()
        End Set
    End Property
#End Region

#Region "TextSmoothing"
    ''' <summary>
    ''' Set or get the quality of Smoothing for the text
    ''' </summary>
    Public Property TextSmoothingMode() As TextRenderingHint
        Get
            Return Me._TextSmoothingMode
        End Get
        Set(ByVal Value As TextRenderingHint)
            Me._TextSmoothingMode = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Get or Set the Help file message index
    ''' </summary>
    <Category("Appearance Button"), Description("Get or Set the Help file message index")>
    Public Property [HelpIndex]() As String
        Get
            Return Me._HelpIndex
        End Get
        Set(ByVal Value As String)
            Me._HelpIndex = Value
        End Set
    End Property
#End Region
    ''' <summary>Get or set if we can lock the button</summary>
    Public Property CanLock() As Boolean
        Get
            Return Me._CanLock
        End Get
        Set(ByVal value As Boolean)
            Me._CanLock = value
        End Set
    End Property
    'Button Disabled properties
    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return Me._DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            Me._DisBorderFillBlend = Value
            Me.Invalidate()
        End Set
    End Property
    'Button disabled text color 
    Public Property DisabledTextCol() As Color
        Get
            Return Me._DisabledTextCol
        End Get
        Set(ByVal Value As Color)
            Me._DisabledTextCol = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Set or get the Focal Points for Path Fill gradient Color
    ''' </summary>
    Public Property FocalPoints() As cFocalPoints
        Get
            Return Me._FocalPoints
        End Get
        Set(ByVal Value As cFocalPoints)
            _FocalPoints = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Paint order is background fill, border, frame stroke, frame interior, pointer line, then
    ''' caption. Each later step draws over the earlier ones.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        ' Reset at the start of each paint so no offset carries over from a previous paint.
        LineOffset = 0.0F
        Dim Pn As Pen
        Dim bor As DaltaraControlClass
        Dim foreC As System.Drawing.Color
        Dim AforeC As System.Drawing.Color
        If Me.Enabled Then
            bor = _BorderFillBlend
            foreC = ForeColor
            AforeC = _AuxForeColor
            ' DefaultFillType is refreshed only while enabled. A disabled control keeps painting
            ' with the last fill type it had.
            DefaultFillType = FillType
        Else
            bor = _DisBorderFillBlend
            foreC = _DisabledTextCol
            AforeC = _DisabledTextCol
        End If
        ' With a border, the area is one pixel narrower and shorter, so the inset pen stays inside
        ' the client area. For example, 90x25 becomes 0,0,89,24 before Padding is applied.
        If BorderShow And BorderWidth > 0 Then
            ButtonArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If
        Dim PathFill As GraphicsPath = Me.GetPath
        Dim FramePath As GraphicsPath
        Dim Gp As GraphicsPath
        ' A BackgroundImage suppresses only the background fill. The border, the frame and the
        ' text are still drawn over it.
        If Me.BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using B As Brush = New SolidBrush(GetFill)
                        e.Graphics.FillPath(B, PathFill)
                    End Using
                Case eFillType.GradientPath
                    Using PgBrush As New PathGradientBrush(PathFill)
                        Dim ColorB1 As New ColorBlend
                        ColorB1.Colors = Me.GetFillBlend
                        ' Positions always come from ColorFillBlend, even when GetFillBlend
                        ' returns the click colors instead. The click blend therefore needs the
                        ' same number of colors as ColorFillBlend has positions. GDI+ rejects a
                        ' ColorBlend whose arrays differ in length or whose positions do not start
                        ' at 0 and end at 1.
                        ColorB1.Positions = Me.ColorFillBlend.iPoint
                        PgBrush.FocusScales = FocalPoints.FocusScales()
                        ' The centre is scaled by the whole control size, not by ButtonArea. For
                        ' example, focal centre 0.5,0.5 on a 90x25 control puts it at 45,12.5.
                        PgBrush.CenterPoint = New PointF((Width * FocalPoints.CenterPoint().X), (Height * FocalPoints.CenterPoint().Y))
                        PgBrush.InterpolationColors = ColorB1
                        e.Graphics.FillPath(PgBrush, PathFill)
                    End Using
                Case eFillType.GradientLinear
                    ' The two White end colors are placeholders. InterpolationColors replaces them
                    ' before the fill.
                    Using LGBrush As New Drawing2D.LinearGradientBrush(ButtonArea, _
                               Color.White, Color.White, FillTypeLinear)
                        'Draw ColorBlend on LineraGradientBrush.
                        Dim ColorB1 As New ColorBlend
                        ColorB1.Colors = Me.GetFillBlend
                        ColorB1.Positions = Me.ColorFillBlend.iPoint
                        LGBrush.InterpolationColors = ColorB1
                        e.Graphics.FillPath(LGBrush, PathFill)
                    End Using
            End Select
        End If
        If BorderShow And BorderWidth > 0 Then
            Using Lgbrush As New Drawing2D.LinearGradientBrush(ButtonArea, _
                        Color.White, Color.White, BorderShadeType)
                'Draw ColorBlend on LinearGradientBrush.
                Dim ColorB As New ColorBlend
                ColorB.Colors = bor.iColor
                ColorB.Positions = bor.iPoint
                Lgbrush.InterpolationColors = ColorB
                Pn = New Pen(Lgbrush, _BorderWidth)
                ' Inset alignment keeps the stroke inside PathFill, so a wide border does not
                ' spill past the control edge.
                Pn.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(Pn, PathFill)
            Pn.Dispose()
        End If
        ' FramePath is built even when FrameShow is off, because the frame interior below is
        ' filled in every case.
        FramePath = Me.GetFramePath
        If FrameShow And FrameWidth > 0 Then
            Using Lgbrush As New Drawing2D.LinearGradientBrush(ButtonArea, _
                   Color.White, Color.White, FrameShadeType)
                'Draw ColorBlend on LinearGradientBrush.
                Dim ColorB2 As New ColorBlend
                ColorB2.Colors = FrameBlend.iColor
                ColorB2.Positions = FrameBlend.iPoint
                Lgbrush.InterpolationColors = ColorB2
                Pn = New Pen(Lgbrush, _FrameWidth)
                Pn.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(Pn, FramePath)
            Pn.Dispose()
        End If
        '//////End FramePath
        Select Case _FrameFillType
            Case eFillType.Solid
                Using B As Brush = New SolidBrush(FrameColorFillSolid)
                    e.Graphics.FillPath(B, FramePath)
                End Using
            Case eFillType.GradientPath
                'Create ColorBlend  
                Using PgBrush As New PathGradientBrush(FramePath)
                    Dim ColorB As New ColorBlend
                    ColorB.Colors = FrameColorFillBlend.iColor
                    ColorB.Positions = FrameColorFillBlend.iPoint
                    PgBrush.FocusScales = FocalPoints.FocusScales()
                    PgBrush.CenterPoint = New PointF((Width * FocalPoints.CenterPoint().X), Height * FocalPoints.CenterPoint().Y)
                    PgBrush.InterpolationColors = ColorB
                    e.Graphics.FillPath(PgBrush, FramePath)
                End Using
            Case eFillType.GradientLinear
                'Create LineraGradientBrush.
                Using Lgbrush As New Drawing2D.LinearGradientBrush(ButtonArea, _
                       Color.White, Color.White, FrameFillTypeLinear)
                    'Draw ColorBlend on LinearGradientBrush.
                    Dim ColorB As New ColorBlend
                    ColorB.Colors = FrameColorFillBlend.iColor
                    ColorB.Positions = FrameColorFillBlend.iPoint
                    Lgbrush.InterpolationColors = ColorB
                    e.Graphics.FillPath(Lgbrush, FramePath)
                End Using
        End Select
        '////////////////END switch for the frame inner
        '///////////////----now we will draw the lines/////////////
        Gp = New Drawing2D.GraphicsPath
        If Shape = eShape.Line Then
            Dim XbEndDraw As Integer
            Dim XbStartDraw As Integer
            ' Number of tick steps below PointerStartPos, rounded by CInt. For example, Height 25,
            ' start 1, interval 4 gives 24/4 = 6, so seven ticks are drawn at y = 1, 5, ... 25.
            ' PointerIntervals must not be zero: the division gives Infinity and CInt then throws
            ' OverflowException.
            Dim tt As Integer = CInt((Height - PointerStartPos) / PointerIntervals)
            ' The vertical pointer line stops at the second-to-last tick (1 + 5*4 = 21 in the
            ' example above), while the loop below draws ticks through index tt.
            XbEndDraw = PointerStartPos + ((tt - 1) * PointerIntervals)
            Gp.AddLine(New Point(PointerLinePos, 0), New Point(PointerLinePos, XbEndDraw))
            Using BtPn As New Pen(PointerLineColor, PointerLineWidth)
                e.Graphics.DrawPath(BtPn, Gp)
                ' Moves the tick start to the left edge of the pointer pen. For example, width 3
                ' at position 10 gives 10 - (1.5 - 0.5) = 9.
                XbStartDraw = CInt(PointerLinePos - ((PointerLineWidth / 2) - 0.5))
                For i As Integer = 0 To tt
                    XbEndDraw = PointerStartPos + (i * PointerIntervals)
                    ' Each tick runs leftward from the pointer line to the x position of the left
                    ' frame offset.
                    e.Graphics.DrawLine(BtPn, New Point(XbStartDraw, XbEndDraw), New Point(_frameOffsetLeft, XbEndDraw))
                Next
            End Using
        End If
        '//////////////////////Set the text area
        Me.SetImageAndText(e.Graphics)
        PathFill.Dispose()
        FramePath.Dispose()
        Gp.Dispose()
        Using TextBrush As New SolidBrush(foreC), TextFormat As StringFormat = Me.GetStringFormat(TextAlign)
            e.Graphics.DrawString(Text, Font, TextBrush, TextArea, _
                                  TextFormat)
        End Using
    End Sub
    ''' <summary>
    ''' Any failure, such as an unset font array or an index out of range, falls back to Calibri 12
    ''' regular.
    ''' </summary>
    Private Sub SetCurrentFont(ByVal Index As Integer)
        Try
            CurrentFont = New System.Drawing.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        Catch ex As Exception
            CurrentFont = New System.Drawing.Font("Calibri", 12, System.Drawing.FontStyle.Regular)
        End Try
    End Sub
    Private Sub ChangeFontName(ByVal fname As String)
        CurrentFont = New System.Drawing.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub
    Private Sub ChangeFontSize(ByVal fsize As Integer)
        CurrentFont = New System.Drawing.Font(CurrentFont.Name, CType(fsize, Single), CurrentFont.Style)
    End Sub
    ''' <summary>
    ''' Val = 1 adds the style with Or. Any other value toggles it with Xor. For example,
    ''' Bold|Italic toggled by Bold gives Italic.
    ''' </summary>
    Private Sub ChangeFontStyle(ByVal FStyle As System.Drawing.FontStyle, Optional ByVal Val As Integer = 1)
        If Val = 1 Then
            CurrentFont = New System.Drawing.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = New System.Drawing.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub
    ''' <summary>
    ''' Lowers R, G and B by the factor (50 when it is left at -1) and clamps each at 0. For
    ''' example, (40,120,200) becomes (0,70,150). The result is always opaque. Only the lower bound
    ''' is clamped, so the factor is expected to be zero or positive.
    ''' </summary>
    Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
        Dim t As Integer
        Dim DS As Integer
        Dim DSb As Integer
        Dim DSc As Integer

        If DisShadeFactor <> -1 Then
            t = DisShadeFactor
        Else
            t = 50
        End If

        DS = C.R - t
        If DS < 0 Then DS = 0

        DSb = C.B - t
        If DSb < 0 Then DSb = 0

        DSc = C.G - t
        If DSc < 0 Then DSc = 0

        GetShadeColor = Color.FromArgb(DS, DSc, DSb)
    End Function
    Private Function GetPath() As Drawing2D.GraphicsPath
        Dim p As New Drawing2D.GraphicsPath
        p = Global.daltaRa.FirmwareInstaller_GUI.Controls.GetRoundedRectPath(ButtonArea, Corners, True)
        Return p
    End Function
    ''' <summary>Get the frame path using the button inside offsets, so we can have a Inner border </summary>
    Public Function GetFramePath() As System.Drawing.Drawing2D.GraphicsPath
        Dim path As New System.Drawing.Drawing2D.GraphicsPath
        Dim x, y, w, h As Integer
        x = CType(ButtonArea.X + _frameOffsetLeft, Integer)
        y = CType(ButtonArea.Y + _frameOffsetTop, Integer)
        w = CType(ButtonArea.Width - _frameOffsetLeft - _frameOffsetRight, Integer)
        h = CType(ButtonArea.Height - _frameOffsetTop - _frameOffsetBottom, Integer)
        ' Corner radii are clamped against ButtonArea, not against the smaller frame rectangle.
        Dim c As CornersProperty = CheckCorners(FrameCorners, ButtonArea)
        Dim cr1, cr2 As Integer
        With path
            'draw the cuerners starting on up of left corner and going in clockwise
            cr1 = c.UpperLeft : cr2 = c.UpperRight
            .AddLine(x + cr1, y, x + w - cr2, y)
            If cr2 > 0 Then cr2 *= 2 : .AddArc(x + w - cr2, y, cr2, cr2, 270, 90)
            cr1 = c.UpperRight : cr2 = c.LowerRight
            .AddLine(x + w, y + cr1, x + w, y + h - cr2)
            If cr2 > 0 Then cr2 *= 2 : .AddArc(x + w - cr2, y + h - cr2, cr2, cr2, 0, 90)
            cr1 = c.LowerRight : cr2 = c.LowerLeft
            .AddLine(x + w - cr1, y + h, x + cr2, y + h)
            If cr2 > 0 Then cr2 *= 2 : .AddArc(x, y + h - cr2, cr2, cr2, 90, 90)
            cr1 = c.LowerLeft : cr2 = c.UpperLeft
            .AddLine(x, y + h - cr1, x, y + cr2)
            If cr2 > 0 Then cr2 *= 2 : .AddArc(x, y, cr2, cr2, 180, 90)
        End With

        Return path
    End Function
    ''' <summary>
    ''' Scales each pair of adjacent radii down in proportion when their sum is larger than the side
    ''' they share. For example, width 20 with UpperLeft 15 and UpperRight 15 gives f = 20/30, so
    ''' both become 10. A pair summing to zero divides to Infinity or NaN, so "f &lt; 1" is false
    ''' and the pair is left unchanged. Corners shared by two sides can be scaled twice.
    ''' </summary>
    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim f As Single
        f = butRect.Width / (c.UpperLeft + c.UpperRight)
        If f < 1 Then c.UpperLeft = CType(c.UpperLeft * f, Int16) : c.UpperRight = CType(c.UpperRight * f, Int16)
        f = butRect.Height / (c.UpperRight + c.LowerRight)
        If f < 1 Then c.UpperRight = CType(c.UpperRight * f, Int16) : c.LowerRight = CType(c.LowerRight * f, Int16)
        f = butRect.Width / (c.LowerRight + c.LowerLeft)
        If f < 1 Then c.LowerRight = CType(c.LowerRight * f, Int16) : c.LowerLeft = CType(c.LowerLeft * f, Int16)
        f = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If f < 1 Then c.UpperLeft = CType(c.UpperLeft * f, Int16) : c.LowerLeft = CType(c.LowerLeft * f, Int16)
        Return c
    End Function
    ''' <summary>
    ''' Covers the nine ContentAlignment values. Any other value keeps the StringFormat default of
    ''' Near, Near.
    ''' </summary>
    Private Function GetStringFormat(ByVal ctrlalign As ContentAlignment) As StringFormat
        Dim sf As New StringFormat
        Select Case ctrlalign
            Case ContentAlignment.MiddleCenter
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.MiddleLeft
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.MiddleRight
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Far
            Case ContentAlignment.TopCenter
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.TopLeft
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.TopRight
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Far
            Case ContentAlignment.BottomCenter
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.BottomLeft
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.BottomRight
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Far
        End Select
        Return sf
    End Function
    ''' <summary>
    ''' Define the text area
    ''' </summary>
    Private Sub SetImageAndText(ByVal g As Graphics)
        TextArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, _TextMargin)
    End Sub

    ''' <summary>
    ''' Returns a position relative to Area, with a 2 pixel inset for near and far alignments. For
    ''' example, a 16x16 image centered in 90x25 lands at 37,4.5.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim Loc As PointF

        Select Case sf.Alignment
            Case StringAlignment.Center
                Loc.X = CType((Area.Width - ImageArea.Width) / 2, Single)
            Case StringAlignment.Near
                Loc.X = 2
            Case StringAlignment.Far
                Loc.X = Area.Width - ImageArea.Width - 2
        End Select
        Select Case sf.LineAlignment
            Case StringAlignment.Center
                Loc.Y = CType((Area.Height - ImageArea.Height) / 2, Single)
            Case StringAlignment.Near
                Loc.Y = 2
            Case StringAlignment.Far
                Loc.Y = Area.Height - ImageArea.Height - 2
        End Select
        Return Loc
    End Function
    'Separate the Color in components R, G and B and add a small value
    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color
        If DimColor = Color.Transparent Or (DimDegree = 0) Then Return DimColor
        Dim r As Integer = DimColor.R + DimDegree
        Dim g As Integer = DimColor.G + DimDegree
        Dim b As Integer = DimColor.B + DimDegree
        If r > 255 Then r = 255
        If g > 255 Then g = 255
        If b > 255 Then b = 255
        If r < 0 Then r = 0
        If g < 0 Then g = 0
        If b < 0 Then b = 0

        Return Color.FromArgb(r, g, b)
    End Function
    'Convert a Color to a Gray color
    Public Function GrayTheColor(ByVal GrayColor As Color) As Color
        ' Luma weights 0.3 + 0.59 + 0.11 sum to 1, so c stays within 0..255. For example,
        ' (200,100,50) gives 124.5, which CType rounds to even, giving 124. The original alpha is
        ' kept.
        Dim c As Integer = CType(GrayColor.R * 0.3 + GrayColor.G * 0.59 + GrayColor.B * 0.11, Integer)

        Return Color.FromArgb(CType(GrayColor.A, Integer), c, c, c)
    End Function
    ''' <summary>
    ''' While enabled, HLState switches to the click blend. When disabled, HLState is ignored.
    ''' </summary>
    Private Function GetFillBlend() As Color()
        If Me.Enabled Then
            If _HLState Then Return _HLColorCLick.iColor
            Return _ColorFillBlend.iColor
        Else
            Return _DisabledBlend
        End If
    End Function
    ''' <summary>
    ''' Solid counterpart of GetFillBlend, with the same rule on HLState and Enabled.
    ''' </summary>
    Private Function GetFill() As Color
        If Me.Enabled Then
            If _HLState Then Return _HLColorCLickSolid
            Return _ColorFillSolid
        Else
            Return _DisabledSolid
        End If
    End Function
    Private Sub Button_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver

    End Sub
    Private Sub Button_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
    End Sub
    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
    End Sub
    ''' <summary>
    ''' ButCLick is raised on mouse down, not on release. Refresh repaints at once instead of
    ''' waiting for the next paint message.
    ''' </summary>
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim Lockd As Boolean = Locked
        ButPressed = True
        RaiseEvent ButCLick(Me, e)
        Me.Refresh()
    End Sub
    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

    End Sub
    Private Sub Button_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
    End Sub
    ''' <summary>
    ''' Clears the pressed flag set on mouse down. A release outside the control still arrives here
    ''' while the mouse is captured.
    ''' </summary>
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ButPressed = False
    End Sub
    ''' <summary>
    ''' Each tick flips HLState, so while Timer1 runs the fill alternates between the normal and the
    ''' click colors once per interval. The field is written directly, so the HLState setter is
    ''' bypassed and Invalidate is called here instead.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If _HLState Then
            _HLState = False
        Else
            _HLState = True
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Button Shape Type
    ''' </summary>
    ''' <remarks>Rectangle a Line</remarks>
    <Serializable()> Enum eShape

        Rectangle
        Line

    End Enum
    ''' <summary>
    ''' Show how the button is highlighted
    ''' </summary>
    <Serializable()> Enum eHLStyle
        Normal
    End Enum

    ''' <summary>
    ''' Fill is the way we fill the background of the button,Path is the interior of the frame.
    ''' </summary>
    ''' <remarks>If fill or high light  
    ''' is solid a brush is generated, else a gradient is generated
    ''' </remarks>
    <Serializable()> Enum eFillType
        'Different types of color filling for the button
        Solid
        GradientLinear
        GradientPath

    End Enum

End Class
