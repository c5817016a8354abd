Module Header_New
    Dim m_hideCenterFrame As Boolean = False
    Public buttonSize As Integer = sn(60)
    Public buttonSpacing As Integer = sn(10)
    Public UserButLeft As Integer = 0
    Public UserButTop As Integer = 0
    ''' <summary>
    ''' Captured when the module is first used. CheckSystemResolution then compares against and
    ''' updates these values.
    ''' </summary>
    Public systemWidth As Integer = Screen.PrimaryScreen.Bounds.Width
    Public systemHeight As Integer = Screen.PrimaryScreen.Bounds.Height
    Public resolutionWarningShown As Boolean = False
    Public flashingHelpForm As System.Windows.Forms.Form = Nothing
    Public flashingHelpFormText As System.Windows.Forms.TextBox = Nothing
    Public flashingHelpFormTimer As System.Windows.Forms.Timer = Nothing


    Public Sub SetViewerFormSize(frm As Form)
        frm.Left = 0
        frm.Top = 0
        frm.Width = Screen.PrimaryScreen.Bounds.Width
        frm.Height = Screen.PrimaryScreen.Bounds.Height

        frm.AllowTransparency = True
        frm.WindowState = FormWindowState.Normal
        frm.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ' With BackColor equal to TransparencyKey, the unpainted area of the form is see-through,
        ' leaving only what the frame painter draws.
        frm.BackColor = Skin.FormTransparencyKey
        frm.TransparencyKey = Skin.FormTransparencyKey
        SetFrameSize()

        frm.StartPosition = FormStartPosition.CenterScreen

        ' Swaps the full background painter for the frame painter.
        RemoveHandler frm.Paint, AddressOf SetBackground_Controller
        AddHandler frm.Paint, AddressOf SetFrame_Controller

        frm.Update()

    End Sub

    Public Sub SetSize_New(frm As Form,
                           Optional ByVal HideCenterFrame As Boolean = False,
                           Optional ByVal DontPaint As Boolean = False,
                           Optional allowTransparent As Boolean = False,
                           Optional NewVersion As Boolean = False)
        'Positions the form according to screen resolution, screen size is % set by the system settings
        frm.Visible = False
        SystemSettings.frmPageLeft = 0
        SystemSettings.frmPageTop = 0
        SetPos(frm)

        If allowTransparent Then
            frm.AllowTransparency = True
        Else
            frm.AllowTransparency = False
        End If

        frm.StartPosition = FormStartPosition.CenterParent

        ' Measured only once per run. At 96 dpi this gives CInt(37.8) = 38 dots per cm.
        If DotsPer_CM_X = 0 Then
            Using grfx As Graphics = frm.CreateGraphics()
                DotsPer_CM_X = CInt(grfx.DpiX / 2.54) ' 1 inch = 2.54cm
                DotsPer_CM_Y = CInt(grfx.DpiY / 2.54)
            End Using
        End If

        If SystemSettings.frmPageWidth = 0 Then ' if setting system size then only set the width/height for the frame
            If SystemSettings.MaxSize Then

                ' The form is made visible only to enter the maximized state and is hidden again
                ' straight after.
                frm.Visible = True
                frm.WindowState = FormWindowState.Maximized
                frm.Visible = False
                frm.Refresh()

                SystemSettings.frmPageLeft = 0
                SystemSettings.frmPageTop = 0

                ' Screen dimensions are calculated only if the width is still 0 after maximizing.
                If SystemSettings.frmPageWidth = 0 Then
                    SystemSettings.CalcSreenDimensions()
                End If
            Else

                frm.Visible = False
                frm.WindowState = FormWindowState.Normal
                frm.FormBorderStyle = Windows.Forms.FormBorderStyle.None

                If SystemSettings.frmPageWidth = 0 Then
                    SystemSettings.CalcSreenDimensions()
                End If
                frm.Visible = False
                frm.Left = SystemSettings.frmPageLeft
                frm.Top = SystemSettings.frmPageTop
                frm.Width = SystemSettings.frmPageWidth
                frm.Height = SystemSettings.frmPageHeight
            End If
        Else

            ' Sizes computed earlier are reused here. Left is forced to 0 while Top comes from the
            ' stored value.
            frm.WindowState = FormWindowState.Normal
            frm.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            frm.Left = 0
            frm.Top = SystemSettings.frmPageTop
            frm.Width = SystemSettings.frmPageWidth
            frm.Height = SystemSettings.frmPageHeight
        End If

        frm.Refresh()

        SystemSettings.ScreenSizePercent = SysData.UofW.Settings.GetInt("Screen_Width_Percent")
        AppGlobals.DISPLAY.isFullScreen = SysData.UofW.Settings.GetInt("FullScreen") <> 0

        ' A windowed run with an App.Mode overrides the stored full-screen flag, size percent,
        ' transparency and opacity.
        If App.windowed And App.Mode.Length > 0 Then
            AppGlobals.DISPLAY.isFullScreen = False
            SystemSettings.ScreenSizePercent = App.window_scale
            frm.AllowTransparency = App.window_allow_transparency
            frm.Opacity = App.window_opacity
            frm.Refresh()
            frm.Update()
        End If

        ' CalculateScale reads ScreenSizePercent and isFullScreen. Both are assigned just above,
        ' so they must stay ahead of this call.
        SystemSettings.scalefactor = CalculateScale() * AppGlobals.SCALE_MANAGER.GetHDScaleMode(frm.TopLevelControl.Text)

        AppGlobals.DISPLAY.SetData(SystemSettings.frmPageWidth, SystemSettings.frmPageHeight, SystemSettings.MaxSize, SystemSettings.AspectRatio,
                                   SystemSettings.ScreenSizePercent, DotsPer_CM_X, SystemSettings.scalefactor, SystemSettings.pagefactor, AppGlobals.DISPLAY.isFullScreen)

        SystemSettings.PageLeft = 0
        ' Page content starts below the header and the page menu, with an sn(10) gap under each.
        SystemSettings.PageTop = SystemSettings.headerTop + SystemSettings.headerHeight + sn(10) + SystemSettings.PageMenu_height + sn(10)

        If NewVersion Then
            SetFrameSize()
        End If

        If DontPaint = False Then
            AddHandler frm.Paint, AddressOf SetBackground_Controller
        Else
            If Not HideCenterFrame Then
                frm.BackColor = Skin.FormTransparencyKey
                frm.TransparencyKey = Skin.FormTransparencyKey
                ' The background painter is removed before the frame painter is added, so the two
                ' do not both paint the form.
                RemoveHandler frm.Paint, AddressOf SetBackground_Controller
                AddHandler frm.Paint, AddressOf SetFrame_Controller
            End If
        End If

        frm.Update()
    End Sub

    Public Function CalculateScale() As Single


        Dim displayWidth As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim displayHeight As Integer = Screen.PrimaryScreen.Bounds.Height
        Dim scaleFactor As Single = 1.0
        Dim resolution As Single = displayWidth / displayHeight
        CheckSystemResolution(displayWidth, displayHeight)

        ' The ratio is compared as an exact Single, so a size matches only when width/height
        ' rounds to the same Single as the listed fraction. Any other ratio keeps the scale at
        ' 1.0. For 1920x1080 the result is 1.7778 - (1 - 840 * 0.001) * 1920 / 800 = 1.7778 -
        ' 0.384 = 1.394. For 1280x720 it is 1.7778 - 0.44 * 1.6 = 1.074.
        If resolution = CSng(16 / 9) Then
            scaleFactor = resolution - (1.0F - (displayWidth - displayHeight) * 0.001F) * displayWidth / 800

        ElseIf resolution = CSng(1366 / 768) Or resolution = CSng(1360 / 768) Then
            ' 1366/768 and 1360/768 are close to 16:9 but give different Singles, so they need
            ' their own branch. For 1366x768 the result is 1.7786 - (1 - 0.598) * 1366 / 735 =
            ' 1.7786 - 0.747 = 1.031.
            scaleFactor = resolution - (1.0F - (displayWidth - displayHeight) * 0.001F) * displayWidth / 735
        ElseIf resolution = CSng(5 / 3) Then
            ' For 1280x768 the result is 1.6667 - (1 - 0.512) * 1280 / 980 = 1.6667 - 0.637 =
            ' 1.029.
            scaleFactor = resolution - (1.0F - (displayWidth - displayHeight) * 0.001F) * displayWidth / 980
        ElseIf resolution = CSng(8 / 5) Then
            ' Every 8:5 size lands here: 1680x1050 gets 1.4 and any other width, such as 1280x800,
            ' gets 1.12.
            scaleFactor = IIf(displayWidth = 1680, 1.4F, 1.12F)
        ElseIf resolution = CSng(3 / 2) Then
            ' Every 3:2 size lands here: 1152x768 gets 0.91 and any other width, such as 1440x960,
            ' gets 1.17.
            scaleFactor = IIf(displayWidth = 1152, 0.91F, 1.17F)
        End If

        'apply setting for screen size percent
        If AppGlobals.DISPLAY.isFullScreen = False Then scaleFactor = scaleFactor * (SystemSettings.ScreenSizePercent / 100.0F)

        ' When not full screen the value has already been multiplied by ScreenSizePercent / 100,
        ' so 1.394 at 80 % is stored as 1.115.
        AppGlobals.DISPLAY.scaleFactor = scaleFactor

        Return scaleFactor

    End Function

    Private Sub CheckSystemResolution(ByVal width As Integer, ByVal height As Integer)

        ' systemWidth and systemHeight hold the last size seen, so a change is detected between
        ' calls.
        Dim changed As Boolean = (systemWidth <> width) Or (systemHeight <> height)
        ' Until DISPLAY has a page width, nothing counts as a change. The warning therefore shows
        ' at most once, unless the resolution later differs from the last one seen.
        If AppGlobals.DISPLAY.frmPageWidth = 0 Then changed = False
        systemWidth = width
        systemHeight = height

        Dim showWarning As Boolean = SysData.UofW.Settings.GetSingle("Show_Display_Settings_Warning").BoolValue

        ' No warning when the setting is off or an App.Mode is set.
        If Not showWarning Or App.Mode.Length > 0 Then Return
        If resolutionWarningShown And Not changed Then Return

        ' This list must stay in step with the sizes named in the message below.
        If (width = 1920 And height = 1080) Or      ' 16:9
           (width = 1600 And height = 900) Or       ' 16:9
           (width = 1280 And height = 720) Or       ' 16:9
           (width = 1360 And height = 768) Or
           (width = 1366 And height = 768) Or       ' 16:9
           (width = 1280 And height = 768) Or       ' 5:3
           (width = 1280 And height = 800) Or       ' 16:10
           (width = 1680 And height = 1050) Or      ' 16:10
           (width = 1152 And height = 768) Or
           (width = 1440 And height = 960) Then Return

        Dim msg As String = String.Format("Display Settings Warning{0}{0}" & _
                                          "The current Display Settings are not supported by the daltaRa Software{0}{0}" & _
                                          "Ensure the Display Scale is set to 100% and{0}" & _
                                          "ensure the Display Resolution is set to one of the following:{0}" & _
                                          "1920 x 1080{0}" & _
                                          "1680 x 1050{0}" & _
                                          "1600 x 900{0}" & _
                                          "1440 x 960{0}" & _
                                          "1360 x 768{0}" & _
                                          "1366 x 768{0}" & _
                                          "1280 x 800{0}" & _
                                          "1280 x 768{0}" & _
                                          "1280 x 720{0}" & _
                                          "1152 x 768{0}" & _
                                          "{0}" & _
                                          "daltaRa Software may not operate as expected if you continue with the current Display Settings.{0}" & _
                                          "To change Display Settings: Right Click on the desktop then select 'Display Settings'{0}" & _
                                          "{0}* To remove this warning go to 'Options'->'Settings'->'Display Settings'->'Show Display Settings Warning'", _
                                          Environment.NewLine)

        SplashScreen1.Hide()
        ShowMsg(msg, "Ok", BaseForm, "", False, Date.MinValue, "")
        resolutionWarningShown = True

    End Sub

    Public Sub SetBackground_Controller(ByVal owner As Object, ByVal e As PaintEventArgs)

        SetBackground_New(owner, e, m_hideCenterFrame)

    End Sub

    Public Sub SetFrame_Controller(ByVal owner As Object, ByVal e As PaintEventArgs)

        SetPanel_New(owner, e)
    End Sub

    Public Sub SetBackground(ByVal owner As Object, ByVal e As PaintEventArgs)

        Dim color_blend As New Drawing2D.ColorBlend()
        color_blend.Colors = New Color() {Color.FromArgb(150, 150, 150),
                                          Color.FromArgb(10, 10, 10),
                                          Color.FromArgb(20, 20, 20),
                                          Color.FromArgb(100, 100, 100)}
        ' Positions must rise from 0.0 to 1.0 and match the colour count, as GDI+ requires for
        ' InterpolationColors.
        color_blend.Positions = New Single() {0.0, 0.13, 0.7, 1.0}

        e.Graphics.Clear(DirectCast(owner, Form).BackColor)

        Dim gp As New Drawing2D.GraphicsPath()
        Dim r As New RectangleF
        r = New RectangleF(0, 0, DirectCast(owner, Form).Width, DirectCast(owner, Form).Height)
        gp.AddRectangle(r)
        ' InterpolationColors replaces the start and end colours, so the White pair has no visible
        ' effect.
        Using brush As New Drawing2D.LinearGradientBrush(r, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
            brush.InterpolationColors = color_blend

            e.Graphics.FillPath(brush, gp)
        End Using
        gp.Dispose()
    End Sub


    Private Sub HelpCLicked(sender As Object, e As EventArgs)
        BaseForm.but_help_new.Button_MouseDown(BaseForm.but_user_new, e)
        BaseForm.but_help_new.Button_click(BaseForm.but_user_new, e)
        BaseForm.but_help_new.Button_MouseUp(BaseForm.but_user_new, e)

        If Help_ButMode = True Then
            ' The banner is created only once. Later clicks add nothing until
            ' CleanupFlashingHelpForm sets it back to Nothing.
            If IsNothing(flashingHelpForm) Then
                flashingHelpForm = New Form
                flashingHelpForm.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                flashingHelpForm.Parent = BaseForm.ParentForm
                flashingHelpForm.Visible = True
                flashingHelpForm.BackColor = Color.DarkOrange
                ' Left is 35.5 % of the page width, so 1920 gives 681.6, stored as 682.
                flashingHelpForm.SetBounds(SystemSettings.frmPageWidth * 0.355F, sn(36), sn(400), sn(28))
                flashingHelpFormTimer = New System.Windows.Forms.Timer
                ' The banner swaps colour every 500 ms.
                flashingHelpFormTimer.Interval = 500
                AddHandler flashingHelpFormTimer.Tick, AddressOf flashingHelpFormTimer_tick
                flashingHelpFormTimer.Start()
                flashingHelpFormText = New TextBox
                flashingHelpFormText.SetBounds(5, 5, flashingHelpForm.Width - 10, flashingHelpForm.Height - 10)
                flashingHelpFormText.Text = "Press any button for help..."
                flashingHelpFormText.Multiline = True
                flashingHelpFormText.TextAlign = HorizontalAlignment.Center
                flashingHelpFormText.Font = eFont.Font("Calibri", sn(13), FontStyle.Bold)
                flashingHelpFormText.Parent = flashingHelpForm
                flashingHelpFormText.BorderStyle = BorderStyle.None
                flashingHelpFormText.BackColor = Skin.daltaRaLogo.Orange
                flashingHelpFormText.ForeColor = Color.Black
                flashingHelpFormText.Visible = True
                flashingHelpFormText.Update()
                flashingHelpForm.Update()
            End If
        End If
    End Sub


    Public Sub flashingHelpFormTimer_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not IsNothing(flashingHelpForm) Then
            ' The banner is set from the named DarkOrange, so this comparison holds. The other
            ' colour is a FromArgb value that never equals it.
            If flashingHelpForm.BackColor = Color.DarkOrange Then
                flashingHelpForm.BackColor = Color.FromArgb(255, 230, 230, 230)
            Else
                flashingHelpForm.BackColor = Color.DarkOrange
            End If
        End If
    End Sub

    Public Sub CleanupFlashingHelpForm()
        If Not IsNothing(flashingHelpForm) Then
            If Not IsNothing(flashingHelpFormTimer) Then
                ' The timer is stopped and unhooked before the form is disposed, so no tick runs
                ' against it.
                flashingHelpFormTimer.Stop()
                RemoveHandler flashingHelpFormTimer.Tick, AddressOf flashingHelpFormTimer_tick
                flashingHelpFormTimer.Dispose()
                flashingHelpFormTimer = Nothing
            End If
            If Not IsNothing(flashingHelpFormText) Then
                flashingHelpFormText.Dispose()
                flashingHelpFormText = Nothing
            End If
            flashingHelpForm.Dispose()
            flashingHelpForm = Nothing
        End If
    End Sub

    Private Sub DisplayHelp(ByVal sender As Object, ByVal e As System.EventArgs)

        ShowPageHelp(PageMenu, True)

    End Sub

    Private Sub DisplayBatteryInfo(ByVal sender As Object, ByVal e As System.EventArgs)

        BaseForm.but_bat_new.HLState = True

        Dim frmBattery = New frmPowerStatus
        frmBattery.ShowDialog()
        frmBattery.Dispose()
        frmBattery = Nothing

    End Sub

    Private Sub DisplayComs(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The highlight is painted before DisplayComms runs and cleared once it returns.
        BaseForm.but_comms_new.HLState = True
        BaseForm.but_comms_new.Refresh()

        DisplayComms()

        BaseForm.but_comms_new.HLState = False
        BaseForm.but_comms_new.Refresh()


    End Sub

    ''' <summary>
    ''' Disables the user on/off buttons whilst the user settings form is shown
    ''' </summary>
    Private Sub EnabledHeaderInternal(ByVal status As Boolean)
        ' Any failure, such as ActiveForm_AsObject lacking one of these late-bound members, stops
        ' the remaining lines and is ignored. The line order therefore decides which controls
        ' still change.
        Try
            BaseForm.but_bat_new.Enabled = status
            BaseForm.BatteryMeter_new.Enabled = status
            BaseForm.but_help_new.Enabled = True  ' always enabled
            BaseForm.but_user_new.Enabled = status
            ActiveForm_AsObject.but_back_new.enabled = status
            ActiveForm_AsObject.but_user_new.Enabled = status
            ActiveForm_AsObject.but_bat_new.Enabled = status
        Catch ex As Exception

        End Try
    End Sub


    Private Sub DisplaySettings(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        ' Header buttons stay disabled while the settings dialog is open and are re-enabled after
        ' it closes.
        EnabledHeaderInternal(False)

        BaseForm.but_settings_new.HLState = True
        Menu_Settings.Loadform(BaseForm.but_settings_new)
        Menu_Settings.ShowDialog()

        EnabledHeaderInternal(True)


    End Sub

    Private Sub Underpowered(ByVal sender As Battery_Meter, ByVal FlashOn As Boolean)

        If FlashOn = True Then
            ' The cast requires the meter's parent to be a but_IndentedRound, as DrawBatteryMeter
            ' makes it. Any other parent throws.
            DirectCast(sender.Parent, but_IndentedRound).HL_EdgeState = True
        Else
            DirectCast(sender.Parent, but_IndentedRound).HL_EdgeState = False
        End If

    End Sub

    Public Sub Header_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ShowPageHelp(PageMenu, True)

    End Sub

    Public Sub DisplayUser(ByVal sender As Object, ByVal e As System.EventArgs)

        BaseForm.but_user_new.HLState = True
        BaseForm.but_user_new.Refresh()

        ' Any user other than DefaultUser, including no user at all, is first offered the normal
        ' login.
        If ActiveSession.User.Username <> "DefaultUser" Then
            LogIn.LoadForm(sender.parent, LogIn.EnumLoginType.Login, "", False, "")
            LogIn.ShowDialog(sender.parent)
        End If


        ' The loop only ends once a username is set, so the user cannot leave without logging in.
        ' With the default account active, DefaultUser gets one startup login and then exits.
        Do

            If DefaultUsersConstants.DefaultUserActive Then
                If ActiveSession.User.Username = "" Then
                    LogIn.LoadForm(sender.parent, LogIn.EnumLoginType.DefaultUserLogin, "", False, "")
                    LogIn.ShowDialog(sender.parent)
                ElseIf ActiveSession.User.Username = "DefaultUser" Then
                    LogIn.LoadForm(sender.parent, LogIn.EnumLoginType.StartupLogin, "", False, "")
                    LogIn.ShowDialog(sender.parent)
                End If
            Else
                If ActiveSession.User.Username = "" Then
                    LogIn.LoadForm(sender.parent, LogIn.EnumLoginType.StartupLogin, "", False, "")
                    LogIn.ShowDialog(sender.parent)
                End If
            End If

            If ActiveSession.User.Username <> "" Then Exit Do
        Loop

        If ActiveSession.User.IsLocked Then
            ' Pending message state is cleared before the header is brought forward for a locked
            ' user.
            Msg.dialogMessage = String.Empty
            Msg.dialogReply = Windows.Forms.DialogResult.None
            BringHideHeaderFormToFrontIfLocked()
        End If

        BaseForm.but_user_new.HLState = False
        BaseForm.but_user_new.Refresh()

    End Sub

    Public Sub ShowPageHelp(Optional ByVal PageMenuTitle As String = "", Optional ByVal Overide As Boolean = False)

        ' An empty title falls back to the current PageMenu.
        If PageMenuTitle = "" Then PageMenuTitle = PageMenu

        ' Page help only opens when the user has automatic page help or the caller overrides.
        If ActiveSession.User.AutoPageHelp Or Overide = True Then

            frmHelp.LoadForm(PageMenuTitle, enumHelpType.Page)
            frmHelp.ShowDialog()

        End If

    End Sub


    Public Sub ChangeSimMode()

        ' Simulation can only be toggled in demo mode.
        If Not Mode.IsDemo Then Return

        CommonSettings.SimulationMode = Not CommonSettings.SimulationMode
        CommonSettings.SimModeChanged = True

        SetDemoMode()

    End Sub

    Public Sub SetDemoMode()

        ' The label is never touched when an App.Mode is set.
        If App.Mode.Length > 0 Then Return

        Try
            If Not IsNothing(Graphics_Interpreter.Active_Form) Then
                Select Case Graphics_Interpreter.Active_Form.Name
                    ' The offline label only shows on these forms and is cleared on all others.
                    ' When there is no active form it is left as it was.
                    Case "Workflow_Run_2", "Deck_Tools", "Deck_Racks", "Deck_Calibrate_New", "Deck_Scan"

                        If Mode.IsDemo Then
                            If CommonSettings.SimulationMode Then
                                BaseForm.offline.Text = "OFFLINE MODE - Simulation Speed"
                            Else
                                BaseForm.offline.Text = "OFFLINE MODE"
                            End If
                        Else
                            BaseForm.offline.Text = ""
                        End If
                    Case Else
                        BaseForm.offline.Text = ""
                End Select
            End If
        Catch ex As Exception
        End Try

    End Sub

#Region "NEW STYLE HEADER buttons"

    ''' <summary>
    ''' Mono paints a form's TransparencyKey colour instead of seeing through it, so a page hides
    ''' the base form's header buttons under its own see-through ones.
    ''' </summary>
    Private ReadOnly pagesHideBaseHeader As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>
    ''' Where the page hides the base form's header, its see-through button is labelled with the
    ''' name of the base button it stands over.
    ''' </summary>
    Private Sub ShowBaseButtonName(ByVal overlay As but_SimpleButton, ByVal base As but_IndentedRound)
        If Not pagesHideBaseHeader Then Return
        With overlay
            .Text = base.AuxText
            .Font = eFont.Font("Arial Narrow", sn(8), FontStyle.Bold)
            .ForeColor = Color.Black
            .BorderShow = True
            .BorderWidth = 1
        End With
    End Sub

    Public headerRight As Integer = Nothing
    Public Sub DrawSettingsButton(ByVal Owner As Object, ByRef but_settings As but_IndentedRound)

        ' headerRight is an Integer, so Nothing here means 0. The first Draw call while it is 0
        ' starts from the owner's right edge. Every later call carries on leftward from the last
        ' placed button, so call order sets the right-to-left order.
        If headerRight = Nothing Then
            headerRight = Owner.Width - Skin.Header.buttonSpacing_new
        End If

        If Not IsNothing(but_settings) Then
            With but_settings
                .Parent = Owner

                Set_HeadButton_New(but_settings)

                .Top = sn(5)
                .Width = Skin.Header.buttonSize_new
                .Height = Skin.Header.buttonSize_new
                ' Each button sits one spacing left of the previous one. With owner width 1920,
                ' spacing 10 and size 60, headerRight starts at 1910, this Left is 1910 - 10 - 60
                ' = 1840, and the next button gets 1770.
                .Left = headerRight - Skin.Header.buttonSpacing_new - .Width
                .AuxText = "Options"
                .Text = "≡"

                .TextMargin = New Padding(0, sn(5), 0, 0)
                .Font = eFont.Font("Arial", sn(18), FontStyle.Regular)
            End With
            headerRight = but_settings.Left
        End If

    End Sub

    ''' <summary>
    ''' Drawing the Battery and the Battery status button
    ''' </summary>
    ''' <param name="Owner">Current User control in which the daltaRa objects are shown (for example Header on the Main Menu)</param>
    ''' <param name="but_bat">but_IndentedRound button displayed in HEader on the main menu. It shows a Level of Battery power</param>
    Public Sub DrawBatteryMeter(ByVal Owner As Object, ByRef but_bat As but_IndentedRound, ByRef BatteryMeter As Battery_Meter)
        If headerRight = Nothing Then
            headerRight = Owner.Width - Skin.Header.buttonSpacing_new
        End If
        Try
            If Not IsNothing(but_bat) Then
                With but_bat
                    .Parent = Owner
                    Set_HeadButton_New(but_bat)
                    .Top = sn(5)
                    .Width = Skin.Header.buttonSize_new
                    .Height = Skin.Header.buttonSize_new
                    .Left = headerRight - Skin.Header.buttonSpacing_new - .Width

                    .HL_EdgeColorBlend = New DaltaraControlClass({Color.DarkRed, Color.Red, Color.Red},
                                                               {0.0, 0.5, 1})
                    .AuxText = "Battery"
                    .HLState = False
                End With
                headerRight = but_bat.Left
            End If

            ' The meter is set up even when but_bat is Nothing. The exception that follows is
            ' caught, so the click and flash handlers below are never attached.
            With BatteryMeter
                .Parent = but_bat
                ' The meter is centred at 60 % width and 30 % height. A 60-unit button gives a 36
                ' x 18 meter at Top 21, Left 12.
                .Width = CInt(but_bat.Width * 0.6)
                .Height = CInt(but_bat.Height * 0.3)
                .Top = CInt(but_bat.Height / 2 - .Height / 2)
                .Left = CInt(but_bat.Width / 2 - .Width / 2)
            End With

            AddHandler but_bat.ButCLick, AddressOf DisplayBatteryInfo


            AddHandler BatteryMeter.ButCLick, AddressOf DisplayBatteryInfo
            AddHandler BatteryMeter.DoFlash, AddressOf Underpowered
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Draw the Communication icon on the Header
    ''' </summary>
    ''' <param name="Owner">The owner of the control - usually 'Me'</param>
    ''' <param name="but_comms">Control needed to be drawn</param>
    Public Sub DrawCommsButton(ByVal Owner As Object, ByRef but_comms As but_IndentedRound)

        If headerRight = Nothing Then
            headerRight = Owner.Width - Skin.Header.buttonSpacing_new
        End If

        Try
            If Not IsNothing(but_comms) Then
                With but_comms
                    .Parent = Owner

                    Set_HeadButton_New(but_comms)

                    .Top = sn(5)
                    .Width = Skin.Header.buttonSize_new
                    .Height = Skin.Header.buttonSize_new
                    .Left = headerRight - Skin.Header.buttonSpacing_new - .Width
                    .HL_EdgeColorBlend = New DaltaraControlClass({Color.DarkRed, Color.Red, Color.Red},
                                                               {0.0, 0.5, 1})
                    .Text = ChrW(&HEA39) ' Segoe MDL2 Symbol Font
                    .HLState = False
                    .BackgroundImageLayout = ImageLayout.Zoom
                    .Font = eFont.Font("Segoe MDL2 Assets", sn(16), FontStyle.Regular)
                    .AuxText = "Comms"
                    .HLState = False
                End With
                headerRight = but_comms.Left
            End If

        Catch
        End Try

    End Sub

    Public Sub DrawCommsPanel(ByVal Owner As Object, ByRef pnl_comms As pnl_SimplePanel)

        If headerRight = Nothing Then
            ' The panel starts sn(5) in from the edge and subtracts no spacing, unlike the round
            ' buttons.
            headerRight = Owner.Width - sn(5)
        End If

        Try
            If Not IsNothing(pnl_comms) Then
                With pnl_comms
                    .Parent = DirectCast(Owner, Form)
                    .Style = pnl_SimplePanel.eStyle.Task
                    Set_SimplePanel_New(pnl_comms)
                    .Top = sn(5)
                    .Corners.All = sn(5)
                    .ForeColor = Color.Black
                    .Font = eFont.Font("Arial Narrow", sn(8.0), FontStyle.Regular)
                    .TextAlign = ContentAlignment.BottomCenter
                    .Text = "No"
                    .TextMargin = New Padding(0)
                    .AuxSpacePercent = 25
                    .AuxForeColor = Skin.Header.AuxTextColor
                    .AuxFont = eFont.Font("Arial Narrow", sn(8.0), FontStyle.Regular)
                    .AuxTextAlign = System.Drawing.ContentAlignment.BottomCenter
                    .AuxText = "Comms"
                    .Height = Skin.Header.buttonSize_new + GetTextHeight(.AuxText, pnl_comms, .AuxFont) + sn(2)
                    .Width = GetTextWidth(.AuxText, pnl_comms, .AuxFont) + sn(4)
                    .Left = headerRight - .Width
                End With
                ' headerRight is left sn(5) right of the panel's left edge. The next button
                ' subtracts a full spacing, so its gap to the panel is spacing minus sn(5).
                headerRight = pnl_comms.Left + sn(5)
                AddHandler pnl_comms.ButCLick, AddressOf DisplayComs
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Drawing the user button on the Header
    ''' </summary>
    ''' <param name="Owner">Current User control in which the daltaRa objects are shown (for example Header on the Main Menu) </param>
    ''' <param name="but_user">User button being displayed on the Header</param>
    Public Sub DrawUserButton(ByVal Owner As Object, ByRef but_user As but_IndentedRound)

        If headerRight = Nothing Then
            headerRight = Owner.Width - Skin.Header.buttonSpacing_new
        End If

        If Not IsNothing(but_user) Then
            With but_user
                .Parent = Owner

                Set_HeadButton_New(but_user)

                .Top = sn(5)
                .Width = Skin.Header.buttonSize_new
                .Height = Skin.Header.buttonSize_new
                .Left = headerRight - Skin.Header.buttonSpacing_new - .Width
                UserButLeft = .Left
                UserButTop = .Top
                .Text = ChrW(&HE13D)
                .AuxText = "User"
                .Enabled = True
                .Font = eFont.Font("Segoe MDL2 Assets", sn(16), FontStyle.Regular)
            End With
            headerRight = but_user.Left
        End If

    End Sub

    Public Sub DrawHelpButton(ByVal Owner As Object, ByRef but_help As but_IndentedRound)

        If headerRight = Nothing Then
            headerRight = Owner.Width - Skin.Header.buttonSpacing_new
        End If

        If Not IsNothing(but_help) Then
            With but_help
                .Parent = Owner
                Set_HelpButton_new(but_help)


                .Top = sn(5)
                .Width = Skin.Header.buttonSize_new
                .Height = Skin.Header.buttonSize_new
                .Left = headerRight - Skin.Header.buttonSpacing_new - .Width
                .AuxText = "Help"
                .Text = ChrW(&HE11B) ' Segoe MDL2 Symbol Font
                .TextMargin = New Padding(sn(3), sn(5), 0, 0)

                .Font = eFont.Font("Segoe MDL2 Assets", sn(16), FontStyle.Regular)
            End With
            headerRight = but_help.Left
            AddHandler but_help.ButCLick, AddressOf DisplayHelp
        End If

    End Sub

#End Region

    Public Sub DrawPageHeader_New_3(Owner As Object,
                                    ByRef Header As pnl_SimplePanel,
                                    ByRef but_back As but_IndentedRound,
                                    ByRef but_help As but_SimpleButton,
                                    ByRef but_user As but_SimpleButton,
                                    ByRef but_bat As but_SimpleButton,
                                    Optional ByVal but_Settings As but_SimpleButton = Nothing,
                                    Optional ByRef but_SimMode As but_SimpleButton = Nothing)

        'NEW STYLE HEADER and buttons

        Dim titleX As Integer
        Dim rightX As Integer

        ' Page buttons start from the comms panel with the same sn(5) offset DrawCommsPanel
        ' leaves. Settings, battery, user, help and back are then placed in that order from right
        ' to left.
        rightX = BaseForm.pnl_comms_new.Left + sn(5)

        Try

            If Not IsNothing(but_SimMode) Then
                With but_SimMode
                    .Parent = Owner
                    Set_HeadOverlayButton_New(but_SimMode)
                    .Corners.All = 0
                    .Height = Skin.Background.Logo.Logo_Top - sn(10)
                    .Width = Skin.Background.Logo.Logo_Width
                    .Left = Skin.Background.Logo.Logo_Left
                    .Top = sn(5)
                    .TextAlign = ContentAlignment.TopLeft
                    .BringToFront()
                    AddHandler .ButMouseUp, AddressOf ChangeSimMode
                End With
            End If

            If Not IsNothing(but_Settings) Then
                With but_Settings
                    .Parent = Owner

                    .Width = Skin.Header.buttonSize_new
                    .Height = Skin.Header.buttonSize_new

                    Set_HeadOverlayButton_New(but_Settings)
                    ShowBaseButtonName(but_Settings, BaseForm.but_settings_new)

                    .HelpIndex = "Header|Options"


                    .Top = sn(5)
                    .Left = rightX - Skin.Header.buttonSpacing_new - .Width

                    .HLState = False
                    AddHandler .ButMouseUp, AddressOf DisplaySettings
                End With
                rightX = but_Settings.Left
            End If

            If Not IsNothing(but_bat) Then
                With but_bat
                    .Parent = Owner
                    .Width = Skin.Header.buttonSize_new
                    .Height = Skin.Header.buttonSize_new

                    Set_HeadOverlayButton_New(but_bat)
                    ShowBaseButtonName(but_bat, BaseForm.but_bat_new)

                    .HelpIndex = "Header|Battery"


                    .Top = sn(5)
                    .Left = rightX - Skin.Header.buttonSpacing_new - .Width

                    .HLState = False
                    AddHandler .ButMouseDown, AddressOf DisplayBatteryInfo
                End With
                rightX = but_bat.Left
            End If

            'User button
            '------------------------------------------------------------
            If Not IsNothing(but_user) Then
                With but_user
                    .Parent = Owner
                    .Height = Skin.Header.buttonSize_new

                    Set_HeadOverlayButton_New(but_user)
                    ShowBaseButtonName(but_user, BaseForm.but_user_new)

                    .HelpIndex = "Header|UserAcc"
                    .Top = sn(5)
                    .Width = Skin.Header.buttonSize_new
                    .Left = rightX - Skin.Header.buttonSpacing_new - .Width
                    UserButLeft = .Left
                    UserButTop = .Top
                    .Visible = False

                    AddHandler .ButMouseDown, AddressOf DisplayUser

                End With
                ' The user button only takes space in the row when access levels are on. Otherwise
                ' it stays hidden and rightX does not move.
                If SysData.UofW.Settings.GetSingle("User_Accounts_Access_Levels").BoolValue Then
                    but_user.Visible = True
                    rightX = but_user.Left
                End If

            End If

            If Not IsNothing(but_help) Then
                With but_help
                    .Parent = Owner
                    .Height = Skin.Header.buttonSize_new

                    Set_HeadOverlayButton_New(but_help)
                    ShowBaseButtonName(but_help, BaseForm.but_help_new)

                    .HelpIndex = "Header|Help"
                    .Top = sn(5)
                    .AsHelpButton = True
                    .Width = Skin.Header.buttonSize_new
                    .Left = rightX - Skin.Header.buttonSpacing_new - .Width

                    AddHandler but_help.ButCLick, AddressOf HelpCLicked
                End With
                rightX = but_help.Left
            End If


            If Not IsNothing(but_back) Then
                With but_back
                    .Parent = Owner
                    Set_HeadButton_New(but_back)
                    .Text = "<"
                    .Top = sn(5)
                    .Width = Skin.Header.buttonSize_new
                    .Height = Skin.Header.buttonSize_new
                    ' Back gets an extra sn(5) gap beyond the normal spacing.
                    .Left = rightX - Skin.Header.buttonSpacing_new - sn(5) - .Width

                    ' On Main the button reads Exit. Any other page blanks Main's own back label
                    ' instead.
                    If Owner.name = "Main" Then
                        .AuxText = "Exit"
                        .HelpIndex = "Header|Exit"
                    Else
                        Main.but_back_new.AuxText = ""
                        Main.but_back_new.Refresh()
                        .AuxText = "Back"
                        .HelpIndex = "Header|Back"
                    End If

                    .HLState = False
                    .Font = eFont.Font("MS Gothic", sn(16), FontStyle.Regular)
                    ' Owner is late-bound and must expose Back_Click. Any failure here is
                    ' swallowed below and skips the header panel layout.
                    AddHandler but_back.ButMouseDown, AddressOf Owner.Back_Click
                End With
                rightX = but_back.Left
            End If

            titleX = sn(30) ' used if logo not shown
            ' The title clears the logo only when App.Mode is empty. Otherwise it starts at
            ' sn(30).
            If App.Mode.Length = 0 Then titleX = BaseForm.logo.Left + BaseForm.logo.Width + sn(20)

            With Header
                .Parent = Owner
                Set_SimplePanel_New(Header)
                .Style = pnl_SimplePanel.eStyle.Task

                .Left = titleX
                ' The title fills from titleX to sn(20) left of the last placed button, so rightX
                ' 1500 and titleX 300 give width 1180.
                .Width = rightX - sn(20) - .Left
                .Font = eFont.Font("Calibri", sn(30), FontStyle.Regular)
                .ForeColor = Skin.Header.TextColor
                .TextMargin = New Padding(0, 0, 0, sn(3))
                .AuxForeColor = Skin.Header.AuxTextColor
                .AuxFont = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                .AuxTextMargin = New Padding(0, sn(3), 0, 0)
                .AuxSpacePercent = 35

                .Top = sn(5)
                ' The panel ends sn(5) above the frame top.
                .Height = Skin.Background.FramePos_top - .Top - sn(5)

                ' The page's title opens the page's help.
                AddHandler .ButCLick, AddressOf Header_Click
            End With

        Catch
        End Try


    End Sub



    Public Sub HeaderButtons_Enabled(ByVal status As Boolean,
                                     ByRef but_back As but_IndentedRound,
                                     ByRef but_help As but_SimpleButton,
                                     Optional ByRef but_user As but_SimpleButton = Nothing,
                                     Optional ByRef but_settings As but_SimpleButton = Nothing,
                                     Optional ByRef but_bat As but_SimpleButton = Nothing)

        'to disable header buttons when a screen transition is underway

        If Not IsNothing(but_back) Then
            but_back.Enabled = status
        End If
        If Not IsNothing(but_help) Then
            ' Help stays enabled whatever status is passed.
            but_help.Enabled = True
            BaseForm.but_help_new.Enabled = True
        End If
        If Not IsNothing(but_user) Then
            but_user.Enabled = status
            BaseForm.but_user_new.Enabled = status
        End If
        If Not IsNothing(but_settings) Then
            but_settings.Enabled = status
            BaseForm.but_settings_new.Enabled = status
        End If
        If Not IsNothing(but_bat) Then
            but_bat.Enabled = status
            BaseForm.but_bat_new.Enabled = status
            BaseForm.BatteryMeter_new.Enabled = status
        End If
    End Sub

    Public Sub CheckConnection(Optional ByVal pnl As pnl_SimplePanel = Nothing)
        If IsNothing(pnl) Then pnl = BaseForm.pnl_comms_new

        ' Reconnecting takes priority over the connected state.
        If Sampler.daltaRaSampler.Instance.Reconnecting Then
            pnl.Image = Nothing
            pnl.Font = eFont.Font("Arial Narrow", sn(12.0), FontStyle.Regular)
            pnl.TextAlign = ContentAlignment.MiddleCenter
            pnl.Text = "X"
        ElseIf Sampler.daltaRaSampler.Instance.IsConnected Then
            pnl.Text = ""
            pnl.BackgroundImageLayout = ImageLayout.Stretch
            ' A connected link of any other comms type keeps whatever image the panel already had.
            If Sampler.daltaRaSampler.Instance.CommsType = Comms.EnumCommsType.Bluetooth Then
                pnl.Image = SetBitmap(My.Resources.BlueTooth, 1, 1)
            ElseIf Sampler.daltaRaSampler.Instance.CommsType = Comms.EnumCommsType.USB Then
                pnl.Image = SetBitmap(My.Resources.USB_2, 1, 1)
            End If
        ElseIf Not Sampler.daltaRaSampler.Instance.IsConnected Or Sampler.daltaRaSampler.Instance.CommsType = Comms.EnumCommsType.Undefined Then
            pnl.Font = eFont.Font("Arial Narrow", sn(8.0), FontStyle.Regular)
            pnl.TextAlign = ContentAlignment.BottomCenter
            pnl.Text = "No"
            pnl.Image = Nothing
        End If

        pnl.Refresh()

        ' The offline label is refreshed along with the comms state.
        SetDemoMode()
    End Sub

    Public Sub HeaderText(ByRef header As pnl_SimplePanel, ByVal text As String)
        ' Text before the first "//" is the title and text after it the subtitle. Anything after a
        ' second "//" is dropped, so "Run//Step 2" gives title "Run" and subtitle "Step 2".
        Dim arr As String() = Split(text, "//")

        'first should be at most 30.
        header.Font = eFont.Font("Calibri", FontSize_ToFit_Auto(header, arr(0), 4, 30, False), FontStyle.Regular)
        header.Text = arr(0)

        If arr.Count > 1 Then
            SubHeaderText(header, arr(1))
        End If
    End Sub

    Public Sub SubHeaderText(ByRef header As pnl_SimplePanel, ByVal subtext As String)
        ' The subtitle font is fitted to the panel with a maximum of 20.
        header.AuxFont = eFont.Font("Calibri", FontSize_ToFit_Auto(header, subtext, 4, 20, True), FontStyle.Regular)
        header.AuxText = subtext
    End Sub
End Module
