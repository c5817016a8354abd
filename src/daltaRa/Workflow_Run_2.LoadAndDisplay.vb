Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Common
Imports daltaRa.Common.Mode
Imports daltaRa.Common.AppGlobals
Imports daltaRa.Common.Status
Imports System.Threading
Imports daltaRa.Common.Processes
Imports Interfaces_VB
Imports Vars = daltaRa.Common.CommonVars
Imports System.Reflection
Imports System.ComponentModel
Imports System.Timers
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Common.WF_RUN_TIME
Imports System.Math
Imports daltaRa.Common.Debug
Imports System.IO
Imports daltaRa.Common.Settings
Imports daltaRa.Common.SamplerData
Imports System.Threading.Thread
Imports daltaRa.Commands

Partial Public Class Workflow_Run_2
    Inherits System.Windows.Forms.Form
    Implements iDS, iFormDisplay_New, iShowConnect

    ' New kit Collection and List to get rack info for setup

#Region " Public Methods "
    Public Sub EngageSubTool(subToolClassIndex As String) 'MUST BE INDEXED
        Try
            Dim subToolClass As DbSubToolClass = Nothing
            Dim i As Short = 0
            Dim ex As Exception = Nothing
            Dim _FileInfo As FileInfo

            Do
                Try
                    ' Try the lookup up to five times, 5 ms apart. After the fifth failure the
                    ' last exception is rethrown, and the outer Catch swallows it. If no class
                    ' matches, Find returns Nothing, the next line throws, and the panels and
                    ' ActiveSubToolIndex stay as they were.
                    subToolClass = SubToolClassList.Find(Function(O) O.SubToolClassID = subToolClassIndex)
                    Exit Do
                Catch ex
                    i += 1
                    Sleep(5)
                End Try
                If i > 4 Then Throw ex
            Loop

            ' The sub-tool height is its body plus its needle, scaled by ds. The drive then grows
            ' to hold it: ds(275) plus both tool heights plus 20 pixels.
            pnlActiveSubTool.Height = ds(subToolClass.Length + subToolClass.NeedleLength)
            pnlActiveSubTool.Top = pnlActiveTool.Top + pnlActiveTool.Height
            pnlpDrive.Height = ds(275) + pnlActiveTool.Height + pnlActiveSubTool.Height + 20
            _FileInfo = New FileInfo(Path.Combine(daltaRaSpecialFolders.SubToolImagesFolder, subToolClass.Icon))

            If _FileInfo.Exists = True Then
                pnlActiveSubTool.BackgroundImage = SetImage(GetSubToolImage(subToolClass.Icon), 1, 1)
            End If

            pnlActiveSubTool.Visible = True 'Set visible after set image to avoid rasterized waveform
            ' This is reached only when every step above succeeded, so the index is never set for
            ' a sub-tool that failed to draw.
            ActiveSubToolIndex = subToolClassIndex
        Catch ex As Exception
        End Try
    End Sub

   ''' <summary>
   ''' There is no range check here. An index outside GraphicTopViewRunObj throws to the caller.
   ''' </summary>
   Public Sub NotFoundTube(rackIndex As Integer, tubeIndex As Integer)
      '>>3.1.143: NotFound color change
      GraphicTopViewRunObj(rackIndex)(tubeIndex).ColorFillSolid = Color.Black
      GraphicTopViewRunObj(rackIndex)(tubeIndex).Text = "x"
   End Sub
   Public Sub HighLightTube(rackIndex As Integer, tubeIndex As Integer, groupNo As Integer, status As enum_TubeStatus)
      Dim dimColor As Color = New Color
      Dim fillColor As Color = New Color
      Dim borderWidth As Integer = 1
      Dim doBorder As Boolean = True
      Dim b0 As String = ""
      Dim b1 As String = ""

      ' Only racks 0 to 15 are drawn. A rack index of -1 means the tool is missing, and the call
      ' is ignored.
      If rackIndex = -1 Or rackIndex > 15 Then Exit Sub ' missing tool error
      Try
         If Not IsNothing(GraphicTopViewRunObj(rackIndex)(tubeIndex)) Then
            ' Any exception below is swallowed. The tube may then be partly restyled and Update is
            ' skipped.
            With GraphicTopViewRunObj(rackIndex)(tubeIndex)
               Select Case status
               Case enum_TubeStatus.Unknown
                  .Visible = True
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                  fillColor = GroupColors.GetGroupColor(groupNo)
                  .BorderFillBlend = New DaltaraControlClass({fillColor, fillColor}, New Single() {0, 1})
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                  .BorderWidth = 1
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                  .ColorFillSolid = GroupColors.DimTheColor(GroupColors.GetGroupColor(groupNo), 50)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                  .CenterDotDiameter = 0
                  .Text = ""
                  .Tag = "unkown"
               Case enum_TubeStatus.Suspected
                  .Visible = True
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                  fillColor = GroupColors.GetGroupColor(groupNo)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                  .BorderFillBlend = New DaltaraControlClass({fillColor, fillColor}, New Single() {0, 1})
                  .BorderWidth = 1
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                  .ColorFillSolid = GroupColors.DimTheColor(GroupColors.GetGroupColor(groupNo), 50)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                  ' The centre dot is 30% of the tube width. For example, a 20-pixel tube gets a
                  ' 6-pixel dot in the full group colour.
                  .CenterDotDiameter = .Width * 0.3
                  .CenterDotColor = fillColor
                  .BorderWidth = 1
                  .Text = ""
                  .Tag = "found"
               Case enum_TubeStatus.Present
                  .Visible = True
                  .CenterDotDiameter = 0
                  .ColorFillSolid = Color.Black
                  .Text = "-"
                  .Font = eFont.Font("Arial Narrow", FontSize_ToFit(
                                     GraphicTopViewRunObj(rackIndex)(tubeIndex), _
                                     .TextMargin, .Text, 4, 30, -1, -1), FontStyle.Regular)
                  .BorderWidth = 1
                  .Tag = "found"
               Case enum_TubeStatus.Absent
                  ' An absent tube is hidden rather than recoloured.
                  .Visible = False
                  .CenterDotDiameter = 0
                  .Tag = "missing"
                  .Text = ""
               Case enum_TubeStatus.NotAccessed
                  .Visible = True
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                  fillColor = GroupColors.GetGroupColor(groupNo)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                  .BorderFillBlend = New DaltaraControlClass({fillColor, fillColor}, New Single() {0, 1})
                  .BorderWidth = 1
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                  .ColorFillSolid = GroupColors.DimTheColor(GroupColors.GetGroupColor(groupNo), 50)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                  .CenterDotDiameter = 0
                  .Text = "*"
                  .Font = eFont.Font("Arial Narrow", FontSize_ToFit(
                                         GraphicTopViewRunObj(rackIndex)(tubeIndex), _
                                         .TextMargin, .Text, 4, 30, -1, -1), FontStyle.Regular)
                  .Tag = "suspect"
               Case enum_TubeStatus.UsedUp
                  .Visible = True
                  fillColor = Color.Black
                  .BorderFillBlend = New DaltaraControlClass({fillColor, fillColor}, New Single() {0, 1})
                  .BorderWidth = 1
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                  .ColorFillSolid = GroupColors.GetGroupColor(groupNo)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
                  .Tag = "Used"
                  .CenterDotDiameter = 0
                  .Text = ""
               End Select
               .Update()
            End With

         End If

      Catch

      End Try


   End Sub

   Public Sub LoadForm(selectedWorkflow As Workflow.wfWorkflow, Optional selectedRunType As runType = runType.Normal)
      Try
         GlobalForms.wf_Run = Me

         AddHandler BaseForm.BatteryMeter_new.BatteryPowered, AddressOf Me.TabletIsBatteryPowered
         AddHandler BaseForm.BatteryMeter_new.BatteryPowerWarning, AddressOf Me.TabletPowerWarning
         RunDeckScaling = GlobalForms.wrb.RunDeckScaling

         ' This value replaces the one just read from wrb, so the scaling in effect comes from
         ' SysTools.
         RunDeckScaling = CSng(SysTools.RunDeckScaling)
         ActiveWorkFlow = selectedWorkflow
         m_workflowName = ActiveWorkFlow.Name
         MyOwner = Me.Owner
         fromEditor = (selectedRunType = runType.FromEditor)

         ' A restored run keeps its saved task group and task. Only a fresh run starts again at
         ' the first task.
         If Not ActiveWorkFlow.runningRestore Then
            ActiveWorkFlow.activeTaskgroup = 0
            ActiveWorkFlow.activeTask = 0
            ActiveWorkFlow.runningRestore = False
         End If

         opMode = Op_Mode.WorkFlow
         Sampler.Calibration.Instance.ApplyCalibration = True
         RunCommands.Initialise(Me)

         AddHandler wfMessageRouter.Messages, AddressOf OnWorkflowMessage
         AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

         ' Notes on DoubleBuffer... 
         '   a DoubleBuffer was to remove the flicker from waveform, but it 
         '   makes the execution slower. The waveform problem may need 
         '   to be changed from FillRectangle to rasterized
         SetStyle(ControlStyles.DoubleBuffer, True)
         SetStyle(ControlStyles.AllPaintingInWmPaint, True)
         SetStyle(ControlStyles.UserPaint, True)
         SetStyle(ControlStyles.SupportsTransparentBackColor, True)

         Me.Visible = False
         SetSize_New(Me, True, True, True, True)
         Me.Visible = False
         BackColor = Skin.FormTransparencyKey
         ' Any area painted in the skin's transparency key colour shows through the form.
         TransparencyKey = BackColor

         If selectedRunType = runType.Normal OrElse selectedRunType = runType.FromEditor Then
            DrawHeader_New($"Run Workflow//{m_workflowName}")
         ElseIf selectedRunType = runType.Restored Then
            DrawHeader_New($"Run Restored Workflow//{m_workflowName}")
         End If

         Status.MultiThreadMode = False
         CommandBase.ProcessMode = EnumProcessMode.Normal
         GroupColors.LoadColors()
         startPos = 90 'deck start position 
         toolSpacing = 40 'spacing between the Racks 

         Me.BringToFront()
         DrawPageFooter(True)
         DrawSampler()
         DrawDataDisp_Vertical(Me)
         DrawControlPanelHolder()
         DrawDeck()
         DrawRunControlPanel_2()
         Editor.SetToolInheritanceInfo(selectedWorkflow)
         Workflow.wfValidator.Instance.AdjustGroupQty(selectedWorkflow)
         If selectedWorkflow.CreatedBy <> "System" Then
            pnlStatusDetails.Text = $"Press Start to run the '{m_workflowName}' sample preparation workflow."
         Else
            pnlStatusDetails.Text = $"Press Start to run '{m_workflowName}'"
         End If

         ' get the relationship of position for pending message
         Dim temp_pending_Pos As Integer = BaseDeckForm.PnlDeck.Left + BaseDeckForm.PnlDeckBase.Left + BaseDeckForm.PnlDeckBase.Width + sn(7)

         XCHANGE_Timer = New System.Windows.Forms.Timer
         ' 10 000 ms is 10 seconds. The timer is only created here and is not started.
         XCHANGE_Timer.Interval = 10000
         AddHandler XCHANGE_Timer.Tick, AddressOf XCHANGE_Timer_Tick

         ' StatusTimer is not created here. It must already be assigned, or AddHandler throws and
         ' the Catch skips the rest of LoadForm.
         AddHandler StatusTimer.Tick, AddressOf RunCommands.StatusTimer_Tick
         RunDisplay_Style = RunDisp_Style.Horizontal

         gRun.DeckInitialised = True

         Dim fault As Sampler.EnumFailureFault = Sampler.daltaRaSampler.Instance.GetFault(False)

         If fault = Sampler.EnumFailureFault.ErrorBumperLimitSwitch Then
            Sampler.daltaRaSampler.Instance.ShowBumperErrorMessageWithChoiceToContinue()
         End If
         DisplayLogo()
         DrawWarningMsg()
         DrawBatteryDisplay()

         ' Must follow DrawRunControlPanel_2, because the button is parented to
         ' pnlRunControlFrame.
         MakeExportSampleTableButton()

         ' If the workflow contains a scheduler task then update the remaining time.
         UpdateRemainingTimeForWorkflowsThatContainSchedulerTask()

         ' The form is left hidden. The caller decides when to show it.
         Me.Visible = False
      Catch ex As Exception
         ' Errors are only logged, and the form may be left partly built.
         PresentationLayer.Debug.DebugHelper.WriteException($"{ex.Message}{Environment.NewLine}{ex.Source}{Environment.NewLine}{ex.StackTrace}")
      End Try
   End Sub

   ''' <summary>
   '''   Update the remaining time if the workflow contains a scheduler task.
   ''' </summary>
   ''' <remarks>
   ''' Only perform this function when the workflow contains a scheduler task (i.e. a task that takes more than 1 second to perform.
   ''' </remarks>
   Private Sub UpdateRemainingTimeForWorkflowsThatContainSchedulerTask()

      Dim index As Integer = TASK_DATA.entries.Count - 1
      Dim workflowContainsSchdulerTask As Boolean = False

      For i = 0 To index
         If TASK_DATA.entries(i).isSheduleTask Then
            workflowContainsSchdulerTask = True
            Exit For
         End If
      Next i

      If workflowContainsSchdulerTask = True Then
         Dim secondsToWaitBeforeWfStarts As Single = Convert.ToSingle(GetSecondsToWaitBeforeStartingWorkflow(runTime_ScheduledStartTime))

         ' Only waits of 64 seconds or more are reduced by 64. For example, 300 s becomes 236 s,
         ' while 50 s stays at 50 s.
         If secondsToWaitBeforeWfStarts >= 64 Then
            secondsToWaitBeforeWfStarts = secondsToWaitBeforeWfStarts - 64
         End If

         runTime_ScheduledWaitTime = secondsToWaitBeforeWfStarts
         ' The remaining time is reset to the whole run time. For example, 600 s without the wait
         ' plus a 236 s wait gives runTime and remainTime of 836 s.
         WF_RUN_TIME.runTime = runTime_WithoutScheduledWaitTime + runTime_ScheduledWaitTime
         remainTime = WF_RUN_TIME.runTime

      End If

   End Sub

   Private Sub MakeExportSampleTableButton()

      exportSampleTableButton = New but_SimpleButton()
      Skin_1.Set_FunctionButton_New(exportSampleTableButton)

      exportSampleTableButton.Parent = pnlRunControlFrame
      exportSampleTableButton.Style = but_SimpleButton.eStyle.Task
      exportSampleTableButton.Size = New Size(40, 20)
      ' The button is created hidden and disabled, so it does nothing until other code shows and
      ' enables it.
      exportSampleTableButton.Visible = False
      exportSampleTableButton.Text = "Export Sample Data"
      exportSampleTableButton.ForeColor = Color.White
      exportSampleTableButton.Font = new Font("Tahoma", Sn(13), FontStyle.Regular)
      ' These bounds replace the Size set above.
      exportSampleTableButton.SetBounds(ds(210), ds(78), ds(270), ds(48))
      exportSampleTableButton.Enabled = False
      exportSampleTableButton.BringToFront()
      AddHandler exportSampleTableButton.Click, AddressOf ExportSampleTableButton_Click
   End Sub

   Friend Sub ExportSampleTableButton_Click(sender As Object, e As EventArgs)

      ' The second argument says whether saved relationship data exists when the export runs.
      Editor_Workflow.ExportCSV(True, SavedRelationships.Instance.HasData)

   End Sub

#End Region

#Region "Form Displayed Components"

   Private Sub DrawHeader_New(ByVal header_Text As String)
      DrawPageHeader_New_3(Me, Header_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, but_SimMode)
      HeaderText(Header_new, header_Text)
   End Sub
   Private Sub SetHeaderText(ByRef workflowName As String)
      ' This sets the header text to workflowName.
      HeaderText(Header_new, workflowName)
   End Sub

   Private Sub DrawControlPanelHolder()
      ' The holder is Shared, so each call replaces the one reference for every instance of this
      ' form.
      ControlPanel_Holder = New pnl_SimplePanel
      With ControlPanel_Holder
         .Parent = Me
         Skin_1.Set_SimplePanel_New(ControlPanel_Holder)
         .Top = Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth
         .Left = Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth
         ' The holder runs from its own top down to the bottom of the run deck frame.
         .Height = GlobalForms.wrb.Deckframe.Top + GlobalForms.wrb.Deckframe.Height - .Top
         ' The frame width less its border on both sides.
         .Width = Skin.Background.FrameSize_Width - (Skin.Background.Frame_BorderWidth * 2)
         .Corners = New CornersProperty(0, 0, Skin.Background.Frame_Corners.UpperLeft, Skin.Background.Frame_Corners.UpperRight)
         .ColorFillSolid = Skin.DarkestGray
         .BringToFront()
      End With
   End Sub

#End Region

   Public Sub SetWorkflowController()

      If Not IsNothing(ActiveWorkFlow) Then
         m_workflowName = ActiveWorkFlow.Name

         If Not IsNothing(m_workflowController) Then m_workflowController = Nothing
         m_workflowController = New Presentation.Views.WorkflowRunViewController(SysData.DataContext)
         ' The handler is attached before Workflow is assigned, so a RunStateChanged raised by
         ' that assignment still reaches OnRunStateChanged.
         AddHandler m_workflowController.RunStateChanged, New EventHandler(Of EventArgs)(AddressOf OnRunStateChanged)
         m_workflowController.Workflow = ActiveWorkFlow

      End If

   End Sub

#Region "Form Data Display"

   Private Sub SetupDisplay()
      If IsDemo = True Then AddSimulationToolData()
      DisplayRacks(False, False)
      RedrawTubegroup(-1)
      If DeckTarget.DrawTarget(Me, DeckFrame, 30) = False Then
         FrmDialog.DisplayMessage("An error occured opening this form please try running the selected workflow again", "OK", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
         Me.Close()
         Me.Dispose()
         Exit Sub
      End If
      GlobalForms.wrb.Load_WFTools(True, False)
      SetWorkflowController()
      ' Keep the scaling in use after setup so that Reload can restore it.
      m_DeckScaling = DeckScaleFactor
      m_RunDeckScaling = RunDeckScaling

   End Sub

   Public Sub Reload()
      ' Depends on SetupDisplay having run first, which stores these values and creates
      ' m_workflowController.
      DeckScaleFactor = m_DeckScaling
      RunDeckScaling = m_RunDeckScaling
      Try
         WaitDisplay(Me, True, "Reloading Workflow", "...", New Point, New Size, Nothing, Nothing, -1)
      Catch
      End Try
      m_workflowName = ActiveWorkFlow.Name
      m_workflowController.Workflow = ActiveWorkFlow

      If IsDemo = True Then AddSimulationToolData()
      RunCommands.AddSimulationRackData()


      If Not ActiveWorkFlow.LoadWFRackData Then

         DispMsg(Return_WF_ErrorMsg(m_workflowName, ActiveWorkFlow.LoadError), "OK", Me)
         Me.Hide()
         Me.Close()
         WaitDisplay(Me, False, "", "", New Point, New Size, Nothing, Nothing, -1)
         Exit Sub
      End If
      SetHeaderText($"Run Workflow//{m_workflowName}")
      DisplayRacks(False, True)
      GlobalForms.wrb.Load_WFTools(False, False)

      WaitDisplay(Me, False, "", "", New Point, New Size, Nothing, Nothing, -1)

   End Sub

   Public Sub ShowPause(paused As Boolean, Optional asWait As Boolean = False)
      ' The state is written only when it differs, so repeated calls raise no extra state change.
      If Not paused And Not m_workflowController.State = EnumRunState.Running Then
         m_workflowController.State = EnumRunState.Running
      ElseIf paused And Not m_workflowController.State = EnumRunState.Paused Then
         m_workflowController.State = EnumRunState.Paused
      End If
   End Sub

   Public Sub ShowPauseWait(paused As Boolean)
      m_workflowController.State = EnumRunState.WaitingForStartSync
   End Sub

   Public Sub ShowTools()
      GlobalForms.wrb.DimTools(False, -1, -1)
   End Sub

   Public Sub HideTools()
      GlobalForms.wrb.DimTools(True, -1, -1)
   End Sub

   Public Sub ContinueWorkflow()
      m_workflowController.Continue()
   End Sub

   Public Sub DrawBatteryDisplay()
      pnlBatteryPower = New pnl_SimplePanel
      With pnlBatteryPower
         .Parent = Me
         Skin_1.Set_SimplePanel_New(pnlBatteryPower)
         .Style = pnl_SimplePanel.eStyle.Vars
         .BorderWidth = sn(1)
         .AuxSpacePercent = 30
         .Width = sn(150)
         .Height = sn(20)
         .Left = sn(5)
         .Top = sn(5)
         .ForeColor = Color.Black
         .AuxFont = .Font
         .AuxForeColor = .ForeColor
         .Visible = False
         .BringToFront()
         .Text = "Battery (VDC)"
         .AuxText = "24.21"
      End With
   End Sub

   Private Sub DrawSampler()
      ' With graphics off, none of the panels below are created. pnlTimer, pnlRemTime, pnlXCHANGE
      ' and the wash station then stay Nothing.
      If Not CommonSettings.ShowGraphics Then Return

      RunCommands.DrawSimpleSampler()

      pnlTimer = New pnl_SimplePanel
      With pnlTimer
         .Parent = GlobalForms.wr.ZAxis
         Skin_1.Set_SimplePanel_New(pnlTimer)
         .Style = pnl_SimplePanel.eStyle.Task
         .AuxSpacePercent = 0
         .Left = sn(1)
         ' Top is worked out from the height the skin set, before the height is rescaled below.
         .Top = pnlToolBarrel.Top - .Height - sn(10)
         .BorderShow = False
         .BorderWidth = sn(0)
         .Visible = False
         .BackgroundImage = SetBitmap(My.Resources.PauseIcon, 1, 1)
         .BackgroundImageLayout = ImageLayout.Zoom
         .Width = sn(13)
         ' The height is scaled by the icon's height-to-width ratio. For example, a height of 13
         ' with a 32 x 48 icon becomes 19.5, which is rounded when stored.
         .Height *= My.Resources.PauseIcon.Height / My.Resources.PauseIcon.Width
         .BringToFront()
         .Refresh()
      End With

      pnlRemTime = New pnl_SimplePanel
      With pnlRemTime
         .Parent = ZAxis

         Skin_1.Set_SimplePanel_New(pnlRemTime)
         .Style = pnl_SimplePanel.eStyle.Task
         .AuxSpacePercent = 60
         .TextAlign = ContentAlignment.MiddleCenter
         .Font = eFont.Font("Arial", sn(5), FontStyle.Regular)
         .ForeColor = Color.Black
         .AuxTextAlign = ContentAlignment.MiddleCenter
         .AuxFont = eFont.Font("Arial Narrow", sn(10.0), FontStyle.Bold)
         .AuxForeColor = Color.Black
         .Text = "sec"
         .AuxText = ""
         ' Sits 1 unit right of the timer icon and fills the rest of the Z axis, less a 1-unit
         ' margin.
         .Left = pnlTimer.Left + pnlTimer.Width + sn(1)
         .Width = ZAxis.Width - .Left - sn(1)
         .Height = sn(22)
         .Top = GlobalForms.wr.pnlTimer.Top - sn(1)
         .BorderShow = False
         .BorderWidth = sn(0)
         .Visible = False
         .BringToFront()
      End With


      Dim deckCaddy As pnl_SimplePanel
      Dim deckStripe As pnl_SimplePanel

      deckCaddy = New pnl_SimplePanel
      With deckCaddy
         .Parent = pnlpDrive
         Skin_1.Set_SimplePanel_New(deckCaddy)
         .Height = sd(35)
         .Width = pDrive.Width
         .Left = pDrive.Left
         .Top = pDrive.Top + pDrive.Height
         .ColorFillSolid = Skin.DeckGraphics.Deck_WhiteSatin
         .BringToFront()
      End With

      deckStripe = New pnl_SimplePanel
      With deckStripe
         .Parent = deckCaddy
         Skin_1.Set_SimplePanel_New(deckStripe)
         .Height = sd(8)
         .Width = pDrive.Width
         .Top = deckCaddy.Height - .Height - sd(8)
         .Left = 0
         .ColorFillSolid = Skin.DeckGraphics.Deck_Stripe
      End With

      pnlXCHANGE = New pnl_SimplePanel
      With pnlXCHANGE
         .Parent = pDrive
         Skin_1.Set_SimplePanel_New(pnlXCHANGE)
         .Height = sd(7)
         .Width = sd(20)
         .Top = pDrive.Height - .Height - sd(1)
         ' Centred horizontally on the drive, and 1 unit above its bottom edge.
         .Left = (pDrive.Width / 2) - (.Width / 2)
      End With

      GlobalForms.wr.FrontViewWashStation = New pnl_SimplePanel
      With FrontViewWashStation
         .Parent = BaseDeckForm.PnlDeck

         Skin_1.Set_SimplePanel_New(FrontViewWashStation)
         .Width = rds(40)
         ' Wash_X places the station's centre. Half the width is subtracted so the image centres
         ' on that point.
         .Left = CInt(BaseDeckForm.PnlDeckBase.Left + rds(220) + rds(SysData.UofW.Settings.GetSingle("Wash_X").SingleValue) - (.Width / 2))
         .Height = rds(SysData.UofW.Settings.GetSingle("Wash_Height").SingleValue)
         ' The station stands directly on top of the deck base.
         .Top = BaseDeckForm.PnlDeckBase.Top - .Height
         .BorderShow = False
         .BorderWidth = 0
         .Visible = True
         .Corners.All = sn(0)
         .BringToFront()

         Dim p As String = daltaRaSpecialFolders.ImagesFolder & "\WashStation.png"

         .BackgroundImage = GetImage(p)
         .BackgroundImageLayout = ImageLayout.Stretch
      End With


   End Sub

   Private Sub DisplayEndRun(ByVal Message As String, ByVal flashColor As LEDColors)

      ' Poll every 200 ms until no background processes are left, so the report events are saved
      ' only after they finish. The body runs before the test, so this always waits at least 200
      ' ms, and it blocks the calling thread.
      Do
         Sleep(200)

      Loop While Common.BackgroundProcesses.BackGroundProcesses.Count > 0


      CommandBase.SaveWFReportEvents()

      ' A Blank colour shows a plain message with the logo blue. Any other colour flashes the logo
      ' and may offer the report.
      If flashColor = LEDColors.Blank Then
         RunCommands.graphicOnly = True
         SetInstrumentLogoColor(LEDColors.Blue, True, 0)
         FrmDialog.DisplayMessage(Message, "OK", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)

         FrmDialog.ShowDialog(Me)
         RunCommands.graphicOnly = False
      Else
         Dim yesNo As String = ""
         Dim workflowRun As Database.DbWorkflowRun
         m_flashColor = flashColor
         SetInstrumentLogoColor(m_flashColor, True, 500)
         workflowRun = WFData.UofW.WfRun.GetSingle(WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID)
         ' The report button is offered only when the user holds ViewWorkflowReport and a run
         ' record exists for the current run ID.
         If Authority.IsAuthorised(EnumPermission.ViewWorkflowReport) And Not IsNothing(workflowRun) Then
            yesNo = "View Workflow Report|OK"
         Else
            yesNo = "OK"
         End If

         Dim Selection As String = DisplayEndRunMessage(Message, yesNo)

         SetInstrumentLogoColor(m_flashColor, True, 0)
         RunCommands.graphicOnly = False
         SetInstrumentLogoColor(LEDColors.Green, True, 0)

         ' Purge old debug files.
         Dim days As Integer = SysData.UofW.Settings.GetSingle("Clean_Old_Debug_Files").Value
         PresentationLayer.Debug.DebugHelper.CleanUpOldFiles(days)
         Common.SysDebugCommands.CleanUpOldFiles(days) ' -4.2.08- 
         SysDebugCommandsRaw.Purge(5)

         ' This matches only the upper-case form of the button label offered above.
         If Selection = "VIEW WORKFLOW REPORT" Then
            Dim workflowList As New FileList.WorkflowRunListItem
            Dim reportRun As Database.DbWorkflowRun = WFData.UofW.WfRun.GetSingle(WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID)
            With workflowList
               .WorkflowID = reportRun.WorkflowID
               .WorkflowName = reportRun.WorkflowName
               .WorkflowRunID = reportRun.WorkflowRunID
               .UserAccountID = reportRun.UserAccountID
               ' New DateTime(Long) reads the stored value as ticks with an unspecified Kind.
               ' ToLocalTime treats such values as UTC, so the stored times are taken to be UTC.
               .StartTime = New DateTime(reportRun.StartTime).ToLocalTime()
               .EndTime = New DateTime(reportRun.EndTime).ToLocalTime()
               .AuditLog = reportRun.AuditLog
               .SearchLastModifiedDate = Now()
            End With

            Dim ViewerWorkflowReporter As New Viewer_WorkflowReports
            ViewerWorkflowReporter.Loadform(Me, workflowList, False)
            ' The header is hidden while the report viewer is open as a modal dialog, then shown
            ' again.
            Header_new.Hide()
            ViewerWorkflowReporter.ShowDialog()
            ViewerWorkflowReporter = Nothing
            Header_new.Show()

            ' This record came from a second fetch and is used only by the viewer, so it is
            ' disposed once the viewer closes.
            reportRun.Dispose()
            reportRun = Nothing

            workflowList = Nothing
         End If
         ' has workflow run ended based on a system error and need to set page back to recovery page
         If AppGlobals.RAN_FROM_RECOVERY Then
            RunCommands.GetStatus_ON(False, Nothing)
            Me.Hide()
            Close()
            Dispose()
            ' The recovery flag is cleared only after this form has been closed.
            AppGlobals.RAN_FROM_RECOVERY = False
         End If

      End If

   End Sub

#End Region
End Class
