#Region " Imports "

Imports daltaRa.PresentationLayer
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports daltaRa.PresentationLayer.UserControlHelper
Imports daltaRa.Declarations
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Runtime.InteropServices

#End Region


''' <summary> RCTextDisp Class Control</summary>
<ToolboxItem(True), ToolboxBitmap(GetType(RCTextDisp), "RCTextDispLib.RCTexTDisp.bmp")>
Partial Public Class RCTextDisp
    Inherits Control

#Region " Enums "
    ''' <summary> Enums used using this Class</summary>
    Public Enum eFillType
        ''' <summary>
        ''' Solid uses ColorFillSolid, GradientLinear runs along FillTypeLinear, and GradientPath
        ''' radiates from FocalPoints. None is applied when BackgroundImage is set.
        ''' </summary>
        Solid
        GradientLinear
        GradientPath
    End Enum


#End Region

#Region "Enum"

    ''' <summary>
    ''' The code in this class sets only Up, Selected and Move.
    ''' </summary>
    Public Enum eMouseDrawState
        Over
        Down
        Up
        Selected
        UnSelected
        Move
    End Enum

    ''' <summary>
    ''' This selects which part GetSplitAlphaNumeric returns.
    ''' </summary>
    Private Enum AlphaNumeric
        Alpha
        Numeric
    End Enum

#End Region

#Region " Constructor "
    ''' <summary>New RCTextDisp Constructor</summary>
    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        ' Initialize the control.
        InitializeComponent()

        ' All drawing happens in OnPaint, double-buffered. ResizeRedraw repaints on every resize
        ' because the text layout depends on the size.
        Me.SetStyle(ControlStyles.UserPaint _
                   Or ControlStyles.AllPaintingInWmPaint _
                   Or ControlStyles.ResizeRedraw _
                   Or ControlStyles.DoubleBuffer _
                   Or ControlStyles.SupportsTransparentBackColor, True)


        ' Set after InitializeComponent, so this size replaces the designer's 75x25.
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub

#End Region


#Region "Property Variables"


    ''' <summary> The Corners Property</summary>
    Private _Corners As New CornersProperty(6)

    ''' <summary> The Highlight Status of the Button as boolean</summary>
    Private _Locked As Boolean = False

    ''' <summary> Toggles the showing of the border</summary>
    Private _BorderShow As Boolean = True

    ''' <summary> Get or set the Border width</summary>
    Private _BorderWidth As Integer = 1

    ''' <summary> Get or Set the BestY value</summary>
    Private _LinePos() As Single

    ''' <summary> Get or Set the LineHeight value</summary>
    Private _Lineheight() As Single

    ''' <summary> Get or Set the LineHeight value</summary>
    Private _Maxheight As Single

    ''' <summary> Get or Set the LineCount</summary>
    Private _LineCount As Integer

    ''' <summary>The type of shading (gradient) to apply to the Border</summary>
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical

    ''' <summary> The Colors and Index positions used in the ColorBlend of the Border</summary>
    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray},
                                                           New Single() {0.0F, 1.0F})

    ''' <summary>The Fill Type to apply to the RCTextDisp</summary>
    Private _FillType As RCTextDisp.eFillType = RCTextDisp.eFillType.GradientLinear

    ''' <summary>The type of shading (gradient) to apply to the Panel</summary> 
    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical

    ''' <summary>The Solid Color to fill the RCTextDisp</summary>
    Private _ColorFillSolid As Color = SystemColors.Control


    ''' <summary>The Colors and Index positions used in the Text ColorBlend of the Border</summary>
    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black},
                                                           New Single() {0.0F, 0.5F, 1.0F})


    ''' <summary>The Colors and Index position used in the ColorBlend of the 
    ''' RCTextDispto fill the click of the button</summary>
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue},
                                                         New Single() {0.0F, 0.5F, 1.0F})

    ''' <summary>The Solid Color to fill the RCTextDisp when the Mouse is down</summary>
    Private _HLColorCLickSolid As Color = SystemColors.Control
    ''' <summary>The BColore rhen the widget is transparent</summary>
    Private _BColor As Color = Color.Transparent

    ''' <summary>The Text to display on the button</summary>
    Private _Text As String = ""

    ''' <summary>The type of aliasing used to draw text</summary>
    Private _TextSmoothingMode As TextRenderingHint = TextRenderingHint.ClearTypeGridFit

    ''' <summary>The area inside the padding for text</summary>
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter

    ''' <summary>The padding space around the text</summary>
    Private _TextMargin As Padding = New Padding(2)

    ''' <summary>The image / text constraints</summary>
    Private _TextImageRelation As TextImageRelation = TextImageRelation.Overlay

    ''' <summary>Is this text to show shadow</summary>
    Private _TextShadowShow As Boolean = True

    ''' <summary>The color to draw the drop shadow behind the text</summary>
    Private _TextShadow As Color = Color.MidnightBlue

    ''' <summary>The Colors and index positions used in the ColorBlend of the Border of the
    ''' RCTextDisp when the button is disabled</summary>
    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)},
                                                               New Single() {0.0F, 1.0F})
    ''' <summary>The Text color when disabled</summary>
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)

    ''' <summary>Image to draw on the button</summary>
    Private _Image As Image = Nothing

    ''' <summary>Where to draw the image on the button</summary>
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter

    ''' <summary>The size of the image (basically the size of the square area)</summary>
    Private _ImageSize As New Size(16, 16)

    ''' <summary>A collection of images to draw on the button</summary>
    Private _Imagelist As New ImageList

    ''' <summary>Where in the collection is the Image</summary>
    Private _ImageIndex As Integer

    ''' <summary>The side Image</summary>
    Private _SideImage As Image = Nothing

    ''' <summary>The size of the side image</summary>
    Private _SideImageSize As Size = New Size(48, 48)

    ''' <summary>Is the side image clickable</summary>
    Private _SideImageIsClickable As Boolean = False

    ''' <summary>Is the side Image behind the text</summary>
    Private _SideImageBehindText As Boolean = True

    ''' <summary>The alignment of the side image</summary>
    Private _SideImageAlign As ContentAlignment = ContentAlignment.MiddleLeft

    ''' <summary>Get or Set the focal points for the colorblend</summary>
    Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)

    ''' <summary>The center tracker</summary>
    Private _CenterPtTracker As New DesignerRectTracker

    ''' <summary>The focus tracker</summary>
    Private _FocusPtTracker As New DesignerRectTracker

    ''' <summary>
    ''' If true, the first character proceeded by an ampersand (&) will be used as the
    ''' button's mnemonic key.
    ''' </summary>
    Dim _UseMnemonic As Boolean = True

#End Region


