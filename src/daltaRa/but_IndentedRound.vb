' Draws an owner-painted button, either round (an ellipse) or a rounded rectangle, with an edge
' ring, a solid or gradient fill, a one-pixel outline, an optional image, a caption and an
' optional aux caption. Mouse input becomes the button's own ButCLick, ButMouseDown, ButMouseUp
' and ButDoubleCLick events, and these are held back while the button or the session user is
' locked. Pressing sets MouseDrawState and _HLState, and GetFill, GetFillBlend and SetImageAndText
' read both during OnPaint, so the pressed look follows that state. Timer1 clears the highlight
' after release, Timer repeats ButCLick for auto-scroll, and Timer2 flashes the edge while help
' mode runs. A help-type button switches the shared Help_ButMode on or off. While that mode is on,
' ordinary buttons ignore new presses, and the release of a press already recorded opens frmHelp
' at the button's HelpIndex.
Option Explicit On

Imports daltaRa.Common
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports System.Threading
Imports System.Resources


<Serializable()> Public Class but_IndentedRound : Implements Interfaces_VB.iKBText, ICloneable


    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares the same blend objects, fonts,
    ''' image, image list and ExtraTag array with the original; changing one of those through either
    ''' copy shows in both.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    Public Sub New()
        InitializeComponent()
        ' UserPaint with AllPaintingInWmPaint and DoubleBuffer leaves all drawing to OnPaint and
        ' avoids flicker. SupportsTransparentBackColor must be set before the transparent
        ' BackColor below, because WinForms rejects Color.Transparent on a control without that
        ' style.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        Me.Size = New Size(90, 25)
        Me.ForeColor = Color.White
        Me.BackColor = Color.Transparent
        Me.Font = eFont.Font("Arial", 10, FontStyle.Bold)
        ' 200 ms is how long the pressed highlight stays after a release before Timer1_Tick clears
        ' it.
        Timer1.Interval = 200
        Timer1.Enabled = False
    End Sub

#Region "Enumerations"
    ''' <summary>
    ''' Round builds ellipses sized from Width alone; Normal builds a rounded rectangle using
    ''' Corners.
    ''' </summary>
    Public Enum eStyle
        Round
        Normal
    End Enum
    ''' <summary>
    ''' Selects the brush used for the inner surface in OnPaint; a disabled button is always filled
    ''' Solid, whatever is set here.
    ''' </summary>
    Public Enum eFillType
        Solid
        GradientLinear
        GradientPath
    End Enum
    ''' <summary>
    ''' Only Up, Down and None are ever assigned in this class; Down moves the caption down one
    ''' pixel and selects the click colours.
    ''' </summary>
    Public Enum eMouseDrawState
        None
        Down
        Up
        Selected
        UnSelected
        Help
    End Enum

#End Region

