Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Drawing.Text
Imports daltaRa.Common
Imports daltaRa.Sampler

<Serializable(), ToolboxItem(True), System.Drawing.ToolboxBitmap(GetType(RC_TaskPanel), "ButtonLib.Button.bmp")> _
Public Class RC_TaskPanel
    Inherits System.Windows.Forms.Control
    Implements ICloneable

    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
    'LOCALS
    ''' <summary>
    ''' Locks the button if the Authorisation level is not met
    ''' </summary>
    Private Authlock As Boolean
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private Imagept As PointF
    Private ButtonArea As RectangleF
    Private TextArea As RectangleF
    Private ImageArea As RectangleF
    Private ImageSizeUse As Size
    Private _DisabledBlend() As Color
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color
    Private rectSideImage As Rectangle
    Private TempDat As String
    Private TempMoving As Boolean
    Private DefaultFillType As eFillType
    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
    'EVENTS
    Public Event ButCLick(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButDrag(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButDragDrop(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event GestureMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
    Public Event GestureStop(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event ButDragMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
    Public Event ShowHelp(ByVal sender As Object, ByVal e As HelpEventArgs)

    ''' <summary>
    ''' MemberwiseClone is shallow: the copy shares Corners, Image, Imagelist and DisBorderFillBlend
    ''' with this instance.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
    'PROPERTIES
    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_MBUTTONDBLCLK As Integer = &H209
    Private Const WM_MBUTTONDOWN As Integer = &H207
    Private Const WM_MBUTTONUP As Integer = &H208
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_RBUTTONDBLCLK As Integer = &H206
    Private Const WM_RBUTTONDOWN As Integer = &H204
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As IntPtr) As Long

    Enum eShape
        Rectangle = 0
    End Enum

    Enum Line_Pos
        None = 0
        Top = 1
        Bottom = 2
        Both = 3
    End Enum
    Enum eMouseDrawState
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
    Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum

    Public Sub New()
        InitializeComponent()
        ' DoubleBuffer with AllPaintingInWmPaint makes the fill, lines and text reach the screen
        ' in one step, so they don't flicker on repaint.
        SetStyle(ControlStyles.UserPaint Or _
        ControlStyles.AllPaintingInWmPaint Or _
        ControlStyles.ResizeRedraw Or _
        ControlStyles.SupportsTransparentBackColor Or _
        ControlStyles.DoubleBuffer, True)
        Me.Size = New Size(90, 25)
        ForeColor = Color.White
        ' SupportsTransparentBackColor must already be set by the SetStyle call above, because
        ' Control rejects Color.Transparent as BackColor when that style is off.
        BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
    End Sub

    Private CurrentFont As Font

    <Category("Appearance Button"), Description("Get or Set the Corner Radii"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Property Corners As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Me.Invalidate()
        End Set
    End Property

    Private _Corners As New CornersProperty
    <Category("Control Button"), Description("The Locked Status of the Button as boolean")> _
    Public Overloads Property Locked As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Me.Invalidate()
        End Set
    End Property
    Dim _Locked As Boolean = False
    <Category("Contol Button"), Description("Get or Set the Access Level for this button"), DefaultValue(1)> _
Public Overloads Property AuthTask As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As EnumPermission)
            _AuthTask = value
            Me.Invalidate()
        End Set
    End Property
    Dim _AuthTask As EnumPermission = EnumPermission.NoPermission
    Private ButPressed As Boolean
    <Category("Appearance Button"), Description("The Highlight Status of the Button as boolean")> _
Public Overloads Property HLState As Boolean

        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            ' Setting HLState also clears any pending press or drag state, so a drag in progress
            ' when the highlight changes will not end in GestureStop.
            Me.MouseDrawState = eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property
    Dim _HLState As Boolean = False
    Dim _DimFactorHover As Integer = 50

    <Category("Appearance Button"), Description("Get or Set how much to dim the color on mouse rollover. Positive to Lighten and negative to Darken"), DefaultValue(50)> _
Public Property DimFactorHover As Integer
        Get
            Return _DimFactorHover
        End Get
        Set(ByVal value As Integer)
            _DimFactorHover = value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property
    Dim _DimFactorClick As Integer = -25

    <Category("Appearance Button"), Description("Get or Set how much to dim the color on mouse down. Positive to Lighten and negative to Darken"), DefaultValue(-25)> _
