Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Tasks.Common

''' <summary>
''' The program's databases as its first start leaves them (the seed data beside the program
''' imported into an empty data folder, the task libraries registered), with the program's audit
''' trail writers on that folder: the debug lines (SysDebug's event) and the pages' entries
''' (AuditTrailsModel) keep to the first folder they were made on, which an earlier test class
''' may have removed.
''' </summary>
Public NotInheritable Class EditorDatabase
    Implements IDisposable

    Public Sub New()
        daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.App.Tests." & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProgramData"), daltaRaSpecialFolders.RootFolderOverride)
        GetType(SysDebug).GetField("ReportAuditEventDebug", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        SysDebug.methodPointerAdded = False
        SysData.debugService = New daltaRa.BusinessLayer.Debug.DebugService()
        Assert.True(AuditTrailsData.OpenAuditTrailsDatabase())
        Assert.True(SysData.OpenDatabase())
        daltaRa.Database.UofW.UofWork = SysData.UofW
        WFData.OpenDatabase("WFRunDataBase")
        GetType(daltaRa.PresentationLayer.Models.AuditTrailsModel).GetField("_auditTrailsController", BindingFlags.Static Or BindingFlags.NonPublic) _
            .SetValue(Nothing, New daltaRa.ApplicationLayer.AuditTrails.AuditTrailsController(New daltaRa.BusinessLayer.AuditTrails.AuditTrailsService()))
        Call New daltaRa.BusinessLayer.Import.ImportService().ImportAll(False)
        daltaRa.AppStartup.RefreshTasksTableData()
        ' The version a saved workflow records, as the start reads it.
        AppGlobals.softwareVersionNumber = "1.0.0.0"
    End Sub

    Private Shared Sub CopyFolder(from As String, [to] As String)
        Directory.CreateDirectory([to])
        For Each file As String In Directory.GetFiles(from)
            IO.File.Copy(file, Path.Combine([to], Path.GetFileName(file)), True)
        Next
        For Each folder As String In Directory.GetDirectories(from)
            CopyFolder(folder, Path.Combine([to], Path.GetFileName(folder)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SysData.Dispose()
        AuditTrailsData.CleanUpAfterTesting()
        WFData.CleanUpAfterTesting()
        SysData.debugService = New daltaRa.BusinessLayer.Debug.DebugService()
        Try
            Directory.Delete(daltaRaSpecialFolders.RootFolderOverride, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' The workflow editor (Workflow > New and Open) on the program's start data: the task list's
''' Add Task, the page menu's Save (through Selector_Workflow) and Error List (ErrorDesc).
''' Dialogs the editor opens are answered by a timer, as a user would.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class EditorTests
    Implements IClassFixture(Of EditorDatabase)

    Private Shared ReadOnly Program As Assembly = GetType(daltaRa.LogIn).Assembly

    Public Sub New(fixture As EditorDatabase)
        Dim admin = SysData.UofW.UserRepository.GetSingle("Admin")
        ActiveSession.User.Username = admin.Username
        ActiveSession.User.LoginTime = DateTime.Now
        Authority.LoadPermissions(admin.AccessLevelID)
        ' The page sizes the base form sets at the start.
        Dim settings As Type = Program.GetType("daltaRa.SystemSettings")
        settings.GetMethod("UpdateCommonSettings").Invoke(Nothing, Nothing)
        settings.GetMethod("SetScreenSize").Invoke(Nothing, Nothing)
        Program.GetType("daltaRa.Header_New").GetMethod("SetSize_New").Invoke(Nothing, New Object() {New Form(), False, False, False, True})
    End Sub

    <Fact>
    Public Sub ANewWorkflowOfTwoTasksSavesAndOpensAgainUnchanged()
        Dim name As String = "Editor test " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Pause", "Prompt")
        Dim task As wfTaskBase = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(0)
        ' A setting changed as the task's settings panel changes it.
        Dim variable As wfTaskVariable = task.Variables("PAUSE_TIME")
        Dim value As String = "90"
        variable.Value = value

        ' Save asks Selector_Workflow for the name.
        WhenOpen(Of daltaRa.Selector_Workflow)(Sub(selector)
                                                    SetField(selector, "m_name", name)
                                                    Invoke(selector, "ReplyWith", "Save")
                                                End Sub)
        editor.PageMenu_Click_New(MenuButton(editor, "Save"), EventArgs.Empty)
        editor.Dispose()
        Assert.NotNull(SysData.UofW.Workflows.GetSingleByName(name))

        ' Open: the editor loads it by name.
        Dim opened As New daltaRa.Editor_Workflow()
        opened.LoadForm(name)
        opened.Show()
        Dim loaded = daltaRa.Declarations.EditWorkFlow
        Assert.Equal(name, loaded.Name)
        Assert.Equal(1, loaded.TaskGroups.Count)
        Assert.Equal({"Pause", "Prompt"}, loaded.TaskGroups(0).Tasks.Select(Function(t) t.Name).ToArray())
        Assert.Equal(value, loaded.TaskGroups(0).Tasks(0).Variables.First(Function(v) v.Name = variable.Name).Value)
        opened.Dispose()
    End Sub

    <Fact>
    Public Sub ATaskWithoutItsDeckGroupIsListedInTheErrorList()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Aliquot Sample")
        Dim listed As String = Nothing
        WhenOpen(Of daltaRa.ErrorDesc)(Sub(errors)
                                           listed = CType(GetField(errors, "mRtfDialog"), RichTextBox).Text
                                           errors.Back_Click(Nothing, EventArgs.Empty)
                                       End Sub)
        editor.PageMenu_Click_New(MenuButton(editor, "Errors"), EventArgs.Empty)
        editor.Dispose()
        Assert.Contains("The Sample Tubes are not selected for this task", listed)
    End Sub

    ''' <summary>
    ''' Workflow > New: the editor opens with a task group and its task list; each task is chosen
    ''' in the list and added, then the list is closed.
    ''' </summary>
    Private Shared Function NewWorkflow(ParamArray taskNames As String()) As daltaRa.Editor_Workflow
        Dim editor As New daltaRa.Editor_Workflow()
        editor.LoadForm()
        editor.Show()
        For Each taskName As String In taskNames
            editor.butTaskList_Click(Find(Of daltaRa.but_ListButton)(editor, taskName), Nothing)
            editor.ButListFunc_Click(Find(Of daltaRa.but_SimpleButton)(editor, "Add Task"), EventArgs.Empty)
        Next
        editor.ButListFunc_Click(Find(Of daltaRa.but_SimpleButton)(editor, "Close"), EventArgs.Empty)
        Return editor
    End Function

    Private Shared Function MenuButton(editor As daltaRa.Editor_Workflow, text As String) As daltaRa.but_SimpleButton
        Return editor.but_Menu.First(Function(b) b IsNot Nothing AndAlso b.Text = text)
    End Function

    ''' <summary>
    ''' Answers the next dialog of type T once it shows.
    ''' </summary>
    Private Shared Sub WhenOpen(Of T As Form)(answer As Action(Of T))
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   answer(dialog)
                               End Sub
        timer.Start()
    End Sub

    Private Shared Function Find(Of T As Control)(parent As Control, text As String) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso child.Visible AndAlso child.Text = text Then Return child
            Dim found As T = Find(Of T)(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Shared Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Private Shared Function GetField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    Private Shared Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(target, value)
    End Sub
End Class
