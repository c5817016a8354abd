#Region "Imports"
Imports daltaRa.Common
Imports daltaRa.Controls

#End Region
'***************************************************************************
'*  This class is meant to be concrete and to become a touchscreen button control
'******************************************************************************
Partial Public Class Panel_1
    Inherits System.Windows.Forms.Control
    Implements ICloneable

#Region "Fields"

    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private Imagept As PointF
    Private ButtonArea As RectangleF
    Private TextArea As RectangleF
    Private ImageArea As RectangleF
    Private ImageSizeUse As Size
    Private Authlock As Boolean
    Private _DisabledBlend As Color()
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color
    Private rectSideImage As Rectangle
    Private TempDat As String
    Private TempMoving As Boolean
    Private DefaultFillType As eFillType

    Private StartYVal As Single
    Private StartXVal As Single
    Private Const WM_LBUTTONDBLCLK As Integer = 515
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long
    Private fnt As Font()
    Private fcolor As Color()

#End Region
#Region "Events"

    Public Event ButCLick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDragMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
    Public Event ShowHelp(ByVal sender As System.Object, ByVal e As HelpEventArgs)

#End Region
#Region "Enums"
    Public Enum eMouseDrawState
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


    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

#End Region 'Enums
#Region "Public Clone Method"

    ''' <summary>
    ''' Create a copy of this control.
    ''' </summary>
    ''' <returns>This will be of type Panel_1</returns>
    Function Clone() As Object Implements ICloneable.Clone

        Return MemberwiseClone()

    End Function

#End Region

    Public Sub New()

        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent
        ' below, or Windows Forms rejects the colour. DoubleBuffer with AllPaintingInWmPaint
        ' lets each repaint draw off-screen in one pass.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or _
        ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or _
        ControlStyles.DoubleBuffer, True)

        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = System.Drawing.Color.Transparent


        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
        UpdateDimColors()

    End Sub

#Region "Append Properties"

    Private ButPressed As Boolean = False

    Private _Corners As New CornersProperty

#End Region

#Region "Panel and Button Common Properties"

    Private _Locked As Boolean = False

    'User authority
    Private _AuthTask As EnumPermission = 0

    Private _DimFactorHover As Integer = 50
    Private _DimFactorClick As Integer = -25

    Private _BorderShow As Boolean = True
    Private _BorderWidth As Integer = 1
    Private _BorderShadeType As System.Drawing.Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
    Private _BorderFillBlend As New DaltaraControlClass(New System.Drawing.Color() {Color.White, Color.Gray}, New Single() {0, 1})

    Private _ColorFillSolid As Color = SystemColors.Control

    Private _Image As Image = Nothing
    Private _ImageAlign As System.Drawing.ContentAlignment = ContentAlignment.MiddleCenter

    Private _ImageSize As Size = New Size(16, 16)


    Private _Imagelist As New ImageList
    Private _ImageIndex As Integer


    Private _Text As String = ""
    Private _TextSmoothingMode As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private _TextMargin As Padding = New Padding(2)

    Private _HelpIndex As String  'HelpLines - Key 2 support

    Private _CanLock As Boolean = True

    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0, 1})
    Private _DisabledTextCol As System.Drawing.Color = Color.FromArgb(50, 50, 50)

#End Region


#Region "Common Button and Panel Properties"

