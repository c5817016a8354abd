Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports daltaRa.FirmwareInstaller_GUI.Controls
Imports daltaRa.FirmwareInstaller_GUI.Controls.Collections


<Serializable()>
Partial Public Class but_SimpleButton
    Implements ICloneable, Interfaces_VB.iKBText
#Region "Declarations"


    Public Enum eShape
        Rectangle
    End Enum
    Public Enum eStyle
        Button
        Task
    End Enum
    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    Public Enum Line_Pos

        None
        Top           '= 1
        Bottom        '= 2
        TopAndBottom  '= 3

        Left          '= 4
        Right         '= 5
        LeftAndRight  '= 6
    End Enum
    Public Enum eHLStyle
        Normal
        List
        None
    End Enum

    Private Authlock As Boolean
    Private Imagept As PointF
    Private ButtonArea, WarnArea As RectangleF
    Private TextArea, TextArea2, TextArea3, TextArea4, ImageArea As RectangleF
    Private ImageSizeUse As Size

    Private LineOffset As Single = 0

    Private _HoverColorBlend() As Color
    Private _ClickColorBlend() As Color
    Private _DisabledBlend() As Color

    Private _HoverColorSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color

    Dim rectSideImage As Rectangle
    Dim TempDat As String
    Dim TempMoving As Boolean
    Dim DefaultFillType As but_SimpleButton.eFillType

    ''' <summary>
    ''' Set on the second press of a double click and cleared on every other unlocked press.
    ''' </summary>
    Public DoublePressed As Boolean

    Public Event ButCLick(ByVal sender As but_SimpleButton, ByVal e As MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As but_SimpleButton, ByVal e As MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As but_SimpleButton, ByVal e As MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As but_SimpleButton, ByVal e As MouseEventArgs)
    Public Event ShowHelp(ByVal sender As FirmwareInstaller_GUI.but_IndentedRound, ByVal e As HelpEventArgs)
    Public Event ButCLick_interface(ByVal sender As Interfaces_VB.iPageCtrls, ByVal e As MouseEventArgs)
    Public Event LockedButClick(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)


    Dim StartYVal As Single
    Dim StartXVal As Single

    Private Const WM_LBUTTONDBLCLK As Integer = 515
    Private fnt As Font()

    Private CurrentFont As Font
    Private ButPressed As Boolean = False 'used to check if there was a previous click down so that DoubleClick can work
    <DllImport("user32", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    End Function
#End Region

#Region "Public Functions"
    Public Sub New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor becomes Transparent below, or
        ' that assignment throws. The double-buffer styles stop flicker when repainting on every
        ' press and release.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        UpdateStyles()
        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = New Font("Arial", 10, FontStyle.Bold)
        ' 200 ms is how long the highlight lingers after a Normal-style release.
        Timer1.Interval = 200
        Timer1.Enabled = False
        UpdateDimBlends()
        UpdateDimColors()
    End Sub

    ''' <summary>
    ''' MemberwiseClone is shallow, so the clone shares fonts, blends, image lists, trackers and
    ''' timers with the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Clone = MemberwiseClone()
    End Function

#End Region

