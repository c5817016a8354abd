Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports daltaRa.Common

<Serializable, System.ComponentModel.ToolboxItem(True), System.Drawing.ToolboxBitmap(GetType(RC_Report_Button), "ButtonLib.Button.bmp")> Partial Public Class RC_Report_Button
    Inherits System.Windows.Forms.Control
    Implements ICloneable
    ''' <summary>
    ''' This is set only by OnPaint and read by the mouse handlers. It reflects authority as of the
    ''' last paint.
    ''' </summary>
    Private Authlock As Boolean
#Region "Enums"
    Public Enum eMouseDrawState
        None
        Over
        Down
        Up
        Selected
        UnSelected
        Move
        Help
        Draging
    End Enum

    Public Enum Line_Pos
        None
        Top
        Bottom
        TopAndBottom
        Left
    End Enum

    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    Public Enum eHLStyle
        Normal
        List
    End Enum

    Public Enum eShape
        Ellipse
        Rectangle
        ListPanel
    End Enum

    Public Enum eStyle
        Button
        Task
        Vars
        Panel
    End Enum

    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private Imagept As PointF
    Private ButtonArea As RectangleF
    Private TextArea As RectangleF
    Private TextArea2 As RectangleF
    Private ImageArea As RectangleF
    Private ImageSizeUse As Size
    Private LineOffset As Single = 0.0

    'Blend for dimmed colors
    Private _ClickColorBlend As Color()
    Private _DisabledBlend As Color()

    'Solid for dimmed colors
    Private _HoverColorSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color

    Private rectSideImage As Rectangle
    Private TempDat As String
    Private DefaultFillType As eFillType

    Public Event MousePos(sender As Object, Xval As Integer, Yval As Integer)
    Public Event ButCLick(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButDragOver(ByVal sender As Object, ByVal e As DragEventArgs)
    Public Event ButLostFocus(ByVal sender As Object, ByVal e As EventArgs)

#End Region

    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private ButPressed As Boolean = False
    ''' <summary>
    ''' This is set by a double click and cleared by the next MouseDown. While it is set, MouseMove
    ''' and MouseUp do nothing.
    ''' </summary>
    Private DoubleClicked As Boolean

    Public Function Clone() As Object Implements ICloneable.Clone
        ' This is a shallow copy: fonts, images, the image list and the blend objects are shared
        ' with the original, not duplicated.
        Return MyBase.MemberwiseClone()
    End Function

    Dim _tagEx As Object = Nothing
    Public Property TagEx() As Object
        Get
            Return _tagEx
        End Get
        Set(ByVal Value As Object)
            _tagEx = Value
        End Set
    End Property

    ' Default Button properties
    Private _Corners As New CornersProperty(6)
    Private _Shape As eShape = eShape.Rectangle
    Private _Style As eStyle = eStyle.Button
    Private _HLStyle As eHLStyle = eHLStyle.List
    Private _HLState As Boolean = False
    Private _Locked As Boolean = False
    Private _CanDoubleClick As Boolean = False
    Private _ListLocked As Boolean = False
    Private _AuthTask As EnumPermission = 0
    Private _XScrollStall As Integer = 4
    Private _YScrollStall As Integer = 4
    Private _DimFactorHover As Integer = 50
    Private _DimFactorClick As Integer = -25
    Private _BorderShow As Boolean = True
    Private _BorderWidth As Integer = 1
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
    Private _LeftBlankWidth As Integer = 0
    Private _RightBlankWidth As Integer = 0
    Private _LinePos As Line_Pos = Line_Pos.TopAndBottom
    Private _HLColor As Color = Color.Transparent
    Private _LineWidth As Integer = 0
    Private _VLineGap As Integer = 10
    Private _HLineGap As Integer = 10
    Private _FillType As eFillType = eFillType.GradientLinear
    Private _FillTypeLinear As System.Drawing.Drawing2D.LinearGradientMode = LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = SystemColors.Control
    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, New Single() {0.0F, 0.5F, 1.0F})
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0.0F, 0.5F, 1.0F})
    Private _HLColorCLickSolid As Color = SystemColors.Control

    ' Default Button Text properties
    Private _Text As String = ""
    Private _AuxText As String = ""
    Private _AuxFont As Font = eFont.Font("Calibri", SysTools.sn(10), System.Drawing.FontStyle.Regular)
    Private _AuxForeColor As Color = System.Drawing.Color.Gray
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _AuxTextMargin As New Padding(2)
    Private _AuxSpacePercent As Single
    Private _TextSmoothingMode As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As New Padding(2)
    Private _TextImageRelation As TextImageRelation = TextImageRelation.Overlay
    Private _TextShadowShow As Boolean = False
    Private _TextShadow As Color = Color.MidnightBlue
    Private _HelpIndex As String
    ' Default Button Disabled Details
    Private _CanLock As Boolean = True
    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)

    ' Default Inner Image properties
    Private _Image As Image = Nothing
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _ImageSize As New Size(16, 16)
    Private _Imagelist As New ImageList
    Private _ImageIndex As Integer

    ' Default Outer Image properties
    Private _SideImage As Image = Nothing
    Private _SideImageSize As New Size(48, 48)
    Private _SideImageIsClickable As Boolean = False
    Private _SideImageBehindText As Boolean = True
    Private _SideImageAlign As ContentAlignment = ContentAlignment.MiddleLeft

    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)

    Private _UseMnemonic As Boolean = True

    Public Sub New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent below,
        ' because Control rejects a transparent back color without it. ResizeRedraw is needed
        ' because every area is recomputed from the size.
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer, True)
        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, System.Drawing.FontStyle.Bold)
    End Sub

    ' Default Button properties
    <Category("Appearance Button"), Description("Get or Set the Corner Radii"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The Shape of the Button as eShape choices (Ellipse, Rectangle, and Triangles)")>
    Public Property Shape() As eShape
        Get
            Return _Shape
        End Get
        Set(ByVal value As eShape)
            _Shape = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")>
    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As eStyle)
            _Style = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The Highlight Style of the Button as eStyle choices (Button, List)")>
    Public Property HLStyle() As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(ByVal value As eHLStyle)
            _HLStyle = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), Description("The Highlight Status of the Button as boolean")>
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            ' Clears any press or move state so that the highlight is drawn as a plain fill, not
            ' mixed with a press still in progress.
            MouseDrawState = eMouseDrawState.None
            Invalidate()
        End Set
    End Property

    <Category("Control Button"), Description("The Locked Status of the Button as boolean")>
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("Flag to detect double clicks for this button")>
    Public Property CanDoubleClick() As Boolean
        Get
            Return _CanDoubleClick
        End Get
        Set(ByVal value As Boolean)
            _CanDoubleClick = value
        End Set
    End Property
    <Category("Control Button"), Description("The Locked Status of button in a list as boolean")>
    Public Property ListLocked() As Boolean
        Get
            Return _ListLocked
        End Get
        Set(ByVal value As Boolean)
            _ListLocked = value
            Invalidate()
        End Set
    End Property
    <Category("Contol Button"), DefaultValue(0), Description("Get or Set the Access Level for this button")>
    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As EnumPermission)
            _AuthTask = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(1), Description("Get or Set the x scroll stall")>
    Public Property XScrollStall() As Integer
        Get
            Return _XScrollStall
        End Get
        Set(ByVal value As Integer)
            _XScrollStall = value
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(1), Description("Get or Set the y scroll stall")>
    Public Property YScrollStall() As Integer
        Get
            Return _YScrollStall
        End Get
        Set(ByVal value As Integer)
            _YScrollStall = value
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(50), Description("Get or Set how much to dim the color on mouse rollover. Positive to Lighten and negative to Darken")>
    Public Property DimFactorHover() As Integer
        Get
            Return _DimFactorHover
        End Get
        Set(ByVal value As Integer)
            _DimFactorHover = value
            ' Both the blend and the solid dimmed colors depend on the dim factors, so both are
            ' rebuilt.
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(-25), Description("Get or Set how much to dim the color on mouse down. Positive to Lighten and negative to Darken")>
    Public Property DimFactorClick() As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(ByVal value As Integer)
            _DimFactorClick = value
            UpdateDimBlends()
            UpdateDimColors()
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(True), Description("Get or Set whether to show the Border")>
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(1), Description("Get or Set the Border width")>
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The Linear Blend type")>
    Public Property BorderShadeType() As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal value As LinearGradientMode)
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
    <Category("Appearance Button"), DefaultValue(0), Description("Get or Set the blank Border width of a tag style button")>
    Public Property LeftBlankWidth() As Integer
        Get
            Return _LeftBlankWidth
        End Get
        Set(ByVal value As Integer)
            _LeftBlankWidth = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(0), Description("Get or Set the blank Border width of a tag style button")>
    Public Property RightBlankWidth() As Integer
        Get
            Return _RightBlankWidth
        End Get
        Set(ByVal value As Integer)
            _RightBlankWidth = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The position of the highlight line")>
    Public Property Linepos() As Line_Pos
        Get
            Return _LinePos
        End Get
        Set(ByVal value As Line_Pos)
            _LinePos = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The color of the highlight line")>
    Public Property HLColor() As Color
        Get
            Return _HLColor
        End Get
        Set(ByVal value As Color)
            _HLColor = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The width of the highlight line")>
    Public Property LineWidth() As Integer
        Get
            Return _LineWidth
        End Get
        Set(ByVal value As Integer)
            _LineWidth = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The vertical border gap of the highlight line")>
    Public Property VLineGap() As Integer
        Get
            Return _VLineGap
        End Get
        Set(ByVal value As Integer)
            _VLineGap = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The horizontal border gap of the highlight line")>
    Public Property HLineGap() As Integer
        Get
            Return _HLineGap
        End Get
        Set(ByVal value As Integer)
            _HLineGap = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The Fill Type to apply to the Button")>
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            ' OnPaint also writes DefaultFillType on every enabled paint, so the value set here
            ' lasts only until the next paint.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The Linear Blend type")>
    Public Property FillTypeLinear() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As System.Drawing.Drawing2D.LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The Solid Color to fill the Button")>
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property
    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _ColorFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("The ColorBlend used to fill the Button when the Mouse is down")>
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            ' This setter does not repaint. The new blend appears at the next paint.
            _HLColorCLick = value
        End Set
    End Property
    <Category("Appearance Button"), Description("The Solid Color used to fill the Button when the Mouse is down")>
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            _HLColorCLickSolid = value
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("Button"), Description("Get or Set the Button Text")>
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("Button"), Description("Get or Set the Button Text")>
    Public Property AuxText() As String
        Get
            Return _AuxText
        End Get
        Set(ByVal value As String)
            _AuxText = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("Button"), Description("Get or Set the Button AuxText Font")>
    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("Button"), Description("Get or Set the color for the Aux Text")>
    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal value As Color)
            _AuxForeColor = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), DefaultValue(ContentAlignment.MiddleCenter), Description("Get or Set the alignment for the text")>
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _AuxTextAlign = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("2,2,2,2"), Description("Get or Set the margion between the text and the button edge")>
    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal value As Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("Get or Set the percentage of the button space allocated to the Aux Text")>
    Public Property AuxSpacePercent() As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            ' The value is stored as a fraction and shown as a percent. Setting 25 stores 0.25,
            ' and the getter returns 25.
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), DefaultValue(Drawing.Text.TextRenderingHint.ClearTypeGridFit), Description("Get or Set if the text is rendered with a Smoothing technique")>
    Public Property TextSmoothingMode() As Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(ContentAlignment.MiddleCenter), Description("Get or Set the alignment for the text")>
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("2,2,2,2"), Description("Get or Set the margion between the text and the button edge")>
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(TextImageRelation.Overlay), Description("Get or Set the Relationship of the Text to the Image")>
    Public Property TextImageRelation() As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(ByVal value As TextImageRelation)
            _TextImageRelation = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), DefaultValue(False), Description("Get or Set if the Text has a shadow")>
    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal value As Boolean)
            _TextShadowShow = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(GetType(Color), "MidnightBlue"), Description("Get or Set the color of the Shadow Text")>
    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal value As Color)
            _TextShadow = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("Get or Set the Help file message index")>
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal value As String)
            _HelpIndex = value
        End Set
    End Property


    ' Default Button Disabled Details

    <Description("Allows the button to be locked when System_lock =true"), Category("Appearance Button")>
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal value As Boolean)
            _CanLock = value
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
    <Category("Appearance Button"), DefaultValue(GetType(Color), "DimGray"), Description("Get or Set the color of the disabled button Text")>
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

    ' Default Inner Image properties
    <Category("Appearance Button"), DefaultValue("(None)"), Description("Get or Set the small Image next to text")>
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(System.Drawing.ContentAlignment.MiddleCenter), Description("Get or Set the placement of the Image")>
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _ImageAlign = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("16, 16"), Description("Get or Set the Size of the Image")>
    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal value As Size)
            _ImageSize = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("(None)"), Description("Get or Set the ImageList control")>
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal value As ImageList)
            _Imagelist = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), Description("Get or Set the ImageList control")>
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal value As Integer)
            ' An empty list or an index out of range is ignored without error. A valid index also
            ' replaces Image.
            If Imagelist.Images.Count > 0 Then
                If value >= 0 And value < Imagelist.Images.Count Then
                    _ImageIndex = value
                    Image = Imagelist.Images.Item(value)
                    Invalidate()
                End If
            End If
        End Set
    End Property

    ' Default Outer Image properties
    <Category("Appearance Button"), DefaultValue("(None)"), Description("Get or Set the Side Image")>
    Public Property SideImage() As Image
        Get
            Return _SideImage
        End Get
        Set(ByVal value As Image)
            _SideImage = value
            ' A non-null image resets SideImageSize to the image's own size. Set SideImageSize
            ' after SideImage to override it.
            If Not value Is Nothing Then
                _SideImageSize = value.Size
            End If
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue("48, 48"), Description("Get or Set the Size of the Side Image")>
    Public Property SideImageSize() As Size
        Get
            Return _SideImageSize
        End Get
        Set(ByVal value As Size)
            _SideImageSize = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(False), Description("Get or Set if the Side Image raises its own click event")>
    Public Property SideImageIsClickable() As Boolean
        Get
            Return _SideImageIsClickable
        End Get
        Set(ByVal value As Boolean)
            _SideImageIsClickable = value
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(True), Description("Get or Set if the Side Image is in front or behind the Text")>
    Public Property SideImageBehindText() As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(ByVal value As Boolean)
            _SideImageBehindText = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button"), DefaultValue(System.Drawing.ContentAlignment.MiddleLeft), Description("Get or Set the Side Image Alignment")>
    Public Property SideImageAlign() As ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _SideImageAlign = value
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
    Category("Appearance Button"),
    Description("The CenterPoint and FocusScales for the ColorBlend")>
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            Invalidate()
        End Set
    End Property
    <DefaultValue(True),
    Description("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key."),
    Category("Appearance Button")>
    Public Property UseMnemonic() As Boolean
        Get
            Return _UseMnemonic
        End Get
        Set(ByVal value As Boolean)
            _UseMnemonic = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        LineOffset = 0
        Dim BorderFillUse As DaltaraControlClass
        Dim ForeColorUse As Color
        Dim AuxForeColorUse As Color
        Dim TextShadowColor As Color
        If Enabled Then
            ' Authlock is worked out only here, on each paint. The mouse handlers read the value
            ' from the most recent paint, so a change in authority has no effect on clicks until
            ' the button has been repainted.
            If Data.Authority.IsAuthorised(AuthTask) Then
                Authlock = False
                BorderFillUse = _BorderFillBlend
                ForeColorUse = ForeColor
                AuxForeColorUse = _AuxForeColor
                TextShadowColor = _TextShadow
                DefaultFillType = FillType
            Else
                Authlock = True
                BorderFillUse = _DisBorderFillBlend
                ForeColorUse = ForeColor
                AuxForeColorUse = _AuxForeColor
                TextShadowColor = _TextShadow
                DefaultFillType = eFillType.Solid
            End If
            If ListLocked = False And Not Authlock Then
                BorderFillUse = _BorderFillBlend
                ForeColorUse = ForeColor
                AuxForeColorUse = _AuxForeColor
                TextShadowColor = _TextShadow
                DefaultFillType = FillType
            Else
                BorderFillUse = _DisBorderFillBlend
                ForeColorUse = ForeColor
                AuxForeColorUse = _AuxForeColor
                TextShadowColor = _TextShadow
                DefaultFillType = eFillType.Solid
            End If
        Else
            ' The disabled branch leaves DefaultFillType at its last value, so a disabled button
            ' keeps whichever fill type it had when it was last painted enabled.
            BorderFillUse = _DisBorderFillBlend
            ForeColorUse = _DisabledTextCol
            AuxForeColorUse = _DisabledTextCol
            TextShadowColor = GrayTheColor(_TextShadow)
        End If
        ' One pixel is taken off the width and height when a border is drawn, so the right and
        ' bottom edges of the pen fall inside the client area instead of one pixel outside it.
        If BorderShow And BorderWidth > 0 Then
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If
        Dim BorderPen As Pen
        Dim ButtonPath As Drawing2D.GraphicsPath = GetPath()
        ' With a BackgroundImage the fill is skipped entirely. Only the border, lines and text are
        ' drawn over the image that the base class paints as the background.
        If BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using Sb As New SolidBrush(GetFill())
                        e.Graphics.FillPath(Sb, ButtonPath)
                    End Using
                Case eFillType.GradientPath
                    Using Pb As New PathGradientBrush(ButtonPath)
                        Dim cb As New ColorBlend
                        cb.Colors = GetFillBlend()
                        ' Positions always come from ColorFillBlend, but Colors may come from
                        ' HLColorClick or the disabled blend. Every blend used here must therefore
                        ' have the same number of stops as ColorFillBlend, because a ColorBlend
                        ' whose Colors and Positions lengths differ is rejected when assigned to
                        ' InterpolationColors. All the default blends have three stops.
                        cb.Positions = ColorFillBlend.iPoint
                        Pb.FocusScales = FocalPoints.FocusScales()
                        ' FocalPoints.CenterPoint holds fractions of the control size, while the
                        ' brush needs pixels. For example, 0.5, 0.5 on a 90 x 25 button gives a
                        ' center of (45, 12.5).
                        Pb.CenterPoint = New PointF(Width * FocalPoints.CenterPoint.X, Height * FocalPoints.CenterPoint.Y)

                        Pb.InterpolationColors = cb
                        e.Graphics.FillPath(Pb, ButtonPath)
                    End Using
                Case eFillType.GradientLinear
                    ' The two White colors are placeholders, and the InterpolationColors set below
                    ' replace them. LinearGradientBrush throws if ButtonArea has zero width or
                    ' height, for example when Padding is as large as the control.
                    Using Fb As New LinearGradientBrush(ButtonArea, Color.White, Color.White, _FillTypeLinear)
                        Dim cb As New ColorBlend
                        cb.Colors = GetFillBlend()
                        cb.Positions = ColorFillBlend.iPoint
                        Fb.InterpolationColors = cb
                        e.Graphics.FillPath(Fb, ButtonPath)

                    End Using
            End Select
        End If
        If BorderShow And BorderWidth > 0 Then
            Using brBorderBrush As New LinearGradientBrush(ButtonArea, Color.White, Color.White, _BorderShadeType)
                Dim cb As New ColorBlend
                cb.Colors = BorderFillUse.iColor
                cb.Positions = BorderFillUse.iPoint
                brBorderBrush.InterpolationColors = cb
                BorderPen = New Pen(brBorderBrush, _BorderWidth)
                ' Inset keeps the whole pen width inside the path, so wider borders grow inward
                ' rather than being clipped at the control edge.
                BorderPen.Alignment = PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(BorderPen, ButtonPath)
            BorderPen.Dispose()
        End If

        If LineWidth > 0 Then
            Dim ptStart As Point
            Dim ptEnd As Point
            Dim VLineGap As Integer = _VLineGap
            Dim HLineGap As Integer = _HLineGap
            Using LinePen As New Pen(HLColor, LineWidth)

                If Linepos = Line_Pos.TopAndBottom Or Linepos = Line_Pos.Top Then
                    ' VLineGap is the inset from the left and right ends and HLineGap the inset
                    ' from the top or bottom edge. The half width moves the line centre inward, so
                    ' the outer edge of the stroke sits at the gap: LineWidth 4 and HLineGap 10
                    ' put the centre at y = 12.
                    ptStart = New Point(VLineGap, HLineGap + (LineWidth / 2))
                    ptEnd = New Point(Width - VLineGap, HLineGap + (LineWidth / 2))
                    e.Graphics.DrawLine(LinePen, ptStart, ptEnd)
                End If
                If Linepos = Line_Pos.TopAndBottom Or Linepos = Line_Pos.Bottom Then
                    ptStart = New Point(VLineGap, Height - HLineGap - (LineWidth / 2))
                    ptEnd = New Point(Width - VLineGap, Height - HLineGap - (LineWidth / 2))
                    e.Graphics.DrawLine(LinePen, ptStart, ptEnd)
                End If
                If Linepos = Line_Pos.Left Then
                    ptStart = New Point(VLineGap, HLineGap)
                    ptEnd = New Point(VLineGap, Height - HLineGap)
                    e.Graphics.DrawLine(LinePen, ptStart, ptEnd)
                End If
            End Using
        End If
        ' This must run before any text is drawn, because it computes TextArea and TextArea2 for
        ' the current size and press state.
        SetImageAndText(e.Graphics)
        ButtonPath.Dispose()

        If TextShadowShow Then
            ' TextArea and TextArea2 are fields shared with the pass below. Each offset is undone
            ' straight away so the main text is drawn at the unshifted position.
            TextArea.Offset(1, 1)
            DrawTextUsing(e.Graphics, Text, Font, TextShadowColor, TextArea, TextAlign)
            TextArea.Offset(-1, -1)
            TextArea2.Offset(1, 1)
            DrawTextUsing(e.Graphics, AuxText, _AuxFont, TextShadowColor, TextArea2, AuxTextAlign)
            TextArea2.Offset(-1, -1)
        End If
        If _Style = eStyle.Button Or _Style = eStyle.Panel Then
            DrawTextUsing(e.Graphics, Text, Font, ForeColorUse, TextArea, TextAlign)
        ElseIf _Style = eStyle.Task Then
            DrawTextUsing(e.Graphics, Text, Font, ForeColorUse, TextArea, TextAlign)
            DrawTextUsing(e.Graphics, AuxText, _AuxFont, AuxForeColorUse, TextArea2, AuxTextAlign)
        ElseIf _Style = eStyle.Vars Then
            DrawTextUsing(e.Graphics, Text, Font, ForeColorUse, TextArea, TextAlign)
            DrawTextUsing(e.Graphics, AuxText, _AuxFont, AuxForeColorUse, TextArea2, AuxTextAlign)
        End If
    End Sub

    Private Sub DrawTextUsing(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal c As Color, ByVal r As RectangleF, ByVal align As ContentAlignment)
        Using br As New SolidBrush(c), sf As StringFormat = GetStringFormat(align)
            g.DrawString(s, f, br, r, sf)
        End Using
    End Sub

    Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
        Dim ShadeDepth As Integer
        ' -1 means "use the default depth of 50", so a depth of exactly -1 cannot be requested.
        ' The channels are clamped at 0 and alpha is dropped. For example, (100, 30, 200) at 50
        ' gives (50, 0, 150).
        If DisShadeFactor <> -1 Then
            ShadeDepth = DisShadeFactor
        Else
            ShadeDepth = 50
        End If
        Dim newR As Integer = C.R - ShadeDepth
        If newR < 0 Then newR = 0
        Dim newB As Integer = C.B - ShadeDepth
        If newB < 0 Then newB = 0
        Dim newG As Integer = C.G - ShadeDepth
        If newG < 0 Then newG = 0
        Return Color.FromArgb(newR, newG, newB)
    End Function

    Private Function GetPath() As System.Drawing.Drawing2D.GraphicsPath
        Dim ButPath As New Drawing2D.GraphicsPath
        Select Case Shape
            Case eShape.Ellipse
                ButPath.AddEllipse(ButtonArea)
            Case eShape.Rectangle
                ButPath.Dispose()
                ButPath = GetRoundedRectPath(ButtonArea)
            Case eShape.ListPanel
                ButPath.Dispose()
                ButPath = GetListPanelPath(ButtonArea)
        End Select
        Return ButPath
    End Function


    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim Shrink As Single
        ' Each pair of neighbouring radii is scaled down so that together they fit the side they
        ' share. For example, width 10 with UpperLeft 6 and UpperRight 6 gives 10/12 = 0.83, and
        ' both radii become 5. A radius reduced by one pair is carried reduced into the next
        ' pair's check.
        Shrink = butRect.Width / (c.UpperLeft + c.UpperRight)
        ' When both radii are 0 the division yields Infinity, or NaN for a zero-size rectangle.
        ' Neither compares below 1, so zero corners pass through unchanged.
        If Shrink < 1 Then
            c.UpperLeft = CInt(c.UpperLeft * Shrink)
            c.UpperRight = CInt(c.UpperRight * Shrink)
        End If
        Shrink = (butRect.Height) / (c.UpperRight + c.LowerRight)
        If Shrink < 1 Then
            c.UpperRight = CInt(c.UpperRight * Shrink)
            c.LowerRight = CInt(c.LowerRight * Shrink)
        End If
        Shrink = (butRect.Width) / (c.LowerRight + c.LowerLeft)
        If Shrink < 1 Then
            c.LowerRight = CInt(c.LowerRight * Shrink)
            c.LowerLeft = CInt(c.LowerLeft * Shrink)
        End If
        Shrink = (butRect.Height) / (c.UpperLeft + c.LowerLeft)
        If Shrink < 1 Then
            c.UpperLeft = CInt(c.UpperLeft * Shrink)
            c.LowerLeft = CInt(c.LowerLeft * Shrink)
        End If

        Return c
    End Function
    Private Function GetStringFormat(ByVal ctrlalign As System.Drawing.ContentAlignment) As StringFormat
        Dim sf As New StringFormat()

        Select Case ctrlalign
            Case System.Drawing.ContentAlignment.MiddleCenter
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Center
            Case System.Drawing.ContentAlignment.MiddleLeft
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Near
            Case System.Drawing.ContentAlignment.MiddleRight
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Far
            Case System.Drawing.ContentAlignment.TopCenter
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Center
            Case System.Drawing.ContentAlignment.TopLeft
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Near
            Case System.Drawing.ContentAlignment.TopRight
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Far

            Case System.Drawing.ContentAlignment.BottomCenter
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Center
            Case System.Drawing.ContentAlignment.BottomLeft
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Near

            Case System.Drawing.ContentAlignment.BottomRight
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Far
        End Select
        ' With Show, an ampersand underlines the next character instead of being drawn. With None
        ' the ampersand is drawn as text.
        If UseMnemonic Then sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show Else sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None
        Return sf
    End Function
    Private Sub SetImageAndText(ByVal g As Graphics)

        PressedOffset = 0
        ' The text drops by one pixel only in the Down state. Selected, which MouseDown sets, does
        ' not move the text.
        If MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1
        End If
        If Image IsNot Nothing Then
            ImageSizeUse = ImageSize
        Else
            ImageSizeUse = New Size(0, 0)
        End If
        Dim s As SizeF
        If _Style = eStyle.Button Or _Style = eStyle.Panel Then
            TextArea = AdjustRect(ButtonArea, _TextMargin)
            ImageArea = ButtonArea
            TextArea.Y += PressedOffset
            Imagept = ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
            Imagept.X += ButtonArea.X
        Else
            If _Style = eStyle.Task Or _Style = eStyle.Button Or _Style = eStyle.Task Then
                Dim AuxHeightSpacing As Single

                With _TextMargin
                    ' _AuxSpacePercent is a fraction. For Task style the aux text gets the lower
                    ' part of the height and the main text the upper part. Height 60 at 0.25 gives
                    ' 15: the main text gets bottom padding 15 + 2 = 17, and the aux text gets top
                    ' padding 60 - 15 + 2 = 47.
                    AuxHeightSpacing = ButtonArea.Height() * _AuxSpacePercent
                    s = g.MeasureString(Text, Font)
                    TextArea = AdjustRect(ButtonArea, New Padding(.Left, .Top, .Right, (AuxHeightSpacing + .Bottom)))
                    TextArea.Y += PressedOffset
                End With
                With _AuxTextMargin
                    AuxHeightSpacing = ButtonArea.Height() - (ButtonArea.Height() * _AuxSpacePercent)
                    s = g.MeasureString(AuxText, AuxFont)
                    TextArea2 = AdjustRect(ButtonArea, New Padding(.Left, (AuxHeightSpacing + .Top), .Right, .Bottom))
                    TextArea2.Y += PressedOffset
                End With
            ElseIf _Style = eStyle.Vars Then
                Dim AuxHeightSpacing As Single
                With _TextMargin
                    ' Vars style splits the width the same way, with the main text on the left and
                    ' the aux text on the right share.
                    AuxHeightSpacing = ButtonArea.Width() * _AuxSpacePercent
                    s = g.MeasureString(Text, Font)
                    TextArea = AdjustRect(ButtonArea, New Padding(.Left, .Top, (AuxHeightSpacing + .Right), .Bottom))
                    TextArea.Y += PressedOffset
                End With
                With _AuxTextMargin
                    AuxHeightSpacing = ButtonArea.Width() - (ButtonArea.Width() * _AuxSpacePercent)
                    s = g.MeasureString(AuxText, AuxFont)
                    TextArea2 = AdjustRect(ButtonArea, New Padding((AuxHeightSpacing + .Left), .Top, .Right, .Bottom))
                    TextArea2.Y += PressedOffset
                End With
            End If
        End If
    End Sub

    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF

        Dim GetPt As New PointF

        Select Case sf.Alignment
            Case StringAlignment.Center
                ' Near and Far keep a 2 px gap from the edge. For example, a 90 px area with a 16
                ' px image gives x = 37 centred and x = 72 for Far.
                GetPt.X = ((Area.Width - ImageArea.Width) / 2)
            Case StringAlignment.Near
                GetPt.X = 2
            Case StringAlignment.Far
                GetPt.X = (Area.Width - ImageArea.Width - 2)
        End Select
        Select Case sf.LineAlignment
            Case StringAlignment.Center
                GetPt.Y = ((Area.Height - ImageArea.Height) / 2)
            Case StringAlignment.Near
                GetPt.Y = 2
            Case StringAlignment.Far
                GetPt.Y = (Area.Height - ImageArea.Height - 2)
        End Select
        Return GetPt
    End Function

    Private Sub UpdateDimBlends()
        ' The arrays are cloned so that writing the dimmed colors by index never changes the
        ' colors held in ColorFillBlend. Both derived blends must be rebuilt whenever
        ' ColorFillBlend or a dim factor changes, which is why those setters call this.
        _ClickColorBlend = DirectCast(_ColorFillBlend.iColor.Clone(), Color())
        _DisabledBlend = DirectCast(_ColorFillBlend.iColor.Clone(), Color())
        Dim CurrentColor As Color
        For ti As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            CurrentColor = _ColorFillBlend.iColor(ti)
            _ClickColorBlend(ti) = DimTheColor(CurrentColor, _DimFactorClick)
            _DisabledBlend(ti) = GrayTheColor(CurrentColor)
        Next
    End Sub

    Private Sub UpdateDimColors()
        _HoverColorSolid = DimTheColor(_ColorFillSolid, _DimFactorHover)
        _ClickColorSolid = DimTheColor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GrayTheColor(_ColorFillSolid)
    End Sub

    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color
        ' Only the named Transparent value is returned unchanged here. A color built from ARGB
        ' with alpha 0 does not compare equal to it and is shifted like any other color.
        If DimColor = Color.Transparent Or DimDegree = 0 Then Return DimColor

        ' The same amount is added to each channel, and the result is clamped to 0..255 and
        ' returned fully opaque. For example, (200, 100, 20) with +50 gives (250, 150, 70), and
        ' with -25 gives (175, 75, 0).
        Dim NewR As Integer = DimColor.R + DimDegree
        Dim NewG As Integer = DimColor.G + DimDegree
        Dim NewB As Integer = DimColor.B + DimDegree
        If NewR > 255 Then NewR = 255
        If NewG > 255 Then NewG = 255
        If NewB > 255 Then NewB = 255
        If NewR < 0 Then NewR = 0
        If NewG < 0 Then NewG = 0
        If NewB < 0 Then NewB = 0
        Dim AdjustColor As Color = Color.FromArgb(NewR, NewG, NewB)
        Return AdjustColor
    End Function

    Public Function GrayTheColor(ByVal GrayColor As Color) As Color
        ' The weighted sum never exceeds 255, so no clamp is needed, and alpha is kept. Pure red
        ' (255, 0, 0) gives 76.5, which rounds to even as 76.
        Dim GrayScale As Integer = (GrayColor.R * 0.3) + (GrayColor.G * 0.59) + (GrayColor.B * 0.11)
        Dim DisabledColor As Color = Color.FromArgb(GrayColor.A, GrayScale, GrayScale, GrayScale)
        Return DisabledColor
    End Function

    Private Function GetFillBlend() As Color()
        If Enabled Then
            ' HLState forces the pressed look. Timer1 toggles it to make the button flash between
            ' the normal and the click colors.
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return _HLColorCLick.iColor
            Else
                Return _ColorFillBlend.iColor
            End If
        Else
            If _DisabledBlend Is Nothing Then UpdateDimBlends()
            Return _DisabledBlend
        End If

    End Function

    Private Function GetFill() As Color
        If Enabled Then
            ' This is the solid-fill counterpart of GetFillBlend and follows the same rules for
            ' state and Enabled.
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return _HLColorCLickSolid
            Else
                Return _ColorFillSolid
            End If
        Else
            Return _DisabledSolid
        End If

    End Function
    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        ' Padding.Horizontal is Left + Right. For example, a 90 x 25 rectangle with Padding(2)
        ' becomes (2, 2, 86, 21). Padding larger than the rectangle leaves a negative width.
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function
    Private Function AdjustRectMan(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function

    Private Function AdjustRect(ByVal BaseRect As Rectangle, ByVal Pad As Padding) As Rectangle
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function

    Private Function GetRoundedRectPath(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath
        Dim RoundRect As New Drawing2D.GraphicsPath
        Dim RectX, RectY, RectWidth, RectHeight As Integer
        Dim LineOffset As Integer = 0
        Dim Bradius As Integer = 0

        ' The origin comes from Padding, not BaseRect.X/Y. This matches ButtonArea only because
        ' OnPaint builds ButtonArea from (0, 0) offset by Padding.
        RectX = 0 + LineOffset + Padding.Left
        RectY = 0 + LineOffset + Padding.Top
        ' Width and height are converted to Integer, so a fractional ButtonArea loses its fraction
        ' here.
        RectWidth = BaseRect.Width
        RectHeight = BaseRect.Height

        Dim x1 As Integer
        Dim x2 As Integer
        Dim m_Corners As CornersProperty = CheckCorners(Corners, BaseRect)
        With RoundRect
            'Upper And Top
            x1 = m_Corners.UpperLeft
            x2 = m_Corners.UpperRight
            ' Each side is drawn as a line from the end of one corner to the start of the next,
            ' followed by the corner arc. The arc's box is twice the radius, since AddArc takes a
            ' diameter.
            .AddLine((RectX + x1), RectY, ((RectX + RectWidth) - x2), RectY)
            If x2 > 0 Then
                x2 = x2 * 2
                .AddArc((RectX + RectWidth) - x2, RectY, x2, x2, 270, 90)
            End If
            'Right And Side
            x1 = m_Corners.UpperRight
            x2 = m_Corners.LowerRight
            .AddLine((RectX + RectWidth), RectY + x1, ((RectX + RectWidth)), ((RectY + RectHeight) - x2))
            If x2 > 0 Then
                x2 = x2 * 2
                .AddArc((RectX + RectWidth) - x2, (RectY + RectHeight) - x2, x2, x2, 0, 90)
            End If

            'Bottom And Lower
            x1 = m_Corners.LowerRight
            x2 = m_Corners.LowerLeft
            .AddLine((RectX + RectWidth) - x1, ((RectY + RectHeight)), (RectX + x2), ((RectY + RectHeight)))
            If x2 > 0 Then
                x2 = x2 * 2
                .AddArc(RectX, (RectY + RectHeight) - x2, x2, x2, 90, 90)
            End If

            'Left And Side
            x1 = m_Corners.LowerLeft
            x2 = m_Corners.UpperLeft
            .AddLine(RectX, (RectY + RectHeight) - x1, RectX, (RectY + x2))
            If x2 > 0 Then
                x2 = x2 * 2
                .AddArc(RectX, RectY, x2, x2, 180, 90)
            End If
            'Close What We Just Added
            x1 = m_Corners.UpperLeft
            x2 = m_Corners.UpperRight
            ' Repeating the top edge joins the last arc back to the start of the figure, since the
            ' path is never closed explicitly.
            .AddLine((RectX + x1), RectY, ((RectX + RectWidth) - x2), RectY)

        End With
        Return RoundRect
    End Function

    Private Function GetListPanelPath(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath
        Dim RoundRect As New Drawing2D.GraphicsPath
        Dim RectX, RectY, RectWidth, RectHeight As Integer
        Dim LineOffset As Integer = 0
        Dim Bradius As Integer = 0

        If Style = eStyle.Panel Then
            RectX = 0
            RectY = 0
            RectWidth = BaseRect.Width
            RectHeight = BaseRect.Height
        Else
            If _BorderWidth Mod 2 = 0 Then 'even number
                RectX = 0
                RectY = RectY
                RectWidth = BaseRect.Width
                RectHeight = BaseRect.Height
            Else
                RectX = 0
                RectY = 0
                RectWidth = BaseRect.Width
                RectHeight = BaseRect.Height
            End If
        End If
        Dim x1, x2 As Integer
        Dim m_Corners As CornersProperty = CheckCorners(Corners, BaseRect)
        With RoundRect

            'Bottom And Lower
            x1 = m_Corners.LowerRight
            x2 = m_Corners.LowerLeft
            .AddLine(RectX + RectWidth - x1, RectY + RectHeight, (RectX + x2), RectY + RectHeight)
            If x2 > 0 Then
                x2 = x2 * 2
                .AddArc(RectX, RectY + RectHeight - x2, x2, x2, 90, 90)
            End If

            'Left And Side
            x1 = m_Corners.LowerLeft
            x2 = m_Corners.UpperLeft
            .AddLine(RectX, (RectY + RectHeight) - x1, RectX, RectY + x2)
            If x2 > 0 Then
                x2 = x2 * 2
                .AddArc(RectX, RectY, x2, x2, 180, 90)
            End If

            'Upper And Top
            x1 = m_Corners.UpperLeft
            x2 = m_Corners.UpperRight
            .AddLine(RectX + x1, RectY, (RectX + RectWidth) - x2, RectY)
        End With
        Return RoundRect
    End Function


    Private Sub RC_Report_Button_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        RaiseEvent ButDragOver(Me, e)
    End Sub

    Private Sub RC_Report_Button_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        RaiseEvent ButLostFocus(Me, e)
    End Sub

    Private Sub RC_Report_Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        ' DoubleClicked is set even when the button is locked. MouseMove and MouseUp then ignore
        ' input until the next MouseDown.
        If CanDoubleClick Then
            DoubleClicked = True
            ' VB gives And a higher precedence than Or, so this reads "Locked Or (CanLock And the
            ' session user is locked)". A Locked button is refused even when CanLock is False, and
            ' CanLock only decides whether the session lock applies. The same test guards
            ' MouseDown, MouseMove and MouseUp.
            If Locked Or CanLock And ActiveSession.User.IsLocked Then
                SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Else
                ' Double clicks are acted on only for List highlight style, and only when the
                ' button is not locked, not list locked and was authorised at the last paint.
                If HLStyle = eHLStyle.List Then
                    ActiveSession.SetNextLogoff(0)
                    If Not Locked And Not _ListLocked And Not Authlock Then
                        SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Text & vbTab & "( ButDoubleClick Event)")
                        RaiseEvent ButDoubleCLick(Me, e)

                        ' A double click that lands outside both the drawn shape and the side
                        ' image is passed on to the parent as a left double click. wParam and
                        ' lParam are zero, so the parent sees no modifier keys and the position
                        ' (0, 0).
                        Using HitPath As Drawing2D.GraphicsPath = GetPath()
                            If Not HitPath.IsVisible(e.X, e.Y) AndAlso Not rectSideImage.Contains(e.Location) Then
                                SendMessage(Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
                            End If
                        End Using

                    End If
                End If
            End If
        End If
    End Sub

    Private Sub RC_Report_Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Clears a Move or Down state left over from an earlier press, so that a new press cannot
        ' continue an old gesture.
        If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Down Then
            MouseDrawState = eMouseDrawState.None
        End If

        If Locked Or CanLock And ActiveSession.User.IsLocked Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If
        ActiveSession.SetNextLogoff(0)

        TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Text
        ' In help mode the press is only audited. MouseUp opens the help form, and no ButMouseDown
        ' or gesture starts.
        If Declarations.Help_ButMode Then
            Exit Sub
        End If
        DoubleClicked = False
        ' When Authlock is set the press is still audited and repainted, but StartX/StartY are not
        ' recorded, ButMouseDown is not raised and the state never becomes Selected. ButPressed
        ' also stays False, so MouseUp raises nothing either.
        If Not Authlock Then
            Dim ClickMouse As Boolean
            ' An ellipse accepts a press anywhere in the control, including its corners. Other
            ' shapes only accept a press that falls inside the drawn path.
            If Me.Shape = eShape.Ellipse Then
                ClickMouse = True
            Else
                Using HitPath As Drawing2D.GraphicsPath = GetPath()
                    If HitPath.IsVisible(e.X, e.Y) Then
                        ClickMouse = True
                    Else
                        ClickMouse = False
                    End If
                End Using
            End If
            ' ButPressed is set even when the press misses the path, so MouseUp can still run the
            ' List or Normal branch for such a press.
            ButPressed = True
            If ClickMouse Then
                ' This is the reference point for the gesture distances in MouseMove.
                StartYVal = e.Y
                StartXVal = e.X
                TempDat = TempDat & (vbTab & " (Set List scroll start)")
                RaiseEvent ButMouseDown(Me, e)
                MouseDrawState = eMouseDrawState.Selected
            End If
        End If
        ' Refresh paints at once, so the pressed look shows before the audit write that follows.
        Refresh()
        SysAudit.WriteAuditButton(TempDat)
    End Sub

    Private StartYVal As Single
    Private StartXVal As Single
    Private TempMoving As Boolean

    Private Sub RC_Report_Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' After a double click, moves are ignored until the next MouseDown clears DoubleClicked.
        ' This stops the second click of the pair from starting a drag.
        If DoubleClicked Then Exit Sub

        If Locked Or CanLock And ActiveSession.User.IsLocked Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If

        If MouseDrawState = eMouseDrawState.Selected Then
            ' A press becomes a gesture once the pointer strays more than the stall distance on
            ' either axis. With the default of 4, a move of 5 px in X or Y from the press point
            ' starts it, and 4 px does not.
            If Math.Abs(e.Y - StartYVal) > YScrollStall Or Math.Abs(e.X - StartXVal) > XScrollStall Then
                Me.MouseDrawState = eMouseDrawState.Move
            End If
        End If
        If MouseDrawState = eMouseDrawState.Move Then
            ' The distances are measured from the press point, not from the previous move.
            ' Handlers of GestureMove receive the running total, for example (0, 12) and then (0,
            ' 20), not the step between events.
            Dim YScrollDist As Single = (e.Y - StartYVal)
            Dim XScrollDist As Single = (e.X - StartXVal)
            If YScrollDist = 0 And XScrollDist = 0 Then Exit Sub


            ' TempMoving makes the gesture audit entry appear once per gesture. MouseUp clears the
            ' flag when the gesture ends.
            If TempMoving = False Then SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Gesture " & vbTab & Text & "...")
            TempMoving = True
            RaiseEvent MousePos(Me, e.X, e.Y)
            RaiseEvent GestureMove(Me, XScrollDist, YScrollDist)
        End If
    End Sub

    Public Event GestureMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
    Public Event GestureStop(ByVal sender As Object, ByVal e As MouseEventArgs)


    Private Sub RC_Report_Button_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter

    End Sub

    Private Sub RC_Report_Button_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave

    End Sub

    Private Sub RC_Report_Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Locked Or CanLock And ActiveSession.User.IsLocked Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            Exit Sub
        End If

        ' The lock test above runs first, so a locked button never opens help. Help mode is
        ' one-shot: it is switched off here, the flashing help button is stopped, and the help
        ' form blocks until it is closed.
        If Declarations.Help_ButMode Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")
            MouseDrawState = eMouseDrawState.Up
            Declarations.ActiveHelpBut_New.Flashrate = 0.0
            Declarations.ActiveHelpBut_New.HLState = False
            Declarations.Help_ButMode = False
            Dim frmhelpbut As New frmHelp
            frmhelpbut.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
            frmhelpbut.ShowDialog()
            frmhelpbut.Dispose()
            frmhelpbut = Nothing
        Else
            ' The mouse up that ends a double click raises no click or up event, so a double click
            ' does not also fire ButCLick.
            If DoubleClicked Then Exit Sub
            TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Text
            If Not Locked And Not Authlock Then
                If ButPressed Then
                    If MouseDrawState = eMouseDrawState.Move Then
                        MouseDrawState = eMouseDrawState.Up
                        TempMoving = False
                        TempDat = TempDat & (vbTab & " (GestureStop Event)")
                        RaiseEvent GestureStop(Me, e)
                        RaiseEvent ButMouseUp(Me, e)
                    Else
                        ' Only List style raises ButCLick. Normal style raises ButMouseUp alone
                        ' and clears the highlight, so code that relies on ButCLick must use List
                        ' style.
                        If _HLStyle = eHLStyle.List And Not ListLocked Then
                            ' Only the button shape is repainted, not the whole control.
                            Invalidate(Rectangle.Round(ButtonArea))
                            MouseDrawState = eMouseDrawState.Up
                            TempMoving = False
                            TempDat = TempDat & (vbTab & " (ButClick Event (List))")
                            RaiseEvent ButCLick(Me, e)
                            RaiseEvent ButMouseUp(Me, e)
                        ElseIf _HLStyle = eHLStyle.Normal And Not Locked Then
                            MouseDrawState = eMouseDrawState.Up
                            _HLState = False
                            Invalidate(Rectangle.Round(ButtonArea))
                            TempDat = TempDat & (vbTab & " (ButMouseUp Event)")
                            RaiseEvent ButMouseUp(Me, e)
                            SysAudit.WriteAuditButton(TempDat)
                        End If
                    End If
                End If
            End If
            ButPressed = False
        End If
    End Sub

    Private Sub Timer1_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Disposed

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If _HLState Then
            ' The tick sets the field directly, not through HLState, so the mouse state is not
            ' reset while the button flashes.
            _HLState = False
        Else
            _HLState = True
        End If
        Invalidate()
    End Sub

End Class
