Imports System.Drawing.Drawing2D
Imports System.ComponentModel

''' <summary>
''' Custom-drawn panel with rounded corners, an optional gradient border, divider and link lines,
''' and a main and an auxiliary caption laid out by Style. It reports clicks within ClickRectangle
''' and drag gestures through events.
''' </summary>
Public Class pnl_SimplePanel
    Implements ICloneable
#Region "Variables and Properties and Events"
    Dim TempDat As String
    Dim TempMoving As Boolean
    Dim Authlock As Boolean
    Dim DefaultFillType As eFillType
    Private _DisabledSolid As Color
    Private _ClickColorSolid As Color
    Private _DisabledBlend() As Color
    Private rectSideImage As Rectangle
    Private ButtonArea As RectangleF
    Private TextArea As RectangleF
    Private TextArea2 As RectangleF
    Private ImageArea As RectangleF
    Private Imagept As PointF
    Private ImageSizeUse As Size

    Event ButAreaClicked(sender As pnl_SimplePanel, e As EventArgs) ' Tags the areaclicked introduse to the parent form
    Event ButCLick(sender As pnl_SimplePanel, e As MouseEventArgs) ' Tags the Cskclick introduse to the parent form
    Event ButDrag(sender As Object, e As MouseEventArgs) ' Tags the ButDrag introduse to the parent form
    Event ButDragDrop(ByVal sender As Object, ByVal e As MouseEventArgs) ' Tags the ButDragdrop occuring
    Event GestureStop(sender As Object, e As MouseEventArgs)
    Event GestureMove(sender As Object, ByVal XVal As Integer, ByVal YVal As Integer)
    Event ShowHelp(sender As Object, e As HelpEventArgs) 'Tag the ShowHelp occuring
    Event AuxTextChanged(sender As pnl_SimplePanel, ByVal NewVal As String)

    Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    Enum eStyle
        Panel
        Task
        Vars
    End Enum
    Enum Line_Pos
        None
        Top
        Bottom
        TopAndBottom
        Left
    End Enum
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
#End Region

#Region "Mouse Events"
    Dim StartYVal As Integer
    Dim StartXVal As Integer
    Sub New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor is made Transparent below, or
        ' that assignment throws.
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.DoubleBuffer Or
                 ControlStyles.SupportsTransparentBackColor, True)

        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = New Font("Arial", 10, FontStyle.Bold)
    End Sub
    Const WM_LBUTTONDBLCLK As Int32 = 515
    Const WM_LBUTTONDOWN As Int32 = 513
    Const WM_LBUTTONUP As Int32 = 514
    Const WM_MBUTTONDBLCLK As Int32 = 521
    Const WM_MBUTTONDOWN As Int32 = 519
    Const WM_MBUTTONUP As Int32 = 520
    Const WM_MOUSEMOVE As Int32 = 512
    Const WM_RBUTTONDBLCLK As Int32 = 518
    Const WM_RBUTTONDOWN As Int32 = 516

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" _
        (ByVal hwnd As IntPtr, _
         ByVal wMsg As Long, _
         ByVal wParam As Long, _
         ByVal lParam As IntPtr) As Long

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: the clone shares the tag array, fonts, ImageList and
    ''' blends with the source.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MyBase.MemberwiseClone()
    End Function

    Dim MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Dim ButPressed As Boolean = False
    Dim rectClicked As Boolean = False


    ''' <summary>
    ''' Handles a press. It clears a leftover gesture state, records whether ClickRectangle was hit,
    ''' and starts a possible drag when the press is inside the shape.
    ''' </summary>
    Private Sub Button_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown


        ' A press that finds the state still at Move only resets it and is otherwise ignored. This
        ' happens when a drag's release was swallowed by the Locked check in Button_MouseUp.
        If MouseDrawState = eMouseDrawState.Move Then
            MouseDrawState = eMouseDrawState.Up
            Exit Sub
        ElseIf MouseDrawState = eMouseDrawState.Down Then
            MouseDrawState = eMouseDrawState.None
        End If

        If Me.Locked Then Exit Sub
        ButPressed = True
        If Me.Locked = False And Me.Authlock = False Then

            Me.Focus()

            rectClicked = False
            ' ClickRectangle's Width and Height are compared as sizes from its X and Y. With X=10
            ' and Width=50, presses from x=10 to x=60 count as area clicks.
            If e.X >= _clickRect.X And e.Y >= _clickRect.Y And e.X <= _clickRect.Right And e.Y <= _clickRect.Bottom Then
                rectClicked = True
            End If

            ' Only presses inside the drawn shape start a selection, so rounded corners are
            ' excluded. ButCLick and ButDrag are both raised for every such press.
            Dim pth As GraphicsPath = GetPath()
            'Check to see if we are clicking inside the polygon
            If pth.IsVisible(e.X, e.Y) Then
                MouseDrawState = eMouseDrawState.Selected
                StartYVal = e.Y
                StartXVal = e.X
                TempDat = TempDat & vbTab & " (Set Drag start)"
                RaiseEvent ButCLick(Me, e)
                RaiseEvent ButDrag(Me, e)
            End If
            pth.Dispose()
        End If
        Me.Refresh()
    End Sub
    Private Sub Button_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Locked Then Exit Sub
        If MouseDrawState = eMouseDrawState.Selected Then
            ' A press only becomes a gesture after moving more than 4 pixels on either axis from
            ' where it started. Pressing at (10,10) and moving to (16,11) gives an X distance of
            ' 6, which switches to Move.
            If Math.Abs(e.Y - StartYVal) > 4 Or Math.Abs(e.X - StartXVal) > 4 Then
                MouseDrawState = eMouseDrawState.Move
            End If
        End If
        If MouseDrawState = eMouseDrawState.Move Then
            Dim YDiff As Integer = e.Y - StartYVal
            Dim XDiff As Integer = e.X - StartXVal
            If YDiff <> 0 Or XDiff <> 0 Then
                If Not TempMoving Then TempMoving = True
                ' The offsets are measured from the press point, not from the previous move.
                ' Handlers get the total displacement, e.g. (6,1) and then (9,3), never the step
                ' between them.
                RaiseEvent GestureMove(Me, XDiff, YDiff)
            End If
        End If
    End Sub
    Private Sub Button_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' While Locked, the release returns before the state reset below, so a drag in progress
        ' stays in Move until the next press.
        If Locked Then Exit Sub
        If Me.Locked = False And Me.Authlock = False And ButPressed Then
            ' A press that passed the drag threshold ends as a gesture and never raises
            ' ButAreaClicked, even if it began inside ClickRectangle.
            If MouseDrawState = eMouseDrawState.Move Then
                Invalidate(Rectangle.Round(ButtonArea))
                RaiseEvent GestureStop(Me, e)

                TempMoving = False
                TempDat = TempDat & vbTab & " (ButDragDrop Event (Drag))"
            ElseIf rectClicked Then
                RaiseEvent ButAreaClicked(Me, e)
            End If
        End If
        ' Every release that gets past the Locked check returns to Up, whether or not an event was
        ' raised.
        MouseDrawState = eMouseDrawState.Up
        ButPressed = False
    End Sub


