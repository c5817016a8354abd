' Paints a round push button, with a letter chosen from its arrow direction and an optional
' caption band underneath, and turns mouse presses into highlight changes and custom events. Each
' paint computes the button rectangles and a gradient ring from SurroundColor, then fills the
' inner ellipse. The fill is solid, linear or path gradient, and the colours depend on whether the
' control is enabled, pressed or highlighted. SetImageAndText then places the image, text and
' caption before they are drawn. The mouse handlers set the shared highlight flag and
' MouseDrawState. Timer clears the highlight after release and Timer1 toggles it to make the
' button flash.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.ComponentModel


<Serializable()> Partial Public Class but_ArrowButton 'Temp name until up and running
  Inherits Control
  Implements System.ICloneable
  Implements Interfaces_VB.iKBText

#Region "Declarations"
  ''' <summary>
  ''' Down is set by the mouse-down handler and Up by mouse-up, and the HLState setter resets it to
  ''' None. While it is Down, GetFill and GetFillBlend return the highlight colours and
  ''' SetImageAndText shifts the text down one pixel.
  ''' </summary>
  Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
  Private PressedOffset As Integer = 0
  ''' <summary>
  ''' Top-left corner for the image in control coordinates, recomputed by SetImageAndText on every
  ''' paint.
  ''' </summary>
  Private Imagept As PointF
  ''' <summary>
  ''' ButtonArea is the whole control less Padding. ButtonArea_Outer bounds the ring ellipse, and
  ''' ButtonArea_Inner bounds the filled ellipse, inset by EdgeWidth on each side when a border is
  ''' drawn.
  ''' </summary>
  Private ButtonArea As RectangleF
  Private ButtonArea_Outer As RectangleF
  Private ButtonArea_Inner As RectangleF
  Private ImageArea As RectangleF
  Private TextArea As RectangleF
  Private TextArea2 As RectangleF
  ''' <summary>
  ''' Measured AuxText height plus SysTools.sn(3). It is updated only while AuxText is non-empty,
  ''' and SetImageAndText uses it as the height of the caption band at the bottom of ButtonArea.
  ''' </summary>
  Private AuxTextHeight As Integer = 0
  Private ImageSizeUse As Size        'Last Measured Image Size Use
  Private LineOffset As Single = 0F  'Used to offset the text up if it is two rows 
  ''' <summary>
  ''' Rebuilt by UpdateDimBlends whenever a blend property is set; _DisabledBlend keeps the
  ''' positions of ColorFillBlend but passes each colour through GroupColors.GrayTheColor.
  ''' </summary>
  Private _ClickColorBlend() As Color
  Private _DisabledBlend As DaltaraControlClass           'Starts Grayed
  Private _ClickColorSolid As Color
  Private _DisabledSolid As Color         'Starts Grayed
  ''' <summary>
  ''' Fill type that OnPaint actually uses. It equals FillType while the control is enabled and is
  ''' forced to Solid while it is disabled, so the FillType property itself never changes.
  ''' </summary>
  Private DefaultFillType As eFillType
  Private rectImage As Rectangle
  ''' <summary>
  ''' Reset to False on every accepted mouse-down and set to True only when that mouse-down reports
  ''' Clicks = 2.
  ''' </summary>
  Public DoublePressed As Boolean 'For turning into Radio Buttons


  Public Enum eMouseDrawState
    None = 0
    Down
    Up
    Selected
    UnSelected
    Help
  End Enum

  Public Enum eShape
    Ellipse
  End Enum

  Public Enum eFillType
    Solid
    GradientLinear
    GradientPath
  End Enum

  ''' <summary>
  ''' OnPaint turns Up, Down, Left and Right into the one-letter Text U, D, L or R; None leaves Text
  ''' as last set.
  ''' </summary>
  Public Enum eArrow_Dir
    None
    Up
    Down
    Right
    Left
  End Enum

  ''' <summary>
  ''' ButCLick is raised from the mouse-down handler after the highlight has been repainted, not on
  ''' release. ButMouseUp and ButDoubleCLick come from the matching handlers.
  ''' </summary>
  Public Event ButCLick(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
  Public Event ButMouseDown(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
  Public Event ButMouseUp(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
  Public Event ButDoubleCLick(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
  Public Event ShowHelp(ByVal sender As but_ArrowButton, ByVal e As HelpEventArgs)
  Public Event ButCLick_interface(ByVal sender As Interfaces_VB.iPageCtrls, ByVal e As MouseEventArgs)

  ''' <summary>
  ''' Timer1 drives flashing at 200 ms and Timer clears the highlight after 1000 ms. Both stay off
  ''' until Flashrate or a mouse-up enables them. UpdateDimColors runs first so that _DisabledSolid
  ''' matches the default solid fill.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
    UpdateDimColors()
    SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
    Me.Size = New Size(90, 25)
    Me.ForeColor = Color.White
    Me.BackColor = Color.Transparent
    Me.Font = New Font("Arial", 10.0F, FontStyle.Bold)
    Timer1.Interval = 200
    Timer1.Enabled = False
    Timer.Interval = 1000
    Timer.Enabled = False
  End Sub

  ''' <summary>
  ''' MemberwiseClone is a shallow copy, so the clone shares reference members such as the colour
  ''' blends, fonts, image list and timers with this control.
  ''' </summary>
  Public Function Clone() As Object Implements System.ICloneable.Clone
    Return MyBase.MemberwiseClone()
  End Function

#End Region

#Region "Enums"

#Region "flash and mouse Windows Messages"

  ''' <summary>
  ''' Used only by the double-click handler to pass a double click that falls outside the round
  ''' button on to the parent window.
  ''' </summary>
  Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
  (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, _
  ByVal lParam As IntPtr) As IntPtr
  Private Const WM_LBUTTONDBLCLK = &H203
  Private Const WM_LBUTTONDOWN = &H201
  Private Const WM_LBUTTONUP = &H202
  Private Const WM_MBUTTONDBLCLK = &H209
  Private Const WM_MBUTTONDOWN = &H207
  Private Const WM_MBUTTONUP = &H208
  Private Const WM_MOUSEMOVE = &H200
  Private Const WM_RBUTTONDBLCLK = &H206
  Private Const WM_RBUTTONDOWN = &H204
  Private Const WM_RBUTTONUP = &H205

#End Region

#End Region

#Region "Graphics"
  Private fnt() As Font
 Private fcolor() As Color
#End Region

#Region "Properties"
Private ButPressed As Boolean

  Private _Corners As New CornersProperty(6)
  Private _HLState As Boolean = False
  Private _Flashrate As Single = 0
  Private _Locked As Boolean = False
  Private _ScrollPause As Integer = 300
  Private _ScrollAccelRate As Integer = 30

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
Description("Get or Set the radus of the Corners")> Property Corners() As CornersProperty
    Get
      Return _Corners
    End Get
    Set(ByVal value As CornersProperty)
      _Corners = value
      Me.Invalidate()
    End Set
  End Property

  <Description("The Highlight State of the Button as boolean")> _
  Property HLState() As Boolean
    Get
      Return _HLState
    End Get
    Set(ByVal value As Boolean)
      ' Clears MouseDrawState to None, so the fill colour then depends only on the highlight flag.
      _HLState = value
      Me.MouseDrawState = eMouseDrawState.None
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' A rate of 0 stops Timer1, clears the highlight and reassigns ColorFillSolid to itself, which
  ''' reruns UpdateDimColors and repaints. Any other rate turns the highlight on and starts Timer1
  ''' with that interval in milliseconds. With 500, for example, Timer1_Tick flips the highlight
  ''' every 500 ms.
  ''' </summary>
  <Description("Get or Set the buttons falsh rate")> Property Flashrate() As Single
    Get
      Return _Flashrate
    End Get
    Set(ByVal value As Single)
      _Flashrate = value
      If _Flashrate = 0 Then
        Timer1.Enabled = False
        HLState = False
        ColorFillSolid = _ColorFillSolid
        Me.Invalidate()
      Else
        HLState = True
        Timer1.Enabled = True
        Timer1.Interval = _Flashrate
      End If
    End Set
  End Property

  <Description("The Locked Status of the Button as boolean")> Property Locked() As Boolean
    Get
      Return _Locked
    End Get
    Set(ByVal value As Boolean)
      _Locked = value
      Me.Invalidate()
    End Set
  End Property

  Property ScrollPause() As Integer
    Get
      Return _ScrollPause
    End Get
    Set(ByVal value As Integer)
      _ScrollPause = value
    End Set
  End Property

  Property ScrollAccelRate() As Integer
    Get
      Return _ScrollAccelRate
    End Get
    Set(ByVal value As Integer)
      _ScrollAccelRate = value
    End Set
  End Property

  ''' <summary>
  ''' A value above 0 makes OnPaint draw the outer ring. For stretched images it is also the inset
  ''' on each side.
  ''' </summary>
  Private _BorderWidth As Integer = SysTools.sn(1)
  <Description("Get or Set the Border width")> Property BorderWidth() As Integer
    Get
      Return _BorderWidth
    End Get
    Set(ByVal Value As Integer)
      _BorderWidth = Value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Colours the one-pixel line drawn around the inner ellipse. The setter calls UpdateDimBlends,
  ''' which rebuilds the disabled copies from ColorFillBlend.
  ''' </summary>
  Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(128, 129, 132), Color.FromArgb(128, 129, 132)}, {0.0F, 1.0F})
  <Description("The ColorBlend used to fill the border")> Property BorderFillBlend() As DaltaraControlClass
    Get
      Return _BorderFillBlend
    End Get
    Set(ByVal value As DaltaraControlClass)
      _BorderFillBlend = value
      UpdateDimBlends()
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Inset of the inner ellipse from the outer one on every side. For a 40-pixel-wide control with
  ''' EdgeWidth 4, the inner box before padding is 31 by 31 at (4, 4), because 40 - 1 - 4*2 = 31.
  ''' </summary>
  Private _EdgeWidth As Integer = SysTools.sn(4)
  <Description("Get or Set the Border width")> Property EdgeWidth() As Integer
    Get
      Return _EdgeWidth
    End Get
    Set(ByVal Value As Integer)
      _EdgeWidth = Value
      Me.Invalidate()
    End Set
  End Property

  Private _EdgeFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(141, 141, 141), Color.FromArgb(241, 241, 241), Color.FromArgb(241, 241, 241)}, {0.0F, 0.5F, 1.0F})
  <Description("The ColorBlend used the button edge border")> Property EdgeFillBlend() As DaltaraControlClass
    Get
      Return _EdgeFillBlend
    End Get
    Set(ByVal value As DaltaraControlClass)
      _EdgeFillBlend = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Passed to SetEdgeBlend on every paint, so the colours of the outer ring follow the panel
  ''' behind the button.
  ''' </summary>
  Private _SurroundColor As Color = Color.White
  <Description("The Color of the panel holding the button")> Property SurroundColor() As Color
    Get
      Return _SurroundColor
    End Get
    Set(ByVal Value As Color)
      _SurroundColor = Value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' The setter also copies the value into DefaultFillType. OnPaint overwrites DefaultFillType
  ''' again on each paint, according to Enabled.
  ''' </summary>
  Private _FillType As eFillType = eFillType.GradientLinear
  <Description("The Fill Type to apply to the Button")> Property FillType() As eFillType
    Get
      Return _FillType
    End Get
    Set(ByVal use As eFillType)
      _FillType = use
      DefaultFillType = _FillType 'Protects it becoming Solid while disabled
      Me.Invalidate()
    End Set
  End Property

  Private _FillTypeLinear As System.Drawing.Drawing2D.LinearGradientMode = Drawing.Drawing2D.LinearGradientMode.Vertical
  <Description("The Linear Blend type")> Property FillTypeLinear() As System.Drawing.Drawing2D.LinearGradientMode
    Get
      Return _FillTypeLinear
    End Get
    Set(ByVal value As System.Drawing.Drawing2D.LinearGradientMode)
      _FillTypeLinear = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' The setter recomputes the grayed _DisabledSolid, so the disabled look keeps following this
  ''' colour.
  ''' </summary>
  Private _ColorFillSolid As Color = SystemColors.Control
  <Description("The Solid Color to fill the Button")> Property ColorFillSolid() As Color
    Get
      Return _ColorFillSolid
    End Get
    Set(ByVal value As Color)
      _ColorFillSolid = value
      UpdateDimColors()
      Me.Invalidate()
    End Set
  End Property

  Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(255, 255, 255), Color.FromArgb(180, 183, 185)}, {0.0F, 1.0F})
  Property ColorFillBlend() As DaltaraControlClass
    Get
      Return _ColorFillBlend
    End Get
    Set(ByVal value As DaltaraControlClass)
      _ColorFillBlend = value
      UpdateDimBlends()
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Gradient fill used while the button is down or highlighted. The setter does not invalidate, so
  ''' a change shows at the next repaint.
  ''' </summary>
  Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, {0.0F, 0.5F, 1.0F})
  Property HLColorClick() As DaltaraControlClass
    Get
      Return _HLColorCLick
    End Get
    Set(ByVal value As DaltaraControlClass)
      _HLColorCLick = value
    End Set
  End Property

  Private _HLColorCLickSolid As Color = SystemColors.Control
  Property HLColorClickSolid() As Color
    Get
      Return _HLColorCLickSolid
    End Get
    Set(ByVal value As Color)
      _HLColorCLickSolid = value
    End Set
  End Property

  Private _Text As String = ""
  ''' <summary>
  ''' Stored text. OnPaint replaces it with a single letter whenever ArrowDir is not None.
  ''' </summary>
  Public Overrides Property Text() As String Implements Interfaces_VB.iKBText.Text
    Get
      Return _Text
    End Get
    Set(ByVal value As String)
      _Text = value
      Me.Invalidate()
    End Set
  End Property

  Private _AuxText As String = ""
  Property AuxText() As String
    Get
      Return _AuxText
    End Get
    Set(ByVal value As String)
      _AuxText = value
      Me.Invalidate()
    End Set
  End Property

  Private _AuxFont As Font = New Font("Arial Narrow", SysTools.sn(8), FontStyle.Regular)
  <Category("Appearance Button"), _
Description("Get or Set the Button AuxText Font"), _
DefaultValue("Button")> _
  Property AuxFont() As Font
    Get
      Return _AuxFont
    End Get
    Set(ByVal value As Font)
      _AuxFont = value
      Me.Invalidate()
    End Set
  End Property

  Private _AuxForeColor As Color = Color.Gray
  <Category("Appearance Button"), _
Description("Get or Set the color for the Aux Text"), _
  DefaultValue("Button")> _
  Property AuxForeColor() As Color
    Get
      Return _AuxForeColor
    End Get
    Set(ByVal value As Color)
      _AuxForeColor = value
      Invalidate()
    End Set
  End Property

  Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
  <Category("Appearance Button"), _
Description("Get or Set the alignment for the text"), _
DefaultValue(System.Drawing.ContentAlignment.MiddleCenter)> _
  Property AuxTextAlign() As ContentAlignment
    Get
      Return _AuxTextAlign
    End Get
    Set(ByVal value As ContentAlignment)
      _AuxTextAlign = value
      Me.Invalidate()
    End Set
  End Property

  Private _AuxTextMargin As New Padding(2)
  <Category("Appearance Button"), _
Description("Get or Set the margion between the text and the button edge"), _
  DefaultValue("2,2,2,2")> _
  Property AuxTextMargin() As Padding
    Get
      Return _AuxTextMargin
    End Get
    Set(ByVal value As Padding)
      _AuxTextMargin = value
      Me.Invalidate()
    End Set
  End Property

  Private _TextSmoothingMode As TextRenderingHint = TextRenderingHint.ClearTypeGridFit
  <Description("Get or Set if the text is rendered with a Smoothing technique")> Property TextSmoothingMode() As TextRenderingHint
    Get
      Return _TextSmoothingMode
    End Get
    Set(ByVal value As TextRenderingHint)
      _TextSmoothingMode = value
      Me.Invalidate()
    End Set
  End Property

  Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
  <Description("Get or Set the alignment for the text")> Property TextAlign() As ContentAlignment
    Get
      Return _TextAlign
    End Get
    Set(ByVal value As ContentAlignment)
      _TextAlign = value
      Me.Invalidate()
    End Set
  End Property

  Private _TextMargin As New Padding(2)
  <Description("Get or Set the margion between the text and the button edge")> Property TextMargin() As Padding
    Get
      Return _TextMargin
    End Get
    Set(ByVal value As Padding)
      _TextMargin = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Chooses the letter that OnPaint writes into Text.
  ''' </summary>
  Private _ArrowDir As eArrow_Dir = eArrow_Dir.Up
  <Description("The direction of the Arrow Button as eArrow_Dir")> Property ArrowDir() As eArrow_Dir
    Get
      Return _ArrowDir
    End Get
    Set(ByVal value As eArrow_Dir)
      _ArrowDir = value
      Me.Invalidate()
    End Set
  End Property


  Private _HelpIndex As String
  <Category("Appearance Button"), _
  Description("Get or Set the Help file message index")> _
  Property HelpIndex() As String
    Get
      Return _HelpIndex
    End Get
    Set(ByVal Value As String)
      _HelpIndex = Value
    End Set
  End Property


  Private _CanLock As Boolean = True
  <Description("Allows the button to be locked when System_lock =true"), _
  Category("Appearance Button")> _
  Property CanLock() As Boolean
    Get
      Return _CanLock
    End Get
    Set(ByVal value As Boolean)
      _CanLock = value
    End Set
  End Property

  Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, {0.0F, 1.0F})
  <Description("The ColorBlend used to draw the border when disabled")> Property DisBorderFillBlend() As DaltaraControlClass
    Get
      Return _DisBorderFillBlend
    End Get
    Set(ByVal value As DaltaraControlClass)
      _DisBorderFillBlend = value
      UpdateDimBlends()
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' When the control is disabled, this colour is used for both Text and AuxText.
  ''' </summary>
  Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
  <Description("Get or Set the color of the disabled button Text")> Property DisabledTextCol() As Color
    Get
      Return _DisabledTextCol
    End Get
    Set(ByVal value As Color)
      _DisabledTextCol = value
      Invalidate()
    End Set
  End Property

  Private _Image As Image = Nothing
  <Category("Appearance Button"), _
Description("Get or Set the small Image next to text"), _
DefaultValue("(None)")> _
    Property Image() As Image
    Get
      Return _Image
    End Get
    Set(ByVal value As Image)
      _Image = value
      Me.Invalidate()
    End Set
  End Property

  Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
  <Category("Appearance Button"), _
Description("Get or Set the placement of the Image"), _
DefaultValue(System.Drawing.ContentAlignment.MiddleCenter)> _
  Property ImageAlign() As ContentAlignment
    Get
      Return _ImageAlign
    End Get
    Set(ByVal value As ContentAlignment)
      _ImageAlign = value
      Me.Invalidate()
    End Set
  End Property

  Private _ImageSize As New Size(16, 16)
  <Category("Appearance Button"), _
  Description("Get or Set the Size of the Image"), _
  DefaultValue("16, 16")> _
Property ImageSize() As Size
    Get
      Return _ImageSize
    End Get
    Set(ByVal value As Size)
      _ImageSize = value
      Me.Invalidate()
    End Set
  End Property

  Private _ImagePosition As New PointF(-1, -1)
  <Category("Appearance Button"), _
  Description("Get or Set the Size of the Image"), _
  DefaultValue("16, 16")> _
Property ImagePosition() As PointF
    Get
      Return _ImagePosition
    End Get
    Set(ByVal value As PointF)
      _ImagePosition = value
      Me.Invalidate()
    End Set
  End Property


  Private _Imagelist As New ImageList
  <Category("Appearance Button"), _
  Description("Get or Set the ImageList control"), _
  DefaultValue("(None)")> _
Property Imagelist() As ImageList
    Get
      Return _Imagelist
    End Get
    Set(ByVal value As ImageList)
      _Imagelist = value
      Me.Invalidate()
    End Set
  End Property


  ''' <summary>
  ''' The setter changes nothing when the image list is empty or Value is outside 0 to Count - 1.
  ''' With three images, for example, a value of 3 leaves both ImageIndex and Image unchanged. A
  ''' valid index also sets Image to that list entry.
  ''' </summary>
  Private _ImageIndex As Integer
  <Category("Appearance Button"), _
  Description("Get or Set the ImageList control")> _
  Property ImageIndex() As Integer
    Get
      Return _ImageIndex
    End Get
    Set(ByVal Value As Integer)
      If Me.Imagelist.Images.Count > 0 Then
        If Value >= 0 And Value < Me.Imagelist.Images.Count Then
          _ImageIndex = Value
          Me.Image = Me.Imagelist.Images.Item(Value)
          Me.Invalidate()
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' OnPaint scales CenterPoint by the whole control size. The default (0.5, 0.5) on a 90x25
  ''' control puts the gradient centre at (45, 12.5).
  ''' </summary>
  Private _FocalPoints As New cFocalPoints(0.5, 0.5, 0, 0)              'Focal Point Scales for GradientPath Fills
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
  Description("The CenterPoint and FocusScales for the ColorBlend"), _
  Category("Appearance Button")> Property FocalPoints() As cFocalPoints
    Get
      Return _FocalPoints
    End Get
    Set(ByVal value As cFocalPoints)
      _FocalPoints = value
      Me.Invalidate()
    End Set
  End Property