#Region "Button Methods - Button Events, Clicks, Drawing etc"
    Private MouseDrawState As eMouseDrawState = eMouseDrawState.Up
    Private PressedOffset As Integer = 0
    Private Imagept As PointF
    ''' <summary>
    ''' Recomputed at the start of every paint. The mouse handlers also use them, for invalidation
    ''' and for double-click hit testing, so they reflect the last paint.
    ''' </summary>
    Private ButtonArea, ButtonArea_Outer, ButtonArea_Inner, ImageArea As RectangleF
    Private TextArea As RectangleF
    Private TextArea2 As RectangleF
    ''' <summary>
    ''' Set from the measured aux caption height, and only in the Round branch of OnPaint;
    ''' SetImageAndText sizes the aux caption strip from it.
    ''' </summary>
    Public AuxTextHeight As Integer = 0
    Private ImageSizeUse As Size


    Private LineOffset As Single = 0
    Private _ClickColorBlend() As Color
    ''' <summary>
    ''' Built only by UpdateDimBlends; GetFillBlend returns it when the button is disabled.
    ''' </summary>
    Private _DisabledBlend As DaltaraControlClass
    Private _ClickColorSolid As Color
    Private _DisabledSolid As Color
    ''' <summary>
    ''' The fill type OnPaint actually uses. The FillType setter copies into it, an enabled and
    ''' authorised paint resets it to FillType, a disabled paint forces Solid, and an unauthorised
    ''' paint leaves the last value in place.
    ''' </summary>
    Dim DefaultFillType As eFillType
    ''' <summary>
    ''' Start of the current help flash. Timer2_Tick allows ten seconds from here; DateTime.MinValue
    ''' marks that no flash is running.
    ''' </summary>
    Private StartTime As DateTime = DateTime.MinValue

    Dim rectImage As Rectangle
    ''' <summary>
    ''' Acts only for help-type buttons and toggles help mode. The second click of a double click is
    ''' ignored, so a double click does not switch the mode on and straight back off.
    ''' </summary>
    Public Sub Button_click(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.Click
        If AsHelpButton Then
            If e.Clicks = 2 Then
                Exit Sub
            End If
            ' Entering help mode records this button as the active help button, lights its edge
            ' and saves ForeColor for Timer2 to restore. Flashrate 0.5 makes its setter start
            ' Timer2 at 500 ms and set Help_ButMode. StartTime opens the ten-second window.
            If Not Help_ButMode Then
                ActiveHelpBut_New = Me
                Help_ButMode = True
                HL_EdgeState = True
                default_fore_color = ForeColor
                Flashrate = 0.5
                StartTime = Now
            Else

                ' Setting Flashrate to 0 already stops Timer2, clears the edge, restores
                ' StandBy_ForeColor and calls Header_New.CleanupFlashingHelpForm; the lines that
                ' follow also reset the shared help state.
                Flashrate = 0
                ActiveHelpBut_New = Me
                HL_EdgeState = False
                Help_ButMode = False
                StartTime = DateTime.MinValue
            End If
        End If
    End Sub
    '
    Public DoublePressed As Boolean
    Public AsHelpButton As Boolean = False
    ''' <summary>
    ''' Copied back into ForeColor whenever Flashrate is set to 0, so it must hold the colour the
    ''' button shows when not flashing.
    ''' </summary>
    Public StandBy_ForeColor As Color
    ''' <summary>
    ''' Raised on mouse down, not on release. It is also raised by a mnemonic key and on every
    ''' auto-repeat tick, and the tick passes Nothing as e, so handlers must accept a null argument.
    ''' </summary>
    Public Event ButCLick(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Event ButMouseDown(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButMouseUp(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ButDoubleCLick(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs)


    Public Event ShowHelp(ByVal sender As but_IndentedRound, ByVal e As HelpEventArgs)

    ''' <summary>
    ''' Standard Win32 mouse message numbers; only WM_LBUTTONDBLCLK is sent by this class.
    ''' </summary>
    Const WM_LBUTTONDBLCLK As Int32 = 515
    Const WM_LBUTTONDOWN As Int32 = 513
    Const WM_LBUTTONUP As Int32 = 514
    Const WM_MBUTTONDBLCLK As Int32 = 521
    Const WM_MBUTTONDOWN As Int32 = 519
    Const WM_MBUTTONUP As Int32 = 520
    Const WM_MOUSEMOVE As Int32 = 512
    Const WM_RBUTTONDBLCLK As Int32 = 518
    Const WM_RBUTTONDOWN As Int32 = 516
    Const WM_RBUTTONUP As Int32 = 517
    ''' <summary>
    ''' Used to pass a double click that falls outside the round shape on to the parent. wParam and
    ''' lParam are zero, so the parent receives no click coordinates.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private fnt() As Font
    Private fcolor() As Color

    ''' <summary>
    ''' For an ordinary button the double click is raised first and then hit-tested against the
    ''' ellipse of ButtonArea_Outer, even in Normal style. A click outside that ellipse is also
    ''' forwarded to the parent. With BorderWidth 0 the outer rectangle is empty, so every double
    ''' click is forwarded.
    ''' </summary>
    Private Sub Button_MouseDoubleClick(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDoubleClick

        If AsHelpButton = False Then
            If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked = True) Then Exit Sub
            '   ---------------------------------------------------------------------------------------------
            '   By passing a 0 value we ensure the NextLogoff flag will always be set.
            '   ---------------------------------------------------------------------------------------------
            ActiveSession.SetNextLogoff(0)
            '   ---------------------------------------------------------------------------------------------

            If Locked = False Then
                RaiseEvent ButDoubleCLick(Me, e)
                Using hitPath As GraphicsPath = Me.GetPath_Border()
                    If Not hitPath.IsVisible(e.X, e.Y) Then
                        SendMessage(Me.Parent.Handle, WM_LBUTTONDBLCLK, IntPtr.Zero, IntPtr.Zero)
                    End If
                End Using
            End If

        Else

            ' A help-type button writes a tab-separated audit line with the active form, the
            ' caption and the event name, then stops any flash before raising the event.
            SysAudit.WriteAuditButton(AppGlobals.MyActiveForm & Chr(9) & " Button Press: " & Chr(9) & Me.Text & Chr(9) & "( ButDoubleClick Event)")

            Flashrate = 0
            HL_EdgeState = False


            RaiseEvent ButDoubleCLick(Me, e)
        End If

    End Sub

    ''' <summary>
    ''' Set by a press that was accepted and cleared on release. MouseUp ignores releases without
    ''' it, and Timer_Tick keeps repeating only while it is True.
    ''' </summary>
    Public ButPressed As Boolean
    Public Sub Button_MouseDown(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' A help-type button only shows the pressed look and stops auto-repeat; it raises no
        ' events here, since its work happens in Button_click.
        If AsHelpButton Then
            _HLState = True
            ' Refresh paints at once, so the click colours appear before ButCLick handlers run,
            ' including ones that block with dialogs. MouseDrawState becomes Down only after this
            ' paint, so the forced paint uses _HLState and has no caption offset yet.
            Invalidate(Rectangle.Round(Me.ButtonArea_Inner))
            Refresh()
            MouseDrawState = eMouseDrawState.Down
            Timer.Enabled = False
        Else
            If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked = True) Then
                Exit Sub
            End If
            '   ---------------------------------------------------------------------------------------------
            '   By passing a 0 value we ensure the NextLogoff flag will always be set.
            '   ---------------------------------------------------------------------------------------------
            ActiveSession.SetNextLogoff(0)
            '   ---------------------------------------------------------------------------------------------
            If Help_ButMode Then
                Exit Sub
            End If

            ButPressed = True
            DoublePressed = False
            If Locked = False Then
                ' On the second click of a double click ButPressed stays True but ButCLick is not
                ' raised again. The double click therefore gives one ButCLick from the first
                ' press, then ButDoubleCLick, and the release still raises ButMouseUp.
                If e.Clicks = 2 Then

                    DoublePressed = True
                    Exit Sub
                End If
            End If

            _HLState = True
            Invalidate(Rectangle.Round(Me.ButtonArea_Inner))
            Refresh()
            MouseDrawState = eMouseDrawState.Down
            RaiseEvent ButCLick(Me, e)
            RaiseEvent ButMouseDown(Me, e)
            ' Auto-repeat: Timer first fires after ScrollPause ms, and Timer_Tick then shortens
            ' the interval. A ScrollPause of 0 or less turns repeating off.
            If AutoScroll AndAlso ScrollPause > 0 Then
                Timer.Interval = ScrollPause
                Timer.Enabled = True
            Else
                Timer.Enabled = False
            End If
        End If
    End Sub
    Public Sub Button_MouseUp(ByVal sender As but_IndentedRound, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If AsHelpButton Then
            ' A help-type button goes back to Up and lets Timer1 clear its highlight 200 ms later.
            MouseDrawState = eMouseDrawState.Up
            Timer1.Enabled = True
        Else
            If Locked = True Or (CanLock = True And ActiveSession.User.IsLocked = True) Then
                Exit Sub
            End If

            If ButPressed = False Then
                Exit Sub
            End If


            If Help_ButMode Then

                If AsHelpButton = False Then
                    MouseDrawState = eMouseDrawState.Up
                    ' Stops the flash on the help button that started the mode; its Flashrate
                    ' setter also cleans up the flashing help form. ShowDialog blocks until the
                    ' help form closes, and the form is disposed after that.
                    ActiveHelpBut_New.Flashrate = 0
                    ActiveHelpBut_New.HLState = False
                    Help_ButMode = False
                    Dim xt As New frmHelp
                    xt.LoadForm(_HelpIndex, Declarations.enumHelpType.Normal)
                    xt.ShowDialog()
                    xt.Dispose()
                    xt = Nothing
                    Exit Sub
                End If
            End If
            If ButPressed Then
                RaiseEvent ButMouseUp(Me, e)
                ButPressed = False
                MouseDrawState = eMouseDrawState.Up


                ' With auto-repeat the highlight is cleared at once, because repeating has
                ' stopped. Otherwise Timer1 holds the pressed look for 200 ms, so even a very
                ' short click is seen.
                If AutoScroll = True Then
                    Timer.Enabled = False
                    Me.HLState = False
                    Me.Invalidate()
                    Refresh()
                Else
                    Timer1.Enabled = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Alt plus the mnemonic selects the button and raises ButCLick with a synthetic left click at
    ''' 0,0, unless the button or the session user is locked. No ButMouseDown or ButMouseUp is
    ''' raised.
    ''' </summary>
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        If MyBase.CanSelect And MyBase.IsMnemonic(charCode, Me.Text) Then
            MyBase.Select()
            If Not (Locked = True Or (CanLock = True And ActiveSession.User.IsLocked = True)) Then
                RaiseEvent ButCLick(Me, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            End If
            ' Returning True marks the key as handled even when the lock suppresses ButCLick, so
            ' the mnemonic is not passed on to other controls.
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' One-shot: the timer disables itself. It clears _HLState directly rather than through
    ''' HLState, so MouseDrawState is not forced to None, and Refresh repaints at once.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        _HLState = False
        Invalidate()
        Refresh()
    End Sub
    ''' <summary>
    ''' Each tick while the button is held raises ButCLick and lowers the interval by
    ''' ScrollAccelRate, down to a floor of 100 ms. With the defaults of 300 and 30, repeats come
    ''' after 300, 270, 240, 210, 180, 150 and 120 ms, then every 100 ms, because 120 − 30 = 90 is
    ''' raised to 100.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If ButPressed = True AndAlso Me.Enabled = True And ScrollPause <> 0 Then
            RaiseEvent ButCLick(Me, Nothing)
            Me.Timer.Interval -= _ScrollAccelRate
            If Me.Timer.Interval < 100 Then Me.Timer.Interval = 100
        Else
            ' Reached once the button is released, disabled by a handler, or ScrollPause is 0.
            ' Setting HLState to False also resets MouseDrawState to None.
            Timer.Enabled = False
            HLState = False
        End If
    End Sub

#End Region

#Region "Button Properties - Exposed"

    Private CurrentFont As Font

    ''' <summary>
    ''' Saved when help mode begins; Timer2 switches ForeColor between it and Skin.DarkOrange.
    ''' </summary>
    Private default_fore_color As Color
    ''' <summary>
    ''' Vertical gap between the circle and the aux caption in Round style, added to the height when
    ''' the control grows.
    ''' </summary>
    Public TextSpaceUnderButton As Integer = SysTools.sn(2)

#Region "Style"
    Private _Style As eStyle = eStyle.Round
    Public Property Style() As eStyle
        Get
            Return _Style
        End Get
        Set(ByVal Value As eStyle)
            _Style = Value
        End Set
    End Property
    '
    Private _Corners As New CornersProperty(6)
    <Description("Get or Set the radus of the Corners"), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public Property Corners() As CornersProperty
        Get
            Return _Corners
        End Get
        Set(ByVal value As CornersProperty)
            _Corners = value
            Invalidate()
        End Set
    End Property


#End Region

#Region "Button States"

    ' ----------------------------------------------------------------------------------------------------------
    '   Highlight Colors.
    ' ----------------------------------------------------------------------------------------------------------
    Private _HLState As Boolean = False
    ''' <summary>
    ''' Besides setting the flag, this resets MouseDrawState to None, which drops the pressed
    ''' caption offset. Code that must keep MouseDrawState, such as MouseDown and Timer1_Tick,
    ''' writes _HLState directly.
    ''' </summary>
    Public Property HLState() As Boolean
        Get
            Return _HLState
        End Get
        Set(ByVal value As Boolean)
            _HLState = value
            MouseDrawState = eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' The share of the button left see-through, in percent (the pages set 0: opaque).
    ''' </summary>
    Public Property UserTransparency As Integer = 0
#Region "Highlight State - EDGE"
    Private _HL_EdgeState As Boolean = False
    ''' <summary>
    ''' When True, OnPaint colours the edge ring with HL_EdgeColorBlend instead of the blend derived
    ''' from SurroundColor. Timer2_Tick flips the field directly and then invalidates.
    ''' </summary>
    Public Property HL_EdgeState() As Boolean
        Get
            Return _HL_EdgeState
        End Get
        Set(ByVal value As Boolean)
            _HL_EdgeState = value
            MouseDrawState = eMouseDrawState.None
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' GDI+ interpolation blends need as many positions as colours, starting at 0 and ending at 1;
    ''' every blend in this class keeps that shape.
    ''' </summary>
    Private _HL_EdgeColorBlend As DaltaraControlClass = New DaltaraControlClass(New Color() {Color.DarkOrange, Color.Orange, Color.Gold}, New Single() {0, 0.5, 1.0})
    Public Property HL_EdgeColorBlend() As DaltaraControlClass
        Get
            Return _HL_EdgeColorBlend
        End Get
        Set(ByVal value As DaltaraControlClass)
            _HL_EdgeColorBlend = value
        End Set
    End Property

#End Region

#Region "EDGE RATE OF FLASH"
    ' ------------------------------------------------------------------------------------------------------------
    '   Flash the Button in the overlay screen.
    ' ------------------------------------------------------------------------------------------------------------
    Private _Flashrate As Single = 0
    ''' <summary>
    ''' Seconds between flash toggles, so 0.5 gives a Timer2 interval of 500 ms. A non-zero value
    ''' also highlights an ordinary button and turns on Help_ButMode. A negative value, or one small
    ''' enough that the product rounds to 0, gives an interval below 1, which Timer rejects.
    ''' </summary>
    Public Property Flashrate() As Single
        Get
            Return _Flashrate
        End Get
        Set(ByVal value As Single)
            _Flashrate = value
            If _Flashrate = 0 Then

                Timer2.Enabled = False
                If Not AsHelpButton Then HLState = False
                HL_EdgeState = False
                ' Assigning through the property rather than the field re-runs UpdateDimColors and
                ' invalidates.
                ColorFillSolid = _ColorFillSolid
                Me.ForeColor = Me.StandBy_ForeColor

                Help_ButMode = False
                Me.Invalidate()

                Call Header_New.CleanupFlashingHelpForm()
            Else
                If Not AsHelpButton Then HLState = True
                Timer2.Enabled = True
                Timer2.Interval = CInt(_Flashrate * 1000)
                Help_ButMode = True
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' While the button is enabled, OnPaint overwrites _Locked on every paint from the AuthTask
    ''' check. A value set here therefore lasts only until the next paint of an enabled button.
    ''' </summary>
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
    '
    Private _AuthTask As EnumPermission
    ''' <summary>
    ''' Checked on every paint through Authority.IsAuthorised. An unauthorised button keeps its
    ''' normal look but is locked.
    ''' </summary>
    Public Property AuthTask() As EnumPermission
        Get
            Return _AuthTask
        End Get
        Set(ByVal Value As EnumPermission)
            _AuthTask = Value
            Invalidate()
        End Set
    End Property
#End Region

#Region "MISCELLANOUS"

#Region "BUTTON SCROLLING CODE"
    Private _autoScroll As Boolean = False
    Private _ScrollPause As Integer = 300
    Private _ScrollAccelRate As Integer = 30

    Public Property AutoScroll() As Boolean
        Get
            Return _autoScroll
        End Get
        Set(ByVal Value As Boolean)
            _autoScroll = Value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Delay in ms before the first auto-repeat, and also the starting interval that
    ''' ScrollAccelRate reduces.
    ''' </summary>
    Public Property ScrollPause() As Integer
        Get
            Return _ScrollPause
        End Get
        Set(ByVal Value As Integer)
            _ScrollPause = Value
        End Set
    End Property
    ''' <summary>
    ''' Milliseconds taken off the repeat interval on each tick.
    ''' </summary>
    Public Property ScrollAccelRate() As Integer
        Get
            Return _ScrollAccelRate
        End Get
        Set(ByVal Value As Integer)
            _ScrollAccelRate = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Holds 11 slots, indices 0 to 10. Indexes above 10 read as Nothing and are ignored on write,
    ''' but a negative index reaches the array and throws IndexOutOfRangeException.
    ''' </summary>
    Private _ExtraTag(10) As Object
    Public Property ExtraTag(Optional ByVal index As Integer = 0) As Object
        Get
            If index > 10 Then
                Return (Nothing)
            Else
                Return (_ExtraTag(index))
            End If
        End Get
        Set(ByVal Value As Object)
            If index <= 10 Then _ExtraTag(index) = Value
        End Set
    End Property

#End Region

#Region "Button COLORS"
    ''' <summary>
    ''' OnPaint only tests whether this is above zero, to decide if the edge ring is drawn; the
    ''' ring's thickness comes from _EdgeWidth.
    ''' </summary>
    Private _BorderWidth As Integer = SysTools.sn(1)

    Private _BorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(128, 129, 132), Color.FromArgb(128, 129, 132)}, New Single() {0, 1.0})
    ''' <summary>
    ''' Inset of the inner area from the outer one on every side, which sets the visible ring
    ''' thickness.
    ''' </summary>
    Private _EdgeWidth As Integer = SysTools.sn(3)
    Private _EdgeFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(141, 141, 141), Color.FromArgb(241, 241, 241), Color.FromArgb(241, 241, 241)}, New Single() {0, 0.5, 1.0})
    ''' <summary>
    ''' SetEdgeBlend derives the ring colours from this on every paint.
    ''' </summary>
    Private _SurroundColor As Color = Color.White
    Private _FillType As eFillType = eFillType.GradientLinear
    Private _FillTypeLinear As LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
    Private _ColorFillSolid As Color = SystemColors.Control
    Private _ColorFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(255, 255, 255), Color.FromArgb(180, 183, 185)}, New Single() {0, 1.0})

    ''' <summary>
    ''' Fill blend used while the button is pressed or highlighted.
    ''' </summary>
    Private _HLColorCLick As New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0, 0.5, 1})
    Private _HLColorCLickSolid As Color = SystemColors.Control

    Public Property BorderWidth() As Integer
        Get
            Return _BorderWidth
        End Get
        Set(ByVal Value As Integer)
            _BorderWidth = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Colours the one-pixel outline around the inner surface. UpdateDimBlends rebuilds only the
    ''' dimmed copy of ColorFillBlend.
    ''' </summary>
    Public Property BorderFillBlend() As DaltaraControlClass
        Get
            Return _BorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _BorderFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Public Property EdgeWidth() As Integer
        Get
            Return _EdgeWidth
        End Get
        Set(ByVal Value As Integer)
            _EdgeWidth = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property EdgeFillBlend() As DaltaraControlClass
        Get
            Return _EdgeFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _EdgeFillBlend = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property SurroundColor() As Color
        Get
            Return _SurroundColor
        End Get
        Set(ByVal Value As Color)
            _SurroundColor = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property FillType() As eFillType
        Get
            Return _FillType
        End Get
        Set(ByVal Value As eFillType)
            ' Copied into DefaultFillType so the next paint uses it, even on a button whose paint
            ' keeps the previous fill type.
            _FillType = Value
            DefaultFillType = _FillType
            Me.Invalidate()
        End Set
    End Property
    Public Property FillTypeLinear() As LinearGradientMode
        Get
            Return _FillTypeLinear
        End Get
        Set(ByVal Value As LinearGradientMode)
            _FillTypeLinear = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property ColorFillSolid() As Color
        Get
            Return _ColorFillSolid
        End Get
        Set(ByVal Value As Color)
            _ColorFillSolid = Value
            UpdateDimColors()
            Me.Invalidate()
        End Set
    End Property
    Public Property ColorFillBlend() As DaltaraControlClass
        Get
            Return _ColorFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _ColorFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    Public Property HLColorClick() As DaltaraControlClass
        Get
            Return _HLColorCLick
        End Get
        Set(ByVal Value As DaltaraControlClass)
            ' No Invalidate here, so a new click blend shows from the next paint.
            _HLColorCLick = Value

        End Set
    End Property
    Public Property HLColorClickSolid() As Color
        Get
            Return _HLColorCLickSolid
        End Get
        Set(ByVal Value As Color)
            _HLColorCLickSolid = Value

        End Set
    End Property