#Region "Components"
    Private _Corners As CornersProperty = New CornersProperty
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
    Private _ScrollPause As Integer = 300
    <Category("Appearance Button"), Description("The scroll pause setting as Integer")>
    Public Property ScrollPause() As Integer
        Get
            Return _ScrollPause
        End Get
        Set(ByVal value As Integer)
            _ScrollPause = value
        End Set
    End Property
    Private _ScrollAccelRate As Integer = 0
    <Category("Appearance Button"), Description("The acceleration rate for the scrolling as Integer")>
    Public Property ScrollAccelRate() As Integer
        Get
            Return _ScrollAccelRate
        End Get
        Set(ByVal value As Integer)
            _ScrollAccelRate = value
        End Set
    End Property
    Private _Shape As eShape = eShape.Rectangle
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
    Private _Style As eStyle = eStyle.Button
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
    Private _HLStyle As eHLStyle = eHLStyle.Normal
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
    Private _HLState As Boolean = False
    <Category("Appearance Button"), Description("The Highlight Status of the Button as boolean")>
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            Invalidate()
        End Set
    End Property

    Private _hl_LinePos As Line_Pos = Line_Pos.TopAndBottom
    Public Property HL_Linepos As Line_Pos
        Get
            Return _hl_LinePos
        End Get
        Set(value As Line_Pos)
            _hl_LinePos = value
            Invalidate()
        End Set
    End Property

    Private _HL_LineColor As Color = Color.Transparent
    Public Property HL_LineColor As Color
        Get
            Return _HL_LineColor
        End Get
        Set(value As Color)
            _HL_LineColor = value
            Invalidate()
        End Set
    End Property

    Private _hl_LineWidth As Integer = 0
    Public Property HL_LineWidth As Integer
        Get
            Return _hl_LineWidth
        End Get
        Set(value As Integer)
            _hl_LineWidth = value
            Invalidate()
        End Set
    End Property


    Private _hl_VLineGap As Integer = 10
    Public Property HL_VLineGap As Integer
        Get
            Return _hl_VLineGap
        End Get
        Set(value As Integer)
            _hl_VLineGap = value
            Invalidate()
        End Set
    End Property

    Private _hl_HLineGap As Integer = 10
    Public Property HL_HLineGap As Integer
        Get
            Return _hl_HLineGap
        End Get
        Set(value As Integer)
            _hl_HLineGap = value
            Invalidate()
        End Set
    End Property

    Private _Index As Integer = 0
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

    Private _Locked As Boolean = False
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Invalidate()
        End Set
    End Property

    Private _AuthTask As Permissions.EnumPermission = Permissions.EnumPermission.Override
    Public Property AuthTask() As Permissions.EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As Permissions.EnumPermission)
            _AuthTask = value
            Invalidate()
        End Set
    End Property

    Private _authDisabled As Boolean = True
    Public Property AuthDisabled() As Boolean
        Get
            Return _authDisabled
        End Get
        Set(ByVal value As Boolean)
            _authDisabled = value
            Invalidate()
        End Set
    End Property

    Private _authShowWarn As Boolean = True
    Public Property AuthShowWarn() As Boolean
        Get
            Return _authShowWarn
        End Get
        Set(ByVal value As Boolean)
            _authShowWarn = value
            Invalidate()
        End Set
    End Property

    Private _DimFactorHover As Integer = 50
    <DefaultValue(50), Category("Appearance Button"), Description("Get or Set how much to dim the color on mouse rollover. Positive to Lighten and negative to Darken")>
    Public Property DimFactorHover() As Integer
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
    Private _DimFactorClick As Integer = -25
    <DefaultValue(-25), Category("Appearance Button"), Description("Get or Set how much to dim the color on mouse down. Positive to Lighten and negative to Darken")>
    Public Property DimFactorClick() As Integer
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
    Private _BorderShow As Boolean = True
    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value
            Invalidate()
        End Set
    End Property
    Private _BorderWidth As Integer = 1
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property
    Private _BorderShadeType As LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Public Property BorderShadeType() As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal value As LinearGradientMode)
            _BorderShadeType = value
            Invalidate()
        End Set
    End Property
    Private _BorderFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0, 1})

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
    Private _BorderColor As Color = Color.RoyalBlue
    Public Property BorderColor() As Color
        Get
            Return _BorderColor
        End Get
        Set(ByVal value As Color)
            _BorderColor = value
            ' Replaces BorderFillBlend with a two-stop blend of one colour, so any border gradient
            ' set earlier is lost.
            BorderFillBlend = New DaltaraControlClass(New Color() {_BorderColor, _BorderColor}, New Single() {0, 1})
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property
    Private _FillType As eFillType = eFillType.Solid
    <Description("The Fill Type to apply to the Button"), Category("Appearance Button")>
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            ' Keeps DefaultFillType in step so the new type paints even before the next enabled
            ' paint.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property
    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    <Description("The Linear Blend type"), Category("Appearance Button")>
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal value As LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property

    Private _ColorFillSolid As Color = SystemColors.Control
    <Description("The Solid Color to fill the Button"), Category("Appearance Button")>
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

    Private _ColorFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, New Single() {0, 0.5F, 1})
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
    Private _HLColorCLick As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0, 0.5F, 1})
    <Description("The ColorBlend used to fill the Button when the Mouse is down"), Category("Appearance Button")>
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            _HLColorCLick = value
        End Set
    End Property
    Private _HLColorCLickSolid As Color = SystemColors.Control
    <Description("The Solid Color used to fill the Button when the Mouse is down")>
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            _HLColorCLickSolid = value
        End Set
    End Property
    Private _HLForeColor As Color = SystemColors.Control
    <Description("The Forecolor used for text when the Mouse is down")>
    Public Property HLForecolor() As Color
        Get
            Return _HLForeColor
        End Get
        Set(ByVal value As Color)
            _HLForeColor = value
        End Set
    End Property
    ''' <summary>
    ''' Text is kept in this class's own field and read only by this control's painting.
    ''' </summary>
    Private Shadows _Text As String = ""
    Public Overrides Property Text() As String Implements Interfaces_VB.iKBText.Text
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Invalidate()
        End Set
    End Property
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property
    Private _TextMargin As Padding = New Padding(2)
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property
    Private _AuxText As String = ""
    Public Property AuxText() As String
        Get
            Return _AuxText
        End Get
        Set(ByVal value As String)
            _AuxText = value
            Invalidate()
        End Set
    End Property
    Private _AuxFont As Font = New Font("Calibri", sn(10), FontStyle.Regular)
    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Invalidate()
        End Set
    End Property
    Private _AuxForeColor As Color = Color.Gray
    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal value As Color)
            _AuxForeColor = value
            Invalidate()
        End Set
    End Property
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _AuxTextAlign = value
            Invalidate()
        End Set
    End Property
    Private _AuxTextMargin As Padding = New Padding(2)
    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal value As Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Stored as a fraction of the button height, not as a percentage.
    ''' </summary>
    Private _AuxSpacePercent As Single
    Public Property AuxSpacePercent() As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            ' Stored as a fraction and exposed as a percentage, e.g. setting 30 stores 0.3.
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Public Property TextSmoothingMode() As Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property
    Private _TextImageRelation As TextImageRelation = TextImageRelation.Overlay
    Public Property TextImageRelation() As TextImageRelation
        Get
            Return _TextImageRelation
        End Get
        Set(ByVal value As TextImageRelation)
            _TextImageRelation = value
            Invalidate()
        End Set
    End Property
    Private _Image As Image = Nothing
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _ImageAlign = value
            Invalidate()
        End Set
    End Property
    Private _ImageSize As Size = New Size(16, 16)
    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal value As Size)
            _ImageSize = value
            Invalidate()
        End Set
    End Property
    Private _ImagePosition As PointF = New PointF(-1, -1)
    Public Property ImagePosition() As PointF
        Get
            Return _ImagePosition
        End Get
        Set(ByVal value As PointF)
            _ImagePosition = value
            Invalidate()
        End Set
    End Property
    Private _Imagelist As ImageList = New ImageList
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal value As ImageList)
            _Imagelist = value
            Invalidate()
        End Set
    End Property

    Private _ImageIndex As Integer
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal value As Integer)
            ' Ignored when the list is empty or the index is out of range. A valid index also
            ' replaces Image.
            If Imagelist.Images.Count > 0 Then
                If value >= 0 And value < Imagelist.Images.Count Then
                    _ImageIndex = value
                    Image = Imagelist.Images(value)
                    Invalidate()
                End If
            End If
        End Set
    End Property
    Private _HelpIndex As String
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(value As String)
            _HelpIndex = value
        End Set
    End Property
    Private _CanLock As Boolean = True
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal value As Boolean)
            _CanLock = value
        End Set
    End Property
    Private _DisBorderFillBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0, 1})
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
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

    Private _FocalPoints As cFocalPoints = New cFocalPoints(0.5, 0.5, 0.0, 0.0)
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            ' The designer handles are moved along with the new points so they stay over them.
            _FocalPoints = value
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
            Invalidate()
        End Set
    End Property

    Private Function CenterPtTrackerRectangle() As RectangleF

        ' A 10x10 designer handle centred on the scaled point, e.g. 0.5 of a 90 wide control gives
        ' X 40.
        Return New RectangleF(FocalPoints.CenterPoint.X * Me.Width - 5, FocalPoints.CenterPoint.Y * Me.Height - 5, 10, 10)

    End Function

    Private Function FocusPtTrackerRectangle() As RectangleF

        Return New RectangleF(FocalPoints.FocusScales.X * Me.Width - 5, FocalPoints.FocusScales.Y * Me.Height - 5, 10, 10)

    End Function

    Private _CenterPtTracker As DesignerRectTracker = New DesignerRectTracker
    Public Property CenterPtTracker() As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _CenterPtTracker = value
        End Set
    End Property


    Private _FocusPtTracker As DesignerRectTracker = New DesignerRectTracker
    Public Property FocusPtTracker() As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(ByVal value As DesignerRectTracker)
            _FocusPtTracker = value
        End Set
    End Property

