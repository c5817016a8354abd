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
    Public Sub ANewWorkflowWithDeckGroupsAndSettingsSavesAndOpensAgainUnchanged()
        Dim name As String = "Editor test " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Aliquot Sample", "Add Reagent", "Pause")
        ' A setting changed as the task's settings panel changes it (the two tool tasks have none
        ' until a tool is chosen).
        Dim variable As wfTaskVariable = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(2).Variables("PAUSE_TIME")
        variable.Value = "90"
        PlaceVialRacks()
        ' Each deck group button opens the deck group editor: a click on a rack makes a new group
        ' of it, a click on a group button takes that group; Select hands it to the task.
        SetDeckGroup(editor, 0, EnumGroupType.Input, Sub(ge) Invoke(ge, "RackSelect", 0))
        SetDeckGroup(editor, 0, EnumGroupType.Output, Sub(ge) Invoke(ge, "RackSelect", 1))
        SetDeckGroup(editor, 1, EnumGroupType.Aux, Sub(ge) Invoke(ge, "RackSelect", 2))
        SetDeckGroup(editor, 1, EnumGroupType.Output, Sub(ge) Invoke(ge, "SelectGroup", 2))
        Dim groupsOf = Function(t As wfTaskBase) {t.InputGroupIndex, t.AuxGroupIndex, t.OutputGroupIndex}
        Dim tasks = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks
        Dim groups = tasks.Select(groupsOf).ToArray()
        Assert.Equal({1, 2, 3, 2}, {groups(0)(0), groups(0)(2), groups(1)(1), groups(1)(2)})

        SaveAs(editor, name)
        editor.Dispose()
        Assert.NotNull(SysData.UofW.Workflows.GetSingleByName(name))

        ' Open: the editor loads it by name.
        Dim opened As New daltaRa.Editor_Workflow()
        ' A load that fails tells the user in message boxes: they are closed and fail the test.
        Dim told As Integer = 0
        Dim messages As Timer = WhenOpen(Of daltaRa.FrmDialog)(Sub(message)
                                                                   told += 1
                                                                   message.Close()
                                                               End Sub, True)
        opened.LoadForm(name)
        opened.Show()
        messages.Stop()
        Assert.Equal(0, told)
        Dim loaded = daltaRa.Declarations.EditWorkFlow
        Assert.Equal(name, loaded.Name)
        Assert.Equal({"Aliquot Sample", "Add Reagent", "Pause"}, loaded.TaskGroups(0).Tasks.Select(Function(t) t.Name).ToArray())
        Assert.Equal("90", loaded.TaskGroups(0).Tasks(2).Variables.First(Function(v) v.Name = variable.Name).Value)
        Assert.Equal(groups, loaded.TaskGroups(0).Tasks.Select(groupsOf).ToArray())
        Assert.Equal({"0010", "0010", "0010"}, {1, 2, 3}.Select(Function(g) loaded.DeckGroups(g).RackClassID).ToArray())
        opened.Dispose()
    End Sub

    <Fact>
    Public Sub ATaskWithoutItsDeckGroupIsListedInTheErrorList()
        Dim listed As String = ErrorsListed(NewWorkflow("Aliquot Sample"))
        Assert.Contains("The Sample Tubes are not selected for this task", listed)
        ' Headed by its task.
        Assert.Contains("1.  Aliquot Sample", listed)
    End Sub

    ''' <summary>
    ''' Add Reagent's middle deck group, its reagent sources: without it the Error List names it,
    ''' with it chosen it is not named.
    ''' </summary>
    <Fact>
    Public Sub AnAddReagentWithoutItsReagentSourcesIsListedInTheErrorList()
        Assert.Contains("The Reagent Sources are not selected for this task", ErrorsListed(NewWorkflow("Add Reagent")))
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Add Reagent")
        PlaceVialRacks()
        SetDeckGroup(editor, 0, EnumGroupType.Aux, Sub(ge) Invoke(ge, "RackSelect", 0))
        Assert.DoesNotContain("Reagent Sources", ErrorsListed(editor))
    End Sub

    ''' <summary>
    ''' A deck group's Edit Tubes & Volumes: the Tube Editor totals the volumes its tubes are set to.
    ''' </summary>
    <Fact>
    Public Sub TheTubeEditorTotalsItsTubesVolumes()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Aliquot Sample")
        PlaceVialRacks()
        Dim total As String = Nothing
        SetDeckGroup(editor, 0, EnumGroupType.Input,
            Sub(ge)
                Invoke(ge, "RackSelect", 0)
                For Each tube As daltaRa.Sampler.wfObj In daltaRa.Declarations.EditWorkFlow.DeckGroups(1).DeckObjects
                    tube.SetTubeVolume = 500
                Next
                WhenOpen(Of daltaRa.Editor_Tubes)(Sub(te)
                                                      total = CType(GetField(te, "TotalVol"), daltaRa.but_ListButton).AuxText
                                                      te.Close()
                                                  End Sub)
                Invoke(ge, "Do_EditTubes", True)
            End Sub)
        editor.Dispose()
        Assert.Equal("12 mL", total)
    End Sub

    ''' <summary>
    ''' The Tube Editor draws the racks at deck positions 1-3 side by side, each on its own mat (one
    ''' mat at the scale its tubes are drawn): none reaches into another's place.
    ''' </summary>
    <Fact>
    Public Sub TheTubeEditorDrawsEachRackOnItsOwnMat()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Aliquot Sample")
        PlaceVialRacks()
        Dim bounds As Drawing.Rectangle() = Nothing
        Dim mat As Integer = 0
        SetDeckGroup(editor, 0, EnumGroupType.Input,
            Sub(ge)
                Invoke(ge, "RackSelect", 0)
                WhenOpen(Of daltaRa.Editor_Tubes)(Sub(te)
                                                      Dim racks = CType(GetField(te, "EditRack"), daltaRa.pnl_SimplePanel())
                                                      bounds = {0, 1, 2}.Select(Function(r) racks(r).Bounds).ToArray()
                                                      mat = te.ds(55)
                                                      te.Close()
                                                  End Sub)
                Invoke(ge, "Do_EditTubes", True)
            End Sub)
        editor.Dispose()
        For r As Integer = 0 To 2
            Assert.InRange(bounds(r).Left, r * mat, (r + 1) * mat)
            Assert.InRange(bounds(r).Right, r * mat, (r + 1) * mat)
        Next
    End Sub

    ''' <summary>
    ''' The Tube Editor of a group of vial racks at deck positions 1-9, more mats than its deck
    ''' frame shows: the deck starts at its first mat, at the frame's left edge.
    ''' </summary>
    <Fact>
    Public Sub TheTubeEditorsWideDeckStartsAtItsFirstMat()
        ' The group editor that an earlier editor left, drawn for fewer racks (closing a workflow
        ' editor disposes it, as its FormClosing does).
        CType(GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.GlobalForms").GetField("ge").GetValue(Nothing), Form)?.Dispose()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Aliquot Sample")
        PlaceVialRacks()
        For position As Integer = 3 To 8
            Dim rack As daltaRa.Database.DbRack = daltaRa.Database.DeckData.gWFRacks(position)
            rack.Position = position
            rack.ClassID = "0010"
            rack.IsInstalled = True
            rack.RackClass = SysData.UofW.RackClasses.GetSingle("0010")
        Next
        Dim left As Integer = -1
        SetDeckGroup(editor, 0, EnumGroupType.Input,
            Sub(ge)
                For position As Integer = 0 To 8
                    Invoke(ge, "RackSelect", position)
                Next
                WhenOpen(Of daltaRa.Editor_Tubes)(Sub(te)
                                                      left = CType(GetField(te, "backpanel"), daltaRa.pnl_SimplePanel).Left
                                                      te.Close()
                                                  End Sub)
                Invoke(ge, "Do_EditTubes", True)
            End Sub)
        editor.Dispose()
        Assert.Equal(0, left)
    End Sub

    ''' <summary>
    ''' The Tube Editor drawn again (LoadForm a second time on the same editor): each press of its
    ''' units button changes the units once, mL to µL and back.
    ''' </summary>
    <Fact>
    Public Sub TheTubeEditorDrawnAgainChangesItsUnitsOncePerPress()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Aliquot Sample")
        PlaceVialRacks()
        Dim shown As New List(Of String)
        SetDeckGroup(editor, 0, EnumGroupType.Input,
            Sub(ge)
                Invoke(ge, "RackSelect", 0)
                WhenOpen(Of daltaRa.Editor_Tubes)(Sub(te)
                                                      te.LoadForm(ge, CType(GetField(ge, "group_data"), daltaRa.Declarations.Deck_Data), daltaRa.Declarations.SelectedGroup)
                                                      Dim units = CType(GetField(te, "butVolUnits"), daltaRa.but_SimpleButton)
                                                      For time As Integer = 1 To 2
                                                          Press(units)
                                                          shown.Add(units.Text)
                                                      Next
                                                      te.Close()
                                                  End Sub)
                Invoke(ge, "Do_EditTubes", True)
            End Sub)
        editor.Dispose()
        Assert.Equal({" µL", " mL"}, shown)
    End Sub

    ''' <summary>
    ''' Workflow > Open of a shipped workflow with a vortex mixer and a temperature controller in
    ''' the accessories area (as Resources > Accessories' Accept saves them): the load turns each
    ''' into a rack of its class, and the editor opens with the workflow.
    ''' </summary>
    <Fact>
    Public Sub AWorkflowOpensWithAccessoriesInstalled()
        SysData.UofW.Accessories.Add(daltaRa.Database.DbAccessory.Create("7505", 16, "A"))
        SysData.UofW.Accessories.Add(daltaRa.Database.DbAccessory.Create("7720", 18, "A"))
        SysData.UofW.Accessories.SaveChanges()
        Dim told As New List(Of String)
        Try
            Assert.Equal("Example - Vial Rack", OpenFromMenu("Example - Vial Rack", told))
            Assert.Empty(told)
            Assert.Equal({"7505", "7720"}, {16, 18}.Select(Function(p) daltaRa.Database.DeckData.gWFRacks(p).RackClass.ClassID).ToArray())
        Finally
            SysData.UofW.Accessories.DeleteAll_X()
            SysData.UofW.Accessories.SaveChanges()
        End Try
    End Sub

    ''' <summary>
    ''' Workflow > Open of a workflow that needs a vortex mixer, with none installed: the user is
    ''' told, and the editor, whose load failed, closes back to the menu.
    ''' </summary>
    <Fact>
    Public Sub AWorkflowThatFailsToLoadReturnsToTheMenu()
        ' The shipped vial rack workflow, its rack a vortex mixer in the accessories area.
        ImportVialRackChanged("Needs A Mixer", "Index=""0"" ClassID=""0010"" Position=""0""", "Index=""16"" ClassID=""7505"" Position=""16""")
        Dim told As New List(Of String)

        Assert.Null(OpenFromMenu("Needs A Mixer", told))
        Assert.Contains(told, Function(m) m.Contains("requires the following accessories"))
    End Sub

    ''' <summary>
    ''' Workflow > Open of a workflow whose rack class isn't installed: the user is told, answers
    ''' OK, and the editor closes back to the menu.
    ''' </summary>
    <Fact>
    Public Sub AWorkflowNeedingAnUnknownRackClassReturnsToTheMenu()
        ImportVialRackChanged("Needs Rack 9999", "ClassID=""0010""", "ClassID=""9999""")
        Dim told As New List(Of String)

        ' A message nobody sees is never answered: the load is given up after a minute.
        Using giveUp As New Threading.Timer(Sub(s) Msg.dialogReply = DialogResult.Cancel, Nothing, 60000, Threading.Timeout.Infinite)
            Assert.Null(OpenFromMenu("Needs Rack 9999", told))
        End Using
        Assert.Contains(told, Function(m) m.Contains("requires the Rack Class 9999"))
    End Sub

    ''' <summary>
    ''' A copy of the shipped vial rack workflow with one part changed, brought in as the Install:
    ''' start brings workflows in.
    ''' </summary>
    Private Shared Sub ImportVialRackChanged(name As String, from As String, [to] As String)
        Dim folder As String = Path.Combine(daltaRaSpecialFolders.RootFolderOverride, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim shipped As String = File.ReadAllText(Path.Combine(daltaRaSpecialFolders.RootFolderOverride, "Workflows", "Example - Vial Rack.xml"))
        File.WriteAllText(Path.Combine(folder, name & ".xml"), shipped.Replace(from, [to]))
        Call New daltaRa.BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
    End Sub

    ''' <summary>
    ''' System > Records, a run's report, Recover Workflow: the editor shows the workflow the run
    ''' used (its record's copy) for viewing only: none of its task group buttons is live.
    ''' </summary>
    <Fact>
    Public Sub ARunsWorkflowOpensReadOnly()
        ' The run's record holds the workflow it ran, named, as a run writes it.
        Dim ran As String = Text.Encoding.UTF8.GetString(SysData.UofW.Workflows.GetSingleByName("Example - Timed Pause").Data).Replace(" Name="""" ", " Name=""Timed Run"" ")
        Dim runID As String = "WFR" & Guid.NewGuid().ToString("N").Substring(0, 6)
        WFData.UofW.WfRun.Add(New daltaRa.Database.DbWorkflowRun With {.WorkflowRunID = runID, .WorkflowID = "WF0001", .WorkflowName = "Timed Run",
                              .WorkflowXML = Text.Encoding.UTF8.GetBytes(ran), .StartTime = DateTime.UtcNow.Ticks, .EndTime = DateTime.UtcNow.Ticks, .UserAccountID = "Admin"})
        WFData.UofW.WfRun.SaveChanges()
        Dim taskGroupButtons As String() = {"Add Task Group", "Insert Task Group", "Delete Task Group", "Duplicate Task Group", "Edit Task Group", "Move ▲", "Move ▼"}
        Dim isLive = Function(c As Control) As Boolean
                         While c IsNot Nothing
                             If Not c.Enabled OrElse Not c.Visible Then Return False
                             c = c.Parent
                         End While
                         Return True
                     End Function

        Dim view As New daltaRa.Editor_Workflow()
        view.LoadFormWithWorkflowRunID(runID, True)
        view.Show()
        Dim shown As String = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(0).Name
        Dim live As List(Of String) = FindAll(view).Where(Function(c) taskGroupButtons.Contains(c.Text) AndAlso isLive(c)).Select(Function(c) c.Text).ToList()
        view.Dispose()
        Assert.Equal("Pause", shown)
        Assert.Empty(live)
    End Sub

    ''' <summary>
    ''' Workflow > Open as the main menu runs it (Main.PerformOperation): the messages shown are
    ''' noted and closed; once the editor's page is open with no message over it, the workflow it
    ''' holds is noted and the page closed. Nothing when the page never opened so.
    ''' </summary>
    Private Shared Function OpenFromMenu(name As String, told As List(Of String)) As String
        Dim opened As String = Nothing
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick,
            Sub()
                Dim shown As List(Of Form) = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
                Dim messages As List(Of daltaRa.FrmDialog) = shown.OfType(Of daltaRa.FrmDialog)().ToList()
                For Each message As daltaRa.FrmDialog In messages
                    told.Add(AllText(message))
                    ' OK where the message has it, as the user answers.
                    Dim ok As daltaRa.but_SimpleButton = If(message.Replybut, {}).FirstOrDefault(Function(b) b IsNot Nothing AndAlso b.Text = "OK")
                    If ok Is Nothing Then message.Close() Else Invoke(message, "ReplyBut_Click", ok, EventArgs.Empty)
                Next
                Dim page As daltaRa.Editor_Workflow = shown.OfType(Of daltaRa.Editor_Workflow)().FirstOrDefault()
                If messages.Count = 0 AndAlso page IsNot Nothing AndAlso page.Modal Then
                    opened = daltaRa.Declarations.EditWorkFlow.Name
                    page.DialogResult = DialogResult.Cancel
                End If
            End Sub
        answer.Start()
        Try
            Call New daltaRa.Main().PerformOperation(daltaRa.Main.enumOperation.Edit, name)
        Finally
            answer.Dispose()
        End Try
        Return opened
    End Function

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

    ''' <summary>
    ''' A task's deck group button (input, aux or output): the deck group editor opens, choose
    ''' picks the group in it and its page menu's Select hands the group back.
    ''' </summary>
    Private Shared Sub SetDeckGroup(editor As daltaRa.Editor_Workflow, taskIndex As Integer, type As EnumGroupType, choose As Action(Of daltaRa.Editor_Groups))
        Dim button As daltaRa.but_ListButton = Find(Of daltaRa.but_ListButton)(editor, Function(b) TypeOf b.Tag Is daltaRa.Declarations.Deck_Data AndAlso
                                                     CType(b.Tag, daltaRa.Declarations.Deck_Data).TaskIndex = taskIndex AndAlso CType(b.Tag, daltaRa.Declarations.Deck_Data).GroupType = type)
        WhenOpen(Of daltaRa.Editor_Groups)(Sub(groups)
                                               choose(groups)
                                               Invoke(groups, "iFormDisplay_PageMenu_Click", Find(Of daltaRa.but_SimpleButton)(groups, "Select"), EventArgs.Empty)
                                           End Sub)
        Invoke(editor, "butGroup_Click", button, Nothing)
    End Sub

    ''' <summary>
    ''' The page menu's Errors: the text the Errors page lists; the page and the editor are closed.
    ''' </summary>
    Private Shared Function ErrorsListed(editor As daltaRa.Editor_Workflow) As String
        Dim listed As String = Nothing
        WhenOpen(Of daltaRa.ErrorDesc)(Sub(errors)
                                           listed = CType(GetField(errors, "mRtfDialog"), RichTextBox).Text
                                           errors.Back_Click(Nothing, EventArgs.Empty)
                                       End Sub)
        editor.PageMenu_Click_New(MenuButton(editor, "Errors"), EventArgs.Empty)
        editor.Dispose()
        Return listed
    End Function

    ''' <summary>
    ''' Configure Racks' Accept: three 24 x 2mL vial racks on the deck, their vials' height given
    ''' (as the tube editor gives it; a Validate checks the groups' needle offsets against it).
    ''' </summary>
    Private Shared Sub PlaceVialRacks()
        For position As Integer = 0 To 2
            Dim rack As daltaRa.Database.DbRack = daltaRa.Database.DeckData.gWFRacks(position)
            rack.Position = position
            rack.ClassID = "0010"
            rack.IsInstalled = True
            rack.RackClass = SysData.UofW.RackClasses.GetSingle("0010")
            rack.ObjHeight = 40
        Next
    End Sub

    ''' <summary>
    ''' A name with a slash in it (SysTools.IsValidFileName) is not a valid file name.
    ''' </summary>
    <Fact>
    Public Sub ANameWithASlashIsNotAValidFileName()
        Dim sysTools As Type = GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.SysTools")
        Assert.False(CBool(sysTools.GetMethod("IsValidFileName").Invoke(Nothing, {"Run 1/2"})))
    End Sub

    ''' <summary>
    ''' The page menu's Save: Selector_Workflow asks for the name, which is given.
    ''' </summary>
    Private Shared Sub SaveAs(editor As daltaRa.Editor_Workflow, name As String)
        WhenOpen(Of daltaRa.Selector_Workflow)(Sub(selector)
                                                    SetField(selector, "m_name", name)
                                                    Invoke(selector, "ReplyWith", "Save")
                                                End Sub)
        editor.PageMenu_Click_New(MenuButton(editor, "Save"), EventArgs.Empty)
    End Sub

    Private Shared Function MenuButton(editor As daltaRa.Editor_Workflow, text As String) As daltaRa.but_SimpleButton
        Return editor.but_Menu.First(Function(b) b IsNot Nothing AndAlso b.Text = text)
    End Function

    Private Shared Function Find(Of T As Control)(parent As Control, text As String) As T
        Return Find(Of T)(parent, Function(c) c.Text = text)
    End Function

    Private Shared Function Find(Of T As Control)(parent As Control, match As Func(Of T, Boolean)) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso child.Visible AndAlso match(CType(child, T)) Then Return child
            Dim found As T = Find(Of T)(child, match)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Class