#End Region

#Region "TEXTAREA"
    Private _Text As String = ""
    ''' <summary>
    ''' Kept in its own field and drawn by OnPaint. The base Control text is not updated, and this
    ''' setter raises no TextChanged.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            Me.Invalidate()
        End Set
    End Property

    Private _HighlightForecolor As Color = Color.White
    ''' <summary>
    ''' Caption colour while HLState is True on an enabled, authorised button.
    ''' </summary>
    Public Property HighlightForeColor() As Color
        Get
            Return _HighlightForecolor
        End Get
        Set(ByVal Value As Color)
            _HighlightForecolor = Value
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "AUX TEXT AREA"
    Private _AuxText As String = ""
    ''' <summary>
    ''' Drawn in a strip at the bottom of ButtonArea. AuxTextHeight is measured only for the Round
    ''' style, so in Normal style the strip keeps its last measured height.
    ''' </summary>
    Public Property AuxText() As String Implements Interfaces_VB.iKBText.AuxText
        Get
            Return _AuxText
        End Get
        Set(ByVal value As String)
            _AuxText = value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxFont As Font = eFont.Font("Arial Narrow", SysTools.sn(8), System.Drawing.FontStyle.Regular)
    Public Property AuxFont() As Font
        Get
            Return _AuxFont
        End Get
        Set(ByVal Value As Font)
            _AuxFont = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxForeColor As Color = Color.DarkGray
    Public Property AuxForeColor() As Color
        Get
            Return _AuxForeColor
        End Get
        Set(ByVal Value As Color)
            _AuxForeColor = Value
            Me.Invalidate()
        End Set
    End Property
    Private _DisabledAuxTextCol As Color = Color.Gray
    Public Property DisabledAuxTextCol() As Color
        Get
            Return _DisabledAuxTextCol
        End Get
        Set(ByVal Value As Color)
            _DisabledAuxTextCol = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxTextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property AuxTextAlign() As ContentAlignment
        Get
            Return _AuxTextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _AuxTextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    Private _AuxTextMargin As Padding = New Padding(2)
    Public Property AuxTextMargin() As Padding
        Get
            Return _AuxTextMargin
        End Get
        Set(ByVal Value As Padding)
            _AuxTextMargin = Value
            Me.Invalidate()
        End Set
    End Property