#Region " Declarations "
    ''' <summary>Draw surface</summary>
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private Imagept As PointF

    ''' <summary>The area of the button</summary>
    Private ButtonArea As RectangleF

    ''' <summary>The area excluding the text margins</summary>
    Private TextArea As RectangleF

    ''' <summary>The area excluding the text margins</summary>
    Private TextArea2 As RectangleF

    ''' <summary>Where the image is drawn</summary>
    Private ImageArea As RectangleF

    ''' <summary>The size of the image used to draw</summary>
    Private ImageSizeUse As Size

    ''' <summary>The vertical offset for the next line of text</summary>
    Private LineOffset As Single = 0

    Private Resizing As Boolean

#Region "Control Specific"
    Private _HoverColorBlend() As Color
    Private _ClickColorBlend() As Color
    Private _DisabledBlend() As Color
    Private _HoverColorSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color

    Private rectSideImage As Rectangle


#End Region

    ''' <summary>The array of graphics paths used</summary>
    Private InfoButs() As Drawing2D.GraphicsPath

    ''' <summary>
    ''' -1 means the last paint laid out no buttons.
    ''' </summary>
    Private NoOfButs As Integer = -1
    Private ButText() As String
    Private ButData() As But_Data = Nothing
    Private PressedBut As Integer = -1

    Private g As Graphics
    Private TxtButton() As but_Button
    Private StartVal As Single

    Public Event SideImageClicked(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    ''' <summary>A button was clicked</summary>  
    Public Event ButCLick(sender As Object, e As System.Windows.Forms.MouseEventArgs)

    ''' <summary>A button is pressed</summary>  
    Public Event ButPressed(sender As Object, e As System.Windows.Forms.MouseEventArgs, ByVal ButText As String)
    ''' <summary>A button is released</summary>  
    Public Event ButMouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    ''' <summary>A button has had a double click</summary>  
    Public Event ButDoubleCLick(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    ''' <summary>A movement is detected</summary>  
    Public Event GestureMove(sender As Object, moveVal As Single)


#Region " Win32 declarations"


    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
    (ByVal hwnd As IntPtr, ByVal wMsg As Int64, ByVal wParam As Int64, ByVal lParam As IntPtr) As Int64
#End Region


    Private Const WM_LBUTTONDBLCLK As Integer = 515
    Private Const WM_LBUTTONDOWN As Integer = 513
    Private Const WM_LBUTTONUP As Integer = 514
    Private Const WM_MBUTTONDBLCLK As Integer = 521
    Private Const WM_MBUTTONDOWN As Integer = 519
    Private Const WM_MBUTTONUP As Integer = 520
    Private Const WM_MOUSEMOVE As Integer = 512
    Private Const WM_RBUTTONDBLCLK As Integer = 518
    Private Const WM_RBUTTONDOWN As Integer = 516
    Private Const WM_RBUTTONUP As Integer = 517

    Private fnt() As Font
    Private fcolor() As Color
    Private CurrentFont As Font
    Private CurrentBUTFont As Font
    Private CurrentWordFont As Font

    Private KeyPressed As Boolean

#End Region

#Region "Helper Routines"
    ''' <summary>Create The Center Image for the Designer Placement</summary>
    ''' <returns>A Rectangle</returns>
    Private Function CenterPtTrackerRectangle() As RectangleF
        ' This is a 10x10 square centered on the focal point scaled to the control. On 90x25 with
        ' 0.5,0.5 it is (40, 7.5, 10, 10).
        Dim r As New RectangleF(FocalPoints.CenterPoint().X * Width - 5,
                              FocalPoints.CenterPoint().Y * Height - 5,
                              10, 10)
        Return r
    End Function

    ''' <summary>Create The Focus Image for the Designer Placement</summary>
    ''' <returns>A Rectangle</returns>
    Private Function FocusPtTrackerRectangle() As RectangleF
        Dim r As New RectangleF(FocalPoints.FocusScales().X * Width - 5,
                              FocalPoints.FocusScales().Y * Height - 5,
                              10, 10)
        Return r
    End Function

#End Region

