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
    ''' Status polling on or off.
    ''' </summary>
    Public Sub GetStatus_ON(ByVal status As Boolean, Optional ByVal sender As Object = Nothing)
        GettingStatus = status
    End Sub

    ''' <summary>
    ''' The message of the connection in progress, in the comms message box.
    ''' </summary>
    Public Sub ShowCommsMsg(ByVal msg As String, Optional ByVal displayTime As Integer = 5000)
        FrmDialog.ShowCommsMsg(msg, displayTime)
    End Sub

    ''' <summary>
    ''' A workflow from the database by its ID.
    ''' </summary>
    Public Function LoadWorkflowFromDB(ByVal workflowID As String) As wfWorkflow
        Dim wf As New wfWorkflow
        If Not wf.LoadFromDB(workflowID) Then Return Nothing
        Return wf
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

#Region "Run (workflow run issue)"

    ' The run screen's part of the module: written with the workflow run (Execute_Run and the
    ' run screen's calls); until then each says so when called.

    Public Function Load_Workflow_Run(ByVal workflowName As String) As wfWorkflow
        Throw New NotImplementedException("RunCommands.Load_Workflow_Run")
    End Function

    Public Sub Execute_Run(ByVal owner As Form, ByVal wf As wfWorkflow, ByVal runType As Workflow_Run_2.runType)
        Throw New NotImplementedException("RunCommands.Execute_Run")
    End Sub

    Public Sub Initialise(ByVal page As Form)
        Throw New NotImplementedException("RunCommands.Initialise")
    End Sub

    Public Sub StatusTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Throw New NotImplementedException("RunCommands.StatusTimer_Tick")
    End Sub

    Public Sub Set_InstrumentLogoColor(ByVal color As Object, ByVal withInstrument As Boolean, ByVal flashrate As Integer)
        Throw New NotImplementedException("RunCommands.Set_InstrumentLogoColor")
    End Sub

    Public Sub DrawSimpleSampler()
        Throw New NotImplementedException("RunCommands.DrawSimpleSampler")
    End Sub

    Public Sub AddSimulationRackData()
        Throw New NotImplementedException("RunCommands.AddSimulationRackData")
    End Sub

    Public Function BarcodeGripperRequired(ByVal wf As wfWorkflow) As Boolean
        Throw New NotImplementedException("RunCommands.BarcodeGripperRequired")
    End Function

    Public Function GetBarcodeGripperTool(ByVal wf As wfWorkflow) As DbTool
        Throw New NotImplementedException("RunCommands.GetBarcodeGripperTool")
    End Function

#End Region

End Module