#End Region

#Region "Text Properties"
    Private _TextSmoothingMode As TextRenderingHint = TextRenderingHint.ClearTypeGridFit
    Public Property TextSmoothingMode() As TextRenderingHint
        Get
            Return _TextSmoothingMode
        End Get
        Set(ByVal Value As TextRenderingHint)
            _TextSmoothingMode = Value
            Me.Invalidate()
        End Set
    End Property
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property TextAlign() As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _TextAlign = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Shrinks the inner area to give the caption rectangle.
    ''' </summary>
    Private _TextMargin As Padding = New Padding(2)
    Public Property TextMargin() As Padding
        Get
            Return _TextMargin
        End Get
        Set(ByVal Value As Padding)
            _TextMargin = Value
            Me.Invalidate()
        End Set
    End Property
#End Region

#Region "HELP SYSTEM"
    Private _HelpIndex As String
    ''' <summary>
    ''' Passed to frmHelp.LoadForm when a release happens in help mode.
    ''' </summary>
    Public Property HelpIndex() As String
        Get
            Return _HelpIndex
        End Get
        Set(ByVal Value As String)
            _HelpIndex = Value
        End Set
    End Property

#End Region

#Region "DISABLED"
    Private _CanLock As Boolean = True

    ''' <summary>
    ''' When True, the button also treats the session user's lock as its own lock.
    ''' </summary>
    <Description("Allows the button to be locked when System_lock =true"), Category("Appearance Button")> Public Property CanLock() As Boolean
        Get
            Return _CanLock
        End Get
        Set(ByVal Value As Boolean)
            _CanLock = Value
        End Set
    End Property


    Private _DisBorderFillBlend As New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(50, 50, 50)}, New Single() {0, 1.0})
    <Description("The ColorBlend used to draw the border when disabled")> Public Property DisBorderFillBlend() As DaltaraControlClass
        Get
            Return _DisBorderFillBlend
        End Get
        Set(ByVal Value As DaltaraControlClass)
            _DisBorderFillBlend = Value
            UpdateDimBlends()
            Me.Invalidate()
        End Set
    End Property
    ' Note: BackColor is not exposed, as it would cause messy conflict with the Blend system.

    Private _DisabledTextCol As Color = Color.FromArgb(50, 50, 50)
    ''' <summary>
    ''' Caption colour while the control is disabled.
    ''' </summary>
    <Description("Get or Set the color of the disabled button Text")> Public Property DisabledTextCol() As Color
        Get
            Return _DisabledTextCol
        End Get
        Set(ByVal Value As Color)
            _DisabledTextCol = Value
            Me.Invalidate()
        End Set
    End Property