#Region " Properties "

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Corner Radii")> _
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
     <Description("The Highlight Status of the Button as boolean")>
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get

        Set(ByVal value As Boolean)
            _Locked = value
            Invalidate()
        End Set

    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set whether to show the Border")> _
    <DefaultValue(True)> _
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Border width")> _
    <DefaultValue(1)> _
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Best height")> _
    Default Public Property LinePos(ByVal index As Integer) As Single
        Get
            Return _LinePos(index)
        End Get
        Set(ByVal value As Single)
            ' The array is resized to exactly index+1 entries, so setting a lower index drops the
            ' higher ones.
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

    <Category("Appearance RCTextDisp")> _
     <Description("Get or Set the Best height")> _
    Public ReadOnly Property MaxHeight() As Single
        Get
            Return _Maxheight
        End Get
    End Property

    ''' <summary>
    ''' Get the Maximum number of lines
    ''' </summary>
    <Category("ReadOnly RCTextDisp"),
   Description("Get the number of lines of text")> _
    Public ReadOnly Property NoOfLines() As Integer
        Get
            Return _LineCount
        End Get
    End Property

    <Description("The Linear Blend type"), _
   Category("Appearance RCTextDisp")> _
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
            Invalidate()
        End Set
    End Property
    <Description("The Fill Type to apply to the RCTextDisp"), _
    Category("Appearance RCTextDisp")> _
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            Invalidate()
        End Set
    End Property

    <Description("The Linear Blend type"), _
    Category("Appearance RCTextDisp")> _
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property

    <Description("The Solid Color to fill the RCTextDisp"), _
    Category("Appearance RCTextDisp")> _
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            Invalidate()
        End Set
    End Property

    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _ColorFillBlend = value
            Invalidate()
        End Set
    End Property
    <Description("The ColorBlend used to fill the RCTextDisp when the Mouse is down"), _
     Category("Appearance RCTextDisp")> _
     Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            _HLColorCLick = value
        End Set
    End Property

    <Description("The Solid Color used to fill the RCTextDisp when the Mouse is down"), _
     Category("Appearance RCTextDisp")> _
     Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            _HLColorCLickSolid = value
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
   <Description("Get or Set the Button Text")> _
   <DefaultValue("RCTextDisp")> _
    Public Property Bcolor() As Color
        Get
            Return _BColor
        End Get
        Set(ByVal value As Color)
            _BColor = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
    <Description("Get or Set the Button Text")> _
    <DefaultValue("Button")> _
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set if the text is rendered with a Smoothing technique")> _
    <DefaultValue(TextRenderingHint.ClearTypeGridFit)> _
    Public Property TextSmoothingMode() As TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As TextRenderingHint)
            _TextSmoothingMode = Value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the alignment for the text")> _
    <DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the margion between the text and the button edge")> _
    <DefaultValue("2,2,2,2")> _
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As Padding)
            _TextMargin = Value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Relationship of the Text to the Image")> _
    <DefaultValue(TextImageRelation.Overlay)> _
    Public Property TextImageRelation() As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(ByVal Value As TextImageRelation)
            _TextImageRelation = Value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set if the Text has a shadow")> _
    <DefaultValue(True)> _
    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal Value As Boolean)
            _TextShadowShow = Value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the color of the Shadow Text")> _
    <DefaultValue(GetType(Color), "MidnightBlue")> _
    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal value As Color)
            _TextShadow = value
            Invalidate()
        End Set
    End Property


    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the color of the disabled button Text")> _
    <DefaultValue(GetType(Color), "DimGray")> _
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the small Image next to text")> _
    <DefaultValue("(None)")> _
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the placement of the Image")> _
    <DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _ImageAlign = value
            Invalidate()
        End Set
    End Property


    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Size of the Image")> _
    <DefaultValue("16, 16")> _
    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal value As Size)
            _ImageSize = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the ImageList control")> _
    <DefaultValue("(None)")> _
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal value As ImageList)
            _Imagelist = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
   <Description("Get or Set the ImageList control")> _
   Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal value As Integer)
            ' An empty list or out-of-range index is ignored. A valid index also replaces Image.
            If Imagelist.Images.Count > 0 Then
                If value >= 0 And value < Imagelist.Images.Count Then
                    _ImageIndex = value
                    Image = Imagelist.Images(value)
                    Invalidate()
                End If
            End If
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Side Image")> _
    <DefaultValue("(None)")> _
    Public Property SideImage() As Image
        Get
            Return _SideImage
        End Get
        Set(ByVal value As Image)
            _SideImage = value
            ' A new side image resets SideImageSize to the image's size; set SideImageSize
            ' afterwards to override it.
            If Not value Is Nothing Then _SideImageSize = value.Size
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Size of the Side Image")> _
    <DefaultValue("48, 48")> _
    Public Property SideImageSize() As Size
        Get
            Return _SideImageSize
        End Get
        Set(ByVal value As Size)
            _SideImageSize = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set if the Side Image raises its own click event")> _
    <DefaultValue(False)> _
    Public Property SideImageIsClickable() As Boolean
        Get
            Return _SideImageIsClickable
        End Get
        Set(ByVal Value As Boolean)
            _SideImageIsClickable = Value
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set if the Side Image is in front or behind the Text")> _
    <DefaultValue(True)> _
    Public Property SideImageBehindText() As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(ByVal Value As Boolean)
            _SideImageBehindText = Value
            Invalidate()
        End Set
    End Property

    <Category("Appearance RCTextDisp")> _
    <Description("Get or Set the Side Image Alignment")> _
    <DefaultValue(ContentAlignment.MiddleLeft)> _
    Public Property SideImageAlign() As ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _SideImageAlign = value
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
 <Description("The CenterPoint and FocusScales for the ColorBlend")> _
  <Category("Appearance RCTextDisp")>
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            ' The designer trackers follow the new focal points.
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
            Invalidate()
        End Set
    End Property
    <Browsable(False)> <Category("Shape")> _
 Public Property CenterPtTracker() As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _CenterPtTracker = value
        End Set
    End Property

    <Browsable(False)> <Category("Shape")> _
    Public Property FocusPtTracker() As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _FocusPtTracker = value
        End Set
    End Property

    <Category("Appearance RCTextDisp")>
    <Description("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key.")>
    <DefaultValue(True)> _
    Public Property UseMnemonic() As Boolean
        Get
            Return _UseMnemonic
        End Get
        Set(ByVal Value As Boolean)
            _UseMnemonic = Value
            Invalidate()
        End Set
    End Property

#End Region

#Region " Method Display "
    ''' <summary>Change the text, possibly with formatting skeys</summary>
    ''' <param name="Mytext">The text string to display on the 3D Button</param>
    ''' <returns>Invalidate Control and return values as an array</returns>
    ''' <remarks>The Text can be deconstructed by the widget and treated as formatting commands if enclosed within specific prefix
    ''' and postfix keys. The program will still compile if the control is on the form with the incorrect Text string, but will
    ''' invariably not work.</remarks>
    Public Function DisplayText(ByVal Mytext As String) As Array
        _Text = Mytext
        Invalidate()

        ' Invalidate only queues a repaint, and ButData is rebuilt during painting. The array
        ' returned here therefore describes the text laid out by the last paint, and is Nothing
        ' before the first paint.
        Return ButData
    End Function

#End Region

#Region "form control and drawing"

#Region "OnPaint"


    ''' <summary>Draw the control</summary>
    ''' <param name="e">PaintEventArgs</param>
    ''' <remarks>Draw the Control according to the current values of each property.Often controls are set to not draw (hidden) at beinning especially
    ''' when customized, to stop odd flashing, After all the Painting has been done, then set to visible by the owning form by "visible = true" </remarks>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode

        Me.BackColor = _BColor

        LineOffset = 0

        Dim bd As DaltaraControlClass
        Dim tcolor As Color
        Dim tShadow As Color

        'Check the control enabled status
        If Me.Enabled Then
            bd = _BorderFillBlend
            tcolor = Me.ForeColor
            tShadow = _TextShadow
        Else
            bd = _DisBorderFillBlend
            tcolor = _DisabledTextCol
            tShadow = GroupColors.GrayTheColor(_TextShadow)
        End If


        ' Get the main button area. 
        If BorderShow And BorderWidth > 0 Then
            ' With a border the rectangle is one pixel smaller, so the right and bottom border
            ' lines stay inside the control.
            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Padding)
        End If

        'Check the Fill Type and Draw according to preferences
        Dim bpen As Pen
        Dim x As GraphicsPath = GetPath()

        'Fill The button Area if there is no background image
        If BackgroundImage Is Nothing Then
            Select Case FillType

                Case eFillType.Solid

                    Using b As Brush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(b, x)
                    End Using

                Case eFillType.GradientPath

                    ' The brush blends from CenterPoint outward along the path. FocalPoints are
                    ' fractions of the control size, so 0.5,0.5 on 90x25 centers at (45,12.5).
                    Using magic As PathGradientBrush = New PathGradientBrush(x)
                        Dim cb As New ColorBlend
                        cb.Colors = GetFillBlend()
                        ' GDI+ needs Colors and Positions of equal length, with the first position
                        ' 0 and the last 1, or setting InterpolationColors throws.
                        cb.Positions = Me.ColorFillBlend.iPoint
                        magic.FocusScales = FocalPoints.FocusScales()
                        magic.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint.X, Me.Height * FocalPoints.CenterPoint.Y)
                        magic.InterpolationColors = cb
                        e.Graphics.FillPath(magic, x)
                    End Using

                Case eFillType.GradientLinear

                    ' The two end colors are replaced by InterpolationColors below.
                    Using gpf As New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim cb As New ColorBlend
                        cb.Colors = GetFillBlend()
                        cb.Positions = ColorFillBlend.iPoint
                        gpf.InterpolationColors = cb
                        e.Graphics.FillPath(gpf, x)
                    End Using
            End Select
        End If

        If BorderShow And BorderWidth > 0 Then
            ' Draw the button border
            Using blnd As New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim cb As New ColorBlend
                cb.Colors = bd.iColor
                cb.Positions = bd.iPoint
                blnd.InterpolationColors = cb
                bpen = New Pen(blnd, _BorderWidth)
                ' Inset keeps the whole pen width inside the path.
                bpen.Alignment = PenAlignment.Inset
                ' Draw the outline.
            End Using
            e.Graphics.DrawPath(bpen, x)
            bpen.Dispose()
        End If
        x.Dispose()

        ' Calculate the margin area where the text gets drawn
        TextArea = AdjustRect(ButtonArea, _TextMargin)

        ' Text is drawn last so it sits over the fill and border.
        AddFormattedText(e, tcolor)

    End Sub

#End Region

#Region "Draw Button"
    ''' <summary>Get the path for the button</summary>
    ''' <returns>A graphics path</returns>
    Private Function GetPath() As GraphicsPath
        Dim x As New GraphicsPath()

        x = GetRoundedRectPath(ButtonArea, Corners, True)
        Return x
    End Function

#End Region

#Region "Text and Format"
    ''' <summary>
    ''' Adds the Formatted Text to the path
    ''' </summary>
    Private Sub AddFormattedText(ByVal e As System.Windows.Forms.PaintEventArgs,
                                 ByVal tcolor As Color)
        Dim FontIndex As Integer
        Dim sFont As String = ""
        Dim iFont As Integer = 0
        Dim Skey1 As Integer
        Dim Skey2 As Integer
        Dim FirstKey As String = ""
        Dim Fonts() As String = {""}
        Dim Paras() As String = {""}
        Dim Format() As String = {""}
        Dim ButStr As String = _Text
        Dim Desc As Desc_Data
        Dim Tab As Single = 0
        Dim RightJust As Integer = -1
        Dim r As New SizeF
        Dim r1 As New SizeF
        Dim linNo As Integer = -1

        Dim ButText As String = ""
        Dim ButText1 As String = ""
        Dim changed As Boolean = False
        Dim index As Integer = 0
        Dim Index2 As Integer = 0
        Dim NoBrackets As Integer = 1
        Dim Lentext As Integer = TextArea.X

        Dim TaskNum As Integer = -1
        Dim GroupNum As Integer = -1
        Dim NamePtr As String = ""
        Dim TextPtr As String = ""
        Dim PtrPosName As Integer = -1
        Dim PtrPosValue As Integer = -1

        Dim VariableType As VarsType
        Dim VarIndex As Integer = -1
        Dim VariableName As String = ""
        Dim VariableTypeName As String = ""
        Dim Value1 As String = ""
        Dim Value2 As String = ""

        ' Layout results are rebuilt on every paint, and the line arrays restart with one zero
        ' entry. fnt and fcolor are fields and are not cleared, so font definitions from earlier
        ' text remain until redefined.
        NoOfButs = -1
        ButData = Nothing

        ReDim _LinePos(0)
        ReDim _Lineheight(0)

        Array.Clear(_LinePos, 0, _LinePos.Length)
        Array.Clear(_Lineheight, 0, _Lineheight.Length)

        Try

            Dim FS As String = String.Empty

            Do
                ' Header blocks of the form "|<Fn:name;size;style;color>|" are stripped from the
                ' text before layout, and each one defines font n and its color. The loop ends
                ' when no "|<" is left or an opener has no closing ">|".
                Skey1 = InStr(ButStr, "|<")
                If Skey1 > 0 Then
                    ' The search for ">|" starts 12 characters after the opener, so a closing
                    ' marker inside that span is not matched.
                    Skey2 = InStr((Skey1 + 12), ButStr, ">|")
                    If Skey2 > 0 Then
                        FirstKey = Mid(ButStr, Skey1, Skey2 - Skey1 + 2)
                        ' Replace removes every identical copy of the block, so a repeated
                        ' definition is stripped in one pass.
                        ButStr = Replace(ButStr, FirstKey, "")

                        FirstKey = Replace(FirstKey, "|<", "")
                        FirstKey = Replace(FirstKey, ">|", "")

                        If Mid(SysTools.GetSplit(0, FirstKey, ":", False), 1, 1) = "F" Then
                            sFont = SysTools.GetSplit(0, FirstKey, ":", False)
                            iFont = Mid(sFont, 2)
                            sFont = SysTools.GetSplit(1, FirstKey, ":", False)

                            ' ReDim Preserve sizes the array to exactly iFont. A lower index
                            ' defined after a higher one therefore drops the higher font, so
                            ' define fonts in ascending order. Fonts and fcolor below follow the
                            ' same rule.
                            ReDim Preserve fnt(iFont)

                            fnt(iFont) = eFont.Font(SysTools.GetSplit(0, sFont, ";", False),
                                                CInt(SysTools.GetSplit(1, sFont, ";", False)),
                                                SysTools.GetFontStyle(SysTools.GetSplit(2, sFont, ";", False)))

                            ReDim Preserve Fonts(iFont)
                            Fonts(iFont) = sFont

                            ReDim Preserve Me.fcolor(iFont)

                            Dim strColor As String = SysTools.GetSplit(3, sFont, ";", False)

                            ' The color field is either "COLr,g,b" (for example "COL255,128,0"), a
                            ' known color name, or empty, which gives white. The COL test is made
                            ' after SysTools.Unify.
                            If Mid(SysTools.Unify(strColor), 1, 3) = "COL" And InStr(strColor, ",") <> 0 Then
                                Dim clrs() As String = Split(Mid(SysTools.GetSplit(3, sFont, ";", False), 4), ",")
                                Me.fcolor(iFont) = Color.FromArgb(CInt(clrs(0)), CInt(clrs(1)), CInt(clrs(2)))
                            ElseIf strColor <> "" Then
                                Me.fcolor(iFont) = Color.FromName(strColor)
                            Else
                                Me.fcolor(iFont) = Color.White
                            End If
                        Else
                            Messages.ShowMsg("Missing >| in the text format", "OK", Nothing, "", False, Date.MinValue, "")
                        End If
                    Else
                        Exit Do
                    End If
                End If

            Loop Until InStr(ButStr, "|<") <= 0

            ' Body text starts in font 1. SetCurrentFont falls back to Calibri 12 regular when
            ' font 1 was never defined.
            FontIndex = 1
            SetCurrentFont(FontIndex)

            ' "\par" is split off first so the single-backslash split below never reads "par" as a
            ' code. Empty or blank paragraphs are skipped entirely.
            Paras = Split(ButStr, "\par")


            '___________________________________________________________________________'
            '___________________________________________________________________________'
            'Break up the text into its parts seperated by \par and or \
            For index = 0 To UBound(Paras)
                If Trim(Paras(index)) <> "" Then

                    ButText = ""
                    ' Codes apply to the whole paragraph, not from where they stand. Literal text
                    ' is collected first and drawn once all segments are read, using the state
                    ' left by the last code. For example, "\~Hello \B\~World" draws both words
                    ' bold.
                    Format = Split(Paras(index), "\")
                    For Index2 = 0 To UBound(Format)

                        If Trim(Format(Index2)) <> "" Then


                            If Mid(Format(Index2), 1, 1) = "~" Then
                                ButText = ButText + SysTools.GetSplit(1, Format(Index2), "~", False)
                            Else
                                ' The code is the letters before the first digit, and its argument
                                ' is the rest. "FS12" sets size 12, "F2" switches to font 2, and a
                                ' bare "B" gets the argument "1".
                                Select Case UCase(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Alpha))

                                    ' Fonts and Formating
                                    Case ""
                                        'Do nowt

                                    Case "F"
                                        FontIndex = CInt(Mid(Format(Index2), 2))
                                        SetCurrentFont(FontIndex)
                                        ' Switching fonts also replaces the text color with that
                                        ' font's color, discarding an earlier \COL.
                                        If Not IsNothing(fcolor) AndAlso FontIndex <= UBound(fcolor) Then tcolor = fcolor(FontIndex)

                                    Case "B"
                                        ' An argument of 1 (the default) adds the style. Any other
                                        ' value removes it.
                                        ChangeFontStyle(FontStyle.Bold, CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric)))

                                    Case "R"
                                        ChangeFontStyle(FontStyle.Regular, CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric)))

                                    Case "I"
                                        ChangeFontStyle(FontStyle.Italic, CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric)))

                                    Case "S"
                                        ChangeFontStyle(FontStyle.Strikeout, CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric)))

                                    Case "U"
                                        ChangeFontStyle(FontStyle.Underline, CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric)))

                                    Case "FS"
                                        ChangeFontSize(CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric)))

                                    Case "P"
                                        ' \P adds its argument to the indent and restarts the
                                        ' paragraph text with a bullet, replacing literal text
                                        ' read before it.
                                        Tab = Tab + CSng(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric))
                                        ButText = "• "

                                    Case "IN"
                                        Tab = Tab + CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric))

                                    Case "OUT"
                                        ' \OUT sets the indent outright to minus its argument
                                        ' instead of adding to it.
                                        Tab = -1 * CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric))

                                    Case "DWN"
                                        ' DWN and UP shift where the paragraph is drawn. Without
                                        ' them LineOffset holds the height of the last line drawn,
                                        ' which moves the paragraph below it.
                                        LineOffset += CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric))

                                    Case "UP"
                                        LineOffset -= CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric))

                                    Case "COL"
                                        Dim RGB() As String = Split(Mid(Format(Index2), 4), ",")
                                        tcolor = Color.FromArgb(CInt(RGB(0)), CInt(RGB(1)),
                                                                CInt(RGB(2)))
                                    Case "RESET"
                                        ' RESET moves the text origin to the control's top-left
                                        ' corner, ignoring the text margin.
                                        TextArea.X = 0
                                        TextArea.Y = 0
                                        LineOffset = 0
                                        Tab = 0

                                    Case "SLI"
                                        ' SLI and RA zero LineOffset so this paragraph is drawn on
                                        ' the same line as the previous one instead of below it.
                                        LineOffset = 0
                                        Tab += CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric))

                                    Case "RA"
                                        LineOffset = 0
                                        RightJust = CInt(GetSplitAlphaNumeric(Format(Index2), AlphaNumeric.Numeric))

                                    Case "SL"

                                    Case "GT"
                                        ' \GTg,t selects the group and task whose DescData
                                        ' supplies placeholder values. It must come before any
                                        ' button or "%<" placeholder, because both read
                                        ' DescData(GroupNum)(TaskNum).
                                        GroupNum = CInt((SysTools.GetSplit(0, Mid(Format(Index2), 3), ",", False)))
                                        TaskNum = CInt((SysTools.GetSplit(1, Mid(Format(Index2), 3), ",", False)))
                                End Select
                            End If

                        End If
                    Next Index2

                    If ButText <> "" Then
                        If Not RightJust = -1 Then
                            Dim iSize As New SizeF
                            iSize = e.Graphics.MeasureString(ButText, CurrentFont, TextArea.Width)
                            ' Right alignment sets the indent so the text ends RightJust pixels
                            ' short of the control width. For example, Width 200, RA10 and text 50
                            ' wide give Tab 140, which is added to TextArea.X.
                            Tab = Width - RightJust - iSize.Width
                            RightJust = -1
                        End If


                        ' A paragraph that is just "-" draws a 2-pixel light gray rule across the
                        ' text width.
                        If ButText = "-" Then
                            TextArea.Offset(Tab, LineOffset + 5)
                            Using LineP As New GraphicsPath
                            LineP.AddLine(0, TextArea.Y, TextArea.Width, TextArea.Y)
                            Using myPen As Pen = New Pen(Brushes.LightGray, 2)
                                e.Graphics.DrawPath(myPen, LineP)
                            End Using
                            End Using
                            ' The net vertical move is 10: down LineOffset+5, then up
                            ' LineOffset-5. With LineOffset 18 that is +23, then -13.
                            TextArea.Offset(0, -LineOffset + 5)

                        ElseIf InStr(ButText, "[<") > 0 Then

                            TextArea.Offset(Tab, LineOffset)

                            ' Text holding "[<" is laid out word by word. A word containing "[<"
                            ' extends to the next ">]" and becomes a button, which is recorded in
                            ' ButData rather than drawn here.
                            While ButText > ""
                                Skey1 = InStr(1, ButText, " ")
                                ' With no space left, the rest of the text is the last word.
                                If Skey1 = 0 Then Skey1 = Len(ButText)
                                ButText1 = Mid(ButText, 1, Skey1)
                                Value1 = ButText1
                                changed = False
                                If InStr(ButText1, "[<") > 0 Then
                                    Skey2 = InStr(1, ButText, ">]")

                                    If Skey2 > 0 Then
                                        changed = True
                                        ButText1 = Mid(ButText, 1, Skey2 + 1)
                                        Value1 = ButText1
                                        ButText1 = Replace(ButText1, "[<", "")
                                        ButText1 = Trim(Replace(ButText1, ">]", ""))


                                        Value2 = ButText1
                                        VarIndex = -1
                                        VariableType = Declarations.VarsType.None
                                        VariableName = ""
                                        VariableTypeName = ""
                                        NamePtr = ""

                                        ' DescData is read for every button, whether or not it
                                        ' holds a placeholder.
                                        Desc = DescData(GroupNum)(TaskNum)

                                        ' Inside a button, "[name]" picks the value to show.
                                        ' INPUTGROUP, REAGENTGROUP and OUTPUTGROUP (compared after
                                        ' SysTools.Unify) give the task's tube group names. Any
                                        ' other name shows a task variable as its value followed
                                        ' by its units, and unknown names leave the text as
                                        ' written.
                                        PtrPosName = InStr(ButText1, "[")
                                        If PtrPosName > 0 Then
                                            PtrPosValue = InStr(PtrPosName + 1, ButText1, "]")

                                            If PtrPosValue > 0 Then
                                                NamePtr = Mid(ButText1, PtrPosName, PtrPosValue - PtrPosName + 1)
                                                FS = Mid(ButText1, PtrPosName + 1, PtrPosValue - PtrPosName - 1)
                                                FS = FS.Trim
                                                VariableName = SysTools.Unify(FS)
                                                If VariableName = "INPUTGROUP" Then
                                                    VariableType = Declarations.VarsType.InputGroupname
                                                    VariableTypeName = Editor.GetTubeGroupNameByIndex(Desc.InGroupIndex)
                                                ElseIf VariableName = "REAGENTGROUP" Then
                                                    VariableType = Declarations.VarsType.AuxGroupName
                                                    VariableTypeName = Editor.GetTubeGroupNameByIndex(Desc.AuxGroupIndex)
                                                ElseIf VariableName = "OUTPUTGROUP" Then
                                                    VariableType = Declarations.VarsType.OutputGroupName
                                                    VariableTypeName = Editor.GetTubeGroupNameByIndex(Desc.OutGroupIndex)
                                                Else
                                                    If Desc.ContainsVariable(FS) Then
                                                        VariableType = Declarations.VarsType.VarsByIndex
                                                        VarIndex = Desc.IndexOfVariable(FS, False)
                                                        ' There is no space between value and units: Value
                                                        ' 50 with Units "ml" gives "50ml".
                                                        VariableTypeName = String.Format("{0}{1}", Desc.Variables(VarIndex).Value, Desc.Variables(VarIndex).Units)
                                                    Else
                                                        VariableType = Declarations.VarsType.None
                                                    End If
                                                End If
                                            End If
                                        End If

                                        If Not VariableTypeName = "" Then
                                            ' Only the "[name]" part is swapped, so "[<Vol
                                            ' [Volume]>]" shows as "Vol 50ml".
                                            ButText1 = Replace(Value2, NamePtr, VariableTypeName)
                                        End If

                                    Else
                                        Messages.ShowMsg("Missing >] in button format", "OK", Nothing, "", False, Date.MinValue, "")
                                    End If
                                Else

                                End If

                                ' A count of 1 removes only the first copy of the consumed word,
                                ' so repeated words are each laid out once.
                                ButText = Replace(ButText, Value1, "", 1, 1)
                                r1 = e.Graphics.MeasureString(Trim(ButText1), CurrentFont, TextArea.Width)

                                ' A word wraps when its right end would pass TextArea.Width. The
                                ' line drops by this word's height and restarts at the indent, and
                                ' each wrap adds an entry to _LinePos and _Lineheight.
                                If TextArea.X + r1.Width > TextArea.Width Then
                                    linNo = linNo + 1
                                    LineOffset = r1.Height
                                    TextArea.Y = TextArea.Y + LineOffset
                                    TextArea.X = Tab
                                    ReDim Preserve _LinePos(linNo)
                                    _LinePos(linNo) = TextArea.Y
                                    ReDim Preserve _Lineheight(linNo)
                                    _Lineheight(linNo) = LineOffset
                                End If

                                'Draw the text in the Area
                                If Not changed Then
                                    Using tBrush As New SolidBrush(tcolor)
                                        e.Graphics.DrawString(ButText1, CurrentFont, tBrush, TextArea,
                                                        GetStringFormat(TextAlign))
                                    End Using
                                ElseIf changed Then
                                    ' NoOfButs is the highest index in ButData, or -1 when no
                                    ' button was laid out.
                                    NoOfButs += 1
                                    ReDim Preserve ButData(NoOfButs)
                                    With ButData(NoOfButs)
                                        .NoOfButtons = NoOfButs
                                        .ButText = ButText1
                                        .TextArea_X = CInt(TextArea.X)
                                        .TextArea_Y = CInt(TextArea.Y)
                                        ' The width includes the 5-pixel gap added after every
                                        ' word.
                                        .Width = CInt(r1.Width) + 5
                                        .Height = CInt(r1.Height)
                                        ' This is the whole "name;size;style;color" spec from the
                                        ' header block, valid only when FontIndex was defined in
                                        ' the current text.
                                        .Font = If(FontIndex <= UBound(Fonts), Fonts(FontIndex), "")
                                        .GroupIndex = GroupNum
                                        .TaskIndex = TaskNum
                                        .VarType = VariableType
                                        .VarIndex = VarIndex
                                        .ReplaceVar = NamePtr
                                        .VariableName = FS
                                    End With
                                End If

                                'Move along to the next text position
                                TextArea.X = TextArea.X + r1.Width + 5

                            End While

                            ' After the buttons, the next paragraph starts at the indent.
                            TextArea.X = Tab
                        Else
                            Skey2 = 0
                            ' "%<name>%" placeholders are replaced inline before drawing, using
                            ' the same names as button placeholders. Unknown variables show as
                            ' "????", and each "%<" needs a ">%" after it.
                            While InStr(ButText, "%<") > 0
                                Skey1 = InStr(1, ButText, "%<")
                                Skey2 = InStr(Skey1, ButText, ">%")
                                ButText1 = Mid(ButText, Skey1, Skey2 - Skey1 + 2)
                                changed = False
                                Value1 = ButText1
                                ButText1 = Replace(ButText1, "%<", "")
                                ButText1 = Trim(Replace(ButText1, ">%", ""))
                                VarIndex = -1
                                VariableName = ""
                                VariableTypeName = ""

                                VariableName = SysTools.Unify(ButText1)
                                If VariableName = "INPUTGROUP" Then
                                    VariableTypeName = Editor.GetTubeGroupNameByIndex(DescData(GroupNum)(TaskNum).InGroupIndex)
                                ElseIf VariableName = "REAGENTGROUP" Then
                                    VariableTypeName = Editor.GetTubeGroupNameByIndex(DescData(GroupNum)(TaskNum).AuxGroupIndex)
                                ElseIf VariableName = "OUTPUTGROUP" Then
                                    VariableTypeName = Editor.GetTubeGroupNameByIndex(DescData(GroupNum)(TaskNum).OutGroupIndex)
                                Else
                                    Desc = DescData(GroupNum)(TaskNum)
                                    If Desc.ContainsVariable(VariableName) Then
                                        VarIndex = Desc.IndexOfVariable(VariableName, False)
                                        ' Unlike buttons, only the value is shown here, without
                                        ' units.
                                        VariableTypeName = DescData(GroupNum)(TaskNum).Variables(VarIndex).Value.ToString
                                    Else
                                        VariableTypeName = "????"
                                    End If
                                End If

                                If VariableTypeName > "" Then
                                    ' Replace swaps every copy of the same placeholder at once.
                                    ButText = Replace(ButText, Value1, VariableTypeName)
                                Else
                                    ButText = Replace(ButText, Value1, "")
                                End If

                            End While

                            TextArea.Offset(Tab, LineOffset)

                            ' A plain paragraph is one entry in _LinePos however many lines
                            ' DrawString wraps it into. Its MeasureString height covers all of
                            ' them.
                            linNo = linNo + 1

                            Using tBrush As New SolidBrush(tcolor)
                                e.Graphics.DrawString(ButText, CurrentFont, tBrush, TextArea,
                                                             GetStringFormat(TextAlign))
                            End Using

                            r = e.Graphics.MeasureString(ButText, CurrentFont, TextArea.Width)
                            LineOffset = r.Height
                            ReDim Preserve _LinePos(linNo)
                            _LinePos(linNo) = TextArea.Y
                            ReDim Preserve _Lineheight(linNo)
                            _Lineheight(linNo) = LineOffset

                        End If

                        ' Indent is per paragraph: X is restored and Tab cleared. LineOffset
                        ' carries over and pushes the next paragraph down.
                        TextArea.Offset(-1 * Tab, 0)
                        Tab = 0
                        _LineCount = linNo
                    End If

                End If
            Next index
            ' The extra last entry in _LinePos is the bottom of the text, which MaxHeight reports.
            ' With two line entries (0 and 1) the bottom is entry 2 and NoOfLines is 2.
            linNo = linNo + 1

            ReDim Preserve _LinePos(linNo)
            _LinePos(linNo) = TextArea.Y + LineOffset
            _Maxheight = _LinePos(linNo)
            _LineCount = linNo
        Catch ex As Exception
            ' Any exception ends layout for the rest of the text. What was already drawn stays,
            ' and line metrics stop where the failure happened.
            PresentationLayer.Debug.DebugHelper.WriteException(ex.ToString)
        End Try


    End Sub

