Imports daltaRa.Common
Imports daltaRa.Sampler
Imports daltaRa.Database
Imports TelroLix.Logging.Interface

Partial Public Class Workflow_Run_2
    Inherits System.Windows.Forms.Form
    Implements Interfaces_C.iDS
    Implements Interfaces_VB.iFormDisplay_New
    Implements Interfaces_C.iShowConnect

#Region "Private Variables"

#End Region

    Private Sub RunTime_Tick(sender As Object, e As EventArgs) Handles RunTime.Tick
        Try
            If Declarations.opMode = Declarations.Op_Mode.WorkFlow Then
                ' The clock only advances in these states. In any other state the panels keep
                ' their last values.
                If m_workflowController.State = EnumRunState.Starting Or m_workflowController.State = EnumRunState.Running Or m_workflowController.State = EnumRunState.Resuming Then
                    ' While the workflow waits for the user, the stopwatch stops and the tick
                    ' returns before the countdowns, so waiting time is neither shown as elapsed
                    ' nor taken from the remaining time.
                    If AppGlobals.pauseWorkflowAndWaitForUserResponse Then
                        If TimeStopwatch.IsRunning Then TimeStopwatch.Stop()
                        Return
                    End If
                    If Not TimeStopwatch.IsRunning Then TimeStopwatch.Start()
                    ' Unpark and init time is treated as seconds and turned into ticks at
                    ' 10,000,000 per 100 ns tick, so 12.5 s becomes 125,000,000 ticks. That time
                    ' is then added to the stopwatch.
                    Dim elapsed As TimeSpan = New TimeSpan(CLng(WF_RUN_TIME.GetUnparkAndInitTime() * 10000000)) + TimeStopwatch.Elapsed
                    ' Only the Hours, Minutes and Seconds parts are shown, so a run of 25 hours
                    ' reads 01:00:00.
                    pnl_ElapsedTime.AuxText = String.Format("{0:00}:{1:00}:{2:00}", elapsed.Hours, elapsed.Minutes, elapsed.Seconds)
                    remainingSeconds -= 1
                    WF_RUN_TIME.remainTime -= 1
                    ' The remaining-time counter can go below zero, but the display stops at
                    ' 00:00:00.
                    If WF_RUN_TIME.remainTime < 0 Then
                        pnl_RemainTime.AuxText = SecToTimeStr(0)
                    Else
                        pnl_RemainTime.AuxText = SecToTimeStr(CInt(WF_RUN_TIME.remainTime))
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure turns the timer off, so the error is not repeated every second and the
            ' clocks stop updating.
            RunTime.Enabled = False
        End Try
    End Sub

    Public Sub AddHandlers(rackindex As Integer, tubeindex As Integer) Implements Interfaces_C.iDS.AddHandlers
    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

    Public Sub Show_ConnectMsg(msg As String, Optional TimerTime As Integer = 5000) Implements Interfaces_C.iShowConnect.Show_ConnectMsg
        RunCommands.ShowCommsMsg(msg, TimerTime)
    End Sub

    Public Sub Show_Connect(reconnect As Boolean) Implements Interfaces_C.iShowConnect.Show_Connect
        Dim portNumber As Integer = daltaRaSampler.Instance.ConnectedPortNumber
        If portNumber = -1 Then
            If Not reconnect Then
                Dim msg As String = "Could not communicate with the daltaRa Workstation"
                msg &= vbCrLf & vbCrLf & "Try turning the daltaRa off and on to reset the communications"
                NoComms(msg, Nothing)
                pnlStatusDetails.Text = "        Press 'COMMS' button to establish communications with the daltaRa System ----->"
            End If
        ElseIf portNumber = 0 Then
            If Not reconnect Then
                ' When the port number is 0, the run is flagged to abort, the port is closed and
                ' the state becomes NoComms.
                abortRun = True
                RunCommands.GetStatus_ON(False, Nothing)
                daltaRaSampler.Instance.SerialPortClose()
                DeckTarget.Showtarget(False)
                Comm_Status = enumStatus.NoComms
            End If
        ElseIf portNumber > 0 Then
            Try
                If daltaRaSampler.Instance.SerialPort IsNot Nothing AndAlso daltaRaSampler.Instance.SerialPort.IsOpen Then
                    If Not reconnect Then
                        DeckTarget.Showtarget(True)
                        If Not (m_workflowController.State = EnumRunState.Completed) Then
                            pnlStatusDetails.Text = "Ready to start"
                            If Declarations.ActiveWorkFlow.CreatedBy <> "System" Then
                                pnlStatusDetails.Text = String.Format("Press Start to run the '{0}' sample preparation workflow.", m_workflowName)
                            Else
                                pnlStatusDetails.Text = String.Format("Press Start to run '{0}'", m_workflowName)
                            End If
                        End If
                    End If
                End If
                If Not reconnect Then
                    RunCommands.graphicFootOffset = 0
                    daltaRaSampler.Instance.GetPosition(True)
                    ' Val reads the leading number in the panel text and gives 0 if there is none.
                    Dim posX As Integer = CInt(Val(Pos(0).AuxText))
                    Dim posY As Integer = CInt(Val(Pos(1).AuxText))
                    DeckTarget.Move_Topview(posX, posY, True)
                End If
                ' This runs for every positive port number, including reconnects and ports that
                ' are not open. Errors are swallowed.
                ResetControls_WF(False)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub PowerTimer_Tick(sender As Object, e As EventArgs) Handles PowerTimer.Tick
    End Sub

    Private Sub MsgTimer_Tick(sender As Object, e As EventArgs) Handles MsgTimer.Tick
        ' The late-bound textOwner must expose ForeColor, or AuxForeColor when mFlashAuxText is
        ' set.
        Dim pillColor As Color
        If Not mFlashAuxText Then
            ' A colour other than mcolor_1 sends the text back to mcolor_1. Each tick therefore
            ' alternates the two colours and pairs them with the dark or run pill colour.
            If CType(textOwner.ForeColor, Color) = mcolor_1 Then
                textOwner.ForeColor = mcolor_2
                pillColor = Color.FromArgb(5, 5, 5)
            Else
                textOwner.ForeColor = mcolor_1
                pillColor = RunCommands.m_color
            End If
        Else
            If CType(textOwner.AuxForeColor, Color) = mcolor_1 Then
                textOwner.AuxForeColor = mcolor_2
                pillColor = Color.FromArgb(5, 5, 5)
            Else
                textOwner.AuxForeColor = mcolor_1
                pillColor = RunCommands.m_color
            End If
        End If
        DrawLogo(pillColor)
    End Sub

    ''' <summary>
    ''' Shows the status pill in pillColor, and disposes the pill it replaces.
    ''' </summary>
    Friend Sub DrawLogo(ByVal pillColor As Color)
        Dim oldImage As Image = logoHolder.BackgroundImage
        logoHolder.BackgroundImage = Nothing
        logoHolder.BackgroundImage = Images.ChangeImageColor(Images.SetBitmap(My.Resources.daltaRa_Status_Pill, 1, 1), 20, 20, pillColor)
        If oldImage IsNot Nothing Then oldImage.Dispose()
    End Sub

    Public Sub Show_Locked(status As Boolean) Implements Interfaces_C.iShowConnect.Show_Locked
    End Sub

    Private Enum enumStatus As Integer
        Current = 0
        NoComms = 1
        Comms = 2
        Running = 3
        Paused = 4
        Ended = 5
    End Enum

#Region "CLASS enumTimeClock"
    Public Enum enumTimeClock As Integer
        noComms = 0
        Reset = 1
        Unpause = 2
        Halt = 3
        Pause = 4
        Start = 5
    End Enum
#End Region '"CLASS enumTimeClock"

    Public Enum runType As Integer
        Normal = 0
        FromEditor = 1
        Restored = 2
        FullCalib = 3
    End Enum

End Class
