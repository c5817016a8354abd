' Draws a round, gradient-filled button whose caption is replaced by a single letter for its arrow
' direction, and turns mouse input into its own click, release and double-click events. Most
' properties only store a value and invalidate, while OnPaint recomputes all geometry on every
' paint: it derives the outer ring and inner disc squares, then hands them to SetImageAndText, the
' fill helpers and the double-click hit test. _HLState and MouseDrawState are shared by the mouse
' handlers, the two timers and GetFill/GetFillBlend, and together they choose between normal,
' click and disabled colors. Authorization and a session lock gate every mouse handler, and a help
' mode turns the next release into opening a help dialog.
Imports daltaRa.Common.Interfaces_C


<Serializable()> _
Partial Public Class but_ArrowButton
    Inherits Control
    Implements ICloneable
    Implements Interfaces_VB.iKBText
    Implements iPageCtrls


#Region "Declarations"
    'Button Press State
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    ''' <summary>
    ''' Vertical shift in pixels applied to the caption area while MouseDrawState is Down;
    ''' SetImageAndText sets it back to 0 or 1 on every paint.
    ''' </summary>
    Private PressedOffset As Integer = 0
    ''' <summary>
    ''' Top-left corner of the image in control coordinates, computed by SetImageAndText from
    ''' ImageAlign, ImageSize and the disc's position.
    ''' </summary>
    Private Imagept As PointF

    'Rectangles
    Private ButtonArea As RectangleF
    ''' <summary>
    ''' Bounding square of the outer ring ellipse. It is left empty when BorderWidth is 0, so the
    ''' double-click hit test contains no point and every double-click is also forwarded to the
    ''' parent.
    ''' </summary>
    Private ButtonArea_Outer As RectangleF
    ''' <summary>
    ''' Bounding square of the filled disc. It also bounds the caption area, the image placement,
    ''' the stretched-image clip and the partial repaints done by the timers and Button_MouseDown.
    ''' </summary>
    Private ButtonArea_Inner As RectangleF
    Private ImageArea As RectangleF
    ''' <summary>
    ''' Caption rectangle: the disc's bounding square minus TextMargin, moved down by PressedOffset.
    ''' </summary>
    Private TextArea As RectangleF
    ''' <summary>
    ''' AuxText rectangle, taken from the bottom of ButtonArea rather than from the disc, so the
    ''' second caption can sit below the circle when the control is taller than it is wide.
    ''' </summary>
    Private TextArea2 As RectangleF
    ''' <summary>
    ''' Height reserved for AuxText. It is recomputed only while AuxText is non-empty, so it keeps
    ''' its last value after the text is cleared.
    ''' </summary>
    Private AuxTextHeight As Integer = 0
    Private ImageSizeUse As Size
    Private LineOffset As Single = 0.0!


    Private _ClickColorBlend() As Color      'Color used while clicked as Blend
    Private _DisabledBlend As DaltaraControlClass '1 color lighter
    Private _ClickColorSolid As Color        'Color used while clicked as Solid
    Private _DisabledSolid As Color          'Color used while disabled as Solid

    'Fill Type
    Private DefaultFillType As eFillType
    Private rectImage As New System.Drawing.Rectangle

    'Clone
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone makes a shallow copy, so reference fields such as the color blends,
        ' fonts, image list and timers are shared between the original and the copy.
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Set True by Button_MouseDown when a press is the second click of a double-click (e.Clicks =
    ''' 2). It is reset to False on every other press that passes the lock and help checks.
    ''' </summary>
    Public DoublePressed As Boolean


#End Region

#Region "Events"
    ''' <summary>
    ''' Raised from Button_MouseDown on the press rather than the release, after the highlight has
    ''' been painted. The second press of a double-click does not raise it.
    ''' </summary>
    Public Event ButCLick(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
    ''' <summary>
    ''' Raised on release, except when the release is consumed by help mode.
    ''' </summary>
    Public Event ButMouseUp(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
    ''' <summary>
    ''' Raised before the corner hit test, so it fires even for double-clicks that are then also
    ''' forwarded to the parent.
    ''' </summary>
    Public Event ButDoubleCLick(ByVal sender As but_ArrowButton, ByVal e As MouseEventArgs)
    Public Event ShowHelp(ByVal sender As but_ArrowButton, ByVal e As HelpEventArgs)
    Public Event ButCLick_interface(ByVal sender As iPageCtrls, ByVal e As MouseEventArgs) Implements iPageCtrls.ButCLick
#End Region

#Region "Win32 Messages"
    ''' <summary>
    ''' Only WM_LBUTTONDBLCLK is used in this file, where it is sent to the parent window.
    ''' </summary>
    Private Const WM_LBUTTONDBLCLK As Int32 = &H203
    Private Const WM_LBUTTONDOWN As Int32 = &H201
    Private Const WM_LBUTTONUP As Int32 = &H202
    Private Const WM_MBUTTONDBLCLK As Int32 = &H209
    Private Const WM_MBUTTONDOWN As Int32 = &H207
    Private Const WM_MBUTTONUP As Int32 = &H208
    Private Const WM_MOUSEMOVE As Int32 = &H200
    Private Const WM_RBUTTONDBLCLK As Int32 = &H206
    Private Const WM_RBUTTONDOWN As Int32 = &H204
    Private Const WM_RBUTTONUP As Int32 = &H205


    ''' <summary>
    ''' ANSI SendMessage from user32. It delivers the message synchronously and is used to pass a
    ''' double-click in the transparent corners on to the parent.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" _
        Alias "SendMessageA" (ByVal hwnd As IntPtr, _
         ByVal wMsg As Integer, _
         ByVal wParam As IntPtr, _
         ByVal lParam As IntPtr) As IntPtr

#End Region

#Region "Blend Fonts"
    Dim fnt() As Font
    Dim fcolor() As Color

#End Region

#Region " Control Area"
    Private CurrentFont As Font


#End Region

#Region "Dim timer"
    ''' <summary>
    ''' True from an accepted press until the matching normal release. The help-mode path of
    ''' Button_MouseUp returns before clearing it.
    ''' </summary>
    Private ButPressed As Boolean

#End Region

#Region "Properties"
#Region "Appearanace"

    Private _Corners As New CornersProperty(6)
    Private _HLState As Boolean = False
    Private _Flashrate As Single = 0.0!
    Private _Locked As Boolean = False
    ''' <summary>
    ''' Checked on every paint through Data.Authority.IsAuthorised; when the check fails, OnPaint
    ''' sets _Locked and the mouse handlers then exit at once.
    ''' </summary>
    Private _AuthTask As daltaRa.Common.EnumPermission = 0

#Region "Scroll bar"
    Private _ScrollPause As Integer = 300
    Private _ScrollAccelRate As Integer = 30

#End Region


#Region "Appearance"
    ''' <summary>
    ''' Layout uses this only as a switch and an inset: above zero it turns the outer ring on, and a
    ''' stretched image is inset by this many pixels on each side.
    ''' </summary>
    Private _BorderWidth As Integer = sn(1)
    ''' <summary>
    ''' Default outline blend has two identical grays, so the one-pixel outline drawn around the
    ''' disc is solid.
    ''' </summary>
    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(128, 129, 132), Color.FromArgb(128, 129, 132)}, _
                                    New Single() {0.0!, 1.0!})

    '-------------------------------
    Private _EdgeWidth As Integer = sn(4)
    ''' <summary>
    ''' These defaults match what SetEdgeBlend produces for a white surround. The ring that is
    ''' actually painted is always computed from SurroundColor.
    ''' </summary>
    Private _EdgeFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(141, 141, 141), Color.FromArgb(241, 241, 241), Color.FromArgb(241, 241, 241)}, _
                                New Single() {0.0!, 0.5!, 1.0!})
    '-------------------------------

    '_-------------------------------
    Private _SurroundColor As Color = Color.White

    ''' <summary>
    ''' The setter copies this into DefaultFillType, which OnPaint replaces with Solid while the
    ''' button is disabled.
    ''' </summary>
    Private _FillType As eFillType = eFillType.GradientLinear

    Private _FillTypeLinear As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = SystemColors.Control
    ''' <summary>
    ''' Normal fill blend. Its second color is also the solid fill of a disabled button (see
    ''' GetFill), so it needs at least two entries.
    ''' </summary>
    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(255, 255, 255), Color.FromArgb(180, 183, 185)}, _
                                                   New Single() {0.0!, 1.0!})

    '_-------------------------------
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                                   New Single() {0.0!, 0.5!, 1.0!})
    ''' <summary>
    ''' Solid fill used while pressed or highlighted in Solid mode. It defaults to the same color as
    ''' _ColorFillSolid, so pressing shows no change until it is set.
    ''' </summary>
    Private _HLColorCLickSolid As Color = SystemColors.Control


#End Region
#Region "Button Text Properties"
    ''' <summary>
    ''' Caption text. OnPaint overwrites it with a direction letter on each paint unless ArrowDir is
    ''' None.
    ''' </summary>
    Private _Text As String = ""


    Private _AuxText As String = ""
    Private _AuxFont As Font = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)

    Private _AuxForeColor As Color = Color.Gray

    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _AuxTextMargin As Padding = New Padding(2)


    ''' <summary>
    ''' Applied to the Graphics object at the start of every paint, before any text is drawn.
    ''' </summary>
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As Padding = New Padding(2)
#End Region


    ''' <summary>
    ''' Defaults to Up, so a new button paints the caption "U".
    ''' </summary>
    Private _ArrowDir As eArrow_Dir = eArrow_Dir.Up

    Private _HelpIndex As String

    '***************************************************************************************
    Private _CanLock As Boolean = True

    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, _
                                                        New Single() {0.0!, 1.0!})

    ''' <summary>
    ''' Color used for both captions while the control is disabled.
    ''' </summary>
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)


    '***************************************************************************************

    Private _Image As Image = Nothing

    ''' <summary>
    ''' Resolved to horizontal and vertical alignments through GetStringFormat, then turned into a
    ''' position by ImageLocation.
    ''' </summary>
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter

    ''' <summary>
    ''' Size used for an enabled, non-stretched image; the disabled drawing uses the image at its
    ''' own size.
    ''' </summary>
    Private _ImageSize As New Size(16, 16)

    Private _ImagePosition As New PointF(-1.0!, -1.0!)

    ''' <summary>
    ''' The ImageIndex setter checks against this list. Replacing the list does not change Image
    ''' until ImageIndex is set again.
    ''' </summary>
    Private _Imagelist As New ImageList

    Private _ImageIndex As Integer

    ''' <summary>
    ''' Center point, as fractions of the control's width and height, plus focus scales. Only the
    ''' GradientPath fill reads them.
    ''' </summary>
    Private _FocalPoints As New cFocalPoints(0.5!, 0.5!, 0.0!, 0.0!)

