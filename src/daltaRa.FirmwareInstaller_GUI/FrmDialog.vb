Public Class FrmDialog
    Private DialogHolder As pnl_SimplePanel
    Private DialogScroller As pnl_SimplePanel
    Private AuditMsg As String
    Private UpArrow As but_IndentedRound
    Private dwnArrow As but_IndentedRound
    ''' <summary>
    ''' Dialog is shared by DisplayFixedMsg, DisplayNote, DisplayMessage and ShowTag. Whichever call
    ''' builds it first fixes its style, and later calls reuse that panel until CloseMessage sets it
    ''' back to Nothing.
    ''' </summary>
    Private Dialog As pnl_SimplePanel
    Private WaitDialog As pnl_SimplePanel
    Private AuxDialog As pnl_SimplePanel
    Private TimedDialog As pnl_SimplePanel
    Private Replybut As but_SimpleButton()
    Private CtrlParent As Form
    Private AppearDirection As Declarations.eEntryMode
    Private HelpTopLeft As Single
    Private HelpWidth As Single
    Private HelpHeight As Single
    Private HelpHeader As String
    Private TopLine As Single
    Private MY_Parent As Form
    Private Cntrlpadding As Integer = 9

    Private closeable As Boolean = False
    ''' <summary>
    ''' This call blocks for disptime in SystemPause, then closes itself. The panel is built only
    ''' when TimedDialog is Nothing. Position is given as an offset from the parent's top-left
    ''' corner.
    ''' </summary>
    Public Sub DisplayTimedMsg(ByVal myparent As Form, ByVal nTop As Integer, ByVal nLeft As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal msg As String, ByVal disptime As Integer)
        Me.Top = myparent.Top + nTop
        Me.Left = myparent.Left + nLeft
        Me.Width = nWidth
        Me.Height = nHeight
        Dim icontrol As New Label
        closeable = False
        If IsNothing(TimedDialog) Then
            TimedDialog = New pnl_SimplePanel
            Me.BackColor = Color.Lime
            ' The lime back colour is also the transparency key, so the form's own surface shows
            ' through and only what the panel draws stays visible.
            Me.TransparencyKey = Color.Lime
            With TimedDialog
                .Parent = Me
                Set_SimplePanel_New(TimedDialog)
                .Corners = New CornersProperty(5)
                .BorderWidth = sn(2)
                .BorderShow = False
                .ColorFillSolid = Color.Transparent
                .TextAlign = ContentAlignment.MiddleLeft
                .TextMargin = New Padding(0, 0, 0, 0)
                .Font = New Font("Calibri", sn(12), FontStyle.Bold)
                .Dock = DockStyle.Fill
                .ForeColor = Color.White
                ' The leading spaces leave room for the icon label docked on the left.
                .Text = "        " & msg
                icontrol.Parent = TimedDialog
                icontrol.TextAlign = ContentAlignment.MiddleCenter
                icontrol.BackColor = Color.Transparent
                icontrol.Dock = DockStyle.Left
                icontrol.Width = sn(30)
                icontrol.ForeColor = Color.Orange
                icontrol.Font = New Font("Webdings", sn(16), FontStyle.Regular)
                icontrol.Text = "i"
                .BringToFront()
            End With
            Me.Show()
            SystemPause(disptime)
            Me.CloseMessage()
            ' Clearing TimedDialog lets the next timed message build a fresh panel.
            TimedDialog = Nothing
        End If
    End Sub
    Public Sub DisplayFixedMsg(ByVal myParent As Form, ByVal Lft As Integer, ByVal tp As Integer, ByVal wdt As Integer, ByVal hgt As Integer, ByVal msg As String, ByVal keys As String, Optional ByVal txtAlign As System.Drawing.ContentAlignment = ContentAlignment.MiddleLeft, Optional ByVal DisableParent As Boolean = False, Optional ByVal AuxMsg As String = "")
        closeable = False
        If DisableParent Then
            MY_Parent = myParent
            myParent.Enabled = False
        End If
        ' Manual start position lets the Left and Top set below take effect.
        Me.StartPosition = FormStartPosition.Manual
        Me.Left = myParent.Left + Lft
        Me.Top = myParent.Top + tp
        Me.Width = wdt
        Me.Height = hgt
        Me.BackColor = Color.Lime
        Me.TransparencyKey = Me.BackColor
        If IsNothing(Dialog) Then
            Dialog = New pnl_SimplePanel
            With Dialog
                .Parent = Me
                Set_DialogMessage_New(Dialog)
                .Dock = DockStyle.Fill
            End With
        End If
        Dim prombuts As String() = Split(keys, "|")
        Dialog.TextAlign = txtAlign
        Dialog.Text = msg
        ClearReplyButtons()
        Replybut = Nothing
        Dim i As Integer = -1
        ' Keys are read from last to first and placed from right to left. So the first key ends up
        ' leftmost, and Replybut(0) and Tag 0 belong to the last key.
        For n = UBound(prombuts) To 0 Step -1
            i = i + 1
            ReDim Preserve Replybut(i)
            Replybut(i) = New but_SimpleButton
            Dim clampbuttop As Boolean
            clampbuttop = False
            With Replybut(i)
                .Parent = Dialog
                .Tag = i
                .Height = sn(30)
                Set_DialogButton_New(Replybut(i))
                .Top = Me.Height - .Height - sn(15)
                ' The button is lifted to vertical centre only when the form is shorter than the
                ' button height plus twice the sn(15) bottom gap. Otherwise it keeps the bottom
                ' gap.
                If .Top < (Me.Height - .Height) / 2 Then
                    .Top = (Me.Height - .Height) / 2
                    clampbuttop = True
                End If
                .Text = prombuts(n)
                Dim textWidth As Integer = GetTextWidth(.Text, Replybut(i), Replybut(i).Font) + sn(20)
                If textWidth < sn(100) Then
                    .Width = sn(100)
                Else
                    .Width = textWidth
                End If
                If i = 0 Then
                    .Left = Me.Width - .Width - sn(20)
                    ' For a clamped button close to the top, the right margin is made equal to the
                    ' top gap so the button sits evenly in the corner.
                    If clampbuttop And .Top < sn(20) Then
                        .Left = Me.Width - .Width - .Top
                    End If
                Else
                    .Left = Replybut(i - 1).Left - .Width - sn(10)
                End If
                AddHandler .ButCLick, AddressOf ReplyBut_Click
            End With
            ' A blank or whitespace-only key still gets a button, which keeps its slot and
            ' spacing, but that button is hidden.
            If Trim(prombuts(n)) <> "" Then
                Replybut(i).Visible = True
            Else
                Replybut(i).Visible = False
            End If
        Next
        ' The extra line goes below the original dialog area. The form grows by the aux height
        ' plus the border and sn(10), and the aux panel is placed at the old height.
        If AuxMsg <> String.Empty Then
            Dim OrigDialogHeight As Integer = Dialog.Height
            Dim placeholder As New Label
            With placeholder
                .Parent = Dialog
                .Font = New Font("Webdings", sn(14), FontStyle.Regular)
                .Text = "i"
                .ForeColor = Color.Gold
                .Width = sn(20)
                .Height = GetTextHeight(.Text, placeholder, .Font)
                .Left = Skin.Panels.PanelBorderWidth + sn(3)
                .Top = Dialog.Bottom
            End With
            ' The aux panel is built only on first use. A later call keeps its earlier text and
            ' height and only moves it.
            If IsNothing(AuxDialog) Then
                AuxDialog = New pnl_SimplePanel
                With AuxDialog
                    .Parent = Dialog
                    Set_SimplePanel_New(AuxDialog)
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Font = New Font("Calibri", sn(12), FontStyle.Regular)
                    .ForeColor = Skin.LightGray
                    .Left = placeholder.Left + placeholder.Width + sn(5)
                    .Width = Dialog.Width - (2 * (Skin.Panels.PanelBorderWidth + Skin.Panels.PanelCornerRadius))
                    .Height = GetTextHeight(AuxMsg, AuxDialog, New Font("Calibri", sn(12), FontStyle.Regular))
                    .BackColor = Color.Transparent
                    .Text = AuxMsg
                End With
            End If
            Me.Height = Me.Height + AuxDialog.Height + Skin.Panels.PanelBorderWidth + sn(10)
            Dialog.Height = Me.Height
            AuxDialog.Top = OrigDialogHeight
        End If
        Me.BringToFront()
    End Sub
    ''' <summary>
    ''' A value of -1 for Lft, tp, wdt or hgt means the value is derived from the measured text and
    ''' the skin frame.
    ''' </summary>
    Public Sub DisplayNote(ByVal myParent As Form, ByVal msg As String, Optional ByVal txtAlign As System.Drawing.ContentAlignment = ContentAlignment.MiddleLeft,
                           Optional ByVal Lft As Integer = -1, Optional ByVal tp As Integer = -1, Optional ByVal wdt As Integer = -1, Optional ByVal hgt As Integer = -1, Optional ByVal DisableParent As Boolean = False)
        closeable = False
        If DisableParent Then
            myParent.Enabled = False
        End If
        If IsNothing(Dialog) Then
            Dialog = New pnl_SimplePanel
            With Dialog
                .Parent = Me
                Set_DialogNote_New(Dialog)
                .TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))
                .Dock = DockStyle.Fill
            End With
        End If
        Me.BackColor = Color.Lime
        Me.TransparencyKey = Color.Lime
        Me.StartPosition = FormStartPosition.Manual
        Me.Width = wdt
        Me.Height = hgt
        If wdt = -1 Or hgt = -1 Then
            Dim Sizes As SizeF
            Sizes = MeasureOn(Dialog, msg, Dialog.Font)
            If wdt = -1 Then
                Me.Width = Sizes.Width + sn(40)
                ' Width is kept at least sn(500). If it passes the frame width, it is set to the
                ' frame width minus sn(40).
                If Me.Width < sn(500) Then Me.Width = sn(500)
                If Me.Width > Skin.Background.FrameSize_Width Then Me.Width = Skin.Background.FrameSize_Width - sn(40)
            End If
            If hgt = -1 Then
                Me.Height = Sizes.Height + sn(40)
                If Me.Height < sn(500) Then Me.Height = sn(500)
                If Me.Height > Skin.Background.FrameSize_Height Then Me.Height = Skin.Background.FrameSize_Height - sn(40)
            End If
        End If
        Me.Left = Lft
        Me.Top = tp
        ' If either coordinate is -1, both are recomputed to centre on the skin frame. For
        ' example, frame left 100, frame width 1000 and form width 600 give Left 100 + 500 - 300 =
        ' 300.
        If Lft = -1 Or tp = -1 Then
            Lft = (Skin.Background.FramePos_left + Skin.Background.FrameSize_Width / 2) - Me.Width / 2
            tp = (Skin.Background.FramePos_top + Skin.Background.FrameSize_Height / 2) - Me.Height / 2
        End If
        Me.Left = Lft
        Me.Top = tp
        Dialog.Left = 0
        Dialog.Top = 0
        Dialog.Width = Me.Width
        Dialog.Height = Me.Height
        Dialog.TextAlign = txtAlign
        ' Paired line breaks become single ones, and each following line is indented by 49 spaces.
        ' AuditMsg records this altered text.
        msg = Replace(msg, vbNewLine & vbNewLine, vbNewLine)
        msg = Replace(msg, vbNewLine, vbNewLine & Space(49))
        Dialog.Text = msg
        Me.BringToFront()
        AuditMsg = String.Format("Note: {0}", msg)

    End Sub
    ''' <summary>
    ''' This takes Keys before Msg, the reverse of DisplayMessage, and shows the message with no
    ''' parent.
    ''' </summary>
    Public Sub DisplayMessage_Run(ByVal Keys As String, ByVal Msg As String)
        DisplayMessage(Msg, Keys, Nothing)
    End Sub
    Private Function MeasureOn(ByVal ctl As Control, ByVal txt As String, ByVal fnt As Font) As SizeF
        Using g As Graphics = ctl.CreateGraphics
            Return g.MeasureString(txt, fnt)
        End Using
    End Function
    Private Sub ClearReplyButtons()
        If IsNothing(Replybut) Then Exit Sub
        For Each b As but_SimpleButton In Replybut
            If Not IsNothing(b) Then
                RemoveHandler b.ButCLick, AddressOf ReplyBut_Click
                b.Dispose()
            End If
        Next
    End Sub
    Public Sub DisplayMessage(ByVal Msg As String, ByVal Keys As String, Optional myparent As Form = Nothing, Optional ByVal AuxMsg As String = "")

        MY_Parent = myparent
        closeable = False
        Me.StartPosition = FormStartPosition.CenterParent
        If IsNothing(Dialog) Then
            Dialog = New pnl_SimplePanel
            Me.BackColor = Color.FromArgb(230, 231, 232)
            Me.TransparencyKey = Me.BackColor
            With Dialog
                .Parent = Me
                Set_DialogMessage_New(Dialog)
                .TextAlign = ContentAlignment.TopCenter
                .TextMargin = New Padding(15, 15, 15, 15)
                .Font = New Font("Calibri", sn(14), FontStyle.Regular)
                .ForeColor = Color.White
                .Dock = DockStyle.None
                .Top = 0
                .Left = 0
            End With
        End If
        Dim prombuts() As String
        Dim nbuts As Integer = 0
        If Keys <> "" Then
            prombuts = Split(Keys, "|")
            nbuts = UBound(prombuts) + 1
        End If
        Dim Sizes As SizeF
        Sizes = MeasureOn(Dialog, Msg, Dialog.Font)
        ' The width follows the text plus sn(40) when that is wider than sn(120) per button. It is
        ' then clamped to at least sn(500) and to the page width.
        If Sizes.Width + sn(40) > nbuts * sn(120) Then
            Me.Width = Sizes.Width + sn(40)
        Else
            Me.Width = nbuts * sn(120)
        End If
        If Me.Width < sn(500) Then Me.Width = sn(500)
        If Me.Width > frmPageWidth Then Me.Width = frmPageWidth - sn(40)
        Dialog.Width = Me.Width
        Dim textheight As Integer = GetTextHeight(Msg, Dialog, Dialog.Font)
        ' The sn(80) added under the text leaves room for the button row.
        Me.Height = textheight + sn(80)
        Dialog.Height = Me.Height
        Dialog.Text = Msg
        ClearReplyButtons()
        If nbuts > 0 Then
            prombuts = Split(Keys, "|")
            Replybut = Nothing
            Dim i As Integer = -1
            For n = UBound(prombuts) To 0 Step -1
                ' Here an empty key makes no button at all, so "OK||Cancel" leaves no gap. A key
                ' holding only spaces still gets a hidden button.
                If prombuts(n) <> "" Then
                    i = i + 1
                    ReDim Preserve Replybut(i)
                    Replybut(i) = New but_SimpleButton
                    With Replybut(i)
                        .Parent = Dialog
                        .Tag = i
                        .Height = sn(30)
                        Set_DialogButton_New(Replybut(i))
                        .Width = sn(100)
                        If GetTextWidth(prombuts(n), Replybut(i), .Font) > .Width Then
                            .Width = GetTextWidth(prombuts(n), Replybut(i), .Font) + sn(20)
                        End If
                        .CanLock = False
                        If i = 0 Then
                            .Left = Me.Width - .Width - sn(20)
                        Else
                            .Left = Replybut(i - 1).Left - .Width - sn(10)
                        End If
                        .Top = Me.Height - .Height - sn(15)
                        AddHandler .ButCLick, AddressOf ReplyBut_Click
                    End With
                    If Trim(prombuts(n)) <> "" Then
                        Replybut(i).Visible = True
                    Else
                        Replybut(i).Visible = False
                    End If

                    Replybut(i).Text = prombuts(n)
                End If
            Next
            nbuts = UBound(prombuts) + 1
        End If
        If AuxMsg <> String.Empty Then
            Dim OrigDialogHeight As Integer = Dialog.Height
            Dim placeholder As New Label
            With placeholder
                .Parent = Dialog
                .Font = New Font("Webdings", sn(14), FontStyle.Regular)
                .Text = "i"
                .ForeColor = Color.Gold
                .Width = sn(20)
                .Height = GetTextHeight(.Text, placeholder, .Font)
                .Left = Skin.Panels.PanelBorderWidth + sn(3)
                .Top = Dialog.Bottom
            End With
            If IsNothing(AuxDialog) Then
                AuxDialog = New pnl_SimplePanel
                With AuxDialog
                    .Parent = Dialog
                    Set_SimplePanel_New(AuxDialog)
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Font = New Font("Calibri", sn(12), FontStyle.Regular)
                    .ForeColor = Skin.LightGray
                    .Left = placeholder.Left + placeholder.Width + sn(5)
                    .Width = Dialog.Width - (2 * (Skin.Panels.PanelBorderWidth + Skin.Panels.PanelCornerRadius))
                    .Height = GetTextHeight(AuxMsg, AuxDialog, New Font("Calibri", sn(12), FontStyle.Regular))
                    .BackColor = Color.Transparent
                    .Text = AuxMsg
                End With
            End If
            Me.Height = Me.Height + AuxDialog.Height + Skin.Panels.PanelBorderWidth + sn(10)
            Dialog.Height = Me.Height
            AuxDialog.Top = OrigDialogHeight
            ' Only when an aux message is shown is the form re-centred on the skin frame.
            Me.Left = (Skin.Background.FramePos_left + Skin.Background.FrameSize_Width / 2) - Me.Width / 2
            Me.Top = (Skin.Background.FramePos_top + Skin.Background.FrameSize_Height / 2) - Me.Height / 2
        End If
    End Sub
    ''' <summary>
    ''' Dialog must already exist. After CloseMessage it is Nothing until a display method builds it
    ''' again.
    ''' </summary>
    Public Sub ShowMessage(ByVal Msg As String)
        Dialog.Text = Msg
    End Sub
    ''' <summary>
    ''' The form is hidden, not closed, so the same instance can show another message. Dropping
    ''' Dialog makes the next display call rebuild the panel. A failure beeps instead of throwing.
    ''' </summary>
    Public Sub CloseMessage()
        Try
            Me.Hide()
            If Not IsNothing(Dialog) Then Dialog.Dispose()
            Dialog = Nothing
            AuxDialog = Nothing
        Catch ex As Exception
            Beep()
        End Try
    End Sub
    Public Sub ShowTag(ByVal msg As String, Optional ByVal loc As Point = Nothing, Optional ByVal size As Size = Nothing, Optional myParent As Form = Nothing)
        MY_Parent = myParent
        Me.StartPosition = FormStartPosition.CenterParent

        Dim Sizes As SizeF
        If IsNothing(Dialog) Then
            Dialog = New pnl_SimplePanel
            Me.BackColor = Color.FromArgb(230, 231, 232)
            Me.TransparencyKey = Me.BackColor
            With Dialog
                .Parent = Me
                Set_SimplePanel_New(Dialog)
                .Corners = New CornersProperty(sn(5))
                .BorderWidth = 1
                .BorderShow = True
                .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
                .ColorFillSolid = Color.FromArgb(10, 10, 50)
                .TextAlign = ContentAlignment.TopCenter
                .TextMargin = New Padding(sn(4), sn(4), sn(4), sn(4))
                .Font = New Font("Calibri", sn(10), FontStyle.Regular)
                .Dock = DockStyle.Fill
            End With
        End If
        If size.Width = -1 Or size = New Size Then
            Sizes = MeasureOn(Dialog, msg, Dialog.Font)
            Me.Width = Sizes.Width + sn(40)
            If Me.Width < sn(100) Then Me.Width = sn(100)
            If Me.Width > frmPageWidth Then Me.Width = frmPageWidth - sn(40)
        End If
        If size.Height = -1 Or size = New Size Then
            Me.Height = Sizes.Height
        End If
        If size.Width <> -1 And size.Height <> -1 And size <> New Size Then
            Me.Size = size
        End If
        ' An empty point means the default, so the tag is centred on screen. A tag at exactly (0,
        ' 0) cannot be requested.
        If loc = New Point Then
            Me.StartPosition = FormStartPosition.CenterScreen
        Else
            Me.StartPosition = FormStartPosition.Manual
            Me.Left = loc.X
            Me.Top = loc.Y
        End If

        Dialog.Text = msg
    End Sub
    ''' <summary>
    ''' The caption is passed through Unify and mapped to a DialogResult in Msg.dialogReply.
    ''' Help-style and unknown captions give None and store the caption in Msg.dialogMessage, so
    ''' callers can tell them apart.
    ''' </summary>
    Private Sub ReplyBut_Click(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)
        Select Case Unify(sender.Text)
            Case "YES"
                Msg.dialogReply = DialogResult.Yes
            Case "NO"
                Msg.dialogReply = DialogResult.No
            Case "OK"
                Msg.dialogReply = DialogResult.OK
            Case "ABORT"
                Msg.dialogReply = DialogResult.Abort
            Case "CANCEL"
                Msg.dialogReply = DialogResult.Cancel
            Case "IGNORE"
                Msg.dialogReply = DialogResult.Ignore
            Case "NONE"
                Msg.dialogReply = DialogResult.None
            Case "RETRY"
                Msg.dialogReply = DialogResult.Retry
            Case "INFO", "MORE INFO", "MORE DebugInformationMessage", "MORE", "HELP"
                Msg.dialogReply = DialogResult.None
                Msg.dialogMessage = Unify(sender.Text)
            Case Else
                Msg.dialogReply = DialogResult.None
                Msg.dialogMessage = Unify(sender.Text)
        End Select
        Me.Hide()
        ' MY_Parent is set by DisplayMessage, ShowTag and DisplayFixedMsg. A parent disabled by
        ' DisplayNote or ShowWaitMessage is not re-enabled here.
        If Not IsNothing(MY_Parent) Then
            If Not MY_Parent.Enabled Then
                MY_Parent.Enabled = True
            End If
        End If
        ' After a reply the form is closed and disposed, so a new FrmDialog is needed for the next
        ' message.
        Me.Close()
        Me.Dispose()
    End Sub
    Public Sub ShowWaitMessage(ByVal myParent As Form, ByVal txt As String, Optional ByVal AuxTxt As String = "", Optional ByVal txtAlign As System.Drawing.ContentAlignment = ContentAlignment.MiddleLeft, Optional ByVal Lft As Integer = -1, Optional ByVal tp As Integer = -1, Optional ByVal wdt As Integer = -1, Optional ByVal hgt As Integer = -1, Optional ByVal DisableParent As Boolean = False)
        Try
            closeable = False
            If DisableParent Then
                myParent.Enabled = False
            End If
            Me.Opacity = 100
            If IsNothing(WaitDialog) Then
                WaitDialog = New pnl_SimplePanel
            End If
            Me.BackColor = Color.Lime
            Me.TransparencyKey = Me.BackColor
            Me.StartPosition = FormStartPosition.Manual
            Me.Width = wdt
            Me.Height = hgt
            With WaitDialog
                .Parent = Me
                Set_WaitDisplay_New(WaitDialog)
                Dim Grfx As Graphics = WaitDialog.CreateGraphics
                Dim Sizes As SizeF
                ' Width is measured from whichever of txt and AuxTxt has more characters, using
                ' that text's font.
                If txt.Length > AuxTxt.Length Then
                    Sizes = Grfx.MeasureString(txt, WaitDialog.Font)
                Else
                    Sizes = Grfx.MeasureString(AuxTxt, WaitDialog.AuxFont)
                End If
                If wdt = -1 Then
                    Me.Width = Sizes.Width + sn(40)
                End If
                If Me.Width < sn(500) Then Me.Width = sn(500)
                If Me.Width > Skin.Background.FrameSize_Width Then Me.Width = Skin.Background.FrameSize_Width - sn(40)
                .Left = 0
                .Top = 0
                .Width = Me.Width
                Dim fntsize As Integer = 6
                ' The font size is fitted to the panel between 4 and sn(16). The aux text gets
                ' half the space, through AuxSpacePercent 50, only when it is not empty.
                fntsize = FontSize_ToFit(WaitDialog, WaitDialog.TextMargin, txt, 4, sn(16), -1)
                .Font = New Font("Calibri", fntsize, FontStyle.Bold)
                .AuxSpacePercent = 0
                .Text = txt
                If AuxTxt <> "" Then
                    Dim auxfntsize As Integer = 6
                    auxfntsize = FontSize_ToFit(WaitDialog, WaitDialog.TextMargin, AuxTxt, 4, sn(16), -1)
                    .AuxSpacePercent = 50
                    .AuxFont = New Font("Calibri", auxfntsize, FontStyle.Bold)
                    .AuxText = AuxTxt
                End If
                If hgt = -1 Then
                    ' Height is the sum of both measured text heights plus sn(40). It is kept at
                    ' least sn(100) and within the frame height.
                    Me.Height = Grfx.MeasureString(txt, WaitDialog.Font).Height + Grfx.MeasureString(AuxTxt, WaitDialog.AuxFont).Height + sn(40)
                End If
                Grfx.Dispose()
                If Me.Height < sn(100) Then Me.Height = sn(100)
                If Me.Height > Skin.Background.FrameSize_Height Then Me.Height = Skin.Background.FrameSize_Height - sn(40)
                If Lft = -1 Or tp = -1 Then
                    Lft = (Skin.Background.FramePos_left + Skin.Background.FrameSize_Width / 2) - Me.Width / 2
                    tp = (Skin.Background.FramePos_top + Skin.Background.FrameSize_Height / 2) - Me.Height / 2
                End If
                Me.Left = Lft
                Me.Top = tp
                .Height = Me.Height
                .Visible = True
            End With
            AuditMsg = String.Format("Note: {0}{1}{2}", txt, Environment.NewLine, AuxTxt)
        Catch ex As Exception
            Beep()
        End Try
    End Sub

    Private Sub FrmDialog_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub
    ''' <summary>
    ''' The form closes on losing focus only when closeable is True. Every display method here sets
    ''' it False, so these pop-ups stay open when focus moves away.
    ''' </summary>
    Private Sub FrmDialog_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        If closeable Then
            Me.CloseMessage()
            Timer1.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' The audit text is cleared once the form is disposed.
    ''' </summary>
    Private Sub FrmDialog_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        AuditMsg = String.Empty
        Me.Finalize()
    End Sub

    ''' <summary>
    ''' Timer1 fires after 5000 ms, hides the message and stops itself so it fires only once.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Me.CloseMessage()
        Me.Timer1.Enabled = False
    End Sub

    Private Sub FrmDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub
End Class