#End Region

#Region "IMAGE"
    Private _Image As Image = Nothing
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal Value As Image)
            _Image = Value
            Me.Invalidate()
        End Set
    End Property
    Private _ImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Public Property ImageAlign() As ContentAlignment
        Get
            Return _ImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            _ImageAlign = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Drawn size of the image unless BackgroundImageLayout is Stretch; ImageAlign positions it.
    ''' </summary>
    Private _ImageSize As Size = New Size(16, 16)
    Public Property ImageSize() As Size
        Get
            Return _ImageSize
        End Get
        Set(ByVal Value As Size)
            _ImageSize = Value
            Me.Invalidate()
        End Set
    End Property
    Private _ImagePosition As New PointF(-1.0!, -1.0!)
    Public Property ImagePosition() As PointF
        Get
            Return _ImagePosition
        End Get
        Set(ByVal Value As PointF)
            _ImagePosition = Value
            Me.Invalidate()
        End Set
    End Property
    Private _Imagelist As New ImageList
    Public Property Imagelist() As ImageList
        Get
            Return _Imagelist
        End Get
        Set(ByVal Value As ImageList)
            _Imagelist = Value
            Me.Invalidate()
        End Set
    End Property
    Private _ImageIndex As Integer
    ''' <summary>
    ''' A value is ignored when the list is empty or the index is out of range, and the previous
    ''' index and image are kept. A valid index also replaces Image.
    ''' </summary>
    Public Property ImageIndex() As Integer
        Get
            Return _ImageIndex
        End Get
        Set(ByVal Value As Integer)
            If Me.Imagelist.Images.Count > 0 Then
                If Value >= 0 And Value < Imagelist.Images.Count Then
                    _ImageIndex = Value
                    Image = Imagelist.Images.Item(Value)
                    Invalidate()
                End If
            End If

        End Set
    End Property
#End Region

#Region "FocalPoints"
    ''' <summary>
    ''' Used only by the GradientPath fill. CenterPoint values are fractions of the control size, so
    ''' 0.5 and 0.5 on a 90x25 button put the centre at (45, 12.5).
    ''' </summary>
    Private _FocalPoints As New cFocalPoints(0.5!, 0.5!, 0!, 0!)
    Public Property FocalPoints() As cFocalPoints
        Get
            Return _FocalPoints
        End Get
        Set(ByVal value As cFocalPoints)
            _FocalPoints = value
            Invalidate()
        End Set
    End Property
#End Region

#End Region

#Region " OnPaint - DRAW DELAGATE :: main method for determing how to draw control image "
    ''' <summary>
    ''' Recomputes every area, picks the colours, then draws the ring, the fill, the outline, the
    ''' image and the captions, in that order so each later layer covers the earlier ones.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        Me.BackColor = Color.Transparent
        Me.LineOffset = 0
        Dim gfxPath As GraphicsPath
        Dim t, o As Color
        ' Enabled and authorised: ForeColor, or HighlightForeColor when highlighted. Enabled but
        ' unauthorised: the button is locked and keeps its last fill type. Disabled: the disabled
        ' colours and a solid fill.
        If Enabled Then
            If Global.daltaRa.Data.Authority.IsAuthorised(_AuthTask) Then
                _Locked = False
                If HLState = False Then
                    t = Me.ForeColor
                Else
                    t = HighlightForeColor
                End If
                o = Me.AuxForeColor
                DefaultFillType = FillType
            Else
                _Locked = True
                t = Me.ForeColor
                o = Me.AuxForeColor
            End If
        Else
            '   Disabled.

            t = DisabledTextCol
            o = DisabledAuxTextCol
            DefaultFillType = eFillType.Solid
        End If

        Dim EdgeOfBalloonBlend As DaltaraControlClass
        EdgeOfBalloonBlend = SetEdgeBlend(SurroundColor)

        ' A square round-style button with aux text grows taller by the caption height plus
        ' TextSpaceUnderButton, so the caption sits below the circle. For example, 60x60 with a
        ' 14-pixel caption and a gap of 2 becomes 60x76. After that Height differs from Width, so
        ' this grows it once; the caption is measured on every paint.
        If Style = eStyle.Round Then
            If AuxText <> "" Then AuxTextHeight = CInt(e.Graphics.MeasureString(AuxText, AuxFont).Height)
            If AuxText <> "" And Height = Width Then
                Height += AuxTextHeight + TextSpaceUnderButton
            End If
            ' ButtonArea covers the whole control, caption strip included, while the outer and
            ' inner areas use Width for both sides, which keeps the circle square at the top. For
            ' a 60x76 button with EdgeWidth 3 they are 0,0,59,59 and 3,3,53,53 before Padding.
            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)

            If BorderWidth > 0 Then
                ButtonArea_Outer = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
                ButtonArea_Inner = AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, Me.Size.Width - 1 - (_EdgeWidth * 2), Me.Size.Width - 1 - (_EdgeWidth * 2)), Me.Padding)

            Else
                ' With no border the outer rectangle is empty, which also empties the path
                ' GetPath_Border returns for double-click hit testing.
                ButtonArea_Outer = New RectangleF(0, 0, 0, 0)
                ButtonArea_Inner = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Width - 1), Me.Padding)
            End If

        ElseIf Style = eStyle.Normal Then
            ButtonArea = AdjustRect(New RectangleF(0, 0, Me.Size.Width, Me.Size.Height), Me.Padding)
            If BorderWidth > 0 Then
                ButtonArea_Outer = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)
                ButtonArea_Inner = AdjustRect(New RectangleF(0 + _EdgeWidth, 0 + _EdgeWidth, Me.Size.Width - 1 - (_EdgeWidth * 2), Me.Size.Height - 1 - (_EdgeWidth * 2)), Me.Padding)

            Else
                ButtonArea_Outer = New RectangleF(0, 0, 0, 0)
                ButtonArea_Inner = AdjustRect(New RectangleF(0, 0, Me.Size.Width - 1, Me.Size.Height - 1), Me.Padding)

            End If


        End If

        ' draw border

        Dim Pen As Pen


        ' The ring is drawn only when BorderWidth is above zero. A LinearGradientBrush throws on a
        ' rectangle with zero width or height, and ButtonArea_Outer is empty otherwise.
        If BorderWidth > 0 Then

            If Style = eStyle.Round Then
                gfxPath = GetPath_Border()

            Else
                gfxPath = GetRoundedRectPath(ButtonArea, Me.Corners, True)

            End If


            Using pthGrBrush As LinearGradientBrush = New LinearGradientBrush(ButtonArea_Outer, Color.White, Color.White, FillTypeLinear)
                Dim ctsBlend As ColorBlend = New ColorBlend()

                If HL_EdgeState = False Then
                    ctsBlend.Colors = EdgeOfBalloonBlend.iColor
                    ctsBlend.Positions = EdgeOfBalloonBlend.iPoint
                Else
                    ctsBlend.Colors = _HL_EdgeColorBlend.iColor
                    ctsBlend.Positions = _HL_EdgeColorBlend.iPoint
                End If
                pthGrBrush.InterpolationColors = ctsBlend

                e.Graphics.FillPath(pthGrBrush, gfxPath)

            End Using
            gfxPath.Dispose()
        End If
        ' Draw inner button surface ----------------------------------------
        gfxPath = Nothing

        If Style = eStyle.Round Then
            gfxPath = GetPath_Inner()
        Else
            gfxPath = GetRoundedRectPath(ButtonArea, Me.Corners, True)

        End If

        ' With a BackgroundImage set, the fill is skipped so the background painted beneath shows
        ' through.
        If BackgroundImage Is Nothing Then


            Select Case DefaultFillType
                Case eFillType.Solid
                    Using Brush As Brush = New SolidBrush(GetFill())
                        e.Graphics.FillPath(Brush, gfxPath)
                    End Using

                Case eFillType.GradientPath
                    Using InnerBallBrush As PathGradientBrush = New PathGradientBrush(gfxPath)
                        Dim gcBlend As ColorBlend = New ColorBlend()
                        gcBlend.Colors = GetFillBlend.iColor
                        gcBlend.Positions = GetFillBlend().iPoint
                        InnerBallBrush.FocusScales = FocalPoints.FocusScales
                        ' The centre is given in control coordinates, so it is scaled by the
                        ' control's Width and Height, not by the inner area.
                        InnerBallBrush.CenterPoint = New PointF(Width * FocalPoints.CenterPoint.X, Height * FocalPoints.CenterPoint.Y)

                        InnerBallBrush.InterpolationColors = gcBlend

                        e.Graphics.FillPath(InnerBallBrush, gfxPath)
                    End Using

                Case eFillType.GradientLinear
                    ' The two Black colours are only placeholders; InterpolationColors replaces
                    ' them with the fill blend.
                    Using InnerBallBrush As LinearGradientBrush = New LinearGradientBrush(ButtonArea_Inner, Color.Black, Color.Black, FillTypeLinear)
                        Dim gcBlend As ColorBlend = New ColorBlend()
                        gcBlend.Colors = GetFillBlend.iColor
                        gcBlend.Positions = GetFillBlend.iPoint
                        InnerBallBrush.InterpolationColors = gcBlend

                        e.Graphics.FillPath(InnerBallBrush, gfxPath)
                    End Using
            End Select
        End If

        ' The outline is a one-pixel pen with a vertical gradient of the border blend over the
        ' inner area. Inset alignment keeps the pen inside the inner path.
        Using pthGrBrush As LinearGradientBrush = New LinearGradientBrush(ButtonArea_Inner, Color.White, Color.White, LinearGradientMode.Vertical)
            Dim ctsBlend As ColorBlend = New ColorBlend()

            ctsBlend.Colors = _BorderFillBlend.iColor
            ctsBlend.Positions = BorderFillBlend.iPoint

            pthGrBrush.InterpolationColors = ctsBlend

            Pen = New Pen(pthGrBrush, 1.0)
            Pen.Alignment = System.Drawing.Drawing2D.PenAlignment.Inset
        End Using

        e.Graphics.DrawPath(Pen, gfxPath)

        Pen.Dispose()
        gfxPath.Dispose()
        '   draw text last so it hides any irregularities   

        SetImageAndText(e.Graphics)


        If Me.Image Is Nothing Then
            '   Don't draw any Image..
        Else
            ' BackgroundImageLayout is reused here as the stretch switch. The longer side of the
            ' image is scaled to the inner width less SysTools.sn(2), keeping the aspect ratio,
            ' and the image is centred in the inner square. If that width is 48, a 32x16 image
            ' scales by 1.5 to 48x24.
            If Me.BackgroundImageLayout = ImageLayout.Stretch Then

                Dim g As Graphics = CreateGraphics()
                Dim w As Integer = Me.Image.Width
                Dim h As Integer = Me.Image.Height
                Dim dScaleFactor As Single = 1.0
                If h > w Then dScaleFactor = ((ButtonArea_Inner.Width - SysTools.sn(2)) / h) Else dScaleFactor = ((ButtonArea_Inner.Width - SysTools.sn(2)) / w)
                w = CInt(w * dScaleFactor)
                h = CInt(h * dScaleFactor)

                e.Graphics.DrawImage(Image, ButtonArea_Inner.X + CInt(ButtonArea_Inner.Width / 2 - (w / 2)), ButtonArea_Inner.Y + CInt(ButtonArea_Inner.Width / 2 - (h / 2)), w, h)
                g.Dispose()

            Else
                ' Drawn at the point SetImageAndText computed, at ImageSize, whatever the image's
                ' own size.
                e.Graphics.DrawImage(Me.Image, Me.Imagept.X, Me.Imagept.Y, Me.ImageSize.Width, Me.ImageSize.Height)
            End If

        End If


        ' The caption uses TextArea with TextAlign; the aux caption uses TextArea2 with
        ' AuxTextAlign.
        If Text <> "" Or AuxText <> "" Then
            If Text <> "" Then e.Graphics.DrawString(Text, Me.Font, New SolidBrush(t), TextArea, GetStringFormat(TextAlign))
            If AuxText <> "" Then e.Graphics.DrawString(AuxText, Me._AuxFont, New SolidBrush(o), TextArea2, GetStringFormat(AuxTextAlign))

        End If

    End Sub