#End Region

#Region "Properties"

    Private CurrentFont As Font

    Private _Corners As New CornersProperty
    Property Corners As CornersProperty
        Get
            Return _Corners
        End Get
        Set(value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property

    Private _Style As eStyle = eStyle.Panel
    <System.ComponentModel.Description("The Style of the Button as eStyle choices (Button, List, Task, Vars)")> _
    Property Style As eStyle
        Get
            Return _Style
        End Get
        Set(value As eStyle)
            _Style = value
            Invalidate()
        End Set
    End Property
    Private _clickRect As Rectangle
    Property ClickRectangle As Rectangle
        Get
            Return _clickRect
        End Get
        Set(value As Rectangle)
            _clickRect = value
        End Set
    End Property

    Property Index As Integer = 0

    Private _Locked As Boolean = False
    Property Locked As Boolean
        Get
            Return _Locked
        End Get
        Set(value As Boolean)
            _Locked = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Holds 11 slots, indices 0 to 10. Reading a higher index returns Nothing, and writing to one
    ''' is ignored.
    ''' </summary>
    Dim _ExtraTag(10) As Object
    Property ExtraTag(Optional index As Integer = 0) As Object
        Get
            If index <= 10 Then
                Return _ExtraTag(index)
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If index <= 10 Then
                _ExtraTag(index) = value
            End If
        End Set
    End Property

    Private _BorderShow As Boolean = False
    Property BorderShow As Boolean
        Get
            Return _BorderShow
        End Get
        Set(value As Boolean)
            _BorderShow = value
            Invalidate()
        End Set
    End Property

    Private _BorderWidth As Integer = 0
    Property BorderWidth As Integer
        Get
            Return _BorderWidth
        End Get
        Set(value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property

    Private _BorderShadeType As LinearGradientMode = LinearGradientMode.Vertical
    Property BorderShadeType As LinearGradientMode
        Get
            Return _BorderShadeType
        End Get
        Set(value As LinearGradientMode)
            _BorderShadeType = value
            Invalidate()
        End Set
    End Property

    Private _BorderFillBlend As DaltaraControlClass = New DaltaraControlClass(
                                        New Color() {Color.Transparent, Color.Transparent},
                                        New Single() {0, 1})
    Property BorderFillBlend As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _BorderFillBlend = value
            Invalidate()
        End Set
    End Property

    Private _BorderColor As Color = Color.RoyalBlue
    Property BorderColor As Color
        Get
            Return _BorderColor
        End Get
        Set(value As Color)
            _BorderColor = value
            ' Setting BorderColor replaces BorderFillBlend with a two-stop solid blend. Any custom
            ' gradient must be assigned after BorderColor, or it is lost.
            BorderFillBlend = New DaltaraControlClass(
                                            New Color() {_BorderColor, _BorderColor},
                                            New Single() {0, 1})
            Invalidate()
        End Set
    End Property

    Private _hl_LinePos As Line_Pos = Line_Pos.TopAndBottom
    Property HL_Linepos As Line_Pos
        Get
            Return _hl_LinePos
        End Get
        Set(value As Line_Pos)
            _hl_LinePos = value
            Invalidate()
        End Set
    End Property

    Private _hl_LineColor As Color = Color.Transparent
    Property HL_LineColor As Color
        Get
            Return _hl_LineColor
        End Get
        Set(value As Color)
            _hl_LineColor = value
            Invalidate()
        End Set
    End Property

    Private _hl_LineWidth As Integer = 0
    Property HL_LineWidth As Integer
        Get
            Return _hl_LineWidth
        End Get
        Set(value As Integer)
            _hl_LineWidth = value
            Invalidate()
        End Set
    End Property

    Private _hl_VLineGap As Integer = 10
    Property HL_VLineGap As Integer
        Get
            Return _hl_VLineGap
        End Get
        Set(value As Integer)
            _hl_VLineGap = value
            Invalidate()
        End Set
    End Property

    Private _hl_HLineGap As Integer = 10
    Property HL_HLineGap As Integer
        Get
            Return _hl_HLineGap
        End Get
        Set(value As Integer)
            _hl_HLineGap = value
            Invalidate()
        End Set
    End Property

    Private _linkLineShow As Boolean = False
    Property LinkLineShow As Boolean
        Get
            Return _linkLineShow
        End Get
        Set(value As Boolean)
            _linkLineShow = value
            Invalidate()
        End Set
    End Property

    Private _linkLineStartPos As Point = New Point(0, 0)
    Property LinkLineStartPos As Point
        Get
            Return _linkLineStartPos
        End Get
        Set(value As Point)
            _linkLineStartPos = value
            Invalidate()
        End Set
    End Property

    Private _linkLineEndPos As Point = New Point(0, 0)
    Property LinkLineEndPos As Point
        Get
            Return _linkLineEndPos
        End Get
        Set(value As Point)
            _linkLineEndPos = value
            Invalidate()
        End Set
    End Property

    Private _linkLineWidth As Int32 = Skin_1.Skin.DefaultLinkLineWidth
    Property LinkLineWidth As Int32
        Get
            Return _linkLineWidth
        End Get
        Set(value As Int32)
            _linkLineWidth = value
            Invalidate()
        End Set
    End Property

    Private _linkLineColor As Color = Color.Transparent
    Property LinkLineColor As Color
        Get
            Return _linkLineColor
        End Get
        Set(value As Color)
            _linkLineColor = value
            Invalidate()
        End Set
    End Property

    Private _ColorFillSolid As Color = Color.Transparent
    <System.ComponentModel.Description("The Solid Color to fill the Button"), System.ComponentModel.Category("Appearance Button")> _
    Property ColorFillSolid As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(value As Color)
            _ColorFillSolid = value
            UpdateDimColors()
            Invalidate()
        End Set
    End Property

    Private _Image As Image = Nothing
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("Get or Set the small Image next to text"), ComponentModel.DefaultValue("(None)")> _
    Property Image As Image
        Get
            Return _Image
        End Get
        Set(value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property

    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("Get or Set the placement of the Image"), ComponentModel.DefaultValue(32)> _
    Property ImageAlign As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(value As ContentAlignment)
            _ImageAlign = value
            Invalidate()
        End Set
    End Property

    Private _ImageSize As Size = New Size(16, 16)
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("Get or Set the Size of the Image"), ComponentModel.DefaultValue("16, 16")> _
    Property ImageSize As Size
        Get
            Return _ImageSize
        End Get
        Set(value As Size)
            _ImageSize = value
            Invalidate()
        End Set
    End Property

    Private _Imagelist As ImageList = New ImageList
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("Get or Set the ImageList control"), ComponentModel.DefaultValue("(None)")> _
    Property Imagelist As ImageList
        Get
            Return _Imagelist
        End Get
        Set(value As ImageList)
            _Imagelist = value
            Invalidate()
        End Set
    End Property

    Private _ImageIndex As Integer
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("Get or Set the ImageList control")> _
    Property ImageIndex As Integer
        Get
            Return _ImageIndex
        End Get
        Set(value As Integer)
            ' An index that is outside the list, or given while the list is empty, is ignored, and
            ' the previous index and Image stay.
            If Imagelist.Images.Count > 0 AndAlso (value >= 0 And value < Imagelist.Images.Count) Then
                _ImageIndex = value
                Image = Imagelist.Images.Item(value)
                Invalidate()
            End If
        End Set
    End Property

    Private _TextSmoothingMode As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    Property TextSmoothingMode As Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(value As Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property

    Private _Text As String = ""
    Public Overrides Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
            Invalidate()
        End Set
    End Property

    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Property TextAlign As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property

    Private _TextMargin As Padding = New Padding(2)
    Property TextMargin As Padding
        Get
            Return _TextMargin
        End Get
        Set(value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property

    Private _AuxText As String = ""
    Property AuxText As String
        Get
            Return _AuxText
        End Get
        Set(value As String)
            ' The event fires before the new value is stored, so a handler reading AuxText still
            ' sees the old text. The new text arrives only in NewVal.
            If _AuxText <> value Then
                RaiseEvent AuxTextChanged(Me, value)
            End If
            _AuxText = value
            Invalidate()
        End Set
    End Property

    Private _AuxFont As Font = New Font("Calibri", sn(10), FontStyle.Regular)
    Property AuxFont As Font
        Get
            Return _AuxFont
        End Get
        Set(value As Font)
            _AuxFont = value
            Invalidate()
        End Set
    End Property

    Private _AuxForeColor As Color = Color.Gray
    Property AuxForeColor As Color
        Get
            Return _AuxForeColor
        End Get
        Set(value As Color)
            _AuxForeColor = value
            Invalidate()
        End Set
    End Property

    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Property AuxTextAlign As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(value As ContentAlignment)
            _AuxTextAlign = value
            Invalidate()
        End Set
    End Property

    Private _AuxTextMargin As Padding = New Padding(2)
    Property AuxTextMargin As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(value As Padding)
            _AuxTextMargin = value
            Invalidate()
        End Set
    End Property

    'The Percentage used to divide the size among Text and Aux Text
    Private _AuxSpacePercent As Single
    ''' <summary>
    ''' Exposed as a percentage but stored as a fraction, so 25 is kept as 0.25. It is the share of
    ''' the area given to AuxText in Task and Vars styles.
    ''' </summary>
    Property AuxSpacePercent As Single
        Get
            Return _AuxSpacePercent * 100
        End Get
        Set(value As Single)
            _AuxSpacePercent = value / 100
            Invalidate()
        End Set
    End Property

    Private _HelpIndex As String
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("Get or Set the Help file message index")>
    Property HelpIndex As String
        Get
            Return _HelpIndex
        End Get
        Set(value As String)
            _HelpIndex = value
        End Set
    End Property

    Private _CanLock As Boolean = True
    <System.ComponentModel.Description("Allows the button to be locked when System_lock =true")> _
    <System.ComponentModel.Category("Appearance Button")>
    Property CanLock As Boolean
        Get
            Return _CanLock
        End Get
        Set(value As Boolean)
            _CanLock = value
        End Set
    End Property

    Private _DisBorderFillBlend As DaltaraControlClass = New DaltaraControlClass(
                                        New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)},
                                        New Single() {0, 1})
    Property DisBorderFillBlend As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(value As DaltaraControlClass)
            _DisBorderFillBlend = value
            Invalidate()
        End Set
    End Property

    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    <System.ComponentModel.Category("Appearance Button"), System.ComponentModel.Description("Get or Set the color of the disabled button Text"), ComponentModel.DefaultValue(GetType(Color), "DimGray")> _
    Property DisabledTextCol As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(value As Color)
            _DisabledTextCol = value
            Invalidate()
        End Set
    End Property

#End Region
#Region "Drawing"

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = _TextSmoothingMode

        Dim BorderPen As Pen
        Dim fBlendTemp As DaltaraControlClass
        Dim CurForeColor As Color
        Dim CurAuxForeColor As Color

        ' When disabled, the border blend, fill and both caption colors switch to their disabled
        ' counterparts together.
        If Me.Enabled Then
            fBlendTemp = Me._BorderFillBlend
            CurForeColor = Me.ForeColor
            CurAuxForeColor = Me._AuxForeColor
        Else
            fBlendTemp = Me._DisBorderFillBlend
            CurForeColor = Me._DisabledTextCol
            CurAuxForeColor = Me._DisabledTextCol

        End If

        ' With a border shown, the area is one pixel smaller than the control so that the inset
        ' pen's outer edge stays inside the control bounds.
        If Me.BorderShow And Me.BorderWidth > 0 Then
            'Make area slightly smaller so that border width can be drawn up to the set size.
            Me.ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
        Else
            Me.ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
        End If

        Dim pth As Drawing2D.GraphicsPath = GetPath()

        ' A BackgroundImage replaces the solid fill entirely; the border and lines are still drawn
        ' over it.
        If MyBase.BackgroundImage Is Nothing Then
            Using backbrush As New SolidBrush(GetFill())
                e.Graphics.FillPath(backbrush, pth)
            End Using
        End If


        If Me.BorderShow And Me.BorderWidth > 0 Then
            Using GradBrush As New LinearGradientBrush(Me.ButtonArea, Color.White, Color.White, Me.BorderShadeType)
                Dim ColorBlend As New ColorBlend()
                ' The blend follows GDI+ rules: colors and positions need the same length, with
                ' the first position at 0 and the last at 1. Otherwise assigning
                ' InterpolationColors throws.
                ColorBlend.Colors = fBlendTemp.iColor
                ColorBlend.Positions = fBlendTemp.iPoint
                GradBrush.InterpolationColors = ColorBlend
                BorderPen = New Pen(GradBrush, _BorderWidth)
                BorderPen.Alignment = System.Drawing.Drawing2D.PenAlignment.Inset
            End Using
            e.Graphics.DrawPath(BorderPen, pth)
            BorderPen.Dispose()
        End If
        'Draw Horizontal Lines
        If Me.HL_LineWidth > 0 Then
            Dim HLine1Pt As Point
            Dim HLine2Pt As Point
            Dim VLineGap As Integer = _hl_VLineGap
            Dim HLineGap As Integer = _hl_HLineGap
            Using linePen = New Pen(Me.HL_LineColor, Me.HL_LineWidth)
                If Me.HL_Linepos = Line_Pos.TopAndBottom Or Me.HL_Linepos = Line_Pos.Top Then
                    ' The top line is pushed down by half its width so that its upper edge sits at
                    ' the gap. With a gap of 10 and a width of 3, y is 11.5, which rounds to 12.
                    HLine1Pt = New Point(HLineGap, VLineGap + Me.HL_LineWidth / 2)
                    HLine2Pt = New Point(Me.Width - HLineGap, VLineGap + Me.HL_LineWidth / 2)
                    e.Graphics.DrawLine(linePen, HLine1Pt, HLine2Pt)
                End If
                If Me.HL_Linepos = Line_Pos.TopAndBottom Or Me.HL_Linepos = Line_Pos.Bottom Then
                    HLine1Pt = New Point(HLineGap, Me.Height - VLineGap - Me.HL_LineWidth / 2)
                    HLine2Pt = New Point(Me.Width - HLineGap, Me.Height - VLineGap - Me.HL_LineWidth / 2)
                    e.Graphics.DrawLine(linePen, HLine1Pt, HLine2Pt)
                End If
                ' Left draws one vertical line at x=HL_HLineGap, inset by HL_VLineGap top and
                ' bottom with no half-width offset. Line_Pos.None matches no branch, so nothing is
                ' drawn.
                If Me.HL_Linepos = Line_Pos.Left Then
                    HLine1Pt = New Point(HLineGap, VLineGap)
                    HLine2Pt = New Point(HLineGap, Me.Height - VLineGap)
                    e.Graphics.DrawLine(linePen, HLine1Pt, HLine2Pt)
                End If
                linePen.Dispose()
                HLine1Pt = Nothing
                HLine2Pt = Nothing
            End Using
        End If
        'Draw Link Lines
        If _linkLineShow And _linkLineWidth > 0 Then
            Dim LinkPT1 As Point
            Dim LinkPT2 As Point
            ' Link line points are in this control's own coordinates.
            Using LinkPen = New Pen(Me.LinkLineColor, Me.LinkLineWidth)
                LinkPT1 = Me.LinkLineStartPos
                LinkPT2 = Me.LinkLineEndPos
                e.Graphics.DrawLine(LinkPen, LinkPT1, LinkPT2)
                LinkPen.Dispose()
                LinkPT1 = Nothing
                LinkPT2 = Nothing
            End Using
        End If

        SetImageAndText(e.Graphics)

        If Me.Image IsNot Nothing And Me.Style = eStyle.Panel Then
            e.Graphics.DrawImage(Me.Image, New RectangleF(Me.Imagept, ImageSizeUse))
        End If

        Using textBrush As New SolidBrush(CurForeColor)
            e.Graphics.DrawString(Me.Text, Me.Font, textBrush, Me.TextArea, GetStringFormat(Me.TextAlign))
        End Using
        If Me.AuxText <> String.Empty Then
            Using auxBrush As New SolidBrush(CurAuxForeColor)
                e.Graphics.DrawString(Me.AuxText, Me._AuxFont, auxBrush, Me.TextArea2, GetStringFormat(Me.AuxTextAlign))
            End Using
        End If

        pth.Dispose()


    End Sub

    Private Function GetPath() As Drawing2D.GraphicsPath

        Dim pth As New GraphicsPath
        Dim ptX As Integer
        Dim ptY As Integer
        Dim ptWidth As Integer
        Dim ptHeight As Integer

        Dim bWidth As Integer = 0
        ' Without a border the shape starts one pixel outside the top-left. For a 90x25 control it
        ' runs from -1 to 90, so the fill reaches the edge pixels.
        If Me.BorderShow = False Or Me.BorderWidth = 0 Then bWidth = 1
        ' The shape is anchored at the control origin. ButtonArea contributes only its width and
        ' height, so Padding shrinks the shape without shifting it.
        ptX = 0 - bWidth
        ptY = 0 - bWidth

        ptWidth = CInt(Me.ButtonArea.Width) + bWidth
        ptHeight = CInt(Me.ButtonArea.Height) + bWidth

        'Add the corners to the path

        Dim TempCorn As CornersProperty = CheckCorners(Corners, Me.ButtonArea, True)
        ' Each corner value is a radius, and its arc is drawn in a square twice that size. A
        ' radius of 5 uses a 10x10 arc box. A radius of 0 adds no arc, and the straight edges meet
        ' at the corner.
        With pth
            Dim x, y As Integer
            x = TempCorn.UpperLeft : y = TempCorn.UpperRight
            pth.AddLine(ptX + x, ptY, ptX + ptWidth - y, ptY)
            If y > 0 Then 'if the corner is 0 then dont draw the corner this should make it much faster.
                y = y * 2
                .AddArc(ptX + ptWidth - y, ptY, y, y, 270, 90) ' Creates arc and extends start point
            End If
            x = TempCorn.UpperRight : y = TempCorn.LowerRight
            pth.AddLine(ptX + ptWidth, ptY + x, ptX + ptWidth, ptY + ptHeight - y)
            If y > 0 Then 'if the corner is 0 then dont draw the corner this should make it much faster.
                y = y * 2
                .AddArc(ptX + ptWidth - y, ptY + ptHeight - y, y, y, 0, 90) ' Creates arc and extends start point
            End If
            x = TempCorn.LowerRight : y = TempCorn.LowerLeft
            pth.AddLine(ptX + ptWidth - x, ptY + ptHeight, ptX + y, ptY + ptHeight)
            If y > 0 Then 'if the corner is 0 then dont draw the corner this should make it much faster.
                y = y * 2
                .AddArc(ptX, ptY + ptHeight - y, y, y, 90, 90) ' Creates arc and extends start point
            End If
            x = TempCorn.LowerLeft : y = TempCorn.UpperLeft
            pth.AddLine(ptX, ptY + ptHeight - x, ptX, ptY + y)
            If y > 0 Then 'if the corner is 0 then dont draw the corner this should make it much faster.
                y = y * 2
                .AddArc(ptX, ptY, y, y, 180, 90) ' Creates arc and extends start point
            End If
            ' Repeats the top edge so that the figure ends where it began, since the path is never
            ' explicitly closed.
            x = TempCorn.UpperLeft : y = TempCorn.UpperRight
            pth.AddLine(ptX + x, ptY, ptX + ptWidth - y, ptY)
        End With
        Return pth
    End Function


    Private Sub SetImageAndText(ByVal g As Graphics)
        Dim TextHeight As Integer 'The Rect to draw the button Text
        Dim AuxHeight As Integer 'The Rect to draw the Aux Text
        Dim WordLen As Integer


        ' With no Image the size is zero, so alignment positions an empty box.
        ImageSizeUse = New Size(0, 0)

        If Me.Image IsNot Nothing Then
            ImageSizeUse = Me.ImageSize
        Else
            ImageSizeUse = New Size(0, 0)
        End If

        ' Panel style lays out only the main caption and the image position. TextArea2 is not
        ' recomputed here, so it keeps whatever it last held.
        If Me.Style = eStyle.Panel Then
            Me.TextArea = AdjustRect(Me.ButtonArea, Me._TextMargin)
            Me.ImageArea = Me.ButtonArea
            Me.Imagept = ImageLocation(GetStringFormat(Me.ImageAlign), Me.ButtonArea.Size, ImageSizeUse)
            Me.Imagept.X += Me.ButtonArea.X

        ElseIf Me.Style = eStyle.Task Then
            ' Task style stacks the captions: the main text gets the top part and AuxText the
            ' bottom fraction. With a height of 40, a fraction of 0.25 and margins of 2, the main
            ' text spans y 2 to 28 and AuxText spans y 32 to 38.
            AuxHeight = CInt(Me.ButtonArea.Height * Me._AuxSpacePercent)

            With Me._TextMargin
                WordLen = g.MeasureString(Me.Text, Me.Font).Width
                Me.TextArea = AdjustRect(Me.ButtonArea, New Padding(.Left, .Top, .Right, AuxHeight + .Bottom))
            End With

            AuxHeight = CInt(Me.ButtonArea.Height - Me.ButtonArea.Height * Me._AuxSpacePercent)

            With Me._AuxTextMargin
                WordLen = g.MeasureString(Me.AuxText, Me.AuxFont).Width
                Me.TextArea2 = AdjustRect(Me.ButtonArea, New Padding(.Left, AuxHeight + .Top, .Right, .Bottom))
            End With


        ElseIf Me.Style = eStyle.Vars Then
            ' Vars style puts the captions side by side: the main text gets the left part and
            ' AuxText the right fraction. With a width of 100 and a fraction of 0.3, the split
            ' falls at x=70, before margins.
            TextHeight = CInt(Me.ButtonArea.Width * Me._AuxSpacePercent)

            With Me._TextMargin
                WordLen = g.MeasureString(Me.Text, Me.Font).Width
                Me.TextArea = AdjustRect(Me.ButtonArea, New Padding(.Left, .Top, TextHeight + .Right, .Bottom))
            End With

            TextHeight = CInt(Me.ButtonArea.Width - Me.ButtonArea.Width * Me._AuxSpacePercent)

            With Me._AuxTextMargin
                WordLen = g.MeasureString(Me.AuxText, Me.AuxFont).Width
                Me.TextArea2 = AdjustRect(Me.ButtonArea, New Padding(TextHeight + .Left, .Top, .Right, .Bottom))
            End With
        End If

    End Sub
    ''' <summary>
    ''' Positions an image box within Area from the format's alignments. Near and Far sides are
    ''' inset 2 pixels. A 16x16 box centred in 90x25 lands at (37, 4.5).
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim YUp As Single
        Select Case sf.Alignment
            Case StringAlignment.Center : ImageLocation.X = (Area.Width - ImageArea.Width) / 2
            Case StringAlignment.Near : ImageLocation.X = 2
            Case StringAlignment.Far : ImageLocation.X = Area.Width - ImageArea.Width - 2
        End Select
        YUp = (Area.Height - ImageArea.Height) / 2
        Select Case sf.LineAlignment
            Case StringAlignment.Center : ImageLocation.Y = YUp
            Case StringAlignment.Near : ImageLocation.Y = 2
            Case StringAlignment.Far : ImageLocation.Y = Area.Height - ImageArea.Height - 2
        End Select
    End Function

    ''' <summary>
    ''' The disabled fill is computed only here, so it follows ColorFillSolid only once that
    ''' property has been set.
    ''' </summary>
    Private Sub UpdateDimColors()
        'Changed 3.6.20 - Add UserControl FillColorSolid to Disabled
        _DisabledSolid = GrayTheColor(_ColorFillSolid)
    End Sub
    ''' <summary>
    ''' Adds DimDegree to every channel and clamps each to 0 to 255. Positive values lighten and
    ''' negative values darken. (250,10,100) with +20 gives (255,30,120). The result is always
    ''' opaque unless the input is returned unchanged.
    ''' </summary>
    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color
        'DimTheColor uses the DimDegree to make it darker + or lighter -
        Dim tempCol(2) As Integer
        ' Color.Transparent and a degree of 0 come back unchanged.
        If DimColor = Color.Transparent Or DimDegree = 0 Then
            Return DimColor
        End If

        tempCol(0) = DimColor.R + (DimDegree)
        tempCol(1) = DimColor.G + (DimDegree)
        tempCol(2) = DimColor.B + (DimDegree)
        If tempCol(0) > 255 Then tempCol(0) = 255
        If tempCol(1) > 255 Then tempCol(1) = 255
        If tempCol(2) > 255 Then tempCol(2) = 255
        If tempCol(0) < 0 Then tempCol(0) = 0
        If tempCol(1) < 0 Then tempCol(1) = 0
        If tempCol(2) < 0 Then tempCol(2) = 0
        Return Color.FromArgb(tempCol(0), tempCol(1), tempCol(2))
    End Function
    ''' <summary>
    ''' Weights the channels 0.3, 0.59 and 0.11 into one grey level and keeps the alpha. (200,100,0)
    ''' becomes grey 119.
    ''' </summary>
    Public Function GrayTheColor(ByVal GrayColor As Color) As Color
        'With color codes for RGB black by totalling
        Dim gColor As Integer = (GrayColor.R * 0.3) + (GrayColor.G * 0.59) + (GrayColor.B * 0.11)
        Return Color.FromArgb(GrayColor.A, gColor, gColor, gColor)
    End Function
    ''' <summary>
    ''' The disabled fill is the greyed form of ColorFillSolid.
    ''' </summary>
    Private Function GetFill() As Color
        If Me.Enabled Then
            Return _ColorFillSolid
        Else
            Return _DisabledSolid
        End If
    End Function
    'Adjusts the initial content area for margin values

    Private Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        ' Shrinks the rectangle by the padding on each side and shifts it by the left and top
        ' padding. A 90x25 rectangle with a padding of 2 becomes (2,2,86,21).
        BaseRect.Width = BaseRect.Width - Pad.Horizontal
        BaseRect.Height = BaseRect.Height - Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function
    Private Function AdjustRectMan(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        BaseRect.Width = BaseRect.Width - Pad.Horizontal
        BaseRect.Height = BaseRect.Height - Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function

    Private Function AdjustRect(ByVal BaseRect As Rectangle, ByVal Pad As Padding) As Rectangle
        BaseRect.Width = BaseRect.Width - Pad.Horizontal
        BaseRect.Height = BaseRect.Height - Pad.Vertical
        BaseRect.Offset(Pad.Left, Pad.Top)
        Return BaseRect
    End Function
    Private fnt() As Font
    Private fcolor() As Color

#End Region
End Class