#End Region

    <ComponentModel.DesignerSerializationVisibility _
          (System.ComponentModel.DesignerSerializationVisibility.Content), _
      ComponentModel.Description("Get or Set the radus of the Corners")> _
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The Highlight State of the Button as boolean")> _
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            ' Resets MouseDrawState to None, so PressedOffset drops to 0 and only _HLState decides
            ' whether GetFill and GetFillBlend return the click colors.
            MouseDrawState = eMouseDrawState.None
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("Get or Set the buttons falsh rate")> _
    Public Property Flashrate() As Single
        Get
            Return _Flashrate
        End Get
        Set(ByVal value As Single)
            _Flashrate = value
            ' Zero stops flashing: Timer1 is disabled and the highlight cleared. ColorFillSolid is
            ' then assigned to itself only to rerun UpdateDimColors and repaint.
            If _Flashrate = 0.0! Then
                Timer1.Enabled = False
                HLState = False
                ColorFillSolid = _ColorFillSolid
                Invalidate()
            Else
                ' A non-zero rate starts flashing with an interval of CInt(rate) milliseconds. For
                ' example, 500.0 makes Timer1 toggle _HLState every 500 ms, a full on-off cycle
                ' per second, starting in the highlighted phase.
                HLState = True
                Timer1.Enabled = True
                Timer1.Interval = CInt(_Flashrate)
            End If
        End Set
    End Property

    <ComponentModel.Description("The Locked Status of the Button as boolean")> _
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            ' On every paint of an enabled button, the authorization check overwrites _Locked, so
            ' a value set here lasts only until the next paint.
            _Locked = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("Get or Set the Access Level for this button")> _
    Public Property AuthTask() As daltaRa.Common.EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As daltaRa.Common.EnumPermission)
            _AuthTask = value
            Invalidate()
        End Set
    End Property

    Public Property ScrollPause() As Integer
        Get
            Return _ScrollPause
        End Get
        Set(ByVal value As Integer)
            _ScrollPause = value
        End Set
    End Property

    Public Property ScrollAccelRate() As Integer
        Get
            Return _ScrollAccelRate
        End Get
        Set(ByVal value As Integer)
            _ScrollAccelRate = value
        End Set
    End Property

    <ComponentModel.Description("Get or Set the Border width")> _
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The ColorBlend used to fill the border")> _
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _BorderFillBlend = value
            ' Also rebuilds the click and disabled fill blends, which are derived from
            ' ColorFillBlend, not from the border blend.
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("Get or Set the Border width")> _
    Public Property EdgeWidth() As Integer
        Get
            Return _EdgeWidth
        End Get
        Set(ByVal value As Integer)
            _EdgeWidth = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The ColorBlend used the button edge border")> _
    Public Property EdgeFillBlend() As DaltaraControlClass
        Get
            Return _EdgeFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _EdgeFillBlend = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The Color of the panel holding the button")> _
    Public Property SurroundColor() As Color
        Get
            Return _SurroundColor
        End Get
        Set(ByVal value As Color)
            _SurroundColor = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The Fill Type to apply to the Button")> _
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            ' OnPaint copies FillType into DefaultFillType again on each enabled, authorised
            ' paint. It forces Solid while disabled and leaves the value unchanged while
            ' unauthorised.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The Linear Blend type")> _
    Public Property FillTypeLinear() As Drawing2D.LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As Drawing2D.LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The Solid Color to fill the Button")> _
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            ' Rebuilds _DisabledSolid from the new color.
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
            ' The click and disabled blends are rebuilt only when a new blend object is assigned;
            ' editing the arrays of the current blend in place skips this rebuild.
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            ' No repaint is requested here, so a new click blend shows at the next paint.
            _HLColorCLick = value
        End Set
    End Property

    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            _HLColorCLickSolid = value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            ' A value set here survives only while ArrowDir is None, because OnPaint replaces it
            ' with the direction letter.
            _Text = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Also affects layout: the next paint measures the text, and a square control grows taller to
    ''' make room for it.
    ''' </summary>
    Public Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
        Get
            Return _AuxText
        End Get
        Set(ByVal value As String)
            _AuxText = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the Button AuxText Font"), _
    ComponentModel.DefaultValue("Button")> _
    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the color for the Aux Text"), _
    ComponentModel.DefaultValue("Button")> _
    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal value As Color)
            _AuxForeColor = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the alignment for the text"), _
    ComponentModel.DefaultValue(32)> _
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _AuxTextAlign = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the margion between the text and the button edge"), _
    ComponentModel.DefaultValue("2,2,2,2")> _
    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal value As Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("Get or Set if the text is rendered with a Smoothing technique")> _
    Public Property TextSmoothingMode() As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("Get or Set the alignment for the text")> _
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("Get or Set the margion between the text and the button edge")> _
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("The direction of the Arrow Button as eArrow_Dir")> _
    Public Property ArrowDir() As eArrow_Dir
        Get
            Return _ArrowDir
        End Get
        Set(ByVal value As eArrow_Dir)
            _ArrowDir = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the Help file message index")> _
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal value As String)
            _HelpIndex = value
        End Set
    End Property

    <ComponentModel.Description("Allows the button to be locked when System_lock =true"), _
    ComponentModel.Category("Appearance Button")> _
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal value As Boolean)
            _CanLock = value
        End Set
    End Property

    <ComponentModel.Description("The ColorBlend used to draw the border when disabled")> _
    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            ' Also rebuilds the fill-derived click and disabled blends.
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    <ComponentModel.Description("Get or Set the color of the disabled button Text")> _
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the small Image next to text"), _
    ComponentModel.DefaultValue("(None)")> _
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the placement of the Image"), _
    ComponentModel.DefaultValue(32)> _
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _ImageAlign = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the Size of the Image"), _
    ComponentModel.DefaultValue("16, 16")> _
    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal value As Size)
            _ImageSize = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
    ComponentModel.Description("Get or Set the Size of the Image"), _
    ComponentModel.DefaultValue("16, 16")> _
    Public Property ImagePosition() As PointF
        Get
            Return _ImagePosition
        End Get
        Set(ByVal value As PointF)
            _ImagePosition = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
        ComponentModel.Description("Get or Set the ImageList control"), _
        ComponentModel.DefaultValue("(None)")> _
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal value As ImageList)
            _Imagelist = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance Button"), _
         ComponentModel.Description("Get or Set the ImageList control")> _
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal value As Integer)
            ' The value is ignored unless the list has images and the value lies in 0 to Count-1.
            ' With 3 images, setting 3 keeps the previous index and Image. An accepted index
            ' copies that image into Image, whose setter repaints.
            If Imagelist.Images.Count > 0 Then
                If value >= 0 And value < Imagelist.Images.Count Then
                    _ImageIndex = value
                    Image = Imagelist.Images(value)
                    Invalidate()
                End If
            End If
        End Set
    End Property

    <ComponentModel.DesignerSerializationVisibility _
          (System.ComponentModel.DesignerSerializationVisibility.Content), _
      ComponentModel.Description("The CenterPoint and FocusScales for the ColorBlend"), _
      ComponentModel.Category("Appearance Button")> _
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "New"
    ''' <summary>
    ''' ResizeRedraw makes every size change repaint, which OnPaint needs because it recomputes all
    ''' rectangles from the current size. DoubleBuffer and UserPaint avoid flicker from the layered
    ''' fills.
    ''' </summary>
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or _
                 ControlStyles.UserPaint Or _
                 ControlStyles.DoubleBuffer Or ControlStyles.SupportsTransparentBackColor, True)

        Me.Size = New System.Drawing.Size(90, 25)

        Me.ForeColor = Color.White
        ' A transparent back color lets the parent show through in the corners outside the
        ' ellipse. OnPaint resets it on every paint.
        Me.BackColor = Color.Transparent

        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
        ' Default 200 ms flash interval until Flashrate sets its own. Both timers start disabled.
        Timer1.Interval = 200

        Timer1.Enabled = False

        Timer.Interval = 1000
        Timer.Enabled = False

    End Sub

#End Region

#Region "Timers"
    ''' <summary>
    ''' Stops flashing and clears the highlight, repainting only the disc. This timer does not
    ''' disable itself, so while enabled it repeats every Interval.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        Timer1.Enabled = False
        _HLState = False

        Invalidate(Rectangle.Round(ButtonArea_Inner))
    End Sub

    ''' <summary>
    ''' Flips the highlight on each tick and repaints only the disc's square, leaving the rest of
    ''' the control as it was.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If _HLState = True Then
            _HLState = False
        Else
            _HLState = True
        End If
        Invalidate(Rectangle.Round(ButtonArea_Inner))
    End Sub
#End Region

#Region "OnPaint"
    ''' <summary>
    ''' Works in a fixed order: choose colors and fill type from Enabled and authorization, size the
    ''' areas, fill the ring, fill the disc, outline the disc, lay out and draw the image, then draw
    ''' the captions. Later layers are painted over earlier ones.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        ' Reset on every paint so the corners outside the ellipse stay see-through.
        Me.BackColor = Color.Transparent
        LineOffset = 0.0!

        Dim ColorSrnd As DaltaraControlClass 'The background solid colour of the control
        Dim TextColour As Color 'Colour of the text
        Dim TextColour2 As Color 'Colour of the 2nd text

        ' Three cases. Enabled and authorised: normal colors and the configured fill type. Enabled
        ' but not authorised: marked Locked with normal colors, and DefaultFillType keeps its
        ' previous value. Disabled: disabled text color and Solid fill, so GetFill returns the
        ' fill blend's second color.
        If Me.Enabled Then
            If Data.Authority.IsAuthorised(_AuthTask) Then
                _Locked = False
                TextColour = ForeColor
                TextColour2 = AuxForeColor
                DefaultFillType = FillType
            Else
                _Locked = True
                TextColour = ForeColor
                TextColour2 = AuxForeColor
            End If
        Else
            TextColour = _DisabledTextCol
            TextColour2 = _DisabledTextCol
            DefaultFillType = eFillType.Solid
        End If

        ' The ring blend is derived from the surround color on each paint; EdgeFillBlend is not
        ' used for it.
        ColorSrnd = SetEdgeBlend(SurroundColor)

        ' The float result of sn(3) plus the measured height is rounded by CInt.
        If AuxText <> "" Then AuxTextHeight = CInt(sn(3) + e.Graphics.MeasureString(AuxText, AuxFont).Height)
        ' Grows only while height equals width; after the change they differ, so the repaint
        ' caused by the resize does not grow it again. The new height is width + 2*sn(3) +
        ' measured text height, because AuxTextHeight already includes one sn(3).
        If AuxText <> "" And Me.Height = Me.Width Then
            Me.Height = Me.Height + sn(3) + AuxTextHeight
        End If

        ' Full control area minus Padding, used for AuxText placement.
        ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        If BorderWidth > 0 Then
            ' Both squares take their height from Size.Width, so the circle's diameter follows the
            ' width and any extra height lies below it. At width 90 with EdgeWidth 4, before
            ' Padding, the outer square is 89x89 and the inner one is 81x81 at (4,4).
            ButtonArea_Outer = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Width - 1), Padding)
            ButtonArea_Inner = AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, Size.Width - 1 - _EdgeWidth * 2, Size.Width - 1 - _EdgeWidth * 2), Padding)
        Else
            ' Without a ring, the disc takes the whole width square.
            ButtonArea_Outer = Nothing
            ButtonArea_Inner = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Width - 1), Padding)
        End If

        Dim ButtonPen As Pen
        Dim pth As Drawing2D.GraphicsPath

        'Draw Background
        If BorderWidth > 0 Then
            ' The whole outer ellipse is filled with the ring blend in the FillTypeLinear
            ' direction. The disc drawn next covers its center, leaving only the ring visible.
            pth = GetPath_Border()
            Using lngrBrush As New Drawing2D.LinearGradientBrush(ButtonArea_Outer, Color.White, Color.White, FillTypeLinear)
                Dim lngrCBlend As New Drawing2D.ColorBlend
                lngrCBlend.Colors = ColorSrnd.iColor
                lngrCBlend.Positions = ColorSrnd.iPoint
                lngrBrush.InterpolationColors = lngrCBlend
                e.Graphics.FillPath(lngrBrush, pth)
            End Using
            pth.Dispose()
        End If
        pth = Nothing

        'Draw Path
        pth = GetPath_Inner()
        'Draw Background
        If BackgroundImage Is Nothing Then
            ' With a BackgroundImage, the disc fill is skipped entirely, but the ring and outline
            ' are still drawn.
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using bru As New SolidBrush(GetFill)
                        e.Graphics.FillPath(bru, pth)
                    End Using
                ' The blend radiates from CenterPoint. With GDI+ path gradients, blend position 0
                ' lies on the ellipse edge and 1 at the center.
                Case eFillType.GradientPath
                    Using pgbr As New Drawing2D.PathGradientBrush(pth)
                        Dim fillblend As New Drawing2D.ColorBlend
                        fillblend.Colors = GetFillBlend.iColor
                        fillblend.Positions = GetFillBlend.iPoint
                        pgbr.FocusScales = FocalPoints.FocusScales
                        ' Scaled by the full control size, not the disc. Fractions (0.5,0.5) on a
                        ' 90x90 control give (45,45).
                        pgbr.CenterPoint = New PointF(Width * FocalPoints.CenterPoint().X, Height * FocalPoints.CenterPoint().Y)
                        pgbr.InterpolationColors = fillblend
                        e.Graphics.FillPath(pgbr, pth)
                    End Using
                Case eFillType.GradientLinear
                    ' Linear fill across the disc's square in the FillTypeLinear direction. The
                    ' default blend runs from white at the top to gray at the bottom.
                    Using lngrBrush As New Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.Black, Color.Black, FillTypeLinear)
                        Dim fillblend As New Drawing2D.ColorBlend
                        fillblend.Colors = GetFillBlend.iColor
                        fillblend.Positions = GetFillBlend.iPoint
                        lngrBrush.InterpolationColors = fillblend
                        e.Graphics.FillPath(lngrBrush, pth)
                    End Using
            End Select
        End If

        'Draw Border
        Using lngrBrush As New Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
            Dim lngrCBlend As New Drawing2D.ColorBlend
            lngrCBlend.Colors = _BorderFillBlend.iColor
            lngrCBlend.Positions = BorderFillBlend.iPoint
            lngrBrush.InterpolationColors = lngrCBlend
            ' One-pixel pen taking its colors from the border blend. Inset alignment keeps the
            ' stroke inside the disc edge so the ring is not overdrawn.
            ButtonPen = New Pen(lngrBrush, 1)
            ButtonPen.Alignment = Drawing2D.PenAlignment.Inset
        End Using
        'Draw border
        e.Graphics.DrawPath(ButtonPen, pth)
        ' The pen and path are created on every paint and disposed here.
        ButtonPen.Dispose()
        pth.Dispose()

        'Draw image and Text
        SetImageAndText(e.Graphics)
        ' Imagept was just computed by SetImageAndText.
        If Image IsNot Nothing Then
            If Enabled Then
                ' BackgroundImageLayout is used here as the switch for Image. Stretch draws it
                ' over the control inset by BorderWidth, clipped to the disc's bounding rectangle.
                ' Save and Restore stop the clip from affecting the captions.
                If BackgroundImageLayout = ImageLayout.Stretch Then
                    Dim state As Drawing2D.GraphicsState = e.Graphics.Save()
                    e.Graphics.SetClip(ButtonArea_Inner)
                    e.Graphics.DrawImage(Image, _BorderWidth, _BorderWidth, Width - (_BorderWidth * 2), Height - (_BorderWidth * 2))
                    e.Graphics.Restore(state)
                Else
                    e.Graphics.DrawImage(Image, Imagept.X, Imagept.Y, ImageSize.Width, ImageSize.Height)
                End If
            Else
                ' A disabled image is drawn grayed at its natural size, at the same computed
                ' point.
                ControlPaint.DrawImageDisabled(e.Graphics, Image, CInt(Imagept.X), CInt(Imagept.Y), BackColor)
            End If
        End If

        '' ''Direation handled in side directional Buttons updation
        Select Case ArrowDir
            ' The direction letter replaces the stored caption; with None, the caption is left as
            ' set.
            Case eArrow_Dir.Up
                _Text = "U"
            Case eArrow_Dir.Down
                _Text = "D"
            Case eArrow_Dir.Left
                _Text = "L"
            Case eArrow_Dir.Right
                _Text = "R"
        End Select

        If Text <> "" Or AuxText <> "" Then
            ' A new SolidBrush is created for each caption drawn.
            If Text <> "" Then e.Graphics.DrawString(Text, Font, New SolidBrush(TextColour), TextArea, GetStringFormat(TextAlign))
            If AuxText <> "" Then e.Graphics.DrawString(AuxText, _AuxFont, New SolidBrush(TextColour2), TextArea2, GetStringFormat(AuxTextAlign))
        End If
    End Sub
    ''' <summary>
    ''' Darkens the surround color by 114 and by 14 on each channel, clamped at 0, producing an
    ''' opaque three-stop blend. White gives (141,141,141) and (241,241,241); (100,150,200) gives
    ''' (0,36,86) and (86,136,186). The parameter hides the SurroundColor property inside this
    ''' function.
    ''' </summary>
    Public Function SetEdgeBlend(ByVal SurroundColor As Color) As DaltaraControlClass

        Dim EdgeColor(1) As Color
        Dim EdgeItem(1) As Integer

        ' Lower bound for each darkened channel, so a channel value below 114 or 14 becomes 0
        ' instead of a negative value that Color.FromArgb would reject.
        Dim tmpE As Integer = 0

        EdgeItem(0) = 114
        EdgeItem(1) = 14

        Dim tmp0 As Integer
        Dim tmp1 As Integer
        Dim tmp2 As Integer

        For i As Integer = 0 To 1
            If SurroundColor.R - EdgeItem(i) < tmpE Then
                tmp0 = tmpE
            Else
                tmp0 = SurroundColor.R - EdgeItem(i)
            End If

            If SurroundColor.G - EdgeItem(i) < tmpE Then
                tmp1 = tmpE
            Else
                tmp1 = SurroundColor.G - EdgeItem(i)
            End If

            If SurroundColor.B - EdgeItem(i) < tmpE Then
                tmp2 = tmpE
            Else
                tmp2 = SurroundColor.B - EdgeItem(i)
            End If

            EdgeColor(i) = Color.FromArgb(tmp0, tmp1, tmp2)
        Next

        ' The darker color sits at position 0 and the lighter one from 0.5 to 1, so the ring
        ' shades from dark at its starting edge to light by the middle.
        SetEdgeBlend = New DaltaraControlClass(New Color() {EdgeColor(0), EdgeColor(1), EdgeColor(1)}, _
                                             New Single() {0.0!, 0.5!, 1.0!})

    End Function
    ''' <summary>
    ''' Get the path to fill the border
    ''' </summary>
    ''' <returns>Gets the path to fill the border</returns>
    ''' <remarks></remarks>
    Private Function GetPath_Border() As Drawing2D.GraphicsPath
        ' Returns a new path each call; the caller must dispose it, as OnPaint and the Using block
        ' in the double-click handler do.
        Dim bufferPath As New Drawing2D.GraphicsPath
        bufferPath.AddEllipse(ButtonArea_Outer)
        Return bufferPath
    End Function
    ''' <summary>
    ''' Get the path to fill the button
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPath_Inner() As Drawing2D.GraphicsPath
        ' Rebuilt from the current ButtonArea_Inner on each call; the caller must dispose the
        ' returned path.
        Dim bufferPath As New Drawing2D.GraphicsPath
        bufferPath.AddEllipse(ButtonArea_Inner)
        Return bufferPath
    End Function

