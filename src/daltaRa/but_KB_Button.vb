Imports System.ComponentModel

Public Class but_KB_Button
    Inherits Control
    Implements ICloneable


    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private Imagept As PointF
    Private ButtonArea As RectangleF
    Private TextArea As RectangleF
    Private TextArea2 As RectangleF
    Private TextArea3 As RectangleF
    Private TextArea4 As RectangleF
    Private ImageArea As RectangleF
    Private ImageSizeUse As Size
    Private LineOffset As Single = 0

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

    Public Event SideImageClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
    Private StartYVal As Single
    Private StartXVal As Single
    Public Event ButCLick(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
    Public Event ButCLickRight(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
    Public Event ButHeldDown(ByVal sender As Object)
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)

    Private Const WM_LBUTTONDBLCLK As Int32 = &H203 'Double click

    ' - Send Message API Function to get Double-Click time
    ' The SendMessage function sends a message to a window or windows. It calls the window procedure for the specified window and does not return until the window procedure has processed the message.
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
                (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    ' The GetDoubleClickTime function returns the current double-click time for the mouse. A double-click is a series of two clicks of the mouse button, the second occurring within
    ' a specified time after the first. The double-click time is the maximum number of milliseconds that may occur between the first and second click of a double-click.
    Public Declare Function GetDoubleClickTime Lib "user32.dll" () As Integer


    Private fnt() As System.Drawing.Font
    Private fcolor() As System.Drawing.Color

    Private CurrentFont As Font

    Private ButPressed As Boolean
    Private But_HeldDown As Boolean
    Dim starttime As Date
    Dim EndTime As Date
    Dim Span As System.TimeSpan

#Region "Constructors"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' SupportsTransparentBackColor has to be set before BackColor is set to Transparent below;
        ' otherwise that assignment throws. DoubleBuffer with AllPaintingInWmPaint and UserPaint
        ' makes OnPaint draw everything off-screen.
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or _
           ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or _
           ControlStyles.DoubleBuffer, True)

        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
        UpdateDimBlends(0)

        DCTimer.Enabled = False
        ' The hold threshold is the system double-click time plus 50 ms. With the Windows default
        ' of 500 ms this gives 550 ms.
        DCTimer.Interval = DoubleClickTime() + 50

    End Sub

    ''' <summary>
    ''' user32's GetDoubleClickTime; where there is no user32 (Mono off Windows) the same setting
    ''' comes from SystemInformation.
    ''' </summary>
    Private Shared Function DoubleClickTime() As Integer
        Try
            Return GetDoubleClickTime()
        Catch ex As EntryPointNotFoundException
            Return SystemInformation.DoubleClickTime
        Catch ex As DllNotFoundException
            Return SystemInformation.DoubleClickTime
        End Try
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is shallow, so the copy shares reference fields such as fonts, blends
        ' and timers with the source.
        Return MyBase.MemberwiseClone()
    End Function

    Public Function GetMouseButtons() As System.Windows.Forms.MouseButtons
        ' Control.MouseButtons reports the current state of the mouse buttons for the whole
        ' system, not only presses on this control.
        Return Control.MouseButtons
    End Function

#End Region


#Region "Properties"

    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
   CategoryAttribute("Appearance Button"), _
   DescriptionAttribute("Get or Set the Corner Radii")> _
    Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Me.Invalidate()
        End Set
    End Property
    Private _Corners As New CornersProperty(6)

    Enum eMouseDrawState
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

    Enum eShape
        Ellipse
        Rectangle
    End Enum
    Property Shape() As eShape
        Get
            Return _Shape
        End Get
        Set(ByVal Value As eShape)
            _Shape = Value
            Me.Invalidate()
        End Set
    End Property
    Private _Shape As eShape = eShape.Rectangle

    Enum eStyle
        Button
    End Enum
    Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal Value As eStyle)
            _Style = Value
            Me.Invalidate()
        End Set
    End Property
    Private _Style As eStyle = eStyle.Button

    Property CanLockButton() As Boolean
        Get
            Return _canLockButton
        End Get
        Set(ByVal Value As Boolean)
            _canLockButton = Value
        End Set
    End Property
    Private _canLockButton As Boolean = False

    Enum eHLStyle
        List
        KeyBoard
    End Enum
    Property HLStyle() As eHLStyle
        Get
            Return _HLStyle
        End Get
        Set(ByVal Value As eHLStyle)
            _HLStyle = Value
            Me.Invalidate()
        End Set
    End Property
    Private _HLStyle As eHLStyle = eHLStyle.KeyBoard

    Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal Value As Boolean)
            ' Setting HLState also clears the pressed draw state.
            _HLState = Value
            MouseDrawState = eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property
    Private _HLState As Boolean = False


    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            _AuthLocked = False
            Me.Invalidate()
        End Set
    End Property
    Private _Locked As Boolean = False
    Private _AuthLocked As Boolean = False

    Public Property AuthTask() As Common.EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As Common.EnumPermission)
            ' Invalidate makes the next paint re-check authority for the new task.
            _AuthTask = value
            Me.Invalidate()
        End Set
    End Property
    Private _AuthTask As Common.EnumPermission = 0


    Public Property DimFactorClick() As Integer
        Get
            Return Me._DimFactorClick
        End Get
        Set(ByVal value As Integer)
            Me._DimFactorClick = value
            UpdateDimBlends(0)
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property
    Private _DimFactorClick As Integer = -25


    Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal Value As Boolean)
            _BorderShow = Value
            Me.Invalidate()
        End Set
    End Property
    Private _BorderShow As Boolean = True

    Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Me.Invalidate()
        End Set
    End Property
    Private _BorderWidth As Integer = 1

    Property BorderColor() As Color
        Get
            Return _BorderColor
        End Get
        Set(ByVal Value As Color)
            _BorderColor = Value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property
    Private _BorderColor As Color = Color.Black

    Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal Value As eFillType)
            _FillType = Value
            ' OnPaint overwrites DefaultFillType with FillType whenever the user is authorised.
            DefaultFillType = _FillType
            Me.Invalidate()
        End Set
    End Property
    Private _FillType As eFillType = eFillType.GradientLinear

    Property FillTypeLinear() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal Value As System.Drawing.Drawing2D.LinearGradientMode)
            _FillTypeLinear = Value
            Me.Invalidate()
        End Set
    End Property
    Private _FillTypeLinear As System.Drawing.Drawing2D.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical

    Public Property ColorFillSolid() As System.Drawing.Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _ColorFillSolid = Value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property
    Private _ColorFillSolid As System.Drawing.Color = SystemColors.Control

    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _ColorFillBlend = Value

            UpdateDimBlends(0)
            Me.Invalidate()
        End Set
    End Property
    Private _ColorFillBlend As New DaltaraControlClass( _
           New Color() {Color.White, Color.DarkGray, Color.Black}, _
           New Single() {0.0F, 0.5F, 1.0F})

    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal value As DaltaraControlClass)
            _HLColorCLick = value
        End Set
    End Property
    Private _HLColorCLick As New DaltaraControlClass( _
        New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
        New Single() {0.0F, 0.5F, 1.0F})

    Public Property HLColorClickSolid() As System.Drawing.Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal value As System.Drawing.Color)
            _HLColorCLickSolid = value
        End Set
    End Property
    Private _HLColorCLickSolid As System.Drawing.Color = SystemColors.Control

    Public defaultHLColorCLickSolid As System.Drawing.Color = SystemColors.Control

    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Me.Invalidate()
        End Set
    End Property
    Private _Text As String = ""

    Public Property AuxText() As String
        Get
            Return _AuxText
        End Get
        Set(ByVal Value As String)
            _AuxText = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxText As String = ""

    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal Value As Font)
            _AuxFont = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxFont As System.Drawing.Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)

    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal Value As Color)
            _AuxForeColor = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxForeColor As Color = Color.Gray

    Public Property AuxTextAlign() As System.Drawing.ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            _AuxTextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter

    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal Value As Padding)
            _AuxTextMargin = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxTextMargin As New Padding(2)

    ''' <summary>
    ''' The property exposes a percentage and the field stores a fraction. For example, 25 is stored
    ''' as 0.25.
    ''' </summary>
    Public Property AuxSpacePercent() As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(ByVal value As Single)
            _AuxSpacePercent = value / 100
            Me.Invalidate()
        End Set
    End Property
    Private _AuxSpacePercent As Single

    Public Property TextSmoothingMode() As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = Value
            Me.Invalidate()
        End Set
    End Property
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

    Public Property TextAlign() As System.Drawing.ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            _TextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter

    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As Padding)
            _TextMargin = Value
            Me.Invalidate()
        End Set
    End Property
    Private _TextMargin As New Padding(2)

    Public Property TextShadowShow() As Boolean
        Get
            Return _TextShadowShow
        End Get
        Set(ByVal Value As Boolean)
            _TextShadowShow = Value
            Me.Invalidate()
        End Set
    End Property
    Private _TextShadowShow As Boolean = False

    Public Property TextShadow() As Color
        Get
            Return _TextShadow
        End Get
        Set(ByVal Value As Color)
            _TextShadow = Value
            Me.Invalidate()
        End Set
    End Property
    Private _TextShadow As Color = System.Drawing.Color.MidnightBlue

    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal Value As String)
            _HelpIndex = Value
        End Set
    End Property
    Private _HelpIndex As String

    Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal Value As Boolean)
            _CanLock = Value
        End Set
    End Property
    Private _CanLock As Boolean = True

    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _DisBorderFillBlend = Value
            UpdateDimBlends(0)
            Me.Invalidate()
        End Set
    End Property
    Private _DisBorderFillBlend As DaltaraControlClass = New DaltaraControlClass( _
                            New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, _
                            New Single() {0.0F, 1.0F})

    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Me.Invalidate()
        End Set
    End Property
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)

    ' Make this one is needed to EmulateBlend or any gradients that use a focus point.
    ' This one is far more complicated in setting up than a normal property.
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
    CategoryAttribute("Appearance Button"), _
    DescriptionAttribute("The CenterPoint and FocusScales for the ColorBlend")> _
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal Value As cFocalPoints)
            _FocalPoints = Value
            Me.Invalidate()
        End Set
    End Property
    Private _FocalPoints As New cFocalPoints(0.5F, 0.5F, 0.0F, 0.0F)

    ''' <summary>
    ''' Gets or sets a value that indicates whether an ampersand (&) included in the Text property should be interpreted as
    '''     an access key prefix character.
    ''' </summary>
    ''' <value><c>True</c> if an ampersand (&) included in the Text property should be interpreted as an access key prefix
    '''     character; otherwise, 
    ''' 	<c>False</c>. The default is False.</value>
    ''' <remarks>If the property is set to True, the first character proceeded by an ampersand (&) will be used as the mnemonic
    '''     key. (Ex, "&Start Program")</remarks>
    <CategoryAttribute("Appearance Button"), _
    DescriptionAttribute("If true, the first character proceeded by an ampersand (&) will be used as the button's mnemonic key."), _
    DefaultValue(False)> _
    Public Property UseMnemonic() As Boolean
        Get
            Return Me._UseMnemonic
        End Get
        Set(ByVal value As Boolean)
            Me._UseMnemonic = value
            Me.Invalidate()
        End Set
    End Property
    Private _UseMnemonic As Boolean = True
#End Region

#Region "General Info Class Paint Event"

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode

        LineOffset = 0


        Dim BorderColor As Color
        Dim textcolor As Color
        Dim AuxColor As Color
        Dim BorderWScaled As Integer

        If Me.Enabled = True And (Me.Locked = False Or _AuthLocked) Then
            ' Authority is checked on every paint, and an unauthorised user turns the button
            ' Locked as a side effect. Do_MouseDown ignores presses only after at least one paint
            ' has done this. The field is written instead of the Locked property so that
            ' Invalidate is not called from inside OnPaint.
            If daltaRa.Data.Authority.IsAuthorised(_AuthTask) Then 'Authorised
                Me._Locked = False
                _AuthLocked = False
                BorderColor = _BorderColor
                textcolor = ForeColor
                AuxColor = _AuxForeColor
                DefaultFillType = FillType
                BorderWScaled = BorderWidth

            Else 'Not Authorised
                Me._Locked = True
                _AuthLocked = True
                BorderColor = _DisabledSolid
                textcolor = ForeColor
                AuxColor = _AuxForeColor
                DefaultFillType = eFillType.Solid
                BorderWScaled = BorderWidth

            End If
        ElseIf (Me.Enabled = False) Or (Me.Locked = True) Then 'Disabled
            ' DefaultFillType is not set on this path, so it keeps the value from the last paint
            ' or from the FillType setter.
            BorderColor = _DisabledSolid
            textcolor = Me._DisabledTextCol
            AuxColor = Me._DisabledTextCol
            BorderWScaled = 1


        End If

        'Get the initial area the button will be drawn in.
        If Me.BorderShow And BorderWScaled > 0 Then
            ' With a border, the path is one pixel smaller so that the right and bottom edges stay
            ' inside the client area.
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Me.Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Me.Padding)
        End If

        'Fill the button if there is no background image
        Dim iBorderFromPath As Drawing2D.GraphicsPath = GetPath()
        If BackgroundImage Is Nothing Then
            Select Case DefaultFillType
                Case eFillType.Solid
                    Using bgSolid As New SolidBrush(GetFill())
                        e.Graphics.FillPath(bgSolid, iBorderFromPath)
                    End Using
                Case eFillType.GradientPath
                    Using bgshape As New Drawing2D.PathGradientBrush(iBorderFromPath)
                        Dim cb As New Drawing2D.ColorBlend
                        cb.Colors = Me.GetFillBlend
                        ' Positions always come from ColorFillBlend, even when the colours come
                        ' from HLColorClick or _DisabledBlend. Each colour array must therefore
                        ' have as many entries as ColorFillBlend.iPoint, or assigning
                        ' InterpolationColors throws. GDI+ also requires the positions to start at
                        ' 0 and end at 1.
                        cb.Positions = Me.ColorFillBlend.iPoint
                        bgshape.FocusScales = Me.FocalPoints.FocusScales()
                        ' CenterPoint holds fractions of the control size. For example, 0.5, 0.5
                        ' on a 90 by 25 button gives (45, 12.5).
                        bgshape.CenterPoint = New PointF(Me.Width * Me.FocalPoints.CenterPoint.X, Me.Height * Me.FocalPoints.CenterPoint.Y)
                        bgshape.InterpolationColors = cb
                        e.Graphics.FillPath(bgshape, iBorderFromPath)
                    End Using
                Case eFillType.GradientLinear
                    ' The two colours given here are overridden by InterpolationColors. The brush
                    ' constructor throws if ButtonArea has zero width or height, for example when
                    ' Padding uses up the whole control.
                    Using BackBrush As New Drawing2D.LinearGradientBrush(ButtonArea, Color.White, Color.White, Me.FillTypeLinear)
                        Dim cb As New Drawing2D.ColorBlend
                        cb.Colors = Me.GetFillBlend
                        cb.Positions = Me.ColorFillBlend.iPoint

                        BackBrush.InterpolationColors = cb
                        e.Graphics.FillPath(BackBrush, iBorderFromPath)
                    End Using
            End Select
        End If


        'Draw the border if it is shown and its width is more than zero
        Dim ThePen As Pen

        If Me.BorderShow And Me.BorderWidth > 0 Then
            ThePen = New Pen(BorderColor, BorderWScaled)
            ' Inset keeps the whole stroke inside the path so that wider borders are not clipped
            ' at the control edge.
            ThePen.Alignment = Drawing2D.PenAlignment.Inset
            e.Graphics.DrawPath(ThePen, iBorderFromPath)
            ThePen.Dispose()
        End If

        ' This must run before DrawString because it sets TextArea.
        SetImageAndText(e.Graphics)

        iBorderFromPath.Dispose()

        'Draw the Text
        Using textBrush As New SolidBrush(textcolor), textFormat As StringFormat = GetStringFormat(Me.TextAlign)
            e.Graphics.DrawString(Me.Text, Font, textBrush, TextArea, textFormat)
        End Using
    End Sub
    
    ''' <summary>
    ''' Subtracts the factor from each channel and clamps at zero. The value -1 selects the default
    ''' of 50. For example, (120, 30, 200) becomes (70, 0, 150). The result is always fully opaque.
    ''' </summary>
    Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
        Dim DimFactor As Integer

        If DisShadeFactor = -1 Then
            DimFactor = 50
        Else
            DimFactor = DisShadeFactor
        End If

        Dim Red As Integer = C.R - DimFactor
        If Red < 0 Then Red = 0
        Dim Blue As Integer = C.B - DimFactor
        If Blue < 0 Then Blue = 0
        Dim Green As Integer = C.G - DimFactor
        If Green < 0 Then Green = 0

        Return Color.FromArgb(Red, Green, Blue)
    End Function
    Private Function GetPath() As Drawing2D.GraphicsPath
        Dim thePath As New Drawing2D.GraphicsPath
        Select Case _Shape
            Case eShape.Ellipse
                thePath.AddEllipse(ButtonArea)
            Case eShape.Rectangle
                thePath.Dispose()
                thePath = GetRoundedRectPath(ButtonArea)
        End Select
        Return thePath
    End Function
    ''' <summary>
    ''' Scales each pair of adjacent radii down so that their sum fits the side they share. For
    ''' example, width 90 with UpperLeft 60 and UpperRight 60 gives var = 90/120 = 0.75, so both
    ''' become 45. The sides are checked in order, so later checks work on values already reduced. A
    ''' pair summing to zero gives an infinite or NaN ratio, which is not below 1, so it is left
    ''' unchanged.
    ''' </summary>
    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim var As Single
        var = butRect.Width / (c.UpperLeft + c.UpperRight)
        If var < 1 Then
            c.UpperLeft = c.UpperLeft * var
            c.UpperRight = c.UpperRight * var
        End If
        var = butRect.Height / (c.UpperRight + c.LowerRight)
        If var < 1 Then
            c.UpperRight = c.UpperRight * var
            c.LowerRight = c.LowerRight * var
        End If
        var = butRect.Width / (c.LowerRight + c.LowerLeft)
        If var < 1 Then
            c.LowerRight = c.LowerRight * var
            c.LowerLeft = c.LowerLeft * var
        End If
        var = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If var < 1 Then
            c.UpperLeft = c.UpperLeft * var
            c.LowerLeft = c.LowerLeft * var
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

        ' Show underlines the character after an ampersand; None draws the ampersand as it is.
        If Me._UseMnemonic Then
            sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show
        Else
            sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None
        End If

        Return sf
    End Function
    ''' <summary>
    ''' While pressed, the aux text area shifts down one pixel.
    ''' </summary>
    Private Sub SetImageAndText(ByVal g As Graphics)
        'Adjust the properties if the button is pressed.
        PressedOffset = 0
        If MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1
        End If
        TextArea = AdjustRect(ButtonArea, Me._TextMargin)

        ' For example, height 25 with AuxSpacePercent 20 gives tr = 25 - 5 = 20, so the aux area
        ' starts 20 plus AuxTextMargin.Left in from the left. The default of 0 gives the full
        ' height.
        Dim tr As Single = (ButtonArea.Height) - (ButtonArea.Height * _AuxSpacePercent)
        Dim AuxSize As SizeF = g.MeasureString(AuxText, AuxFont)
        TextArea2 = AdjustRect(ButtonArea, New Padding(CInt(tr) + Me._AuxTextMargin.Left, Me._AuxTextMargin.Top, Me._AuxTextMargin.Right, Me._AuxTextMargin.Bottom))
        TextArea2.Y += PressedOffset
    End Sub

    ' The lines below pre process a new blend color array for the controls states and
    ' a single new color for the controls disabled border
    Private Sub UpdateDimBlends(Optional ByVal dimmingfactor As Integer = 0)
        If dimmingfactor = 0 Then
            dimmingfactor = Me._DimFactorClick
        End If

        Me._ClickColorBlend = CType(Me._ColorFillBlend.iColor.Clone(), Color())
        Me._DisabledBlend = CType(Me._ColorFillBlend.iColor.Clone(), Color())

        Dim i As Integer = 0
        While i <= Me._ColorFillBlend.iColor.Length - 1
            Dim current As Color = Me._ColorFillBlend.iColor(i)
            
            Me._ClickColorBlend(i) = GroupColors.DimTheColor(current, dimmingfactor)
            Me._DisabledBlend(i) = GroupColors.GrayTheColor(current)
            
            i = i + 1
        End While
    End Sub

    ''' <summary>
    ''' _DisabledSolid is also the border colour used by OnPaint for unauthorised and disabled
    ''' buttons.
    ''' </summary>
    Private Sub UpdateDimColors()

        Me._ClickColorSolid = GroupColors.DimTheColor(Me._ColorFillSolid, Me._DimFactorClick)
        Me._DisabledSolid = GroupColors.GrayTheColor(Me._ColorFillSolid)

    End Sub

    ''' <summary>
    ''' A pressed or highlighted button uses HLColorClick. The HLColorClick setter does not
    ''' invalidate, so a new colour appears only at the next repaint.
    ''' </summary>
    Private Function GetFillBlend() As Color()
        Dim blnTemp As Boolean = False

        If (Me.Enabled = True And Me.Locked = False) Then
            If ((Me.MouseDrawState = eMouseDrawState.Down) Or (Me._HLState = True)) Then
                Return Me._HLColorCLick.iColor
            Else
                Return Me._ColorFillBlend.iColor
            End If
        Else
            blnTemp = Me.Enabled Or Me.Locked
            Return Me._DisabledBlend

        End If
    End Function

    Private Function GetFill() As Color
        If (Me.Enabled = True And Me.Locked = False) Then

            If ((Me.MouseDrawState = eMouseDrawState.Down) Or (Me._HLState = True)) Then

                Return Me._HLColorCLickSolid
            Else
                Return Me._ColorFillSolid
            End If
        ElseIf Me.Enabled = False Or Me.Locked = True Then
            Return Me._DisabledSolid
        End If

    End Function

    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(CSng(Pad.Left), CSng(Pad.Top))
        Return BaseRect
    End Function
    Private Function AdjustRectMan(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(CSng(Pad.Left), CSng(Pad.Top))
        Return BaseRect
    End Function
    Private Function AdjustRect(ByVal BaseRect As Rectangle, ByVal Pad As Padding) As Rectangle
        BaseRect.Width -= Pad.Horizontal
        BaseRect.Height -= Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function

    ''' <summary>
    ''' AddArc takes a bounding box, so each radius is doubled to a diameter. A radius of 6 gives a
    ''' 12 by 12 box. Each straight line is trimmed by the radii at both of its ends so that it
    ''' meets the arcs.
    ''' </summary>
    Private Function GetRoundedRectPath(ByVal BaseRect As RectangleF) As Drawing2D.GraphicsPath
        Dim iPath As New Drawing2D.GraphicsPath
        Dim iOffset As Integer = 0
        Dim y As Integer = 0
        Dim x As Integer = 0
        Dim iy As Integer = 0
        Dim w As Integer = CInt(BaseRect.Width)
        Dim h As Integer = CInt(BaseRect.Height)
        Dim d As Integer
        Dim p As Integer
        Dim _C As CornersProperty = CheckCorners(Me.Corners, BaseRect)

        'Add the straight line edges and corners
        'Offsetting the arcs and lines as needed
        'to complete the path.

        ' p is used as a temp variable for the 'd' value of the arc.
        With iPath
            'Top Left to Top Right
            d = _C.UpperLeft
            p = _C.UpperRight
            .AddLine((x + d), iy, (x + w - p), iy)

            'Top Right corner
            If p > 0 Then
                p *= 2
                ' A start angle of 270 with a 90 degree sweep draws the quarter from the top edge
                ' round to the right edge. The other corners follow the same clockwise order.
                .AddArc(x + w - p, iy, p, p, 270, 90)
            End If

            'Top Right to Lower Right
            d = _C.UpperRight
            p = _C.LowerRight
            .AddLine((x + w), iy + d, (x + w), (iy + h - p))

            'Lower Right corner
            If p > 0 Then
                p *= 2
                .AddArc(x + w - p, iy + h - p, p, p, 0, 90)
            End If

            'Lower Right to Lower Left
            d = _C.LowerRight
            p = _C.LowerLeft
            .AddLine((x + w - d), (iy + h), (x + p), (iy + h))

            'Lower Left corner
            If p > 0 Then
                p *= 2
                .AddArc(x, iy + h - p, p, p, 90, 90)
            End If

            'Lower Left to Top Left
            d = _C.LowerLeft
            p = _C.UpperLeft
            .AddLine(x, (iy + h - d), x, (iy + p))

            'Top Left Corner
            If p > 0 Then
                p *= 2
                .AddArc(x, iy, p, p, 180, 90)
            End If


            'Return to the start point
            d = _C.UpperLeft
            p = _C.UpperRight
            .AddLine((x + d), iy, x + w - p, iy)
        End With

        Return iPath
    End Function

