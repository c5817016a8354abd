#Region "Imports"
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Design
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Threading
#End Region

#Region "Button"

''' <summary>
''' Good Job Button Class
''' </summary>
Public Class but_KB_Button
    Inherits Control
    Implements ICloneable


    ''' <summary>
    ''' Paint and the fill choice only test for Down. A press sets it, a release sets Up, and
    ''' changing HLState resets it to None.
    ''' </summary>
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private LineOffset As Single = 0
    Private Imagept As PointF
    Private ButtonArea As RectangleF
    Private TextArea, TextArea2, TextArea3, TextArea4 As RectangleF
    Private ImageArea As RectangleF
    Private ImageSizeUse As Size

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

#Region "Enums"
    Public Enum eMouseDrawState As Integer
        None = 0
        Over = 1
        Down = 2
        Up = 3
        Selected = 4
        UnSelected = 5
        Move = 6
        Help = 7
        Draging = 8
    End Enum

    Public Enum eFillType As Integer
        Solid = 0
        GradientLinear = 1
        GradientPath = 2
    End Enum

    Public Enum eShape
        Ellipse
        Rectangle
    End Enum

    Public Enum eStyle
        Button
    End Enum

    Public Enum eHLStyle
        KeyBoard
    End Enum

#End Region

#Region "Events"

    Public Event SideImageClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Event ButCLick(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
    Public Event ButCLickRight(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
    Public Event ButHeldDown(ByVal sender As Object)
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)

#End Region

#Region "Properties"

    Private Const WM_LBUTTONDBLCLK = &H203

    Private StartYVal, StartXVal As Single
    Dim fnt() As Font
    Dim fcolor() As Color

    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Private components As System.ComponentModel.IContainer
    Private CurrentFont As Font
    Friend WithEvents DCTimer As System.Windows.Forms.Timer

    Private ButPressed As Boolean
    Private But_HeldDown As Boolean

    Private starttime As DateTime
    Private EndTime As DateTime
    Private Span As TimeSpan

#Region "Appearance"

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Appearance Button"), Description("Get or Set the Corner Radii")> _
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property
    Private _Corners As New CornersProperty(6)
#End Region

#Region "Behavior"

    Private _Shape As eShape = eShape.Rectangle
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
    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As eStyle)
            _Style = value
            Invalidate()
        End Set
    End Property

    Private _canLockButton As Boolean = False
    Public Property CanLockButton() As Boolean
        Get
            Return _canLockButton
        End Get
        Set(ByVal value As Boolean)
            _canLockButton = value
        End Set
    End Property

    Private _HLStyle As eHLStyle = eHLStyle.KeyBoard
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
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            ' Resetting MouseDrawState leaves HLState alone to decide between the normal and
            ' click fills on the next paint.
            MouseDrawState = eMouseDrawState.None
            Invalidate()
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
#End Region

#Region "Border"

    Private _DimFactorClick As Integer = -25
    Public Property DimFactorClick() As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(ByVal value As Integer)
            _DimFactorClick = value
            ' Both derived sets read DimFactorClick, so both have to be rebuilt when it
            ' changes.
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

    Private _BorderColor As Color = Color.Black
    Public Property BorderColor() As Color
        Get
            Return _BorderColor
        End Get
        Set(ByVal value As Color)
            _BorderColor = value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property
#End Region

#Region "Fill"

    Private _FillType As eFillType = eFillType.GradientLinear
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal value As eFillType)
            _FillType = value
            ' OnPaint picks the brush from DefaultFillType, so this setter keeps it in step
            ' with FillType.
            DefaultFillType = _FillType
            Invalidate()
        End Set
    End Property

    Private _FillTypeLinear As LinearGradientMode = LinearGradientMode.Vertical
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

    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.White, Color.DarkGray, Color.Black}, New Single() {0.0F, 0.5F, 1.0F})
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

#End Region

#Region "Highlight Click"
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0.0F, 0.5F, 1.0F})
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            _HLColorCLick = value
            Invalidate()
        End Set
    End Property

    Private _HLColorCLickSolid As Color = SystemColors.Control
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As Color)
            _HLColorCLickSolid = value
        End Set
    End Property

    Public defaultHLColorCLickSolid As Color = SystemColors.Control
#End Region

#Region "Text"
    Private _Text As String = ""

    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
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

    Private _AuxFont As New Font("Calibri", SysTools.sn(10), FontStyle.Regular)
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

    Private _AuxTextMargin As New Padding(2)
    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal value As Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property

    Private _AuxSpacePercent As Single
    Public Property AuxSpacePercent() As Single
        Get
            Return _AuxSpacePercent * 100.0F
        End Get
        Set(ByVal value As Single)
            ' The value is stored as a fraction but read and written as a percentage, so
            ' setting 30 keeps 0.3.
            _AuxSpacePercent = value / 100.0F
            Invalidate()
        End Set
    End Property

    Private _TextSmoothingMode As TextRenderingHint = TextRenderingHint.ClearTypeGridFit
    Public Property TextSmoothingMode() As TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As TextRenderingHint)
            _TextSmoothingMode = value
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

    Private _TextMargin As New Padding(2)
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property

    Private _TextShadowShow As Boolean = False
    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal value As Boolean)
            _TextShadowShow = value
            Invalidate()
        End Set
    End Property

    Private _TextShadow As Color = Color.MidnightBlue
    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal value As Color)
            _TextShadow = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Other"

    Private _HelpIndex As String
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal value As String)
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

#End Region

#Region "Disabled"

    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})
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

#End Region

    Private _FocalPoints As New cFocalPoints(0.5F, 0.5F, 0.0F, 0.0F)
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Appearance Button"), Description("The CenterPoint and FocusScales for the ColorBlend")> _
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            Invalidate()
        End Set
    End Property

    Private _UseMnemonic As Boolean = True
    <Category("Appearance Button"), DefaultValue(True), _
    Description("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key.")> _
     Public Property UseMnemonic() As Boolean
        Get
            Return _UseMnemonic
        End Get
        Set(ByVal value As Boolean)
            _UseMnemonic = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    '''    Paints the Button
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode

        LineOffset = 0.0F
        Dim DrawColor, DrawStrColor As Color
        Dim DrawBoderSize As Integer
        Dim Cacenter As Color
        Dim DisShadow As Color

        If Enabled And Locked = False Then
            DrawColor = BorderColor
            DrawStrColor = ForeColor
            Cacenter = _AuxForeColor
            DisShadow = _TextShadow
            DefaultFillType = _FillType
            DrawBoderSize = BorderWidth
        ElseIf Enabled = False Or Locked = True Then
            DrawColor = _DisabledSolid
            DrawStrColor = _DisabledTextCol
            Cacenter = _DisabledTextCol
            DisShadow = GroupColors.GrayTheColor(_TextShadow)
            DrawBoderSize = 1
        End If

        If BorderShow And DrawBoderSize > 0 Then
            ' One pixel comes off the width and height so the right and bottom border pixels
            ' fall inside the client area. A 90x25 control with no padding gets an 89x24 path.
            ButtonArea = AdjustRect(New RectangleF(0, 0, (Size.Width - 1), (Size.Height - 1)), Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If

        Dim RButtonPath As Drawing2D.GraphicsPath = GetPath()

        'Draw the background fill
        If BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using fillbrush As Brush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(fillbrush, RButtonPath)
                    End Using
                Case eFillType.GradientPath
                    Using FillBrush As New PathGradientBrush(RButtonPath)
                        Dim iBlend As New ColorBlend
                        iBlend.Colors = GetFillBlend()
                        ' The positions always come from ColorFillBlend, but the colors may
                        ' come from HLColorClick or the disabled blend. So every blend in use
                        ' needs exactly as many colors as ColorFillBlend has positions, and
                        ' GDI+ throws on a mismatch. It also requires the positions to start
                        ' at 0 and end at 1. The defaults all have three entries at 0, 0.5 and
                        ' 1.
                        iBlend.Positions = ColorFillBlend.iPoint
                        FillBrush.FocusScales = FocalPoints.FocusScales
                        ' CenterPoint holds fractions of the control size, not of ButtonArea.
                        ' With 0.5, 0.5 on a 90x25 control the center is (45, 12.5).
                        FillBrush.CenterPoint = New PointF(Width * FocalPoints.CenterPoint.X, Height * FocalPoints.CenterPoint.Y)
                        FillBrush.InterpolationColors = iBlend
                        e.Graphics.FillPath(FillBrush, RButtonPath)
                    End Using
                Case eFillType.GradientLinear
                    ' The two white colors are placeholders that InterpolationColors replaces.
                    ' The constructor throws if ButtonArea has zero width or height, which
                    ' happens once Padding takes up the whole control.
                    Using FillBrush As New LinearGradientBrush(ButtonArea, Color.White, Color.White, FillTypeLinear)
                        Dim iBlend As New ColorBlend
                        iBlend.Colors = GetFillBlend()
                        ' The same length rule as the path gradient applies here.
                        iBlend.Positions = ColorFillBlend.iPoint
                        FillBrush.InterpolationColors = iBlend
                        e.Graphics.FillPath(FillBrush, RButtonPath)
                    End Using
            End Select
        End If

        'Draw Border
        If BorderShow And BorderWidth > 0 Then
            ' The pen width comes from DrawBoderSize, which is 1 whenever the control is
            ' disabled or locked, whatever BorderWidth says.
            Dim BorderPen As New Pen(DrawColor, DrawBoderSize)
            ' Inset keeps the whole stroke inside the path, so a wider border grows inward
            ' instead of being clipped at the control edge.
            BorderPen.Alignment = Drawing2D.PenAlignment.Inset
            e.Graphics.DrawPath(BorderPen, RButtonPath)
            BorderPen.Dispose()
        End If
        'Draw ImageTextIcon
        SetImageAndText(e.Graphics)

        RButtonPath.Dispose()
        Using TextBrush As New SolidBrush(DrawStrColor), TextFormat As StringFormat = GetStringFormat(TextAlign)
            e.Graphics.DrawString(Text, Font, TextBrush, TextArea, TextFormat)
        End Using

    End Sub

    ''' <summary>
    ''' The factor is subtracted from each RGB channel, clamping at 0. Alpha is dropped, so the
    ''' result is always opaque. With the default 50, (120, 30, 200) becomes (70, 0, 150). -1
    ''' marks the default, so it cannot be passed as a real factor. A negative factor has no
    ''' upper clamp, and a channel above 255 makes Color.FromArgb throw.
    ''' </summary>
    Private Function GetShadeColor(ByVal C As Color, Optional DisShadeFactor As Integer = -1) As Color
        Dim dimcolor As Color
        Dim ShadeFactor As Integer
        If DisShadeFactor <> -1 Then
            ShadeFactor = DisShadeFactor
        Else
            ShadeFactor = 50
        End If

        Dim R As Integer = C.R - ShadeFactor
        If R < 0 Then R = 0
        Dim B As Integer = C.B - ShadeFactor
        If B < 0 Then B = 0
        Dim G As Integer = C.G - ShadeFactor
        If G < 0 Then G = 0
        dimcolor = Color.FromArgb(R, G, B)
        Return dimcolor
    End Function

    Private Function GetPath() As Drawing2D.GraphicsPath
        Dim PPath As New Drawing2D.GraphicsPath

        Select Case _Shape
            Case eShape.Ellipse
                PPath.AddEllipse(ButtonArea)
            Case eShape.Rectangle
                PPath.Dispose()
                PPath = GetRoundedRectPath(ButtonArea)
        End Select
        Return PPath
    End Function

    ''' <summary>
    ''' When two radii on a side add up to more than that side, both are scaled by the same
    ''' ratio. Example: width 20 with UpperLeft 15 and UpperRight 15 gives a ratio of 0.667, so
    ''' both become 10. Sides are checked top, right, bottom, left, and later checks see radii
    ''' already reduced. CInt rounds halves to even, so 2.5 becomes 2.
    ''' </summary>
    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim ratio As Single

        ' Check top side of control
        ratio = butRect.Width / (c.UpperLeft + c.UpperRight)
        If ratio < 1 Then
            c.UpperLeft = CInt(c.UpperLeft * ratio)
            c.UpperRight = CInt(c.UpperRight * ratio)
        End If

        ' Check right side of control
        ratio = butRect.Height / (c.UpperRight + c.LowerRight)
        If ratio < 1 Then
            c.UpperRight = CInt(c.UpperRight * ratio)
            c.LowerRight = CInt(c.LowerRight * ratio)
        End If

        ' Check bottom side of control
        ratio = butRect.Width / (c.LowerRight + c.LowerLeft)
        If ratio < 1 Then
            c.LowerRight = CInt(c.LowerRight * ratio)
            c.LowerLeft = CInt(c.LowerLeft * ratio)
        End If

        ' Check left side of control
        ratio = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If ratio < 1 Then
            c.UpperLeft = CInt(c.UpperLeft * ratio)
            c.LowerLeft = CInt(c.LowerLeft * ratio)
        End If

        Return c
    End Function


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
        If _UseMnemonic Then
            sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show
        Else
            sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None
        End If

        Return sf
    End Function

    ''' <summary>
    ''' TextArea comes from the text margin and TextArea2 from the auxiliary margin. While the
    ''' button is pressed, the auxiliary area moves down 1 pixel.
    ''' </summary>
    Private Sub SetImageAndText(ByVal g As Graphics)
        PressedOffset = 0
        If MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1
        End If

        TextArea = AdjustRect(ButtonArea, _TextMargin)

        ' The left inset is the part of the height not reserved by AuxSpacePercent. A 24 px
        ' area at 25 % gives 24 - 6 = 18 px, to which the margin's Left is added.
        Dim sc As Integer = CInt(ButtonArea.Height - ButtonArea.Height * _AuxSpacePercent)
        With _AuxTextMargin
            g.MeasureString(AuxText, AuxFont)
            TextArea2 = AdjustRect(ButtonArea, New Padding(sc + .Left, .Top, .Right, .Bottom))
            TextArea2.Y += PressedOffset
        End With

    End Sub

    ''' <summary>
    ''' The pressed and disabled blends are rebuilt from ColorFillBlend with one entry per
    ''' color, so they always match its length. A factor of 0 means "use DimFactorClick", so a
    ''' real factor of 0 cannot be requested.
    ''' </summary>
    Private Sub UpdateDimBlends(Optional ByVal dimmingfactor As Integer = 0)
        If dimmingfactor = 0 Then
            dimmingfactor = _DimFactorClick
        End If
        ' Cloning a Color array copies the values because Color is a structure, so writes to
        ' these arrays never reach ColorFillBlend.
        _ClickColorBlend = _ColorFillBlend.iColor.Clone
        _DisabledBlend = _ColorFillBlend.iColor.Clone
        Dim indx As Integer
        For indx = 0 To _ColorFillBlend.iColor.Length - 1
            Dim basecolor As Color = _ColorFillBlend.iColor(indx)
            _ClickColorBlend(indx) = GroupColors.DimTheColor(basecolor, dimmingfactor)
            _DisabledBlend(indx) = GroupColors.GrayTheColor(basecolor)
        Next
    End Sub

    Private Sub UpdateDimColors()
        _ClickColorSolid = GroupColors.DimTheColor(_ColorFillSolid, _DimFactorClick)
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)
    End Sub

    ''' <summary>
    ''' The click blend is used while the button is pressed or HLState is on, and the normal
    ''' blend otherwise. A disabled or locked button gets the grayed copy of ColorFillBlend.
    ''' </summary>
    Private Function GetFillBlend() As Color()
        Dim origenable As Boolean = False
        Dim thiscolor() As Color
        If Enabled And Locked = False Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                thiscolor = _HLColorCLick.iColor
            Else
                thiscolor = _ColorFillBlend.iColor
            End If
        Else
            thiscolor = _DisabledBlend
        End If

        Return thiscolor
    End Function

    ''' <summary>
    ''' This is the solid-fill version of the same choice: the click color while pressed or
    ''' highlighted, and the gray derived from ColorFillSolid when disabled or locked.
    ''' </summary>
    Private Function GetFill() As Color
        Dim NewColor As Color
        If Enabled And Locked = False Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                NewColor = _HLColorCLickSolid
            Else
                NewColor = _ColorFillSolid
            End If
        ElseIf Enabled = False Or Locked = True Then
            NewColor = _DisabledSolid
        End If

        Return NewColor
    End Function

    ''' <summary>
    ''' The rectangle shrinks by the total padding and shifts by its left and top values. A
    ''' 90x25 rectangle with Padding(2) becomes 86x21 at (2, 2). Nothing clamps the result, so
    ''' padding larger than the rectangle gives a negative size.
    ''' </summary>
    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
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

    ''' <summary>
    ''' The outline is built clockwise starting from the top edge. Each straight edge is
    ''' shortened by the radii of the two corners at its ends.
    ''' </summary>
    Private Function GetRoundedRectPath(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath
        Dim rectPath As New Drawing2D.GraphicsPath
        Dim x As Integer = CInt(BaseRect.X)
        Dim y As Integer = CInt(BaseRect.Y)
        Dim pathWidth As Integer = CInt(BaseRect.Width)
        Dim pathHeight As Integer = CInt(BaseRect.Height)
        Dim c As CornersProperty = CheckCorners(Corners, BaseRect)
        Dim side As Integer
        Dim corner As Integer

        With rectPath
            ' Top side - left to right
            side = c.UpperLeft
            corner = c.UpperRight
            .AddLine(x + side, y, x + pathWidth - corner, y)

            ' Upper right corner
            If corner > 0 Then
                ' GDI+ arcs take a bounding box, so the radius is doubled into a diameter.
                ' Angles run clockwise from the positive x-axis, with 270 pointing up.
                corner *= 2
                .AddArc(x + pathWidth - corner, y, corner, corner, 270, 90)
            End If
            ' Right side - top to bottom
            side = c.UpperRight
            corner = c.LowerRight
            .AddLine(x + pathWidth, y + side, x + pathWidth, y + pathHeight - corner)

            ' Lower right corner
            If corner > 0 Then
                corner *= 2
                .AddArc(x + pathWidth - corner, y + pathHeight - corner, _
                   corner, corner, 0, 90)
            End If

            ' Bottom side - right to left
            side = c.LowerRight
            corner = c.LowerLeft
            .AddLine(x + pathWidth - side, y + pathHeight, x + corner, y + pathHeight)

            ' Lower left corner
            If corner > 0 Then
                corner *= 2
                .AddArc(x, y + pathHeight - corner, corner, corner, 90, 90)
            End If

            ' Left side - bottom to top
            side = c.LowerLeft
            corner = c.UpperLeft
            .AddLine(x, y + pathHeight - side, x, y + corner)

            ' Upper left corner
            If corner > 0 Then
                corner *= 2
                .AddArc(x, y, corner, corner, 180, 90)
            End If
            ' Close path
            side = c.UpperLeft
            corner = c.UpperRight
            ' Repeating the top edge brings the outline back to where it began, closing the
            ' shape without a CloseFigure call.
            .AddLine(x + side, y, x + pathWidth - corner, y)
        End With
        Return rectPath
    End Function

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Do_MouseDown()
    End Sub

    ''' <summary>
    ''' A press on an unlocked button raises ButCLick immediately rather than on release. It
    ''' passes Nothing as the MouseEventArgs, so handlers must not read e. The hold timer only
    ''' starts when CanLockButton is set.
    ''' </summary>
    Private Sub Do_MouseDown()
        If Locked = False Then
            ButPressed = True
            If _HLStyle = eHLStyle.KeyBoard Then
                MouseDrawState = eMouseDrawState.Down
                TempDat = TempDat & vbTab & " (ButClick Event)"
                If CanLockButton = True Then
                    DCTimer.Enabled = True
                End If
                ' This resets the solid highlight to its default, undoing the RoyalBlue that a
                ' previous hold left behind.
                _HLColorCLickSolid = defaultHLColorCLickSolid
                _HLState = True
                Invalidate()
                RaiseEvent ButCLick(Me, Nothing)
            End If
        End If
        ' Refresh paints synchronously, and only after the ButCLick handlers have returned, so
        ' the pressed look appears once they finish. It repaints even when the button is
        ' locked.
        Refresh()
    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Do_MouseUp()
    End Sub

    ''' <summary>
    ''' After a hold, the release is swallowed: ButMouseUp is not raised and the highlight stays
    ''' as the hold left it. Otherwise, a release following a press on the unlocked button
    ''' restores the Up look and raises ButMouseUp with Nothing as e.
    ''' </summary>
    Private Sub Do_MouseUp()
        ' Stopping the timer first cancels a hold whose delay has not yet run out.
        DCTimer.Enabled = False
        If But_HeldDown = True Then
            But_HeldDown = False
            Exit Sub
        End If
        If ButPressed And Locked = False Then
            If _HLStyle = eHLStyle.KeyBoard Then
                MouseDrawState = eMouseDrawState.Up
                DCTimer.Enabled = False
                _HLColorCLickSolid = defaultHLColorCLickSolid
                _HLState = False
                Invalidate()
                RaiseEvent ButMouseUp(Me, Nothing)
            End If
        End If
        ButPressed = False
        Refresh()
    End Sub

    Private Sub Button_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Me.DesignMode Then
        Else
        End If
    End Sub

#End Region

#Region "WinForm Generated Methods"

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.DCTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' This fires at most once per press because the timer turns itself off. The solid
    ''' highlight switches to RoyalBlue. But_HeldDown is set only after the handlers return, and
    ''' it makes the next MouseUp exit early.
    ''' </summary>
    Private Sub DCTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DCTimer.Tick
        DCTimer.Enabled = False
        HLColorClickSolid = Color.RoyalBlue
        Invalidate()
        RaiseEvent ButHeldDown(Me)
        But_HeldDown = True
    End Sub


#End Region

#Region "Class Initialization"

    ''' <summary>
    ''' The defaults are a 90x25 button with bold white text on a transparent background. The
    ''' hold timer stays off until a press starts it.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        InitializeComponent()
        UpdateDimBlends()
        ' SupportsTransparentBackColor must be on before the BackColor = Color.Transparent
        ' assignment below. Control rejects a transparent back color with an ArgumentException
        ' unless this style is set.
        SetStyle(ControlStyles.ResizeRedraw Or _
            ControlStyles.SupportsTransparentBackColor Or _
            ControlStyles.AllPaintingInWmPaint Or _
            ControlStyles.DoubleBuffer Or _
            ControlStyles.UserPaint, True)

        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = New Font("Arial", 10, FontStyle.Bold)
        DCTimer.Enabled = False
        ' The hold delay is the system double-click time plus 50 ms, so a fast second click
        ' never counts as a hold. With the usual 500 ms setting, ButHeldDown fires 550 ms
        ' after the press.
        DCTimer.Interval = GetDoubleClickTime() + 50
    End Sub

    <DllImport("user32", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function GetDoubleClickTime() As Integer
    End Function

#End Region

#Region "ICloneable Members"

    ''' <summary>
    ''' MemberwiseClone is shallow, so the clone shares every reference-typed member with this
    ''' button. That includes the timers, fonts, blend objects and any attached event handlers.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
#End Region

End Class

#End Region
