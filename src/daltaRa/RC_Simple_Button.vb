Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic
Imports daltaRa.Common
<ToolboxItem(True)>
<Serializable()>
<ToolboxBitmapAttribute(GetType(daltaRa.RC_Simple_Button), "ButtonLib.Button.bmp")>
Partial Public Class RC_Simple_Button
    Inherits Control
    Implements ICloneable, Interfaces_VB.iKBText

#Region "AnimationStuff"
    Dim Imagept As PointF
    Dim ButtonArea As RectangleF
    Dim TextArea As RectangleF
    Dim TextArea2 As RectangleF
    Dim TextArea3 As RectangleF
    Dim TextArea4 As RectangleF
    Dim ImageArea As RectangleF
    Dim ImageSizeUse As Size
    Dim LineOffset As Single = 0.00!

    Dim _HoverColorBlend() As Color
    Dim _ClickColorBlend() As Color
    Dim _DisabledBlend() As Color

    Dim _HoverColorSolid As Color
    Dim _ClickColorSolid As Color
    Dim _DisabledSolid As Color

    Dim rectSideImage As System.Drawing.Rectangle
    Dim TempDat As String
    Dim TempMoving As Boolean
    '--------------------------------------
    Dim DefaultFillType As eFillType
    '--------------------------------------

    Event ButCLick(sender As RC_Simple_Button, e As MouseEventArgs)
    Dim StartYVal As Single
    Dim StartXVal As Single
    Private Declare Function SendMessage Lib "user32" _
                      Alias "SendMessageA" (ByVal hWnd As IntPtr, _
                       ByVal wMsg As Long, ByVal wParam As Long, _
                       ByVal lParam As IntPtr) As Long
    Const WM_LBUTTONDBLCLK As Integer = 515
    Const WM_LBUTTONDOWN As Integer = 513
    Const WM_LBUTTONUP As Integer = 514
    Const WM_MBUTTONDBLCLK As Integer = 521
    Const WM_MBUTTONDOWN As Integer = 519
    Const WM_MBUTTONUP As Integer = 520
    Const WM_MOUSEMOVE As Integer = 512
    Const WM_RBUTTONDBLCLK As Integer = 518
    Const WM_RBUTTONDOWN As Integer = 516
    Const WM_RBUTTONUP As Integer = 517
    Event ShowHelp(ByVal sender As Object, e As HelpEventArgs)
    Dim fnt() As Font

    Dim CurrentFont As Font
    Dim ButPressed As Boolean = False


#End Region

#Region "Designer Properties"
    Private _Corners As New CornersProperty
    Private _ScrollPause As Integer = 300
    Private _ScrollAccelRate As Integer = 0 'value to substract from ScrollPause to accelerate the scrolling
    Private _Shape As eShape = eShape.Rectangle
    Private _Style As eStyle = eStyle.Panel
    Private _HLStyle As eHLStyle = eHLStyle.Normal
    Private _HLState As Boolean = False
    Private _Index As Integer = 0
    Private _Locked As Boolean = False
    Private _AuthTask As EnumPermission

    Private _DimFactorHover As Integer = 50
    Private _DimFactorClick As Integer = -25
    Private _BorderShow As Boolean = True
    Private _BorderWidth As Integer = 1
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
    Private _FillType As eFillType = eFillType.GradientLinear
    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = SystemColors.Control
    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, New Single() {0.0F, 0.5F, 1.0F})
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0.0F, 0.5F, 1.0F})
    Private _HLColorCLickSolid As Color = SystemColors.Control

    Private _Text As String = ""
    Private _AuxText As String = ""
    Private _AuxFont As Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)
    Private _AuxForeColor As Color = Color.Gray
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _AuxTextMargin As New Padding(2)
    Private _AuxSpacePercent As Single
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As New Padding(2)
    Private _TextShadowShow As Boolean = False
    Private _TextShadow As Color = Color.MidnightBlue

    Private _HelpIndex As String
    Private _CanLock As Boolean = True

    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    Private _FocalPoints As New cFocalPoints(0.5!, 0.5!, 0, 0)
    Private _CenterPtTracker As New DesignerRectTracker
    Private _FocusPtTracker As New DesignerRectTracker
    Private _UseMnemonic As Boolean = True

    Public Enum eHLStyle
        Normal
        None
    End Enum

    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    Public Enum eShape
        Rectangle
    End Enum

    Public Enum eStyle
        Panel
        Task
        DualFormat2
    End Enum

