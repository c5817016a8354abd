Imports System.Diagnostics
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Sampler

''' <summary>
''' Workflow runs (issue 12) on the program started on an empty data folder, against the
''' instrument stand-in as the demo dongle, reached as the program's port COM7.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class RunTests
    Implements IClassFixture(Of StartFixture)

    Private Const Port As Integer = 7

    Private Shared Function StartInstrument() As Process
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

    Private Shared Sub StopInstrument(instrument As Process)
        daltaRaSampler.Instance.SerialPortClose()
        instrument.Kill()
        instrument.WaitForExit()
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
    End Sub
End Class