#End Region

#Region "Draw Graphics - image and text positioning"
    ''' <summary>
    ''' Darkens each RGB channel of the surround colour by 114 for the first stop and by 14 for the
    ''' other two, clamping at 0. White 255,255,255 gives 141 and 241, matching the default
    ''' EdgeFillBlend. Alpha is dropped, so the result is opaque.
    ''' </summary>
    Function SetEdgeBlend(ByVal SurroundColor As Color) As DaltaraControlClass

        Dim EdgeBackgroundColor(1) As Color

        Dim ColorChangeByVal() As Integer = {114, 14}
        Const iEdgeDimmestColorRGB As Integer = 0
        Dim iWork_R, iWork_G, iWork_B As Integer

        For n As Integer = 0 To 1

            If SurroundColor.R - ColorChangeByVal(n) < iEdgeDimmestColorRGB Then iWork_R = iEdgeDimmestColorRGB Else iWork_R = SurroundColor.R - ColorChangeByVal(n)
            If SurroundColor.G - ColorChangeByVal(n) < iEdgeDimmestColorRGB Then iWork_G = iEdgeDimmestColorRGB Else iWork_G = SurroundColor.G - ColorChangeByVal(n)
            If SurroundColor.B - ColorChangeByVal(n) < iEdgeDimmestColorRGB Then iWork_B = iEdgeDimmestColorRGB Else iWork_B = SurroundColor.B - ColorChangeByVal(n)

            EdgeBackgroundColor(n) = Drawing.Color.FromArgb(iWork_R, iWork_G, iWork_B)

        Next

        Return New DaltaraControlClass(New Color() {EdgeBackgroundColor(0), EdgeBackgroundColor(1), EdgeBackgroundColor(1)}, New Single() {0, 0.5, 1.0})

    End Function

    ''' <summary>
    ''' The caller owns the returned path and must dispose it. Both the ring drawing and the
    ''' double-click hit test use it.
    ''' </summary>
    Private Function GetPath_Border() As GraphicsPath
        Dim gpOut As New GraphicsPath

        gpOut.AddEllipse(ButtonArea_Outer)

        Return gpOut

    End Function

    Private Function GetPath_Inner() As GraphicsPath
        Dim gpIn As New GraphicsPath
        gpIn.AddEllipse(ButtonArea_Inner)

        Return gpIn

    End Function

    ''' <summary>
    ''' Runs on every paint after the areas are set and before anything is drawn. A pressed state
    ''' moves only the caption down one pixel, not the image. TextArea2 is ButtonArea with a top
    ''' padding of Height − AuxTextHeight, so 76 − 14 = 62 in the 60x76 example.
    ''' </summary>
    Private Sub SetImageAndText(ByVal g As Graphics)

        PressedOffset = 0
        If MouseDrawState = eMouseDrawState.Down Then
            PressedOffset = 1
        End If
        ImageSizeUse = Me.ImageSize

        TextArea = AdjustRect(ButtonArea_Inner, Me._TextMargin)
        ImageArea = ButtonArea_Inner

        TextArea.Y += PressedOffset
        Imagept = ImageLocation(GetStringFormat(ImageAlign), ButtonArea_Inner.Size, ImageSizeUse)

        Imagept.X += ButtonArea_Inner.X
        Imagept.Y += ButtonArea_Inner.Y


        TextArea2 = AdjustRect(ButtonArea, New Padding(0, CInt(ButtonArea.Height - AuxTextHeight), 0, 0))

    End Sub

    ''' <summary>
    ''' Maps the StringFormat alignments to an offset inside Area with a 2-pixel margin at the near
    ''' and far edges. A 16x16 image in a 53x53 area gives 18.5 when centred and 35 at the far edge.
    ''' The result is relative, so the caller adds the inner area's origin.
    ''' </summary>
    Private Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim _Value As PointF
        ' horizontal 
        Select Case sf.Alignment
            Case StringAlignment.Center
                _Value.X = CSng((Area.Width - ImageArea.Width) / 2)
            Case StringAlignment.Near
                _Value.X = 2
            Case StringAlignment.Far
                _Value.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                _Value.Y = CSng((Area.Height - ImageArea.Height) / 2)
            Case StringAlignment.Near
                _Value.Y = 2
            Case StringAlignment.Far
                _Value.Y = Area.Height - ImageArea.Height - 2
        End Select

        Return _Value
    End Function
#End Region

#Region "Button Updates - Process Dimming Blends only once when boxes that concerned with Blend or Color fill are updated."

    ''' <summary>
    ''' Copies the ColorFillBlend colours and positions into _DisabledBlend, passing each colour
    ''' through GroupColors.GrayTheColor. Cloning the arrays first keeps the source blend unchanged.
    ''' The loop runs over the colour count, so iPoint needs at least as many entries as iColor.
    ''' </summary>
    Private Sub UpdateDimBlends()

        _ClickColorBlend = CType(_ColorFillBlend.iColor.Clone, Drawing.Color())
        _DisabledBlend = New DaltaraControlClass(CType(_ColorFillBlend.iColor.Clone, Color()), CType(_ColorFillBlend.iPoint.Clone, Single()))

        Dim c As Color
        For n As Integer = 0 To _ColorFillBlend.iColor.Length - 1
            c = _ColorFillBlend.iColor(n)
            _DisabledBlend.iColor(n) = GroupColors.GrayTheColor(c)
            _DisabledBlend.iPoint(n) = _ColorFillBlend.iPoint(n)
        Next

    End Sub
    '
    '
    Private Sub UpdateDimColors()

        ' Precomputes the dimmed solid colour once per change rather than on every paint.
        _DisabledSolid = GroupColors.GrayTheColor(_ColorFillSolid)


    End Sub