#End Region

    Public Function Clone() As Object Implements ICloneable.Clone
        ' The copy is shallow. Blends, corners, fonts, timers and trackers stay shared with the
        ' original, so changing one changes both.
        Return MyBase.MemberwiseClone()
    End Function

    Public Sub New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent below,
        ' or that assignment fails. UserPaint, AllPaintingInWmPaint and DoubleBuffer together stop
        ' flicker when repainting.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
        UpdateDimBlends()
        UpdateDimColors()
    End Sub

#Region "Designer Properties Definitions"
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    <Category("Appearance Button")> _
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

    <Category("Appearance Button")> _
     <Description("The scroll pause setting as Integer")> _
    Public Property ScrollPause() As Integer
        Get
            Return _ScrollPause
        End Get
        Set(ByVal value As Integer)
            _ScrollPause = value
        End Set
    End Property
    <Category("Appearance Button")> _
     <Description("The acceleration rate for the scrolling as Integer")> _
    Public Property ScrollAccelRate() As Integer
        Get
            Return _ScrollAccelRate
        End Get
        Set(ByVal value As Integer)
            _ScrollAccelRate = value
        End Set
    End Property
    <Category("Appearance Button")> _
     <Description("The Shape of the Button as eShape choices (Ellipse, Rectangle, and Triangles)")> _
    Public Property Shape() As eShape
        Get
            Return _Shape
        End Get
        Set(ByVal value As eShape)
            _Shape = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button")> _
     <Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")> _
    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As eStyle)
            _Style = value
            Invalidate()
        End Set
    End Property
    <Category("Appearance Button")> _
     <Description("The Highlight Style of the Button as eStyle choices (Button, List)")> _
    Public Property HLStyle() As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(ByVal value As eHLStyle)
            _HLStyle = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
 <Description("The Highlight Status of the Button as boolean")> _
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            Invalidate()
        End Set
    End Property
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property
    <Category("Control Button")> _
<Description("The Locked Status of the Button as boolean")> _
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Invalidate()
        End Set
    End Property
    <Category("Contol Button")> _
    <Description("Get or Set the Access Level for this button")> _
    <DefaultValue(EnumPermission.ApplicationEntry)> _
    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As EnumPermission)
            _AuthTask = value
            Invalidate()
        End Set
    End Property

#Region "Button colors and Image"
    <Category("Appearance Button")> _
    <Description("Get or Set how much to dim the color on mouse rollover. Positive to Lighten and negative to Darken")> _
    <DefaultValue(50)> _
    Public Property DimFactorHover() As Integer
        Get
            Return _DimFactorHover
        End Get
        Set(ByVal value As Integer)
            _DimFactorHover = value
            UpdateDimBlends()
            ' Both the blend and the solid variants depend on the dim factors, so both are
            ' rebuilt.
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
<Description("Get or Set how much to dim the color on mouse down. Positive to Lighten and negative to Darken")> _
<DefaultValue(-25)> _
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
    <Category("Appearance Button")> _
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
    <Category("Appearance Button")> _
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

    <Description("The Linear Blend type")> _
   <Category("Appearance Button")> _
    Public Property BorderShadeType() As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(value As LinearGradientMode)
            _BorderShadeType = value
            Invalidate()
        End Set
    End Property
    Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _BorderFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    <Description("The Fill Type to apply to the Button")> _
   <Category("Appearance Button")> _
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(value As eFillType)
            _FillType = value
            ' Setting FillType also sets DefaultFillType, so the new fill shows at the next paint
            ' even while the button is disabled.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    <Description("The Linear Blend type")> _
   <Category("Appearance Button")> _
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(value As LinearGradientMode)
            _FillTypeLinear = value
            Invalidate()
        End Set
    End Property
    <Description("The Solid Color to fill the Button")> _
    <Category("Appearance Button")> _
     Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(value As Color)
            _ColorFillSolid = value
            ' Only the solid variants are rebuilt here, because the gradient variants come from
            ' ColorFillBlend.
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _ColorFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property
    <Description("The ColorBlend used to fill the Button when the Mouse is down")> _
           <Category("Appearance Button")> _
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(value As DaltaraControlClass)
            ' There is no Invalidate here, so a new click blend appears only at the next repaint.
            _HLColorCLick = value
        End Set
    End Property

    <Description("The Solid Color used to fill the Button when the Mouse is down")> _
          <Category("Appearance Button")> _
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(value As Color)
            ' There is no Invalidate here, so a new click colour appears only at the next repaint.
            _HLColorCLickSolid = value
        End Set
    End Property