#End Region

#Region "General Info Class Click Events"

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        Do_MouseDown()
    End Sub

    ''' <summary>
    ''' The logoff reset, the audit text and the audit write all happen before the Locked check, so
    ''' presses on locked buttons are also recorded, just without the "(ButClick Event)" suffix.
    ''' </summary>
    Private Sub Do_MouseDown()
        Common.ActiveSession.SetNextLogoff(0)
        TempDat = Common.AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text
        If Locked Then
        Else
            ButPressed = True

            If _HLStyle = eHLStyle.KeyBoard Then

                MouseDrawState = eMouseDrawState.Down
                TempDat += vbTab & " (ButClick Event)"

                If CanLockButton Then
                    ' The hold timer runs only for buttons with CanLockButton set.
                    DCTimer.Enabled = True
                End If

                Me._HLColorCLickSolid = defaultHLColorCLickSolid

                Me._HLState = True

                Invalidate()
            End If

            ' ButCLick is raised for both HL styles, but only KeyBoard changes the drawn state.
            ' The event args are Nothing, so handlers must not read e.
            RaiseEvent ButCLick(Me, Nothing)
        End If


        ' Refresh paints at once instead of waiting for the message queue, so the pressed look is
        ' shown before the audit write.
        Refresh()

        Common.SysAudit.WriteAuditButton(TempDat)

    End Sub

    ''' <summary>
    ''' Lets other code end a press without a mouse event, with the same help, audit and event
    ''' handling.
    ''' </summary>
    Public Sub DoMouseUp()
        Do_MouseUp()
    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        Do_MouseUp()
    End Sub

    Private Sub Do_MouseUp()

        ' Releasing before the interval stops the timer, so ButHeldDown is never raised for a
        ' short press.
        DCTimer.Enabled = False

        ' A release that ends a long hold only clears the flag. It raises no ButMouseUp, writes no
        ' audit line and leaves MouseDrawState at Down and _HLState True, so the button stays
        ' drawn highlighted after release.
        If But_HeldDown Then

            But_HeldDown = False

        Else
            ' In help mode a release opens modal help for this button's HelpIndex instead of
            ' raising ButMouseUp. The press has already raised ButCLick and been audited.
            If Declarations.Help_ButMode Then
                Declarations.ActiveHelpBut_New.Flashrate = 0
                Declarations.ActiveHelpBut_New.HLState = False
                Declarations.Help_ButMode = False

                Dim fHelp As New frmHelp
                fHelp.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
                fHelp.ShowDialog()
                fHelp.Dispose()
                fHelp = Nothing

            Else
                TempDat = Common.AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Me.Text

                ' ButPressed stops a release with no matching unlocked press here from raising
                ' ButMouseUp.
                If ButPressed Then

                    If _HLStyle = eHLStyle.KeyBoard Then

                        MouseDrawState = eMouseDrawState.Up
                        DCTimer.Enabled = False

                        'HL Code
                        Me._HLColorCLickSolid = defaultHLColorCLickSolid
                        Me._HLState = False
                        Invalidate()
                    End If

                    RaiseEvent ButMouseUp(Me, Nothing)

                End If
                ButPressed = False
                Refresh()
                Common.SysAudit.WriteAuditButton(TempDat)

            End If
        End If

    End Sub

    Private Sub Button_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        If Me.DesignMode Then
        End If
    End Sub

