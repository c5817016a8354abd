Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<System.ComponentModel.ToolboxItem(True), System.Drawing.ToolboxBitmap(GetType(daltaRa.RCVolBar), "RCVolBarLib.RCVolBar.bmp")> _
Partial Public Class RCVolBar
    Inherits Control

    Public Event SideImageClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event GestureMoveSet(ByVal sender As Object)
    Public Event GestureMove(ByVal sender As Object, ByVal moveVal As Single)
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private Imagept As Drawing.PointF
    Private ButtonArea As Drawing.RectangleF
    Private TextArea As Drawing.RectangleF
    Private TextArea2 As Drawing.RectangleF
    Private ImageArea As Drawing.RectangleF
    Private ImageSizeUse As Drawing.Size
    Private LineOffset As Single = 0
    Private Resizing As Boolean
    Private _HoverColorBlend(), _ClickColorBlend(), _DisabledBlend() As Drawing.Color
    Private _HoverColorSolid, _ClickColorSolid, _DisabledSolid As Drawing.Color
    Private rectSideImage As Rectangle

    Const WM_LBUTTONDBLCLK As Integer = &H203
    Const WM_LBUTTONDOWN As Integer = &H201
    Const WM_LBUTTONUP As Integer = &H202
    Const WM_MBUTTONDBLCLK As Integer = &H209
    Const WM_MBUTTONDOWN As Integer = &H207
    Const WM_MBUTTONUP As Integer = &H208
    Const WM_MOUSEMOVE As Integer = &H200
    Const WM_RBUTTONDBLCLK As Integer = &H206
    Const WM_RBUTTONDOWN As Integer = &H204
    Const WM_RBUTTONUP As Integer = &H205
    Dim fnt() As System.Drawing.Font
    Dim CurrentFont As Drawing.Font

#Region "Fields"
#Region "Border"
#Region "Border Corners"
    Private _Corners As New CornersProperty(6)
#End Region
    Private _Locked As Boolean = False
#Region "Border Show Border"
    Private _BorderShow As Boolean = True
#End Region
#Region "Border Thickness/BorderWidth"
    Private _BorderWidth As Integer = 1
#End Region
#Region "Line Details"
    Private _LinePos() As Single
    Private _Lineheight() As Single
    Private LineCount As Integer