#Region "Panel and Button Common Properties"

    Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal Value As CornersProperty)
            _Corners = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Blocks all mouse handling whatever CanLock says. CanLock only governs the session user's
    ''' lock.
    ''' </summary>
    Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = Value
            Invalidate()
        End Set
    End Property

    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal Value As EnumPermission)
            _AuthTask = Value
            Invalidate()
        End Set
    End Property

    Public Property DimFactorHover() As Integer
        Get
            Return _DimFactorHover
        End Get
        Set(ByVal Value As Integer)
            _DimFactorHover = Value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Public Property DimFactorClick() As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(ByVal Value As Integer)
            _DimFactorClick = Value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Public Property BorderShow() As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal Value As Boolean)
            _BorderShow = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderShadeType() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(ByVal Value As System.Drawing.Drawing2D.LinearGradientMode)
            _BorderShadeType = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _BorderFillBlend = Value
            Invalidate()
        End Set
    End Property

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

    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal Value As Image)
            _Image = Value
            Invalidate()
        End Set
    End Property

    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _ImageAlign = Value
            Invalidate()
        End Set
    End Property

    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal Value As Size)
            _ImageSize = Value
            Invalidate()
        End Set
    End Property

    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal Value As ImageList)
            _Imagelist = Value
            Invalidate()
        End Set
    End Property

    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal Value As Integer)
            ' An empty list or an out-of-range index is ignored, leaving both ImageIndex and
            ' Image unchanged.
            If Imagelist.Images.Count > 0 Then
                If (Value >= 0 And Value < Imagelist.Images.Count) Then
                    _ImageIndex = Value
                    ' Setting the index also replaces Image, so the image shown always follows
                    ' the last valid index.
                    Me.Image = Imagelist.Images.Item(Value)
                    Invalidate()
                End If
            End If
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Invalidate()
        End Set
    End Property

    Public Property TextSmoothingMode() As System.Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As System.Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = Value
            Invalidate()
        End Set
    End Property

    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _TextAlign = Value
            Invalidate()
        End Set
    End Property

    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As Padding)
            _TextMargin = Value
            Invalidate()
        End Set
    End Property

    Public Property HelpIndex() As String    'HelpLines - Key 2 support
        Get
            Return _HelpIndex
        End Get
        Set(ByVal Value As String)
            _HelpIndex = Value

        End Set
    End Property


    ''' <summary>
    ''' When False, the session user's lock does not block this control.
    ''' </summary>
    Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal Value As Boolean)
            _CanLock = Value
        End Set
    End Property

    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _DisBorderFillBlend = Value
            Invalidate()
        End Set
    End Property

    Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal Value As Color)
            _DisabledTextCol = Value
            Invalidate()
        End Set
    End Property


#End Region


#End Region

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim disText As Color
        Dim GraphPage As System.Drawing.Drawing2D.GraphicsPath
        Dim BorderColorBlend As DaltaraControlClass
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode


        ' The disabled look swaps both the border blend and the text colour. The fill colour
        ' is chosen separately in GetFill.
        If Enabled Then
            BorderColorBlend = _BorderFillBlend
            disText = Me.ForeColor
        Else
            BorderColorBlend = _DisBorderFillBlend
            disText = _DisabledTextCol
            disText = _DisabledTextCol
        End If

        If BorderShow And BorderWidth > 0 Then
            ' Shrinks the area by one pixel when a border is drawn, so the right and bottom
            ' pen edges fall inside the client area.
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)


        Else
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        End If


        GraphPage = GetPath()


        ' With a background image the fill is skipped, so the image shows through inside the
        ' outline.
        If Me.BackgroundImage Is Nothing Then
            Using ButFill As System.Drawing.Brush = New SolidBrush(GetFill)
                e.Graphics.FillPath(ButFill, GraphPage)
            End Using
        End If


        Dim ButPen As System.Drawing.Pen
        If BorderShow And BorderWidth > 0 Then
            Using ControlBorderColor As New System.Drawing.Drawing2D.LinearGradientBrush(ButtonArea, Color.White, Color.White, BorderShadeType)
                Dim ColorBlend As New System.Drawing.Drawing2D.ColorBlend

                ' IColor and IPoint must have the same length, with positions running from 0
                ' to 1, as ColorBlend requires.
                ColorBlend.Colors = BorderColorBlend.IColor
                ColorBlend.Positions = BorderColorBlend.IPoint

                ControlBorderColor.InterpolationColors = ColorBlend
                ButPen = New System.Drawing.Pen(ControlBorderColor, _BorderWidth)
                ' Inset keeps the whole pen width inside the path, so a wider border grows
                ' inward and is not clipped at the control edge.
                ButPen.Alignment = Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(ButPen, GraphPage)
            ButPen.Dispose()
        End If

        ' Must run before DrawString, because it sets TextArea from ButtonArea and TextMargin.
        SetImageAndText(e.Graphics)
        GraphPage.Dispose()

        Using TextBrush As New SolidBrush(disText), TextFormat As StringFormat = GetStringFormat(TextAlign)
            e.Graphics.DrawString(Me.Text, MyBase.Font, TextBrush, TextArea, TextFormat)
        End Using

    End Sub

#Region "Picture Box Resize Rect"

    ''' <summary>
    ''' Darkens each RGB channel by Shade and clamps at 0. The result is always opaque because
    ''' alpha is not carried over. Colour 120,80,30 with the default 50 gives 70,30,0.
    ''' </summary>
    Private Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
        '--------------------------------------------------------------------------------
        '   Purpose: Take color passed in and darken by 50 (DisabledShadeFactor)
        '            if DisabledShadeFactor is not passed in
        '   Inputs:  C - Color to base shade calc on.
        '            DisShadeFactor - Degree of Darken (1-255); optional
        '                             default is 50
        '   Return:  Color that was calced.
        '--------------------------------------------------------------------------------
        Dim intRed As Integer
        Dim intBlue As Integer
        Dim intGreen As Integer
        Dim Shade As Integer

        '- See if we passed in a DisShadeFactor
        If DisShadeFactor <> -1 Then
            Shade = DisShadeFactor
        Else
            Shade = 50
        End If

        intRed = C.R - Shade
        If intRed < 0 Then intRed = 0

        intBlue = C.B - Shade
        If intBlue < 0 Then intBlue = 0

        intGreen = C.G - Shade
        If intGreen < 0 Then intGreen = 0


        Return Color.FromArgb(intRed, intGreen, intBlue)
    End Function

    ''' <summary>
    ''' Builds the outline clockwise from the top left, using the width and height of ButtonArea
    ''' with the path starting at 0,0. Each arc's bounding box is twice the corner radius, and a
    ''' radius of 0 gives a square corner with no arc.
    ''' </summary>
    Private Function GetPath() As System.Drawing.Drawing2D.GraphicsPath

        Dim gPath As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath
        Dim intX As Integer = 0
        Dim intY As Integer = 0
        Dim winHalfHt As Integer = 0
        Dim winHalfWd As Integer = 0
        Dim radius, radius1 As Integer
        With Me.ButtonArea
            Dim Right As Integer = CInt(.Width)
            Dim Bottom As Integer = CInt(.Height)
            Dim xd As Integer = 0
            Dim yd As Integer = 0

            ' Uses the scaled radii, so a control smaller than its Corners setting still gets
            ' a closed outline.
            Dim SCorners As CornersProperty = CheckCorners(Corners, Me.ButtonArea)


            '- Create the Path
            With gPath

                '- Start at top left, going clockwise.
                radius = SCorners.UpperLeft
                radius1 = SCorners.UpperRight

                .AddLine(xd + (winHalfWd + radius), yd + winHalfHt, xd + (Right - radius1), yd + (winHalfHt))


                If radius1 > 0 Then
                    ' AddArc takes the bounding box size, which is the diameter, not the
                    ' radius.
                    radius1 = radius1 * 2
                    .AddArc((xd + Right) - (radius1), yd + winHalfHt, radius1, radius1, CInt(270), CInt(90))
                End If

                radius = SCorners.UpperRight
                radius1 = SCorners.LowerRight
                .AddLine((xd + Right) - (winHalfWd), yd + (winHalfHt + radius), (xd + winHalfWd) + Right, (yd + Bottom) - (radius1))

                If radius1 > 0 Then
                    radius1 = radius1 * 2
                    .AddArc((xd + Right) - (winHalfWd + radius1), (yd + Bottom) - (winHalfHt + radius1), radius1, radius1, 0, 90)
                End If

                radius = SCorners.LowerRight
                radius1 = SCorners.LowerLeft
                .AddLine((xd + Right) - (radius), (yd + Bottom) - (winHalfHt), (xd + winHalfWd) + (radius1), (yd + Bottom) - (winHalfHt))

                If radius1 > 0 Then
                    radius1 = radius1 * 2
                    .AddArc(xd + winHalfWd, (yd + Bottom) - (winHalfHt + radius1), radius1, radius1, 90, 90)
                End If

                radius = SCorners.LowerLeft
                radius1 = SCorners.UpperLeft
                .AddLine((xd + winHalfWd), (yd + Bottom) - (radius), xd + winHalfWd, (xd + winHalfHt) + (radius1))
                If radius1 > 0 Then
                    radius1 = radius1 * 2
                    .AddArc(xd + winHalfWd, yd + winHalfHt, radius1, radius1, 180, 90)
                End If
                radius = SCorners.UpperLeft
                radius1 = SCorners.UpperRight
                .AddLine((xd + winHalfWd + radius), yd + winHalfHt, (xd + Right) - (radius1), yd + winHalfHt)

            End With

        End With

        Return gPath

    End Function

    ''' <summary>
    ''' Scales each pair of neighbouring corner radii down so their sum fits the side they
    ''' share. Width 90 with UpperLeft 60 and UpperRight 60 gives s = 0.75, so both become 45.
    ''' When both radii are 0 the division yields infinity, s is not below 1, and the pair is
    ''' left alone.
    ''' </summary>
    Private Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF) As CornersProperty
        Dim s As Single

        'Top
        s = butRect.Width / (c.UpperLeft + c.UpperRight)
        If s < 1 Then
            ' CShort rounds to the nearest whole number, so scaled radii can still sum
            ' slightly above the side length.
            c.UpperLeft = CShort(c.UpperLeft * s)
            c.UpperRight = CShort(c.UpperRight * s)
        End If

        'Right
        s = butRect.Height / (c.UpperRight + c.LowerRight)
        If s < 1 Then
            c.UpperRight = CShort(c.UpperRight * s)
            c.LowerRight = CShort(c.LowerRight * s)
        End If

        'Bottom
        s = butRect.Width / (c.LowerRight + c.LowerLeft)
        If s < 1 Then
            c.LowerRight = CShort(c.LowerRight * s)
            c.LowerLeft = CShort(c.LowerLeft * s)
        End If

        'Left
        s = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If s < 1 Then
            c.UpperLeft = CShort(c.UpperLeft * s)
            c.LowerLeft = CShort(c.LowerLeft * s)
        End If

        Return c

    End Function

