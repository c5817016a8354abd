Imports daltaRa.Sampler
Imports daltaRa.Workflow
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' The pages' link to the instrument and to runs: connecting to the daltaRa, initialising its
''' axes, status polling, loading a workflow to run and starting the run screen.
''' </summary>
Public Module RunCommands

    ''' <summary>
    ''' The run screen draws the run's moves without sending them to the instrument.
    ''' </summary>
    Public graphicOnly As Boolean = False
    ''' <summary>
    ''' Offset of the foot drawn on the deck from the position the instrument reports.
    ''' </summary>
    Public graphicFootOffset As Single = 0
    ''' <summary>
    ''' The colour of the instrument's status pill on the run screen.
    ''' </summary>
    Public m_color As Color = Color.LimeGreen
    ''' <summary>
    ''' Each page connects to the instrument as it opens (set at start when the instrument is
    ''' already connected).
    ''' </summary>
    Public ConnectEachPage As Boolean = False
    ''' <summary>
    ''' Status polling is on; the power page then leaves the instrument alone.
    ''' </summary>
    Public GettingStatus As Boolean = False

    ''' <summary>
    ''' Connects to the daltaRa unless it is connected: SUCCESS when it is, FAILED when no port
    ''' answers (the callers test the result against CalibLoad, or as True for a failure).
    ''' mustBeFPGA requires the instrument's main firmware (not its bootloader),
    ''' mustHaveStartupTasks homes the axes after connecting, mustTakeAndLog_ID reads the serial
    ''' number into AppGlobals and the debug log, delayConnection shows the connecting message while
    ''' it tries, raiseGetInfoRequestNow reads the firmware version at once, and adjustForm_21_CFR
    ''' applies the 21 CFR Part 11 workstation lock check of the main menu.
    ''' </summary>
    Public Function ConnectToDaltara(Optional ByVal mustBeFPGA As Boolean = False,
                                     Optional ByVal mustHaveStartupTasks As Boolean = False,
                                     Optional ByVal mustTakeAndLog_ID As Boolean = False,
                                     Optional ByVal delayConnection As Boolean = False,
                                     Optional ByVal raiseGetInfoRequestNow As Boolean = False,
                                     Optional ByVal adjustForm_21_CFR As Boolean = False) As CalibLoad
        Dim sampler As daltaRaSampler = daltaRaSampler.Instance
        Try
            If Not sampler.IsConnected Then
                If delayConnection Then ShowCommsMsg("Connecting to daltaRa...", 5000)
                sampler.Connect(Not delayConnection)
                Header_New.CheckConnection()
                If Not sampler.IsConnected Then Return CalibLoad.FAILED
                If mustHaveStartupTasks AndAlso Not DoInit(Nothing, daltaRaSampler.AxisInit.All, False, True) Then Return CalibLoad.FAILED
            End If

            If mustBeFPGA OrElse raiseGetInfoRequestNow Then
                Dim version As String = sampler.GetVersionNumber()
                If raiseGetInfoRequestNow AndAlso version <> "" Then AppGlobals.firmwareVersion = version
                If mustBeFPGA AndAlso version = "" Then Return CalibLoad.FAILED
            End If
            If mustTakeAndLog_ID Then
                AppGlobals.serialNumber = sampler.GetInstrumentSerialNumber()
                DebugHelper.WriteDebugInfo("Connected to daltaRa serial number " & AppGlobals.serialNumber)
            End If
            If adjustForm_21_CFR Then Main.Manage_21_CFR_11_Forced_Qualification()
            Return CalibLoad.SUCCESS
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            Return CalibLoad.FAILED
        End Try
    End Function

    ''' <summary>
    ''' The header's Comms button: connects to the daltaRa when it is not connected, and shows
    ''' the connection on the comms panel.
    ''' </summary>
    Public Sub DisplayComms()
        ConnectToDaltara(delayConnection:=True)
        Header_New.CheckConnection()
    End Sub

    ''' <summary>
    ''' The port the daltaRa answers on (0 or less when none does).
    ''' </summary>
    Public Function Connect(ByVal showMsg As Boolean) As Integer
        Return daltaRaSampler.Instance.Connect(showMsg)
    End Function

    ''' <summary>
    ''' Homes the given axes; startPos then reads the position the axes came to, startSpeed sets
    ''' the status polling going. False when the instrument fails to initialise.
    ''' </summary>
    Public Function DoInit(ByVal sender As Object, ByVal axes As daltaRaSampler.AxisInit, ByVal startPos As Boolean, ByVal startSpeed As Boolean,
                           Optional ByVal areCalibrating As Boolean = False, Optional ByVal movePiercer As Object = Nothing) As Boolean
        Try
            If Not daltaRaSampler.Instance.Initialize(axes, True, areCalibrating) Then Return False
            If startPos Then daltaRaSampler.Instance.GetPosition(True)
            If startSpeed Then GetStatus_ON(True)
            Return True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Status polling on or off: the status timer of the page that Initialise took, if it has one
    ''' (the run screen).
    ''' </summary>
    Public Sub GetStatus_ON(ByVal status As Boolean, Optional ByVal sender As Object = Nothing)
        GettingStatus = status
        Dim runPage As Workflow_Run_2 = TryCast(m_page, Workflow_Run_2)
        If runPage IsNot Nothing AndAlso Not runPage.IsDisposed Then
            runPage.StatusTimer.Interval = 500
            runPage.StatusTimer.Enabled = status
        End If
    End Sub

    ''' <summary>
    ''' The message of the connection in progress, in the comms message box.
    ''' </summary>
    Public Sub ShowCommsMsg(ByVal msg As String, Optional ByVal displayTime As Integer = 5000)
        FrmDialog.ShowCommsMsg(msg, displayTime)
    End Sub

    ''' <summary>
    ''' A saved workflow from the database, by its name (as the workflow list gives it) or its ID,
    ''' loaded whole for a run or its validation.
    ''' </summary>
    Public Function LoadWorkflowFromDB(ByVal workflowID As String) As wfWorkflow
        Dim dbWf As DbWorkflow = If(SysData.UofW.Workflows.GetSingleByName(workflowID), SysData.UofW.Workflows.GetSingle(workflowID, True))
        Return New Presentation.DataModels.WorkflowDataModel(SysData.DataContext).Load(dbWf.WorkflowID)
    End Function

    Public Sub DispMsgWorkflowValidationNotSuccessful(ByVal owner As Form)
        FrmDialog.DisplayMessage("Workflow Validation" & Environment.NewLine & Environment.NewLine &
                                 "The workflow could not be validated, so it cannot be run." & Environment.NewLine &
                                 "Please ensure the daltaRa is connected, then open the workflow in the editor and validate it.", "OK", owner)
        FrmDialog.ShowDialog(owner)
    End Sub

    ''' <summary>
    ''' Racks side by side on the deck that interfere: the one's overhang reaches over the other's
    ''' margin where the other's objects are taller than the overhanging rack's (the rule the
    ''' deck layout applies when racks are placed). Each pair comes as "a:b," with 0-based deck
    ''' positions; with markRacks both racks are flagged. rackIndex -1 checks every rack, another
    ''' value only the pairs with the rack at that deck position.
    ''' </summary>
    Public Function RackInterferences(ByVal rackIndex As Integer, ByVal racks As List(Of DbRack), ByVal markRacks As Boolean) As List(Of String)
        Dim pairs As New List(Of String)
        If racks Is Nothing Then Return pairs
        Dim placed = racks.Where(Function(r) r IsNot Nothing AndAlso r.RackClass IsNot Nothing).OrderBy(Function(r) r.Position).ToList
        For Each leftRack As DbRack In placed
            Dim rightRack As DbRack = placed.FirstOrDefault(Function(x) x.Position = leftRack.Position + leftRack.RackClass.MatSpan)
            If rightRack Is Nothing Then Continue For
            If rackIndex <> -1 AndAlso rackIndex <> leftRack.Position AndAlso rackIndex <> rightRack.Position Then Continue For
            Dim l As DbRackClass = leftRack.RackClass
            Dim r As DbRackClass = rightRack.RackClass
            If (l.Outer_Overlap(DbRackClass.pos.RIGHT) > r.Outer_Margin(DbRackClass.pos.LEFT) AndAlso MinObjectHeight(r) > MaxObjectHeight(l)) OrElse
               (r.Outer_Overlap(DbRackClass.pos.LEFT) > l.Outer_Margin(DbRackClass.pos.RIGHT) AndAlso MinObjectHeight(l) > MaxObjectHeight(r)) Then
                pairs.Add(String.Format("{0}:{1},", leftRack.Position, rightRack.Position))
                If markRacks Then
                    leftRack.IsInterference = True
                    rightRack.IsInterference = True
                End If
            End If
        Next
        Return pairs
    End Function

    ' A bound of 0 falls back to the rack class height.
    Private Function MinObjectHeight(ByVal rackClass As DbRackClass) As Single
        Return If(rackClass.ObjHeight_Min = 0, rackClass.Height, rackClass.ObjHeight_Min)
    End Function

    Private Function MaxObjectHeight(ByVal rackClass As DbRackClass) As Single
        Return If(rackClass.ObjHeight_Max = 0, rackClass.Height, rackClass.ObjHeight_Max)
    End Function

#Region "Run"

    ''' <summary>
    ''' The page whose status panels the status polling updates (the run screen or the calibration
    ''' page, set by Initialise).
    ''' </summary>
    Private m_page As Form = Nothing
    ''' <summary>
    ''' The logo's flash: each tick of the run screen's LED timer swaps the pill between the colour
    ''' and dark.
    ''' </summary>
    Private m_flashOn As Boolean = True

    ''' <summary>
    ''' A workflow from its file in the workflows folder: "" is the run file the editor writes to
    ''' run an unsaved workflow; another name is a file of that name (".Xml"), the workflow of a
    ''' failed run written back for its restore, which then takes the restore point the run saved
    ''' and goes on under the same run record.
    ''' </summary>
    Public Function Load_Workflow_Run(ByVal workflowName As String) As wfWorkflow
        Dim model As New Presentation.DataModels.WorkflowDataModel(SysData.DataContext)
        If workflowName = "" Then Return model.LoadWorkflowRunFile()

        Dim wf As wfWorkflow = wfWorkflow.Create()
        wf.LoadFromXMLFile(IO.Path.Combine(daltaRaSpecialFolders.WorkflowsFolder, workflowName & ".Xml"))
        If IO.File.Exists(daltaRaSpecialFolders.RestoredWorkflowDataFilePath) Then
            AppGlobals.RECOVERY_WF_RUN_ID = WFRunRestore.WorkflowID()
            WFRunRestore.Load(wf)
            wf.runningRestore = True
        End If
        Return wf
    End Function

    ''' <summary>
    ''' The run of a loaded workflow: the deck confirmation, then the run screen (BaseDeckForm's deck
    ''' behind Workflow_Run_2) until the user leaves it. A restored run goes on under its failed
    ''' run's report and leaves the run screen when its report has been viewed.
    ''' </summary>
    Public Sub Execute_Run(ByVal owner As Form, ByVal wf As wfWorkflow, ByVal runType As Workflow_Run_2.runType)
        Try
            ActiveWorkFlow = wf
            AppGlobals.RAN_FROM_RECOVERY = (runType = Workflow_Run_2.runType.Restored)

            Msg.dialogReply = DialogResult.None
            dc = New Deck_Confirm
            dc.Loadform(True, wf.Name, runType)
            dc.ShowDialog(owner)
            dc = Nothing
            If Msg.dialogReply <> DialogResult.OK Then Return

            wrb = New BaseDeckForm
            wrb.LoadForm(wf)
            wrb.Show(owner)
            wr = New Workflow_Run_2
            wr.LoadForm(wf, runType)
            wr.ShowDialog(wrb)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        Finally
            GetStatus_ON(False)
            If wr IsNot Nothing AndAlso Not wr.IsDisposed Then wr.Dispose()
            wr = Nothing
            wf_Run = Nothing
            If wrb IsNot Nothing Then
                wrb.Close()
                wrb.Dispose()
                wrb = Nothing
            End If
            AppGlobals.RECOVERY_WF_RUN_ID = String.Empty
            AppGlobals.RAN_FROM_RECOVERY = False
        End Try
    End Sub

    ''' <summary>
    ''' A page that shows the instrument (the run screen, the calibration page) as it opens: the
    ''' graphic commands and the status polling go to it, and the run's moves go to the instrument.
    ''' </summary>
    Public Sub Initialise(ByVal page As Form)
        m_page = page
        Graphics_Interpreter.Active_Form = page
        graphicOnly = False
        graphicFootOffset = 0
        GetStatus_ON(False)
    End Sub

    ''' <summary>
    ''' The status polling of the run screen: the instrument's status (with its position) while no
    ''' run thread is sending, which the status and position graphics draw.
    ''' </summary>
    Public Sub StatusTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If Not GettingStatus OrElse Status.MultiThreadMode OrElse graphicOnly Then Return
        Try
            If daltaRaSampler.Instance.IsConnected Then daltaRaSampler.Instance.GetStatus(True)
        Catch ex As Exception
            GetStatus_ON(False)
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The run screen's instrument logo in the LED colour (and the instrument's LED with it unless
    ''' only graphics are drawn); a flash rate above 0 flashes the logo at that rate in ms.
    ''' </summary>
    Public Sub Set_InstrumentLogoColor(ByVal LEDColor As SamplerData.LEDColors, ByVal withInstrument As Boolean, ByVal flashrate As Integer)
        Select Case LEDColor
            Case SamplerData.LEDColors.Same, SamplerData.LEDColors.Stored
            Case SamplerData.LEDColors.Ready
                m_color = Color.LimeGreen
            Case SamplerData.LEDColors.None, SamplerData.LEDColors.Blank, SamplerData.LEDColors.Off
                m_color = Color.FromArgb(5, 5, 5)
            Case Else
                m_color = Color.FromName(LEDColor.ToString)
        End Select

        If withInstrument AndAlso Not graphicOnly AndAlso daltaRaSampler.Instance.IsConnected Then
            Try
                daltaRaSampler.Instance.LEDColor(LEDColor, flashrate)
            Catch ex As Exception
                DebugHelper.WriteDebugError(ex)
            End Try
        End If

        If wr Is Nothing OrElse wr.logoHolder Is Nothing Then Return
        wr.LEDFlashTimer.Enabled = False
        m_flashOn = True
        DrawLogo(m_color)
        If flashrate > 0 Then
            wr.LEDFlashTimer.Interval = flashrate
            wr.LEDFlashTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' One tick of the logo's flash.
    ''' </summary>
    Public Sub FlashLogo()
        m_flashOn = Not m_flashOn
        DrawLogo(If(m_flashOn, m_color, Color.FromArgb(5, 5, 5)))
    End Sub

    Private Sub DrawLogo(ByVal pillColor As Color)
        wr.DrawLogo(pillColor)
    End Sub

    ''' <summary>
    ''' The front view of the sampler on the run screen, over BaseDeckForm's deck: the Y/Z carriage
    ''' with the Z axis (which holds the syringe barrel and plunger, the pause timer and the wash
    ''' pump lamps), and the drive with its foot and the tool it carries. The graphic commands move
    ''' them (Move_FrontView, MoveFoot, MovePlunger, EngageTool).
    ''' </summary>
    Public Sub DrawSimpleSampler()
        With wr
            .pnlYZAxis = New pnl_SimplePanel
            With .pnlYZAxis
                .Parent = wr
                Skin_1.Set_SimplePanel_New(wr.pnlYZAxis)
                .BorderShow = False
                .Corners.All = 0
                .ColorFillSolid = Skin.DeckGraphics.Deck_WhiteSatin
                .Width = rds(60)
                .Top = gRun.ZeroPosition_Z - rds(40)
                .Height = gRun.Deck_Top - .Top
                .Left = gRun.Deck_XZero - .Width
            End With

            .ZAxis = New pnl_SimplePanel
            With .ZAxis
                .Parent = wr.pnlYZAxis
                Skin_1.Set_SimplePanel_New(wr.ZAxis)
                .BorderShow = False
                .Corners.All = 0
                .ColorFillSolid = Color.FromArgb(40, 40, 40)
                .Left = rds(5)
                .Top = rds(5)
                .Width = wr.pnlYZAxis.Width - .Left * 2
                .Height = rds(250)
            End With

            .pnlToolBarrel = New pnl_SimplePanel
            With .pnlToolBarrel
                .Parent = wr.ZAxis
                Skin_1.Set_SimplePanel_New(wr.pnlToolBarrel)
                .BorderShow = True
                .BorderWidth = 1
                .Corners.All = 0
                .ColorFillSolid = Color.FromArgb(20, 20, 20)
                .Width = wr.ZAxis.Width \ 3
                .Left = (wr.ZAxis.Width - .Width) \ 2
                .Height = rds(100)
                .Top = wr.ZAxis.Height - .Height - sn(5)
                .Visible = False
            End With

            .pnlPlunger = New Plunger
            With .pnlPlunger
                .Parent = wr.pnlToolBarrel
                .Left = 0
                .Top = 0
                .Width = wr.pnlToolBarrel.Width
                .Height = wr.pnlToolBarrel.Height
                .Visible = False
            End With

            .pnlMax = New pnl_SimplePanel
            .pnlMid = New pnl_SimplePanel
            For Each mark As pnl_SimplePanel In {.pnlMax, .pnlMid}
                With mark
                    .Parent = wr.ZAxis
                    Skin_1.Set_SimplePanel_New(mark)
                    .BorderShow = False
                    .Corners.All = 0
                    .Font = eFont.Font("Arial Narrow", sn(5), FontStyle.Regular)
                    .ForeColor = Color.White
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Left = 0
                    .Width = wr.pnlToolBarrel.Left
                    .Height = sn(14)
                    .Visible = False
                End With
            Next

            .WashIn = New pnl_SimplePanel
            .WashOut = New pnl_SimplePanel
            For Each lamp As pnl_SimplePanel In {.WashIn, .WashOut}
                With lamp
                    .Parent = wr.pnlYZAxis
                    Skin_1.Set_SimplePanel_New(lamp)
                    .BorderShow = False
                    .Corners.All = sn(3)
                    .Width = sn(8)
                    .Height = sn(8)
                    .Top = wr.pnlYZAxis.Height - .Height - sn(4)
                    .Visible = False
                End With
            Next
            .WashIn.ColorFillSolid = Color.DodgerBlue
            .WashIn.Left = sn(4)
            .WashOut.ColorFillSolid = Color.Orange
            .WashOut.Left = .WashIn.Left + .WashIn.Width + sn(4)

            .pnlpDrive = New Foot
            With .pnlpDrive
                .Parent = wr
                .Width = rds(90)
                .FootDriveWidth = rds(20)
                .FootDriveTop = rds(97.5)
                .FootDriveHeight = rds(20)
                .FootLength = rds(60)
                .Footheight = rds(9)
            End With

            .pDrive = New pnl_SimplePanel
            With .pDrive
                .Parent = wr.pnlpDrive
                Skin_1.Set_SimplePanel_New(wr.pDrive)
                .BorderShow = False
                .Corners.All = rds(3)
                .ColorFillSolid = Skin.DeckGraphics.Deck_WhiteSatin
                .Width = rds(40)
                .Height = rds(90)
                .Left = (wr.pnlpDrive.Width - .Width) \ 2
                .Top = 0
            End With

            .pnlActiveTool = New pnl_SimplePanel
            With .pnlActiveTool
                .Parent = wr.pnlpDrive
                Skin_1.Set_SimplePanel_New(wr.pnlActiveTool)
                .BorderShow = False
                .ColorFillSolid = Color.Transparent
                .BackgroundImageLayout = ImageLayout.Stretch
                .Width = wr.pDrive.Width
                .Left = wr.pDrive.Left
                .Top = wr.pDrive.Top + wr.pDrive.Height
                .Height = rds(20)
                .Visible = False
            End With

            With .pnlActiveSubTool
                .Parent = wr.pnlpDrive
                Skin_1.Set_SimplePanel_New(wr.pnlActiveSubTool)
                .BorderShow = False
                .ColorFillSolid = Color.Transparent
                .BackgroundImageLayout = ImageLayout.Stretch
                .Width = wr.pDrive.Width
                .Left = wr.pDrive.Left
                .Height = 0
                .Visible = False
            End With

            .pnlpDrive.Height = .pDrive.Height + .pnlActiveTool.Height
            .pnlpDrive.BringToFront()
            .pnlYZAxis.BringToFront()
            Graphics_Interpreter.Move_FrontView(daltaRaSampler.Instance.mm_X, daltaRaSampler.Instance.mm_Z, True)
        End With
    End Sub

    ''' <summary>
    ''' A rack scan in demo mode: the deck holds the workflow's racks, each found at its position
    ''' (as ScanRacksCommands records a scan).
    ''' </summary>
    Public Sub AddSimulationRackData()
        If DeckData.gWFRacks Is Nothing Then Return
        ScanRacksCommands.scannedRacks = ScanRacksCommands.Instance.ResetRacks()
        For Each rack As DbRack In DeckData.gWFRacks
            If rack Is Nothing OrElse rack.Position < 0 OrElse rack.Position > 15 OrElse String.IsNullOrEmpty(rack.ClassID) Then Continue For
            With ScanRacksCommands.scannedRacks(rack.Position)
                .ClassID = rack.ClassID
                .RackID = $"{rack.ClassID}-{rack.Position}"
                .Position = rack.Position
                .IsInstalled = True
                .IsUsedByWorkflow = True
                .ObjHeight = rack.ObjHeight
                .DefaultObjectHeight = rack.DefaultObjectHeight
            End With
            rack.IsInstalled = True
        Next
    End Sub

    ''' <summary>
    ''' A workflow needs the barcode gripper when one of its deck groups records barcodes: the run
    ''' reads them with the gripper tool before the tasks (WorkflowRunThread.ReadTheBarcodes).
    ''' </summary>
    Public Function BarcodeGripperRequired(ByVal wf As wfWorkflow) As Boolean
        If wf Is Nothing OrElse wf.DeckGroups Is Nothing Then Return False
        Return wf.DeckGroups.Any(Function(dg) dg IsNot Nothing AndAlso dg.RecordBarCodes)
    End Function

    ''' <summary>
    ''' The registered gripper tool (class 0501) that reads a workflow's barcodes: the installed one
    ''' if there is one, as the run takes it (ToolController.FindGripperTool).
    ''' </summary>
    Public Function GetBarcodeGripperTool(ByVal wf As wfWorkflow) As DbTool
        Dim grippers = SysData.UofW.Tools.GetAll().Where(Function(t) t.ToolClassID = "0501").ToList()
        Return If(grippers.FirstOrDefault(Function(t) t.ParkPosition <> -1), grippers.FirstOrDefault())
    End Function

#End Region

End Module