#End Region

#Region " Whatever Has To Go Here "

    Private Sub TouchFrameReported(ByVal sender As Object, ByVal e As System.Windows.Input.TouchFrameEventArgs)
        ' Each Down or Up point in a frame is handled on its own, so several points in one frame
        ' give several presses or releases.
        For Each pnt As System.Windows.Input.TouchPoint In e.GetTouchPoints(Me)
            If pnt.Action = System.Windows.Input.TouchAction.Down Then
                Me.Do_MouseDown()
            ElseIf pnt.Action = System.Windows.Input.TouchAction.Up Then
                Me.Do_MouseUp()
            End If
        Next
    End Sub

#End Region

#Region "Timers etc"

    ''' <summary>
    ''' Fires only if the press lasts longer than DCTimer.Interval with CanLockButton set. The timer
    ''' switches itself off, so it fires once per press.
    ''' </summary>
    Private Sub DCTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DCTimer.Tick
        DCTimer.Enabled = False

        ' This goes through the property, so the RoyalBlue fill stays until Do_MouseDown restores
        ' defaultHLColorCLickSolid on the next press.
        HLColorClickSolid = Color.RoyalBlue
        Invalidate()

        ' But_HeldDown is set after the event, so ButHeldDown handlers still see it as False.
        RaiseEvent ButHeldDown(Me)
        But_HeldDown = True

    End Sub

#End Region

End Class