#End Region


#Region "Font Family and SplitAlphaNumerics"

    ''' <summary>Get the Text in the string up to the First numeric</summary>
    ''' <param name="Text">String to search</param>
    ''' <returns>The First group of Alphas</returns>
    ''' <remarks>Gets the alpha part of an Alphnumeric string</remarks>
    Private Function GetSplitAlphaNumeric(ByVal Text As String, ByVal an As AlphaNumeric) As String
        Dim fs As Integer

        Dim L As Integer = Len(Text)
        For i As Integer = 1 To L
            ' fs stays 0 when the text has no digit, so the whole text is the code.
            If IsNumeric(Mid(Text, i, 1)) Then
                fs = i
                Exit For
            End If
        Next

        If an = AlphaNumeric.Alpha Then
            'Return all the Text
            If fs = 0 Then
                Return Text
            Else
                Return Mid(Text, 1, fs - 1)
            End If

        ElseIf an = AlphaNumeric.Numeric Then
            'Return the first sequence of Numbers
            If fs <> 0 Then
                Return Mid(Text, fs)
            Else
                ' A code without a number gets 1, which turns a style on or steps an indent by 1.
                Return "1"
            End If
        Else
            Return ""
        End If

    End Function

    ''' <summary>Sets Current font</summary>
    ''' <param name="Index">The current font index to set</param>
    Private Sub SetCurrentFont(ByVal Index As Integer)
        If IsNothing(fnt) Then
            CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
        Else
            Try
                ' An index past the table or an empty entry throws here and falls back to Calibri
                ' 12 regular.
                CurrentFont = eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
            Catch ex As Exception
                CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
            End Try
        End If

    End Sub

    ''' <summary>Change Font Name</summary>
    ''' <param name="fname">Name of the Font</param>
    Private Sub ChangeFontName(ByVal fname As String)
        CurrentFont = eFont.Font(fname, CurrentFont.SizeInPoints,
                                                  CurrentFont.Style)
    End Sub

    ''' <summary>Change Font size</summary>
    ''' <param name="fsize">The Font size integer</param>
    Private Sub ChangeFontSize(ByVal fsize As Integer)
        ' Size is in points, matching the SizeInPoints used when styles change.
        CurrentFont = eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub

    ''' <summary>Change Font Style</summary>
    ''' <param name="FStyle">Font Style Enum</param>
    ''' <param name="Val">Turn on or off (1 or 0 respectively)</param>
    Private Sub ChangeFontStyle(ByVal FStyle As FontStyle, Optional ByVal Val As Integer = 1)
        If Val = 1 Then
            ''ADD the Style
            CurrentFont = eFont.Font(CurrentFont.Name,
                                     CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            ''REMOVE the Style
            CurrentFont = eFont.Font(CurrentFont.Name,
                                CurrentFont.SizeInPoints, CurrentFont.Style And Not FStyle)
        End If
    End Sub

#End Region

#Region " Image and Text "

#Region "Draw Text"

    ''' <summary>Set The Image and Text </summary>
    ''' <param name="g">The Graphics</param>
    Private Sub SetImageAndText(ByVal g As Graphics)

        PressedOffset = 0

        If Not Image Is Nothing Then
            ImageSizeUse = ImageSize
        Else
            ImageSizeUse = New Size(0, 0)
        End If

        'Get the size of the text
        Select Case TextImageRelation
            Case TextImageRelation.Overlay, TextImageRelation.ImageAboveText, TextImageRelation.TextAboveImage
                'Get the position to draw the image
                TextArea = AdjustRect(ButtonArea, _TextMargin)
                ImageArea = ButtonArea
                TextArea.Y += PressedOffset
                Imagept = ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
                Imagept.X += ButtonArea.X

            Case TextImageRelation.ImageBeforeText
                Dim tsize As SizeF = g.MeasureString(Text, Font)
                'Get Margin position to draw image
                TextArea = AdjustRect(ButtonArea, _TextMargin)
                TextArea.Width -= (ImageSizeUse.Width - 4)
                TextArea.Y += PressedOffset
                'Calculate where to draw the image
                ImageArea = New RectangleF(TextArea.X - ImageSizeUse.Width, ButtonArea.Y,
                                                   ImageSizeUse.Width, ImageSizeUse.Height)
                Imagept = ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageArea.Size)

                'Set the orientation for the Image
                Select Case GetStringFormat(TextAlign).Alignment
                    Case StringAlignment.Center
                        ' Image and text are centered as a pair: area 90, text 40 and image 16 put
                        ' the image at 17.
                        Imagept.X = ButtonArea.X + ((ButtonArea.Width - tsize.Width - ImageSizeUse.Width) / 2)
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width
                    Case StringAlignment.Near
                        Imagept.X = ButtonArea.X + 4
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width + 4
                    Case StringAlignment.Far
                        Imagept.X = ButtonArea.X + TextArea.Width - tsize.Width - 12
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width - 8
                End Select

            Case TextImageRelation.TextBeforeImage
                Dim tsize As SizeF = g.MeasureString(Text, Font)

                'Get Margin position to draw image
                TextArea = AdjustRect(ButtonArea, _TextMargin)
                TextArea.Width -= (ImageSizeUse.Width - 8)
                TextArea.Y += PressedOffset
                ImageArea = New RectangleF(TextArea.X, ButtonArea.Y,
                                                   ImageSizeUse.Width, ImageSizeUse.Height)
                Imagept = ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageArea.Size)

                'Set the orientation for the Image
                Select Case GetStringFormat(TextAlign).Alignment
                    Case StringAlignment.Center
                        Imagept.X = (TextArea.Width - tsize.Width) / 2 + tsize.Width
                        TextArea.X = -4
                    Case StringAlignment.Near
                        Imagept.X = tsize.Width + 8
                        TextArea.X = 4
                    Case StringAlignment.Far
                        Imagept.X = TextArea.Width - 12
                        TextArea.X = -16
                End Select
        End Select
        Imagept.Y += PressedOffset + ButtonArea.Y

    End Sub

#End Region

    ''' <summary>Locate the Image on the button object (if any) </summary>
    ''' <param name="sf">Stringformat used for this object</param>
    ''' <param name="Area">The area of the image cell</param>
    ''' <param name="ImageArea">The size of the image</param>
    ''' <returns>The point that used by the Image in the next draw statement</returns>
    ''' <remarks>Can Be shared as the string format is passed as a parameter, Used to draw the Image within the cell area</remarks>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF,
                                                             ByVal ImageArea As SizeF) As PointF
        Dim p As New PointF


        'Align Horizontal
        Select Case sf.Alignment
            Case StringAlignment.Center
                ' Near and Far keep 2 pixels from the edge. Centered, a 16-wide image in a 90-wide
                ' area starts at 37.
                p.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                p.X = 2
            Case StringAlignment.Far
                p.X = Area.Width - ImageArea.Width - 2
        End Select

        'Align Vertical
        Select Case sf.LineAlignment
            Case StringAlignment.Center
                p.Y = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                p.Y = 2
            Case StringAlignment.Far
                p.Y = Area.Height - ImageArea.Height - 2
        End Select

        Return p

    End Function

#End Region

#End Region

#Region " Fill Background "


    ''' <summary>
    ''' The returned colors are paired with ColorFillBlend.iPoint, so their count must match that
    ''' positions array.
    ''' </summary>
    Private Function GetFillBlend() As Color()
        If Enabled Then
            Return _ColorFillBlend.iColor
        Else
            Return _DisabledBlend
        End If
    End Function


    Private Function GetFill() As Color
        If Enabled Then
            Return _ColorFillSolid
        Else
            Return _DisabledSolid
        End If
    End Function

#End Region

#Region " Shape "
    ''' <summary>
    ''' This builds the bottom edge, lower-left arc, left edge, upper-left arc and top edge. Each
    ''' arc box is twice the radius, so radius 6 gives a 12x12 arc.
    ''' </summary>
    Private Function GetListPanelPath(ByVal BaseRect As RectangleF) As GraphicsPath
        Dim myPath As New GraphicsPath
        Dim temp As Integer, L As Integer = 0, T As Integer = 0, curCorner As Integer
        Dim R As Integer = CInt(BaseRect.Width), B As Integer = CInt(BaseRect.Height)
        ' Radii are checked against the rectangle by CheckCorners before use.
        Dim cCorners As CornersProperty = CheckCorners(Corners, BaseRect, True)

        With myPath
            '-- Bottom
            '
            temp = cCorners.LowerRight
            curCorner = cCorners.LowerLeft

            .AddLine(L + R - temp, T + B, L + curCorner, T + B)

            If curCorner > 0 Then
                curCorner = curCorner * 2
                .AddArc(L, (T + B) - curCorner, curCorner, curCorner, 90, 90)
            End If

            '-- Left
            '
            temp = cCorners.LowerLeft
            curCorner = cCorners.UpperLeft

            .AddLine(L, T + B - temp, L, T + curCorner)

            If curCorner > 0 Then
                curCorner = curCorner * 2
                .AddArc(L, T, curCorner, curCorner, 180, 90)
            End If

            '-- Top
            '
            temp = cCorners.UpperLeft
            curCorner = cCorners.UpperRight

            .AddLine(L + temp, T, L + R - curCorner, T)

        End With
        Return myPath
    End Function
#End Region

#Region "Mouse overs and Clicks "

    Private Sub RCTextDisp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        Select Case MouseDrawState
            ' A press while still in the Move state ends the gesture and raises ButMouseUp instead
            ' of starting a new one.
            Case eMouseDrawState.Move
                MouseDrawState = eMouseDrawState.Up
                RaiseEvent ButMouseUp(Me, e)
            Case Else
                If Not Locked Then
                    Me.Focus()
                    MouseDrawState = eMouseDrawState.Selected
                    StartVal = e.Y
                End If
        End Select
    End Sub

    Private Sub RCTextDisp_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        If Not Locked Then
            If MouseDrawState = eMouseDrawState.Selected Then
                ' The vertical drag must reach 4 pixels before it counts as a gesture, so small
                ' jitter during a press is not a move.
                If Math.Abs(e.Y - StartVal) >= 4 Then
                    MouseDrawState = eMouseDrawState.Move
                End If
            End If

            If MouseDrawState = eMouseDrawState.Move Then
                ' moveVal is measured from the press point, not from the last move. Pressing at y
                ' 50 and moving to 60 gives 10, then moving to 62 gives 12.
                Dim moveVal As Single = e.Y - StartVal
                If moveVal <> 0 Then RaiseEvent GestureMove(Me, moveVal)
            End If
        End If
    End Sub

    Private Sub RCTextDisp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Not Locked Then
            ' ButMouseUp is raised here only after a drag; a plain click raises nothing.
            If MouseDrawState = eMouseDrawState.Move Then
                RaiseEvent ButMouseUp(Me, e)
            End If
        End If
        ' The state always returns to Up, even when Locked.
        MouseDrawState = eMouseDrawState.Up
    End Sub

#End Region

#Region " Resize Triggers "

    Private Sub RCTextDisp_Resize(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles MyBase.Resize
        ' The trackers are only used in the designer.
        If Me.DesignMode Then
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
        End If
    End Sub

#End Region

#Region " ProcessMnemonic "
    '''<summary>
    '''Raises the <see cref="ButCLick"/> event.
    '''</summary>
    '''<param name="charCode">The character to process. </param>
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        ' The mnemonic is matched against Text, format codes included.
        If _UseMnemonic And Me.CanSelect And IsMnemonic(charCode, Me.Text) Then
            Me.Select()

            ' No mouse is involved, so a left click at 0,0 is reported.
            RaiseEvent ButCLick(Me, New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, 0, 0, 0))
            Return True
        End If
        Return False
    End Function

#End Region

End Class
