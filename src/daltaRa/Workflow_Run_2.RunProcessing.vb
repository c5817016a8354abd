Imports daltaRa.Common
Imports daltaRa.Commands
Imports daltaRa.Sampler
Imports daltaRa.Database
Imports daltaRa.Accessories
Imports daltaRa.Data
Imports daltaRa.PresentationLayer.Debug

Partial Public Class Workflow_Run_2
    Inherits System.Windows.Forms.Form
    Implements daltaRa.Common.Interfaces_C.iDS, Interfaces_VB.iFormDisplay_New, daltaRa.Common.Interfaces_C.iShowConnect

    Private Sub OnGraphicCommand(sender As Object, _
        args As wfGraphicEventArgs)

        Active_Form = CType(Me, Interfaces_VB.iFormDisplay_New)  'Active Form must be set.
        If showOnGraphics Then Console.WriteLine("OnGraphics = " & Active_Form.Name)
        Try
            ' Events raised off the UI thread are queued with BeginInvoke only in multi-thread
            ' mode; otherwise the interpreter runs on whichever thread raised the event.
            If Me.InvokeRequired And Status.MultiThreadMode Then
                Dim d As wfGraphicEventDelegate
                d = New wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.BeginInvoke(d, args)
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If
        Catch ex As Exception
            DebugHelper.WriteDebug(ex.ToString)
        End Try

    End Sub

    Private Sub OnRunStateChanged( _
        sender As Object, _
        args As System.EventArgs)

        Try
            If Me.InvokeRequired Then
                Dim d As wfRunStateDelegate
                d = New wfRunStateDelegate(AddressOf DoRunStateChanged)

                ' Off the UI thread, the state change is applied only while App.Mode is empty;
                ' otherwise this event does nothing.
                If App.Mode.Length = 0 Then
                    Me.Invoke(d)
                End If
            Else
                DoRunStateChanged()
            End If

        Catch ex As Exception
            DebugHelper.WriteDebug(ex.ToString)
        End Try

    End Sub

    Private Sub OnWorkflowMessage(sender As Object, args As wfMessageEventArgs)

        Try
            ' Error messages are ignored here and never reach DoWorkflowMessage.
            If args.MessageID = EnumMessageID.ErrorMessage Then Exit Sub

            If Me.InvokeRequired Then
                Dim d As wfMessageEventDelegate
                d = New wfMessageEventDelegate(AddressOf DoWorkflowMessage)
                ' Invoke blocks the worker until the message has been handled on the UI thread.
                ' Any exception is logged by the Catch below.
                Me.Invoke(d, args)
            Else
                DoWorkflowMessage(args)
            End If

        Catch ex As Exception
            DebugHelper.WriteDebug(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the per-tool, rack and liquid state left by a previous run so the next run starts
    ''' with nothing active.
    ''' </summary>
    Public Sub ResetCommandBase()

        CommandBase.ActiveToolConnectedGroup = Nothing
        CommandBase.ActiveInfo_SubToolClassID = "0000"
        CommandBase.ActiveTool_DeckPos = -100
        CommandBase.LiquidID = ""
        CommandBase.ActiveRack = Nothing
        CommandBase.ToolSerialNo("")
        CommandBase.TaskTool = Nothing
        CommandBase.ActiveTool = Nothing
        CommandBase.ActiveSubToolClass = Nothing
        CommandBase.SubToolType = Nothing
        CommandBase.ResidualVolumeMode = Nothing
        CommandBase.TaskFunction = Nothing
        AntiDripCommands.Instance.AspirateAntiDripVolume = False

    End Sub

    Public Sub ProcessWorkflow(Optional ByVal cycling As Boolean = False, Optional ByVal isInRunMode As Boolean = True)

        WF_RUN_TIME.eStopWatch.m_workflowName = ActiveWorkFlow.Name
        WF_RUN_TIME.eStopWatch.m_isRunMode = isInRunMode

        Dim numOfRacks As Integer = 0
        Dim i As Integer
        For i = 0 To ActiveWorkFlow.WFRacks_List.Count - 1
            ' Counts only racks at positions below 16, e.g. positions 3, 8, 16 and 20 give
            ' numOfRacks = 2.
            If ActiveWorkFlow.WFRacks_List(i).Position < 16 Then
                numOfRacks += 1
            End If
        Next
        WF_RUN_TIME.eStopWatch.m_numOfRacks = numOfRacks

        ' Counts distinct tool class IDs across all tasks, e.g. tasks using A, B, A give 2 tools.
        Dim uniqueToolIDs As New List(Of String)
        Dim j As Integer, k As Integer
        For j = 0 To ActiveWorkFlow.TaskGroups.Count - 1
            For k = 0 To ActiveWorkFlow.TaskGroups(j).Tasks.Count - 1
                If Not uniqueToolIDs.Contains(ActiveWorkFlow.TaskGroups(j).Tasks(k).ToolClassID) Then
                    uniqueToolIDs.Add(ActiveWorkFlow.TaskGroups(j).Tasks(k).ToolClassID)
                End If
            Next
        Next
        WF_RUN_TIME.eStopWatch.m_numOfTools = uniqueToolIDs.Count


        Dim exceptionHandled As Boolean = False

        Global.daltaRa.Header_New.HeaderButtons_Enabled(False, _
                                     but_back_new, but_help_new, , but_settings_new)

        'set up available tools
        SubToolClassList = SysData.UofW.SubToolClasses.GetAll.ToList
        toolCouplingHeight = 23.0
        Graphics_Interpreter.toolList = SysData.UofW.Tools.GetAll.ToList

        Dim theStopWatch As New WF_RUN_TIME.eStopWatch("ProcessWorkflow()-Workflow_Run_2.vb", False)
        theStopWatch.m_extraInfo = 0.0F
        AppGlobals.VortexMixer.cem = Nothing

        Try

            'Check if Demo Mode is on
            If Mode.IsDemo Then
                ' In demo mode the sub-tool is released before the tool.
                DisEngageSubTool()
                DisEngageTool(-1)
            End If

            ' Cleared before the deck scan because it is tested once the scan dialog closes.
            AppGlobals.shakeOutputIncorrect = False

            CommandBase.LoadSettings(False)

            'Reset the Workflow Timer
            ResetTimerDisplay(False)
            If Not IsNothing(ActiveWorkFlow) Then
                Call ActiveWorkFlow.ResetDeckGroups(ActiveWorkFlow.runningRestore)
            Else
                Call ActiveWorkFlow.ResetDeckGroups(False)
            End If
            ResetCommandBase()

            RefreshButtons(EnumRunState.None)

            'Check for BumperError (possibly rasied at end of previous Workflow - during unpark).
            Dim fault As EnumFailureFault = daltaRaSampler.Instance.GetFault(False)
            If fault = EnumFailureFault.Bumper Then
                daltaRaSampler.Instance.ShowBumperErrorMessageWithChoiceToContinue()
            End If

            m_workflowController.State = EnumRunState.Running
            m_workflowController.m_processMode = EnumProcessMode.run

            If Not daltaRaSampler.Instance.IsConnected Then
                If RunCommands.ConnectToDaltara(True, True, False, True, True, True) Then
                    m_workflowController.State = EnumRunState.ErrorState
                    Exit Sub
                End If
            End If

            If Not AppGlobals.validateMoves Then Show_Connect(False)

            If ScanRacksCommands.Instance.FirmwarePollingAvailable() Then     'Deck Level Alert only in bootHex
                ScanRacksCommands.Instance.SetFirmwareRFIDPolling(0, 50)
            End If
            CheckBatteryPowered()

            ' Reset the Pause Flag - required when running from a Tool Connection failure.
            CommandBase.Paused = False

            Call CommandBase.CanPauseHere()

            ' Start Run time clock and initialize flags
            RunTime_Clock(enumTimeClock.Reset)
            Call CommandBase.SetWorkflowException("%%")
            ' Both active group indexes are reset before any task runs.
            ActiveOutGroupIndex = -1
            ActiveAuxGroupIndex = -1
            ActiveWorkFlow.EnableGetTubeHeights = True     ' need to reset all these flags to true at start
            ActiveWorkFlow.EnableRackScan = True
            ActiveWorkFlow.EnableToolScan = True
            ActiveWorkFlow.EnableWorkflowData = True
            pnlStatusDetails.Text = ActiveWorkFlow.Name

            'Init the Task-Buttons.
            Dim TasksTotal As Integer = ActiveWorkFlow.GetTaskCount

            'Load RunTools_data Task Buttons.      Modify only running proc.
            Call LoadTaskButData(False)

            'Update Graphics
            Call LoadToolButData(False)
            Call GetStatus_ON(False, Nothing)
            ' The status flag is cleared after polling is switched off.
            GettingStatus = False

            Dim extInit As Boolean = False

            'reset SimulationMode:
            If daltaRaSampler.Instance.GetVersionNumber(1) = String.Empty Then daltaRaSampler.Instance.IsConnected = False

            WaitDisplay(Me, False, "", "", Nothing, Nothing, Nothing, Nothing, -1)

            'Always force the reading of the calibration data to capture the current deck height.
            Dim calLoaded As CalibLoad = Calibration.Instance.LoadCalibData(True, False, True)
            ' Stop before any axis moves. A comms failure ends in ErrorState with a reconnect
            ' message; any other non-OK result returns to Initial.
            If calLoaded <> CalibLoad.OK Then
                If calLoaded = CalibLoad.CommsError Then
                    AppGlobals.commsFault = vbCrLf & "No Device Connected. Connect an daltaRa Workstation or Dongle." & vbCrLf & _
                    "Once connected, Go to 'Options->Connect to daltaRa' to reconnect."
                    m_workflowController.State = EnumRunState.ErrorState
                Else
                    calLoaded = CalibLoad.FileError
                    m_workflowController.State = EnumRunState.Initial
                End If
                RefreshButtons(EnumRunState.None)
                Exit Sub
            End If

            AccData.AccessoriesScanned = False

            'reset SimulationMode:
            daltaRaSampler.Instance.SetSimulationModeBasedOnDemoMode()

            'play warning sound
            daltaRaSampler.Instance.PlayStartWarning()

            Try

                Dim reloadCalibrationOptionSelected As Boolean
                Dim abort_ As Boolean = False
                theStopWatch.Start()

                ' When DoInit fails, abort_ tells a user cancel (Aborted) apart from an init
                ' failure (ErrorState).
                If DoInit(Nothing, daltaRaSampler.AxisInit.All_Axis, _
                          extInit, True, abort_, _
                          reloadCalibrationOptionSelected) = False Then

                    If abort_ = True Then
                        m_workflowController.CompletionMessage = _
                            "[ABORTED:] User cancelled Bumper/Obstruction clearance message after starting a workflow."
                        m_workflowController.State = EnumRunState.Aborted
                    Else
                        m_workflowController.State = EnumRunState.ErrorState
                    End If
                    ' ForceStopInternal's result is kept in m_extraInfo. Finally passes it as the
                    ' measured time, to be compared against the UNPARK_AND_INIT estimate.
                    theStopWatch.m_extraInfo = theStopWatch.ForceStopInternal
                    Exit Sub
                End If
                theStopWatch.m_extraInfo = theStopWatch.ForceStopInternal

                Call SetInstrumentLogoColor(SamplerData.LEDColors.LightBlue, True, 0)
                daltaRaSampler.Instance.GetPosition(False)

                ' A plain recovery failure only records a workflow exception and the run
                ' continues. Only the firmware-incompatible case stops the run; other results
                ' continue silently.
                Select Case daltaRaSampler.Instance.RecoverBumperAfterAbnormalBumperTrigger
                    Case daltaRaSampler.EnumAbnormalBumperRecoveryStatus.Failed
                        Call CommandBase.SetWorkflowException(String.Format("Abnormal bumper signal has been detected. Please Contact Tech Support."))

                    Case daltaRaSampler.EnumAbnormalBumperRecoveryStatus.FailedBecauseOfIncompatibleFirmwareVersion
                        Call CommandBase.SetWorkflowException(String.Format("Abnormal bumper signal has been detected but could not recover due to incompatible Firmware Version. Please Contact Tech Support."))
                        m_workflowController.State = EnumRunState.ErrorState
                        Exit Sub
                End Select

                'Set the current speeds on the Sampler.
                MoveCommands.Instance.SetSpeeds(Speed.X, Speed.Y, Speed.Z, Speed.F, Speed.G, Speed.R, Speed.P)

                ' Restart zeroes the stopwatch, so the displayed elapsed time counts from after
                ' axis initialisation.
                RunTime_Clock(enumTimeClock.Start)

                ' if start time is scheduled, add wait/pause time to the total run time, estimate remain time
                If WF_RUN_TIME.runTime_ScheduledStartTime <> "" Then
                    ' The scheduled wait is added to the estimate without it, e.g. 1800 s of work
                    ' plus a 600 s wait gives runTime = 2400 s.
                    Dim scheduledStartWaitInSeconds As Double = WF_RUN_TIME.GetSecondsToWaitBeforeStartingWorkflow(WF_RUN_TIME.runTime_ScheduledStartTime)
                    WF_RUN_TIME.runTime = WF_RUN_TIME.runTime_WithoutScheduledWaitTime + scheduledStartWaitInSeconds
                End If
                ' Remaining time starts at the full estimate. The unpark and init estimate is
                ' subtracted after tools are loaded.
                WF_RUN_TIME.remainTime = WF_RUN_TIME.runTime

                ' update state for Change Accessories view -
                '       ChangeAccDataTable has buttons for River Stone shaker and Short Horizontal shaker
                m_workflowController.State = EnumRunState.Started

                'Start a vortex session at the start of the workflow...
                Dim stopped As Boolean = CType(AccessoryBase.AccCommand(Nothing, VortexMixerCommands.START_A_SESSION.ToString, "7505"), Boolean)
                ' A False result from starting the vortex session ends the run in ErrorState
                ' before any deck scan.
                If Not stopped Then
                    m_workflowController.State = EnumRunState.ErrorState
                    Exit Sub
                End If

                ''set the flags for the appropriate scanning required after park

                ''_____ TOOLS DATA CAPTURE REQUIRED? ______
                Dim scanToolsRequired As Boolean = CType(CheckToolScanRequired(), Boolean)


                ''_____ RACKS DATA CAPTURE REQUIRED? ______
                Dim scanRacksRequired As Boolean = True  ' need to always scan it because if we did not run actions, Movedowntohome will have already scanned
                ''''the racks and racksdata will be null and no tubeheights captured

                '' _____ Add the wrapper to capture the data after the scanrack command ______
                CommandBase.ProcessMode = EnumProcessMode.run
                CommandBase.ActiveTool = Nothing
                Dim registrationTypeRequired As RegType
                ' Tools and racks combine into one registration type. Racks stay in the scan
                ' whenever a vortex mixer is registered.
                If scanToolsRequired = True And scanRacksRequired = True Then
                    registrationTypeRequired = RegType.ToolsAndRacks
                Else
                    If scanToolsRequired = True Then
                        registrationTypeRequired = RegType.Tools
                    End If
                    If scanRacksRequired = True Then
                        registrationTypeRequired = RegType.Racks
                    End If

                    'If a Vortex mixer was found, then include Racks in the Deckscan. (In the case that WC does not see any Racks to scan, but a VM is found.)
                    If AppGlobals.VortexMixer.Count() > 0 Then
                        If scanToolsRequired = True Then
                            registrationTypeRequired = RegType.ToolsAndRacks
                        Else
                            registrationTypeRequired = RegType.Racks
                        End If
                        scanRacksRequired = True
                    End If
                End If

                ' Demo mode never scans the deck. Simulated tool data is used when no tool scan is
                ' needed or in demo mode; simulated rack data is used only in demo mode.
                Dim doScan As Boolean = True
                If Mode.IsDemo Then
                    doScan = False
                End If
                If scanToolsRequired = False Or Mode.IsDemo Then
                    AddSimulationToolData()
                End If
                If scanRacksRequired = False Or Mode.IsDemo Then
                    If doScan = False Then AddSimulationRackData()
                End If

                If (scanToolsRequired = True Or scanRacksRequired = True) And doScan = True Then

                    If IsNothing(dscan) Then    'dscan may be set in WF_requires_CV() for the NCalc Case...
                        dscan = New Deck_Scan()
                    End If
                    Msg.dialogMessage = String.Empty
                    ' While the modal deck scan is shown, graphic commands are not routed to this
                    ' form. Every exit path after the dialog must re-add the handler exactly once,
                    ' or graphics stop updating or get drawn twice.
                    RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

                    Try
                        dscan.Loadform(Me, registrationTypeRequired, ActiveWorkFlow, Deck_Scan.Checking.Workflow, True, Nothing, True)

                        dscan.ShowDialog(Me)
                    Catch
                        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                        Throw
                    End Try

                    ' Reloaded because the scan may have registered tools that were not in the
                    ' list taken before it.
                    Graphics_Interpreter.toolList = SysData.UofW.Tools.GetAll.ToList()

                    'Unload the form
                    If dscan.HadRackInterference Then
                        dscan.Dispose()
                        dscan = Nothing

                        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                        m_workflowController.State = EnumRunState.ErrorState
                        Exit Sub
                    Else
                        dscan.Dispose()
                        dscan = Nothing

                        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                        ' These prefixes must match exactly what the scan form writes to
                        ' Msg.dialogMessage. Replace strips the first prefix only, so
                        ' "SCAN.ABORTED:Tool missing" becomes "Cause: Tool missing".
                        If Msg.dialogMessage.StartsWith("SCAN.ABORTED") Then
                            'We clicked the Stop key on ToolScan
                            Dim errorMessage As String = Replace(Msg.dialogMessage, "SCAN.ABORTED:", "Cause: ", 1)
                            CommandBase.IsCancelledMsg = String.Format("{0}{1}", Environment.NewLine, errorMessage)
                            m_workflowController.State = EnumRunState.ErrorState
                            Exit Sub
                        ElseIf Msg.dialogMessage.StartsWith("SCAN.CALIBRATOINVALUES.ABORTED:") Then
                            'We were still uncalibrated after ToolScan
                            Dim errorMessage As String = Replace(Msg.dialogMessage, "SCAN.CALIBRATOINVALUES.ABORTED:", "Cause: ", 1)
                            CommandBase.IsCancelledMsg = String.Format("{0}{1}", Environment.NewLine, errorMessage)
                            m_workflowController.State = EnumRunState.ErrorState
                            Exit Sub
                        ElseIf AppGlobals.shakeOutputIncorrect Then
                            AppGlobals.shakeOutputIncorrect = False
                            Dim errorMessage As String = "Cause: Incorrect vortex mixer task output"
                            CommandBase.IsCancelledMsg = String.Format("{0}{1}", Environment.NewLine, errorMessage)
                            m_workflowController.State = EnumRunState.ErrorState
                            Exit Sub
                        ElseIf Msg.dialogMessage = "STOPPED" Then
                            m_workflowController.State = EnumRunState.ErrorState
                            Exit Sub
                        End If
                        Call CommandBase.CanPauseHere()

                    End If
                End If
                Call CommandBase.CanPauseHere()

                ' load workflow tools and determine best location for tools that were scanned
                DebugHelper.WriteDebugInfo("Loading Tools")

                ' Fault checking is switched off in demo mode, where no hardware responds.
                wrb.Load_WFTools(False, True)
                If Mode.IsDemo Then
                    daltaRaSampler.Instance.FaultChecking(False)
                Else
                    daltaRaSampler.Instance.FaultChecking(True)
                End If

                ' take the time it takes to do the Scanning of deck, 
                '       figuring out process to be used and 
                '       unpark from the total time Scheduled-Start-Time-Delay is waiting for
                ' adds unpark/init tasks speed, move z to safe, move to home
                WF_RUN_TIME.remainTime -= WF_RUN_TIME.GetUnparkAndInitTime()

            Catch stopEx As StoppedException
                m_workflowController.CompletionMessage = stopEx.Message
                ' A stop during start-up locks the system before the run is marked Aborted.
                LockCommands.Instance.LockSystem()
                m_workflowController.State = EnumRunState.Aborted
                exceptionHandled = True

            Catch samplerEx As SamplerException
                m_workflowController.CompletionMessage = samplerEx.Message
                m_workflowController.State = EnumRunState.SystemFault
                exceptionHandled = True

            Catch ex As Exception
                m_workflowController.CompletionMessage = ex.Message
                m_workflowController.State = EnumRunState.SystemFault
                exceptionHandled = True
                DispMsg("The execution was stopped due to the following system fault:" & vbCrLf _
                    & ex.Message, "OK", Nothing)
            End Try

            If exceptionHandled Then Exit Sub

            Try
                ' MultiThreadMode must be set before the run thread starts, so OnGraphicCommand
                ' marshals graphic events onto the UI thread with BeginInvoke instead of drawing
                ' on the caller's thread.
                Status.MultiThreadMode = True
                DebugHelper.WriteDebugInfo("Start Workflow Run Thread")
                m_workflowController.Start(EnumProcessMode.run)

            Catch SamEx As SamplerException
                m_workflowController.State = EnumRunState.ErrorState
                exceptionHandled = True
                DispMsg("The execution was stopped due to the following system fault:" & vbCrLf _
                    & SamEx.Message, "OK", Nothing)
                Exit Sub

            Catch ioex As IO.IOException
                m_workflowController.State = EnumRunState.SystemFault
                exceptionHandled = True
                DispMsg("The execution was stopped due to the following system fault:" & vbCrLf _
                    & ioex.Message, "OK", Nothing)
                Exit Sub

            Catch stoppedEx As StoppedException
                m_workflowController.CompletionMessage = stoppedEx.Message
                m_workflowController.State = EnumRunState.Aborted
                exceptionHandled = True
                Exit Sub

            Catch ex As Exception
                m_workflowController.State = EnumRunState.SystemFault
                exceptionHandled = True
                DispMsg("The execution was stopped due to the following system fault:" & vbCrLf _
                    & ex.Message, "OK", Nothing)
                Exit Sub
            End Try

        Catch ex As Exception
            exceptionHandled = True
            m_workflowController.CompletionMessage = ex.Message
            m_workflowController.State = EnumRunState.SystemFault
            DispMsg("The execution was stopped due to the following system fault:" & vbCrLf _
                & ex.Message, "OK", Nothing)
        Finally
            ' Finally also runs on every Exit Sub above, so the init stopwatch is always stopped
            ' and the command log always written, whatever the outcome.
            If Not IsNothing(theStopWatch) Then
                theStopWatch.Stop(theStopWatch.Make_RealVsEstimate_ComparisonString( _
                                "ProcessWorkflow() in Workflow_Run_2.cs INIT", _
                                WF_RUN_TIME.UNPARK_AND_INIT, CDbl(theStopWatch.m_extraInfo)), 0.0)
            End If
            CommandBase.CommandLogsService.WriteToCommandLogsCSVFile(False)
        End Try
    End Sub

    ''' <summary>
    ''' No return type is declared, so the caller casts the Object result. Returns True at the first
    ''' task with a tool type other than none; a workflow with no tasks gives False.
    ''' </summary>
    Private Function CheckToolScanRequired()
        'Scans the Workflow Tasks to determine if a ToolScan is needed
        Dim nTgrp As Integer
        Dim nTask As Integer

        For nTgrp = 0 To ActiveWorkFlow.TaskGroups.Count - 1
            For nTask = 0 To ActiveWorkFlow.TaskGroups(nTgrp).Tasks.Count - 1

                If ActiveWorkFlow.TaskGroups(nTgrp).Tasks(nTask).ToolType <> ToolData.EnumToolType.none Then
                    Return True
                End If

            Next
        Next
        Return False
    End Function
    Sub AddSimulationToolData()
        ' This is equivalent to reading the barcode from the gripper's barcode hole, which the Mh software does
        CommandBase.Description("Scan the deck for installed tools.")
        Dim gripperRequired As Boolean = RunCommands.BarcodeGripperRequired(ActiveWorkFlow)
        Dim gripperTool As DbTool = Nothing
        ' The gripper tool is passed only when the workflow needs the barcode gripper; otherwise
        ' Nothing is passed.
        If gripperRequired Then
            gripperTool = RunCommands.GetBarcodeGripperTool(ActiveWorkFlow)
        End If
        Workflow.ToolsDataModel.Instance.AddSimulationTools(ActiveWorkFlow, gripperTool)
    End Sub

    Sub ResetGroups()
        For Each deckGroup As wfDeckGroup In ActiveWorkFlow.DeckGroups
            ' Empty deck group slots are skipped.
            If Not IsNothing(deckGroup) Then SetDeckObjInfo(deckGroup, Nothing)
        Next
    End Sub
#Region "Run Time"

    Public Sub RunTime_Clock(status As enumTimeClock)
        ' The 1 s tick interval is reapplied on every call.
        RunTime.Interval = 1000  '1 second
        Try

            Select Case status

                Case enumTimeClock.noComms

                    ' Only noComms, Reset and Start tolerate a missing stopwatch. Halt, Pause and
                    ' Unpause assume Reset or Start has created it; otherwise the empty Catch
                    ' swallows the exception and the rest of that case does not run.
                    If Not IsNothing(TimeStopwatch) Then TimeStopwatch.Stop()
                    RunTime.Enabled = False
                    Paused = True

                Case enumTimeClock.Reset

                    ' Reset zeroes the stopwatch without starting it and leaves Paused unchanged.
                    RunTime.Enabled = True
                    LEDFlashTimer.Interval = 1000
                    If IsNothing(TimeStopwatch) Then TimeStopwatch = New Stopwatch
                    TimeStopwatch.Reset()

                Case enumTimeClock.Start

                    RunTime.Enabled = True
                    Paused = False
                    LEDFlashTimer.Interval = 1000
                    If IsNothing(TimeStopwatch) Then TimeStopwatch = New Stopwatch
                    TimeStopwatch.Restart()

                Case enumTimeClock.Halt

                    TimeStopwatch.Stop()
                    RunTime.Enabled = False
                    Paused = True

                Case enumTimeClock.Pause

                    TimeStopwatch.Stop()
                    Paused = True

                Case enumTimeClock.Unpause

                    TimeStopwatch.Start()
                    Paused = False

            End Select

        Catch ex As Exception

        End Try
    End Sub

#End Region

    Public Sub ExternalAbort()

        ' Does nothing until a workflow controller has been assigned.
        If IsNothing(m_workflowController) Then Return
        m_workflowController.State = EnumRunState.ErrorState
        RefreshButtons(EnumRunState.None)

    End Sub
    Public Sub NoComms(Optional ByVal msg As String = "", Optional ByVal ex As Exception = Nothing)

        GetStatus_ON(False, Nothing)
        If Not IsNothing(ex) Then
            DebugHelper.WriteDebug("IO Error at " & ex.StackTrace)
        Else
            DebugHelper.WriteDebug("IO Error")
        End If

        ' Without a controller, the fault is recorded only in Comm_Status.
        If Not IsNothing(m_workflowController) Then
            m_workflowController.State = EnumRunState.NoComms
            RefreshButtons(EnumRunState.None)
        Else
            Comm_Status = enumStatus.NoComms
        End If
        ' An empty message is replaced, so a dialog is always shown.
        If msg = "" Then
            msg = "A Communications Error occured"
        End If

        If msg <> "" Then DispMsg(msg, "Ok", Nothing)

    End Sub
End Class