#End Region

#Region "OnPaint Code"

  ''' <summary>
  ''' Paint order is outer ring, inner fill, inner line, image, then text. SetImageAndText needs the
  ''' button areas computed earlier in this method.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
    e.Graphics.TextRenderingHint = Me._TextSmoothingMode
    BackColor = Color.Transparent

    Me.LineOffset = 0.0F
    Dim TextColor As Color
    Dim TextColor2 As Color
    ' Disabled painting switches to the disabled text colour for both strings and forces a solid
    ' fill, so GetFill returns the grayed solid colour.
    If Me.Enabled Then
      DefaultFillType = _FillType
      TextColor = Me.ForeColor
      TextColor2 = Me.AuxForeColor
    Else    'Disabled version to be drawn 
      TextColor = _DisabledTextCol
      TextColor2 = _DisabledTextCol
      DefaultFillType = eFillType.Solid
    End If

    'Set Up the Color Blend for the edge and border
    Dim ButtonEdgeBlend As DaltaraControlClass = SetEdgeBlend(Me.SurroundColor)

    'Resize the Control during the design time 
    If Me.AuxText <> "" Then AuxTextHeight = CInt(SysTools.sn(3) + e.Graphics.MeasureString(Me.AuxText, Me.AuxFont).Height)
    ' Grows a square control by the caption height plus a further SysTools.sn(3). Once grown the
    ' control is no longer square, so this happens only once.
    If Me.AuxText <> "" And Me.Height = Me.Width Then
      Me.Height = CInt(Me.Height + SysTools.sn(3) + AuxTextHeight)
    End If

    'Getting the Button Areas
    ButtonArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding) 'Button area
    If Me.BorderWidth > 0 Then
      ' Both dimensions are taken from Width, so the ring is a circle of diameter Width - 1 at the
      ' top of the control. Any extra height stays below it for the AuxText band.
      ButtonArea_Outer = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding) 'Button area for Outer Edge and Fill
      ButtonArea_Inner = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, Me.Size.Width - 1 - _EdgeWidth * 2, Me.Size.Width - 1 - _EdgeWidth * 2), Me.Padding)
    Else
      ' Assigning Nothing to a RectangleF gives an all-zero rectangle, which makes the IsEmpty
      ' test below skip the outer ring.
      ButtonArea_Outer = Nothing
      ButtonArea_Inner = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding) 'Button area for Ouer Edge and Fill
    End If
    '******************************************************************************************************************************************

    '                                                   Setup the Path For the edge and border
    Dim myPath As GraphicsPath = Nothing
    Dim ButtonPen As Pen
    '*********************************************************************************************************************************************************************

    '-----------------------------------------------------------------------------------------------------------------------
    '                                  Drawing to the control begins here ..
    'Draw Outer Edge
    If Not ButtonArea_Outer.IsEmpty Then
      myPath = GetPath_Border()
      ' The InterpolationColors set below replace the two White end colours, so only the rectangle
      ' and the direction of this brush matter.
      Using myGradBrush As New LinearGradientBrush(ButtonArea_Outer, Color.White, Color.White, Me.FillTypeLinear) 'Only one point is required for Blending
        Dim ColorBlend1 As New Drawing2D.ColorBlend
        ColorBlend1.Colors = ButtonEdgeBlend.iColor
        ColorBlend1.Positions = ButtonEdgeBlend.iPoint
        myGradBrush.InterpolationColors = ColorBlend1
        e.Graphics.FillPath(myGradBrush, myPath)
      End Using

    End If
    myPath = Nothing
    '******************************************************************************************************************************************

    'Inner Edge 
    myPath = GetPath_Inner()
    '******************************************************************************************************************************************
    If BackgroundImage Is Nothing Then
      Select Case DefaultFillType
        Case eFillType.Solid
          Using myBrush As New SolidBrush(Me.GetFill) 'OrAnyOtherBrushClass
            e.Graphics.FillPath(myBrush, myPath)
          End Using

        Case eFillType.GradientPath
          Using myGradBrush As New PathGradientBrush(myPath)
            Dim ColorBlend1 As New Drawing2D.ColorBlend
            ColorBlend1.Colors = GetFillBlend().iColor
            ColorBlend1.Positions = GetFillBlend().iPoint
            myGradBrush.FocusScales = Me.FocalPoints.FocusScales
            ' CenterPoint is measured against the full control, not against ButtonArea_Inner.
            myGradBrush.CenterPoint = New PointF(Me.Width * Me.FocalPoints.CenterPoint.X, Me.Height * Me.FocalPoints.CenterPoint.Y)
            myGradBrush.InterpolationColors = ColorBlend1
            e.Graphics.FillPath(myGradBrush, myPath)
          End Using

        Case eFillType.GradientLinear
          Using myGradBrush As New LinearGradientBrush(Me.ButtonArea_Inner, Color.Black, Color.Black, Me.FillTypeLinear) 'Only one point is required for Blending
            Dim ColorBlend1 As New Drawing2D.ColorBlend
            ColorBlend1.Colors = GetFillBlend().iColor
            ColorBlend1.Positions = GetFillBlend().iPoint
            myGradBrush.InterpolationColors = ColorBlend1
            e.Graphics.FillPath(myGradBrush, myPath)
          End Using
      End Select

    End If

    'Inner Line 
    Using lgBrush As New LinearGradientBrush(Me.ButtonArea_Inner, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical) 'Only one point is required for Blending
      Dim ColorBlend1 As New Drawing2D.ColorBlend
      ColorBlend1.Colors = _BorderFillBlend.iColor
      ColorBlend1.Positions = _BorderFillBlend.iPoint
      lgBrush.InterpolationColors = ColorBlend1
      ButtonPen = New Pen(lgBrush, 1)
      ButtonPen.Alignment = Drawing2D.PenAlignment.Inset
    End Using
    e.Graphics.DrawPath(ButtonPen, myPath)
    ButtonPen.Dispose()
    myPath.Dispose()
    '******************************************************************************************************************************************

    'Image and Text Placement
    SetImageAndText(e.Graphics)

    If Not Me.Image Is Nothing Then
      If Enabled Then
        ' Under Stretch layout the image fills the control less BorderWidth on each side and is
        ' clipped to the inner bounding rectangle. The graphics state is saved and restored so
        ' that later text is not clipped.
        If Me.BackgroundImageLayout = ImageLayout.Stretch Then
          Dim GrState As GraphicsState = e.Graphics.Save()
          e.Graphics.SetClip(Me.ButtonArea_Inner)
          e.Graphics.DrawImage(Me.Image, Me.BorderWidth, Me.BorderWidth, Me.Width - (Me.BorderWidth * 2), Me.Height - Me.BorderWidth * 2)
          e.Graphics.Restore(GrState)
        Else
          e.Graphics.DrawImage(Me.Image, Imagept.X, Imagept.Y, Me.ImageSize.Width, Me.ImageSize.Height)
        End If
      Else  'Disabled
        ' The disabled image is drawn at its own size, because this call takes no width or height.
        System.Windows.Forms.ControlPaint.DrawImageDisabled(e.Graphics, Me.Image, Imagept.X, Imagept.Y, Me.BackColor)
      End If
    End If

    Select Case Me.ArrowDir
      Case eArrow_Dir.Up : Text = "U"
      Case eArrow_Dir.Down : Text = "D"
      Case eArrow_Dir.Left : Text = "L"
      Case eArrow_Dir.Right : Text = "R"
    End Select

    ' Text is laid out in TextArea inside the circle and AuxText in the TextArea2 band, each with
    ' the StringFormat built from its own alignment.
    If Me.Text <> "" Or Me.AuxText <> "" Then
      'Get the String Format for Text
      If Me.Text <> "" Then
        Using TextBrush As New SolidBrush(TextColor)
          e.Graphics.DrawString(Me.Text, Me.Font, TextBrush, Me.TextArea, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(Me.TextAlign))
        End Using
      End If
      If Me.AuxText <> "" Then
        Using AuxBrush As New SolidBrush(TextColor2)
          e.Graphics.DrawString(Me.AuxText, _AuxFont, AuxBrush, Me.TextArea2, Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(Me.AuxTextAlign))
        End Using
      End If
    End If
  End Sub

  ''' <summary>
  ''' Darkens each RGB channel of the surround colour by 114 for the first colour and by 14 for the
  ''' second, clamping at 0. It returns three stops with the dark colour at 0 and the lighter one at
  ''' 0.5 and 1. White gives (141,141,141) and (241,241,241), while gray (100,100,100) gives (0,0,0)
  ''' and (86,86,86). The result is always opaque, whatever the alpha of the input.
  ''' </summary>
  Function SetEdgeBlend(ByVal SurroundColor As Color) As DaltaraControlClass
    Dim tcolor(1) As Color 'This shrinks the size of the edge color match it with a texture base back drop for the panelhost 
    Dim rdiff(1) As Integer

    Dim base As Integer = 0

    rdiff(0) = 114

    rdiff(1) = 14

    For n As Integer = 0 To 1
      Dim tempa As Integer 'Fail safe for less than the Base 
      Dim tempb As Integer
      Dim tempc As Integer
      If (SurroundColor.R - rdiff(n)) < base Then
        tempa = base
      Else
        tempa = SurroundColor.R - rdiff(n)
      End If
      If (SurroundColor.G - rdiff(n)) < base Then
        tempb = base
      Else
        tempb = SurroundColor.G - rdiff(n)
      End If
      If (SurroundColor.B - rdiff(n)) < base Then
        tempc = base
      Else
        tempc = SurroundColor.B - rdiff(n)
      End If
      tcolor(n) = Color.FromArgb(tempa, tempb, tempc)
    Next
    Return New DaltaraControlClass(New Color() {tcolor(0), tcolor(1), tcolor(1)}, {0.0F, 0.5F, 1.0F})
  End Function

  ''' <summary>
  ''' Returns a new path on each call, and the caller owns it. The double-click handler also uses it
  ''' as the hit-test shape.
  ''' </summary>
  Private Function GetPath_Border() As GraphicsPath
    Dim bPath As New GraphicsPath

    bPath.AddEllipse(ButtonArea_Outer)

    Return bPath
  End Function

  Private Function GetPath_Inner() As GraphicsPath
    Dim bPath As New GraphicsPath
    bPath.AddEllipse(ButtonArea_Inner)

    Return bPath
  End Function

  ''' <summary>
  ''' TextArea is the inner box less TextMargin, moved down by PressedOffset. Imagept is
  ''' ImageLocation shifted by the origin of the inner box. TextArea2 keeps only the bottom
  ''' AuxTextHeight of ButtonArea. For a ButtonArea 60 high with AuxTextHeight 15, the top padding
  ''' is 45, so the band spans y 45 to 60.
  ''' </summary>
  Private Sub SetImageAndText(ByVal g As Graphics)

    'Pressed Offset check
    PressedOffset = 0 'We do not want this moving for a input type button
    If MouseDrawState = eMouseDrawState.Down Then 'So we do not get the 3d effect 
      PressedOffset = 1
    End If

    'Image Size and Location

    ImageSizeUse = ImageSize

    'Text Area 
    TextArea = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea_Inner, _TextMargin)

    'This overlaps the bottom inside the circle
    ImageArea = ButtonArea_Inner


    'However the imageArea does not need to pre allocate it when a zerosize is used by the DrawImage 
    'Needs to point from top Left Hand side 
    TextArea.Y += PressedOffset  'MovePressedOffset

    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Imagept = ImageLocation(Global.daltaRa.FirmwareInstaller_GUI.Controls.GetStringFormat(ImageAlign), ButtonArea_Inner.Size, ImageSizeUse)
    Imagept.X += ButtonArea_Inner.X
    Imagept.Y += ButtonArea_Inner.Y

    'This Text Area is used by the Aux Text Only and is OUTSIDE of the button
    TextArea2 = Global.daltaRa.FirmwareInstaller_GUI.Controls.AdjustRect(ButtonArea, New Padding(0, ButtonArea.Height - AuxTextHeight, 0, 0))
  End Sub

  ''' <summary>Image Location in the Button Object.  
  ''' </summary>
  ''' <param name="sf">String Format Object.  </param>
  ''' <param name="Area">Sie of area </param>
  ''' <param name="ImageArea">Image area </param>
  ''' <returns></returns>
  Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
    Dim iPT As PointF
    Select Case sf.Alignment
      Case StringAlignment.Center
        iPT.X = (Area.Width - ImageArea.Width) / 2.0F
      Case StringAlignment.Near
        iPT.X = 2
      Case StringAlignment.Far
        iPT.X = Area.Width - ImageArea.Width - 2
    End Select
    Select Case sf.LineAlignment
      Case StringAlignment.Center
        iPT.Y = (Area.Height - ImageArea.Height) / 2.0F
      Case StringAlignment.Near
        iPT.Y = 2
      Case StringAlignment.Far
        iPT.Y = Area.Height - ImageArea.Height - 2
    End Select
    ImageLocation = iPT
  End Function

#End Region

#Region "GrayBlend FillType Code"

  ''' <summary>
  ''' Loops over the colours of ColorFillBlend and indexes its positions with the same n, so iPoint
  ''' must have at least as many entries as iColor.
  ''' </summary>
  Private Sub UpdateDimBlends() 'Called when the blend has changed
    _ClickColorBlend = DirectCast(_ColorFillBlend.iColor.Clone, Color())
    _DisabledBlend = New DaltaraControlClass(DirectCast(_ColorFillBlend.iColor.Clone, Color()), DirectCast(_ColorFillBlend.iPoint.Clone, Single()))
    Dim c As Color ' Manipulate each member 
    For n As Integer = 0 To _ColorFillBlend.iColor.Length - 1
      c = _ColorFillBlend.iColor(n)
      _DisabledBlend.iColor(n) = GroupColors.GrayTheColor(c)
      _DisabledBlend.iPoint(n) = _ColorFillBlend.iPoint(n)
    Next

  End Sub

  ''' <summary>
  ''' Runs from the constructor and from every ColorFillSolid set, so _DisabledSolid always reflects
  ''' the current solid colour.
  ''' </summary>
  Private Sub UpdateDimColors() 'Called when the Color Code has changed 
    _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)
  End Sub

  ''' <summary>
  ''' Disabled takes priority. Otherwise the click blend wins when either the button is down or the
  ''' highlight flag is on.
  ''' </summary>
  Private Function GetFillBlend() As DaltaraControlClass
    If Enabled Then
      If (MouseDrawState = eMouseDrawState.Down) Or (_HLState = True) Then
        Return _HLColorCLick
      Else
        Return _ColorFillBlend
      End If
    Else
      Return _DisabledBlend
    End If

  End Function

  ''' <summary>
  ''' Uses the same priority as GetFillBlend, but returns the solid colours used by the Solid fill
  ''' type.
  ''' </summary>
  Private Function GetFill() As System.Drawing.Color
    If Enabled Then
      If (MouseDrawState = eMouseDrawState.Down) Or (_HLState = True) Then
        Return _HLColorCLickSolid
      Else
        Return _ColorFillSolid
      End If
    Else
      Return _DisabledSolid
    End If
  End Function

  Private Function GetBorderFillBlend() As DaltaraControlClass
    Return _BorderFillBlend
  End Function

#End Region

#Region "Button Control Events"

  ''' <summary>
  ''' Raises ButDoubleCLick, then forwards a plain WM_LBUTTONDBLCLK without coordinates to the
  ''' parent when the point lies outside the ring path. With BorderWidth 0 that path is empty, so
  ''' every double click is forwarded.
  ''' </summary>
  Private Sub Button_MouseDoubleClick(ByVal sender As but_ArrowButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
    'Trap double click on added window buttons
    If Me.Locked Then Exit Sub
    If Me.Locked Then Exit Sub
    RaiseEvent ButDoubleCLick(Me, e)
    If Not Me.GetPath_Border.IsVisible(e.X, e.Y) Then  'This is where the Sizing Events need to be caught 
      SendMessage(Me.Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
    End If
  End Sub

  ''' <summary>
  ''' A locked button ignores the press. The second press of a double click only sets DoublePressed.
  ''' Otherwise the highlight is set and Refresh paints it at once, before MouseDrawState becomes
  ''' Down and ButCLick is raised, so handlers run after the pressed look is visible.
  ''' </summary>
  Private Sub Button_MouseDown(ByVal sender As but_ArrowButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    If Me.Locked Then Exit Sub
    ButPressed = True
    Me.DoublePressed = False
    If Me.Locked Then Exit Sub
    If e.Clicks = 2 Then
      DoublePressed = True
      Exit Sub
    End If
    _HLState = True
    Me.Invalidate(Rectangle.Round(ButtonArea_Inner))
    Me.Refresh()
    Me.MouseDrawState = eMouseDrawState.Down
    RaiseEvent ButCLick(Me, e)
  End Sub

  ''' <summary>
  ''' Raises ButMouseUp and starts Timer, so the highlight lingers for the Timer interval (1000 ms
  ''' from the constructor) before Timer_Tick clears it.
  ''' </summary>
  Private Sub Button_MouseUp(ByVal sender As but_ArrowButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    If Me.Locked Then Exit Sub
    RaiseEvent ButMouseUp(Me, e)
    ButPressed = False 'A disabled button will not have repeat behavior
    Me.MouseDrawState = eMouseDrawState.Up
    Timer.Enabled = True
  End Sub
#End Region

#Region "Timer Events"


  ''' <summary>
  ''' Stops both timers, which also ends any flashing started by Flashrate while Flashrate keeps its
  ''' value. It then clears the highlight and repaints only the inner area.
  ''' </summary>
  Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick 'Disabling the HL
    Timer1.Enabled = False
    Timer.Enabled = False
    _HLState = False
    Me.Invalidate(Rectangle.Round(ButtonArea_Inner))
  End Sub


  ''' <summary>
  ''' Flips the highlight on each tick to make the button flash. Only the inner rectangle is
  ''' invalidated, so the outer ring is not redrawn.
  ''' </summary>
  Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    If _HLState = True Then
      _HLState = False
    Else
      _HLState = True
    End If
    Me.Invalidate(Rectangle.Round(ButtonArea_Inner))
  End Sub
#End Region

End Class
