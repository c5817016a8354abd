Imports System.Diagnostics
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Sampler

''' <summary>
''' Workflow runs on the program started on an empty data folder, against the
''' instrument stand-in as the demo dongle, reached as the program's port COM7.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class RunTests
    Implements IClassFixture(Of StartFixture)

    Private Const Port As Integer = 7

    Friend Shared Function StartInstrument() As Process
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim link As String = Path.Combine(folder, "COM" & Port)
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" --link ""{1}"" --offline 1", Path.Combine(folder, "InstrumentStub.exe"), link)) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True
        }
        Dim instrument As Process = Process.Start(start)
        Assert.Contains(link, instrument.StandardOutput.ReadLine())
        Assert.Equal(Port, daltaRaSampler.Instance.Connect(False, True, True))
        Return instrument
    End Function

    Friend Shared Sub StopInstrument(instrument As Process)
        daltaRaSampler.Instance.SerialPortClose()
        instrument.Kill()
        instrument.WaitForExit()
        ' The killed stand-in leaves its link, whose pseudo-terminal may go to another process.
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "COM" & Port))
    End Sub

    ''' <summary>
    ''' The shipped workflow with a task runs to its end as the program runs one without its
    ''' screens (Main.RunWorkflowWithOutGraphics: RunCommands' load, the run screen's run through
    ''' WorkflowRunViewController and WorkflowRunThread), and leaves its run record and report.
    ''' </summary>
    <Fact>
    Public Sub AShippedWorkflowRunsToItsEndAndLeavesItsReport()
        Dim runsBefore As Integer = WFData.UofW.WfRun.GetAll().Count()
        Dim instrument As Process = StartInstrument()
        AppGlobals.runningFromVisualStudio = True
        ' The mode opens the databases it names: those of the start.
        Common.App.Mode = UnitTestingVariables.runWFwoGraphics
        Common.App.daltaRa_db_path = daltaRaSpecialFolders.DatabaseFolder
        Common.App.daltaRa_db_name = "daltaRa"
        Common.App.audit_db_path = daltaRaSpecialFolders.AuditTrailsDatabaseFolder
        Common.App.audit_db_name = "daltaRaAuditTrails"
        Common.App.wfRun_db_path = daltaRaSpecialFolders.wfReportsFolder
        Common.App.wfRun_db_name = "WFRunDataBase"
        Dim result As String
        Try
            result = New daltaRa.Main().RunWorkflowWithOutGraphics("Example - Timed Pause")
        Finally
            Common.App.Mode = ""
            AppGlobals.runningFromVisualStudio = False
            StopInstrument(instrument)
        End Try

        Assert.True(result = "Workflow Completed", result)
        Dim runs = WFData.UofW.WfRun.GetAll().ToList()
        Assert.Equal(runsBefore + 1, runs.Count)
        Dim run = runs.Last()
        Assert.Equal("Example - Timed Pause", run.WorkflowName)
        Assert.True(run.EndTime >= run.StartTime AndAlso run.EndTime > 0)
        Dim events = New BusinessLayer.WorkflowReports.WorkflowReportsService().GetWorkflowReportEvents(run.WorkflowRunID).ToList()
        Assert.NotEmpty(events)
        Assert.Contains(events, Function(e) e.TaskName = "Pause")
        ' Its last row is the run's end: Completed.
        Assert.Equal("Completed", events.Last().WorkflowStatus)
        ' Its run screen, never shown, is gone: the graphic commands no longer go to it.
        Dim commands = TryCast(GetType(wfGraphicRouter).GetField("Commands", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), [Delegate])
        Assert.False(commands IsNot Nothing AndAlso commands.GetInvocationList().Any(Function(h) TypeOf h.Target Is daltaRa.Workflow_Run_2))
    End Sub

    ''' <summary>
    ''' Workflow > Run of a workflow whose pre-run validation fails: the run screen never opens,
    ''' the user is told and (answering OK) gets the workflow in the editor.
    ''' </summary>
    <Fact>
    Public Sub ARunWhoseValidationFailsDoesNotStartAndOpensTheEditor()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.RunTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' A pause whose type is not chosen: its task fails when the run is tried out.
        File.WriteAllText(Path.Combine(folder, "Pause Not Set.xml"),
            "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
            "<Racks /><SampleTable /><DeckGroups /><TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Separate""><Tasks><Task TaskID=""TKD018"" Name=""Pause"" GroupNo=""0"" TaskNo=""0""><Variables><Variable Name=""PAUSE"" Value=""*"" /></Variables></Task></Tasks></TaskGroup></TaskGroups></Workflow>")
        Call New BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)

        Dim runsBefore As Integer = WFData.UofW.WfRun.GetAll().Count()
        Dim messages As New List(Of String)
        Dim screens As New List(Of String)
        ' Answers each dialog with OK and closes the screens it shows, noting them.
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If Not f.Visible Then Continue For
                    If TypeOf f Is daltaRa.FrmDialog Then
                        messages.Add(AllText(f))
                        Msg.dialogReply = DialogResult.OK
                        f.Close()
                    ElseIf TypeOf f Is daltaRa.Editor_Workflow OrElse TypeOf f Is daltaRa.Workflow_Run_2 OrElse TypeOf f Is daltaRa.Deck_Confirm Then
                        screens.Add(f.GetType().Name)
                        If f.Modal Then f.DialogResult = DialogResult.Cancel
                    End If
                Next
            End Sub
        ' Admin logged in, as the menu is reached.
        Dim admin As DbUser = SysData.UofW.UserRepository.GetSingle("Admin")
        ActiveSession.User.Username = admin.Username
        ActiveSession.User.AccessLevelID = admin.AccessLevelID
        ActiveSession.User.LoginTime = Now
        Authority.LoadPermissions(admin.AccessLevelID)
        Dim instrument As Process = StartInstrument()
        answer.Start()
        Try
            Call New daltaRa.Main().PerformOperation(daltaRa.Main.enumOperation.Run, "Pause Not Set")
        Finally
            answer.Stop()
            ActiveSession.User.Username = String.Empty
            StopInstrument(instrument)
        End Try

        Assert.Contains(messages, Function(m) m.Contains("Pre-Run Workflow Validation failed"))
        Assert.Equal({"Editor_Workflow"}, screens.Distinct())
        Assert.Equal(runsBefore, WFData.UofW.WfRun.GetAll().Count())
    End Sub

    ''' <summary>
    ''' Workflow > Run of an Aliquot Sample from deck group 1 (vial rack at deck position 1) to deck
    ''' group 2 (vial rack at deck position 2) on a deck without the rack at position 2: the run's
    ''' deck scan names position 2 and the run stops before its task (its head is never picked up,
    ''' its plunger never moved).
    ''' </summary>
    <Fact>
    Public Sub ARunOnADeckMissingOneOfItsRacksStopsBeforeAnyTaskNamingThePosition()
        Dim messages As List(Of String) = RunLiquidTask("NP13Y", "0210", "--rack 1=0010 --rack 3=0010 --tool 3=0210:NP13Y --verbose",
            "<Task TaskID=""TKD002"" Name=""Aliquot Sample"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""NP13Y"" ToolClass=""0210"" ToolType=""MC384_150ul"" InputGroupIndex=""1"" AuxGroupIndex=""-1"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""VOLUME"" Value=""50"" /></Variables></Task>")

        Assert.Contains(messages, Function(m) m.Contains("Could not Start the Workflow") AndAlso m.Contains("deck position 2"))
        SyncLock DeckTests.Frames
            Assert.DoesNotContain("<- j,0", DeckTests.Frames)
        End SyncLock
        Assert.Empty(PlungerMoves())
    End Sub

    ''' <summary>
    ''' A remaining time over 180 s sent to the run screen's temperature panels shows in minutes on
    ''' each of them: 300 s is "5.00 min" on the second panel as on the first.
    ''' </summary>
    <Fact>
    Public Sub EachTemperaturePanelShowsARemainingTimeInMinutes()
        Dim screen As New daltaRa.Workflow_Run_2()
        screen.RackTempData.Add(New daltaRa.pnl_SimplePanel)
        screen.RackTempData.Add(New daltaRa.pnl_SimplePanel)
        screen.DisplayTempData(0, "300")
        Dim texts As String() = screen.RackTempData.Select(Function(p) p.AuxText).ToArray()
        screen.Dispose()
        Assert.Equal({"5.00 min ", "5.00 min "}, texts)
    End Sub

    ''' <summary>
    ''' The run screen's front view of the accessories at deck positions 17 and 22 (indices 16 and
    ''' 21): the one at 22 shows while a task uses it, and hides when the one at 17 shows.
    ''' </summary>
    <Fact>
    Public Sub TheAccessoryAtDeckPosition22ShowsWhileInUse()
        Dim screen As New daltaRa.Workflow_Run_2()
        screen.FrontViewWashStation = New daltaRa.pnl_SimplePanel
        screen.FrontViewAccs(1) = New daltaRa.pnl_SimplePanel With {.Visible = False}
        screen.FrontViewAccs(6) = New daltaRa.pnl_SimplePanel With {.Visible = False}
        screen.ShowAcc(21)
        Dim shown As Boolean = screen.FrontViewAccs(6).Visible
        screen.ShowAcc(16)
        Dim hidden As Boolean = Not screen.FrontViewAccs(6).Visible
        screen.Dispose()
        Assert.Equal({True, True}, {shown, hidden})
    End Sub

    ''' <summary>
    ''' The run screen's pusher drive (Foot) with a flat foot (AngleHeight 0), not turned (rotation
    ''' 0): it paints.
    ''' </summary>
    <Fact>
    Public Sub AFlatFootNotTurnedPaints()
        Using foot As New daltaRa.Foot With {.AngleHeight = 0}
            Using bitmap As New Drawing.Bitmap(foot.Width, foot.Height)
                Assert.Null(Record.Exception(Sub() foot.DrawToBitmap(bitmap, New Drawing.Rectangle(0, 0, foot.Width, foot.Height))))
            End Using
        End Using
    End Sub
End Class
