Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Commands
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' Stop during a run, and the recovery of a broken run at the next start, through the
''' program's run screens. With the other runs: the run's report service keeps the data folder of
''' the first run in the test process.
''' </summary>
Partial Public Class RunTests

    ''' <summary>
    ''' A workflow of one timed pause per task group, imported as the shipped examples are.
    ''' </summary>
    Private Shared Sub ImportPauses(name As String, ParamArray minutes As String())
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.StopAndRecoveryTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim groups As String = String.Concat(minutes.Select(Function(m, i) String.Format(
            "<TaskGroup GroupNo=""{0}"" TaskType=""Separate""><Tasks><Task TaskID=""TKD018"" Name=""Pause {0}"" GroupNo=""{0}"" TaskNo=""0""><Variables>" &
            "<Variable Name=""PAUSE"" Value=""Pause Time"" /><Variable Name=""PAUSE_TIME"" Value=""{1}"" /><Variable Name=""PAUSE_MESSAGE"" Value=""Pausing"" /></Variables></Task></Tasks></TaskGroup>", i, m)))
        File.WriteAllText(Path.Combine(folder, name & ".xml"),
            "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
            "<Racks /><SampleTable /><DeckGroups /><TaskGroups>" & groups & "</TaskGroups></Workflow>")
        Call New BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)
    End Sub

    Private Shared Sub Click(form As Form, name As String, ParamArray args As Object())
        Dim method As MethodInfo = form.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        form.BeginInvoke(Sub() method.Invoke(form, args))
    End Sub

    ''' <summary>
    ''' Runs the operation as Admin with a user at the screens: each dialog answered Yes (or OK,
    ''' or the reply given where the dialog offers it), the deck confirmed, the run started (and
    ''' stopped once it pauses, or once stopWhen holds, when asked), a report viewer it opens
    ''' noted (its panels' texts) and closed and, after its end message, the run screen left.
    ''' Returns the dialogs' texts.
    ''' </summary>
    Private Shared Function RunAsUser(operation As Action, stopInPause As Boolean, Optional deck As String = Nothing,
                                      Optional stopWhen As Func(Of Boolean) = Nothing, Optional reply As String = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Dim started, stopped, ended As Boolean
        Dim user As New Timer With {.Interval = 200}
        AddHandler user.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Visible).ToList()
                    If TypeOf f Is daltaRa.FrmDialog Then
                        Dim buttons = FindAll(f).OfType(Of daltaRa.but_SimpleButton)().Where(Function(b) b.Visible)
                        Dim answer = If(If(buttons.FirstOrDefault(Function(b) b.Text = reply), buttons.FirstOrDefault(Function(b) b.Text = "Yes")), buttons.FirstOrDefault(Function(b) b.Text = "OK"))
                        If answer Is Nothing Then Continue For
                        Dim text As String = String.Concat(FindAll(f).Select(Function(c) c.Text))
                        messages.Add(text)
                        ended = ended OrElse text.Contains("Workflow execution was Stopped") OrElse text.Contains("Workflow Completed") OrElse text.Contains("Could not Start the Workflow")
                        GetType(daltaRa.FrmDialog).GetMethod("ReplyBut_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {answer, EventArgs.Empty})
                    ElseIf TypeOf f Is daltaRa.Viewer_WorkflowReports Then
                        Dim viewer = DirectCast(f, daltaRa.Viewer_WorkflowReports)
                        messages.Add(String.Concat(FindAll(f).OfType(Of daltaRa.pnl_SimplePanel)().Select(Function(c) c.Text & c.AuxText)))
                        viewer.BeginInvoke(Sub() viewer.Back_Click(viewer.but_back_new, EventArgs.Empty))
                    ElseIf TypeOf f Is daltaRa.Deck_Confirm Then
                        f.GetType().GetMethod("butOK_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f, EventArgs.Empty})
                    ElseIf TypeOf f Is daltaRa.Workflow_Run_2 AndAlso f.Modal Then
                        Dim screen = DirectCast(f, daltaRa.Workflow_Run_2)
                        If ended AndAlso Not Application.OpenForms.OfType(Of daltaRa.Viewer_WorkflowReports)().Any() Then
                            user.Stop()
                            screen.BeginInvoke(Sub() screen.Back_Click(screen.but_back_new, EventArgs.Empty))
                        ElseIf Not started AndAlso screen.butStart IsNot Nothing AndAlso screen.butStart.Enabled Then
                            started = True
                            Click(f, "StartButton_Click", screen.butStart, Nothing)
                        ElseIf started AndAlso Not stopped AndAlso ((stopInPause AndAlso CommandBase.Paused) OrElse (stopWhen IsNot Nothing AndAlso stopWhen())) Then
                            stopped = True
                            Click(f, "StopButton_Click", screen.butStop, Nothing)
                        End If
                    End If
                Next
            End Sub
        Dim admin As DbUser = SysData.UofW.UserRepository.GetSingle("Admin")
        ActiveSession.User.Username = admin.Username
        ActiveSession.User.AccessLevelID = admin.AccessLevelID
        ActiveSession.User.LoginTime = Now
        Authority.LoadPermissions(admin.AccessLevelID)
        Dim instrument As Process = If(deck Is Nothing, StartInstrument(), DeckTests.StartInstrument(deck))
        user.Start()
        Try
            operation()
        Finally
            user.Stop()
            ActiveSession.User.Username = String.Empty
            StopInstrument(instrument)
        End Try
        Return messages
    End Function

    Private Shared Function NewMain() As daltaRa.Main
        Return New daltaRa.Main()
    End Function

    Private Shared Function Events(run As DbWorkflowRun) As List(Of Database.WorkflowReports.DbWorkflowReportEvent)
        Return New BusinessLayer.WorkflowReports.WorkflowReportsService().GetWorkflowReportEvents(run.WorkflowRunID).ToList()
    End Function

    ''' <summary>
    ''' Workflow > Run, Start, then Stop while the first task pauses, answered Yes: the run ends
    ''' there (its second task never starts), says it was stopped and its report ends Aborted.
    ''' </summary>
    <Fact>
    Public Sub StopDuringARunStopsItAndRecordsItAborted()
        ImportPauses("Stop Test", "1", "0.02")
        Dim runsBefore As Integer = WFData.UofW.WfRun.GetAll().Count()

        Dim messages = RunAsUser(Sub() NewMain().PerformOperation(daltaRa.Main.enumOperation.Run, "Stop Test"), True)

        Assert.Contains(messages, Function(m) m.Contains("Stop the workflow?"))
        Assert.Contains(messages, Function(m) m.Contains("Workflow execution was Stopped"))
        Dim runs = WFData.UofW.WfRun.GetAll().ToList()
        Assert.Equal(runsBefore + 1, runs.Count)
        Dim reported = Events(runs.Last())
        Assert.DoesNotContain(reported, Function(e) e.TaskName = "Pause 1")
        Assert.Equal("Aborted", reported.Last().WorkflowStatus)
        Assert.StartsWith("[ABORTED:]", reported.Last().WorkflowReportEventDetails)
        ' No tool was held: the stop's flag does not outlive the run (the next deck scan would stop at once).
        Assert.False(AppGlobals.stoppedFromScan)
    End Sub

    ''' <summary>
    ''' A run broken after its first task (its run record and the restore point the run leaves
    ''' after each task, as a killed program leaves them): the next start offers to complete it,
    ''' and, answered Yes, the run goes on from its second task to its end under the same record.
    ''' </summary>
    <Fact>
    Public Sub ARunBrokenHalfwayIsRecoveredAtTheStartAndGoesToItsEnd()
        ImportPauses("Recovery Test", "0.02", "0.02", "0.02")
        Dim wf As daltaRa.Workflow.wfWorkflow = daltaRa.RunCommands.LoadWorkflowFromDB("Recovery Test")
        Dim broken As DbWorkflowRun = WFData.UofW.WfRun.Create(wf.WorkflowID, wf.Name, wf.GetWorkflowInByteArray())
        WFData.UofW.WfRun.Add(broken)
        WFData.UofW.WfRun.SaveChanges()
        WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = broken.WorkflowRunID
        wf.TaskGroups(0).Tasks(0).Completed = True
        daltaRa.Workflow.WFRunRestore.SaveAsXml(wf)
        Dim runsBefore As Integer = WFData.UofW.WfRun.GetAll().Count()

        Dim messages = RunAsUser(Sub() NewMain().Startup(), False)

        Assert.Contains(messages, Function(m) m.Contains("'Recovery Test' did not complete correctly"))
        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.Equal(runsBefore, WFData.UofW.WfRun.GetAll().Count())
        Dim run As DbWorkflowRun = WFData.UofW.WfRun.GetSingle(broken.WorkflowRunID)
        Assert.True(run.EndTime > 0)
        Dim reported = Events(run)
        Assert.Contains(reported, Function(e) e.WorkflowReportEventDetails = "Recovering Failed Workflow.")
        Assert.Equal({"Pause 1", "Pause 2"}, reported.Where(Function(e) e.TaskProcedureAction = "Pause Workflow").Select(Function(e) e.TaskName))
        Assert.False(File.Exists(daltaRaSpecialFolders.RestoredWorkflowDataFilePath))
    End Sub

    ''' <summary>
    ''' A liquid run broken with its tip on the head, as a program killed after the run picked the
    ''' tip up from tool rack slot 2 (where its tool scan found it) for a task on the generic tool
    ''' of its class (#0200, the editor's choice before any tool scan) and drew its first reagent
    ''' leaves it: the next start offers to complete it and, answered Yes, empties the tip and
    ''' parks it back in its slot (a park the broken run's report shows), so the run's tool scan
    ''' finds it there, and the run goes on to its end under the same record.
    ''' </summary>
    <Fact>
    Public Sub ARunBrokenWithItsToolOnTheHeadIsRecoveredAtTheStart()
        Dim broken As DbWorkflowRun = Nothing
        Dim messages As List(Of String) = RunLiquidTask("NP12Y", "0200", "--rack 1=0010 --rack 2=0010 --tool 2=0200:NP12Y --verbose",
            "<Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""#0200"" ToolClass=""0200"" ToolType=""DISPOSABLE_TIP"" InputGroupIndex=""-3"" AuxGroupIndex=""1"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""TRANSFER_VOL"" Value=""100"" /></Variables></Task>",
            run:=Sub()
                     Dim wf As daltaRa.Workflow.wfWorkflow = daltaRa.RunCommands.LoadWorkflowFromDB("Liquid Test 0200")
                     broken = WFData.UofW.WfRun.Create(wf.WorkflowID, wf.Name, wf.GetWorkflowInByteArray())
                     WFData.UofW.WfRun.Add(broken)
                     WFData.UofW.WfRun.SaveChanges()
                     WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = broken.WorkflowRunID
                     wf.ResetDeckGroups(False)
                     daltaRa.Workflow.WFRunRestore.SaveAsXml(wf)
                     Assert.True(daltaRa.ToolEditor.RegisterTool("NP12Y", "Tool NP12Y", "0200", 2))
                     CommandBase.LoadSettings()
                     CommandBase.ProcessMode = EnumProcessMode.Run
                     CommandBase.TaskTool = SysData.UofW.Tools.GetSingle("#0200", False)
                     Assert.Equal(CompletionCode.Success, ToolManager.Instance.PickupController(CommandBase.TaskTool, False))
                     ' The tip holds what the run's first aspirate drew; the next start's task settings and run id are a new program's.
                     AspirateCommands.Instance.AspirateAir(CommandBase.ActiveTool, 110)
                     CommandBase.taskVariables = New TaskVariables()
                     WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = String.Empty
                     NewMain().Startup()
                 End Sub)

        Assert.Contains(messages, Function(m) m.Contains("'Liquid Test 0200' did not complete correctly"))
        Assert.DoesNotContain(messages, Function(m) m.Contains("Invalid Tool Position"))
        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.True(WFData.UofW.WfRun.GetSingle(broken.WorkflowRunID).EndTime > 0)
        Assert.Equal({"1", "2", "3"}, TubesIn("µl into", 2))
        ' The recovery's park is reported in the broken run's report, ahead of the restored run's rows.
        Dim reported = Events(broken).Select(Function(e) If(e.WorkflowReportEventDetails = "Recovering Failed Workflow.", "Recovering", e.TaskProcedureAction)).ToList()
        Assert.InRange(reported.IndexOf("Park Tool"), 0, reported.IndexOf("Recovering"))
    End Sub

    ''' <summary>
    ''' An aliquot run broken after its first sample (its restore point has sample tube 1 and output
    ''' tube 1 used, as the run leaves them): the next start offers to complete it and, answered Yes,
    ''' the restored run goes on with the second sample; the first is not drawn or dispensed again.
    ''' </summary>
    <Fact>
    Public Sub ARecoveredRunGoesOnAfterTheSamplesItFinished()
        Dim messages As List(Of String) = RunLiquidTask("NP13Y", "0210", "--rack 1=0010 --rack 2=0010 --tool 3=0210:NP13Y --verbose",
            "<Task TaskID=""TKD002"" Name=""Aliquot Sample"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""NP13Y"" ToolClass=""0210"" ToolType=""MC384_150ul"" InputGroupIndex=""1"" AuxGroupIndex=""-1"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""VOLUME"" Value=""50"" /></Variables></Task>",
            run:=Sub()
                     Dim wf As daltaRa.Workflow.wfWorkflow = daltaRa.RunCommands.LoadWorkflowFromDB("Liquid Test 0210")
                     Dim broken As DbWorkflowRun = WFData.UofW.WfRun.Create(wf.WorkflowID, wf.Name, wf.GetWorkflowInByteArray())
                     WFData.UofW.WfRun.Add(broken)
                     WFData.UofW.WfRun.SaveChanges()
                     WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = broken.WorkflowRunID
                     wf.ResetDeckGroups(False)
                     For Each g As Integer In {1, 2}
                         wf.DeckGroups(g).CurrentObjIndex = 0
                         wf.DeckGroups(g).DeckObjects(0).ObjUsed = DeckGroups.EnumObjUsed.Used
                     Next
                     daltaRa.Workflow.WFRunRestore.SaveAsXml(wf)
                     NewMain().Startup()
                 End Sub)

        Assert.Contains(messages, Function(m) m.Contains("'Liquid Test 0210' did not complete correctly"))
        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.Equal({"2", "3"}, TubesIn("from", 1))
        Assert.Equal({"2", "3"}, TubesIn("µl into", 2))
    End Sub

    ''' <summary>
    ''' Stop during an Add Reagent, once the tip has drawn its reagent, answered Yes: the run ends
    ''' without its end park, and the recovery after the stop parks the tip back in its slot, where
    ''' the next tool scan (Resources > Tools, Scan Tools) finds it.
    ''' </summary>
    <Fact>
    Public Sub AToolLeftOnTheHeadByAStopIsParkedBackInItsSlot()
        Dim messages As List(Of String) = RunLiquidTask("NP12Y", "0200", TipDeck, AddReagent, AddressOf ScanTools, stopWhen:=Function() PlungerMoves().Count >= 2)

        Assert.Contains(messages, Function(m) m.Contains("Workflow execution was Stopped"))
        Assert.Equal(2, SysData.UofW.Tools.GetSingle("NP12Y", False).ParkPosition)
    End Sub
End Class
