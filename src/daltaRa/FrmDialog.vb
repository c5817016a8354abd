Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports daltaRa.Common
Imports daltaRa.Common.eGlobals
Imports daltaRa.ElectronicSignatures
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Sampler
Public Class FrmDialog

    'This class should be utilized to display all popup messages on the screen

    Dim DialogHolder As pnl_SimplePanel
    Dim DialogScroller As pnl_SimplePanel
    Dim AuditMsg As String
    Dim UpArrow As but_IndentedRound
    Dim dwnArrow As but_IndentedRound
    Public Dialog As pnl_SimplePanel
    Dim WaitDialog As pnl_SimplePanel
    Dim AuxDialog As pnl_SimplePanel
    Dim TimedDialog As pnl_SimplePanel
    Dim holder As pnl_SimplePanel
    Dim TextDialog As pnl_SimplePanel
    Public Replybut() As but_SimpleButton
    Dim CtrlParent As Form
    Dim AppearDirection As Declarations.eEntryMode
    Dim HelpTopLeft As Single
    Dim HelpWidth As Single
    Dim HelpHeight As Single
    Dim HelpHeader As String
    Dim TopLine As Single
    Private promptBeep As Boolean = False
    Private promptCount As Int16 = 0
    Dim MY_Parent As Form
    Private Cntrlpadding As Integer = 9
    Dim datePicker As DateTimePicker = Nothing
    Dim usingDatePicker As Boolean = False
    Dim textBox As TextBox = Nothing
    Dim usingTextBox As Boolean = False
    Dim textBoxHasFocus As Boolean = False

    Public Event SendEvent(ByVal sender As Object)
    Dim isWaitDisp As Boolean = False

    ''' <summary>
    ''' True for timed messages, timed wait notices and comms notices. FrmDialog_Deactivate and the
    ''' timer's tick close only these, so a prompt shown after a notice stays up.
    ''' </summary>
    Dim closeable As Boolean = False

    ''' <summary>
    ''' Shared across all dialogs. It holds DateTime.MinValue until a date is picked.
    ''' </summary>
    Public Shared SelectedDate As DateTime = DateTime.MinValue

    ''' <summary>
    ''' The form is placed at offsets from the parent's Left and Top, and hgt = -1 sizes it to the
    ''' message. A parent disabled by DisableParent is stored in MY_Parent, so ReplyBut_Click
    ''' re-enables it.
    ''' </summary>
    Public Sub DisplayFixedMsg(ByVal myParent As Form,
                               ByVal Lft As Integer,
                               ByVal tp As Integer,
                               ByVal wdt As Integer,
                               ByVal hgt As Integer,
                               ByVal msg As String, ByVal keys As String,
                               Optional ByVal txtAlign As ContentAlignment = ContentAlignment.MiddleLeft,
                               Optional ByVal DisableParent As Boolean = False,
                               Optional ByVal AuxMsg As String = "",
                               Optional ByVal thisfont As Font = Nothing,
                               Optional ByVal autoscaleFont As Boolean = False)

        Dim replyOptions() As String
        Dim replies As Integer = -1

        closeable = False
        If DisableParent = True Then
            MY_Parent = myParent
            myParent.Enabled = False
        End If

        Me.StartPosition = FormStartPosition.Manual
        Me.Left = myParent.Left + Lft
        Me.Top = myParent.Top + tp
        Me.Width = wdt
        Me.Height = hgt

        ' Lime is used as the transparency key, so every area not covered by the panel becomes
        ' see-through.
        Me.BackColor = Color.Lime
        Me.TransparencyKey = Me.BackColor

        SafeDispose(Dialog)

        If IsNothing(Dialog) Then
            Dialog = New pnl_SimplePanel
            With Dialog
                .Parent = Me
                Set_DialogMessage_New(Dialog)
                .Dock = DockStyle.Fill
            End With
        End If

        'get list of reply messages
        replyOptions = Microsoft.VisualBasic.Split(keys, "|")
        If IsNothing(thisfont) = False Then Dialog.Font = thisfont
        Dialog.TextAlign = txtAlign
        Dialog.Text = msg

        If autoscaleFont = True Then Dialog.Font = New Font(Dialog.Font.Name, FontSize_ToFit_Auto(Dialog, Dialog.Text, 4, sn(14), False), Dialog.Font.Style)
        Replybut = Nothing
        replies = -1
        ' Keys are read from last to first, so Replybut(0) is the last key and sits at the far
        ' right, and each later button is placed to its left. On screen, the buttons end up in the
        ' same order as in the keys string. For example, "Yes|No" shows Yes, then No.
        For i = UBound(replyOptions) To 0 Step -1
            'set up buttons
            replies += 1
            ReDim Preserve Replybut(replies)
            Replybut(replies) = New but_SimpleButton
            Dim ckPos As Boolean = False
            'Now we set up this particular button
            With Replybut(replies)
                .Parent = Dialog 'Me
                .Tag = replies
                .Height = sn(30)
                Set_DialogButton_New(Replybut(replies))
                ' Keys marked "[*]" raise SendEvent on mouse-up and do not close the dialog or
                ' write the audit entry. The marker is stripped before the text is set.
                If replyOptions(i).Contains("[*]") Then
                    AddHandler .ButMouseUp, AddressOf SendEvent_Click
                    replyOptions(i) = Replace(replyOptions(i), "[*]", "")
                Else
                    AddHandler .ButCLick, AddressOf ReplyBut_Click
                End If
                If replyOptions(i).Contains("[L]") Then
                    Replybut(replies).HLStyle = but_SimpleButton.eHLStyle.List
                    replyOptions(i) = Replace(replyOptions(i), "[L]", "")
                End If
                .Text = replyOptions(i)
                If hgt = -1 Then
                    .Top = .TextMargin.Top + Dialog.Text.GetTextHeight(Dialog, Dialog.Font) + sn(20)
                Else
                    .Top = Me.Height - .Height - sn(15)
                    ' On a short form, a bottom-anchored button would sit above the middle, so it
                    ' is centred vertically instead. ckPos records this so the right margin of the
                    ' rightmost button can match its top margin.
                    If .Top < CSng(Me.Height - .Height) / 2 Then
                        .Top = CInt((Me.Height - .Height) / 2)
                        ckPos = True
                    End If
                End If
                Dim thistextWidth As Integer = .Text.GetTextWidth(Replybut(replies), Replybut(replies).Font) + sn(20)
                If thistextWidth < sn(100) Then
                    .Width = sn(100)
                Else
                    .Width = thistextWidth
                End If
                If replies = 0 Then
                    .Left = Me.Width - .Width - sn(20)
                    If ckPos And .Top < sn(20) Then .Left = Me.Width - .Width - .Top
                Else
                    .Left = Replybut(replies - 1).Left - .Width - sn(10)
                End If
            End With
            'decides whether keys are visible
            If Trim(replyOptions(i)) <> "" Then
                Replybut(replies).Visible = True
            Else
                Replybut(replies).Visible = False
            End If
        Next

        ' With hgt = -1 the form height is taken from Replybut(0). Split always returns at least
        ' one entry, so Replybut(0) exists even for empty keys.
        If hgt = -1 Then
            Me.Height = CInt(Replybut(0).Top + Replybut(0).Height + sn(10))
        End If

        'allow for auxiliary message
        If AuxMsg <> String.Empty Then

            Dim AuxTop As Integer = Dialog.Height
            Dim lblColon As New Label
            With lblColon
                .Parent = Dialog
                .Font = eFont.Font("Webdings", sn(14), FontStyle.Regular)
                .Text = "i"
                .ForeColor = Color.Gold
                .Width = sn(20)
                .Height = .Text.GetTextHeight(lblColon, .Font)
                .Left = Skin.Panels.PanelBorderWidth + sn(3)
                .Top = Dialog.Bottom
            End With

            ' AuxDialog is built only on first use. Later calls keep its existing text and height.
            If IsNothing(AuxDialog) Then
                AuxDialog = New pnl_SimplePanel
                With AuxDialog
                    .Parent = Dialog
                    Set_SimplePanel_New(AuxDialog)
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                    .ForeColor = Skin.LightGray
                    .Left = lblColon.Left + lblColon.Width + sn(5)
                    .Width = Dialog.Width - 2 * (Skin.Panels.PanelBorderWidth + Skin.Panels.PanelCornerRadius)
                    .Height = AuxMsg.GetTextHeight(AuxDialog, eFont.Font("Calibri", sn(12), FontStyle.Regular))
                    .BackColor = Color.Transparent
                    .Text = AuxMsg
                End With
            End If

            Me.Height = Me.Height + AuxDialog.Height + Skin.Panels.PanelBorderWidth + sn(10)
            Dialog.Height = Me.Height
            AuxDialog.Top = AuxTop

        End If

        'Construct Audit Message
        AuditMsg = Replace(msg, vbCrLf & vbCrLf, vbCrLf)
        AuditMsg = Replace(AuditMsg, vbCrLf, "~")
        AuditMsg &= String.Format("~[Options: {0}]", Replace(keys, "|", ", "))

    End Sub

    ''' <summary>
    ''' The offset is a fraction of the primary screen height. For example, 0.1 on a 1080-pixel
    ''' screen moves the form down 108. The form is also centred horizontally on the primary screen.
    ''' </summary>
    Public Sub DisplayMessage_Offset(ByVal Msg As String, ByVal Keys As String, Optional ByVal offsetYPercentage As Double = 0.0)
        DisplayMessage(Msg, Keys)

        Me.StartPosition = FormStartPosition.Manual

        Dim screenBounds As Rectangle = Screen.PrimaryScreen.Bounds
        Me.Top = CInt(Me.Top + screenBounds.Height * offsetYPercentage)
        Me.Left = CInt((screenBounds.Width - Me.Width) * 0.5)

    End Sub

    ''' <summary>
    ''' The argument order is Keys, then Msg, the reverse of DisplayMessage.
    ''' </summary>
    Public Sub DisplayMessage_Run(ByVal Keys As String, ByVal Msg As String)
        DisplayMessage(Msg, Keys)
    End Sub

    ''' <summary>
    ''' DisplayMessage by the names the main menu gives its arguments: the warning, the button
    ''' captions, the owner, a second message under the warning and a table of details. The
    ''' warning is taken As Object so that calls by position keep to DisplayMessage(Msg, Keys).
    ''' </summary>
    Public Sub DisplayMessage(ByVal Warning_message As Object, Optional ByVal Rightbutton_caption As String = "OK",
                              Optional ByVal Msg_Source As Form = Nothing, Optional ByVal SepMsg As String = "",
                              Optional ByVal detailsTable As DataTable = Nothing)
        DisplayMessage(CStr(Warning_message), Rightbutton_caption, Msg_Source, SepMsg, dataTable_:=detailsTable)
    End Sub

    ''' <summary>
    ''' This does nothing unless the user is locked and screen_lock is set.
    ''' </summary>
    Public Sub ManageLockScreen()

        If ActiveSession.User.IsLocked = False Then Exit Sub

        If Not IsNothing(screen_lock) Then
            guiLock.CleanupLockControls()
            guiLock = New GUILock
            guiLock.RecreateLockScreen(100)
        End If

    End Sub

    Public Sub DisplayMessage(ByVal Msg As String, ByVal Keys As String,
                              Optional ByVal myparent As Form = Nothing, Optional ByVal AuxMsg As String = "",
                              Optional ByVal DispTime As Integer = -1, Optional ByVal beepTimer As Integer = -1,
                              Optional ByVal hideWaitDisp As Boolean = True, Optional ByVal withDatePicker As Boolean = False,
                              Optional ByVal withTextBox As Boolean = False, Optional ByVal itemsForTextBox As String = "",
                              Optional ByRef dataTable_ As DataTable = Nothing, Optional ByVal manage_LockScreen As Boolean = True,
                              Optional ByVal autoSizePopup_withTextBox As Boolean = False, Optional ByVal textAlign As ContentAlignment = ContentAlignment.TopCenter)

        Dim replyOptions() As String
        Dim isKeys As Integer = 0
        Dim frmGraphic As Graphics
        Dim sFont As SizeF
        Dim txtHeight As Integer

        If manage_LockScreen = True Then
            ManageLockScreen()
        End If

        If hideWaitDisp = True Then
            SysTools.WaitDisplay(Nothing, False)
        End If

        MY_Parent = myparent
        closeable = False

        StartPosition = FormStartPosition.CenterParent
        SafeDispose(Dialog)
        If IsNothing(Dialog) Then
            Dialog = New pnl_SimplePanel
            ' Any pixel of exactly this grey becomes transparent, so panel content must not use
            ' it.
            Me.BackColor = Color.FromArgb(230, 231, 232)
            Me.TransparencyKey = Me.BackColor
            With Dialog
                .Parent = Me
                Set_DialogMessage_New(Dialog)
                .TextAlign = textAlign
                .TextMargin = New Padding(15, 15, 15, 15)
                .Font = eFont.Font("Calibri", sn(14), FontStyle.Regular)
                .ForeColor = Color.White
                .Dock = DockStyle.None
                .Top = 0
                .Left = 0
            End With
        End If

        isKeys = 0
        If Keys <> "" Then
            'get list of reply messages
            replyOptions = Microsoft.VisualBasic.Split(Keys, "|")
            isKeys = UBound(replyOptions) + 1
        End If

        frmGraphic = Me.Dialog.CreateGraphics
        sFont = frmGraphic.MeasureString(Msg, Me.Dialog.Font)
        frmGraphic.Dispose()

        'adjust size of form and message based where replies are not displayed (Run mode)
        If sFont.Width + sn(40) > isKeys * sn(120) Then
            Me.Width = CInt(sFont.Width + sn(40))
        Else
            Me.Width = isKeys * sn(120)
        End If
        If Me.Width < sn(500) Then Me.Width = sn(500)
        If Me.Width > frmPageWidth Then Me.Width = frmPageWidth - sn(40)
        Dialog.Width = Me.Width
        txtHeight = Msg.GetTextHeight(Dialog, Dialog.Font)
        ' The sn(80) below the text leaves room for the buttons, which are placed sn(15) above the
        ' bottom edge.
        Me.Height = txtHeight + sn(80)
        Dialog.Height = Me.Height

        'Display text box
        If withTextBox Then

            If Not autoSizePopup_withTextBox Then
                Dialog.Width = CInt(frmPageWidth * 0.8F)
                Dialog.Height = CInt(frmPageHeight * 0.75F)
                Me.Width = Dialog.Width
                Me.Height = Dialog.Height
            End If

            textBox = Nothing
            textBox = New System.Windows.Forms.TextBox()
            textBox.Parent = Me.Dialog
            ' The box starts at 5% and 10% of the form and is 90% by 79% in size, leaving 11% at
            ' the bottom for buttons. For example, a 1000x600 form gives a box at (50,60),
            ' 900x474.
            textBox.Location = New System.Drawing.Point(CInt(Me.Width * 0.05F), CInt(Me.Height * 0.1F))
            textBox.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
            textBox.Name = "TextBox"
            textBox.Multiline = True
            textBox.WordWrap = False
            textBox.Size = New System.Drawing.Size(CInt(Me.Width * 0.9F), CInt(Me.Height * 0.79F))
            textBox.Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
            textBox.ForeColor = Skin.Orange
            textBox.BackColor = Skin.FuncGray
            textBox.ShortcutsEnabled = False
            textBox.ScrollBars = ScrollBars.Both
            textBox.Text = itemsForTextBox
            textBox.ReadOnly = True
            usingTextBox = True
        Else
            usingTextBox = False
        End If

        'display data grid
        If Not IsNothing(dataTable_) Then

            Dialog.Width = CInt(frmPageWidth * 0.95F)
            Dialog.Height = CInt(frmPageHeight * 0.5F)
            Me.Width = Dialog.Width
            Me.Height = Dialog.Height

            Dim newWidth As Integer = CInt(Me.Width * 0.925F)
            Dim newHeight As Integer = CInt(Me.Height * 0.7F)
            Dim topEdge As Integer = CInt(Me.Height * 0.14F)
            Dim leftEdge As Integer = CInt(Me.Width * 0.038F)

            Dim dgv_Audit_msgHistory As New System.Windows.Forms.DataGridView

            ' Format DataGridView
            With dgv_Audit_msgHistory
                .Parent = Me.Dialog
                .AutoGenerateColumns = True
                .DataSource = dataTable_

                .Location = New System.Drawing.Point(leftEdge, topEdge)
                .Size = New System.Drawing.Size(newWidth, newHeight)
                .Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                .ForeColor = Skin.Black
                .BackgroundColor = Color.White
                .ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                .EnableHeadersVisualStyles = False ' Change individual Column Heading colors
                .ColumnHeadersDefaultCellStyle.BackColor = Color.Orange
                .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .ColumnHeadersHeight = sn(25)

                ' Autosize Columns and Rows to fit cell contents
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
                .RowHeadersVisible = False
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

                ' Disable ability to add/edit rows
                .AllowUserToAddRows = False
                .ScrollBars = ScrollBars.Both
                .ReadOnly = True

                ' resize to fit content
                Dim width As Integer = .Columns.GetColumnsWidth(DataGridViewElementStates.Visible)
                Dim holdX As Integer = newWidth
                Dim holdY As Integer = newHeight
                Dim holdWidth As Integer = sn(412)
                Dim holdHeight As Integer = sn(61)
                Dim _totalAuditMessages As Integer = .RowCount
                'height 25 per row
                If width < holdX Then
                    holdX = width + sn(3)
                    If _totalAuditMessages >= 10 Then
                        holdX += IIf(AppGlobals.DISPLAY.frmPageWidth < 1920, sn(16), sn(12))
                    End If
                    Dialog.Width = holdX + sn(96)
                    Me.Width = Dialog.Width
                End If

                Dim holdLargeStep As Integer
                Dim holdRowHeight As Integer

                ' With fewer than 10 rows the grid height follows the rows: rows * 25, plus
                ' sn(36), minus sn(rows / 3). For example, with sn as identity, 6 rows gives 150 +
                ' 36 - 2 = 184, and the form becomes 184 + 120 = 304.
                If _totalAuditMessages < 10 Then
                    holdLargeStep = sn(36)
                    holdRowHeight = 25
                    Dim holdSmallStep As Integer = sn(_totalAuditMessages / 3)
                    holdY = sn(_totalAuditMessages * holdRowHeight) + holdLargeStep - holdSmallStep
                    Dialog.Height = holdY + sn(120)
                    Me.Height = Dialog.Height

                End If

                ' The grid stays between sn(412) x sn(61) and its initial 92.5% x 70% area, and
                ' the form grows whenever the minimum is applied.
                If holdX > newWidth Then holdX = newWidth
                If holdY > newHeight Then holdY = newHeight

                If holdX < holdWidth Then
                    holdX = holdWidth
                    Dialog.Width = holdX + sn(96)
                    Me.Width = Dialog.Width
                End If
                If holdY < holdHeight Then
                    holdY = holdHeight
                    Dialog.Height = holdY + sn(120)
                    Me.Height = Dialog.Height
                End If

                .Size = New System.Drawing.Size(holdX, holdY)

                ' Selection colours match the normal ones, so selected cells look unselected in
                ' this read-only grid.
                .DefaultCellStyle.SelectionBackColor = .DefaultCellStyle.BackColor
                .DefaultCellStyle.SelectionForeColor = .DefaultCellStyle.ForeColor
                .Visible = True
            End With

        End If

        'display date picker
        usingDatePicker = False
        If withDatePicker Then
            Me.Dialog.Height += SysTools.sn(50)
            Me.Height += SysTools.sn(50)
            datePicker = Nothing
            datePicker = New System.Windows.Forms.DateTimePicker()
            datePicker.Parent = Me.Dialog
            datePicker.Location = New System.Drawing.Point(SysTools.sn(72), SysTools.sn(50))
            datePicker.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
            datePicker.Name = "DatePicker"
            datePicker.Size = New System.Drawing.Size(SysTools.sn(359), SysTools.sn(21))
            datePicker.TabIndex = 0
            ' Only dates from tomorrow onward can be picked.
            datePicker.MinDate = DateTime.Now.AddDays(1)
            AddHandler datePicker.CloseUp, AddressOf DatePicker_CloseUp
            usingDatePicker = True
        End If

        Dialog.Text = Msg

        'get list of reply messages
        If isKeys > 0 Then
            replyOptions = Microsoft.VisualBasic.Split(Keys, "|")
            Replybut = Nothing

            Dim replyCount As Integer = -1
            For i = UBound(replyOptions) To 0 Step -1
                ' Empty entries are skipped, so they take no space. In DisplayFixedMsg an empty
                ' entry still makes a hidden button that holds its place in the row.
                If replyOptions(i) <> "" Then
                    replyCount += 1
                    ReDim Preserve Replybut(replyCount)
                    Replybut(replyCount) = New but_SimpleButton
                    'Now we set up this particular button
                    With Replybut(replyCount)
                        .Parent = Dialog ' Me
                        .Tag = replyCount
                        .Height = sn(30)
                        Set_DialogButton_New(Replybut(replyCount))
                        .Width = sn(100)
                        If GetTextWidth(replyOptions(i), Replybut(replyCount), .Font) > .Width Then .Width = GetTextWidth(replyOptions(i), Replybut(replyCount), .Font) + sn(20)
                        .CanLock = False
                        If replyCount = 0 Then
                            .Left = Me.Width - .Width - sn(20)
                        Else
                            .Left = Replybut(replyCount - 1).Left - .Width - sn(10)
                        End If
                        ' Buttons are placed against the current height, which already includes
                        ' the text box, grid and date picker. The aux block added later sits below
                        ' them.
                        .Top = Me.Height - .Height - sn(15)

                        ' A leading "*" routes the key to SendEvent. Replace strips every "*" in
                        ' the caption, not only the leading one.
                        If replyOptions(i).StartsWith("*") Then
                            AddHandler .ButCLick, AddressOf SendEvent_Click
                            replyOptions(i) = Replace(replyOptions(i), "*", "")
                        Else
                            AddHandler .ButCLick, AddressOf ReplyBut_Click
                        End If
                    End With
                    'decides whether keys are visible
                    If Trim(replyOptions(i)) <> "" Then
                        Replybut(replyCount).Visible = True
                    Else
                        Replybut(replyCount).Visible = False
                    End If
                    Replybut(replyCount).Text = replyOptions(i)
                End If
            Next
            isKeys = UBound(replyOptions) + 1

        End If

        'Construct Audit Message
        AuditMsg = Replace(Msg, vbCrLf & vbCrLf, vbCrLf)
        AuditMsg = Replace(AuditMsg, vbCrLf, "~")
        AuditMsg &= String.Format("~[Options: {0}]", Replace(Keys, "|", ", "))

        'allow for auxiliary message
        If AuxMsg <> String.Empty Then

            ' AuxTop is read before the form grows, so the aux panel starts at the old bottom
            ' edge.
            Dim AuxTop As Integer = Dialog.Height
            Dim lblColon As New Label
            With lblColon
                .Parent = Dialog
                .Font = eFont.Font("Webdings", sn(14), FontStyle.Regular)
                .Text = "i"
                .ForeColor = Color.Gold
                .Width = sn(20)
                .Height = .Text.GetTextHeight(lblColon, .Font)
                .Left = Skin.Panels.PanelBorderWidth + sn(3)
                .Top = Dialog.Bottom
            End With

            If IsNothing(AuxDialog) Then
                AuxDialog = New pnl_SimplePanel
                With AuxDialog
                    .Parent = Dialog
                    Set_SimplePanel_New(AuxDialog)
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                    .ForeColor = Skin.LightGray
                    .Left = lblColon.Left + lblColon.Width + sn(5)
                    .Width = Dialog.Width - 2 * (Skin.Panels.PanelBorderWidth + Skin.Panels.PanelCornerRadius)
                    .Height = AuxMsg.GetTextHeight(AuxDialog, eFont.Font("Calibri", sn(12), FontStyle.Regular))
                    .BackColor = Color.Transparent
                    .Text = AuxMsg
                End With
            End If

            Me.Height = Me.Height + AuxDialog.Height + Skin.Panels.PanelBorderWidth + sn(10)
            Dialog.Height = Me.Height
            AuxDialog.Top = AuxTop
            ' With an aux message the form is centred on the skin frame and kept on top. Otherwise
            ' it stays CenterParent.
            Me.Left = Skin.Background.FramePos_left + (Skin.Background.FrameSize_Width / 2) - (Me.Width / 2)
            Me.Top = Skin.Background.FramePos_top + (Skin.Background.FrameSize_Height / 2) - (Me.Height / 2)
            Me.TopMost = True
        End If

        'Set auto close if required
        If DispTime > 0 Then
            Timer1.Enabled = True
            Timer1.Interval = DispTime
            closeable = True
            Timer1.Start()
        End If

        'Set beeper
        If beepTimer > 0 Then
            ' The value 1071 selects prompt mode with a fixed one-second tick. Any other positive
            ' value is used as the beep interval in milliseconds.
            If beepTimer = 1071 Then
                promptBeep = True
                Timer_Beep.Enabled = True
                Timer_Beep.Interval = 1000
                Timer_Beep.Start()
            Else
                Timer_Beep.Enabled = True
                Timer_Beep.Interval = beepTimer
                Timer_Beep.Start()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Dialog is disposed, which takes it off the form, so the next Display or Show call builds a
    ''' fresh panel that nothing covers. Errors are ignored.
    ''' </summary>
    Public Sub CloseMessage()

        Try
            Me.Hide()
            SafeDispose(Dialog)

            ' Only a form that has shown a wait message disposes SysTools.frmNotes.
            If isWaitDisp Then
                SafeDispose(SysTools.frmNotes)
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' A comms notice reuses the existing panel when there is one. With no panel and an empty
    ''' message, the form closes instead.
    ''' </summary>
    Public Sub ShowCommsMsg(ByVal msg As String, Optional ByVal displayTime As Integer = 5000)
        Dim frmGraphic As Graphics
        Dim sFont As SizeF

        If IsNothing(Dialog) Then

            If msg = String.Empty Then
                Timer1.Enabled = False
                Me.Close()
                Return
            Else

                Dialog = New pnl_SimplePanel
                Me.BackColor = Color.FromArgb(230, 231, 232)
                Me.TransparencyKey = Me.BackColor
                Me.StartPosition = FormStartPosition.Manual
                closeable = True
                With Dialog
                    .Parent = Me
                    Set_SimplePanel_New(Dialog)
                    .Corners = New CornersProperty(sn(6))
                    .BorderWidth = 1
                    .BorderShow = True
                    .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
                    .ColorFillSolid = Color.Orange
                    .TextAlign = ContentAlignment.TopCenter
                    .TextMargin = New Padding(sn(4), sn(4), sn(4), sn(4))
                    .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
                    .ForeColor = Color.Black
                    .Dock = DockStyle.Fill
                    .Text = msg
                End With
            End If
        End If
        frmGraphic = Me.Dialog.CreateGraphics
        sFont = frmGraphic.MeasureString(msg, Dialog.Font)
        frmGraphic.Dispose()

        Me.Width = CInt(sFont.Width + sn(40))
        If Me.Width < sn(100) Then Me.Width = sn(100)
        If Me.Width > frmPageWidth Then Me.Width = frmPageWidth - sn(40)
        Me.Height = CInt(sFont.Height) + sn(10)
        Me.Refresh()
        ' Placed at the top right of the page, lower on MainMenu to clear its taller header.
        Me.Left = frmPageWidth - Me.Width - sn(5)
        If AppGlobals.MyActiveForm = "MainMenu" Then
            Me.Top = sn(5) + sn(60) + sn(2)
        Else
            Me.Top = sn(5) + sn(35) + sn(2)
        End If
        Me.TopMost = True
        Dialog.Text = msg

        ' A displayTime of zero or less keeps the notice until the next call.
        If displayTime > 0 Then
            Timer1.Enabled = True
            Timer1.Interval = displayTime
        Else
            Timer1.Enabled = False
        End If
        Me.Refresh()
    End Sub

    Private Sub CloseForm(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        Me.Hide()
        Me.Close()
        Me.Dispose()


    End Sub

    ''' <summary>
    ''' The button itself is passed to handlers, and the dialog stays open.
    ''' </summary>
    Private Sub SendEvent_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        'this send message is set to the application's message handler
        RaiseEvent SendEvent(sender)
    End Sub

    Private Sub ReplyBut_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)

        'Actions and settings depend on sender Text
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
            ' Unlisted captions answer None and pass the caption in dialogMessage. Standard
            ' answers set only dialogReply, and dialogMessage keeps its earlier value.
            Case Else
                Msg.dialogReply = DialogResult.None
                Msg.dialogMessage = Unify(sender.Text)

        End Select

        ' The beep timer stops only here. SendEvent buttons leave it running.
        Timer_Beep.Enabled = False
        Timer_Beep.Stop()

        AuditMsg &= String.Format(" {0} selected", sender.Text)
        ' The answer is logged before AuditMsg is cleared. The cleared value tells
        ' FrmDialog_Disposed that the dialog was answered, so it does not log an abort.
        AuditTrailsModel.ReportAction("Answer Message", "", EnumAuditEventLabel.ANSWER_MSG.ToString(), AuditMsg)
        AuditMsg = String.Empty

        ' OK stores the picked date. DatePicker_CloseUp also stores it, so a date picked before
        ' Cancel still stays in SelectedDate.
        If Unify(sender.Text) = "OK" And usingDatePicker Then
            SelectedDate = datePicker.Value
        End If

        ' The text is copied to the shared TextBoxData before Dispose, so GetTextFromTextBox still
        ' works after the form is gone.
        If usingTextBox Then
            FrmDialog.TextBoxData.Text = textBox.Text
        End If

        Me.Hide()
        ' MY_Parent is set by DisplayMessage, and by DisplayFixedMsg when it disables the parent.
        If MY_Parent IsNot Nothing Then If Not MY_Parent.Enabled Then MY_Parent.Enabled = True

        Me.Close()
        Me.Dispose()

    End Sub

    Public Sub ShowWaitMessage(ByVal myParent As Form, ByVal txt As String, Optional ByVal AuxTxt As String = "", _
                               Optional ByVal txtAlign As ContentAlignment = ContentAlignment.MiddleLeft, _
                               Optional ByVal Lft As Integer = -1, _
                               Optional ByVal tp As Integer = -1, _
                               Optional ByVal wdt As Integer = -1, _
                               Optional ByVal hgt As Integer = -1, _
                               Optional ByVal myFont As Font = Nothing, _
                               Optional ByVal dispTime As Integer = -1)
        ' Marks this instance so that CloseMessage also disposes SysTools.frmNotes.
        isWaitDisp = True

        Try
            closeable = False
            ' Opacity is a 0–1 fraction; 100.0 is clamped to fully opaque.
            Me.Opacity = 100.0
            If IsNothing(WaitDialog) Then WaitDialog = New pnl_SimplePanel
            Me.BackColor = Color.Lime
            Me.TransparencyKey = Color.Lime
            Me.StartPosition = FormStartPosition.Manual

            With WaitDialog
                .Parent = Me
                Set_WaitDisplay_New(WaitDialog)
            End With

            If Not IsNothing(myFont) Then
                WaitDialog.Font = myFont
                WaitDialog.AuxFont = myFont
                WaitDialog.TextMargin = New System.Windows.Forms.Padding(sn(0), sn(0), sn(0), sn(0))
            End If

            Dim frmGraphic As Graphics = WaitDialog.CreateGraphics
            Dim sFont As SizeF
            Dim lText As String = txt
            ' The longer string by character count, not by pixels, sets the width.
            If txt.Length > AuxTxt.Length Then
                sFont = frmGraphic.MeasureString(txt, WaitDialog.Font)
            Else
                sFont = frmGraphic.MeasureString(AuxTxt, WaitDialog.AuxFont)
            End If
            If wdt = -1 Then wdt = CInt(sFont.Width + sn(40))
            If wdt < sn(500) Then wdt = sn(500)
            If wdt > Skin.Background.FrameSize_Width Then wdt = Skin.Background.FrameSize_Width - sn(40)
            Me.Width = wdt
            WaitDialog.Left = 0
            WaitDialog.Top = 0
            WaitDialog.Width = Me.Width
            If IsNothing(myFont) Then
                Dim altfnt As Integer = 6
                altfnt = FontSize_ToFit(WaitDialog, WaitDialog.TextMargin, txt, 4, sn(16))
                WaitDialog.Font = eFont.Font("Calibri", altfnt, FontStyle.Bold)
            End If

            WaitDialog.AuxSpacePercent = 0.0
            WaitDialog.Text = txt

            If AuxTxt <> "" Then
                If IsNothing(myFont) Then
                    Dim altfnt As Integer = 6
                    altfnt = FontSize_ToFit(WaitDialog, WaitDialog.TextMargin, AuxTxt, 4, sn(16))
                    WaitDialog.AuxSpacePercent = 50.0
                    WaitDialog.AuxFont = eFont.Font("Calibri", altfnt, FontStyle.Bold)
                Else
                    WaitDialog.AuxFont = myFont
                End If
                WaitDialog.AuxText = AuxTxt
            End If

            Dim leadingFactor As Boolean = False

            If hgt = -1 Then
                hgt = CInt(frmGraphic.MeasureString(txt, WaitDialog.Font).Height + frmGraphic.MeasureString(AuxTxt, WaitDialog.AuxFont).Height + sn(40))
                leadingFactor = True
            End If
            frmGraphic.Dispose()
            ' The sn(100) floor applies only when the height is measured here. A height passed by
            ' the caller is only capped.
            If leadingFactor = True Then
                If hgt < sn(100) Then hgt = sn(100)
            End If
            If hgt > Skin.Background.FrameSize_Height Then hgt = Skin.Background.FrameSize_Height - sn(40)
            Me.Height = hgt
            ' Heights under 30 pixels get a corner radius of half the height minus 0.5, making a
            ' pill shape. For example, hgt 20 gives 9.5.
            If hgt < 30 Then
                WaitDialog.Corners.All = (hgt / 2) - 0.5
            Else
                WaitDialog.Corners = New CornersProperty(sn(30))
            End If
            ' If either coordinate is -1, both are recomputed to centre the form on the skin
            ' frame.
            If Lft = -1 Or tp = -1 Then
                Lft = Skin.Background.FramePos_left + (Skin.Background.FrameSize_Width / 2) - (Me.Width / 2)
                tp = Skin.Background.FramePos_top + (Skin.Background.FrameSize_Height / 2) - (Me.Height / 2)
            End If
            Me.Left = Lft
            Me.Top = tp
            WaitDialog.Height = Me.Height

            If dispTime > 0 Then
                Timer1.Enabled = True
                Timer1.Interval = dispTime
                closeable = True
                Timer1.Start()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub FrmDialog_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        If Not IsNothing(textBox) And textBoxHasFocus Then
            textBox.Focus()
        End If
    End Sub

    Private Sub FrmDialog_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate

        If closeable Then
            CloseMessage()
            Timer1.Enabled = False
        End If
    End Sub

    Private Sub FrmDialog_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        promptBeep = False
        promptCount = 0

        ' A non-empty AuditMsg means no reply button was pressed before disposal, so this is
        ' logged as an abort instead of an answer.
        If AuditMsg <> String.Empty Then
            AuditTrailsModel.ReportAction("Answer Message", "", EnumAuditEventLabel.W9_ANSWER_MSG_START_ABORT.ToString())
        End If
        AuditMsg = String.Empty
        Finalize()
    End Sub

    'Terminate form after tick
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If closeable Then CloseMessage()
        Timer1.Stop()
        Timer1.Enabled = False
    End Sub

    Private Sub FrmDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub Timer_Beep_Tick(sender As Object, e As System.EventArgs) Handles Timer_Beep.Tick

        ' In prompt mode the counter runs from 1 to 30, one tick per second, and the buzzer sounds
        ' only on ticks 1 to 4. That gives four beeps and then 26 quiet seconds in every 30.
        ' Resetting at 30 keeps the Int16 counter from growing.
        If promptBeep Then
            promptCount += 1S
            If promptCount < 5 Then daltaRaSampler.Instance.SoundBuzzer(500)
            If promptCount = 30 Then promptCount = 0
        Else
            ' Outside prompt mode the buzzer sounds on every tick, except while the sampler
            ' reports GripperObstructed.
            Select Case daltaRaSampler.Instance.GetFault(False)
                Case EnumFailureFault.GripperObstructed
                    'do nothing
                Case Else
                    daltaRaSampler.Instance.SoundBuzzer(500)
            End Select
        End If

    End Sub

    Public Function GetSelectedDate()

        Return SelectedDate

    End Function

    Public Function GetTextFromTextBox() As String

        Return FrmDialog.TextBoxData.Text

    End Function

    Public Enum enum_textBox_callback_purpose
        None
        SystemWorkstationLock
    End Enum

    ''' <summary>
    ''' This has effect only after DisplayMessage has created the text box. Each call with
    ''' _useClickCallback attaches one more Click handler.
    ''' </summary>
    Public Sub ConfigureTextBox(ByVal _multiline As Boolean, ByVal _scrollBars As System.Windows.Forms.ScrollBars,
                                ByVal _readOnly As Boolean, ByVal _allowCopyAndPaste As Boolean,
                                ByVal _point As System.Drawing.Point, ByVal _size As System.Drawing.Size,
                                ByVal _maxChars As Integer, Optional ByVal _useClickCallback As Boolean = False,
                                Optional _callbackFunctionPurpose As enum_textBox_callback_purpose = enum_textBox_callback_purpose.None)
        If Not IsNothing(textBox) Then
            textBox.Multiline = _multiline
            textBox.ScrollBars = _scrollBars
            textBox.ReadOnly = _readOnly
            textBox.Location = _point
            textBox.Size = _size
            textBox.ShortcutsEnabled = _allowCopyAndPaste
            textBox.MaxLength = _maxChars
            If _useClickCallback = True Then
                With textBox
                    .Tag = _callbackFunctionPurpose
                    AddHandler .Click, AddressOf textBox_Click
                End With
            End If

        End If
    End Sub

    Private Sub textBox_Click(ByVal sender As TextBox, ByVal e As EventArgs)
        Select Case CType(sender.Tag, enum_textBox_callback_purpose)
            Case enum_textBox_callback_purpose.SystemWorkstationLock
                Dim old_text As String = sender.Text
                ' dialogMessage is cleared first so an empty result means the keypad was left
                ' without input, and the old text is restored.
                Msg.dialogMessage = ""
                KB_Numeric.Display(Me, Nothing, False, "Workstation Pass Key", value:=sender.Text, dataType:=Common.EnumDataType.text)
                KB_Numeric.ShowDialog(Me)
                If Common.ActiveSession.User.IsLocked Then
                    Return
                Else
                    If Not String.IsNullOrEmpty(Msg.dialogMessage) Then
                        sender.Text = Msg.dialogMessage
                    Else
                        sender.Text = old_text
                    End If

                    sender.Enabled = False
                    sender.Enabled = True
                    sender.Update()
                End If
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Only sets a flag. Focus moves on the next Activated.
    ''' </summary>
    Public Sub SetFocusToTextBox()
        If Not IsNothing(textBox) Then
            textBoxHasFocus = True
        End If
    End Sub

    ''' <summary>
    ''' This is the only place the text box is disposed and its Click handler removed.
    ''' </summary>
    Public Sub CleanupTextBox()
        If Not IsNothing(textBox) Then
            RemoveHandler textBox.Click, AddressOf textBox_Click
            textBox.Dispose()
            textBox = Nothing
        End If
    End Sub

    Private Sub DatePicker_CloseUp(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SelectedDate = datePicker.Value
    End Sub

    ''' <summary>
    ''' Shared by all dialogs. It keeps the last answered text box value and is Nothing before any.
    ''' </summary>
    Public Class TextBoxData
        Public Shared Text As String
    End Class

End Class
