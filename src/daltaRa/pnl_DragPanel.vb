Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports daltaRa.Common
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Public Class pnl_DragPanel : Inherits Control : Implements ICloneable

    Private Authlock As Boolean
    Public Enum eDragType
        UpDown = 0
        LeftRight = 1
        Any = 2
        Both = 3
        Normal = 4
    End Enum
    Public Enum eFillType
        Solid = 0
        GradientLinear = 1
        GradientPath = 2
    End Enum
    Public Enum eMouseDrawState
        None = 0
        Over = 1
        Down = 2
        Up = 3
        Selected = 4
        UnSelected = 5
        Move = 6
        MoveYdir = 7
        MoveXDir = 8
        Help = 9
        Draging = 10
    End Enum
    ''' <summary>
    ''' Starts as Up, so hovering before any press goes to the MouseInside branch.
    ''' </summary>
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
    Public Event ButCLick(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButLockedCLick(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButLockedUp(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseDown(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event Drag(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event Drag_X(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event Drag_Y(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseInside(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event Drag_Drop(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event Drag_Drop_X(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event Drag_Drop_Y(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event GestureMove(ByVal sender As pnl_DragPanel, ByVal XVal As Integer, ByVal YVal As Integer)
    Public Event GestureStop(ByVal sender As pnl_DragPanel, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event Drag_Move(ByVal sender As pnl_DragPanel, ByVal XVal As Integer, ByVal YVal As Integer)
    Public Event Drag_Move_X(ByVal sender As pnl_DragPanel, ByVal XVal As Integer, ByVal YVal As Integer)
    Public Event Drag_Move_Y(ByVal sender As pnl_DragPanel, ByVal XVal As Integer, ByVal YVal As Integer)
    Public Event ShowHelp(ByVal sender As pnl_DragPanel, ByVal e As HelpEventArgs)

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' This is a shallow copy: the clone shares _ExtraTag, Corners, DisBorderFillBlend and
        ' every other reference field with the original.
        Return MemberwiseClone()
    End Function


    Private StartYVal As Integer
    Private StartXVal As Integer
    Const WM_LBUTTONDBLCLK As Integer = 515

    Private Declare Function SendMessage Lib "user32" _
                ( _
                        ByVal hwnd As IntPtr, _
                        ByVal wMsg As Long, _
                        ByVal wParam As Long, _
                        ByVal lParam As IntPtr _
                        ) As Long

    Private fnt() As Font
    Private fcolor() As Color
    Private CurrentFont As Font

    Public Sub New()
        InitializeComponent()

        ' SupportsTransparentBackColor must be set before BackColor becomes Transparent below, or
        ' that setter throws ArgumentException. ResizeRedraw repaints on resize because the
        ' outline depends on Size.
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer, True)

        Size = New Size(90, 25)
        ForeColor = Color.White
        BackColor = Color.Transparent
        Font = eFont.Font("Arial", 10, FontStyle.Bold)

    End Sub

#Region " Public Fields "

    Private _Corners As New CornersProperty
    <BrowsableAttribute(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Content)> _
    <Category("Design")> _
    <Description("Corners of panel")> _
Public Overloads Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property


    Private _dragType As eDragType = eDragType.Any
    <Category("Drag")> _
    <Description("Defines the drag type of the button")> _
    Public Property DragType() As eDragType
        Get
            Return _dragType
        End Get
        Set(ByVal value As eDragType)
            _dragType = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Eleven slots, index 0 to 10.
    ''' </summary>
    Private _ExtraTag(10) As Object
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property ExtraTag(Optional ByVal index As Integer = 0) As Object
        Get
            ' Indexes above 10 read as Nothing and writes to them are dropped. A negative index
            ' throws IndexOutOfRangeException.
            If index > 10 Then Return Nothing
            Return _ExtraTag(index)
        End Get
        Set(ByVal value As Object)
            If index <= 10 Then _ExtraTag(index) = value
        End Set
    End Property
    ''' <summary>
    ''' The ExtraTag slots as the pages index the control: panel(0) and .Item(0).
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Object
        Get
            Return ExtraTag(index)
        End Get
        Set(ByVal Value As Object)
            ExtraTag(index) = Value
        End Set
    End Property


    Private _HLState As Boolean = False
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            Invalidate()
        End Set
    End Property

    Private _Locked As Boolean = False
    <Category("Draw")> _
    <Description("Lock Button")> _
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            Invalidate()
        End Set
    End Property

    Private _AuthTask As daltaRa.Common.EnumPermission = 0
    <Category("Draw")> _
    <Description("AuthTask.")> _
    Public Property AuthTask() As daltaRa.Common.EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal value As daltaRa.Common.EnumPermission)
            _AuthTask = value
            Invalidate()
        End Set
    End Property

    Private _BorderShow As Boolean = True
    <Category("Draw")> _
    <Description("Show Boarder.")> _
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
    <Category("Draw")> _
    <Description("Width of boarder around button.")> _
    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal value As Integer)
            _BorderWidth = value
            Invalidate()
        End Set
    End Property

    Private _BorderColorSolid As Color
    <Category("Draw")> _
    <Description("Boarder color")> _
    Public Property BorderColorSolid() As Color
        Get
            Return _BorderColorSolid
        End Get
        Set(ByVal value As Color)
            _BorderColorSolid = value
            Invalidate()
        End Set
    End Property


    Private _ColorFillSolid As Color = SystemColors.Control
    <Category("Draw")> _
    <Description("Solid color fill of button.")> _
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal value As Color)
            _ColorFillSolid = value
            Invalidate()
        End Set
    End Property

    Private _TextSmoothingMode As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
    <DefaultValue(Drawing.Text.TextRenderingHint.ClearTypeGridFit), Category("Draw"), Description("SmoothingMode of text")> _
    Public Property TextSmoothingMode() As Drawing.Text.TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal value As Drawing.Text.TextRenderingHint)
            _TextSmoothingMode = value
            Invalidate()
        End Set
    End Property

    Private _Text As String = ""
    <[ReadOnly](False), Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), Category("Draw"), Description("Text of button.")> _
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Invalidate()
        End Set
    End Property

    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    <DefaultValue(ContentAlignment.MiddleCenter), Category("Draw"), Description("Text alignment of button.")> _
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
    <Category("Draw"), Description("Text location dimensions"), DefaultValue(GetType(Padding), "2,2,2,2")> _
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal value As Padding)
            _TextMargin = value
            Invalidate()
        End Set
    End Property

    Private _HelpIndex As String
    <Browsable(False)> _
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal value As String)
            _HelpIndex = value
        End Set
    End Property
    Private _CanLock As Boolean = True
    <Category("Draw")> _
        Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal value As Boolean)
            _CanLock = value
        End Set
    End Property
    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0.0F, 1.0F})

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Draw"), Description("The gradient border blend fill")> _
    Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _DisBorderFillBlend = value
            Invalidate()
        End Set
    End Property

    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    <Category("Draw"), Description("")> _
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