#End Region
#Region "Border BlendType"
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
#End Region
#Region "Border ColorBlend"
    Private _BorderFillBlend As New DaltaraControlClass(New Drawing.Color() {Drawing.Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
#End Region
#End Region
#Region "Fill"
#Region "Fill Type"
    Private _FillType As eFillType = eFillType.GradientLinear
#End Region
#Region "Fill Linear Type"
    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
#End Region
#Region "Fill Solid Color"
    Private _ColorFillSolid As Drawing.Color = Drawing.SystemColors.Control
#End Region
#Region "Fill ColorBlend"
    Private _ColorFillBlend As New DaltaraControlClass(New Drawing.Color() {Drawing.Color.White, Drawing.Color.DarkGray, Drawing.Color.Black}, New Single() {0.0F, 0.5F, 1.0F})
#End Region
#Region "Fill Pressed Color"

    Private _HLColorCLick As New DaltaraControlClass(New Drawing.Color() {Drawing.Color.Black, Color.DarkBlue, Drawing.Color.RoyalBlue}, New Single() {0.0F, 0.5F, 1.0F})
#End Region
#Region "FillPressedE"
    Private _HLColorCLickSolid As Drawing.Color = Drawing.SystemColors.Control
#End Region
#End Region
#Region "Background"
    Private _BColor As Drawing.Color = Drawing.Color.Transparent
#End Region
#Region "Text"
    Private _Text As String = ""
#Region "Text SmoothingMode"
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
#End Region
#Region "Text Alignment"
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
#End Region
#Region "Text Margin"
    Private _TextMargin As New Padding(2)
#End Region
#Region "Text ImageRelation"
    Private _TextImageRelation As TextImageRelation = TextImageRelation.Overlay
#End Region
#Region "Text Shadow,ShowShadow"
    Private _TextShadowShow As Boolean = True
    Private _TextShadow As Color = Drawing.Color.MidnightBlue
#End Region
#Region "Text Disabled Color"
    Private _DisBorderFillBlend As New DaltaraControlClass(New Drawing.Color() {Drawing.Color.FromArgb(50, 50, 50), Drawing.Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Private _DisabledTextCol As Drawing.Color = Drawing.Color.FromArgb(50, 50, 50)
#End Region
#End Region
#Region "Image"
#Region "Image Image"
    Private _Image As Drawing.Image = Nothing
#End Region
#Region "Image Align"
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
#End Region
#Region "Image Size"
    Private _ImageSize As New Drawing.Size(16, 16)
#End Region
#Region "Image ImageList"
    Private _Imagelist As New ImageList
    Private _ImageIndex As Integer
#End Region
#Region "SideImage Image"
    Private _SideImage As Drawing.Image = Nothing
#End Region
#Region "SideImage Size"
    Private _SideImageSize As New Drawing.Size(48, 48)
#End Region
#Region "SideImage IsClickable"
    Private _SideImageIsClickable As Boolean = False
#End Region
#Region "SideImage Behind Text"
    Private _SideImageBehindText As Boolean = True
#End Region
#Region "Side SideImageAlign"
    Private _SideImageAlign As ContentAlignment = ContentAlignment.MiddleLeft
#End Region
#End Region
#Region "PathGradient"
#Region "PathGradient FocalPoints"
    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0.0, 0.0)
    Private _CenterPtTracker As New DesignerRectTracker, _FocusPtTracker As New DesignerRectTracker
#End Region
#End Region
    Private _UseMnemonic As Boolean = True
#End Region

#Region "API Calls"
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
#End Region

#Region "Designer Support and Constructor"
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' SupportsTransparentBackColor is required because the default Bcolor is Transparent and
        ' is copied into BackColor on every paint; without this style, setting a transparent
        ' BackColor throws. DoubleBuffer with AllPaintingInWmPaint and UserPaint paints off-screen
        ' in one pass, and ResizeRedraw repaints on every resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint, True)
        Size = New Drawing.Size(90, 25)
        ForeColor = Color.White
        Font = eFont.Font("Arial", 10, FontStyle.Regular Or FontStyle.Bold)
    End Sub
#End Region

#Region "Button Properties"
#Region "Corners"
    <Category("Appearance RCVolBar"), Description("Get or Set the Corner Radii"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Locked"
    <Category("Appearance RCVolBar"), Description("The Highlight Status of the Button as boolean")> _
    Public Property Locked() As Boolean
        Get
            Locked = _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "BorderColor and Border Thickness"
#Region "Border Show Property"
    <Category("Appearance RCVolBar"), Description("Get or Set whether to show the Border"), DefaultValue(True)> _
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal Value As Boolean)
            _BorderShow = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Border Width"
    <Category("Appearance RCVolBar"), Description("Get or Set the Border width"), DefaultValue(1)> _
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Line Details"
    <Category("Appearance RCVolBar"), Description("Get or Set the Best height")> _
    Default Public Property LinePos(ByVal index As Integer) As Single
        Get
            ' _LinePos stays Nothing until the first paint or write, so reading before then fails.
            ' An index past the last entry throws IndexOutOfRangeException.
            Return _LinePos(index)
        End Get
        Set(ByVal value As Single)
            ' ReDim Preserve sets the upper bound to exactly index, so writing a lower index
            ' discards every higher entry.
            ReDim Preserve _LinePos(index)
            _LinePos(index) = value
        End Set
    End Property
    Public Property Lineheight(ByVal index As Integer) As Single
        Get
            Return _Lineheight(index)
        End Get
        Set(ByVal Value As Single)
            ReDim Preserve _Lineheight(index)
            _Lineheight(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' After a paint, the last entry is the text bottom written at the end of OnPaint.
    ''' </summary>
    Public ReadOnly Property MaxHeight() As Single
        Get
            Return _LinePos(UBound(_LinePos))
        End Get
    End Property
    Public ReadOnly Property NoOfLines() As Integer
        Get
            Return LineCount
        End Get
    End Property
#End Region
#Region "Border LinearGradientType"
    <Description("The Linear Blend type"), Category("Appearance RCVolBar")> _
    Public Property BorderShadeType() As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal value As LinearGradientMode)
            _BorderShadeType = value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Border ColorBlend"
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _BorderFillBlend = value
            Me.Invalidate()
        End Set
    End Property
#End Region
#End Region
#Region "BackColor"
#Region "Fill Type property"
    <Description("The Fill Type to apply to the RCVolBar"), Category("Appearance RCVolBar")> _
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal Value As eFillType)
            _FillType = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Fill  Linear BlendType"
    <Description("The Linear Blend type"), Category("Appearance RCVolBar")> _
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal Value As LinearGradientMode)
            _FillTypeLinear = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Fill Solid Color"
    <Description("The Solid Color to fill the RCVolBar"), Category("Appearance RCVolBar")>
    Public Property ColorFillSolid() As Drawing.Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As Drawing.Color)
            _ColorFillSolid = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Fill ColorBlend"
    Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _ColorFillBlend = value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Fill Pressed ColorBlend"
    <Description("The ColorBlend used to fill the RCVolBar when the Mouse is down"), Category("Appearance RCVolBar")> _
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            _HLColorCLick = value
        End Set
    End Property
#End Region
#Region "Fill Pressed Solid Color"
    <Description("The Solid Color used to fill the RCVolBar when the Mouse is down"), Category("Appearance RCVolBar")> _
    Public Property HLColorClickSolid() As Drawing.Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Drawing.Color)
            _HLColorCLickSolid = value
        End Set
    End Property
#End Region
#End Region
#Region "Background Color"
#Region "Background BColor"
    <Category("Appearance RCVolBar"), Description("Get or Set the Button Text"), _
DefaultValue("RCVolBar")> _
Public Shadows Property Bcolor() As Drawing.Color
        Get
            Return _BColor
        End Get
        Set(ByVal Value As Drawing.Color)
            _BColor = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#End Region
#Region "Text"
#Region "Text Property"

    <Category("Appearance Button"), Description("Get or Set the Button Text"), _
    DefaultValue("Button")> _
    Public Overrides Property Text() As String
        Get
            Return Me._Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Text SmoothMode Property"
    <Category("Appearance RCVolBar"), Description("Get or Set if the text is rendered with a Smoothing technique"), DefaultValue(System.Drawing.Text.TextRenderingHint.ClearTypeGridFit)> _
    Public Property TextSmoothingMode As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Text Alignment Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the alignment for the text"), DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _TextAlign = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Text Margin Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the margion between the text and the button edge"), DefaultValue("2,2,2,2")> _
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As Padding)
            _TextMargin = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Text ImageRelation Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the Relationship of the Text to the Image"), DefaultValue(TextImageRelation.Overlay)> _
    Public Property TextImageRelation() As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(ByVal Value As TextImageRelation)
            _TextImageRelation = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Text Shadow, ShowShadow"
#Region "Text ShowShadow"
    <Category("Appearance RCVolBar"), Description("Get or Set if the Text has a shadow"), DefaultValue(True)> _
    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal Value As Boolean)
            _TextShadowShow = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "TextShadow"
    <Category("Appearance RCVolBar"), Description("Get or Set the color of the Shadow Text"), DefaultValue(GetType(Color), "MidnightBlue")> _
    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal Value As Color)
            _TextShadow = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#End Region
#Region "Disabled Text Color"
    Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            Me.Invalidate()
        End Set
    End Property
    <Category("Appearance RCVolBar"), Description("Get or Set the color of the disabled button Text"), DefaultValue(GetType(Drawing.Color), "DimGray")> _
    Property DisabledTextCol As Drawing.Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Drawing.Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property
#End Region
#End Region
#Region "Image"
#Region "Image Image Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the small Image next to text"), DefaultValue("(None)")> _
    Public Property Image() As Drawing.Image
        Get
            Return _Image
        End Get
        Set(ByVal Value As Drawing.Image)
            _Image = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Image ImageAlign Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the placement of the Image"), DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _ImageAlign = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Image Imagesize Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the Size of the Image"), DefaultValue("16, 16")> _
    Public Property ImageSize() As Drawing.Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal Value As Drawing.Size)
            _ImageSize = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Image Imagelist Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the ImageList control"), DefaultValue("(None)")> _
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal Value As ImageList)
            _Imagelist = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "Image ImageIndex Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the ImageList control")> _
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal Value As Integer)
            ' Values outside the current Imagelist range, and any value while the list is empty,
            ' are ignored. A valid index also replaces Image with that list entry.
            If Imagelist.Images.Count > 0 Then
                If Value >= 0 And Value < Imagelist.Images.Count Then
                    _ImageIndex = Value
                    Image = Imagelist.Images(Value)
                    Me.Invalidate()
                End If
            End If
        End Set
    End Property
#End Region

#Region "SideImage Image Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the Side Image"), DefaultValue("(None)")> _
    Public Property SideImage() As Drawing.Image
        Get
            Return _SideImage
        End Get
        Set(ByVal Value As Drawing.Image)
            _SideImage = Value
            ' Assigning an image resets SideImageSize to the image's own size, so set
            ' SideImageSize after SideImage to scale it. Assigning Nothing keeps the previous
            ' size.
            If Value IsNot Nothing Then
                _SideImageSize = Value.Size
            End If
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "SideImage Imagesize Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the Size of the Side Image"), DefaultValue("48, 48")> _
    Public Property SideImageSize() As Drawing.Size
        Get
            Return _SideImageSize
        End Get
        Set(ByVal Value As Drawing.Size)
            _SideImageSize = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "SideImage Is Clickable"
    <Category("Appearance RCVolBar"), Description("Get or Set if the Side Image raises its own click event"), DefaultValue(False)> _
    Public Property SideImageIsClickable() As Boolean
        Get
            Return _SideImageIsClickable
        End Get
        Set(ByVal Value As Boolean)
            _SideImageIsClickable = Value
        End Set
    End Property
#End Region
#Region "SideImage Behind Text"
    <Category("Appearance RCVolBar"), Description("Get or Set if the Side Image is in front or behind the Text"), DefaultValue(True)> _
    Public Property SideImageBehindText() As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(ByVal Value As Boolean)
            _SideImageBehindText = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region "SideImage ImageAlign Property"
    <Category("Appearance RCVolBar"), Description("Get or Set the Side Image Alignment"), DefaultValue(ContentAlignment.MiddleLeft)> _
    Public Property SideImageAlign() As ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _SideImageAlign = Value
            Me.Invalidate()
        End Set
    End Property
#End Region
#End Region
#Region "PathGradient Focal Points"
#Region "PathGradient FocalPoints"
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Description("The CenterPoint and FocusScales for the ColorBlend"), Category("Appearance RCVolBar")> _
    Public Property FocalPoints() As cFocalPoints
        Get
            FocalPoints = _FocalPoints
        End Get
        Set(ByVal Value As cFocalPoints)
            _FocalPoints = Value
            ' Tracker rectangles are in pixels, so they are rebuilt whenever the fractions change.
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' A 10×10 box centred on the point: CenterPoint.X 0.5 on width 90 gives X 40.
    ''' </summary>
    Private Function CenterPtTrackerRectangle() As RectangleF
        Return New RectangleF((FocalPoints.CenterPoint.X * Me.Width) - 5, (FocalPoints.CenterPoint.Y * Me.Height) - 5, 10, 10)
    End Function
    Private Function FocusPtTrackerRectangle() As RectangleF
        Return New RectangleF((FocalPoints.FocusScales.X * Me.Width) - 5, (FocalPoints.FocusScales.Y * Me.Height) - 5, 10, 10)
    End Function
    <Category("Shape"), Browsable(False)> _
    Public Property CenterPtTracker() As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _CenterPtTracker = value
        End Set
    End Property
    <Category("Shape"), Browsable(False)> _
    Public Property FocusPtTracker() As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _FocusPtTracker = value
        End Set
    End Property
#End Region
#End Region
#Region "Mnemonic"
#Region "UseMnemonic"
    <Category("Appearance RCVolBar"), Description("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key."), DefaultValue(True)> _
    Public Property UseMnemonic As Boolean
        Get
            Return _UseMnemonic
        End Get
        Set(ByVal Value As Boolean)
            _UseMnemonic = Value
            Me.Invalidate()
        End Set
    End Property

#End Region
#End Region
#End Region

#Region "Paint Routines"
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim SpaceIdx As Integer
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        ' Bcolor shadows BackColor. Its value is copied into BackColor on each paint, and the
        ' disabled images below use it as their background.
        Me.BackColor = _BColor
        ' Reset on every paint so vertical offsets from the previous paint do not carry over.
        LineOffset = 0
        Dim bcp As DaltaraControlClass
        Dim DrawColor As Color
        Dim ShadowColor As Color
        If Me.Enabled Then
            bcp = _BorderFillBlend
            DrawColor = ForeColor
            ShadowColor = _TextShadow
        Else
            bcp = _DisBorderFillBlend
            DrawColor = _DisabledTextCol
            ShadowColor = daltaRa.GroupColors.GrayTheColor(_TextShadow)
        End If
        ' With a border, the path rectangle is one pixel smaller so its right and bottom edges
        ' stay inside the client area.
        If BorderShow And BorderWidth > 0 Then
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
        Else
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        End If

        'Draw the background first
        Dim pat As Drawing.Drawing2D.GraphicsPath = GetPath()
        Dim bpen As Pen

        If Me.BackgroundImage Is Nothing Then
            Select Case FillType
                Case eFillType.Solid
                    Using BackBrush As Brush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(BackBrush, pat)
                    End Using
                Case eFillType.GradientPath
                    Using gbs As PathGradientBrush = New PathGradientBrush(pat)

                        Dim cb As New ColorBlend
                        cb.Colors = GetFillBlend()
                        ' ColorBlend needs Colors and Positions of equal length, running from 0 to
                        ' 1, or setting InterpolationColors throws ArgumentException. Positions
                        ' always come from ColorFillBlend while the colours switch to HLColorClick
                        ' when pressed, so both must hold the same number of entries (three by
                        ' default).
                        cb.Positions = ColorFillBlend.iPoint
                        gbs.FocusScales = FocalPoints.FocusScales
                        ' FocalPoints are fractions of the control size: CenterPoint (0.5, 0.5) on
                        ' a 90×25 control becomes (45, 12.5) in pixels. FocusScales is passed
                        ' through as fractions.
                        gbs.CenterPoint = New Drawing.PointF(Me.Width * (FocalPoints.CenterPoint.X), Me.Height * (FocalPoints.CenterPoint.Y))
                        gbs.InterpolationColors = cb
                        e.Graphics.FillPath(gbs, pat)
                    End Using
                Case eFillType.GradientLinear
                    ' A zero-width or zero-height ButtonArea makes the LinearGradientBrush
                    ' constructor throw.
                    Using gbs As LinearGradientBrush = New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim cb As New ColorBlend
                        cb.Colors = GetFillBlend()
                        cb.Positions = ColorFillBlend.iPoint
                        gbs.InterpolationColors = cb
                        e.Graphics.FillPath(gbs, pat)
                    End Using

            End Select

        End If
        'Now draw the Border Color over the Top
        If BorderShow And BorderWidth > 0 Then
            Using lgb As LinearGradientBrush = New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)

                Dim cb As New ColorBlend
                cb.Colors = bcp.iColor
                cb.Positions = bcp.iPoint
                lgb.InterpolationColors = cb
                bpen = New Pen(lgb, Me._BorderWidth)

                ' Inset keeps the whole pen width inside the path, so wider borders grow inward
                ' instead of being clipped at the control edge.
                bpen.Alignment = PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(bpen, pat)
            bpen.Dispose()
        End If
        pat.Dispose()

        ' The side image is placed against the whole control size, not ButtonArea, so Padding does
        ' not move it. rectSideImage is refreshed on every paint, even when no side image is set.
        Dim v As Drawing.PointF = ImageLocation(daltaRa.Controls.GetStringFormat(SideImageAlign), Me.Size, SideImageSize)
        rectSideImage = New Rectangle(v.X, v.Y, SideImageSize.Width, SideImageSize.Height)
        If SideImageBehindText AndAlso SideImage IsNot Nothing Then
            If Enabled Then
                e.Graphics.DrawImage(SideImage, v.X, v.Y, SideImageSize.Width, SideImageSize.Height)
            Else
                'determine disabled Side-Image drawing
                Using _dummyBitmap As New System.Drawing.Bitmap(SideImage, SideImageSize.Width, SideImageSize.Height)
                    ' DrawImageDisabled draws at the image's own size, so the side image is first
                    ' scaled into a bitmap of SideImageSize. The main Image below is drawn disabled at
                    ' its own size, ignoring ImageSize.
                    ControlPaint.DrawImageDisabled(e.Graphics, _dummyBitmap, v.X, v.Y, BackColor)
                End Using
            End If
        End If

        ' This must run before the text loop. It rebuilds TextArea from ButtonArea and the margin
        ' on every paint, and the loop then moves TextArea cumulatively.
        SetImageAndText(e.Graphics)
        If Image IsNot Nothing Then
            If Enabled Then
                e.Graphics.DrawImage(Image, Imagept.X, Imagept.Y, ImageSize.Width, ImageSize.Height)
            Else
                'determine disabled Image drawing
                ControlPaint.DrawImageDisabled(e.Graphics, Image, Imagept.X, Imagept.Y, BackColor)
            End If
        End If


        'process the control codes |<...>| idenitifying Font, Style, Color. Remove references out of the text
        Dim str As String = _Text, x, FontName As String
        Dim indent As Single = 0, LineCount As Integer = -1, ImageOffset As Integer = -1, fontidx As Integer, tst As String, FontIndex As Integer
        ' Every |<...>| code is stripped from the text before layout. Only codes passing the "F"
        ' test below register a font; any other code is simply removed.
        Do
            ' When this search finds nothing but a "|<" still sits earlier in str, SpaceIdx drops
            ' to 0 and the next pass restarts from position 1, so the loop only ends once no "|<"
            ' remains.
            SpaceIdx = InStr(SpaceIdx + 1, str, "|<")
            If SpaceIdx > 0 Then
                fontidx = InStr(SpaceIdx + 1, str, ">|")
                If fontidx > 0 Then
                    ' Replace removes every identical occurrence of this code, not just the one
                    ' found.
                    x = Mid(str, SpaceIdx, fontidx - SpaceIdx + 1)
                    ' remove any display strings
                    str = Replace(str, x, "")
                    ' Make it resusable
                    x = Replace(x, "|<", "")
                    x = Replace(x, ">|", "")
                    If Mid(GetSplit(0, x, ":", False), 1, 1) = "F" Then
                        FontName = GetSplit(0, x, ":", False)
                        ' The characters after "F" are converted implicitly to Integer, so
                        ' anything non-numeric raises InvalidCastException out of OnPaint.
                        FontIndex = Mid(FontName, 2)
                        FontName = GetSplit(1, x, ":", False)
                        ' ReDim Preserve sets the upper bound to exactly FontIndex, so defining a
                        ' lower slot after a higher one drops the higher fonts; define slots in
                        ' ascending order. fnt is a field, so registered fonts persist between
                        ' paints.
                        ReDim Preserve fnt(FontIndex)
                        fnt(FontIndex) = eFont.Font(GetSplit(0, FontName, ",", False), CInt(GetSplit(1, FontName, ",", False)), GetFontStyle(GetSplit(2, FontName, ",", False)))
                    End If
                Else
                    ' Without this exit the "|<" would never be removed and the Loop Until
                    ' condition would never become true. The message appears on every paint while
                    ' the text stays malformed.
                    Messages.ShowMsg("Missing |< in the text format", "OK", Nothing, "", False, Date.MinValue, "")
                    Exit Do
                End If
            End If
        Loop Until InStr(str, "|<") = 0

        'set defaut font
        fontidx = 1
        ' Slot 1 is the starting font for every paint. SetCurrentFont falls back when no slot 1
        ' was defined.
        SetCurrentFont(fontidx)
        ' Paragraphs are separated by "\par" and the loop starts at index 1, so anything before
        ' the first "\par" is never drawn. For "abc\par\~Hello" only the second paragraph is
        ' processed.
        Dim List() As String = Split(str, "\par")
        For x1 = 1 To UBound(List)
            If Trim(List(x1)) <> "" Then
                tst = ""

                ' Segments split on "\" are either text (a leading "~") or a code: letters
                ' followed by an optional unsigned number, such as "FS12" or "DWN4".
                Dim Sr() As String = Split(List(x1), "\")
                For x2 = 0 To UBound(Sr)
                    If Trim(Sr(x2)) <> "" Then
                        If Mid(Sr(x2), 1, 1) = "~" Then
                            ' LineCount counts "~" segments. A paragraph with two text segments
                            ' therefore advances it twice, while only one LinePos entry is written
                            ' for that paragraph, at the last count.
                            LineCount = LineCount + 1
                            tst = tst & GetSplit(1, Sr(x2), "~", False)
                        Else
                            ' The code name is the letters before the first digit and the argument
                            ' is the rest; a missing argument reads as "1". "-" is not a digit, so
                            ' negative values cannot be written; OUT and UP give the opposite
                            ' direction. A segment starting with a digit matches Case "" and is
                            ' ignored.
                            Select Case UCase(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Alpha))
                                Case ""
                                Case "F"
                                    ' "F2" selects slot 2. "FS" never reaches this case because
                                    ' its letter part is "FS".
                                    fontidx = Mid(Sr(x2), 2)
                                    'use desired font
                                    SetCurrentFont(fontidx)
                                Case "B"
                                    'bold
                                    ChangeFontStyle(System.Drawing.FontStyle.Bold, GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "R"
                                    ' regular
                                    ChangeFontStyle(System.Drawing.FontStyle.Regular, GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "I"
                                    ' italics
                                    ChangeFontStyle(System.Drawing.FontStyle.Italic, GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "S"
                                    'StrikeThrough
                                    ChangeFontStyle(System.Drawing.FontStyle.Strikeout, GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "U"
                                    'Underline
                                    ChangeFontStyle(System.Drawing.FontStyle.Underline, GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "FS"
                                    'Font size
                                    ChangeFontSize(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                ' tst is overwritten with the bullet, so a \P code must come
                                ' before the paragraph's "~" text or that text is lost.
                                Case "P"
                                    ' indent
                                    indent = CInt(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                    tst = "• "
                                Case "IN"
                                    ' position text x numeric value from the left
                                    indent = CInt(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "OUT"
                                    ' position text x numeric value from the right
                                    indent = -1 * CInt(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "DWN"
                                    ' adjust next line down vertically x numeric value
                                    LineOffset = LineOffset + CInt(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "UP"
                                    ' adjust next line up vertically x numeric value
                                    LineOffset = LineOffset - CInt(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "COL"
                                    ' change color to sequent text
                                    Dim sr1() As String = Split(Mid(Sr(x2), 4), ",")
                                    ' "COL255,128,0" gives FromArgb(255, 128, 0). Each part must
                                    ' convert to 0–255 or FromArgb throws.
                                    DrawColor = Drawing.Color.FromArgb(sr1(0), sr1(1), sr1(2))
                                ' Moves TextArea to (0, 0), discarding the position
                                ' SetImageAndText gave it for the rest of this paint.
                                Case "RESET"
                                    ' reset to orgin (0,0)
                                    TextArea.X = 0
                                    TextArea.Y = 0
                                    LineOffset = 0
                                    indent = 0
                                ' SLI and RA zero LineOffset, so the next output lands on the same
                                ' row as the previous line rather than below it.
                                Case "SLI"
                                    ' startline indent,then output next line starting with this indent
                                    LineOffset = 0
                                    indent = CInt(GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric))
                                Case "RA"
                                    ' right aligned text
                                    LineOffset = 0
                                    ImageOffset = GetSplitAlphaNumeric(Sr(x2), AlphaNumeric.Numeric)
                            End Select
                        End If
                    End If

                Next

                ' output the remaining str text
                If tst <> "" Then
                    ' Example: Width 200, "\RA20" and a measured text width of 50 give indent =
                    ' 200 - 20 - 50 = 130, moving the text area 130 px right. The measurement
                    ' wraps at TextArea.Width.
                    If ImageOffset <> -1 Then

                        Dim tsz As SizeF = New SizeF
                        tsz = e.Graphics.MeasureString(tst, CurrentFont, TextArea.Width)
                        indent = Me.Width - ImageOffset - tsz.Width
                        ImageOffset = -1
                    End If
                    ' After a drawn line LineOffset holds that line's height, so each line lands
                    ' one line height below the previous one, plus any DWN/UP adjustment made in
                    ' between.
                    TextArea.Offset(indent, LineOffset)
                    ' A paragraph whose text is exactly "-" draws a 2 px yellow rule from x 0
                    ' across TextArea.Width. With LineOffset 16 and a start Y of 0, the rule sits
                    ' at 21 and TextArea.Y ends at 10, so the next line lands at 26. No LinePos
                    ' entry is recorded for the rule.
                    If tst = "-" Then
                        TextArea.Offset(0, 5)
                        Using GP As Drawing.Drawing2D.GraphicsPath = New Drawing.Drawing2D.GraphicsPath
                            GP.AddLine(0, TextArea.Y, TextArea.Width, TextArea.Y)
                            Using pn As Pen = New Pen(Brushes.Yellow, 2)
                                e.Graphics.DrawPath(pn, GP)
                            End Using
                        End Using
                        TextArea.Offset(0, -LineOffset + 5)
                    Else
                        Using textBrush As New SolidBrush(DrawColor)
                            e.Graphics.DrawString(tst, CurrentFont, textBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
                        End Using
                        Dim tsz As SizeF = New SizeF
                        tsz = e.Graphics.MeasureString(tst, CurrentFont, TextArea.Width)
                        ' The height is measured with wrapping at TextArea.Width, so a wrapped
                        ' line pushes the next one down by its full height.
                        LineOffset = tsz.Height
                        ' The LinePos and Lineheight setters grow the arrays to LineCount. A
                        ' paragraph holding only a \P code and no "~" text arrives here with
                        ' LineCount -1 and records no entry.
                        If LineCount >= 0 Then
                            Me.LinePos(LineCount) = TextArea.Y
                            Me.Lineheight(LineCount) = LineOffset
                        End If
                    End If
                    ' Only the horizontal indent is undone; the vertical offset stays in
                    ' TextArea.Y, so positions accumulate down the control.
                    TextArea.Offset(-1 * indent, 0)
                    indent = 0
                    ' The local LineCount declared at the top of OnPaint hides this field, so Me.
                    ' is needed for NoOfLines to see the count.
                    Me.LineCount = LineCount
                End If
            End If
        Next
        ' One entry past the last line marks the bottom of the text, which MaxHeight reads. If the
        ' last line is at Y 18 with height 16, this entry is 34. ReDim Preserve sets the bound to
        ' exactly this index, so entries left over from a longer earlier paint are dropped.
        LineCount = LineCount + 1
        LinePos(LineCount) = TextArea.Y + LineOffset
        Me.LineCount = LineCount
        If SideImageBehindText = False AndAlso SideImage IsNot Nothing Then
            If Enabled Then
                e.Graphics.DrawImage(SideImage, v.X, v.Y, SideImageSize.Width, SideImageSize.Height)
            Else
                'determine disabled Side-Image drawing
                Using _dummyBitmap As New System.Drawing.Bitmap(SideImage, SideImageSize.Width, SideImageSize.Height)
                    ControlPaint.DrawImageDisabled(e.Graphics, _dummyBitmap, v.X, v.Y, BackColor)
                End Using
            End If
        End If
    End Sub
    Private Enum AlphaNumeric
        Alpha
        Numeric
    End Enum
    ''' <summary>
    ''' Splits a code such as "DWN12" into the letters before the first digit ("DWN") and the
    ''' remainder ("12"). With no digit, Alpha returns the whole text and Numeric returns "1", so
    ''' "B" gives "B" and "1".
    ''' </summary>
    Private Function GetSplitAlphaNumeric(ByVal Text As String, ByVal an As AlphaNumeric) As String
        Dim idx, int, i As Integer
        idx = Len(Text)
        For i = 1 To idx
            If IsNumeric(Mid(Text, i, 1)) Then
                int = i
                Exit For
            End If
        Next
        If an = AlphaNumeric.Alpha Then
            If int = 0 Then
                Return Text
            Else
                Return Mid(Text, 1, int - 1)
            End If
        ElseIf an = AlphaNumeric.Numeric Then
            ' int stays 0 only when no digit was found, so any found position reads as True.
            If int Then
                Return Mid(Text, int)
            Else
                Return "1"
            End If
        Else
            Return ""
        End If
    End Function
#Region "Get Gradient paths"
    Private Function GetPath() As GraphicsPath
        Return daltaRa.Controls.GetRoundedRectPath(ButtonArea, Corners, True)
    End Function
    ''' <summary>
    ''' The handler covers an unset fnt array, an index past its bound and an empty slot; all of
    ''' them fall back to Calibri 12 regular.
    ''' </summary>
    Private Sub SetCurrentFont(Index As Integer)
        On Error GoTo L0
        CurrentFont = eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        Exit Sub
L0:
        CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
    End Sub
    Private Sub ChangeFontName(fname As String)
        CurrentFont = eFont.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub
    Private Sub ChangeFontSize(fsize As Integer)
        CurrentFont = eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub
    ''' <summary>
    ''' Val 1 adds the style with Or. Any other value uses Xor, which clears the style when it is
    ''' set and sets it when it is clear, so "\B0" on regular text makes it bold.
    ''' </summary>
    Private Sub ChangeFontStyle(FStyle As FontStyle, Optional Val As Integer = 1)
        If Val = 1 Then
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub
    Private Sub SetImageAndText(ByVal g As Graphics)
        Dim sizeText As Drawing.SizeF

        PressedOffset = 0
        ' The pressed state shifts both text and image down by 1 px.
        If MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1
        End If

        If Image IsNot Nothing Then
            ImageSizeUse = ImageSize
        Else
            ImageSizeUse = New Drawing.Size(0, 0)
        End If
        ' adjust base clientArea
        Select Case TextImageRelation
            ' In these relations text and image share the whole ButtonArea. The image position is
            ' relative to ButtonArea, hence the X offset added here and the Y offset added at the
            ' end.
            Case TextImageRelation.Overlay, TextImageRelation.ImageAboveText, TextImageRelation.TextAboveImage

                'Set Area for Drawing the text
                TextArea = (daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin))
                ImageArea = ButtonArea
                TextArea.Y += PressedOffset
                'set location of image, pressedoffset =1 when pressed
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, Me.ImageSizeUse)
                Imagept.X += ButtonArea.X
            Case TextImageRelation.ImageBeforeText
                sizeText = g.MeasureString(Me.Text, Me.Font)
                '  set text Area 
                TextArea = (daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin))
                ' Narrows the text area by the image width less 4, so a 16 px image takes 12 px.
                TextArea.Width -= ImageSizeUse.Width - 4
                TextArea.Y += PressedOffset
                'set location to left Centre of controlArea
                ImageArea = New RectangleF(TextArea.X - Me.ImageSizeUse.Width, ButtonArea.Y, ImageSizeUse.Width, ImageSizeUse.Height)
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageArea.Size)
                Select Case daltaRa.Controls.GetStringFormat(TextAlign).Alignment
                    Case StringAlignment.Center
                        ' Centres image and text as a pair: a ButtonArea width of 90, text 50 and
                        ' image 16 give an image X of ButtonArea.X + 12.
                        Imagept.X = ButtonArea.X + (ButtonArea.Width - sizeText.Width - ImageSizeUse.Width) / 2
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width
                    Case StringAlignment.Near
                        Imagept.X = ButtonArea.X + 4
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width + 4
                    Case StringAlignment.Far
                        Imagept.X = ButtonArea.X + TextArea.Width - sizeText.Width - 12
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width - 8
                End Select
            Case TextImageRelation.TextBeforeImage
                sizeText = g.MeasureString(Text, Font)
                '  set text Area to right Centre of controlArea
                TextArea = (daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin))
                TextArea.Width -= ImageSizeUse.Width - 8
                TextArea.Y += PressedOffset
                ImageArea = New RectangleF(TextArea.X, ButtonArea.Y, ImageSizeUse.Width, ImageSizeUse.Height)
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageArea.Size)
                Select Case daltaRa.Controls.GetStringFormat(TextAlign).Alignment
                    Case StringAlignment.Center
                        Imagept.X = (TextArea.Width - sizeText.Width) / 2 + sizeText.Width
                        TextArea.X = -4
                    Case StringAlignment.Near
                        Imagept.X = sizeText.Width + 8
                        TextArea.X = 4
                    Case StringAlignment.Far
                        Imagept.X = TextArea.Width - 12
                        TextArea.X = -16
                End Select
        End Select

        ' Applied after every case, so all image positions include the pressed shift and
        ' ButtonArea's top offset.
        Imagept.Y += PressedOffset + ButtonArea.Y
    End Sub
    ''' <summary>
    ''' Returns the top-left of an ImageArea-sized box inside Area, relative to Area's origin, with
    ''' a 2 px inset at the near and far edges. A 16×16 image centred in 90×25 gives (37, 4.5).
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As Drawing.PointF
        Dim ly As Single

        Dim lx As Single
        Select Case sf.Alignment
            Case StringAlignment.Center
                lx = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                lx = 2
            Case StringAlignment.Far
                lx = Area.Width - ImageArea.Width - 2
        End Select
        Select Case sf.LineAlignment
            Case StringAlignment.Center
                ly = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                ly = 2
            Case StringAlignment.Far
                ly = (Area.Height - ImageArea.Height) - 2
        End Select
        Return New Drawing.PointF(lx, ly)

    End Function
    Private Function GetFillBlend() As Drawing.Color()
        If Me.Enabled Then
            If Me.MouseDrawState = eMouseDrawState.Down Then
                Return Me._HLColorCLick.iColor
            Else
                Return Me._ColorFillBlend.iColor
            End If
        Else
            Return Me._DisabledBlend
        End If
    End Function
    Private Function GetFill() As Drawing.Color
        If Me.Enabled Then
            If Me.MouseDrawState = eMouseDrawState.Down Then
                Return Me._HLColorCLickSolid
            Else
                Return Me._ColorFillSolid
            End If
        Else
            Return Me._DisabledSolid
        End If
    End Function
#Region "Get Gradient paths"
    ' Specific listpanel corners code, we combined and extended to all buttons
    Private Function GetListPanelPath(ByVal BaseRect As Drawing.RectangleF) As Drawing.Drawing2D.GraphicsPath
        Dim GraphPath As New Drawing2D.GraphicsPath
        Dim OffSetX, OffSetY, x, y As Integer
        OffSetX = 0
        OffSetY = 0
        x = 0
        y = 0
        Dim Width As Integer = BaseRect.Width
        Dim height As Integer = BaseRect.Height
        Dim prevSize, clientSize As Integer ' size to control the roundness of corners
        With GraphPath
            Dim C As CornersProperty = daltaRa.Controls.CheckCorners(Corners, BaseRect, True)
            prevSize = C.LowerRight
            clientSize = C.LowerLeft
            .AddLine(x + Width - prevSize, y + height, x + clientSize, y + height)
            If clientSize > 0 Then
                clientSize = clientSize * 2
                .AddArc(x, y + height - clientSize, clientSize, clientSize, 90, 90)
            End If
            prevSize = C.LowerLeft
            clientSize = C.UpperLeft
            .AddLine(x, y + height - prevSize, x, y + clientSize)
            If clientSize > 0 Then
                clientSize = clientSize * 2
                .AddArc(x, y, clientSize, clientSize, 180, 90)
            End If
            prevSize = C.UpperLeft
            clientSize = C.UpperRight
            .AddLine(x + prevSize, y, x + Width - clientSize, y)
        End With
        Return GraphPath
    End Function
#End Region
#End Region

#End Region
#Region "Movement  & Mouse Routines"
    Private StartVal As Single
    Private Sub RCVolBar_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
    End Sub

    ''' <summary>
    ''' Any mouse button starts a gesture, and Locked ignores presses. StartVal is the press Y that
    ''' the drag is measured from.
    ''' </summary>
    Private Sub RCVolBar_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If Locked Then
            Return
        End If
        Me.Focus()
        MouseDrawState = eMouseDrawState.Selected
        StartVal = e.Y
    End Sub

    Private Sub RCVolBar_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If Locked Then
            Return
        End If

        Dim moveVal As Single

        ' GestureMoveSet is raised exactly once per press, before any GestureMove.
        If MouseDrawState = eMouseDrawState.Selected Then
            RaiseEvent GestureMoveSet(Me)
            MouseDrawState = eMouseDrawState.Move
        End If
        If MouseDrawState = eMouseDrawState.Move Then

            ' moveVal is measured from the press point, not from the last move, so it is
            ' cumulative; positive means downward. Pressed at Y 10 and now at Y 4 gives -6.
            moveVal = e.Y - StartVal

            ' A move that returns to the press row raises nothing.
            If moveVal = 0 Then Exit Sub
            RaiseEvent GestureMove(Me, moveVal)

        End If
    End Sub

    Private Sub RCVolBar_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave

    End Sub

    Private Sub RCVolBar_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If Locked Then
            Return
        End If
        ' Ends the gesture and raises ButMouseUp whether or not the pointer moved.
        MouseDrawState = eMouseDrawState.Up
        RaiseEvent ButMouseUp(Me, e)
    End Sub

    Private Sub RCVolBar_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        ' The trackers are only updated in the designer; their pixel rectangles depend on the
        ' control size.
        If Me.DesignMode Then
            'update Center point tracker
            Me.CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            'update Focus point tracker
            Me.FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
        End If
    End Sub
#End Region

#Region "Captions"
    Enum eMouseDrawState
        Over
        Down
        Up
        Selected
        UnSelected
        Move
    End Enum
    Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

#End Region
#Region "Protected Methods"
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        ' Raises ButCLick with a synthetic single left click at (0, 0), since a key press brings
        ' no mouse event.
        If Me.UseMnemonic And Me.CanSelect And IsMnemonic(charCode, Me.Text) Then
            Me.Select()
            RaiseEvent ButCLick(Me, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Return True
        End If
        Return False
    End Function
#End Region


End Class
