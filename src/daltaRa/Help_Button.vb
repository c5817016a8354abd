Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing

Imports daltaRa.Common


Partial Public Class Help_Button

    Inherits Control

    Implements ICloneable
    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares Timer1, the images, the fonts and the blend
    ''' objects with this button.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    Public Enum eMouseDrawState
        None = 0
        Over = 1
        Down = 2
        Up = 3
        Selected = 4
        UnSelected = 5
        Move = 6
        Draging = 7
    End Enum

    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0

    'Shape
    Public Enum eShape
        Ellipse
        Rectangle
        TriangleUp
        TriangleDown
        TriangleLeft
        TriangleRight
        ListPanel
    End Enum

    Public Enum eStyle
        Button
        Task
        Vars
        Panel
        TwinFormat
        TwinFormat2
        DualFormat
        DualFormat2
    End Enum

    Public Enum eHLStyle
        [Normal]
        List
        Flash
        None
        Scroll
        Drag
        KeyBoard
    End Enum

    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    'Button properties
    Private Imagept As PointF
    'stores the clip area of the button
    Private ButtonArea As RectangleF
    'Stores the area that text is rendered in
    Private TextArea As RectangleF
    'Stores image area
    Private ImageArea As RectangleF
    'Stores calculated image size
    Private ImageSizeUse As Size
    'Stores stuff that change with the mouse and stuff
    'Stores the color filled blend with the current
    'click dim factor
    Private _ClickColorBlend() As Color

    Private _DisabledBlend() As Color

    Private _HoverColorSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color

    Private Doublepressed As Boolean = False 'added for doubleclick triggering mouse up event for spray verification
    Private tempdat As String 'used for button HL (ellapsed time since last click)

    'defaults that need to be preserved (for FillBlend)
    'that need to get a rotation for various reasons
    'where we need to rotate fill - blends and linear
    'blends issues
    Private defaultFillType As eFillType

    'Picture Button tools
    Private Declare Function SendMessage Lib "user32" _
        Alias "SendMessageA" _
        (ByVal hwnd As IntPtr, ByVal wMsg As Long, _
        ByVal wParam As Long, _
        ByVal lParam As IntPtr) As Long

    ' Triggers when user toches the controlwhile HData is set status BUtonpress or Touch
    Public Event SideImageClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Event ButCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Event ButMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) 'Added for mouse up on spray screen VERIFY

    Public Event ButDoubleCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Private Const WM_LBUTTONDBLCLK As Integer = &H203

    Private StartTime As DateTime = DateTime.MinValue


    Private fnt As Font() = Nothing
    Private fcolor As Color()


    Private CurrentFont As Font
    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent below,
        ' because Control rejects a transparent BackColor without it. UserPaint,
        ' AllPaintingInWmPaint and DoubleBuffer keep all drawing in OnPaint and off screen, so the
        ' flashing does not flicker. ResizeRedraw repaints on every size change, because all
        ' geometry is recomputed from Size.
        Call Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        'Add any initialization after the InitializeComponent() call.
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub

    '==Shape
    'Holds corners for rounded rect shape
    Private _Corners As New CornersProperty(6)
    'Determines what shape the button control will have
    Private _Shape As eShape = eShape.Rectangle
    Private _Style As eStyle = eStyle.Button
    Private _HLStyle As eHLStyle = eHLStyle.Normal
    Private _Flashrate As Single = 0
    Private _HLState As Boolean = False
    Private _Locked As Boolean = False
    Private _AuthTask As EnumPermission = 0
    Private _DimFactorClick As Integer = -25

    '==Border Properties
    Private _BorderShow As Boolean = True
    Private _BorderWidth As Integer = 1
    Private _BorderShadeType As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _BorderFillBlend As New DaltaraControlClass( _
         New Color() {Color.White, Color.Gray}, _
         New Single() {0.0F, 1.0F})

    '=Blank area - used for things like tabs, buttons etc
    Private _LeftBlankWidth As Integer = 0
    Private _RightBlankWidth As Integer = 0


    '==Fill
    Private _FillType As eFillType = eFillType.GradientLinear
    Private _FillTypeLinear As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = SystemColors.Control
    Private _ColorFillBlend As New DaltaraControlClass( _
        New Color() {Color.White, Color.DarkGray, Color.Black}, _
        New Single() {0.0F, 0.5F, 1.0F})

    '==Hl Fill
    Private _HLColorCLick As New DaltaraControlClass( _
        New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
        New Single() {0.0F, 0.5F, 1.0F})
    '==Hl Fill
    Private _HLColorCLickSolid As Color = SystemColors.Control

    '=Formatted Text

    Private _Formattedtext As Boolean = False
    Private _Lineheight() As Single
    Private LineCount As Integer
    '=======
    Public WriteOnly Property FormattedText() As Boolean
        Set(ByVal value As Boolean)
            _Formattedtext = value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Setting an index resizes the array to index + 1 entries with ReDim Preserve, so any values
    ''' stored above that index are dropped. Reading needs an earlier set at this index or above.
    ''' </summary>
    Default Public Property Lineheight(ByVal index As Integer) As Single
        Get
            Return _Lineheight(index)
        End Get
        Set(ByVal value As Single)
            ReDim Preserve _Lineheight(index)
            _Lineheight(index) = value
        End Set
    End Property

    Public ReadOnly Property NoOfLines() As Integer
        Get
            Return LineCount
        End Get
    End Property
    '=Text Properties
    Private _Text As String = ""
    Private _AuxText As String = ""
    Private _AuxFont As Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)
    Private _AuxForeColor As Color = Color.Gray
    Private _AuxTextAlign As ContentAlignment = Drawing.ContentAlignment.MiddleCenter
    Private _AuxTextMargin As New Padding(2)
    Private _AuxSpacePercent As Single
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = Drawing.ContentAlignment.MiddleCenter
    Private _TextMargin As New Padding(2)
    Private _TextImageRelation As TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
    Private _TextShadowShow As Boolean = False
    Private _TextShadow As Color = Color.MidnightBlue

    '=Roll Over override For VMD
    Private _HelpIndex As String
    Private _CanLock As Boolean = True
    '=Disabled properties
    Private _DisColorFillBlend As DaltaraControlClass = Nothing
    Private _DisBorderFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    '=Image Properties
    Private _Image As Image = Nothing
    Private _ImageAlign As ContentAlignment = Drawing.ContentAlignment.MiddleCenter
    Private _ImageSize As Size = New Size(16, 16)
    Private _Imagelist As ImageList = New ImageList
    Private _ImageIndex As Integer

    ' =Side Image Properties
    Private _SideImage As Image = Nothing
    Private _SideImageSize As Size = New Size(48, 48)
    Private _SideImageIsClickable As Boolean = False
    Private _SideImageBehindText As Boolean = True
    Private _SideImageAlign As ContentAlignment = Drawing.ContentAlignment.MiddleLeft

    '=FocalPoints (This is used for graident Path)
    Private _FocalPoints As cFocalPoints = New cFocalPoints(0.5F, 0.5F, 0.0F, 0.0F)

#Region "Properties"
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Me.Invalidate()
        End Set
    End Property
    '==Shape
    'Determines shape of the control
    Public Property Shape() As eShape

        Get
            Return _Shape
        End Get
        Set(ByVal value As eShape)
            _Shape = value
            Me.Invalidate()
        End Set
    End Property

    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As eStyle)
            _Style = value
            Me.Invalidate()
        End Set
    End Property

    Public Property HLStyle() As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(ByVal value As eHLStyle)
            _HLStyle = value
            Me.Invalidate()
        End Set
    End Property

    Public Property Flashrate() As Single
        Get
            Return _Flashrate
        End Get
        Set(ByVal value As Single)
            _Flashrate = value
            ' Zero is the off value: it stops the timer and clears Help_ButMode. Any other value
            ' starts the timer and sets Help_ButMode, so setting Flashrate also switches help
            ' mode.
            If _Flashrate = 0 Then
                Me.Timer1.Enabled = False
                Help_ButMode = False
            Else
                Me.Timer1.Enabled = True

                ' Flashrate is in seconds and Interval in milliseconds, so 0.5 gives 500.
                ' Timer.Interval rejects values below 1, so a negative Flashrate, or a nonzero one
                ' under 0.0005, fails here.
                Me.Timer1.Interval = CInt(_Flashrate * 1000)
                Help_ButMode = True
            End If

        End Set
    End Property

    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            ' Resetting MouseDrawState to None drops a Down state, so the one pixel pressed offset
            ' and the click fill do not outlive a change of highlight.
            MouseDrawState = Help_Button.eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property

    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Me.Invalidate()
        End Set
    End Property

    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As EnumPermission)
            _AuthTask = value
            Me.Invalidate()
        End Set
    End Property

    Public Property DimFactorClick() As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(ByVal value As Integer)
            _DimFactorClick = value
            ' Both the dimmed blends and the dimmed solid colours derive from this factor, so both
            ' are rebuilt.
            UpdateDimBlends()
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property


    '==Border Properties
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value
            Me.Invalidate()
        End Set
    End Property
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Me.Invalidate()
        End Set
    End Property

    Public Property BorderShadeType() As Drawing2D.LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal value As Drawing2D.LinearGradientMode)
            _BorderShadeType = value
            Me.Invalidate()
        End Set
    End Property

    'Stores BorderFillBlend
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _BorderFillBlend = value
            UpdateDimBlends()
            'New ColorBlend with the Click Dimm Factor Applied
            Me.Invalidate()
        End Set
    End Property

    '==Fill Properties
    'Blank pixels to left of button
    Public Property LeftBlankWidth As Integer
        Get
            Return _LeftBlankWidth
        End Get
        Set(ByVal value As Integer)
            _LeftBlankWidth = value
            Invalidate()
        End Set
    End Property
    'Blank pixels to right of button
    Public Property RightBlankWidth As Integer
        Get
            Return _RightBlankWidth
        End Get
        Set(value As Integer)
            _RightBlankWidth = value
            Invalidate()
        End Set
    End Property

    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            defaultFillType = _FillType
            Me.Invalidate()
        End Set
    End Property
    Public Property FillTypeLinear() As Drawing2D.LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As Drawing2D.LinearGradientMode)
            _FillTypeLinear = value
            Me.Invalidate()
        End Set
    End Property

    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property

    'Stores ColorFillBlend
    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend

        End Get
        Set(ByVal value As DaltaraControlClass)
            _ColorFillBlend = value
            UpdateDimBlends()
            'New ColorBlend with the Click Dimm Factor Applied
            Me.Invalidate()
        End Set
    End Property
    'Stores HL ColorFillBlend for Click
    Public Property HLColorClick() As DaltaraControlClass

        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            ' This setter does not invalidate, so new colours appear on the next repaint.
            _HLColorCLick = value
        End Set
    End Property
    'Stores HL ColorFill
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            ' As with HLColorClick, the new colour appears only on the next repaint.
            _HLColorCLickSolid = value
        End Set
    End Property
    '==Text Properties
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value

            Me.Invalidate()
        End Set
    End Property

    Public Property AuxText() As String
        Get
            Return _AuxText
        End Get
        Set(ByVal value As String)
            _AuxText = value

            Me.Invalidate()
        End Set
    End Property

    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Me.Invalidate()
        End Set
    End Property

    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal value As Color)
            _AuxForeColor = value

            Me.Invalidate()
        End Set
    End Property

    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _AuxTextAlign = value
            Me.Invalidate()
        End Set
    End Property

    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal value As Padding)
            _AuxTextMargin = value
            Me.Invalidate()
        End Set
    End Property

    ' The reason for this is that we are taking aux text and putting it direcly after 
    ' the bottom of non aux text. 
    ' This growing distance has to be controled.
    Public Property AuxSpacePercent() As Single
        Get
            ' Stored as a fraction and exposed as a percentage: setting 25 stores 0.25 and reads
            ' back as 25.
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            _AuxSpacePercent = value / 100
            Me.Invalidate()
        End Set
    End Property

    Public Property TextSmoothingMode() As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TextImageRelation() As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(ByVal value As TextImageRelation)
            _TextImageRelation = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal value As Boolean)
            _TextShadowShow = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal value As Color)
            _TextShadow = value
            Me.Invalidate()
        End Set
    End Property

    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal value As String)
            _HelpIndex = value
        End Set
    End Property
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal value As Boolean)
            _CanLock = value
        End Set
    End Property
    '=Disabled properties
    'Storess Disabled Fill color if different than one genned from Colorfill
    Public Property DisColorFillBlend() As DaltaraControlClass
        Get
            Return _DisColorFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisColorFillBlend = value
            UpdateDimBlends()

            Me.Invalidate()
        End Set
    End Property
    'Storess Disabled BorderFill color if different than one genned from BorderFil
    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Me.Invalidate()
        End Set
    End Property

    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _ImageAlign = value
            Me.Invalidate()
        End Set
    End Property

    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal value As Size)
            _ImageSize = value
            Me.Invalidate()
        End Set
    End Property


    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal value As ImageList)
            _Imagelist = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Allows multiple images to be entered into a button.  
    ''' </summary>
    ''' <remarks> Set Button.Imagelist to an existing image list and set
    '''" ImageIndex to show that particular image.  
    ''' </remarks>
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal value As Integer)
            ' An out of range index or an empty list is ignored without error. A valid index also
            ' replaces Image.
            If Me.Imagelist.Images.Count > 0 Then
                If value >= 0 And value < Me.Imagelist.Images.Count Then
                    _ImageIndex = value
                    Me.Image = Me.Imagelist.Images(value)
                    Me.Invalidate()
                End If
            End If
        End Set
    End Property

    Public Property SideImage() As Image
        Get
            Return _SideImage
        End Get
        Set(ByVal value As Image)
            _SideImage = value
            ' A non-null image resets SideImageSize to the image's own size, so set SideImageSize
            ' after SideImage to scale it.
            If value IsNot Nothing Then _SideImageSize = value.Size
            Me.Invalidate()
        End Set
    End Property

    Public Property SideImageSize() As Size
        Get
            Return _SideImageSize
        End Get
        Set(ByVal value As Size)
            _SideImageSize = value
            Me.Invalidate()
        End Set
    End Property

    Public Property SideImageIsClickable() As Boolean
        Get
            Return _SideImageIsClickable
        End Get
        Set(ByVal value As Boolean)
            _SideImageIsClickable = value
        End Set
    End Property

    Public Property SideImageBehindText() As Boolean
        Get
            Return _SideImageBehindText
        End Get
        Set(ByVal value As Boolean)
            _SideImageBehindText = value
            Me.Invalidate()
        End Set
    End Property

    Public Property SideImageAlign() As ContentAlignment
        Get
            Return _SideImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _SideImageAlign = value
            Me.Invalidate()
        End Set
    End Property
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            Me.Invalidate()
        End Set
    End Property

#End Region
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Things we will have to calculate:
        'ButtonArea
        'ImageArea
        'TextArea
        'TextSize
        'Default Smoooth Mode
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = Me._TextSmoothingMode
        Dim tForeColor As Color
        Dim tAuxForeColor As Color
        Dim tTextShadow As Color
        Dim BorderColorBlend As DaltaraControlClass = Me.BorderFillBlend

        'Grab a local copy of the current settings, using the disabled text colour when the button is disabled
        tForeColor = Me.ForeColor
        If Not Me.Enabled Then tForeColor = _DisabledTextCol
        tAuxForeColor = _AuxForeColor
        tTextShadow = _TextShadow
        ' The fill type is read again on every paint, so a change made through _FillType alone
        ' still takes effect.
        defaultFillType = _FillType

        '**********************************
        '== Stuff we need first
        'Calculate button area
        If _BorderShow And _BorderWidth > 0 Then
            ' With a border, the rectangle is one pixel smaller than the control, so the right and
            ' bottom edges of the path fall on the last visible column and row.
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            'no border (or no width)
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If
        '**********************************
        Dim ButtonPath As GraphicsPath
        Dim RingPen As Pen
        ButtonPath = Me.GetPath()

        If Me.BackgroundImage Is Nothing Then

            Select Case defaultFillType

                Case eFillType.Solid
                    Using brush As Brush = New SolidBrush(Me.GetFill())
                        e.Graphics.FillPath(brush, ButtonPath)
                    End Using
                    'newly added
                Case eFillType.GradientPath
                    Using pthGrBrush As New PathGradientBrush(ButtonPath)
                        'Add colorblend
                        Dim fillblend As New ColorBlend

                        fillblend.Colors = Me.GetFillBlend
                        fillblend.Positions = ColorFillBlend.iPoint
                        pthGrBrush.FocusScales = FocalPoints.FocusScales
                        ' FocalPoints.CenterPoint holds fractions of the control size. The default
                        ' 0.5, 0.5 on the default 90 by 25 button gives a centre of 45, 12.5.
                        pthGrBrush.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint.X, Me.Height * FocalPoints.CenterPoint.Y)
                        pthGrBrush.InterpolationColors = fillblend
                        e.Graphics.FillPath(pthGrBrush, ButtonPath)
                    End Using
                Case eFillType.GradientLinear

                    ' InterpolationColors below overrides the two white end colours; only the
                    ' rectangle and the direction given here take effect.
                    Using ButtonBrush As New LinearGradientBrush( _
                                ButtonArea, _
                                Color.White, _
                                Color.White, _
                                Me.FillTypeLinear)
                        'Add colorblend
                        Dim fillblend As New ColorBlend

                        fillblend.Colors = Me.GetFillBlend
                        fillblend.Positions = ColorFillBlend.iPoint

                        ButtonBrush.InterpolationColors = fillblend
                        e.Graphics.FillPath(ButtonBrush, ButtonPath)
                    End Using
            End Select
        End If  'check background image

        '********************************************************************************
        ' Draw the outer and inner ring
        ' have to use _borderwidth and _borderShow variables to keep designer from messing it
        ' Outer Ring
        If _BorderShow And _BorderWidth > 0 Then
            Using RingBrush As New LinearGradientBrush(ButtonArea, _
                   Color.White, _
                   Color.White, _
                   BorderShadeType)
                'Add Colorblend for RingBrush
                Dim RingBlend As New ColorBlend
                RingBlend.Colors = BorderColorBlend.iColor
                RingBlend.Positions = BorderColorBlend.iPoint
                RingBrush.InterpolationColors = RingBlend
                RingPen = New Pen(RingBrush, _BorderWidth)
                ' Inset keeps the whole border width inside ButtonPath, so a wider border grows
                ' inward instead of being cut off at the control edge.
                RingPen.Alignment = PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(RingPen, ButtonPath)
            RingPen.Dispose()

        End If
        'Draw left or right blank
        If _RightBlankWidth > 0 Then
            ' Only one blank strip is drawn, and the right one wins if both widths are set. A pen
            ' is centred on its line, so half the strip lies to the right of ButtonArea.Width.
            Using p As New Pen(GetFill, _RightBlankWidth)
                e.Graphics.DrawLine(p, ButtonArea.Width, 0, ButtonArea.Width, ButtonArea.Height)
            End Using
        ElseIf _LeftBlankWidth > 0 Then
            ' At x = 0, half the pen width falls outside the control.
            Using p As New Pen(GetFill, _LeftBlankWidth)
                e.Graphics.DrawLine(p, 0, 0, 0, ButtonArea.Height)
            End Using
        End If

        ' The side image is placed against the whole control Size, not ButtonArea, so Padding does
        ' not move it.
        Dim SideImagePT As PointF = ImageLocation(daltaRa.Controls.GetStringFormat(SideImageAlign), Size, SideImageSize)

        ' Draw order: fill, border, blank strip, side image when behind the text, image, text, and
        ' last the side image when in front.
        If Me.SideImageBehindText AndAlso Me.SideImage IsNot Nothing Then
            If Me.Enabled = True Then
                e.Graphics.DrawImage(Me.SideImage, SideImagePT.X, SideImagePT.Y, SideImageSize.Width, SideImageSize.Height)
            Else
                ' ControlPaint.DrawImageDisabled has no size argument, so the side image is first
                ' scaled into a new Bitmap of SideImageSize.
                Using sideBmp As New Bitmap(Me.SideImage, SideImageSize.Width, SideImageSize.Height)
                    ControlPaint.DrawImageDisabled(e.Graphics, sideBmp, SideImagePT.X, SideImagePT.Y, Me.BackColor)
                End Using
            End If
        End If

        'Draw Image
        SetImageAndText(e.Graphics)
        If Not Me.Image Is Nothing Then
            If Me.Enabled = True Then
                ' With a stretched background layout, the image fills the button inside the border
                ' width on each side and is clipped to the button outline. ImageSize and
                ' ImageAlign are not used in this case.
                If BackgroundImageLayout = ImageLayout.Stretch Then
                    'Stretch the image with the background
                    Dim Xg As Drawing.Graphics
                    Xg = e.Graphics
                    Dim XgState As GraphicsState = Xg.Save()
                    Xg.SetClip(ButtonPath, CombineMode.Intersect)
                    Xg.DrawImage(Image, _BorderWidth, _BorderWidth, Me.Width - (_BorderWidth * 2), Me.Height - (_BorderWidth * 2))
                    Xg.Restore(XgState)
                Else
                    e.Graphics.DrawImage(Me.Image, Imagept.X, Imagept.Y, ImageSize.Width, ImageSize.Height)
                End If
            Else
                ' The disabled main image is drawn at its own pixel size, not at ImageSize.
                ControlPaint.DrawImageDisabled(e.Graphics, Me.Image, Imagept.X, Imagept.Y, Me.BackColor)
            End If
        End If ' image exists
        '**********************************
        ButtonPath.Dispose()
        'draw text
        Using textBrush As New SolidBrush(tForeColor)
            e.Graphics.DrawString(Me.Text, _
                              Me.Font, _
                              textBrush, _
                              TextArea, _
                              daltaRa.Controls.GetStringFormat(TextAlign))
        End Using

        If Not Me.SideImageBehindText AndAlso Me.SideImage IsNot Nothing Then
            If Me.Enabled = True Then
                e.Graphics.DrawImage(Me.SideImage, SideImagePT.X, SideImagePT.Y, SideImageSize.Width, SideImageSize.Height)
            Else
                Using sideBmp As New Bitmap(Me.SideImage, SideImageSize.Width, SideImageSize.Height)
                    ControlPaint.DrawImageDisabled(e.Graphics, sideBmp, SideImagePT.X, SideImagePT.Y, Me.BackColor)
                End Using
            End If
        End If
    End Sub

    Private Sub SetCurrentFont(ByVal Index As Integer)
        Try
            ' Falls back to Calibri 12 when fnt is Nothing or Index is out of range.
            CurrentFont = eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        Catch ex As Exception
            CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
        End Try
    End Sub

    Private Sub ChangeFontName(ByVal fname As String)
        CurrentFont = eFont.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub

    Private Sub ChangeFontSize(ByVal fsize As Integer)
        CurrentFont = eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub
    ''' <summary>
    ''' Val = 1 adds FStyle. Any other value toggles it with Xor: Bold Or Italic toggled by Bold
    ''' gives Italic, and a style not yet present is added.
    ''' </summary>
    Private Sub ChangeFontStyle(ByVal FStyle As Drawing.FontStyle, Optional ByVal Val As Integer = 1)
        If Val = 1 Then
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub

    'NEW API supporting a panel shape
    Private Function GetPath() As Drawing2D.GraphicsPath

        Dim p = New GraphicsPath

        ' Rectangle and ListPanel replace p with a new path; the other shapes add their figure to
        ' p.
        Select Case _Shape
            Case eShape.Ellipse
                p.AddEllipse(ButtonArea)
            Case eShape.Rectangle
                p = daltaRa.Controls.GetRoundedRectPath(ButtonArea, Corners, True)
            Case eShape.ListPanel
                p = GetListPanelPath(ButtonArea)

            Case eShape.TriangleUp
                Dim points() As PointF = {New PointF(ButtonArea.X + ButtonArea.Width / 2, ButtonArea.Y), _
                 New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y + ButtonArea.Height), _
                 New PointF(ButtonArea.X, ButtonArea.Y + ButtonArea.Height)}
                p.AddPolygon(points)
            Case eShape.TriangleDown
                Dim points() As PointF = {New PointF(ButtonArea.X, ButtonArea.Y),
                 New PointF(ButtonArea.X + ButtonArea.Width / 2, ButtonArea.Y + ButtonArea.Height),
                 New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y)}
                p.AddPolygon(points)
            Case eShape.TriangleLeft
                Dim points() As PointF = {New PointF(ButtonArea.X, ButtonArea.Y + (ButtonArea.Height / 2)),
                 New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y),
                 New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y + ButtonArea.Height)}
                p.AddPolygon(points)
            Case eShape.TriangleRight
                Dim points() As PointF = {New PointF(ButtonArea.X, ButtonArea.Y),
                 New PointF(ButtonArea.X + ButtonArea.Width, ButtonArea.Y + (ButtonArea.Height / 2)),
                 New PointF(ButtonArea.X, ButtonArea.Y + ButtonArea.Height)}
                p.AddPolygon(points)
        End Select

        Return p

    End Function

    Private Sub SetImageAndText(ByVal g As Graphics)
        PressedOffset = 0
        ' A pressed button shifts text and image down one pixel. The offset is added to TextArea.Y
        ' in each case and to Imagept.Y once at the end.
        If MouseDrawState = eMouseDrawState.Down Then PressedOffset = 1

        'calculate the image size to use
        If Me.Image IsNot Nothing Then
            ImageSizeUse = Me.ImageSize
        Else
            ImageSizeUse = New Size(0, 0)
        End If

        Dim TextSize As SizeF
        'calculate where image and text they need to be rendered a 
        Select Case TextImageRelation
            Case System.Windows.Forms.TextImageRelation.Overlay
                TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
                ImageArea = ButtonArea

                TextArea.Y += PressedOffset
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
                Imagept.X += ButtonArea.X

            Case System.Windows.Forms.TextImageRelation.ImageAboveText
                TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
                ImageArea = ButtonArea

                TextArea.Y += PressedOffset
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
                Imagept.X += ButtonArea.X
            Case System.Windows.Forms.TextImageRelation.ImageBeforeText
                'calculate the buttons text string area
                TextSize = g.MeasureString(Me.Text, Me.Font)
                TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
                ' The text area narrows by the image width less 4, so a 16 pixel image takes 12
                ' pixels off.
                TextArea.Width -= ImageSizeUse.Width - 4
                TextArea.Y += PressedOffset

                ImageArea = New RectangleF(TextArea.X - ImageSizeUse.Width, ButtonArea.Y, ImageSizeUse.Width, ImageSizeUse.Height)
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageArea.Size)

                'fix textarea indents
                Select Case daltaRa.Controls.GetStringFormat(TextAlign).Alignment
                    Case StringAlignment.Center

                        ' Centres the image and text as one group. With an 89 pixel area, 40 pixel
                        ' text and a 16 pixel image, the image starts 16.5 pixels in.
                        Imagept.X = ButtonArea.X + (ButtonArea.Width - TextSize.Width - ImageSizeUse.Width) / 2
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width
                    Case StringAlignment.Near
                        Imagept.X = ButtonArea.X + 4
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width + 4
                    Case StringAlignment.Far
                        Imagept.X = ButtonArea.X + (TextArea.Width - TextSize.Width) - 12
                        TextArea.X = ButtonArea.X + ImageSizeUse.Width - 8
                End Select

            Case System.Windows.Forms.TextImageRelation.TextAboveImage
                TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
                ImageArea = ButtonArea

                TextArea.Y += PressedOffset
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
                Imagept.X += ButtonArea.X
            Case System.Windows.Forms.TextImageRelation.TextBeforeImage
                'calculate the buttons text string area
                TextSize = g.MeasureString(Me.Text, Me.Font)
                TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
                ' Here the narrowing is the image width less 8, so a 16 pixel image takes 8 pixels
                ' off.
                TextArea.Width -= ImageSizeUse.Width - 8
                TextArea.Y += PressedOffset

                ImageArea = New RectangleF(TextArea.X, ButtonArea.Y, ImageSizeUse.Width, ImageSizeUse.Height)
                Imagept = ImageLocation(daltaRa.Controls.GetStringFormat(ImageAlign), ButtonArea.Size, ImageArea.Size)

                'fix textarea indents
                Select Case daltaRa.Controls.GetStringFormat(TextAlign).Alignment
                    Case StringAlignment.Center
                        ' Places the image just after centred text. With an 80 pixel text area and
                        ' 40 pixel text: (80 - 40) / 2 + 40 = 60.
                        Imagept.X = (TextArea.Width - TextSize.Width) / 2 + TextSize.Width
                        TextArea.X = -4
                    Case StringAlignment.Near
                        Imagept.X = TextSize.Width + 8
                        TextArea.X = 4
                    Case StringAlignment.Far
                        Imagept.X = (TextArea.Width) - 12
                        TextArea.X = -16
                End Select
        End Select

        ' This shifts Y by ButtonArea.Y for every relation. X was already set in each case above.
        Imagept.Y += (PressedOffset + ButtonArea.Y)
    End Sub


    ''' <summary>
    ''' Returns the image's top left corner relative to the origin of Area. Near and Far keep a 2
    ''' pixel inset from the edge. A 16 by 16 image centred in 90 by 25 lands at 37, 4.5.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim PT As PointF

        Select Case sf.Alignment
            Case StringAlignment.Center
                PT.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                PT.X = 2
            Case StringAlignment.Far
                PT.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                PT.Y = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                PT.Y = 2
            Case StringAlignment.Far
                PT.Y = Area.Height - ImageArea.Height - 2
        End Select

        Return PT
    End Function

    Private Sub UpdateDimBlends()

        If DisColorFillBlend Is Nothing Then
            ' The arrays are cloned so that dimming and graying write into copies, and
            ' ColorFillBlend keeps its own colours.
            _ClickColorBlend = CType(_ColorFillBlend.iColor.Clone(), Color())
            _DisabledBlend = CType(_ColorFillBlend.iColor.Clone(), Color())
            Dim bColor As Color
            For i As Integer = 0 To _ColorFillBlend.iColor.Length - 1
                bColor = _ColorFillBlend.iColor(i)
                _ClickColorBlend(i) = daltaRa.GroupColors.DimTheColorByFactor(bColor, _DimFactorClick)
                _DisabledBlend(i) = daltaRa.GroupColors.GrayTheColor(bColor)

            Next
        Else
            ' When DisColorFillBlend is supplied, its colours are used for the disabled fill as
            ' they are, instead of grayed fill colours.
            _DisabledBlend = CType(DisColorFillBlend.iColor.Clone(), Color())
        End If
    End Sub


    Private Sub UpdateDimColors()
        _ClickColorSolid = daltaRa.GroupColors.DimTheColorByFactor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = daltaRa.GroupColors.GrayTheColor(_ColorFillSolid)

    End Sub

    Private Function GetFillBlend() As Color()
        If Me.Enabled Then
            ' Down or highlighted picks HLColorClick. OnPaint pairs these colours with
            ' ColorFillBlend.iPoint, and a ColorBlend needs as many positions as colours. So
            ' HLColorClick and DisColorFillBlend must hold the same number of colours as
            ' ColorFillBlend.
            Return If(MouseDrawState = eMouseDrawState.Down Or _HLState = True, _HLColorCLick.iColor, _ColorFillBlend.iColor)
        Else
            ' _DisabledBlend is filled only by UpdateDimBlends, which runs from the fill blend,
            ' border blend, disabled blend and DimFactorClick setters, and here if none has run yet.
            If _DisabledBlend Is Nothing Then UpdateDimBlends()
            Return _DisabledBlend
        End If
    End Function


    Private Function GetFill() As Color
        If Me.Enabled Then
            ' This solid colour is also used for the blank strips, so they flash with the button.
            Return If(MouseDrawState = eMouseDrawState.Down Or _HLState = True, _HLColorCLickSolid, _ColorFillSolid)
        Else
            ' _DisabledSolid is filled only by UpdateDimColors, which runs from the ColorFillSolid
            ' and DimFactorClick setters.
            Return _DisabledSolid
        End If

    End Function
    ''' <summary>
    ''' Builds the list panel outline: the bottom edge from right to left, the lower left arc, the
    ''' left edge, the upper left arc, then the top edge. The right side has no segment. FillPath
    ''' closes the figure with a straight line, but DrawPath leaves the border open on that side.
    ''' </summary>
    Private Function GetListPanelPath(ByVal BaseRect As RectangleF) As GraphicsPath

        Dim p As GraphicsPath = New GraphicsPath
        'Simulate a Panel
        Dim PnW As Integer = 0 'Panel Top/Left
        Dim PnH As Integer = 0

        Dim LpW, LpH, LpX, LpY As Integer
        If Not Me.Style = eStyle.Panel Then
            If _BorderWidth Mod 2 = 0 Then
                LpX = 0 : LpY = LpX
                LpW = BaseRect.Width : LpH = BaseRect.Height
            Else
                LpX = 0 : LpY = LpX
                LpW = BaseRect.Width : LpH = BaseRect.Height
            End If
        Else
            LpX = 0 : LpY = LpX
            LpW = BaseRect.Width : LpH = BaseRect.Height
        End If

        Dim cc As Integer
        Dim rc As Integer


        'Add Corners to List Panle
        Dim c As CornersProperty = daltaRa.Controls.CheckCorners(Corners, BaseRect, True)
        'Lower Right
        cc = c.LowerRight
        rc = c.LowerLeft
        With p
            .AddLine(LpX + LpW - cc, LpY + LpH, LpX + rc, LpY + LpH)
            If rc > 0 Then 'Lower Left
                rc *= 2
                ' Corner values are radii, while AddArc takes a bounding square, so a radius of 6
                ' becomes a 12 by 12 arc.
                .AddArc(LpX, LpY + LpH - rc, rc, rc, 90, 90)
            End If
            cc = c.LowerLeft
            rc = c.UpperLeft
            .AddLine(LpX, LpY + LpH - cc, LpX, LpY + rc)
            If rc > 0 Then    'Left Upper
                rc *= 2
                .AddArc(LpX, LpY, rc, rc, 180, 90)
            End If
            cc = c.UpperLeft
            rc = c.UpperRight
            .AddLine(LpX + cc, LpY, LpX + LpW - rc, LpY)
        End With
        Return p
    End Function
    ''' <summary>
    ''' A double click ends help mode: Flashrate 0 stops the timer and clears Help_ButMode, and
    ''' HLState removes the highlight. ButDoubleCLick is raised only after that.
    ''' </summary>
    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Text & vbTab & "( ButDoubleClick Event)")
        Me.Flashrate = 0
        Me.HLState = False
        RaiseEvent ButDoubleCLick(Me, e)
    End Sub
    ''' <summary>
    ''' Toggles help mode. A Click arriving with Clicks = 2 is ignored here, because
    ''' Button_MouseDoubleClick handles the double click.
    ''' </summary>
    Private Sub Button_click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.Click
        If e.Clicks = 2 Then
            Exit Sub
        End If
        If Help_ButMode = False Then
            ' Turning on: HLState shows the highlight fill at once, Flashrate 0.5 starts the timer
            ' at a 500 ms interval, and StartTime opens the ten second window that the timer
            ' checks. Flashrate's setter also writes Help_ButMode, and it leaves the same value as
            ' the line below.
            ActiveHelpBut_Old = Me
            Help_ButMode = True
            Me.HLState = True
            Me.Flashrate = 0.5
            StartTime = Now
        Else
            ' Turning off: Flashrate 0 stops the timer so no later tick flips _HLState back on.
            ' StartTime returns to MinValue.
            Me.Flashrate = 0
            ActiveHelpBut_Old = Me
            Me.HLState = False
            Help_ButMode = False
            StartTime = Date.MinValue
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' While fewer than ten seconds have passed since StartTime, each tick only flips _HLState,
        ' so the fill alternates between the normal and highlight colours. With the 0.5 second
        ' Flashrate set by a click, that is one flip every 500 ms, about twenty flips in the
        ' window. The field is written directly rather than through HLState, so MouseDrawState is
        ' left as it is. The Invalidate below repaints in both branches.
        If DateAdd(DateInterval.Second, 10, StartTime) > Now Then
            If _HLState = True Then
                _HLState = False
            Else
                _HLState = True
            End If
        Else 'If no help button touched in 10 seconds then Disable Help Button Mode
            ' Ten seconds after StartTime, help mode ends by itself with the same steps as a
            ' second click. If the timer was started by setting Flashrate directly, StartTime is
            ' still DateTime.MinValue, so the first tick lands here.
            Me.Flashrate = 0
            ActiveHelpBut_Old = Me
            Me.HLState = False
            Help_ButMode = False
            StartTime = Date.MinValue
        End If
        Me.Invalidate()
    End Sub
End Class
