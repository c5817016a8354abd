' Draws a custom owner-painted button, either a circle sized to the control's width or a rounded
' rectangle, with a gradient border ring, a solid or gradient face, a one-pixel outline, an
' optional image, main text and a caption strip along the bottom. The appearance properties mostly
' just store a value and call Invalidate. OnPaint rebuilds all layout rectangles on every paint,
' and GetFillBlend and GetFill pick face colors from Enabled, MouseDrawState and _HLState. The
' mouse handlers set _HLState and MouseDrawState and raise the But events. Timer1 clears the
' pressed highlight after release, and Timer repeats ButCLick while the button is held with
' AutoScroll on; AsHelpButton switches the handlers to a separate help behaviour.
Imports System.ComponentModel
Imports Interfaces_VB

<Serializable()> _
Public Class but_IndentedRound
    Implements System.ICloneable
    Implements Interfaces_VB.iKBText

    ''' <summary>
    ''' Set True by an unlocked mouse down whose Clicks count is 2, and reset to False by every
    ''' other unlocked, non-help mouse down.
    ''' </summary>
    Public DoublePressed As Boolean
    '#Region " Member Variables (Instance) "
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    'Needed for offset logic 
    Private PressedOffset As Integer = 0
    ''' <summary>
    ''' Top-left corner of the unstretched image, computed by SetImageAndText relative to
    ''' ButtonArea_Inner and then shifted by its origin.
    ''' </summary>
    Private Imagept As PointF

    'this button inner rectangle after padding
    Private ButtonArea As RectangleF
    ''' <summary>
    ''' Bounds of the border ring; set to Nothing (an empty rectangle) when BorderWidth is 0, which
    ''' makes OnPaint skip the ring.
    ''' </summary>
    Private ButtonArea_Outer As RectangleF
    ''' <summary>
    ''' Face area, inset by EdgeWidth on each side when there is a ring; it bounds the face brushes,
    ''' the round face ellipse, the image and the main text.
    ''' </summary>
    Private ButtonArea_Inner As RectangleF
    Private ImageArea As RectangleF
    Private TextArea As RectangleF
    ''' <summary>
    ''' Caption area for AuxText, cut from ButtonArea rather than the face, so the caption can sit
    ''' below the circle of a round button.
    ''' </summary>
    Private TextArea2 As RectangleF
    ''' <summary>
    ''' Measured only while AuxText is not empty, so after the caption is cleared it keeps its last
    ''' measured value.
    ''' </summary>
    Private AuxTextHeight As Integer = 0
    Private ImageSizeUse As Size
    Private LineOffset As Single = 0

    Private _ClickColorBlend() As Color

    ''' <summary>
    ''' Grayed copy of ColorFillBlend, returned by GetFillBlend when the control is disabled; it is
    ''' built only by UpdateDimBlends, so it stays Nothing until the BorderFillBlend, ColorFillBlend
    ''' or DisBorderFillBlend setter has run.
    ''' </summary>
    Private _DisabledBlend As DaltaraControlClass

    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color

    ''' <summary>
    ''' The fill mode OnPaint actually uses: the FillType setter writes it, and every paint
    ''' overwrites it with FillType when enabled or Solid when disabled.
    ''' </summary>
    Private DefaultFillType As eFillType

    Private StartTime As DateTime = Nothing
    Private rectImage As Rectangle

    Private _autoScroll As Boolean = False
    Private fnt() As Font
    Private fcolor() As Color
    Private CurrentFont As Font

    ''' <summary>
    ''' True between an unlocked, non-help press and its release.
    ''' </summary>
    Private ButPressed As Boolean
    '#End Region

    '#Region " Events "
    Public AsHelpButton As Boolean = False
    ''' <summary>
    ''' Extra height added below a round button when OnPaint grows the control to make room for the
    ''' AuxText caption.
    ''' </summary>
    Public TextSpaceUnderButton As Integer = SysTools.sn(2)

    ''' <summary>
    ''' ButCLick fires on mouse down rather than on release, again on every Timer tick while
    ''' AutoScroll repeats, and from ProcessMnemonic; the last two pass Nothing as e.
    ''' </summary>
    Public Event ButCLick(ByVal sender As but_IndentedRound, ByVal e As MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As but_IndentedRound, ByVal e As MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As but_IndentedRound, ByVal e As MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As but_IndentedRound, ByVal e As MouseEventArgs)
    Public Event ShowHelp(ByVal sender As but_IndentedRound, ByVal e As HelpEventArgs)

    '#Region " Windows Message Ids "
    Const WM_LBUTTONDBLCLK As Integer = &H203 'Left mousebutton  down + dblckick 
    Const WM_LBUTTONDOWN As Integer = &H201 'Left mousebutton  down 
    Const WM_LBUTTONUP As Integer = &H202 'Left mousebutton  up 
    Const WM_MBUTTONDBLCLK As Integer = &H209 'Middle mousebutton  down + dblckick 
    Const WM_MBUTTONDOWN As Integer = &H207 'Middle mousebutton  down 
    Const WM_MBUTTONUP As Integer = &H208 'Middle mousebutton  up 
    Const WM_MOUSEMOVE As Integer = &H200  'Mouse move 
    Const WM_RBUTTONDBLCLK As Integer = &H206 'Right mousebutton  down + dblckick 
    Const WM_RBUTTONDOWN As Integer = &H204 'Right mousebutton  down 
    Const WM_RBUTTONUP As Integer = &H205 'Right mousebutton  up 
    '#End Region

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone is a shallow copy, so the clone shares the fonts, blends, image and
        ' ImageList objects with the original.
        Return Me.MemberwiseClone
    End Function

    '#Region " Constructor "
    Public Sub New()
        ' This call is required by the Windows Form Designer
        InitializeComponent()

        ' UserPaint with AllPaintingInWmPaint leaves all drawing to OnPaint, DoubleBuffer keeps
        ' the many Refresh calls from flickering, ResizeRedraw repaints on every resize, and
        ' SupportsTransparentBackColor is required before BackColor can be set to Transparent.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)

        Me.Size = New System.Drawing.Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = New Font("Arial", 10, FontStyle.Bold)
        ' Timer1 is the one-shot delay that clears the pressed highlight after release, so the
        ' pressed look lasts about 200 ms.
        Me.Timer1.Interval = 200
        Me.Timer1.Enabled = False

    End Sub
    '#End Region

    Public Enum eStyle
        ''' <summary>
        ''' Round draws ellipses from the control's width alone; Normal draws rounded rectangles
        ''' shaped by Corners.
        ''' </summary>
        Round = 0
        Normal = 1
    End Enum

    Public Enum eMouseDrawState
        None = 0
        Down = 1
        Up = 2
        Selected = 3
        UnSelected = 4
        Help = 5
    End Enum

    Private _Style As eStyle = eStyle.Round

    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As eStyle)
            ' Unlike most setters, this one does not invalidate, so a new style appears only on
            ' the next paint.
            _Style = value
        End Set
    End Property


    <Description("Get or Set the radus of the Corners"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Corners is read only by the Normal style, through GetRoundedRectPath.
    ''' </summary>
    Private _Corners As CornersProperty = New CornersProperty(6)

    Private _HLState As Boolean = False

    ''' <summary>
    ''' While True, GetFillBlend and GetFill return the click colors, so the face looks pressed even
    ''' without a mouse press.
    ''' </summary>
    Public Property HLState() As Boolean
        Get
            Return Me._HLState
        End Get
        Set(ByVal Value As Boolean)
            Me._HLState = Value
            ' Resetting MouseDrawState to None also removes the one-pixel text shift of the
            ' pressed state on the next paint.
            MouseDrawState = eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property

    Private _HL_EdgeState As Boolean = False
    ''' <summary>
    ''' While True, the border ring is filled with HL_EdgeColorBlend instead of the blend
    ''' SetEdgeBlend builds from SurroundColor; it shows only when BorderWidth is above 0.
    ''' </summary>
    Public Property HL_EdgeState() As Boolean
        Get
            Return Me._HL_EdgeState
        End Get
        Set(ByVal Value As Boolean)
            Me._HL_EdgeState = Value
            MouseDrawState = eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property

    Private _HL_EdgeColorBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {System.Drawing.Color.DarkOrange, _
                            System.Drawing.Color.Orange, _
                            System.Drawing.Color.Gold}, New Single() {0.0!, 0.5!, 1.0!})

    Public Property HL_EdgeColorBlend() As DaltaraControlClass
        Get
            Return Me._HL_EdgeColorBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            ' No Invalidate here, so a new edge highlight blend appears on the next paint.
            Me._HL_EdgeColorBlend = Value

        End Set
    End Property

    Private _Flashrate As Single = 0.0F
    ''' <summary>
    ''' 0 stops Timer2 and clears both highlights; any other value starts Timer2, in milliseconds
    ''' for normal buttons (250 gives 250 ms) and in seconds for help buttons (0.5 gives 500 ms).
    ''' </summary>
    Public Property Flashrate() As Single
        Get
            Return Me._Flashrate
        End Get
        Set(ByVal Value As Single)
            Me._Flashrate = Value

            If Me._Flashrate = 0.0 Then
                Me.Timer2.Enabled = False
                Me.HLState = False
                Me.HL_EdgeState = False
                ' Assigning the field back through the property reruns UpdateDimColors and
                ' invalidates.
                Me.ColorFillSolid = Me._ColorFillSolid
                Me.Invalidate()
                Exit Property
            End If


            ' A normal button turns its highlight on at once; a help button leaves HLState as it
            ' is.
            If AsHelpButton = False Then

                Me.HLState = True
                Me.Timer2.Enabled = True
                Me.Timer2.Interval = _Flashrate
            Else
                Me.Timer2.Enabled = True
                Me.Timer2.Interval = _Flashrate * 1000

            End If

        End Set
    End Property

    Private _Locked As Boolean = False
    ''' <summary>
    ''' While True, non-help presses, releases and double clicks do nothing and a mnemonic raises no
    ''' ButCLick; painting does not read it.
    ''' </summary>
    Public Property Locked() As Boolean
        Get
            Return Me._Locked
        End Get
        Set(ByVal Value As Boolean)
            Me._Locked = Value
            Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' Together with a positive ScrollPause, holding the button down makes Timer raise ButCLick
    ''' repeatedly until release.
    ''' </summary>
    Public Property AutoScroll() As Boolean
        Get
            Return Me._autoScroll
        End Get
        Set(ByVal Value As Boolean)
            Me._autoScroll = Value
            Me.Invalidate()
        End Set
    End Property

    Private _ScrollPause As Integer = 300
    ''' <summary>
    ''' Milliseconds before the first repeated ButCLick; 0 turns repeating off, both at mouse down
    ''' and inside Timer_Tick.
    ''' </summary>
    Public Property ScrollPause() As Integer
        Get
            Return Me._ScrollPause

        End Get
        Set(ByVal Value As Integer)
            Me._ScrollPause = Value

        End Set
    End Property

    Private _ScrollAccelRate As Integer = 30
    ''' <summary>
    ''' Milliseconds removed from the Timer interval after each repeat: with the defaults the
    ''' repeats come at 300, 270, 240, 210, 180, 150 and 120 ms, and then at a steady 100 ms.
    ''' </summary>
    Public Property ScrollAccelRate() As Integer
        Get
            Return Me._ScrollAccelRate

        End Get
        Set(ByVal Value As Integer)
            Me._ScrollAccelRate = Value

        End Set
    End Property

    Private _BorderWidth As Integer = SysTools.sn(1)

    ''' <summary>
    ''' OnPaint only tests this for being above 0 to decide whether a ring is drawn; the ring's
    ''' thickness comes from EdgeWidth.
    ''' </summary>
    Public Property BorderWidth() As Integer
        Get
            Return Me._BorderWidth

        End Get
        Set(ByVal Value As Integer)
            Me._BorderWidth = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gradient of the one-pixel inset outline drawn around the face; setting it also rebuilds the
    ''' gray blends.
    ''' </summary>
    Private _BorderFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.FromArgb(128, 129, 132), _
                                    Color.FromArgb(128, 129, 132)}, New Single() {0.0!, 1.0!})

    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return Me._BorderFillBlend

        End Get
        Set(ByVal Value As DaltaraControlClass)
            Me._BorderFillBlend = Value

            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property

    Private _EdgeWidth As Integer = SysTools.sn(3)
    ''' <summary>
    ''' Inset of ButtonArea_Inner from the outer edge, which is the visible thickness of the border
    ''' ring.
    ''' </summary>
    Public Property EdgeWidth() As Integer
        Get
            Return Me._EdgeWidth

        End Get
        Set(ByVal Value As Integer)
            Me._EdgeWidth = Value
            Me.Invalidate()
        End Set
    End Property

    Private _EdgeFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.FromArgb(141, 141, 141), _
                                    Color.FromArgb(241, 241, 241), _
                                    Color.FromArgb(241, 241, 241)}, New Single() {0.0!, 0.5!, 1.0!})

    Public Property EdgeFillBlend() As DaltaraControlClass
        Get
            Return Me._EdgeFillBlend

        End Get
        Set(ByVal Value As DaltaraControlClass)
            Me._EdgeFillBlend = Value
            Me.Invalidate()
        End Set
    End Property

    Private _SurroundColor As Color = Color.White
    ''' <summary>
    ''' Each paint turns this color into the ring gradient through SetEdgeBlend, unless HL_EdgeState
    ''' is on.
    ''' </summary>
    Public Property SurroundColor() As Color
        Get
            Return Me._SurroundColor

        End Get
        Set(ByVal Value As Color)
            Me._SurroundColor = Value
            Me.Invalidate()
        End Set
    End Property
    Public Enum eFillType
        Solid = 0
        GradientLinear = 1
        GradientPath = 2
    End Enum
    Private _FillType As eFillType = eFillType.GradientLinear
    Public Property FillType() As eFillType
        Get
            Return Me._FillType

        End Get
        Set(ByVal Value As eFillType)
            Me._FillType = Value
            ' Also copied to DefaultFillType, though OnPaint overwrites that on every paint.
            DefaultFillType = _FillType
            Me.Invalidate()
        End Set
    End Property
    Private _FillTypeLinear As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    ''' <summary>
    ''' Direction of the ring brush and of the linear face fill; the one-pixel outline always uses a
    ''' vertical gradient.
    ''' </summary>
    Public Property FillTypeLinear() As Drawing2D.LinearGradientMode
        Get
            Return Me._FillTypeLinear
        End Get
        Set(ByVal Value As Drawing2D.LinearGradientMode)
            Me._FillTypeLinear = Value
            Me.Invalidate()
        End Set
    End Property

    Private _ColorFillSolid As Color = SystemColors.Control
    ''' <summary>
    ''' Face color for the Solid fill when enabled and neither pressed nor highlighted; the setter
    ''' also recomputes _DisabledSolid.
    ''' </summary>
    Public Property ColorFillSolid() As Color
        Get
            Return Me._ColorFillSolid

        End Get
        Set(ByVal Value As Color)
            Me._ColorFillSolid = Value
            UpdateDimColors()

            Me.Invalidate()
        End Set
    End Property

    Private _ColorFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.FromArgb(255, 255, 255), _
                                    Color.FromArgb(180, 183, 185)}, New Single() {0.0!, 1.0!})
    ''' <summary>
    ''' Gradient for an idle, enabled face and the source of _DisabledBlend; its second color is
    ''' also the solid face color when disabled, so it needs at least two colors.
    ''' </summary>
    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return Me._ColorFillBlend

        End Get
        Set(ByVal Value As DaltaraControlClass)
            Me._ColorFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Private _HLColorCLick As DaltaraControlClass = New DaltaraControlClass(New Color() {System.Drawing.Color.Black, _
                                    System.Drawing.Color.DarkBlue, _
                                    System.Drawing.Color.RoyalBlue}, New Single() {0.0!, 0.5!, 1.0!})
    ''' <summary>
    ''' Face gradient while the button is pressed or HLState is on.
    ''' </summary>
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return Me._HLColorCLick

        End Get
        Set(ByVal Value As DaltaraControlClass)
            Me._HLColorCLick = Value


        End Set
    End Property

    Private _HLColorCLickSolid As Color = SystemColors.Control
    ''' <summary>
    ''' Solid face color while the button is pressed or HLState is on.
    ''' </summary>
    Public Property HLColorClickSolid() As Color
        Get
            Return Me._HLColorCLickSolid

        End Get
        Set(ByVal Value As Color)
            Me._HLColorCLickSolid = Value

        End Set
    End Property

    Private _Text As String = ""
    ''' <summary>
    ''' Stored in its own field rather than the base Text; ProcessMnemonic also reads this value.
    ''' </summary>
    Public Overrides Property Text() As String Implements Interfaces_VB.iKBText.Text
        Get
            Return Me._Text

        End Get
        Set(ByVal Value As String)
            Me._Text = Value
            Me.Invalidate()
        End Set
    End Property

    Private _AuxText As String = ""
    ''' <summary>
    ''' Drawn in TextArea2 along the bottom of ButtonArea; with the Round style and a square
    ''' control, the next paint makes the control taller to fit it.
    ''' </summary>
    Public Property AuxText() As String
        Get
            Return Me._AuxText

        End Get
        Set(ByVal Value As String)
            Me._AuxText = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxFont As Font = New Font("Arial Narrow", SysTools.sn(8), FontStyle.Regular)
    Public Property AuxFont() As Font
        Get
            Return Me._AuxFont

        End Get
        Set(ByVal Value As Font)
            Me._AuxFont = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxForeColor As Color = Color.DarkGray
    Public Property AuxForeColor() As Color
        Get
            Return Me._AuxForeColor

        End Get
        Set(ByVal Value As Color)
            Me._AuxForeColor = Value
            Me.Invalidate()
        End Set
    End Property

    Private _DisabledAuxTextCol As Color = System.Drawing.Color.Gray
    Public Property DisabledAuxTextCol() As Color
        Get
            Return Me._DisabledAuxTextCol
        End Get
        Set(ByVal Value As Color)
            Me._DisabledAuxTextCol = Value

            Me.Invalidate()
        End Set
    End Property

    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return Me._AuxTextAlign

        End Get
        Set(ByVal Value As ContentAlignment)
            Me._AuxTextAlign = Value
            Me.Invalidate()
        End Set
    End Property

    Private _AuxTextMargin As New Padding(2)
    Public Property AuxTextMargin() As Padding

        Get
            Return Me._AuxTextMargin

        End Get
        Set(ByVal Value As Padding)
            Me._AuxTextMargin = Value
            Me.Invalidate()
        End Set
    End Property

    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Public Property TextSmoothingMode() As Drawing.Text.TextRenderingHint
        Get
            Return Me._TextSmoothingMode
        End Get
        Set(ByVal Value As Drawing.Text.TextRenderingHint)
            Me._TextSmoothingMode = Value
            Me.Invalidate()
        End Set
    End Property

    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    ''' <summary>
    ''' Turned into a StringFormat by GetStringFormat when the text is drawn.
    ''' </summary>
    Public Property TextAlign() As System.Drawing.ContentAlignment

        Get
            Return Me._TextAlign

        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            Me._TextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    Private _TextMargin As Padding = New Padding(2)
    ''' <summary>
    ''' Shrinks ButtonArea_Inner into TextArea, the box the main text is drawn in.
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

    Private _HelpIndex As String
    Public Property HelpIndex() As String
        Get
            Return Me._HelpIndex

        End Get
        Set(ByVal Value As String)
            Me._HelpIndex = Value

        End Set
    End Property


    Private _CanLock As Boolean = True 'default value
    <Description("Allows the button to be locked when System_lock =true"), Category("Appearance Button")> _
    Public Property CanLock() As Boolean
        Get
            Return Me._CanLock
        End Get
        Set(ByVal Value As Boolean)
            Me._CanLock = Value

        End Set
    End Property

    Private _DisBorderFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0!, 1.0!})
    <Description("The ColorBlend used to draw the border when disabled")> _
    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return Me._DisBorderFillBlend

        End Get
        Set(ByVal Value As DaltaraControlClass)
            Me._DisBorderFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property

    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    <Description("Get or Set the color of the disabled button Text")> _
    Public Property DisabledTextCol() As Color
        Get
            Return Me._DisabledTextCol

        End Get
        Set(ByVal Value As Color)
            Me._DisabledTextCol = Value
            Me.Invalidate()
        End Set
    End Property


    Private _Image As Image = Nothing
    ''' <summary>
    ''' Drawn at Imagept in ImageSize, or scaled to fit the face when BackgroundImageLayout is
    ''' Stretch.
    ''' </summary>
    Public Property Image() As Image
        Get
            Return Me._Image

        End Get
        Set(ByVal Value As Image)
            Me._Image = Value
            Me.Invalidate()
        End Set
    End Property
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter


    Public Property ImageAlign() As ContentAlignment
        Get
            Return Me._ImageAlign

        End Get
        Set(ByVal Value As ContentAlignment)
            Me._ImageAlign = Value
            Me.Invalidate()
        End Set
    End Property
    Private _ImageSize As Size = New Size(16, 16)

    Public Property ImageSize() As Size
        Get
            Return Me._ImageSize

        End Get
        Set(ByVal Value As Size)
            Me._ImageSize = Value
            Me.Invalidate()
        End Set
    End Property
    Private _ImagePosition As PointF = New PointF(-1, -1)

    Public Property ImagePosition() As Drawing.PointF
        Get
            Return Me._ImagePosition

        End Get
        Set(ByVal Value As Drawing.PointF)
            Me._ImagePosition = Value
            Me.Invalidate()
        End Set
    End Property
    Private _Imagelist As New ImageList
    ''' <summary>
    ''' Starts as an empty list, so ImageIndex ignores every value until images are added.
    ''' </summary>
    Public Property Imagelist() As ImageList
        Get
            Return Me._Imagelist

        End Get
        Set(ByVal Value As ImageList)
            Me._Imagelist = Value
            Invalidate()
        End Set
    End Property
    Private _ImageIndex As Integer
    ''' <summary>
    ''' A value outside 0 to Count-1, or any value while the list is empty, is silently ignored and
    ''' leaves both the index and Image unchanged.
    ''' </summary>
    Public Property ImageIndex() As Integer
        Get
            Return Me._ImageIndex

        End Get
        Set(ByVal Value As Integer)
            If (Me.Imagelist.Images.Count > 0) Then
                If ((Value >= 0) And (Value < Me.Imagelist.Images.Count)) Then
                    Me._ImageIndex = Value
                    Me.Image = Me.Imagelist.Images(Value)
                    Me.Invalidate()
                End If
            End If
        End Set
    End Property

    Private _FocalPoints As cFocalPoints = New cFocalPoints(0.5, 0.5, 0, 0)
    ''' <summary>
    ''' Used only by the GradientPath fill: CenterPoint is a fraction of the control size, so (0.5,
    ''' 0.5) on a 90x25 control puts the center at (45, 12.5).
    ''' </summary>
    Public Property FocalPoints() As cFocalPoints
        Get
            Return Me._FocalPoints

        End Get
        Set(ByVal Value As cFocalPoints)
            Me._FocalPoints = Value
            Me.Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Order matters: layout rectangles first, then ring, face, outline, image and text, each drawn
    ''' over the last.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim ButtonArea_Inner_Gp As Drawing2D.GraphicsPath
        Dim PenUse As Pen
        Dim TextColUse As Color
        Dim AuxTextColUse As Color
        Dim BorderBlend As DaltaraControlClass

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        ' Forced on every paint, so a BackColor set from outside never lasts.
        Me.BackColor = Color.Transparent
        LineOffset = 0
        If Me.Enabled = True Then
            TextColUse = Me.ForeColor
            AuxTextColUse = Me.AuxForeColor
            Me.DefaultFillType = Me.FillType
        Else
            TextColUse = Me._DisabledTextCol
            AuxTextColUse = Me._DisabledAuxTextCol

            ' Disabled painting switches to a solid fill; enabled painting takes FillType again.
            Me.DefaultFillType = eFillType.Solid
        End If
        ' Built on every paint, so a change of SurroundColor shows on the next repaint.
        BorderBlend = SetEdgeBlend(Me.SurroundColor)
        If Me.Style = eStyle.Round Then
            ' MeasureString returns a Single, which is converted to the Integer field.
            If Me.AuxText <> "" Then AuxTextHeight = e.Graphics.MeasureString(Me.AuxText, Me.AuxFont).Height
            ' After the growth Height no longer equals Width, so the caption space is added only
            ' once.
            If Me.AuxText <> "" And Me.Height = Me.Width Then
                'only do this when a setup with a bottom cation
                ' The added height is the measured caption height plus TextSpaceUnderButton.
                Me.Height = Me.Height + AuxTextHeight + TextSpaceUnderButton

            End If

            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
            If BorderWidth > 0 Then
                ' Both dimensions use Width, so the ring is a circle: a 48-wide control gives a
                ' 47x47 outer square, and with EdgeWidth 3 the face starts at (3,3) and is 41x41,
                ' before AdjustRect applies Padding.
                ButtonArea_Outer = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
                ButtonArea_Inner = AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, Me.Size.Width - 1 - _EdgeWidth * 2, Me.Size.Width - 1 - _EdgeWidth * 2), Me.Padding)
            Else
                ' Nothing gives an empty RectangleF, which the IsEmpty test below uses to skip the
                ' ring.
                ButtonArea_Outer = Nothing
                ButtonArea_Inner = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
            End If

        ElseIf Me.Style = eStyle.Normal Then
            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)

            If BorderWidth > 0 Then
                ' The Normal style uses the full height, so the ring and face follow the control's
                ' shape.
                ButtonArea_Outer = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
                ButtonArea_Inner = AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, Me.Size.Width - 1 - _EdgeWidth * 2, Me.Size.Height - 1 - _EdgeWidth * 2), Me.Padding)
            Else
                ButtonArea_Outer = Nothing
                ButtonArea_Inner = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
            End If

        End If

        'Paint border
        If Not ButtonArea_Outer.IsEmpty Then
            ' Round buttons fill the outer ellipse; Normal buttons fill the rounded rectangle of
            ' ButtonArea, which the face painted next then covers in the middle.
            If Me.Style = eStyle.Round Then
                ButtonArea_Inner_Gp = Me.GetPath_Border

            Else
                ButtonArea_Inner_Gp = GetRoundedRectPath(ButtonArea, Corners, True)
            End If
            ' The two White colors are replaced by InterpolationColors, whose positions must start
            ' at 0 and end at 1 with one position per color.
            Using Brushtoupe = New Drawing2D.LinearGradientBrush(Me.ButtonArea_Outer, Color.White, Color.White, Me.FillTypeLinear)

                'Define gradientbrush
                Dim ColBlend As New Drawing2D.ColorBlend
                If HL_EdgeState = False Then
                    ColBlend.Colors = BorderBlend.iColor
                    ColBlend.Positions = BorderBlend.iPoint
                Else
                    ColBlend.Colors = Me._HL_EdgeColorBlend.iColor
                    ColBlend.Positions = Me._HL_EdgeColorBlend.iPoint

                End If
                Brushtoupe.InterpolationColors = ColBlend
                ' The whole path is filled and the face drawn after it covers the middle, so only
                ' a band of EdgeWidth stays visible, unless a BackgroundImage suppresses the face
                ' fill.
                e.Graphics.FillPath(Brushtoupe, ButtonArea_Inner_Gp)

            End Using


        End If
        ButtonArea_Inner_Gp = Nothing

        If Me.Style = eStyle.Round Then
            ButtonArea_Inner_Gp = Me.GetPath_Inner
        Else
            ButtonArea_Inner_Gp = GetRoundedRectPath(ButtonArea, Corners, True)
        End If

        ' When a BackgroundImage is set, no face fill is drawn here.
        If Me.BackgroundImage Is Nothing Then

            Select Case Me.DefaultFillType

                Case eFillType.Solid
                    Using FillBrush As Brush = New SolidBrush(GetFill)
                        e.Graphics.FillPath(FillBrush, ButtonArea_Inner_Gp)
                    End Using

                Case eFillType.GradientPath

                    Using Brushtoupe = New Drawing2D.PathGradientBrush(ButtonArea_Inner_Gp)
                        Dim ColBlend As New Drawing2D.ColorBlend

                        ColBlend.Colors = GetFillBlend.iColor
                        ColBlend.Positions = Me.GetFillBlend.iPoint
                        Brushtoupe.FocusScales = FocalPoints.FocusScales
                        ' CenterPoint is measured against the whole control, not against
                        ' ButtonArea_Inner.
                        Brushtoupe.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint.X, Me.Height * FocalPoints.CenterPoint.Y)
                        Brushtoupe.InterpolationColors = ColBlend
                        e.Graphics.FillPath(Brushtoupe, ButtonArea_Inner_Gp)
                    End Using
                Case eFillType.GradientLinear
                    ' Brush bounds are ButtonArea_Inner, so the gradient spans exactly the face.
                    Using Brushtoupe = New Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.Black, Color.Black, Me.FillTypeLinear)
                        'Define gradientbrush
                        Dim ColBlend As New Drawing2D.ColorBlend
                        ColBlend.Colors = GetFillBlend.iColor
                        ColBlend.Positions = Me.GetFillBlend.iPoint
                        Brushtoupe.InterpolationColors = ColBlend
                        e.Graphics.FillPath(Brushtoupe, ButtonArea_Inner_Gp)
                    End Using
            End Select

        End If
        Using BorderBrush = New Drawing2D.LinearGradientBrush(ButtonArea_Inner, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
            'Define gradientbrush
            Dim ColBlend As New Drawing2D.ColorBlend
            ColBlend.Colors = _BorderFillBlend.iColor
            ColBlend.Positions = Me.BorderFillBlend.iPoint
            BorderBrush.InterpolationColors = ColBlend
            ' The pen takes the gradient brush, giving a one-pixel outline with changing color.
            PenUse = New Pen(BorderBrush, 1)

            ' Inset alignment keeps the stroke inside the path, so it is not cut off at the
            ' control's edge.
            PenUse.Alignment = Drawing2D.PenAlignment.Inset

        End Using

        e.Graphics.DrawPath(PenUse, ButtonArea_Inner_Gp)
        PenUse.Dispose()

        ButtonArea_Inner_Gp.Dispose()
        'Set text positions
        Me.SetImageAndText(e.Graphics)
        'Draw bitmap
        If Not Image Is Nothing Then
            ' Stretch scales the image so its longer side fits the face width less a margin and
            ' keeps its aspect ratio: a 32x16 image becomes Factor*32 by Factor*16, centered with
            ' Width used for both axes.
            If Me.BackgroundImageLayout = ImageLayout.Stretch Then
                Dim height, Width As Integer
                Dim Factor As Single = 1
                Dim g As Graphics = Me.CreateGraphics
                If Image.Height > Image.Width Then
                    Factor = (Me.ButtonArea_Inner.Width - SysTools.sn(2)) / Image.Height
                Else
                    Factor = (Me.ButtonArea_Inner.Width - SysTools.sn(2)) / Image.Width
                End If
                ' Assigning the Single products to Integer variables rounds them to whole pixels.
                Width = Image.Width * Factor
                height = Image.Height * Factor
                e.Graphics.DrawImage(Image, _
                                     Me.ButtonArea_Inner.X + CInt(Me.ButtonArea_Inner.Width / 2 - Width / 2), Me.ButtonArea_Inner.Y + CInt(Me.ButtonArea_Inner.Width / 2 - height / 2), Width, height)
                g.Dispose()
            Else
                ' Otherwise the image is drawn at Imagept and scaled to ImageSize, whatever its
                ' own size.
                e.Graphics.DrawImage(Image, Imagept.X, Imagept.Y, Me.ImageSize.Width, Me.ImageSize.Height)
            End If
        End If

        ' Text is drawn last, so it always sits on top of the image.
        If Me.Text <> "" Or Me.AuxText <> "" Then
            If Me.Text <> "" Then
                e.Graphics.DrawString(Me.Text, Me.Font, New SolidBrush(TextColUse), TextArea, _
                               GetStringFormat(Me.TextAlign))
            End If
            If Me.AuxText <> "" Then
                ' The caption uses its own font, color and alignment and is drawn into TextArea2,
                ' below the face for round buttons.
                e.Graphics.DrawString(Me.AuxText, Me._AuxFont, New SolidBrush(AuxTextColUse), TextArea2, GetStringFormat(Me.AuxTextAlign))
            End If
        End If

    End Sub
    '#Region " Padding and BorderWidth"
    Public Function SetEdgeBlend(ByVal SurroundColor As Color) As DaltaraControlClass
        ' The ring colors come from SurroundColor less 114 and less 14 on each channel, floored at
        ' 0: White gives (141,141,141) and (241,241,241), and (100,50,200) gives (0,0,86) and
        ' (86,36,186). Alpha is not carried over, so the result is always opaque.
        Dim NewColor(1) As Color
        Dim Edge(1) As Integer
        Dim i, RR, GG, BB As Integer
        'get default values for 3 point control
        Dim low As Integer = 0
        '
        Edge(0) = 114
        Edge(1) = 14
        For i = 0 To 1
            'use low as bunchpoint
            If SurroundColor.R - Edge(i) < low Then
                RR = low
            Else
                RR = SurroundColor.R - Edge(i)
            End If
            If SurroundColor.G - Edge(i) < low Then
                GG = low
            Else
                GG = SurroundColor.G - Edge(i)
            End If
            If SurroundColor.B - Edge(i) < low Then
                BB = low
            Else
                BB = SurroundColor.B - Edge(i)
            End If
            NewColor(i) = Color.FromArgb(RR, GG, BB)
        Next i
        Dim tmp As DaltaraControlClass
        ' The dark stop is at 0 and the light stop fills both 0.5 and 1, so the ring runs from
        ' dark to light over the first half.
        tmp = New DaltaraControlClass(New Color() {NewColor(0), NewColor(1), NewColor(1)}, New Single() {0.0!, 0.5!, 1.0!})
        Return tmp
    End Function

    ''' <summary>
    ''' Returns a new ellipse path over the last painted ButtonArea_Outer; Button_MouseDoubleClick
    ''' also uses it for hit-testing, so it reflects the layout of the most recent paint.
    ''' </summary>
    Private Function GetPath_Border() As Drawing2D.GraphicsPath
        Dim PathTmp As Drawing2D.GraphicsPath
        PathTmp = New Drawing2D.GraphicsPath
        PathTmp.AddEllipse(Me.ButtonArea_Outer)

        Return PathTmp
    End Function
    ''' <summary>
    ''' Face ellipse over the last painted ButtonArea_Inner, used by OnPaint for the round face fill
    ''' and outline.
    ''' </summary>
    Private Function GetPath_Inner() As Drawing2D.GraphicsPath
        Dim PathTmp As Drawing2D.GraphicsPath
        PathTmp = New Drawing2D.GraphicsPath
        PathTmp.AddEllipse(Me.ButtonArea_Inner)

        Return PathTmp
    End Function
    '#End Region


    '#Region " Support Drawing Procedures "
    Private Sub SetImageAndText(ByVal g As Graphics)
        ' Must run after OnPaint has set ButtonArea and ButtonArea_Inner, since every rectangle
        ' here is derived from them.
        Me.PressedOffset = 0
        If Me.MouseDrawState = eMouseDrawState.Down Then PressedOffset = 1
        ImageSizeUse = Me.ImageSize
        TextArea = AdjustRect(Me.ButtonArea_Inner, Me._TextMargin)
        ImageArea = Me.ButtonArea_Inner
        TextArea.Y += Me.PressedOffset
        ' ImageLocation works relative to the face's size, so the face origin is added afterwards.
        Imagept = Me.ImageLocation(GetStringFormat(Me.ImageAlign), Me.ButtonArea_Inner.Size, Me.ImageSizeUse)
        Imagept.X += Me.ButtonArea_Inner.X
        Imagept.Y += Me.ButtonArea_Inner.Y
        ' The top padding passed is ButtonArea.Height minus AuxTextHeight, for example 76 - 14 =
        ' 62, which leaves the caption strip at the bottom of ButtonArea.
        Me.TextArea2 = AdjustRect(Me.ButtonArea, New Padding(0, Me.ButtonArea.Height - Me.AuxTextHeight, 0, 0))

    End Sub

    ''' <summary>
    ''' Alignment sets X and LineAlignment sets Y, with a 2-pixel margin for Near and Far: a 16x16
    ''' image in a 41x41 area gives 12.5 when centered and 23 when Far.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim Pptmp As PointF
        Select Case sf.Alignment
            Case StringAlignment.Center
                'Center
                Pptmp.X = (Area.Width - ImageArea.Width) / 2

            Case StringAlignment.Near
                'Left
                Pptmp.X = 2
            Case StringAlignment.Far
                'right
                Pptmp.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                'Center
                Pptmp.Y = (Area.Height - ImageArea.Height) / 2

            Case StringAlignment.Near
                'Top
                Pptmp.Y = 2
            Case StringAlignment.Far
                'Bottom
                Pptmp.Y = Area.Height - ImageArea.Height - 2
        End Select
        Return Pptmp
    End Function

    'Function to calculate the disabled color from enabled color
    Private Sub UpdateDimBlends()
        Dim ColorItemUse As Color
        ' Cloning the arrays means the gray copies can be edited without changing ColorFillBlend's
        ' own arrays; Color is a value type, so the entries themselves are copied.
        _ClickColorBlend = CType(Me._ColorFillBlend.iColor.Clone(), System.Drawing.Color())
        _DisabledBlend = New DaltaraControlClass(CType(Me._ColorFillBlend.iColor.Clone(), System.Drawing.Color()), CType(Me._ColorFillBlend.iPoint.Clone(), Single()))
        ' Assumes iPoint has at least as many entries as iColor, since both arrays are indexed
        ' with the same i.
        For i As Integer = 0 To Me._ColorFillBlend.iColor.Length - 1
            ColorItemUse = Me._ColorFillBlend.iColor(i)
            Me._DisabledBlend.iColor(i) = GroupColors.GrayTheColor(ColorItemUse)
            Me._DisabledBlend.iPoint(i) = Me._ColorFillBlend.iPoint(i)
        Next
    End Sub
    Private Sub UpdateDimColors()
        ' Recomputed on every ColorFillSolid assignment, including the reassignment done by
        ' Flashrate.
        Me._DisabledSolid = GroupColors.GrayTheColor(Me._ColorFillSolid)
    End Sub
    '#End Region


    '#Region " Color Support Procedures "
    Private Function GetFillBlend() As DaltaraControlClass
        ' Disabled always wins; otherwise a press or HLState picks the click gradient over the
        ' normal one.
        If Me.Enabled = True Then
            If Me.MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return Me._HLColorCLick
            Else
                Return Me._ColorFillBlend
            End If
        Else
            Return Me._DisabledBlend
        End If
    End Function

    Private Function GetFill() As Color
        If Me.Enabled = True Then
            If Me.MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return Me._HLColorCLickSolid
            Else
                Return Me._ColorFillSolid
            End If
        Else
            ' When disabled, the solid face uses the second color of ColorFillBlend rather than
            ' ColorFillSolid.
            Return Me._ColorFillBlend.iColor(1) 'disabled
        End If
    End Function
    Private Function GetBorderFillBlend() As DaltaraControlClass

        Return Me._BorderFillBlend

    End Function


    Private Sub Button_MouseDoubleClick(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick

        ' For a normal button, ButDoubleCLick is raised first, and a double click outside the
        ' border ellipse is then passed on to the parent as WM_LBUTTONDBLCLK with zero wParam and
        ' lParam, so the parent gets no coordinates.
        If Me.AsHelpButton = False Then
            If Me.Locked = False Then
                If Me.Locked = False Then
                    RaiseEvent ButDoubleCLick(Me, e)
                    Using hitPath As Drawing2D.GraphicsPath = Me.GetPath_Border()
                        If hitPath.IsVisible(e.X, e.Y) = False Then
                            SendMessage(Me.Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
                        End If
                    End Using
                End If
            End If
        Else
            ' A help button's double click stops the flashing and the edge highlight before
            ' ButDoubleCLick is raised.
            Me.Flashrate = 0
            Me.HL_EdgeState = False

            RaiseEvent ButDoubleCLick(Me, e)

        End If
    End Sub
    '#End Region

    '#Region " Event Handlers "
    Private Sub Button_MouseDown(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Me.AsHelpButton = True Then
            ' A help press highlights the face and stops any repeat, but raises no ButCLick or
            ' ButMouseDown.
            Me._HLState = True
            ' Refresh paints at once, before MouseDrawState becomes Down, so that paint has no
            ' text shift yet; the shift appears on the next paint.
            Invalidate(System.Drawing.Rectangle.Round(ButtonArea_Inner))
            Me.Refresh()
            Me.MouseDrawState = eMouseDrawState.Down
            Timer.Enabled = False
            Exit Sub
        End If

        If Me.Locked = False Then
            Me.ButPressed = True
            DoublePressed = False
            If Me.Locked = False Then
                ' The second press of a double click returns early, so a double click raises
                ' ButCLick once, from the first press, and ButDoubleCLick from the double-click
                ' handler.
                If e.Clicks = 2 Then
                    DoublePressed = True
                    Exit Sub

                End If
                '
                Me._HLState = True
                ' Only the face is invalidated, and Refresh makes the pressed look appear before
                ' any ButCLick handler runs.
                Invalidate(Rectangle.Round(ButtonArea_Inner))
                Me.Refresh()
                Me.MouseDrawState = eMouseDrawState.Down
                'Raise event
                RaiseEvent ButCLick(Me, e)
                ' ButCLick is raised before ButMouseDown, so click handlers see the press first.
                RaiseEvent ButMouseDown(Me, e)
                ' The first repeat waits ScrollPause milliseconds; Timer_Tick then shortens the
                ' interval.
                If Me.AutoScroll = True AndAlso Me.ScrollPause > 0 Then
                    Timer.Interval = Me.ScrollPause
                    Timer.Enabled = True
                Else
                    Timer.Enabled = False

                End If

            End If
        End If
    End Sub

    Private Sub Button_MouseUp(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        'Raise event
        If Me.AsHelpButton = True Then
            ' A help release starts Timer1, which clears the highlight about 200 ms later.
            Me.MouseDrawState = eMouseDrawState.Up
            Timer1.Enabled = True
            Exit Sub
        End If

        If Me.Locked = False Then
            ' ButMouseUp is raised before the state is reset, so its handlers still see ButPressed
            ' as True.
            RaiseEvent ButMouseUp(Me, e)
            Me.ButPressed = False
            Me.MouseDrawState = eMouseDrawState.Up
            ' With AutoScroll the repeat stops and the highlight clears at once; otherwise Timer1
            ' clears it after its interval.
            If Me.AutoScroll = True Then
                Timer.Enabled = False
                Me.HLState = False
                Me.Invalidate()
                Me.Refresh()
            Else
                Timer1.Enabled = True 'enabel timer to turn off HL
            End If

        End If

    End Sub

    Protected Overrides Function ProcessMnemonic(ByVal charCode As System.Char) As Boolean
        ' Control.IsMnemonic matches charCode against the character after an ampersand in Text.
        If (Me.CanSelect = True) And Control.IsMnemonic(charCode, Me.Text) Then
            Me.Select()
            ' Mnemonic activation also raises ButCLick with Nothing as e, unless Locked.
            If Me.Locked = False Then
                RaiseEvent ButCLick(Me, Nothing)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Disabling itself first makes Timer1 fire only once per release.
        Me.Timer1.Enabled = False

        ' Setting the field directly rather than HLState leaves MouseDrawState as the release left
        ' it.
        _HLState = False

        Me.Invalidate()
        Me.Refresh()

    End Sub

    '#End Region

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        'Raise event
        If Me.Enabled = True And ScrollPause <> 0 Then
            ' Each repeat passes Nothing as e, so ButCLick handlers must not read mouse data.
            RaiseEvent ButCLick(Me, Nothing)
            'Accelareate 
            Timer.Interval -= _ScrollAccelRate
            ' Floors the repeat interval at 100 ms; later ticks subtract again and are reset to
            ' 100 again.
            If Timer.Interval < 100 Then
                Timer.Interval = 100
                Exit Sub
            End If

        Else
            ' Disabling the control or setting ScrollPause to 0 stops the repeat on the next tick
            ' and clears the highlight.
            Timer.Enabled = False
            Me.HLState = False
        End If

    End Sub

    ''' <summary>
    ''' The ANSI SendMessage from user32, used here only to forward double clicks to the parent
    ''' window.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" ( _
        ByVal hwnd As IntPtr, _
        ByVal wMsg As Integer, _
        ByVal wParam As IntPtr, _
        ByVal lParam As IntPtr) As IntPtr

End Class