#End Region

#Region "Text and Image Location Methods"

    ''' <summary>
    ''' Maps ContentAlignment to the horizontal Alignment and vertical LineAlignment. An
    ''' unlisted value keeps the StringFormat defaults, which place text at the near edges.
    ''' </summary>
    Private Function GetStringFormat(ByVal ctrlalign As ContentAlignment) As StringFormat

        Dim myStringFormat As New StringFormat

        Select Case (ctrlalign)

            Case ContentAlignment.MiddleCenter
                myStringFormat.LineAlignment = StringAlignment.Center
                myStringFormat.Alignment = StringAlignment.Center

            Case ContentAlignment.MiddleLeft
                myStringFormat.LineAlignment = StringAlignment.Center
                myStringFormat.Alignment = StringAlignment.Near

            Case ContentAlignment.MiddleRight
                myStringFormat.LineAlignment = StringAlignment.Center
                myStringFormat.Alignment = StringAlignment.Far

            Case ContentAlignment.TopCenter
                myStringFormat.LineAlignment = StringAlignment.Near
                myStringFormat.Alignment = StringAlignment.Center

            Case ContentAlignment.TopLeft
                myStringFormat.LineAlignment = StringAlignment.Near
                myStringFormat.Alignment = StringAlignment.Near

            Case ContentAlignment.TopRight
                myStringFormat.LineAlignment = StringAlignment.Near
                myStringFormat.Alignment = StringAlignment.Far

            Case ContentAlignment.BottomCenter
                myStringFormat.LineAlignment = StringAlignment.Far
                myStringFormat.Alignment = StringAlignment.Center

            Case ContentAlignment.BottomLeft
                myStringFormat.LineAlignment = StringAlignment.Far
                myStringFormat.Alignment = StringAlignment.Near

            Case ContentAlignment.BottomRight
                myStringFormat.LineAlignment = StringAlignment.Far
                myStringFormat.Alignment = StringAlignment.Far

        End Select


        Return myStringFormat

    End Function

    Private Sub SetImageAndText(ByVal g As Graphics)
        ImageSizeUse = New Size(0, 0)
        TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
    End Sub

    ''' <summary>
    ''' Places an image of size ImageArea inside Area, with a 2 pixel inset at near and far
    ''' edges. A 90 wide area with a 16 wide image centred gives X = 37.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim loc As PointF


        Select Case sf.Alignment
            Case StringAlignment.Center
                loc.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near
                loc.X = 2
            Case StringAlignment.Far
                loc.X = Area.Width - ImageArea.Width - 2
        End Select


        Select Case sf.LineAlignment
            Case StringAlignment.Center
                loc.Y = (Area.Height - ImageArea.Height) / 2
            Case StringAlignment.Near
                loc.Y = 2
            Case StringAlignment.Far
                loc.Y = Area.Height - ImageArea.Height - 2
        End Select


        Return loc

    End Function
#End Region


#Region "Mouse events"

    ''' <summary>
    ''' GetFill reads this cached colour instead of computing it, so it must be refreshed
    ''' whenever the solid fill or a dim factor changes.
    ''' </summary>
    Private Sub UpdateDimColors()
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)
    End Sub

    Private Function GetFill() As Color

        If Enabled Then
            Return _ColorFillSolid
        Else
            Return _DisabledSolid
        End If

    End Function

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        ' Clears a drag or press state left from a gesture that never received its MouseUp, so
        ' a new press starts clean.
        If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Down Then
            MouseDrawState = eMouseDrawState.None
        End If

        ' Locked always blocks input. The session user's lock applies only while CanLock is
        ' True. A blocked press is audited and raises no events.
        If Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If

        ' Reached only for unlocked presses, so a blocked press does not call SetNextLogoff.
        ActiveSession.SetNextLogoff(0)
        TempDat = AppGlobals.MyActiveForm & vbTab & " Button Press: " & vbTab & Me.Text

        ' In help mode the press sets no state and raises no events, and its audit text is not
        ' written. MouseUp then opens the help window instead.
        If Help_ButMode Then
            Exit Sub
        End If

        ButPressed = True

        If Locked = False And Authlock = False Then

            Me.Focus()

            Dim p As Drawing2D.GraphicsPath = GetPath()


            ' Hit-tests the rounded outline, so a press in a cut-away corner is ignored.
            If p.IsVisible(e.X, e.Y) Then
                MouseDrawState = eMouseDrawState.Selected
                StartYVal = e.Y
                StartXVal = e.X
                TempDat += vbTab & " (Set Drag start)"

                ' The click is raised on press, not release, and ButDrag follows at once.
                ' Handlers run before the repaint and the audit line below.
                RaiseEvent ButCLick(Me, e)
                RaiseEvent ButDrag(Me, e)
            End If
            p.Dispose()

        End If

        Me.Refresh()
        SysAudit.WriteAuditButton(TempDat)

    End Sub

    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        If Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If

        Dim dy As Single
        Dim dx As Single
        ' A press becomes a drag only after moving more than 4 pixels on either axis, so small
        ' finger jitter on a touch screen stays a click.
        If MouseDrawState = eMouseDrawState.Selected Then
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then
                MouseDrawState = eMouseDrawState.Move
            End If
        End If

        If MouseDrawState = eMouseDrawState.Move Then
            ' Offsets are measured from the press point, not the last move. A finger at 110,40
            ' after pressing at 100,30 gives dx 10, dy 10.
            dy = e.Y - StartYVal
            dx = e.X - StartXVal
            If dy <> 0 Or dx <> 0 Then
                ' TempMoving limits the drag audit to one line per drag. MouseUp clears it
                ' when the drag ends.
                If TempMoving = False Then
                    SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Drag: " & vbTab & Me.Text & "...")
                    TempMoving = True
                End If
                RaiseEvent ButDragMove(Me, dx, dy)
            End If
        End If


    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If

        ' Help mode is cleared before the modal help window opens, so the next press behaves
        ' normally. The help highlight is stopped first.
        If Help_ButMode Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")
            MouseDrawState = eMouseDrawState.Up
            ActiveHelpBut_New.Flashrate = 0.0F
            ActiveHelpBut_New.HLState = False
            Help_ButMode = False

            Dim x As New frmHelp
            ' HelpIndex selects the help content. It is passed as set, including when it was
            ' never assigned.
            x.LoadForm(_HelpIndex, enumHelpType.Normal)
            x.ShowDialog()
            x.Dispose()
            x = Nothing
            Exit Sub
        End If

        TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Me.Text

        If Locked = False And Authlock = False Then
            If ButPressed = True Then
                ' Only a finished drag raises an event on release. A plain tap has already
                ' raised ButCLick on press.
                If MouseDrawState = eMouseDrawState.Move Then

                    Invalidate(Rectangle.Round(ButtonArea))
                    MouseDrawState = eMouseDrawState.Up
                    RaiseEvent ButDragDrop(Me, e)
                    TempMoving = False
                    TempDat += vbTab + " (ButDragDrop Event (Drag))"

                End If
            End If
        End If

        ' Reset on every unblocked release so a later move cannot continue a finished press.
        ButPressed = False
        If MouseDrawState = eMouseDrawState.Selected Then MouseDrawState = eMouseDrawState.Up
        SysAudit.WriteAuditButton(TempDat)

    End Sub

#End Region

    Private CurrentFont As Font

End Class