Public Property DimFactorClick As Integer
        Get
            Return _DimFactorClick
        End Get
        Set(ByVal value As Integer)
            _DimFactorClick = value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance Button"), Description("Get or Set whether to show the Border"), DefaultValue(True)> _
Public Property BorderShow As Boolean
        Get
            Return _BorderShow
        End Get
        Set(ByVal value As Boolean)
            _BorderShow = value
            Me.Invalidate()
        End Set
    End Property
    Private _BorderShow As Boolean = True

    <Category("Appearance Button"), Description("Get or Set the Border width"), DefaultValue(1)> _
Public Property BorderWidth As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Me.Invalidate()
        End Set
    End Property
    Private _BorderWidth As Integer = 1

    <Description("The Linear Blend type")> _
    <Category("Appearance Button")> _
    Public Property BorderShadeType As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(value As LinearGradientMode)
            _BorderShadeType = value
            Me.Invalidate()
        End Set
    End Property
    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical

    <Description("The Color used to draw the border")> _
    <Category("Appearance Button")> _
    Public Property Bordercolor As Color
        Get
            Return _Bordercolor
        End Get
        Set(value As Color)
            _Bordercolor = value
            Me.Invalidate()
        End Set
    End Property
    Private _Bordercolor As Color = Color.White

    <Description("The Solid Color used to fill the Button when the Mouse is down")> _
    <Category("Appearance Button")> Public Property HLColorClickSolid As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(value As Color)
            ' Unlike the other appearance setters, this one does not Invalidate, so the new color
            ' appears at the next repaint.
            _HLColorCLickSolid = value
        End Set
    End Property
    Private _HLColorCLickSolid As Color = SystemColors.Control

    <Description("The position of the highlight line")> _
    <Category("Appearance Button")> Public Property Linepos As Line_Pos
        Get
            Return _LinePos
        End Get
        Set(value As Line_Pos)
            _LinePos = value
            Me.Invalidate()
        End Set
    End Property
    Private _LinePos As Line_Pos = Line_Pos.Both

    <Description("The Solid Color to fill the Button")> _
    <Category("Appearance Button")> Public Property ColorFillSolid As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(value As Color)
            _ColorFillSolid = value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property
    Private _ColorFillSolid As Color = SystemColors.Control

    <Category("Appearance Button"), Description("Get or Set the small Image next to text"), DefaultValue("(None)")> _
Public Property Image As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Me.Invalidate()
        End Set
    End Property
    Private _Image As Image = Nothing

    <Category("Appearance Button"), Description("Get or Set the placement of the Image"), DefaultValue(ContentAlignment.MiddleCenter)> _
Public Property ImageAlign As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _ImageAlign = value
            Me.Invalidate()
        End Set
    End Property
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter

    <Category("Appearance Button"), Description("Get or Set the Size of the Image"), DefaultValue("16, 16")> _
Public Property ImageSize As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal value As Size)
            _ImageSize = value
            Me.Invalidate()
        End Set
    End Property
    Private _ImageSize As New Size(16, 16)

    <Category("Appearance Button"), Description("Get or Set the ImageList control"), DefaultValue("(None)")> _
Public Property Imagelist As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal value As ImageList)
            _Imagelist = value
            Me.Invalidate()
        End Set
    End Property
    Private _Imagelist As New ImageList

    <Category("Appearance Button"), Description("Get or Set the ImageList control")> _
    Public Property ImageIndex As Integer
        Get
            Return _ImageIndex
        End Get
        Set(value As Integer)
            ' Indexes outside the list, or any index when the list is empty, are ignored without
            ' error. A valid index also replaces Image.
            If Imagelist.Images.Count > 0 Then
                If value >= 0 And value < Imagelist.Images.Count Then
                    _ImageIndex = value
                    Image = Imagelist.Images.Item(value)
                    Me.Invalidate()
                End If
            End If
        End Set
    End Property
    Private _ImageIndex As Integer

    <Category("Appearance Button"), Description("Get or Set the Button Text"), DefaultValue("Button")> _
    Public Overrides Property Text As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            ' The value is kept in _Text and MyBase.Text is not set, so this setter does not raise
            ' the base TextChanged.
            _Text = value
            Me.Invalidate()
        End Set
    End Property
    Private _Text As String = ""

    <Category("Appearance Button"), Description("Get or Set if the text is rendered with a Smoothing technique"), DefaultValue(5)> _