#End Region

#Region "Image & Text"
    ''' <summary>
    ''' Set the control area for image and text and where the text and image should be drawn
    ''' </summary>
    ''' <param name="g"></param>
    ''' <remarks></remarks>
    Private Sub SetImageAndText(ByVal g As Graphics)
        PressedOffset = 0
        ' In Button_MouseDown, Refresh runs before MouseDrawState becomes Down, so that repaint
        ' shows the click colors through _HLState but no caption shift. Later paints while pressed
        ' apply the 1-pixel shift.
        If MouseDrawState = eMouseDrawState.Down Then PressedOffset = 1
        ImageSizeUse = ImageSize

        ' Only the caption area is shifted when pressed; the image point is not.
        TextArea = AdjustRect(ButtonArea_Inner, _TextMargin)
        ImageArea = ButtonArea_Inner

        TextArea.Y += PressedOffset
        ' ImageLocation returns a point relative to the disc's square, so the disc's offset is
        ' added afterwards.
        Imagept = ImageLocation(GetStringFormat(ImageAlign), _
            ButtonArea_Inner.Size, ImageSizeUse)
        Imagept.X += ButtonArea_Inner.X
        Imagept.Y += ButtonArea_Inner.Y

        ' Passes a top padding of ButtonArea.Height minus AuxTextHeight. If AdjustRect insets by
        ' padding, a band AuxTextHeight tall remains at the bottom.
        TextArea2 = AdjustRect(ButtonArea, New Padding(0, CInt(ButtonArea.Height - AuxTextHeight), 0, 0))
    End Sub

    ''' <summary>
    ''' Get the image point location to draw the image in the button
    ''' </summary>
    ''' <param name="sf"></param>
    ''' <param name="Area"></param>
    ''' <param name="ImageArea"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ImageLocation(ByVal sf As StringFormat, _
                                 ByVal Area As SizeF, _
                                 ByVal ImageArea As SizeF) As PointF
        ' Near and Far keep a 2-pixel margin; Center splits the spare space. An 81x81 area with a
        ' 16x16 image gives (32.5,32.5) when centered and (63,63) at Far. Because StringAlignment
        ' has only these three values, both coordinates are always set.
        Dim ImagePoint As PointF

        Select Case sf.Alignment
            Case StringAlignment.Center
                ImagePoint.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                ImagePoint.X = 2
            Case StringAlignment.Far
                ImagePoint.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                ImagePoint.Y = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                ImagePoint.Y = 2
            Case StringAlignment.Far
                ImagePoint.Y = Area.Height - ImageArea.Height - 2
        End Select

        Return ImagePoint

    End Function

#End Region

#Region "Subs + fu"
    ''' <summary>
    ''' Update the dim color and dim blend(s)
    ''' </summary>
    Private Sub UpdateDimBlends()
        'Set Click button fill colors, solid and blend
        _ClickColorBlend = CType(_ColorFillBlend.iColor.Clone, Color())

        'Make the disabled blend
        _DisabledBlend = New DaltaraControlClass(CType(_ColorFillBlend.iColor.Clone, Color()), CType(_ColorFillBlend.iPoint.Clone, Single()))
        Dim tmpcolor As Color

        ' Each copied color is replaced with its grayed version at the same position. The loop
        ' requires iPoint to have at least as many entries as iColor.
        For i As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            tmpcolor = _ColorFillBlend.iColor(i)
            _DisabledBlend.iColor(i) = GrayTheColor(tmpcolor)
            _DisabledBlend.iPoint(i) = _ColorFillBlend.iPoint(i)
        Next

    End Sub

    ''' <summary>
    '''  Update the dim color and dim blend(s)
    ''' </summary>
    Private Sub UpdateDimColors()
        'Make the disabled blend
        _DisabledSolid = GrayTheColor(_ColorFillSolid)

    End Sub

    ''' <summary>
    ''' Enabled: pressed or highlighted returns the click blend, otherwise the normal blend.
    ''' Disabled returns _DisabledBlend, which is built only by UpdateDimBlends.
    ''' </summary>
    Private Function GetFillBlend() As DaltaraControlClass
        If Enabled Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLick
            Else
                Return _ColorFillBlend
            End If
        Else
            Return _DisabledBlend
        End If
    End Function

    ''' <summary>
    ''' Same choice for the solid fill. When disabled it returns the fill blend's second color,
    ''' (180,183,185) by default, rather than _DisabledSolid.
    ''' </summary>
    Private Function GetFill() As Color
        If Enabled Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState Then
                Return _HLColorCLickSolid
            Else
                Return _ColorFillSolid
            End If
        Else
            Return _ColorFillBlend.iColor(1)
        End If
    End Function


    Private Function GetBorderFillBlend() As DaltaraControlClass
        Return _BorderFillBlend
    End Function
    Private Sub Button_MouseDoubleClick(ByVal sender As but_ArrowButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        ' And binds tighter than Or: the handler exits if Locked is set, or if CanLock is set and
        ' the session user is locked. Both operands are evaluated either way.
        If Locked Or CanLock And Common.ActiveSession.User.IsLocked Then Exit Sub

        Common.ActiveSession.SetNextLogoff(0)

        If Not Locked Then
            RaiseEvent ButDoubleCLick(Me, e)
            Using hitPath As Drawing2D.GraphicsPath = GetPath_Border()
                ' The hit test uses the ring ellipse. Double-clicks in the transparent corners are
                ' also sent to the parent as WM_LBUTTONDBLCLK with zero wParam and lParam, so the
                ' parent gets no position or key state.
                If Not hitPath.IsVisible(e.X, e.Y) Then SendMessage(Me.Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
            End Using
        End If
    End Sub

    Private Sub Button_MouseDown(ByVal sender As but_ArrowButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Locked Or CanLock And Common.ActiveSession.User.IsLocked Then Exit Sub

        Common.ActiveSession.SetNextLogoff(0)

        ' In help mode the press is ignored entirely; the following release opens the help dialog.
        If Help_ButMode = True Then
            Exit Sub
        End If

        ButPressed = True
        DoublePressed = False

        If Not Locked Then
            ' The second press of a double-click only sets DoublePressed and returns, without
            ' highlighting or raising ButCLick; the double-click handler covers it.
            If e.Clicks() = 2 Then
                DoublePressed = True
                Exit Sub
            End If

        End If

        _HLState = True
        Invalidate(Rectangle.Round(ButtonArea_Inner))
        ' Refresh paints synchronously, so the pressed look is on screen before ButCLick handlers
        ' run, even if they block.
        Refresh()
        MouseDrawState = eMouseDrawState.Down
        RaiseEvent ButCLick(Me, e)
    End Sub

    Private Sub Button_MouseUp(ByVal sender As but_ArrowButton, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Locked Or CanLock And Common.ActiveSession.User.IsLocked Then Exit Sub

        If Help_ButMode Then
            MouseDrawState = eMouseDrawState.Up
            ' Stops the flashing of the shared ActiveHelpBut_New and leaves help mode before the
            ' modal dialog opens. The dialog loads the entry for _HelpIndex and is disposed after
            ' it closes.
            ActiveHelpBut_New.Flashrate = 0.0!
            ActiveHelpBut_New.HLState = False

            Help_ButMode = False
            Dim h As New frmHelp
            h.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
            h.ShowDialog()
            h.Dispose()
            h = Nothing
            Exit Sub
        End If

        ' The event fires before the state returns to Up. _HLState is not cleared here, so the
        ' highlight remains until HLState or a timer changes it.
        RaiseEvent ButMouseUp(Me, e)
        ButPressed = False

        MouseDrawState = eMouseDrawState.Up
    End Sub
#End Region

#Region "im on debt - remove"
    Sub BackBut(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Sub RefreshButtons()


    End Sub

    Public Sub Show_Connect(ByVal reconnect As Boolean)


    End Sub

    Public Sub Show_ConnectMsg(ByVal msg As String, Optional ByVal withTimer As Boolean = False)

    End Sub

    Public Sub Show_Locked(ByVal status As Boolean)

    End Sub

    Sub UserBut(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

#End Region

#Region "Public Enums"

    ''' <summary>
    ''' None leaves Text as set; every other value makes OnPaint replace Text with a direction
    ''' letter.
    ''' </summary>
    Public Enum eArrow_Dir
        None
        Up
        Down
        Right
        Left
    End Enum

    ''' <summary>
    ''' Selects the disc-fill branch in OnPaint; a disabled control always uses Solid.
    ''' </summary>
    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    ''' <summary>
    ''' In this file only None, Down and Up are assigned. Down drives PressedOffset and, together
    ''' with _HLState, the choice of click colors.
    ''' </summary>
    Public Enum eMouseDrawState
        None
        Down
        Up
        Selected
        UnSelected
        Help
    End Enum

    Public Enum eShape
        Ellipse
    End Enum
#End Region

End Class