#End Region

#Region "Paint and Private Functions"

    ''' <summary>
    ''' Paint order is fill, border, highlight lines, image, then text, so each layer draws over the
    ''' ones before it.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Border_PEN As Pen
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode

        LineOffset = 0
        Dim UseBorderBlend As DaltaraControlClass
        Dim UseFontColor, UseAuxFontColor As Color

        'check if control is enabled first and set values
        If Me.Enabled Then
            ' Authlock is cleared on every paint while the button is enabled.
            Authlock = False 'change the authlock to false when button is enabled
            UseBorderBlend = _BorderFillBlend
            UseFontColor = Me.ForeColor

            If Me.HLState Then
                UseFontColor = HLForecolor

            End If
            UseAuxFontColor = _AuxForeColor
            ' The fill type is refreshed only while enabled. A disabled button keeps painting with
            ' the last fill type it had.
            DefaultFillType = FillType
        Else
            UseBorderBlend = _DisBorderFillBlend
            UseFontColor = _DisabledTextCol
            UseAuxFontColor = _DisabledTextCol
        End If

        If BorderShow And (_BorderWidth > 0) Then
            ' One pixel comes off the width and height so the right and bottom border edges land
            ' on the last visible pixel row and column.
            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        End If
        Dim PathWays As GraphicsPath = GetPath() 'get the shape path to draw

        ' With a BackgroundImage set, no fill is painted, but the border, lines, image and text
        ' still are.
        If BackgroundImage Is Nothing Then

            Select Case DefaultFillType
                Case eFillType.Solid
                    Using fHatchBrush As Brush = New Drawing.SolidBrush(GetFill())
                        e.Graphics.FillPath(fHatchBrush, PathWays)
                    End Using
                Case eFillType.GradientPath
                    Using Brush As PathGradientBrush = New PathGradientBrush(PathWays)

                        Dim cBlend As New ColorBlend
                        cBlend.Colors = GetFillBlend()
                        ' Positions always come from ColorFillBlend, even when the colours come
                        ' from HLColorClick or the disabled blend. Those colour arrays need the
                        ' same count as ColorFillBlend's points, or assigning the blend fails.
                        cBlend.Positions = ColorFillBlend.iPoint

                        Brush.FocusScales = Me.FocalPoints.FocusScales
                        ' CenterPoint is stored as fractions of the control size, e.g. 0.5, 0.5 on
                        ' a 90x25 button gives (45, 12.5).
                        Brush.CenterPoint = New PointF(Width * FocalPoints.CenterPoint.X, Height * FocalPoints.CenterPoint.Y)
                        Brush.InterpolationColors = cBlend
                        e.Graphics.FillPath(Brush, PathWays)

                    End Using
                Case eFillType.GradientLinear
                    Using Brush As LinearGradientBrush = New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim cBlend As New ColorBlend
                        cBlend.Colors = GetFillBlend()
                        cBlend.Positions = ColorFillBlend.iPoint
                        Brush.InterpolationColors = cBlend


                        e.Graphics.FillPath(Brush, PathWays)
                    End Using
            End Select

        End If

        If BorderShow And (_BorderWidth > 0) Then
            Using Brush As LinearGradientBrush = New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim CB As New ColorBlend
                CB.Colors = UseBorderBlend.iColor
                CB.Positions = UseBorderBlend.iPoint

                Brush.InterpolationColors = CB

                Border_PEN = New Pen(Brush, _BorderWidth)
                ' Inset keeps the whole pen width inside the path, so wider borders grow inward
                ' instead of being clipped.
                Border_PEN.Alignment = PenAlignment.Inset
            End Using

            e.Graphics.DrawPath(Border_PEN, PathWays)
            Border_PEN.Dispose()
        End If

        ' Lines are offset by half their width so the outer edge, not the centre, sits at the gap,
        ' e.g. gap 10 and width 4 puts the top line's centre at y 12. A line width of 0 draws no
        ' lines.
        If Me.HL_LineWidth > 0 Then

            Dim p1, p2 As Point
            Dim Xpad As Integer = _hl_VLineGap
            Dim Ypad As Integer = _hl_HLineGap
            Using PEN As New System.Drawing.Pen(Me.HL_LineColor, HL_LineWidth)
                PEN.StartCap = Drawing2D.LineCap.Round
                PEN.EndCap = Drawing2D.LineCap.Round

                ' TopAndBottom and LeftAndRight draw both lines of their pair, and None matches no
                ' branch.
                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Top Then
                    'top line first
                    p1 = New Point(Xpad, Ypad + (HL_LineWidth / 2))
                    p2 = New Point(Me.Width - Xpad, Ypad + (HL_LineWidth / 2))

                    e.Graphics.DrawLine(PEN, p1, p2)
                End If
                If HL_Linepos = Line_Pos.TopAndBottom Or HL_Linepos = Line_Pos.Bottom Then
                    p1 = New Point(Xpad, Me.Height - Ypad - (HL_LineWidth / 2))
                    p2 = New Point(Me.Width - Xpad, Me.Height - Ypad - (HL_LineWidth / 2))

                    e.Graphics.DrawLine(PEN, p1, p2)
                End If

                If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Left Then
                    'left line first
                    p1 = New Point(Xpad + (HL_LineWidth / 2), Ypad)
                    p2 = New Point(Xpad + (HL_LineWidth / 2), Me.Height - Ypad)

                    e.Graphics.DrawLine(PEN, p1, p2)
                End If
                If HL_Linepos = Line_Pos.LeftAndRight Or HL_Linepos = Line_Pos.Right Then
                    p1 = New Point(Me.Width - Xpad - (HL_LineWidth / 2), Ypad)
                    p2 = New Point(Me.Width - Xpad - (HL_LineWidth / 2), Me.Height - Ypad)

                    e.Graphics.DrawLine(PEN, p1, p2)
                End If

                PEN.Dispose()
            End Using
        End If

        ' Must run before the image and text are drawn, since it computes Imagept, TextArea and
        ' TextArea2 for this paint.
        SetImageAndText(e.Graphics)

        If Me.Image IsNot Nothing Then
            If Me.Enabled Then

                ' Stretch fills the control inside the border width and is clipped to the button
                ' shape, ignoring ImageSize and ImageAlign.
                If BackgroundImageLayout = ImageLayout.Stretch Then
                    Dim Gr As Graphics = e.Graphics
                    Dim GrState As GraphicsState = Gr.Save()
                    Gr.SetClip(PathWays)
                    Gr.DrawImage(Me.Image, Me._BorderWidth, Me._BorderWidth, Me.Width - (Me._BorderWidth * 2), Me.Height - (Me._BorderWidth * 2))
                    Gr.Restore(GrState)
                Else
                    e.Graphics.DrawImage(Me.Image, Me.Imagept.X, Me.Imagept.Y, Me.ImageSize.Width, Me.ImageSize.Height)
                End If

            Else
                ' A disabled image is drawn at its own size, not at ImageSize.
                ControlPaint.DrawImageDisabled(e.Graphics, Me.Image, Me.Imagept.X, Me.Imagept.Y, Me.BackColor)
            End If
        End If

        PathWays.Dispose()

        ' Button style draws only Text. Task style also draws AuxText in the second area.
        If _Style = eStyle.Button Then
            Using TextBrush As New System.Drawing.SolidBrush(UseFontColor)
                e.Graphics.DrawString(Text, Me.Font, TextBrush, TextArea, GetStringFormat(TextAlign))
            End Using
        ElseIf _Style = eStyle.Task Then
            Using TextBrush As New System.Drawing.SolidBrush(UseFontColor), AuxBrush As New System.Drawing.SolidBrush(UseAuxFontColor)
                e.Graphics.DrawString(Text, Me.Font, TextBrush, TextArea, GetStringFormat(TextAlign))
                e.Graphics.DrawString(AuxText, _AuxFont, AuxBrush, TextArea2, GetStringFormat(AuxTextAlign))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Falls back to Calibri 12 when fnt is not set or Index is outside it.
    ''' </summary>
    Private Sub SetCurrentFont(ByVal Index As Integer)
        Try
            CurrentFont = New Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        Catch ex As Exception
            CurrentFont = New Font("Calibri", 12, FontStyle.Regular)
        End Try
    End Sub

    Private Sub ChangeFontName(ByVal fname As String)
        CurrentFont = New Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub

    Private Sub ChangeFontSize(ByVal fsize As Integer)
        CurrentFont = New Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub

    ''' <summary>
    ''' Val 1 adds the style. Any other value toggles it, so calling twice with another value
    ''' removes it again.
    ''' </summary>
    Private Sub ChangeFontStyle(ByVal FStyle As FontStyle, Optional ByVal Val As Integer = 1)
        If Val = 1 Then
            CurrentFont = New Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = New Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub

    ''' <summary>
    ''' Subtracts the factor from each channel with a floor of 0, and the result is opaque. For
    ''' example, (120, 40, 200) with the default 50 gives (70, 0, 150). A factor of exactly -1
    ''' cannot be requested, because it selects the default.
    ''' </summary>
    Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
        Dim Col As Color
        Dim intR, intB, intG, ShadeFactor As Integer

        If DisShadeFactor <> -1 Then
            ShadeFactor = DisShadeFactor
        Else
            ShadeFactor = 50
        End If

        intR = C.R - ShadeFactor
        If intR < 0 Then intR = 0

        intB = C.B - ShadeFactor
        If intB < 0 Then intB = 0

        intG = C.G - ShadeFactor
        If intG < 0 Then intG = 0

        Col = Color.FromArgb(intR, intG, intB)
        Return Col
    End Function

    Private Function GetPath() As System.Drawing.Drawing2D.GraphicsPath
        Dim PathWays As System.Drawing.Drawing2D.GraphicsPath = GetRoundedRectPath(ButtonArea, Corners, True)
        Return PathWays
    End Function

    ''' <summary>
    ''' Scales each pair of radii sharing an edge so their sum fits that edge. For example, width 40
    ''' with UpperLeft 30 and UpperRight 30 gives a ratio of 0.667, so each becomes 20. A zero pair
    ''' gives an infinite ratio and is left as is.
    ''' </summary>
    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim Rp As Single

        Rp = butRect.Width / (c.UpperLeft + c.UpperRight)
        If Rp < 1 Then
            c.UpperLeft *= Rp
            c.UpperRight *= Rp
        End If

        Rp = butRect.Height / (c.UpperRight + c.LowerRight)
        If Rp < 1 Then
            c.UpperRight *= Rp
            c.LowerRight *= Rp
        End If

        Rp = butRect.Width / (c.LowerRight + c.LowerLeft)
        If Rp < 1 Then
            c.LowerRight *= Rp
            c.LowerLeft *= Rp
        End If

        Rp = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If Rp < 1 Then
            c.UpperLeft *= Rp
            c.LowerLeft *= Rp
        End If

        Return c
    End Function


    Private Sub SetImageAndText(ByVal g As Graphics)
        ImageSizeUse = New Size(0, 0)

        If Me.Image IsNot Nothing Then
            ImageSizeUse = _ImageSize
        Else 'otherwise set them to a zero sized Image
            ImageSizeUse = New Size(0, 0)
        End If
        '*****************************************************************************************************************************
        If _Style = eStyle.Button Then
            Select Case TextImageRelation
                ' These three relations share one layout: the text fills the margin-reduced area
                ' and the image is aligned over the same area.
                Case TextImageRelation.Overlay, TextImageRelation.ImageAboveText, TextImageRelation.TextAboveImage
                    TextArea = AdjustRect(ButtonArea, _TextMargin)
                    ImageArea = ButtonArea
                    Imagept = Me.ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
                    ' ImageLocation returns a point relative to the area, so the area's left
                    ' offset from Padding is added here.
                    Imagept.X += ButtonArea.X
                ' The image is placed from the text alignment so image and text sit together. For
                ' centred text with area width 90, text width 40 and image width 16, the image X
                ' is (90 - 40 - 16) / 2 = 17.
                Case TextImageRelation.ImageBeforeText
                    Dim TextSZ As SizeF = g.MeasureString(Text, Font)
                    TextArea = AdjustRect(ButtonArea, _TextMargin)
                    TextArea.Width -= ImageSizeUse.Width - 4
                    ImageArea = New RectangleF(TextArea.X - ImageSizeUse.Width, ButtonArea.Y, ImageSizeUse.Width, ImageSizeUse.Height)
                    Imagept = Me.ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageArea.Size)
                    Select Case GetStringFormat(TextAlign).Alignment
                        Case StringAlignment.Center
                            Imagept.X = ButtonArea.X + ((ButtonArea.Width - TextSZ.Width - ImageSizeUse.Width) / 2)
                            TextArea.X = ButtonArea.X + ImageSizeUse.Width
                        Case StringAlignment.Near
                            Imagept.X = ButtonArea.X + 4
                            TextArea.X = ButtonArea.X + ImageSizeUse.Width + 4
                        Case StringAlignment.Far
                            Imagept.X = ButtonArea.X + TextArea.Width - TextSZ.Width - 12
                            TextArea.X = ButtonArea.X + ImageSizeUse.Width - 8
                    End Select
                Case Else
                    TextArea = AdjustRect(ButtonArea, _TextMargin)
                    ImageArea = New RectangleF(TextArea.X - ImageSizeUse.Width, ButtonArea.Y, ImageSizeUse.Width, ImageSizeUse.Height)
                    Imagept = Me.ImageLocation(GetStringFormat(ImageAlign), ButtonArea.Size, ImageSizeUse)
            End Select
            '*****************************************************************************************************************************
        ElseIf _Style = eStyle.Task Then
            ' The aux line gets AuxSpacePercent of the height at the bottom, and the main text
            ' gets the rest. For example, height 60 at 30 percent gives Yoffset 18, so the main
            ' text's bottom padding is 18 and the aux text starts 42 down. Yoffset is an Integer,
            ' so the split is rounded.
            Dim Yoffset As Integer = ButtonArea.Height * _AuxSpacePercent
            Dim padT As Padding = _TextMargin
            Dim TextSize As SizeF = g.MeasureString(Text, Font)
            TextArea = AdjustRect(ButtonArea, New Padding(padT.Left, padT.Top, padT.Right, Yoffset + padT.Bottom))

            Yoffset = ButtonArea.Height - (ButtonArea.Height * _AuxSpacePercent)
            Dim AuxPadT As Padding = _AuxTextMargin
            Dim AuxTextSize As SizeF = g.MeasureString(AuxText, AuxFont)
            TextArea2 = AdjustRect(ButtonArea, New Padding(AuxPadT.Left, Yoffset + AuxPadT.Top, AuxPadT.Right, AuxPadT.Bottom))
        End If
    End Sub

    ''' <summary>
    ''' Returns a position relative to Area's origin with a 2 pixel margin for Near and Far, e.g.
    ''' Far in a 90 wide area with a 16 wide image gives X 72.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim PtLoc As New PointF
        Select Case sf.Alignment
            Case StringAlignment.Center
                PtLoc.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                PtLoc.X = 2
            Case StringAlignment.Far
                PtLoc.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                PtLoc.Y = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                PtLoc.Y = 2
            Case StringAlignment.Far
                PtLoc.Y = Area.Height - ImageArea.Height - 2
        End Select
        Return PtLoc
    End Function

    ''' <summary>
    ''' Works on clones, so editing the click and disabled arrays never alters ColorFillBlend's own
    ''' colours. The disabled gradient paints from _DisabledBlend, which is only filled in here.
    ''' </summary>
    Private Sub UpdateDimBlends()
        Dim Colr As Color
        _ClickColorBlend = _ColorFillBlend.iColor.Clone
        _DisabledBlend = _ColorFillBlend.iColor.Clone
        For I As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            Colr = _ColorFillBlend.iColor(I)
            _ClickColorBlend(I) = DimTheColor(Colr, _DimFactorClick)
            _DisabledBlend(I) = GrayTheColor(Colr)
        Next
    End Sub

    Private Sub UpdateDimColors()
        _HoverColorSolid = DimTheColor(_ColorFillSolid, _DimFactorHover)
        _ClickColorSolid = DimTheColor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GrayTheColor(_ColorFillSolid)
    End Sub

    ''' <summary>
    ''' Adds DimDegree to each channel, clamped to 0..255, e.g. (200, 100, 30) with 50 gives (250,
    ''' 150, 80). Transparent or a degree of 0 comes back unchanged, and any other colour comes back
    ''' fully opaque.
    ''' </summary>
    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color
        If DimColor = Color.Transparent Or DimDegree = 0 Then Return DimColor
        Dim fR, fG, fB As Integer
        Dim Colr As Color

        fR = DimColor.R + DimDegree
        fG = DimColor.G + DimDegree
        fB = DimColor.B + DimDegree

        If fR > 255 Then fR = 255
        If fG > 255 Then fG = 255
        If fB > 255 Then fB = 255

        If fR < 0 Then fR = 0
        If fG < 0 Then fG = 0
        If fB < 0 Then fB = 0

        Colr = Color.FromArgb(fR, fG, fB)
        Return Colr
    End Function

    ''' <summary>
    ''' Weighted luminance that keeps alpha, e.g. (200, 100, 0) gives 60 + 59 + 0 = 119 on each
    ''' channel.
    ''' </summary>
    Public Function GrayTheColor(ByVal GrayColor As Color) As Color
        Dim g As Integer = GrayColor.R * 0.3 + GrayColor.G * 0.59 + GrayColor.B * 0.11

        Return Color.FromArgb(GrayColor.A, g, g, g)
    End Function

    ''' <summary>
    ''' Disabled takes priority over the highlight, and the highlight over the normal blend. GetFill
    ''' below follows the same order for solid fills.
    ''' </summary>
    Private Function GetFillBlend() As Color()
        If Me.Enabled Then
            If _HLState Then
                Return _HLColorCLick.iColor
            Else
                Return _ColorFillBlend.iColor
            End If
        Else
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
            Return _DisabledSolid
        End If

    End Function

    Private Sub Button_MouseDoubleClick(sender As but_SimpleButton, e As MouseEventArgs) Handles Me.MouseDoubleClick

    End Sub

    ''' <summary>
    ''' A press on a locked button only raises LockedButClick and returns before ButPressed is set,
    ''' so the matching MouseUp raises nothing either.
    ''' </summary>
    Private Sub Button_MouseDown(sender As but_SimpleButton, e As MouseEventArgs) Handles Me.MouseDown
        If Me.Locked Then
            RaiseEvent LockedButClick(Me, e)
            Exit Sub
        End If

        ButPressed = True
        DoublePressed = False

        If Me.Locked = False Then
            ' The second press of a double click only sets DoublePressed and returns, so a double
            ' click raises ButCLick once, with no second highlight. ButPressed is still set, so
            ' the release still raises ButMouseUp.
            If e.Clicks = 2 Then
                DoublePressed = True
                Exit Sub
            End If
        End If

        If Not Me.HLStyle = eHLStyle.None Then
            _HLState = True
            Invalidate()
            ' Update repaints at once, so the pressed look is on screen before the click handlers
            ' below run.
            Update()
        End If

        ' ButCLick fires on press, not on release. ButCLick_interface always passes Nothing as its
        ' sender.
        RaiseEvent ButCLick(Me, e)
        RaiseEvent ButMouseDown(Me, e)
        RaiseEvent ButCLick_interface(Nothing, e)

    End Sub

    ''' <summary>
    ''' Acts only after a press that got past the lock check. Normal style clears the highlight and
    ''' starts Timer1 to clear it again 200 ms later. List style leaves the highlight set after
    ''' release.
    ''' </summary>
    Private Sub Button_MouseUp(sender As but_SimpleButton, e As MouseEventArgs) Handles Me.MouseUp

        If Me.Locked = False Then
            If ButPressed Then
                If HLStyle = eHLStyle.Normal Then
                    _HLState = False
                    Invalidate()
                    Update()
                    Timer1.Enabled = True
                End If
                RaiseEvent ButMouseUp(Me, e)
                ButPressed = False
            End If
        End If
    End Sub

    Private Sub Button_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' The handles are only recomputed in the designer, because they depend on the control
        ' size.
        If Me.DesignMode = True Then
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Repeat-click tick. Each tick raises ButCLick with a Nothing MouseEventArgs, so handlers must
    ''' allow a null e. The interval shrinks by ScrollAccelRate per tick with a 100 ms floor, e.g.
    ''' 300 with rate 50 gives 250, 200, 150, 100, then stays at 100. A rate of 0 keeps the interval
    ''' fixed, and a negative rate lengthens it. A disabled button stops the timer and drops the
    ''' highlight.
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer_Click.Tick
        If Enabled = False Then
            Timer_Click.Enabled = False
            HLState = False
        Else
            Dim E1 As MouseEventArgs = Nothing
            RaiseEvent ButCLick(Me, E1)

            Timer_Click.Interval -= _ScrollAccelRate

            If Timer_Click.Interval < 100 Then Timer_Click.Interval = 100
            E1 = Nothing
        End If
    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' One-shot: the timer switches itself off before clearing the highlight, so it runs once
        ' per release.
        Timer1.Enabled = False
        _HLState = False
        Invalidate()
        Update()
    End Sub


#End Region

End Class
