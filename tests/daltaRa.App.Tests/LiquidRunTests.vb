Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' A run of a workflow with a liquid task on the instrument stand-in's deck, through
''' the program's run screens as RunAsUser drives them.
''' </summary>
Partial Public Class RunTests

    ''' <summary>
    ''' Workflow > Run of a workflow of one liquid task (its element given) on deck groups 1 and 2
    ''' (three vials each, on the vial racks at deck positions 1 and 2), its tool registered, on the
    ''' stand-in's deck given (or what is given to do in its place), then what is given to do
    ''' after it on the same deck (the user's stop and reply as RunAsUser takes them). Returns the
    ''' dialogs' texts.
    ''' </summary>
    Private Shared Function RunLiquidTask(serial As String, toolClass As String, deck As String, task As String, Optional after As Action = Nothing,
                                          Optional stopWhen As Func(Of Boolean) = Nothing, Optional reply As String = Nothing, Optional run As Action = Nothing) As List(Of String)
        Dim admin As DbUser = SysData.UofW.UserRepository.GetSingle("Admin")
        ActiveSession.User.Username = admin.Username
        Assert.True(daltaRa.ToolEditor.RegisterTool(serial, "Tool " & serial, toolClass, -1))
        Dim tubes As String = String.Concat(Enumerable.Range(0, 3).Select(Function(i) String.Format("<Object Volume=""{0}:1000"" />", i)))
        Dim groups As String = String.Concat({1, 2}.Select(Function(g) String.Format(
            "<DeckGroup GroupNo=""{0}"" ObjType=""TUBE"" StartPos=""0"" EndPos=""2"" StartRack=""{1}"" EndRack=""{1}"" RecordBarcodes=""False"" ObjCapped=""Yes"" ObjCount=""3"" Description="""" Name="""" NeedleToBaseOffset=""-1"" EnableVolumeValidation=""Enabled""><Objects>{2}</Objects></DeckGroup>", g, g - 1, tubes)))
        Return RunOnDeck("Liquid Test " & toolClass,
            "<Rack ObjHeight=""40"" Index=""0"" ClassID=""0010"" Position=""0"" SetVolume=""2000"" /><Rack ObjHeight=""40"" Index=""1"" ClassID=""0010"" Position=""1"" SetVolume=""2000"" />",
            groups, task, deck, after, stopWhen, reply, run)
    End Function

    ''' <summary>
    ''' Workflow > Run of a one-task workflow of the racks, deck groups and task elements given,
    ''' imported as the shipped examples are, on the stand-in's deck given (or what is given to do
    ''' in its place), then what is given to do after it on the same deck (the user's stop and
    ''' reply as RunAsUser takes them). Returns the dialogs' texts.
    ''' </summary>
    Private Shared Function RunOnDeck(name As String, racks As String, groups As String, task As String, deck As String, Optional after As Action = Nothing,
                                      Optional stopWhen As Func(Of Boolean) = Nothing, Optional reply As String = Nothing, Optional run As Action = Nothing) As List(Of String)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.LiquidRunTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name & ".xml"),
            "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
            "<Racks>" & racks & "</Racks>" &
            "<DeckGroups>" & groups & "</DeckGroups><TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Separate""><Tasks>" & task & "</Tasks></TaskGroup></TaskGroups></Workflow>")
        Call New BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)
        ' The dongle of the earlier runs left the demo mode on; this instrument (offline flag 0) leaves it as it is.
        Dim demo As Boolean = Mode.IsDemo
        Mode.IsDemo = False
        Try
            Return RunAsUser(
                Sub()
                    If run Is Nothing Then NewMain().PerformOperation(daltaRa.Main.enumOperation.Run, name) Else run()
                    If after IsNot Nothing Then after()
                End Sub, False, deck, stopWhen, reply)
        Finally
            ' The later tests' head holds no tool, in the mode they had.
            Commands.CommandBase.ActiveTool = Nothing
            Mode.IsDemo = demo
        End Try
    End Function

    ''' <summary>
    ''' A liquid task's summary note, its deck groups as placeholders only the Description page fills
    ''' in, stays off the run screen's status line.
    ''' </summary>
    <Fact>
    Public Sub ATasksSummaryNoteStaysOffTheRunsStatusLine()
        Dim screen As New daltaRa.Workflow_Run_2()
        Invoke(screen, "DrawPageFooter", True)
        Invoke(screen, "OnWorkflowMessage", Nothing, New wfMessageEventArgs(EnumMessageID.Summary, 0, 0, "For each tube in <[InputGroupIndex],0,0>"))
        Dim status As String = screen.pnlStatusDetails.Text
        screen.Dispose()
        Assert.DoesNotContain("<[", status)
    End Sub

    ''' <summary>
    ''' What the last run wrote to the workflow output files (from its "Start Workflow." on): each
    ''' write goes to the file of its day, so the files are read in the order they were written.
    ''' </summary>
    Private Shared Function RunOutput() As String
        Dim text As String = String.Concat(New DirectoryInfo(daltaRaSpecialFolders.OutputFolder).GetFiles("Workflow Output *.txt").OrderBy(Function(f) f.LastWriteTimeUtc).Select(Function(f) File.ReadAllText(f.FullName)))
        Return text.Substring(text.LastIndexOf("Start Workflow."))
    End Function

    ''' <summary>
    ''' The tubes (numbered from 1) of the deck group given that the last run's output names after
    ''' the text given, in order.
    ''' </summary>
    Private Shared Function TubesIn(what As String, group As Integer) As List(Of String)
        Return Text.RegularExpressions.Regex.Matches(RunOutput(), what & " Group " & group & " Tube (\d+)\.").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>
    ''' The plunger positions the run's L frames sent, in order.
    ''' </summary>
    Private Shared Function PlungerMoves() As List(Of Single)
        SyncLock DeckTests.Frames
            Return DeckTests.Frames.Where(Function(line) line.StartsWith("<- L,0,")).Select(Function(line) Single.Parse(line.Split(","c)(2), Globalization.CultureInfo.InvariantCulture)).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' An Add Reagent of 100 µl into deck group 2 (from deck group 1) on the tip NP12Y, and the
    ''' stand-in's deck for it: the vial racks at deck positions 1 and 2, the tip in tool rack slot 2.
    ''' </summary>
    Private Const AddReagent As String =
        "<Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""NP12Y"" ToolClass=""0200"" ToolType=""DISPOSABLE_TIP"" InputGroupIndex=""-3"" AuxGroupIndex=""1"" OutputGroupIndex=""2"">" &
        "<Variables><Variable Name=""TRANSFER_VOL"" Value=""100"" /></Variables></Task>"
    Private Const TipDeck As String = "--rack 1=0010 --rack 2=0010 --tool 2=0200:NP12Y --verbose"

    ''' <summary>
    ''' Resources > Tools, Scan Tools: the tools in the tool rack and their slots.
    ''' </summary>
    Private Shared Sub ScanTools()
        ActiveSession.User.Username = "Admin"
        Dim page As New daltaRa.Deck_Tools()
        page.LoadForm(Nothing, Nothing, Declarations.Data_Display.Scanned)
        page.PageMenu_Click_New(New daltaRa.but_SimpleButton With {.Tag = "Scan"}, EventArgs.Empty)
        page.Dispose()
    End Sub

    ''' <summary>
    ''' Workflow > Run of an Add Reagent on a registered tip (vial racks at deck positions 1 and 2,
    ''' the tip in tool rack slot 2): the run's deck scan finds the racks and the tip, the task
    ''' picks the tip up from the slot the scan found it in (the coupling closes on it), aspirates
    ''' (the plunger drawn in from its home) and dispenses (driven out again), and the run completes.
    ''' The tip is parked back in its slot: Resources > Tools, Scan Tools after the run finds it
    ''' there, as the next run's tool scan must.
    ''' </summary>
    <Fact>
    Public Sub ALiquidTaskPicksUpTheToolTheRunsScanFound()
        Dim messages As List(Of String) = RunLiquidTask("NP12Y", "0200", TipDeck, AddReagent, AddressOf ScanTools)

        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.Equal({"1", "2", "3"}, TubesIn("µl into", 2))
        Assert.Equal(2, SysData.UofW.Tools.GetSingle("NP12Y", False).ParkPosition)
        SyncLock DeckTests.Frames
            Assert.Contains("<- j,0", DeckTests.Frames)
            Assert.Contains("-> ,O,0,-300", DeckTests.Frames)
        End SyncLock
        Dim plunger As List(Of Single) = PlungerMoves()
        Assert.True(plunger.Count >= 2 AndAlso plunger.Last() > plunger.Min(), String.Join(" ", plunger))
    End Sub

    ''' <summary>
    ''' Workflow > Run of an Aliquot Sample on a registered 150uL multichannel head (in tool rack
    ''' slot 3) from deck group 1 to deck group 2: the task picks the head up from its slot, draws
    ''' each sample in and drives it out, and the run completes, never shown paused (its timed
    ''' plunger waits are no Pause).
    ''' </summary>
    <Fact>
    Public Sub AnAliquotPicksUpItsMultichannelHeadAndMovesTheSamples()
        Dim paused As Boolean
        Dim messages As List(Of String) = RunLiquidTask("NP13Y", "0210", "--rack 1=0010 --rack 2=0010 --tool 3=0210:NP13Y --verbose",
            "<Task TaskID=""TKD002"" Name=""Aliquot Sample"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""NP13Y"" ToolClass=""0210"" ToolType=""MC384_150ul"" InputGroupIndex=""1"" AuxGroupIndex=""-1"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""VOLUME"" Value=""50"" /></Variables></Task>",
            stopWhen:=Function()
                          paused = paused OrElse Windows.Forms.Application.OpenForms.OfType(Of daltaRa.Workflow_Run_2)().Any(Function(s) s.pnlStatusDetails.Text.StartsWith("Paused"))
                          Return False
                      End Function)

        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.False(paused)
        Assert.Equal({"1", "2", "3"}, TubesIn("from", 1))
        Assert.Equal({"1", "2", "3"}, TubesIn("µl into", 2))
        Assert.Equal(3, SysData.UofW.Tools.GetSingle("NP13Y", False).ParkPosition)
        SyncLock DeckTests.Frames
            Assert.Contains("<- j,0", DeckTests.Frames)
        End SyncLock
        Dim plunger As List(Of Single) = PlungerMoves()
        Assert.True(plunger.Count >= 2 AndAlso plunger.Last() > plunger.Min(), String.Join(" ", plunger))
    End Sub

    ''' <summary>
    ''' Stop during an Add Reagent, once the tip has drawn its first reagent, answered Yes: the
    ''' run ends there (not every vial gets its reagent), says it was stopped and its report ends
    ''' Aborted.
    ''' </summary>
    <Fact>
    Public Sub StopDuringALiquidTaskStopsTheRunAndRecordsItAborted()
        Dim messages As List(Of String) = RunLiquidTask("NP12Y", "0200", TipDeck, AddReagent, stopWhen:=Function() PlungerMoves().Count >= 2)

        Assert.Contains(messages, Function(m) m.Contains("Stop the workflow?"))
        Assert.Contains(messages, Function(m) m.Contains("Workflow execution was Stopped"))
        Assert.True(TubesIn("µl into", 2).Count < 3)
        Dim reported = Events(WFData.UofW.WfRun.GetAll().Last())
        Assert.Equal("Aborted", reported.Last().WorkflowStatus)
    End Sub

    ''' <summary>
    ''' View Workflow Report on the completion message of a run with a liquid task opens the
    ''' report of that run.
    ''' </summary>
    <Fact>
    Public Sub TheCompletionMessagesViewWorkflowReportOpensTheRunsReport()
        Dim messages As List(Of String) = RunLiquidTask("NP12Y", "0200", TipDeck, AddReagent, reply:="View Workflow Report")

        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Dim run As DbWorkflowRun = WFData.UofW.WfRun.GetAll().Last()
        Assert.Contains(messages, Function(m) m.Contains("Workflow Reports Viewer") AndAlso m.Contains("[" & run.WorkflowRunID & "]"))
    End Sub

    ''' <summary>
    ''' Workflow > Run of a task group of an Aliquot Sample and an Add Reagent, then a
    ''' second group of a Pause: the first group's last task ends it, the Pause group runs from its
    ''' first task, and the run completes, the sample aliquoted and the reagent added to its output.
    ''' </summary>
    <Fact>
    Public Sub TheTaskGroupAfterAGroupOfLiquidTasksRunsAndTheRunCompletes()
        ActiveSession.User.Username = "Admin"
        Assert.True(daltaRa.ToolEditor.RegisterTool("NP12Y", "Tool NP12Y", "0200", -1))
        Assert.True(daltaRa.ToolEditor.RegisterTool("NP13Y", "Tool NP13Y", "0210", -1))
        Dim messages As List(Of String) = RunOnDeck("Liquid Group Test",
            String.Concat({0, 1, 2}.Select(Function(r) String.Format("<Rack ObjHeight=""40"" Index=""{0}"" ClassID=""0010"" Position=""{0}"" SetVolume=""2000"" />", r))),
            String.Concat({1, 2, 3}.Select(Function(g) String.Format(
                "<DeckGroup GroupNo=""{0}"" ObjType=""TUBE"" StartPos=""0"" EndPos=""0"" StartRack=""{1}"" EndRack=""{1}"" ObjCount=""1"" ObjCapped=""Yes""><Objects>{2}</Objects></DeckGroup>", g, g - 1, If(g = 2, "", "<Object Volume=""0:1000"" />")))),
            "<Task TaskID=""TKD002"" Name=""Aliquot Sample"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""#0210"" ToolClass=""0210"" ToolType=""MC384_150ul"" InputGroupIndex=""1"" AuxGroupIndex=""-1"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""VOLUME"" Value=""100"" /></Variables></Task>" &
            "<Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""0"" TaskNo=""1"" ToolSerialNo=""#0200"" ToolClass=""0200"" ToolType=""DISPOSABLE_TIP"" InputGroupIndex=""-3"" AuxGroupIndex=""3"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""TRANSFER_VOL"" Value=""200"" /></Variables></Task>" &
            "</Tasks></TaskGroup><TaskGroup GroupNo=""1"" TaskType=""Separate""><Tasks>" &
            "<Task TaskID=""TKD018"" Name=""Settle Pause"" GroupNo=""1"" TaskNo=""0"" InputGroupIndex=""-3"" AuxGroupIndex=""-3"" OutputGroupIndex=""-3"">" &
            "<Variables><Variable Name=""PAUSE"" Value=""Pause Time"" /><Variable Name=""PAUSE_TIME"" Value=""0.02"" /><Variable Name=""PAUSE_MESSAGE"" Value=""Settle"" /></Variables></Task>",
            "--rack 1=0010 --rack 2=0010 --rack 3=0010 --tool 2=0200:NP12Y --tool 3=0210:NP13Y --verbose")

        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.Equal({"1"}, TubesIn("from", 1))
        Assert.Equal({"1", "1"}, TubesIn("µl into", 2))
    End Sub
End Class