Public Property TextSmoothingMode As TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As TextRenderingHint)
            _TextSmoothingMode = value
            Me.Invalidate()
        End Set
    End Property
    Dim _TextSmoothingMode As TextRenderingHint = TextRenderingHint.ClearTypeGridFit

    <Category("Appearance Button"), Description("Get or Set the alignment for the text"), DefaultValue(ContentAlignment.MiddleCenter)> _
Public Property TextAlign As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            _TextAlign = value
            Me.Invalidate()
        End Set
    End Property
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter

    <Category("Appearance Button"), Description("Get or Set the margion between the text and the button edge"), DefaultValue("2,2,2,2")> _
   Public Property TextMargin As Windows.Forms.Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Windows.Forms.Padding)
            _TextMargin = value
            Me.Invalidate()
        End Set
    End Property
    Private _TextMargin As New Windows.Forms.Padding(2)

    Private StartYVal As Single, StartXVal As Single

    <Category("Appearance Button"), Description("Get or Set the Help file message index")> _
    Public Property HelpIndex As String

        Get
            Return _HelpIndex
        End Get
        Set(value As String)
            _HelpIndex = value
        End Set
    End Property
    Private _HelpIndex As String

    Private fnt() As Font
    Private fcolor() As Color

    <Description("Allows the button to be locked when System_lock =true")> _
    <Category("Appearance Button")> _
    Public Property CanLock As Boolean

        Get
            Return _CanLock
        End Get
        Set(value As Boolean)
            _CanLock = value
        End Set
    End Property
    Private _CanLock As Boolean = True

    Public Property DisBorderFillBlend As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            Me.Invalidate()
        End Set
    End Property
    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})

    <Category("Appearance Button"), Description("Get or Set the color of the disabled button Text"), DefaultValue(GetType(Color), "DimGray")> _
    Public Property DisabledTextCol As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal value As Color)
            _DisabledTextCol = value
            Me.Invalidate()
        End Set
    End Property
    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)


    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = TextSmoothingMode

        Dim ColAlpha As Color
        Dim ColText As Color
        'TestRender Mouse States
        If Enabled = True Then
            ColAlpha = Bordercolor
            ColText = Me.ForeColor
        Else
            ColAlpha = _DisabledTextCol
            ColText = _DisabledTextCol
        End If
        If BorderShow = True And BorderWidth > 0 Then
            ' With a border, the rectangle is one pixel smaller so the right and bottom pen edges
            ' stay inside the control, e.g. 90x25 gives 0,0 to 89,24.
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If
        Dim tpath As GraphicsPath = GetPath()

        ' When a BackgroundImage is set, no fill is drawn and the image shows through the path
        ' area.
        If BackgroundImage Is Nothing Then
            Using Fillbrush As Brush = New SolidBrush(GetFill)
                e.Graphics.FillPath(Fillbrush, tpath)
            End Using
        End If
        If BorderShow = True And BorderWidth > 0 Then
            Using linepen As Pen = New Pen(ColAlpha, BorderWidth)
                Dim ptstart As Point, ptstop As Point
                If Linepos = Line_Pos.Both Or Linepos = Line_Pos.Top Then
                    'Draw top Line
                    ptstart = New Point(Margin.Left, Margin.Top + BorderWidth / 2)
                    ptstop = New Point(Width - Margin.Right, Margin.Top + (BorderWidth / 2))
                    e.Graphics.DrawLine(linepen, ptstart, ptstop)
                End If
                If Linepos = Line_Pos.Both Or Linepos = Line_Pos.Bottom Then
                    ' The bottom line is raised by the full BorderWidth, not half of it as the top
                    ' line is.
                    ptstart = New Point(Margin.Left, Height - Margin.Bottom - BorderWidth)
                    ptstop = New Point(Width - Margin.Right, Height - Margin.Bottom - BorderWidth)
                    e.Graphics.DrawLine(linepen, ptstart, ptstop)
                End If
                linepen.Dispose()
            End Using
        End If
        ' This must run before DrawString, because it sets TextArea from the ButtonArea computed
        ' above; moving it later would draw the text in the previous paint's area.
        SetImageAndText(e.Graphics)
        tpath.Dispose()
        Using TextBrush As Brush = New SolidBrush(ColText)
            e.Graphics.DrawString(Text, Font, TextBrush, TextArea, GetStringFormat(TextAlign))
        End Using
    End Sub

    ''' <summary>
    ''' Builds the rounded outline clockwise from the top edge. Each straight edge starts and ends
    ''' one radius in from the corner, and each arc is drawn in a square of side radius * 2. For
    ''' example, a radius of 5 gives a 10x10 arc box.
    ''' </summary>
    Private Function GetPath() As GraphicsPath
        'Called by OnPaint or PriorChild_Paint..gets the Roundrect path for the rectangle area
        Dim PathGraph As New GraphicsPath
        Dim X As Integer = 0, Y As Integer = 0
        With ButtonArea
            Dim Wd As Integer = .Width
            Dim Ht As Integer = .Height
            Dim UL As Integer, UR As Integer, LR As Integer, LL As Integer
            Dim UseCorners = CheckCorners(Me.Corners, ButtonArea, True)

            With PathGraph
                UL = UseCorners.UpperLeft
                UR = UseCorners.UpperRight
                .AddLine(X + UL, Y, X + Wd - UR, Y) 'UpperLine
                If UR > 0 Then 'Draw UpperRight Corner
                    ' AddArc takes the bounding box size, which is the diameter, so the radius is
                    ' doubled here and restored from UseCorners before the next edge.
                    UR = UR * 2
                    .AddArc(X + Wd - UR, Y, UR, UR, 270, 90)
                End If

                UR = UseCorners.UpperRight
                LR = UseCorners.LowerRight
                .AddLine(X + Wd, Y + UR, X + Wd, Y + Ht - LR) 'right line
                If LR > 0 Then 'BotRightCorner
                    LR = LR * 2
                    .AddArc(X + Wd - LR, Y + Ht - LR, LR, LR, 0, 90)
                End If

                LR = UseCorners.LowerRight
                LL = UseCorners.LowerLeft
                .AddLine(X + Wd - LR, Y + Ht, X + LL, Y + Ht) 'bottom line
                If LL > 0 Then 'BotLeftCorner
                    LL = LL * 2
                    .AddArc(X, Y + Ht - LL, LL, LL, 90, 90)
                End If

                LL = UseCorners.LowerLeft
                UL = UseCorners.UpperLeft
                .AddLine(X, Y + Ht - LL, X, Y + UL) 'Left line
                If UL > 0 Then 'Draw UpperLeft Corner
                    UL = UL * 2
                    .AddArc(X, Y, UL, UL, 180, 90)
                End If

                UL = UseCorners.UpperLeft
                UR = UseCorners.UpperRight
                ' Repeats the top edge so the figure ends where it started after the last corner
                ' arc.
                .AddLine(X + UL, Y, X + Wd - UR, Y)

            End With
        End With
        Return PathGraph
    End Function

    Private Sub SetImageAndText(g As Graphics)
        ImageSizeUse = New Size(0, 0)
        TextArea = AdjustRect(ButtonArea, _TextMargin)

    End Sub
    'Set dimmed Colors
    Private Sub UpdateDimColors()
        ' _DisabledSolid is only refreshed when ColorFillSolid or a dim factor is set. Until one
        ' of those setters runs, it keeps the Color field's default value.
        _DisabledSolid = GrayTheColor(_ColorFillSolid)
    End Sub
    ''' <summary>
    ''' HLState comes before Enabled, so a highlighted button shows the click color even when it is
    ''' disabled.
    ''' </summary>
    Private Function GetFill() As Color
        If Me.HLState = True Then Return _HLColorCLickSolid
        If Me.Enabled = True Then Return _ColorFillSolid
        Return _DisabledSolid
    End Function

#Region "Event Attacher"
    Private Sub Button_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver

    End Sub
    Private Sub Button_LostFocus(sender As Object, e As System.EventArgs) Handles Me.LostFocus
    End Sub
    Private Sub Button_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
    End Sub
    Private Sub Button_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A press that follows an unfinished Move or Down starts over from None.
        If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Down Then MouseDrawState = eMouseDrawState.None
        'Startse Mouse down to eventually draw drag boks
        If Me.Locked = True Or (CanLock = True And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm + vbTab + " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If
        ActiveSession.SetNextLogoff(0)
        TempDat = AppGlobals.MyActiveForm + vbTab + " Button Press: " & vbTab & Me.Text
        ' In help mode the press is neither audited nor marked as pressed; MouseUp then opens help
        ' instead.
        If Help_ButMode = True Then Exit Sub
        ButPressed = True
        'handle click
        If Me.Locked = False And Authlock = False Then
            Focus()
            ' Only a press inside the rounded path starts a drag, so a press in a cut-away corner
            ' never becomes a gesture.
            Using HitPath As GraphicsPath = GetPath()
                If HitPath.IsVisible(e.X, e.Y) Then
                    MouseDrawState = eMouseDrawState.Selected
                    'Set DragStart
                    StartYVal = e.Y
                    StartXVal = e.X
                    TempDat = TempDat & vbTab & " (Set Drag start)"
                End If
            End Using
        End If
        SysAudit.WriteAuditButton(TempDat)


    End Sub

    Private Sub Button_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' While locked, every mouse move writes its own audit line.
        If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm + vbTab + " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If
        If MouseDrawState = eMouseDrawState.Selected Then
            ' A drag only starts after more than 4 pixels of travel on either axis. For example, a
            ' press at (10,10) then a move to (15,11) gives an X travel of 5, so the state changes
            ' to Move.
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then
                MouseDrawState = eMouseDrawState.Move
            End If
        End If

        If MouseDrawState = eMouseDrawState.Move Then
            ' The offsets are measured from the press point, not from the previous move, so
            ' GestureMove always receives the total travel so far.
            Dim YDiff As Single = e.Y - StartYVal
            Dim XDiff As Single = e.X - StartXVal
            If YDiff = 0 And XDiff = 0 Then Exit Sub
            ' TempMoving limits the "Button Drag" audit to one line per gesture. It is cleared in
            ' MouseUp when the gesture stops.
            If TempMoving = False Then
                SysAudit.WriteAuditButton(AppGlobals.MyActiveForm + vbTab + " Button Drag: " & vbTab & Me.Text & "...")
                TempMoving = True
            End If

            RaiseEvent GestureMove(Me, XDiff, YDiff)
        End If

    End Sub
    Private Sub Button_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm + vbTab + " Button Locked: " & vbTab & Me.Text)
            Exit Sub
        End If
        ' Help mode lasts for one press only: it is cleared and the help button's highlight is
        ' removed before the modal help form opens.
        If Help_ButMode = True Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm + vbTab + " Help Active")
            MouseDrawState = eMouseDrawState.Up
            ActiveHelpBut_New.Flashrate = 0
            ActiveHelpBut_New.HLState = False
            Help_ButMode = False
            Dim Hlp As New frmHelp
            Hlp.LoadForm(_HelpIndex, enumHelpType.Normal)
            ' ShowDialog blocks until the operator closes help, so the form can be disposed on the
            ' next line.
            Hlp.ShowDialog()
            Hlp.Dispose()
            Hlp = Nothing
        Else
            TempDat = AppGlobals.MyActiveForm + vbTab + " Button Up: " & vbTab & Me.Text
            If Me.Locked = False And Authlock = False And ButPressed Then
                ' GestureStop and ButMouseUp are raised only after a drag. A plain tap gets only
                ' the "Button Up" audit line.
                If MouseDrawState = eMouseDrawState.Move Then
                    ' Only the button area is repainted, to remove the pressed look once the drag
                    ' ends.
                    Me.Invalidate(Rectangle.Round(ButtonArea))
                    MouseDrawState = eMouseDrawState.Up
                    RaiseEvent GestureStop(Me, e)
                    RaiseEvent ButMouseUp(Me, e)
                    TempMoving = False
                    TempDat = TempDat & vbTab & " (GestureStop Event)"
                ElseIf MouseDrawState = eMouseDrawState.Selected Then
                    MouseDrawState = eMouseDrawState.Up
                End If
            End If

            SysAudit.WriteAuditButton(TempDat)
            ' ButPressed is cleared on every non-help release, so a later MouseUp without a new
            ' press cannot raise GestureStop.
            ButPressed = False
        End If
    End Sub


#End Region

End Class
