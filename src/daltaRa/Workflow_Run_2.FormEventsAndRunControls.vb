Imports daltaRa.Common
Imports daltaRa.Sampler

''' <summary>
''' Members of the run screen: its Load, Activated, FormClosing and KeyDown handlers and the LED
''' flash timer's tick, the drawing of the footer, deck, run controls, warnings and accessories,
''' the tablet power handlers, the run's states and messages and the position readouts.
''' </summary>
Partial Public Class Workflow_Run_2

    ''' <summary>
    ''' Shown by the caller after LoadForm: the workflow's racks, tubes, target and tools on the
    ''' deck and the run controller, then the screen fades in on the connection's state.
    ''' </summary>
    Private Sub Workflow_Run_2_Load(sender As Object, e As EventArgs) Handles Me.Load
        SysTools.SetPos(Me)
        SetupDisplay()
        ' SetupDisplay closes the screen when its deck target cannot be drawn.
        If IsDisposed Then
            SysTools.WaitDisplay(Me, False)
            Return
        End If
        MyBase.Show()
        Transition.fade_in(Me, 3)
        Me.BringToFront()
        SysTools.WaitDisplay(Me, False)
        RefreshButtons(EnumRunState.Initial)
        Show_Connect(False)
    End Sub

    Private Sub Workflow_Run_2_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
    End Sub

    ''' <summary>
    ''' The handlers LoadForm added come off, so the routers and the battery meter no longer call
    ''' a closed screen; the run controller goes with the screen.
    ''' </summary>
    Public Sub Workflow_Run_2_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RemoveHandler BaseForm.BatteryMeter_new.BatteryPowered, AddressOf Me.TabletIsBatteryPowered
        RemoveHandler BaseForm.BatteryMeter_new.BatteryPowerWarning, AddressOf Me.TabletPowerWarning
        RemoveHandler wfMessageRouter.Messages, AddressOf OnWorkflowMessage
        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        StatusTimer.Enabled = False
        RemoveHandler StatusTimer.Tick, AddressOf RunCommands.StatusTimer_Tick
        If XCHANGE_Timer IsNot Nothing Then
            XCHANGE_Timer.Enabled = False
            RemoveHandler XCHANGE_Timer.Tick, AddressOf XCHANGE_Timer_Tick
        End If
        LEDFlashTimer.Enabled = False
        RunTime.Enabled = False
        If m_workflowController IsNot Nothing Then
            RemoveHandler m_workflowController.RunStateChanged, AddressOf OnRunStateChanged
            m_workflowController.Dispose()
            m_workflowController = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Escape is the back button while it is enabled (no run going).
    ''' </summary>
    Private Sub Workflow_Run_2_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape AndAlso but_back_new.Enabled Then
            e.Handled = True
            Back_Click(but_back_new, EventArgs.Empty)
        End If
    End Sub

    Private Sub LEDFlashTimer_Tick(sender As Object, e As EventArgs) Handles LEDFlashTimer.Tick
        RunCommands.FlashLogo()
    End Sub

    ''' <summary>
    ''' The strip under the deck with the run's status line.
    ''' </summary>
    Private Sub DrawPageFooter(ByVal show As Boolean)
        pnlStatusDetails = New pnl_SimplePanel
        With pnlStatusDetails
            .Parent = Me
            Skin_1.Set_SimplePanel_New(pnlStatusDetails)
            .BorderWidth = SysTools.sn(1)
            .Corners.All = SysTools.sn(10)
            .Height = SysTools.sn(26)
            .Left = Skin.Background.FramePos_left + SysTools.sn(50)
            .Width = Skin.Background.FrameSize_Width - SysTools.sn(100)
            .Top = Skin.Background.FramePos_bottom - .Height - SysTools.sn(2)
            .Font = eFont.Font("Arial", SysTools.sn(10.0F), FontStyle.Regular)
            .TextAlign = ContentAlignment.MiddleCenter
            .Visible = show
            .BringToFront()
        End With
        BottomPoint = pnlStatusDetails.Top
    End Sub

    ''' <summary>
    ''' The deck that BaseDeckForm drew, on this screen at the same places: its top view on the
    ''' control panel holder (racks, tubes, tools and the target are drawn on it) and its front view
    ''' behind the sampler, racks and tubes.
    ''' </summary>
    Private Sub DrawDeck()
        DeckFrame = GlobalForms.wrb.Deckframe
        DeckHolder = GlobalForms.wrb.DeckHolder
        Deck = GlobalForms.wrb.Deck
        pnlWashStation = GlobalForms.wrb.pnlWashStation
        With DeckFrame
            Dim screenPos As Point = .Location
            .Parent = ControlPanel_Holder
            .Location = New Point(screenPos.X - ControlPanel_Holder.Left, screenPos.Y - ControlPanel_Holder.Top)
            .Visible = True
            .BringToFront()
        End With
        If BaseDeckForm.PnlDeck IsNot Nothing Then
            BaseDeckForm.PnlDeck.Parent = Me
            BaseDeckForm.PnlDeck.Visible = True
            BaseDeckForm.PnlDeck.SendToBack()
        End If
    End Sub

    ''' <summary>
    ''' The run controls right of the deck: Start (which pauses and continues a run) and Stop, the
    ''' timers, the instrument's status lamps and moving axes, and the lists of the workflow's
    ''' tasks and tools.
    ''' </summary>
    Private Sub DrawRunControlPanel_2()
        Dim gap As Integer = SysTools.sn(6)
        pnlRunControlFrame = New pnl_SimplePanel
        With pnlRunControlFrame
            .Parent = ControlPanel_Holder
            Skin_1.Set_SimplePanel_New(pnlRunControlFrame)
            .BorderShow = False
            .ColorFillSolid = Color.Transparent
            .Left = DeckFrame.Left + DeckFrame.Width + gap
            .Top = SysTools.sn(50)
            .Width = ControlPanel_Holder.Width - .Left - gap
            .Height = ControlPanel_Holder.Height - .Top - gap
            .BringToFront()
        End With

        DrawTimers_2()

        butStart = New but_SimpleButton
        butStop = New but_SimpleButton
        For Each but As but_SimpleButton In {butStart, butStop}
            With but
                .Parent = pnlRunControlFrame
                Skin_1.Set_FunctionButton_New(but)
                .Width = (pnl_ElapsedTime.Width - gap) \ 2
                .Height = SysTools.sn(40)
                .Top = pnl_RemainTime.Top + pnl_RemainTime.Height + gap
                .Font = eFont.Font("Arial", SysTools.sn(12), FontStyle.Bold)
                .ForeColor = Color.White
                .Enabled = False
            End With
        Next
        butStart.Text = "Start"
        butStart.ColorFillSolid = Color.ForestGreen
        butStart.Left = pnl_ElapsedTime.Left
        AddHandler butStart.ButCLick, AddressOf StartButton_Click
        butStop.Text = "Stop"
        butStop.ColorFillSolid = Color.Firebrick
        butStop.Left = butStart.Left + butStart.Width + gap
        AddHandler butStop.ButCLick, AddressOf StopButton_Click

        pnlIdle = New but_TubeButton
        pnlBumper = New but_TubeButton
        pnlTubeDetect = New but_TubeButton
        Dim lampLeft As Integer = gap
        For Each lamp As but_TubeButton In {pnlIdle, pnlBumper, pnlTubeDetect}
            With lamp
                .Parent = pnlRunControlFrame
                Button_Settings.Set_TubeButton(lamp)
                .Width = SysTools.sn(14)
                .Height = .Width
                .Left = lampLeft
                .Top = gap
                .ColorFillSolid = Color.Transparent
                .Font = eFont.Font("Arial", SysTools.sn(7), FontStyle.Bold)
                .ForeColor = Color.White
            End With
            lampLeft += SysTools.sn(20)
        Next
        pnlIdle.ColorFillSolid = Color.DarkGray

        MyMotors = New pnl_SimplePanel
        pnlCycles = New pnl_SimplePanel
        For Each readout As pnl_SimplePanel In {MyMotors, pnlCycles}
            With readout
                .Parent = pnlRunControlFrame
                Skin_1.Set_SimplePanel_New(readout)
                .BorderShow = False
                .ColorFillSolid = Color.Transparent
                .Font = eFont.Font("Consolas", SysTools.sn(8), FontStyle.Regular)
                .ForeColor = Skin.LightestWhite
                .AuxForeColor = Skin.LightestWhite
                .Left = gap
                .Width = pnl_ElapsedTime.Left - gap * 2
                .Height = SysTools.sn(16)
            End With
        Next
        MyMotors.Top = pnlIdle.Top + pnlIdle.Height + gap
        MyMotors.Text = "_ _ _ _ _ _ _"
        pnlCycles.Top = MyMotors.Top + MyMotors.Height
        pnlCycles.Style = pnl_SimplePanel.eStyle.Vars
        pnlCycles.Text = "Cycles"

        Dim listTop As Integer = butStart.Top + butStart.Height + gap
        Dim listWidth As Integer = (pnlRunControlFrame.Width - gap * 3) \ 2
        Dim listHeight As Integer = Math.Max(SysTools.sn(30), pnlRunControlFrame.Height - listTop - gap)

        pnlTaskHolder = New pnl_SimplePanel
        pnlToolHolder = New pnl_SimplePanel
        For Each holder As pnl_SimplePanel In {pnlTaskHolder, pnlToolHolder}
            With holder
                .Parent = pnlRunControlFrame
                Skin_1.Set_SimplePanel_New(holder)
                .BorderShow = False
                .ColorFillSolid = Skin.DarkestGray
                .Top = listTop
                .Width = listWidth
                .Height = listHeight
            End With
        Next
        pnlTaskHolder.Left = gap
        pnlToolHolder.Left = pnlTaskHolder.Left + listWidth + gap

        TaskScroller = New pnl_SimplePanel
        ToolScroller = New pnl_SimplePanel
        For Each scroller As pnl_SimplePanel In {TaskScroller, ToolScroller}
            With scroller
                Skin_1.Set_SimplePanel_New(scroller)
                .BorderShow = False
                .ColorFillSolid = Color.Transparent
                .Left = 0
                .Top = 0
            End With
        Next
        TaskScroller.Parent = pnlTaskHolder
        TaskScroller.Width = pnlTaskHolder.Width
        ToolScroller.Parent = pnlToolHolder
        ToolScroller.Width = pnlToolHolder.Width

        LoadTaskButData(True)
        LoadToolButData(True)
    End Sub

    ''' <summary>
    ''' Start runs the workflow (with a timer for each of its tasks); while it runs the same button
    ''' pauses it and then continues it.
    ''' </summary>
    Private Sub StartButton_Click(sender As but_SimpleButton, e As MouseEventArgs)
        If m_workflowController Is Nothing Then Return
        Select Case m_workflowController.State
            Case EnumRunState.Running, EnumRunState.Starting, EnumRunState.Started, EnumRunState.Resuming
                m_workflowController.Pause()
            Case EnumRunState.Paused, EnumRunState.Pausing
                ContinueWorkflow()
            Case Else
                butStart.Enabled = False
                Workflow.RunTimeManager.Set_RunTimeData(ActiveWorkFlow)
                ProcessWorkflow()
        End Select
    End Sub

    Private Sub StopButton_Click(sender As but_SimpleButton, e As MouseEventArgs)
        If m_workflowController Is Nothing OrElse m_workflowController.RunThread Is Nothing Then Return
        FrmDialog.DisplayMessage("Stop the workflow?", "No|Yes", Me)
        FrmDialog.ShowDialog(Me)
        If Msg.dialogReply <> DialogResult.Yes Then Return
        butStop.Enabled = False
        ' The run stops at its next pause point (a timed pause or between steps), which throws the
        ' user's abort; the controller then records the run's end as stopped and turns Aborted. The
        ' stop is flagged as 005's AbortButton flags one, for the recovery after it (RefreshStatus).
        AppGlobals.stoppedFromScan = True
        CommandBase.Paused = True
        CommandBase.abortNow = True
    End Sub

    ''' <summary>
    ''' A hidden warning line over the front view of the deck (the tablet's power warnings).
    ''' </summary>
    Private Sub DrawWarningMsg()
        WarnMsg = New pnl_SimplePanel
        With WarnMsg
            .Parent = Me
            Skin_1.Set_SimplePanel_New(WarnMsg)
            .ColorFillSolid = Skin.daltaRaLogo.Orange
            .ForeColor = Color.Black
            .Font = eFont.Font("Arial", SysTools.sn(11), FontStyle.Bold)
            .TextAlign = ContentAlignment.MiddleCenter
            .Corners.All = SysTools.sn(10)
            .Height = SysTools.sn(30)
            .Width = Skin.Background.FrameSize_Width \ 2
            .Left = Skin.Background.FramePos_left + (Skin.Background.FrameSize_Width - .Width) \ 2
            .Top = ControlPanel_Holder.Top + ControlPanel_Holder.Height + SysTools.sn(6)
            .Visible = False
            .BringToFront()
        End With
    End Sub

    ''' <summary>
    ''' The front view of the accessory at deck index 16 to 22, where the wash station stands;
    ''' ShowAcc shows it while a task uses it.
    ''' </summary>
    Private Sub DrawAcc(ByVal index As Integer)
        Dim accIndex As Integer = index - 15
        If accIndex < 0 OrElse accIndex > FrontViewAccs.Length - 1 OrElse FrontViewAccs(accIndex) IsNot Nothing Then Return
        FrontViewAccs(accIndex) = New pnl_SimplePanel
        With FrontViewAccs(accIndex)
            .Parent = Me
            Skin_1.Set_SimplePanel_New(FrontViewAccs(accIndex))
            .BorderShow = False
            .ColorFillSolid = Color.Transparent
            .BackgroundImageLayout = ImageLayout.Stretch
            Dim img As String = Images.Acc_Image(gWFRacks(index), Images.Rack_View.Front)
            If IO.File.Exists(img) Then .BackgroundImage = Images.SetBitmap(Images.GetImage(img), rackColorTransparent)
            .Width = rds(gWFRacks(index).RackClass.MatSpan * 55)
            .Height = rds(gWFRacks(index).RackClass.Height)
            .Left = CInt(BaseDeckForm.PnlDeck.Left + BaseDeckForm.PnlDeckBase.Left + rds(220) + rds(SysData.UofW.Settings.GetSingle("Wash_X").SingleValue) - .Width / 2)
            .Top = gRun.Deck_Top - .Height
            .Visible = False
        End With
    End Sub

    ''' <summary>
    ''' The tool change indicator goes off when its time is up.
    ''' </summary>
    Private Sub XCHANGE_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        XCHANGE_Timer.Enabled = False
        If pnlXCHANGE IsNot Nothing Then pnlXCHANGE.ColorFillSolid = Color.Transparent
    End Sub

    ''' <summary>
    ''' The tablet running this program went on (or off) its battery.
    ''' </summary>
    Public Sub TabletIsBatteryPowered(ByVal sender As Object, ByVal status As Boolean)
        m_tabletIsBatteryPowered = status
        If Not status Then m_tabletPowerWarning = False
        CheckBatteryPowered()
    End Sub

    ''' <summary>
    ''' The tablet's battery is low.
    ''' </summary>
    Public Sub TabletPowerWarning(ByVal sender As Object)
        m_tabletPowerWarning = True
        CheckBatteryPowered()
    End Sub

    ''' <summary>
    ''' The warning line tells of a tablet on its battery, for the run's sake.
    ''' </summary>
    Private Sub CheckBatteryPowered()
        If WarnMsg Is Nothing Then Return
        If m_tabletPowerWarning Then
            WarnMsg.Text = "The tablet's battery is low: connect its power supply to complete the workflow"
        ElseIf m_tabletIsBatteryPowered Then
            WarnMsg.Text = "The tablet is running on its battery"
        End If
        WarnMsg.Visible = m_tabletPowerWarning OrElse m_tabletIsBatteryPowered
    End Sub

    ''' <summary>
    ''' The remaining time: reset starts it again at the whole estimate.
    ''' </summary>
    Public Sub Update_WF_times(ByVal reset As Boolean)
        If reset Then WF_RUN_TIME.remainTime = WF_RUN_TIME.runTime
        If pnl_RemainTime IsNot Nothing Then pnl_RemainTime.AuxText = SecToTimeStr(CInt(Math.Max(0, WF_RUN_TIME.remainTime)))
    End Sub

    ''' <summary>
    ''' What the run is doing, on the status line.
    ''' The tasks' summary notes (ExecutionNote) are not: their placeholders are filled in by the Description page.
    ''' </summary>
    Private Sub DoWorkflowMessage(ByVal args As wfMessageEventArgs)
        Select Case args.MessageID
            Case EnumMessageID.Description, EnumMessageID.Information, EnumMessageID.Warning
                If pnlStatusDetails IsNot Nothing AndAlso Not String.IsNullOrEmpty(args.Message) Then pnlStatusDetails.Text = args.Message
        End Select
    End Sub

    ''' <summary>
    ''' Start, Stop and the header's buttons for the run's state: a running or paused run can be
    ''' paused, continued or stopped; otherwise it can be started when the instrument is connected,
    ''' and the screen left.
    ''' </summary>
    Public Sub RefreshButtons(Optional ByVal state As EnumRunState = EnumRunState.Initializing)
        If butStart Is Nothing Then Return
        Select Case state
            Case EnumRunState.Running, EnumRunState.Starting, EnumRunState.Started, EnumRunState.Resuming
                butStart.Text = "Pause"
                butStart.Enabled = True
                butStop.Enabled = True
                Global.daltaRa.Header_New.HeaderButtons_Enabled(False, but_back_new, but_help_new, , but_settings_new)
            Case EnumRunState.Paused, EnumRunState.Pausing
                butStart.Text = "Continue"
                butStart.Enabled = True
                butStop.Enabled = True
            Case EnumRunState.None
                butStart.Enabled = False
                butStop.Enabled = False
            Case Else
                butStart.Text = "Start"
                butStart.Enabled = daltaRaSampler.Instance.IsConnected
                butStop.Enabled = False
                Global.daltaRa.Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the position an axis row shows.
    ''' </summary>
    Private Sub RecordPos(ByVal sender As pnl_SimplePanel, ByVal newValue As String)
        Dim value As Single = CSng(Val(newValue))
        Select Case CStr(sender.Tag)
            Case "X" : X = value
            Case "Y" : Y = value
            Case "Z" : Z = value
            Case "F" : F = value
            Case "PF" : G = value
            Case "R" : R = value
            Case "P" : P = value
        End Select
    End Sub

    ''' <summary>
    ''' A press on the plunger row reads the instrument's position again while no run is going.
    ''' </summary>
    Private Sub RefreshPos(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Not Status.MultiThreadMode AndAlso daltaRaSampler.Instance.IsConnected Then daltaRaSampler.Instance.GetPosition(True)
    End Sub

    ''' <summary>
    ''' The run's new state on the screen: the buttons, the run clock, the task list and, when the
    ''' run has ended, its end message (with the report to view).
    ''' </summary>
    Private Sub RefreshStatus()
        If m_workflowController Is Nothing Then Return
        Dim state As EnumRunState = m_workflowController.State
        RefreshButtons(state)
        Select Case state
            Case EnumRunState.Paused
                RunTime_Clock(enumTimeClock.Pause)
                pnlStatusDetails.Text = "Paused: press Continue to go on with the workflow"
            Case EnumRunState.Resuming, EnumRunState.Starting
                If Paused AndAlso TimeStopwatch IsNot Nothing Then RunTime_Clock(enumTimeClock.Unpause)
            Case EnumRunState.Completed, EnumRunState.CompletedBackgroundProcessStillRunning
                RunTime_Clock(enumTimeClock.Halt)
                Graphics_Interpreter.ScrollTasks("EndTask", "")
                Dim message As String = "Workflow Completed"
                Dim faults As String = String.Join(Environment.NewLine, CommandBase.WorkflowExceptions.Where(Function(w) Not String.IsNullOrEmpty(w)))
                If faults <> "" Then message &= Environment.NewLine & Environment.NewLine & faults
                pnlStatusDetails.Text = "Workflow Completed"
                DisplayEndRun(message, SamplerData.LEDColors.Green)
            Case EnumRunState.Aborted, EnumRunState.AbortImmediately, EnumRunState.Stopped, EnumRunState.Broken,
                 EnumRunState.ErrorState, EnumRunState.SystemFault, EnumRunState.NoComms, EnumRunState.Disconnected
                RunTime_Clock(enumTimeClock.Halt)
                Dim started As Boolean = m_workflowController.RunThread IsNot Nothing
                Graphics_Interpreter.ScrollTasks(If(started, "StoppedTask", "NotStartTask"), "")
                Dim message As String = If(started, "Workflow execution was Stopped", "Could not Start the Workflow")
                ' A user's stop skips the run's end park: the recovery after a stop parks the tool it
                ' left on the head back in its slot (it does nothing when no stop was flagged). The
                ' stop's flag goes with this run, recovered or not: a later scan reads it as its own stop.
                If started AndAlso CommandBase.ActiveTool IsNot Nothing Then Commands.SysRecovery.Instance.DoRecovery(m_workflowController.CompletionMessage)
                AppGlobals.stoppedFromScan = False
                Dim cause As String = (m_workflowController.CompletionMessage & CommandBase.IsCancelledMsg & AppGlobals.commsFault).Trim()
                If cause <> "" Then message &= Environment.NewLine & Environment.NewLine & cause
                pnlStatusDetails.Text = message.Split(ControlChars.Lf)(0).Trim()
                DisplayEndRun(message, SamplerData.LEDColors.Red)
                CommandBase.IsCancelledMsg = ""
                AppGlobals.commsFault = ""
        End Select
    End Sub

    ''' <summary>
    ''' Seconds as "h:mm:ss".
    ''' </summary>
    Private Function SecToTimeStr(ByVal seconds As Integer) As String
        Dim t As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, seconds))
        Return String.Format("{0}:{1:00}:{2:00}", CInt(Math.Floor(t.TotalHours)), t.Minutes, t.Seconds)
    End Function

End Class
