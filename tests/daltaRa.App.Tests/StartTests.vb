Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' The program's start (My.MyApplication's Startup: splash, audit trail, main, help and reports
''' databases, the shipped data imported) run once on an empty data folder.
''' </summary>
Public Class StartFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "daltaRa.App.Tests." & Guid.NewGuid().ToString("N"))
    ''' <summary>The updates folder the start is given, as the Updates Manager gives it ("Install:&lt;folder&gt;").</summary>
    Public ReadOnly Updates As String = Root & ".Updates"

    Public Sub New()
        daltaRaSpecialFolders.RootFolderOverride = Root
        Directory.CreateDirectory(Root)
        Directory.CreateDirectory(Path.Combine(Updates, "ToolClasses"))
        File.WriteAllText(Path.Combine(Updates, "Tool-1000ul.tcls"), "[TOOLCLASS]" & vbLf & "CLASS=1000" & vbLf & "VERSION=1" & vbLf & "ID=1000uL Syringe" & vbLf & "TYPE=LH_Syringe" & vbLf & "*END" & vbLf)
        ' A class on EditorDatabase before this one leaves the debug lines on its removed folder
        ' (each save there is retried without end): this start hooks them anew.
        GetType(SysDebug).GetField("ReportAuditEventDebug", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        SysDebug.methodPointerAdded = False

        Dim program As Assembly = GetType(daltaRa.LogIn).Assembly
        Dim appType As Type = program.GetType("daltaRa.My.MyApplication")
        Dim app As Object = Activator.CreateInstance(appType, True)
        Dim startup As MethodInfo = appType.GetMethod("MyApplication_Startup", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim start As Action =
            Sub()
                startup.Invoke(app, New Object() {app, New ApplicationServices.StartupEventArgs(New ReadOnlyCollection(Of String)(New List(Of String) From {"Install:" & Updates}))})

                ' Main closes the splash once it shows; here nothing else does.
                For Each splash As daltaRa.SplashScreen1 In System.Windows.Forms.Application.OpenForms.OfType(Of daltaRa.SplashScreen1)().ToList()
                    splash.Close()
                Next
            End Sub
        ' The start names its thread, which a thread takes once: a later start runs on a thread of its own.
        If Threading.Thread.CurrentThread.Name Is Nothing Then
            start()
        Else
            Dim other As New Threading.Thread(Sub() start())
            other.SetApartmentState(Threading.ApartmentState.STA)
            other.Start()
            other.Join()
        End If
        ' And the pages' audit entries, on this start's folder.
        GetType(daltaRa.PresentationLayer.Models.AuditTrailsModel).GetField("_auditTrailsController", BindingFlags.Static Or BindingFlags.NonPublic) _
            .SetValue(Nothing, New daltaRa.ApplicationLayer.AuditTrails.AuditTrailsController(New daltaRa.BusinessLayer.AuditTrails.AuditTrailsService()))
        ' And the run's report writers, which the commands, the sampler and the popups each make once
        ' (an earlier class, on a folder of its own, may have made them).
        For Each holder As Type In {GetType(daltaRa.Commands.CommandBase), GetType(daltaRa.Sampler.AccessoryRead), GetType(daltaRa.CSPopup.Helpers)}
            holder.GetField("_workflowReportsService", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, New daltaRa.BusinessLayer.WorkflowReports.WorkflowReportsService())
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Updates) Then Directory.Delete(Updates, True)
        SysData.Dispose()
        ' Dispose drops the debug log a later start writes to.
        SysData.debugService = New BusinessLayer.Debug.DebugService()
        AuditTrailsData.CleanUpAfterTesting()
        WFData.CleanUpAfterTesting()
        If Environment.GetEnvironmentVariable("KEEP_TEST_DATA") Is Nothing Then
            ' The help database and the debug and audit logs stay open for the process (a later start
            ' finds them open): their folders stay.
            Try
                For Each folder As String In Directory.GetDirectories(Root)
                    If Not {"Help", "AuditTrails", "Audit", "Debug"}.Contains(Path.GetFileName(folder)) Then Directory.Delete(folder, True)
                Next
            Catch ex As IOException
            End Try
        End If
    End Sub
End Class

<Collection("ProgramDataFolder")>
Public Class StartTests
    Implements IClassFixture(Of StartFixture)

    Private ReadOnly fixture As StartFixture

    Public Sub New(fixture As StartFixture)
        Me.fixture = fixture
    End Sub

    <Fact>
    Public Sub TheStartCreatesAndFillsTheDatabases()
        For Each db As String In {Path.Combine("Database", "daltaRa.sdf"),
                                  Path.Combine("AuditTrails", "daltaRaAuditTrails.sdf"),
                                  Path.Combine("Help", "daltaRaHelp.sdf"),
                                  Path.Combine("Reports", "WFRunDataBase.sdf")}
            Assert.True(File.Exists(Path.Combine(fixture.Root, db)), db)
        Next

        Dim uofw = SysData.UofW
        ' The shipped settings, users and classes.
        Assert.True(uofw.Settings.GetAll().Count() > 100)
        Assert.Equal("1", uofw.Settings.GetSingle("User_Accounts_Access_Levels").Value)
        Assert.True(uofw.UserRepository.ContainsUserName("Admin"))
        Assert.True(uofw.UserRepository.ContainsUserName("DefaultUser"))
        Assert.True(uofw.Permissions.GetAll().Any())
        Assert.True(uofw.UserAccessLevels.GetAll().Any())
        Assert.True(uofw.ToolClasses.GetAll().Any())
        Assert.True(uofw.RackClasses.GetAll().Any())
        ' The task libraries beside the program.
        Assert.True(uofw.Tasks.GetAll().Any())
        ' The help pages and the audit trail descriptions.
        Assert.True(HelpData.UofW.Help.GetAll().Any())
        Using audits As New DbUnitOfWorkAuditTrails(AuditTrailsData.Database())
            Assert.True(audits.AuditTrailDescriptions.GetAll().Any())
            Assert.True(audits.AuditTrails.GetAll().Any())
        End Using
        ' This version is recorded as the last run.
        Assert.Equal(AppGlobals.softwareVersionNumber, uofw.Settings.GetSingle("LastRunSoftwareVersion").Value)
    End Sub

    <Fact>
    Public Sub TheStartGivenAnUpdatesFolderImportsItsToolClassAndLeavesNothingToFindAgain()
        Dim imported As DbToolClass = SysData.UofW.ToolClasses.GetSingle("1000")
        Assert.Equal("1000uL Syringe", imported.Description)
        ' The file and its emptied class folder go, so the next start finds no updates.
        Assert.Empty(Directory.GetFileSystemEntries(fixture.Updates))
    End Sub

    ''' <summary>
    ''' The import's Admin account, as the log-in form takes it at the first start: its temporary
    ''' password, then a new password of the set format.
    ''' </summary>
    <Fact>
    Public Sub TheDefaultAccountLogsInAndAWrongPasswordIsRefused()
        ' Main's load measures the screen before its log-in; the page menus take their height
        ' from that measure once, for the whole run.
        Using main As New Form()
            GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.Header_New").GetMethod("SetSize_New").Invoke(Nothing, {main, False, True, True, True})
        End Using
        Dim login As New daltaRa.LogIn()
        login.LoadForm(Nothing, daltaRa.LogIn.EnumLoginType.StartupLogin)
        Invoke(login, "UserSelected", "Admin", False)

        ' Each check as the form makes it when a password is entered.
        Assert.False(Invoke(login, "CheckUserPassword", "wrong", True))
        Assert.Equal("ERROR", CType(GetField(login, "pnlHead"), Control).Text)
        Assert.True(Invoke(login, "CheckUserPassword", "admin", True))

        SetField(login, "PassWord", "admin")
        SetField(login, "PassWord_new", "Daltara01")
        SetField(login, "PassWord_confirm", "Daltara01")
        login.ButMainFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "LogIn"}, EventArgs.Empty)
        Assert.Equal("Admin", ActiveSession.User.Username)
        Assert.Equal(CInt(EnumUserStatus.ActiveUser), SysData.UofW.UserRepository.GetSingle("Admin").Status)

        ' The next log-in asks for the password set.
        Dim again As New daltaRa.LogIn()
        again.LoadForm(Nothing, daltaRa.LogIn.EnumLoginType.StartupLogin)
        Invoke(again, "UserSelected", "Admin", False)
        Assert.False(Invoke(again, "CheckUserPassword", "Daltara02", False))
        Assert.True(Invoke(again, "CheckUserPassword", "Daltara01", False))
    End Sub

    ''' <summary>
    ''' On the main menu, Resources > Accessories, then Back on the accessories page: the main menu
    ''' comes back with its header, titled Main Menu, shown again.
    ''' </summary>
    <Fact>
    Public Sub BackFromTheAccessoriesPageShowsTheMainMenuHeaderAgain()
        ' Logged in: the main menu's start asks for no log-in.
        ActiveSession.User.Username = "Admin"
        Dim main As New daltaRa.Main()
        Using New DialogCloser()
            main.LoadForm(Nothing)
            main.Show()
            Invoke(main, "MainMenu_Click", CType(GetField(main, "but_Main"), Array).GetValue(1), Nothing)
            Dim back As Timer = WhenOpen(Of daltaRa.Deck_Accessories)(Sub(page) page.Back_Click(page.but_back_new, EventArgs.Empty))
            Invoke(main, "SubMenu_Click", CType(GetField(main, "But_SubMenu"), Array).GetValue(2), EventArgs.Empty)
            back.Dispose()
        End Using
        Dim shown As Boolean = main.Header_new.Visible
        main.Dispose()
        ActiveSession.User.Username = String.Empty
        Assert.True(shown)
        Assert.Equal("Main Menu", main.Header_new.Text)
    End Sub
End Class