#End Region

#End Region

#Region "KB Text"

    Overloads Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Invalidate()
        End Set
    End Property

    Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
        Get
            Return _AuxText
        End Get
        Set(value As String)
            _AuxText = value
            Invalidate()
        End Set
    End Property


    <Category("Appearance Button")> _
    <Description("Get or Set the Button AuxText Font")> _
    <DefaultValue("Button")> _
    Public Property AuxFont As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal value As Font)
            _AuxFont = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
     <Description("Get or Set the color for the Aux Text")> _
    <DefaultValue("Button")> _
    Public Overloads Property AuxForeColor As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal value As Color)
            _AuxForeColor = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
    <Description("Get or Set the alignment for the text")> _
    <DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property AuxTextAlign As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(value As ContentAlignment)
            _AuxTextAlign = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
    <Description("Get or Set the margion between the text and the button edge")> _
    <DefaultValue("2,2,2,2")> _
    Public Property AuxTextMargin As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(value As Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
     <Description("Get or Set the percentage of the button space allocated to the Aux Text")> _
    Public Property AuxSpacePercent As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            ' The value is stored as a fraction and shown as a percentage, so setting 30 stores
            ' 0.3 and reads back as 30.
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
    <Description("Get or Set if the text is rendered with a Smoothing technique")> _
    <DefaultValue(System.Drawing.Text.TextRenderingHint.ClearTypeGridFit)> _
    Property TextSmoothingMode As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property


    <Category("Appearance Button")> _
    <Description("Get or Set the alignment for the text")> _
    <DefaultValue(ContentAlignment.MiddleCenter)> _
    Public Property TextAlign As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
     <Description("Get or Set the margion between the text and the button edge")> _
    <DefaultValue("2,2,2,2")> _
    Public Property TextMargin As Padding
        Get
            Return _TextMargin
        End Get
        Set(value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
     <Description("Get or Set if the Text has a shadow")> _
    <DefaultValue(False)> _
    Property TextShadowShow As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(value As Boolean)
            _TextShadowShow = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
     <Description("Get or Set the color of the Shadow Text")> _
    <DefaultValue(GetType(Color), "MidnightBlue")> _
    Property TextShadow As Color
        Get
            Return _TextShadow
        End Get
        Set(value As Color)
            _TextShadow = value
            Invalidate()
        End Set
    End Property


    <Category("Appearance Button")> _
  <Description("Get or Set the Help file message index")> _
    Property HelpIndex As String
        Get
            Return _HelpIndex
        End Get
        Set(value As String)
            _HelpIndex = value
        End Set
    End Property

    <Description("Allows the button to be locked when System_lock =true")> _
   <Category("Appearance Button")> _
    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(value As Boolean)
            _CanLock = value
        End Set
    End Property


#End Region

#Region "DisabledVariables"


    Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _DisBorderFillBlend = value
            UpdateDimBlends()
            Invalidate()
        End Set
    End Property

    <Category("Appearance Button")> _
     <Description("Get or Set the color of the disabled button Text")> _
    <DefaultValue(GetType(Color), "50, 50, 50")> _
    Public Property DisabledTextCol As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "FillType CornersProperty Custom Class"

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
   <Description("The CenterPoint and FocusScales for the ColorBlend")> _
    <Category("Appearance Button")> _
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
            Invalidate()
        End Set
    End Property

    Private Function CenterPtTrackerRectangle() As RectangleF
        ' A 10x10 designer handle is centred on the fractional point. With 0.5, 0.5 on a 90x25
        ' control it is (40, 7.5, 10, 10).
        Dim CPRect As RectangleF = New RectangleF(FocalPoints.CenterPoint().X * Me.Width - 5, FocalPoints.CenterPoint().Y * Me.Height - 5, 10, 10)
        Return CPRect
    End Function

    Private Function FocusPtTrackerRectangle() As RectangleF
        Dim FSRect As RectangleF = New RectangleF(FocalPoints.FocusScales().X * Me.Width - 5, FocalPoints.FocusScales().Y * Me.Height - 5, 10, 10)
        Return FSRect
    End Function

    <Browsable(False)> _
<Category("Shape")> _
    Public Property CenterPtTracker As DesignerRectTracker
        Get
            Return _CenterPtTracker
        End Get
        Set(value As DesignerRectTracker)
            _CenterPtTracker = value
        End Set
    End Property

    <Browsable(False)> _
    <Category("Shape")> _
    Public Property FocusPtTracker As DesignerRectTracker
        Get
            Return _FocusPtTracker
        End Get
        Set(value As DesignerRectTracker)
            _FocusPtTracker = value
        End Set
    End Property

#End Region

#Region "Button DesignerProperties for Text Underline Text"

    <Category("Appearance Button")> _
     <Description("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key.")> _
     <DefaultValue(True)> _
    Public Property UseMnemonic As Boolean
        Get
            Return _UseMnemonic
        End Get
        Set(value As Boolean)
            _UseMnemonic = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "OnPaint"
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Anti-aliasing smooths the rounded corners of the path.
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode
        LineOffset = 0.0F
        Dim MyBorderBlend As DaltaraControlClass
        Dim MyForeColor As Color
        Dim MyAuxForeColor As Color
        Dim MyTextShadow As Color

        If Enabled Then
            MyBorderBlend = _BorderFillBlend
            MyForeColor = Me.ForeColor
            MyAuxForeColor = _AuxForeColor
            MyTextShadow = _TextShadow
            ' DefaultFillType is refreshed only while the control is enabled. A disabled button
            ' keeps the fill type from its last enabled paint or the last FillType set. Before
            ' either happens it is Solid, the first enum value.
            DefaultFillType = FillType
        Else
            MyBorderBlend = _DisBorderFillBlend
            MyForeColor = _DisabledTextCol
            MyAuxForeColor = _DisabledTextCol
            MyTextShadow = GrayTheColor(_TextShadow)
        End If

        If BorderShow And BorderWidth > 0 Then
            ' With a border, the rectangle is one pixel smaller so the inset pen stays inside the
            ' client area at the right and bottom edges.
            ButtonArea = AdjustRect(New RectangleF(0!, 0!, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0!, 0!, Me.Size.Width, Me.Size.Height), Me.Padding)
        End If

        Dim border As Pen
        Dim GP As GraphicsPath = GetPath()
        ' When a BackgroundImage is set, no fill is painted. Only the border and the captions are
        ' drawn over it.
        If BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using FillBrush As Brush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(FillBrush, GP)
                    End Using

                Case eFillType.GradientPath
                    Using FillBrush As PathGradientBrush = New PathGradientBrush(GP)
                        Dim fcb As New ColorBlend
                        fcb.Colors = GetFillBlend()
                        ' Positions always come from ColorFillBlend, even when the colours come
                        ' from HLColorClick or the disabled blend. Each colour array must have the
                        ' same count as ColorFillBlend's points, or assigning InterpolationColors
                        ' fails. The defaults have three of each.
                        fcb.Positions = ColorFillBlend.iPoint
                        FillBrush.FocusScales = FocalPoints.FocusScales
                        ' CenterPoint is stored as a fraction of the control size and scaled to
                        ' pixels here. At 90x25 the default 0.5, 0.5 gives the point (45, 12.5).
                        FillBrush.CenterPoint = New PointF(Me.Width * FocalPoints.CenterPoint().X, Me.Height * FocalPoints.CenterPoint.Y)
                        FillBrush.InterpolationColors = fcb
                        e.Graphics.FillPath(FillBrush, GP)
                    End Using
                Case eFillType.GradientLinear
                    Using FillBrush As LinearGradientBrush = New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim fcb As New ColorBlend
                        fcb.Colors = GetFillBlend()
                        fcb.Positions = ColorFillBlend.iPoint
                        FillBrush.InterpolationColors = fcb
                        e.Graphics.FillPath(FillBrush, GP)
                    End Using
            End Select
        End If

        If BorderShow And BorderWidth > 0 Then
            Using BorderBrush As LinearGradientBrush = New LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim fcb As New ColorBlend
                fcb.Colors = MyBorderBlend.iColor
                fcb.Positions = MyBorderBlend.iPoint
                BorderBrush.InterpolationColors = fcb
                border = New Pen(BorderBrush, _BorderWidth)
                border.Alignment = PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(border, GP)
            border.Dispose()
        End If
        SetImageAndText(e.Graphics)
        GP.Dispose()

        Using ShadowBrush As New SolidBrush(MyTextShadow), ForeBrush As New SolidBrush(MyForeColor), AuxBrush As New SolidBrush(MyAuxForeColor), MainFormat As StringFormat = GetStringFormat(TextAlign), AuxFormat As StringFormat = GetStringFormat(AuxTextAlign)
            If TextShadowShow Then
                ' The offset is undone right after, because the main text is drawn into the same
                ' TextArea field below.
                TextArea.Offset(1, 1)
                e.Graphics.DrawString(Text, Font, ShadowBrush, TextArea, MainFormat)
                TextArea.Offset(-1, -1)
                If _Style = eStyle.Task Then
                    TextArea2.Offset(1, 1)
                    e.Graphics.DrawString(AuxText, _AuxFont, ShadowBrush, TextArea2, AuxFormat)
                    TextArea2.Offset(-1, -1)
                End If
            End If

            ' DualFormat2 draws no caption here, and Panel ignores AuxText.
            If _Style = eStyle.Panel Then
                e.Graphics.DrawString(Text, Font, ForeBrush, TextArea, MainFormat)
            ElseIf _Style = eStyle.Task Then
                e.Graphics.DrawString(Text, Font, ForeBrush, TextArea, MainFormat)
                e.Graphics.DrawString(AuxText, _AuxFont, AuxBrush, TextArea2, AuxFormat)
            End If
        End Using
    End Sub


#End Region

    Private Sub SetCurrentFont(ByVal Index As Integer)
        Try
            CurrentFont = eFont.Font(fnt(Index).Name, fnt(Index).SizeInPoints, fnt(Index).Style)
        Catch ex As Exception
            ' If fnt is Nothing or Index is out of range, Calibri 12 is used instead.
            CurrentFont = eFont.Font("Calibri", 12, FontStyle.Regular)
        End Try
    End Sub

#Region "Font Modifications"
    Private Sub ChangeFontName(ByVal fname As String)
        CurrentFont = eFont.Font(fname, CurrentFont.SizeInPoints, CurrentFont.Style)
    End Sub
    Private Sub ChangeFontSize(ByVal fsize As Integer)
        CurrentFont = eFont.Font(CurrentFont.Name, fsize, CurrentFont.Style)
    End Sub

    Private Sub ChangeFontStyle(ByVal FStyle As FontStyle, Optional ByVal Val As Integer = 1)
        If Val = 1 Then
            ' Val 1 adds the style. Any other value toggles it with Xor, so a style already set is
            ' removed.
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Or FStyle)
        Else
            CurrentFont = eFont.Font(CurrentFont.Name, CurrentFont.SizeInPoints, CurrentFont.Style Xor FStyle)
        End If
    End Sub

#End Region

#Region "Designer Support Functions"
    Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
        Dim ShadeFactor As Integer
        ' -1 marks "use the default of 50", so a shade of exactly -1 cannot be asked for. Channels
        ' are floored at 0, and alpha is dropped.
        If DisShadeFactor <> -1 Then
            ShadeFactor = DisShadeFactor
        Else
            ShadeFactor = 50
        End If

        Dim iR As Integer = C.R - ShadeFactor
        If iR < 0 Then iR = 0
        Dim iB As Integer = C.B - ShadeFactor
        If iB < 0 Then iB = 0
        Dim iG As Integer = C.G - ShadeFactor
        If iG < 0 Then iG = 0
        Return Color.FromArgb(iR, iG, iB)
    End Function


    ''' <summary>
    ''' The caller owns the returned path and must dispose it, as OnPaint does.
    ''' </summary>
    Private Function GetPath() As System.Drawing.Drawing2D.GraphicsPath
        Return GetRoundedRectPath(ButtonArea, Corners, True)
    End Function

    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim factor As Single
        ' Each pair of radii that share a side is scaled down so their sum fits that side. A width
        ' of 40 with radii 30 and 30 gives a factor of 0.667, so both become 20. When both radii
        ' are 0, the division gives Infinity, which is not below 1, so nothing changes.
        factor = butRect.Width / (c.UpperLeft + c.UpperRight)
        If factor < 1 Then
            c.UpperLeft *= (factor)
            c.UpperRight *= (factor)
        End If
        factor = butRect.Height / (c.UpperRight + c.LowerRight)
        If factor < 1 Then
            c.UpperRight *= (factor)
            c.LowerRight *= (factor)
        End If
        factor = butRect.Width / (c.LowerRight + c.LowerLeft)
        If factor < 1 Then
            c.LowerRight *= (factor)
            c.LowerLeft *= (factor)
        End If
        factor = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If factor < 1 Then
            c.UpperLeft *= (factor)
            c.LowerLeft *= (factor)
        End If
        Return c
    End Function

    Private Function GetStringFormat(ByVal ctrlalign As ContentAlignment) As StringFormat
        Dim StrForm As New StringFormat
        Select Case ctrlalign
            Case ContentAlignment.MiddleCenter
                StrForm.LineAlignment = StringAlignment.Center
                StrForm.Alignment = StringAlignment.Center
            Case ContentAlignment.MiddleLeft
                StrForm.LineAlignment = StringAlignment.Center
                StrForm.Alignment = StringAlignment.Near
            Case ContentAlignment.MiddleRight
                StrForm.LineAlignment = StringAlignment.Center
                StrForm.Alignment = StringAlignment.Far
            Case ContentAlignment.TopCenter
                StrForm.LineAlignment = StringAlignment.Near
                StrForm.Alignment = StringAlignment.Center
            Case ContentAlignment.TopLeft
                StrForm.LineAlignment = StringAlignment.Near
                StrForm.Alignment = StringAlignment.Near
            Case ContentAlignment.TopRight
                StrForm.LineAlignment = StringAlignment.Near
                StrForm.Alignment = StringAlignment.Far
            Case ContentAlignment.BottomCenter
                StrForm.LineAlignment = StringAlignment.Far
                StrForm.Alignment = StringAlignment.Center
            Case ContentAlignment.BottomLeft
                StrForm.LineAlignment = StringAlignment.Far
                StrForm.Alignment = StringAlignment.Near
            Case ContentAlignment.BottomRight
                StrForm.LineAlignment = StringAlignment.Far
                StrForm.Alignment = StringAlignment.Far
        End Select
        ' With Show, the character after & is underlined and the & is hidden. With None, the & is
        ' drawn as written.
        If _UseMnemonic Then
            StrForm.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        Else
            StrForm.HotkeyPrefix = Drawing.Text.HotkeyPrefix.None
        End If
        Return StrForm
    End Function


    Private Sub SetImageAndText(ByVal g As Graphics)
        ImageSizeUse = New Size(0, 0)
        If _Style = eStyle.Panel Then
            TextArea = AdjustRect(ButtonArea, _TextMargin)
        ElseIf _Style = eStyle.Task Then
            Dim areaHeight As Integer
            ' For Task style, the lower _AuxSpacePercent of the height goes to AuxText and the
            ' rest to Text. With a height of 24, AuxSpacePercent 25 and margins of 2, areaHeight
            ' becomes 6, so Text gets bottom padding 8. AuxText then gets top padding 18 + 2 = 20.
            areaHeight = ButtonArea.Height * _AuxSpacePercent
            ' Assigning a Single to the Integer areaHeight rounds to the nearest whole number,
            ' with halves going to the even number.
            TextArea = AdjustRect(ButtonArea, New Padding(_TextMargin.Left, _TextMargin.Top, _TextMargin.Right, areaHeight + _TextMargin.Bottom))
            areaHeight = ButtonArea.Height - (ButtonArea.Height * _AuxSpacePercent)
            TextArea2 = AdjustRect(ButtonArea, New Padding(_AuxTextMargin.Left, (areaHeight + _AuxTextMargin.Top), _AuxTextMargin.Right, _AuxTextMargin.Bottom))
        End If
    End Sub

    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ImageArea As SizeF) As PointF
        Dim p As PointF
        ' Near and Far alignments keep a 2-pixel inset from the edge.
        Select Case sf.Alignment
            Case StringAlignment.Center
                p.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                p.X = 2
            Case StringAlignment.Far
                p.X = Area.Width - ImageArea.Width - 2
        End Select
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


    Private Sub UpdateDimBlends()
        ' The clones are taken before the loop so both arrays match ColorFillBlend's length and
        ' its point positions.
        _ClickColorBlend = _ColorFillBlend.iColor.Clone
        _DisabledBlend = _ColorFillBlend.iColor.Clone
        Dim TempColor As Color
        For i = 0 To _ColorFillBlend.iColor.Length - 1
            TempColor = _ColorFillBlend.iColor(i)
            _ClickColorBlend(i) = DimTheColor(TempColor, _DimFactorClick)
            _DisabledBlend(i) = GrayTheColor(TempColor)
        Next
    End Sub

    Private Sub UpdateDimColors()
        _HoverColorSolid = DimTheColor(_ColorFillSolid, _DimFactorHover)
        _ClickColorSolid = DimTheColor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GrayTheColor(_ColorFillSolid)
    End Sub

    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color

        ' Transparent colours and a zero degree pass through unchanged. Any other result is
        ' opaque, because the three-argument FromArgb drops alpha.
        If DimColor = Color.Transparent Or DimDegree = 0 Then
            Return DimColor
        Else
            ' The same amount is added to every channel, and each channel is clamped to 0..255.
            ' For example, (200, 100, 10) with -25 gives (175, 75, 0), and with +50 gives (250,
            ' 150, 60).
            Dim R As Integer = DimColor.R + DimDegree
            Dim G As Integer = DimColor.G + DimDegree
            Dim B As Integer = DimColor.B + DimDegree

            If R > 255 Then R = 255
            If G > 255 Then G = 255
            If B > 255 Then B = 255
            If R < 0 Then R = 0
            If G < 0 Then G = 0
            If B < 0 Then B = 0

            Return Color.FromArgb(R, G, B)
        End If
    End Function

    Function GrayTheColor(ByVal GrayColor As Color) As Color
        'RGB to gray luminance conversion would involve taking the Red, 
        Dim lum As Integer 'multiply by 0.3, the Green multiplied by 0.59 and the Blue multiplied by 0.11, summing them up and replacing
        ' The weights add up to 1.0, so lum stays within 0..255. For example, (100, 200, 0) gives
        ' 30 + 118 = 148. Alpha is kept, so transparency survives greying.
        lum = (CInt(GrayColor.R) * 0.3 + CInt(GrayColor.G) * 0.59 + CInt(GrayColor.B) * 0.11)

        Return Color.FromArgb(GrayColor.A, lum, lum, lum)
    End Function

    Private Function GetFillBlend() As Color()
        If Enabled Then
            ' While highlighted, the click blend replaces the normal fill. A disabled button
            ' always uses the grey blend, whatever the highlight.
            If _HLState Then
                Return _HLColorCLick.iColor
            Else
                Return _ColorFillBlend.iColor
            End If
        Else
            ' _DisabledBlend is filled only by UpdateDimBlends. That runs from the constructor and
            ' the ColorFillBlend, BorderFillBlend, DisBorderFillBlend and DimFactor setters.
            Return _DisabledBlend
        End If
    End Function

    Private Function GetFill() As Color
        If Enabled Then
            If _HLState Then
                Return _HLColorCLickSolid
            Else
                Return _ColorFillSolid
            End If
        Else
            ' _DisabledSolid is set only by UpdateDimColors, which runs from the constructor and
            ' the ColorFillSolid and DimFactor setters.
            Return _DisabledSolid
        End If
    End Function

#End Region

#Region "Events"

    Private Sub Button_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver

    End Sub
    Private Sub Button_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus

    End Sub
    Private Sub Button_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick

    End Sub
    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A press is refused when the button itself is locked, or when the session user is locked
        ' and this button allows locking. A refused press is still written to the audit log.
        If Locked Or (CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & "Arrow")
        Else

            ' The logoff timer is reset before the help-mode check, so a press that only picks a
            ' help topic still counts as user activity.
            ActiveSession.SetNextLogoff(0)
            TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & "Arrow"
            ' In help mode the press is not marked, so the matching MouseUp opens help instead of
            ' logging a button release.
            If Declarations.Help_ButMode = True Then
                Exit Sub
            End If
            ButPressed = True
            ' A Panel button never raises ButCLick or starts the repeat timer. Only Task and
            ' DualFormat2 buttons act on a press.
            If Style <> eStyle.Panel And Not Locked Then
                RaiseEvent ButCLick(Me, e)
                HLState = True
                ' ScrollPause is read only here, so changing it while the button is held has no
                ' effect until the next press. A value of 0 or less makes the timer assignment
                ' fail.
                Timer_Click.Interval = ScrollPause
                Timer_Click.Enabled = True
            End If
            ' Refresh paints the highlight straight away, before the audit write, so the user sees
            ' the press without waiting on the log.
            Refresh()
            SysAudit.WriteAuditButton(TempDat)

        End If
    End Sub
    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

    End Sub
    Private Sub Button_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave

    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' Help mode is checked before ButPressed, so while it is active every release opens help
        ' for this button's HelpIndex. Help mode is cleared first, so the next press acts as a
        ' normal button.
        If Declarations.Help_ButMode = True Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")
            Declarations.ActiveHelpBut_New.Flashrate = 0
            Declarations.ActiveHelpBut_New.HLState = False
            Declarations.Help_ButMode = False

            Dim HelpForm As New frmHelp
            HelpForm.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
            ' The help dialog is modal, so this handler does not return until the user closes it.
            HelpForm.ShowDialog()
            HelpForm.Dispose()
            HelpForm = Nothing
            Exit Sub
        Else
            ' The repeat timer is stopped and the release is logged only when the press started
            ' here and was accepted. Releases of refused presses are not logged.
            If ButPressed = True Then
                TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & "Arrow"
                Timer_Click.Enabled = False
                HLState = False
                SysAudit.WriteAuditButton(TempDat)
            End If
            ButPressed = False
        End If
    End Sub
    Private Sub Button_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Trackers are moved only at design time, where the handles are shown. At run time they
        ' are not used when painting.
        If Me.DesignMode Then
            CenterPtTracker.TrackerRectangle = CenterPtTrackerRectangle()
            FocusPtTracker.TrackerRectangle = FocusPtTrackerRectangle()
        End If
    End Sub

#Region "Timers"
    ''' <summary>
    ''' The field is toggled instead of the property so each tick causes a single Invalidate. Each
    ''' tick flips the highlight, which makes the button flash.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If _HLState Then
            _HLState = False
        Else
            _HLState = True
        End If

        Invalidate()
    End Sub
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer_Click.Tick
        ' If the control is disabled while the button is held, repeating stops and the highlight
        ' is cleared at once. ButPressed stays set until MouseUp.
        If Enabled Then
            ' Repeated clicks pass Nothing as the MouseEventArgs, so ButCLick handlers must not
            ' read e without checking it. Only the first click, raised from MouseDown, carries
            ' real mouse data.
            RaiseEvent ButCLick(Me, Nothing)
            ' Each repeat shortens the next wait by ScrollAccelRate, with a floor of 100 ms. For
            ' example, ScrollPause 300 and ScrollAccelRate 50 give gaps of 300, 250, 200, 150,
            ' 100, 100 ms and so on. A rate of 0 repeats at a steady ScrollPause. The floor also
            ' keeps the interval positive, which a Forms timer requires.
            Timer_Click.Interval -= _ScrollAccelRate
            If Timer_Click.Interval < 100 Then Timer_Click.Interval = 100
        Else
            Timer_Click.Enabled = False
            HLState = False
        End If
    End Sub
#End Region
#End Region

End Class