#Region " Constructor "

#End Region

#Region " Events "

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim BorderColor As Color
        Dim FillColor, TextColor As Color

        If Enabled Then
            TextColor = ForeColor
            ' Highlighted draws the border in the fill colour, so the border blends into the fill.
            If Not HLState Then
                BorderColor = BorderColorSolid
                FillColor = ColorFillSolid
            Else
                BorderColor = ColorFillSolid
                FillColor = ColorFillSolid
            End If
        Else
            BorderColor = Skin.DeckGraphics.Deck_Monument
            FillColor = Skin.DeckGraphics.Deck_Monument
            TextColor = Skin.DisabledColor
        End If

        If BorderShow Then
            ' One pixel is taken off when a border is drawn so its right and bottom edges stay
            ' inside the control. A 90 x 25 panel gives 0,0,89,24 before Padding is applied.
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Size.Width - 1, Size.Height - 1), Padding)
        Else
            ButtonArea = daltaRa.Controls.AdjustRect(New RectangleF(0, 0, Size.Width, Size.Height), Padding)
        End If

        ' GetPath reads ButtonArea, so ButtonArea must be set first.
        Dim path As Drawing2D.GraphicsPath = GetPath()

        ' With a BackgroundImage the fill is skipped so the image painted by the base background
        ' pass shows through.
        If BackgroundImage Is Nothing Then
            Using FillBrush As Brush = New SolidBrush(FillColor)
                e.Graphics.FillPath(FillBrush, path)
            End Using
        End If

        If BorderShow Then
            Using border As New Pen(BorderColor, _BorderWidth)
                e.Graphics.DrawPath(border, path)
            End Using
        End If

        path.Dispose()

        ' Draw text
        TextArea = daltaRa.Controls.AdjustRect(ButtonArea, _TextMargin)
        Using TextBrush As New SolidBrush(TextColor)
            e.Graphics.DrawString(Text, Font, TextBrush, TextArea, daltaRa.Controls.GetStringFormat(TextAlign))
        End Using
    End Sub

    ' Returns the GraphicsPath of our custom button
    Private Function GetPath() As GraphicsPath
        Dim path As New GraphicsPath

        Dim StartX As Integer = 0
        Dim StartY As Integer = 0
        Dim x As Integer = 0
        Dim y As Integer = 0
        ' Single to Integer rounds to the nearest value, so a fractional area loses up to half a
        ' pixel.
        Dim Width As Integer = ButtonArea.Width
        Dim Height As Integer = ButtonArea.Height

        ' Corners? Check or Correct if not.
        Dim pathCorners As CornersProperty = daltaRa.Controls.CheckCorners(Corners, ButtonArea, True)

        Dim radius As Integer

        ' The path is drawn clockwise so that it can be used as a clipping path

        ' Inset Top
        With path
            ' Corner values are radii. radius holds the corner the line leaves and diameter the
            ' corner it reaches, doubled only for the arc box. With UpperLeft 5, UpperRight 5 and
            ' width 89, the top line runs from x 5 to 84 and the arc box spans x 79 to 89.
            radius = pathCorners.UpperLeft
            Dim diameter As Integer = pathCorners.UpperRight

            ' Inserted addition to path to join two arcs
            .AddLine(StartX + radius, StartY, x + Width - diameter, StartY)

            If diameter > 0 Then
                diameter *= 2
                ' Corner Upper Right
                .AddArc(StartX + Width - diameter, StartY, diameter, diameter, 270, 90)
            End If

            ' Right side
            radius = pathCorners.UpperRight
            diameter = pathCorners.LowerRight
            .AddLine(StartX + Width, StartY + radius, StartX + Width, StartY + Height - diameter)
            If diameter > 0 Then
                diameter *= 2
                ' Bottom Right Corner
                .AddArc(StartX + Width - diameter, StartY + Height - diameter, diameter, diameter, 0, 90)
            End If

            ' Bottom
            radius = pathCorners.LowerRight
            diameter = pathCorners.LowerLeft
            .AddLine(StartX + Width - radius, StartY + Height, StartX + diameter, StartY + Height)
            If diameter > 0 Then
                diameter *= 2
                ' Bottom Left Corner
                .AddArc(StartX, StartY + Height - diameter, diameter, diameter, 90, 90)
            End If

            ' Left
            radius = pathCorners.LowerLeft
            diameter = pathCorners.UpperLeft
            .AddLine(StartX, StartY + Height - radius, StartX, StartY + diameter)
            If diameter > 0 Then
                diameter *= 2
                ' Top Left Corner
                .AddArc(StartX, StartY, diameter, diameter, 180, 90)
            End If

            ' Additional top line to join arcs (top)
            radius = pathCorners.UpperLeft
            diameter = pathCorners.UpperRight
            .AddLine(StartX + radius, StartY, StartX + Width - diameter, StartY)
        End With
        Return path
    End Function

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' MouseUp only resets the state when the panel was unlocked, so a drag released while
        ' locked can still be in Move or Down here.
        If MouseDrawState = eMouseDrawState.Move Or MouseDrawState = eMouseDrawState.Down Then MouseDrawState = eMouseDrawState.None

        ' Or and And do not short-circuit, so ActiveSession.User.IsLocked is read on every press
        ' even when Locked is set or CanLock is off. ActiveSession.User must not be Nothing. The
        ' same test guards move and release.
        If (Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked)) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            RaiseEvent ButLockedCLick(Me, e)
        Else
            ActiveSession.SetNextLogoff(0)
            ' Presses in help mode do nothing here because MouseUp handles them. SetNextLogoff
            ' still runs first.
            If Help_ButMode Then Exit Sub
            If Not Locked And Not Authlock Then
                Focus()
                Dim flag As Boolean
                ' The hit test uses ButtonArea from the last paint. A press in a rounded-off
                ' corner leaves the state as it was, so the release raises no click or drop but
                ' still raises ButMouseUp.
                Using hitPath As GraphicsPath = GetPath()
                    If (hitPath.IsVisible(e.X, e.Y)) Then flag = True Else flag = False
                End Using
                If flag Then
                    MouseDrawState = eMouseDrawState.Selected
                    StartYVal = e.Y
                    StartXVal = e.X
                    TempDat &= vbTab & " (Set Drag start)"
                    ' Normal raises ButDrag at the press, before ButMouseDown.
                    If DragType = eDragType.Normal Then RaiseEvent ButDrag(Me, e)
                    RaiseEvent ButMouseDown(Me, e)
                End If
            End If
        End If
    End Sub
    Private Sub Button_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If (Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked)) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
        Else
            ' Any exception from the audit call or a subscriber is caught and dropped at the end
            ' of this block. State set before the throw stays.
            Try

                If MouseDrawState = eMouseDrawState.Selected Then
                    If DragType = eDragType.Normal Then
                        Dim YVal As Integer = e.Y - StartYVal
                        Dim XVal As Integer = e.X - StartXVal
                        If YVal <> 0 Or XVal <> 0 Then
                            If Not TempMoving Then
                                SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Drag: " & vbTab & Text & "...")
                                TempMoving = True
                            End If
                            MouseDrawState = eMouseDrawState.Move
                            RaiseEvent GestureMove(Me, XVal, YVal)

                        End If
                        ' Exit skips the Move block below, so the first nonzero move raises only
                        ' GestureMove. Later moves, now in Move, raise Drag_Move. Offsets are
                        ' measured from the press point, not the last move.
                        Exit Sub
                    Else
                        Dim XMoveAbs As Integer = Math.Abs(e.X - StartXVal)
                        Dim YMoveAbs As Integer = Math.Abs(e.Y - StartYVal)
                        If DragType = eDragType.Any Then
                            ' Any starts a free drag once either axis moves more than 4 pixels
                            ' from the press point.
                            If XMoveAbs > 4 Or YMoveAbs > 4 Then
                                MouseDrawState = eMouseDrawState.Move
                                RaiseEvent Drag(Me, e)
                            End If
                        End If
                        If DragType = eDragType.Both Or DragType = eDragType.UpDown Then
                            If YMoveAbs > 10 Then 'Moved the minimum
                                ' Vertical needs Y moved over 10 and over half of X, and
                                ' horizontal below needs X over 5 times Y, so both can never pass
                                ' at once. Between the ratios neither one fires: X 30 and Y 11
                                ' fail both tests, the state stays Selected, and the release
                                ' raises ButCLick.
                                If (YMoveAbs > XMoveAbs * 0.5) Then 'Vert?
                                    MouseDrawState = eMouseDrawState.MoveYdir
                                    RaiseEvent Drag_Y(Me, e)
                                End If
                            End If

                        End If


                        If DragType = eDragType.Both Or DragType = eDragType.LeftRight Then
                            If XMoveAbs > 10 Then 'Moved the minimum
                                If Math.Abs(e.X - StartXVal) > Math.Abs(e.Y - StartYVal) * 5 Then 'Horz?
                                    MouseDrawState = eMouseDrawState.MoveXDir
                                    RaiseEvent Drag_X(Me, e)
                                End If
                            End If
                        End If
                    End If

                End If

                ' This runs in the same call that left Selected, so the move that crosses a
                ' threshold raises Drag then Drag_Move (or Drag_Y then Drag_Move_Y) together. Once
                ' out of Selected, the direction stays fixed until MouseUp.
                If MouseDrawState = eMouseDrawState.Move Then
                    Dim YVal As Integer = e.Y - StartYVal
                    Dim XVal As Integer = e.X - StartXVal

                    If YVal <> 0 Or XVal <> 0 Then
                        ' TempMoving limits the drag audit entry to one per gesture, and MouseUp
                        ' clears it.
                        If Not TempMoving Then
                            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Drag: " & vbTab & Text & "...")
                            TempMoving = True
                        End If
                        RaiseEvent Drag_Move(Me, XVal, YVal)
                    End If
                ElseIf MouseDrawState = eMouseDrawState.MoveYdir Then
                    Dim YVal As Integer = e.Y - StartYVal
                    Dim XVal As Integer = e.X - StartXVal
                    If YVal <> 0 Then
                        If Not TempMoving Then
                            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Drag YDir: " & vbTab & Text & "...")
                            TempMoving = True
                        End If
                        RaiseEvent Drag_Move_Y(Me, XVal, YVal)
                    End If

                ElseIf MouseDrawState = eMouseDrawState.MoveXDir Then
                    Dim YVal As Integer = e.Y - StartYVal
                    Dim XVal As Integer = e.X - StartXVal
                    If XVal <> 0 Then
                        If Not TempMoving Then
                            TempMoving = True
                        End If
                        RaiseEvent Drag_Move_X(Me, XVal, YVal)
                    End If
                ElseIf MouseDrawState = eMouseDrawState.Up Then
                    ' Up means no press is in progress. Hovering raises MouseInside whenever x
                    ' differs from the last press point, which is 0 before the first press.
                    Dim XVal As Integer = e.X - StartXVal
                    If XVal <> 0 Then
                        RaiseEvent MouseInside(Me, e)
                    End If

                End If

            Catch ex As Exception

            End Try
        End If

    End Sub
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If (Me.Locked Or (Me.CanLock And ActiveSession.User.IsLocked)) Then
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Button Locked: " & vbTab & Text)
            RaiseEvent ButLockedUp(Me, e)
        Else
            ' In help mode the release ends help mode and stops the flashing help button, and no
            ' click or drag event is raised. ActiveHelpBut_New must be set while Help_ButMode is
            ' on.
            If Help_ButMode Then
                SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & vbTab & " Help Active")
                MouseDrawState = eMouseDrawState.Up
                ActiveHelpBut_New.Flashrate = 0
                ActiveHelpBut_New.HLState = False
                Help_ButMode = False
                Dim hd As New frmHelp
                hd.Dispose() : hd = Nothing
            Else
                ' TempDat is reset on each release, so one audit entry is written per unlocked
                ' release, including releases after a press outside the outline.
                TempDat = AppGlobals.MyActiveForm & vbTab & " Button Up: " & vbTab & Text
                If Not Locked And Not Authlock Then
                    If MouseDrawState = eMouseDrawState.Selected Then
                        RaiseEvent ButCLick(Me, e)
                    ElseIf MouseDrawState = eMouseDrawState.Move Then
                        ' Any and Normal drags both end in Move, so both get Drag_Drop followed by
                        ' GestureStop.
                        RaiseEvent Drag_Drop(Me, e)
                        RaiseEvent GestureStop(Me, e)
                    ElseIf MouseDrawState = eMouseDrawState.MoveXDir Then
                        RaiseEvent Drag_Drop_X(Me, e)
                    ElseIf MouseDrawState = eMouseDrawState.MoveYdir Then
                        RaiseEvent Drag_Drop_Y(Me, e)
                    End If
                    ' Raised after whichever click or drop event fired, and for every release that
                    ' reaches here.
                    RaiseEvent ButMouseUp(Me, e)
                    Invalidate(Rectangle.Round(ButtonArea))
                    MouseDrawState = eMouseDrawState.Up
                    ' Cleared here so the next gesture writes its own drag audit entry.
                    TempMoving = False
                    TempDat &= vbTab & " (ButDragDrop Event (Drag))"
                End If
                SysAudit.WriteAuditButton(TempDat)
            End If


        End If
    End Sub

#End Region

End Class