#End Region

#Region "Get  SOLID COLOR OR BLEND METHODS :: method to return a solid color or Blend.,The size of this button would normally be improved with the use of just 2 get methods and incorporoating a parameter that returns specifically what is required (solid or blend). For the sake of clarity i do believed the explicity of having 2 different methods is preferable. "

    Private Function GetFillBlend() As DaltaraControlClass
        If Enabled = True Then
            ' Pressed or highlighted selects the click blend; a disabled button gets the dimmed
            ' copy.
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return _HLColorCLick
            Else
                Return _ColorFillBlend
            End If
        Else
            Return _DisabledBlend
        End If
    End Function

    Private Function GetFill() As Color

        If Enabled = True Then
            If MouseDrawState = eMouseDrawState.Down Or _HLState = True Then
                Return _HLColorCLickSolid

            Else
                Return _ColorFillSolid
            End If
        Else
            ' A disabled solid fill uses the second colour of ColorFillBlend, so that blend needs
            ' at least two colours.
            Return _ColorFillBlend.iColor(1)
        End If
    End Function

    Private Function GetBorderFillBlend() As DaltaraControlClass
        Return _BorderFillBlend
    End Function
#End Region

#Region "Timers"
    ''' <summary>
    ''' Runs every Flashrate seconds during help mode. Within ten seconds of StartTime it toggles
    ''' the edge and caption colour, unless the flashing help form has lost focus, which ends the
    ''' flash at once. After ten seconds it stops. A button whose StartTime is still MinValue stops
    ''' on its first tick.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick


        If DateAdd(DateInterval.Second, 10, StartTime) > Now Then
            If Header_New.flashingHelpForm.Focused = False Then

                Timer2.Stop()
                Flashrate = 0
                ActiveHelpBut_New = Me
                HL_EdgeState = False
                Me.ForeColor = Skin.Black
                Help_ButMode = False
                StartTime = DateTime.MinValue
                Exit Sub
            End If
            If _HL_EdgeState = True Then
                _HL_EdgeState = False
                Me.ForeColor = default_fore_color
            Else
                _HL_EdgeState = True
                Me.ForeColor = Skin.DarkOrange
            End If
        Else


            Flashrate = 0
            ActiveHelpBut_New = Me
            HL_EdgeState = False
            Me.ForeColor = Skin.Black
            Help_ButMode = False
            StartTime = DateTime.MinValue
        End If
        ' Repaints so the toggled edge state shows.
        Invalidate()
    End Sub
#End Region


End Class
