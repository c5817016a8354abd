#Region " Imports "

Imports daltaRa.Common
Imports daltaRa.PresentationLayer.Models.AuditTrailsModel
Imports daltaRa.PresentationLayer.Models

Imports System.Windows.Forms

#End Region ' Imports

Public Class ScreenLock

#Region " Declarations "

    Private hide_header_form As HideHeaderForm = Nothing
    Private warnPanel As pnl_SimplePanel = Nothing
    Private unLockButton As but_SimpleButton = Nothing
    Private WithEvents borderFlashTimer As System.Windows.Forms.Timer = Nothing

#End Region

#Region " Flash Timer "

    Private Const FLASH_SPEED As Integer = 500 'half second
    Private flashOrange As Boolean = True

#End Region

#Region " Public Interface "

    Public Function GetHideHeaderForm() As HideHeaderForm
        Return hide_header_form
    End Function

    Public Sub LoadForm()
        ' Placed where Top and Left say, also where no window manager maximizes it.
        Me.StartPosition = FormStartPosition.Manual
        Me.WindowState = FormWindowState.Maximized
        Me.Top = 0
        Me.Left = 0
        Me.Width = SystemSettings.frmPageWidth
        Me.Height = SystemSettings.frmPageHeight

        Me.BackColor = Skin.DarkestGray
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.Opacity = 0.5

        ' These are Object, so the arithmetic is late-bound. They become Integer when passed to
        ' HideHeaderForm, e.g. a width of 1280 gives hw 998.4, which rounds to 998.
        Dim hh As Object = Me.Top
        Dim hw As Object = SystemSettings.frmPageWidth * 0.78
        Dim headerWidth As Object = SystemSettings.frmPageWidth * 0.2195
        Dim headerHeight As Object = SystemSettings.frmPageHeight * 0.084

        ' This opaque form covers the header area. The button below is placed inside the same
        ' rectangle, which works because this borderless form sits at 0,0 and its client
        ' coordinates match screen coordinates.
        hide_header_form = New HideHeaderForm(hh, hw, headerWidth, headerHeight)
        hide_header_form.BringToFront()
        hide_header_form.Show()

        unLockButton = New but_SimpleButton
        With unLockButton
            .Parent = Me
            Set_FunctionButton_New(unLockButton)
            .Top = (hh + sn(3))
            .Left = (hw + sn(20))
            .Width = (headerWidth - sn(30))
            .Height = headerHeight - sn(5)
            .ColorFillSolid = Color.Black

            .Corners.All = sn(24)
            .BorderWidth = sn(4)
            .BorderShadeType = Drawing.Drawing2D.LinearGradientMode.Vertical
            .TextAlign = Drawing.ContentAlignment.MiddleCenter

            .Font = eFont.Font("Arial", sn(11), FontStyle.Bold)
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0F, 1.0F})
            .Text = "INTERFACE LOCKED" & vbCrLf & "Click to Unlock"
            AddHandler unLockButton.Click, AddressOf UnlockClicked
            .Visible = True
        End With

        borderFlashTimer = New Timer
        borderFlashTimer.Interval = FLASH_SPEED
        borderFlashTimer.Enabled = True
        borderFlashTimer.Start()

    End Sub

    ''' <summary>
    ''' Each tick swaps the border colour, so a full orange-white cycle takes 1 s. Because the field
    ''' is WithEvents, assigning the new Timer re-attaches this handler. Disposing the old one stops
    ''' it firing again.
    ''' </summary>
    Private Sub FlashTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles borderFlashTimer.Tick
        If Not IsNothing(borderFlashTimer) Then
            borderFlashTimer.Stop()
            borderFlashTimer.Dispose()
            borderFlashTimer = Nothing
        End If

        If flashOrange Then
            unLockButton.BorderFillBlend = New DaltaraControlClass(New Color() {Color.DarkOrange, Color.DarkOrange}, New Single() {0.0F, 1.0F})
            flashOrange = False
        Else
            unLockButton.BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
            flashOrange = True
        End If

        borderFlashTimer = New Timer
        borderFlashTimer.Interval = FLASH_SPEED
        borderFlashTimer.Enabled = True
        borderFlashTimer.Start()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        ' Stop the timer before disposing the button, or a later tick would set BorderFillBlend on
        ' a disposed or Nothing button.
        If Not IsNothing(borderFlashTimer) Then
            borderFlashTimer.Stop()
            borderFlashTimer.Dispose()
            borderFlashTimer = Nothing
        End If

        If Not IsNothing(unLockButton) Then
            unLockButton.Dispose()
            unLockButton = Nothing
        End If

        If Not IsNothing(hide_header_form) Then
            hide_header_form.Close()
            hide_header_form.Dispose()
            hide_header_form = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stops UnlockClicked from running again while a call is still in progress, because ShowDialog
    ''' inside it keeps processing messages.
    ''' </summary>
    Private formClicked As Boolean = False
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        If formClicked = False Then
            formClicked = True
            UnlockClicked()
            formClicked = False
        End If
    End Sub

    Private Sub UnlockClicked()
        ' The same description goes with all three audit entries.
        Dim description As String = "By '" & ActiveSession.User.Username & "'"
        ReportAction("Lock Interface Clicked", "Lock Screen", EnumAuditEventLabel.Lock_Interface_Clicked.ToString(), description)
        ' Sent back so the login dialog shows above the lock.
        Me.SendToBack()
        LogIn.CheckIfDisplayed()
        LogIn.LoadForm(Me, LogIn.EnumLoginType.UnLockInterface, "")
        LogIn.TopMost = True
        ' Owned by the lock screen, so it centres over it (it opens at CenterParent).
        LogIn.ShowDialog(Me)
        LogIn.TopMost = False

        ' The result comes from the session lock state, not from the dialog's return value.
        If ActiveSession.User.IsLocked Then
            ' Notice: unlock failed because user selected cancel or password was incorrect.
            ReportAction("Unlock Interface Cancelled", "Lock Screen", EnumAuditEventLabel.Unlock_Interface_Cancelled.ToString(), description)

            Msg.dialogReply = DialogResult.None
            If IsNothing(guiLock) Then guiLock = New GUILock

            ' Lock again, then raise this form back over the screen.
            guiLock.LockSystem(False, True)
            Me.BringToFront()
        Else
            ReportAction("Unlock Interface", "Lock Screen", EnumAuditEventLabel.Unlock_Interface.ToString(), description)

            ' Closing runs OnFormClosing, which also closes the header cover.
            Me.Close()
            Me.Dispose()
        End If
    End Sub

#End Region

End Class
