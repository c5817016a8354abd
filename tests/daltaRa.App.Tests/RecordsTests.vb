Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.BusinessLayer.AuditTrails
Imports daltaRa.BusinessLayer.Debug
Imports daltaRa.BusinessLayer.Import
Imports daltaRa.BusinessLayer.WorkflowReports
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Database.WorkflowReports

''' <summary>
''' The program's databases as a first start leaves them, Admin logged in, with a run's record and
''' report events (as a run writes them) and audit entries of today and of yesterday.
''' </summary>
Public NotInheritable Class RecordsDatabase
    Implements IDisposable

    Public Const RunID As String = "WFR0014"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.App.Tests." & Guid.NewGuid().ToString("N"))

    Public Sub New()
        daltaRaSpecialFolders.RootFolderOverride = Folder
        ' As the program's start does, a fault in a window's event is handled and the window goes on.
        AddHandler Application.ThreadException, AddressOf Handled
        CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProgramData"), Folder)
        ' The program hands its debug lines to the first audit trail service it makes (SysDebug's
        ' event); one left by a class before may write to a folder since removed.
        GetType(SysDebug).GetField("ReportAuditEventDebug", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        SysDebug.methodPointerAdded = False
        ' A class before may have let the database go (SysData.Dispose drops its debug log).
        SysData.debugService = New DebugService()
        Assert.True(AuditTrailsData.OpenAuditTrailsDatabase())
        ' The pages' audit trail model keeps the service it made first, on the audit trail database
        ' of a class before; it writes to this folder's.
        Dim controller As Object = GetType(daltaRa.PresentationLayer.Models.AuditTrailsModel).GetField("_auditTrailsController", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        CType(controller.GetType().GetField("_auditTrailsService", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(controller), AuditTrailsService).m_dbUnitOfWorkAuditTrails = New DbUnitOfWorkAuditTrails()
        Assert.True(SysData.OpenDatabase())
        daltaRa.Database.UofW.UofWork = SysData.UofW
        WFData.OpenDatabase("WFRunDataBase")
        Call New ImportService().ImportAll(False)

        ' As the log-in leaves Admin's session.
        Dim admin As DbUser = SysData.UofW.UserRepository.GetSingle("Admin")
        ActiveSession.User.Username = admin.Username
        ActiveSession.User.AccessLevelID = admin.AccessLevelID
        ActiveSession.User.LoginTime = Now
        ' The permissions a class before cached for this level came from its own folder's data;
        ' loading no level first clears them.
        Authority.LoadPermissions(-1)
        Authority.LoadPermissions(admin.AccessLevelID)

        Dim started As Long = DateTime.UtcNow.AddMinutes(-5).Ticks
        WFData.UofW.WfRun.Add(New DbWorkflowRun With {.WorkflowRunID = RunID, .WorkflowID = "WF0001", .WorkflowName = "Records Run",
                                                      .WorkflowXML = New Byte() {}, .StartTime = started, .EndTime = DateTime.UtcNow.Ticks, .UserAccountID = "Admin"})
        WFData.UofW.WfRun.SaveChanges()
        Dim reports As New WorkflowReportsService()
        For Each relay As Integer In {1, 2}
            reports.AddWFReportEvent(New DbWorkflowReportEvent With {
                .TimeStamp = started + relay, .WorkflowRunId = RunID, .WorkflowStatus = "Running", .WorkflowProcess = "Workflow Core",
                .TaskGroupIndex = relay - 1, .TaskIndex = 0, .TaskName = "IO Control", .TaskProcedure = "IO Control",
                .TaskProcedureAction = "Send Relay Signal", .TaskProcedureActionElement = "Relay " & relay,
                .WorkflowReportEventDetails = "Relay " & relay & " sent"})
        Next
        reports.SaveWFReportEvents()

        Using audits As New DbUnitOfWorkAuditTrails(AuditTrailsData.Database())
            For Each day As DateTime In {DateTime.Today.AddDays(-1).AddHours(12), DateTime.Now}
                Dim audit As DbAuditTrails = DbAuditTrails.Create()
                audit.TimeStamp = day.ToUniversalTime().Ticks
                audit.UserName = "Admin"
                audit.Action = "Navigate"
                audit.Description = "Records14 entry of " & day.ToString("dd/MM/yyyy")
                audits.AuditTrails.Add(audit)
            Next
            audits.AuditTrails.SaveChanges()
        End Using
    End Sub

    Private Shared Sub Handled(sender As Object, e As Threading.ThreadExceptionEventArgs)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Application.ThreadException, AddressOf Handled
        ActiveSession.User.Username = String.Empty
        SysData.Dispose()
        AuditTrailsData.CleanUpAfterTesting()
        WFData.CleanUpAfterTesting()
        ' The debug log keeps this folder's audit trail database; the rest of the folder goes.
        SysData.debugService = New DebugService()
        For Each subfolder As String In Directory.GetDirectories(Folder)
            If Not String.Equals(subfolder, daltaRaSpecialFolders.AuditTrailsDatabaseFolder) Then Directory.Delete(subfolder, True)
        Next
    End Sub
End Class

''' <summary>
''' Answers the dialogs a page opens as a user would: a save dialog saves its file under the name
''' it offers in the given folder, a message takes the first of the given replies it offers, and
''' any other form is handed to Other.
''' </summary>
Friend NotInheritable Class Answers
    Implements IDisposable

    Private ReadOnly timer As New Timer With {.Interval = 200}
    Private ReadOnly folder As String
    Private ReadOnly replies As String()
    Private ReadOnly saved As New HashSet(Of Form)
    Public Other As Action(Of Form)

    Public Sub New(folder As String, ParamArray replies As String())
        Me.folder = folder
        Me.replies = replies
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each form As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
            If form.Text = "Save As" Then
                ' Once, and after this tick: its Save may ask a question of its own, which a later
                ' tick answers (Other).
                If Not saved.Add(form) Then Continue For
                ' The file name box comes after the file type box.
                Dim name As ComboBox = FindAll(form).OfType(Of ComboBox)().Last(Function(c) c.Text.Contains("."))
                name.Text = Path.Combine(folder, Path.GetFileName(name.Text))
                Dim save As Button = FindAll(form).OfType(Of Button)().First(Function(b) b.Text = "Save")
                form.BeginInvoke(Sub() save.PerformClick())
            ElseIf TypeOf form Is daltaRa.FrmDialog Then
                Dim reply As daltaRa.but_SimpleButton = FindAll(form).OfType(Of daltaRa.but_SimpleButton)().FirstOrDefault(Function(b) b.Visible AndAlso replies.Contains(b.Text))
                If reply IsNot Nothing Then GetType(daltaRa.FrmDialog).GetMethod("ReplyBut_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {reply, EventArgs.Empty})
            ElseIf Other IsNot Nothing Then
                Other(form)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

''' <summary>
''' System > Records: the run reports list opens a run's report, which exports to CSV and PDF; the
''' audit trail searches by phrase and exports a day; Export writes the records chosen.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class RecordsTests
    Implements IClassFixture(Of RecordsDatabase)

    Private ReadOnly fixture As RecordsDatabase

    Public Sub New(fixture As RecordsDatabase)
        Me.fixture = fixture
    End Sub

    Private Shared Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target), T)
    End Function

    Private Shared Function Rows(grid As DataGridView) As List(Of String)
        Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow) _
            .Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value)))).ToList()
    End Function

    Private Function NewFolder() As String
        Dim folder As String = Path.Combine(fixture.Folder, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub TheReportsListShowsTheRunAndViewReportOpensItsEvents()
        Dim shown As List(Of String) = Nothing
        Using selector As New daltaRa.Selector_Reports(), answers As New Answers(fixture.Folder)
            selector.LoadForm(Nothing)
            selector.Show()
            Assert.Contains(Rows(Field(Of DataGridView)(selector, "dgvRuns")), Function(r) r.StartsWith(RecordsDatabase.RunID & "|Records Run|Admin|"))

            answers.Other = Sub(form)
                                Dim viewer = TryCast(form, daltaRa.Viewer_WorkflowReports)
                                If viewer Is Nothing OrElse shown IsNot Nothing Then Return
                                shown = Rows(Field(Of DataGridView)(viewer, "dataGridView"))
                                viewer.BeginInvoke(Sub() viewer.Back_Click(viewer.but_back_new, EventArgs.Empty))
                            End Sub
            selector.PageMenu_Click_New(New daltaRa.but_SimpleButton With {.Tag = "View"}, EventArgs.Empty)
        End Using

        Assert.Equal(2, shown.Count)
        Assert.Contains("Relay 2", shown(1))
    End Sub

    <Fact>
    Public Sub ARunsReportExportsToCsvAndPdfWithItsEvents()
        Dim folder As String = NewFolder()
        Dim run As New FileList.WorkflowRunListItem With {.WorkflowRunID = RecordsDatabase.RunID, .WorkflowName = "Records Run"}
        Using viewer As New daltaRa.Viewer_WorkflowReports(), answers As New Answers(folder, "No")
            viewer.Loadform(Nothing, run)
            viewer.Show()
            For Each format As String In {"csv", "pdf"}
                viewer.PageMenu_Click_New(New daltaRa.but_SimpleButton With {.Tag = format}, EventArgs.Empty)
            Next
        End Using

        Dim csv As String() = IO.File.ReadAllLines(Directory.GetFiles(folder, "*.csv").Single())
        Assert.Equal(3, csv.Length)
        Assert.Contains("Relay 1 sent", csv(1))
        Assert.Contains("Relay 2 sent", csv(2))
        Dim pdf As String = Directory.GetFiles(folder, "*.pdf").Single()
        Assert.StartsWith(RecordsDatabase.RunID & "_Records Run_", Path.GetFileName(pdf))
        Assert.Contains("Relay 2 sent", PdfText(pdf))
    End Sub

    ''' <summary>
    ''' With electronic signatures on, a run's report offers Show Signatures and Sign.
    ''' </summary>
    <Fact>
    Public Sub WithElectronicSignaturesOnAReportOffersShowSignaturesAndSign()
        Dim run As New FileList.WorkflowRunListItem With {.WorkflowRunID = RecordsDatabase.RunID, .WorkflowName = "Records Run"}
        Dim signatures As DbSetting = SysData.UofW.Settings.GetSingle("Electronic_Signatures")
        signatures.BoolValue = True
        Try
            Using viewer As New daltaRa.Viewer_WorkflowReports()
                viewer.Loadform(Nothing, run)
                viewer.Show()
                Dim captions As List(Of String) = viewer.butMenu.Where(Function(b) b IsNot Nothing).Select(Function(b) b.Text).ToList()
                Assert.Contains("Show Signatures", captions)
                Assert.Contains("Sign", captions)
                viewer.Back_Click(viewer.but_back_new, EventArgs.Empty)
            End Using
        Finally
            signatures.BoolValue = False
        End Try
    End Sub

    <Fact>
    Public Sub AnAuditSearchByPhraseShowsOnlyTheMatchingRowsOfTheDay()
        Using viewer As New daltaRa.Viewer_AuditTrails()
            viewer.Loadform(Nothing)
            viewer.Show()
            Dim grid As DataGridView = Field(Of DataGridView)(viewer, "dgvAuditTrails")
            Assert.True(Rows(grid).Count > 1)

            viewer.GetType().GetMethod("UpdateSearchResults", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(viewer, {"Records14"})
            Assert.Contains("|Records14 entry of " & DateTime.Today.ToString("dd/MM/yyyy") & "|", Assert.Single(Rows(grid)))

            viewer.Back_Click(viewer.but_back_new, EventArgs.Empty)
        End Using
    End Sub

    <Fact>
    Public Sub TheAuditExportWritesTheRowsOfTheDayChosen()
        Dim folder As String = NewFolder()
        ' The viewer shows the export's messages (its graphic command handler), as in the program.
        Using viewer As New daltaRa.Viewer_AuditTrails(), answers As New Answers(folder, "OK")
            viewer.Loadform(Nothing)
            Using exporter As New daltaRa.PresentationLayer.Views.AuditTrailsExporterForm(DateTime.Today.AddDays(-1))
                ' The day picked in the single-day mode, which the end date follows.
                Field(Of DateTimePicker)(exporter, "startDatePicker").Value = DateTime.Today
                exporter.GetType().GetMethod("Export_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(exporter, {exporter, EventArgs.Empty})
            End Using
            viewer.Back_Click(viewer.but_back_new, EventArgs.Empty)
        End Using

        ' Its records, a description may run over several lines.
        Dim records As New List(Of String())
        Using csv As New FileIO.TextFieldParser(Directory.GetFiles(folder, "AuditTrail_*.csv").Single()) With {.Delimiters = {","}}
            While Not csv.EndOfData
                records.Add(csv.ReadFields())
            End While
        End Using
        Assert.True(records.Count > 2)
        Assert.All(records.Skip(1), Sub(record) Assert.StartsWith(DateTime.Today.ToString("dd/MM/yyyy"), record(0)))
        Assert.Contains(records, Function(record) record.Contains("Records14 entry of " & DateTime.Today.ToString("dd/MM/yyyy")))
    End Sub

    <Fact>
    Public Sub TheAuditViewerShowsTheRowsOfTheDayPicked()
        Using viewer As New daltaRa.Viewer_AuditTrails()
            viewer.Loadform(Nothing)
            viewer.Show()
            Dim grid As DataGridView = Field(Of DataGridView)(viewer, "dgvAuditTrails")
            Dim picker As DateTimePicker = Field(Of DateTimePicker)(viewer, "dtp")
            For Each day As DateTime In {DateTime.Today.AddDays(-1), DateTime.Today}
                ' As the calendar sets the day picked.
                picker.Value = day.Add(picker.Value.TimeOfDay)
                Assert.Contains("|Records14 entry of " & day.ToString("dd/MM/yyyy") & "|", Assert.Single(Rows(grid), Function(r) r.Contains("|Records14 entry of ")))
            Next
            viewer.Back_Click(viewer.but_back_new, EventArgs.Empty)
        End Using
    End Sub

    <Fact>
    Public Sub TheAuditPdfExportedTwiceToOneFileHoldsTheRowsBothTimes()
        Dim folder As String = NewFolder()
        Using viewer As New daltaRa.Viewer_AuditTrails(), answers As New Answers(folder, "OK")
            ' Mono's save dialog asks whether to overwrite the file saved before.
            answers.Other = Sub(form) If form.Text = "Save" Then form.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
            viewer.Loadform(Nothing)
            Using exporter As New daltaRa.PresentationLayer.Views.AuditTrailsExporterForm(DateTime.Today)
                Field(Of ComboBox)(exporter, "exportFormatComboBox").SelectedItem = "PDF"
                For Each export As Integer In {1, 2}
                    exporter.GetType().GetMethod("Export_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(exporter, {exporter, EventArgs.Empty})
                    Assert.Contains("Records14 entry of " & DateTime.Today.ToString("dd/MM/yyyy"), PdfText(Directory.GetFiles(folder, "AuditTrail_*.pdf").Single()))
                Next
            End Using
            viewer.Back_Click(viewer.but_back_new, EventArgs.Empty)
        End Using
    End Sub

    <Fact>
    Public Sub TheExportPageWritesTheRecordsOfTheDaysChosen()
        Dim export As String = Path.Combine(daltaRaSpecialFolders.OutputFolder, "Export")
        Using closer As Timer = WhenOpen(Of daltaRa.CSPopup.FrmDialog)(Sub(d) d.Close(), True), page As New daltaRa.Exporter()
            page.Loadform(Nothing)
            page.Show()
            Dim form As Control = Field(Of Control)(page, "frmExport")
            For Each caption As String In {"Date Range", "Export"}
                form.Controls.OfType(Of Button)().Single(Function(b) b.Text = caption).PerformClick()
            Next
            page.Back_Click(page.but_back_new, EventArgs.Empty)
        End Using

        Dim reports As String() = IO.File.ReadAllLines(Path.Combine(export, "WorkflowReports.csv"))
        Assert.Equal(3, reports.Length)
        Assert.Contains("Relay 2 sent", reports(2))
        Dim audits As String() = IO.File.ReadAllLines(Path.Combine(export, "AuditTrails.csv"))
        Assert.Contains(audits, Function(line) line.EndsWith("Records14 entry of " & DateTime.Today.ToString("dd/MM/yyyy")))
        Assert.DoesNotContain(audits, Function(line) line.Contains("Records14 entry of " & DateTime.Today.AddDays(-1).ToString("dd/MM/yyyy")))
        Assert.Contains("Relay 2 sent", PdfText(Path.Combine(export, "WorkflowReports.pdf")))
        Assert.True(IO.File.Exists(Path.Combine(export, "AuditTrails.pdf")))
        Assert.True(IO.File.Exists(Path.Combine(export, "Workflows", "Example - Vial Rack.xml")))
    End Sub

    ''' <summary>
    ''' An Export of days without records after one of all dates leaves no PDF of other days, and
    ''' each Export says it completed.
    ''' </summary>
    <Fact>
    Public Sub AnExportOfDaysWithoutRecordsLeavesNoPdfOfTheExportBefore()
        Dim export As String = Path.Combine(daltaRaSpecialFolders.OutputFolder, "Export")
        Dim messages As New List(Of String)
        Using closer As Timer = WhenOpen(Of daltaRa.CSPopup.FrmDialog)(Sub(d)
                                                                            messages.Add(AllText(d))
                                                                            d.Close()
                                                                        End Sub, True), page As New daltaRa.Exporter()
            page.Loadform(Nothing)
            page.Show()
            Dim form As Control = Field(Of Control)(page, "frmExport")
            Dim click As Action(Of String) = Sub(caption) form.Controls.OfType(Of Button)().Single(Function(b) b.Text = caption).PerformClick()
            click("All Dates")
            click("Export")
            Assert.Contains("Relay 2 sent", PdfText(Path.Combine(export, "WorkflowReports.pdf")))
            click("Date Range")
            For Each picker As String In {"dtpFrom", "dtpTo"}
                Field(Of DateTimePicker)(form, picker).Value = DateTime.Today.AddDays(-3)
            Next
            click("Export")
            page.Back_Click(page.but_back_new, EventArgs.Empty)
        End Using

        Assert.Single(IO.File.ReadAllLines(Path.Combine(export, "WorkflowReports.csv")))
        Assert.False(IO.File.Exists(Path.Combine(export, "WorkflowReports.pdf")))
        Assert.False(IO.File.Exists(Path.Combine(export, "AuditTrails.pdf")))
        Assert.Equal(2, messages.Where(Function(m) m.Contains("Export Completed")).Count())
    End Sub

    ''' <summary>
    ''' The text of a PDF's content streams, inflated.
    ''' </summary>
    Private Shared Function PdfText(file As String) As String
        Dim reader As New iTextSharp.text.pdf.PdfReader(file)
        Dim text As New System.Text.StringBuilder()
        For page As Integer = 1 To reader.NumberOfPages
            text.Append(System.Text.Encoding.ASCII.GetString(reader.GetPageContent(page)))
        Next
        reader.Close()
        Return text.ToString()
    End Function
End Class
