Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Tasks.Common

''' <summary>
''' The workflow editor's task settings panel: a setting row pressed opens its keypad or list and
''' keeps the value entered, and "Select a tool" gives a liquid task a shipped tool.
''' </summary>
Partial Public Class EditorTests

    <Fact>
    Public Sub SettingsEnteredOnTheirRowsAreSavedWithTheWorkflow()
        Dim name As String = "Editor settings test " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Vortex Mix", "Pause")
        ' Vortex Mix opens only with its tubes chosen: a vortex mixer rack on the deck.
        Dim rack As daltaRa.Database.DbRack = daltaRa.Database.DeckData.gWFRacks(0)
        rack.Position = 0
        rack.ClassID = "0030"
        rack.IsInstalled = True
        rack.RackClass = SysData.UofW.RackClasses.GetSingle("0030")
        SetDeckGroup(editor, 0, EnumGroupType.Output, Sub(ge) Invoke(ge, "RackSelect", 0))

        ' A choice with logic lays the rows out again; each row still opens its keypad or list once.
        OpenTask(editor, "Vortex Mix")
        WhenOpen(Of daltaRa.DropDownList)(Sub(list) Invoke(list, "Item_Click", Find(Of daltaRa.but_ListButton)(list, "4 Pin"), Nothing))
        Press(SettingRow(editor, "Vortex Mixer Type"))
        ' A number: the keypad opens on the row, the value is typed and entered.
        Dim keypads As Integer = 0
        Dim typing As Timer = WhenOpen(Of daltaRa.KB_Numeric)(Sub(keypad)
                                                                  keypads += 1
                                                                  For Each key As String In {"1", "2", "0", "Enter"}
                                                                      Invoke(keypad, "but_Click", Find(Of daltaRa.but_KB_Button)(keypad, Function(b) b.Text.Trim() = key), EventArgs.Empty)
                                                                  Next
                                                              End Sub, True)
        Press(SettingRow(editor, "Vortex Mix Time"))
        typing.Stop()
        Assert.Equal(1, keypads)

        ' A choice: the list opens on the row and the item is chosen.
        OpenTask(editor, "Pause")
        WhenOpen(Of daltaRa.DropDownList)(Sub(list) Invoke(list, "Item_Click", Find(Of daltaRa.but_ListButton)(list, "Pause Time"), Nothing))
        Press(SettingRow(editor, "Select Pause Type:"))

        SaveAs(editor, name)
        editor.Dispose()

        Dim opened As New daltaRa.Editor_Workflow()
        opened.LoadForm(name)
        opened.Show()
        Dim tasks = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks
        Assert.Equal({"4 Pin", "120"}, {tasks(0).Variables(EnumVarName.MIX_TYPE.ToString()).Value, tasks(0).Variables(EnumVarName.MIX_TIME.ToString()).Value})
        Assert.Equal("Pause Time", tasks(1).Variables(EnumVarName.PAUSE.ToString()).Value)
        opened.Dispose()
    End Sub

    <Fact>
    Public Sub ALiquidTaskGivenAShippedToolGetsItsSettings()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Aliquot Sample")
        ChooseTool(editor, "Aliquot Sample")
        Dim task As wfTaskBase = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(0)
        editor.Dispose()
        Assert.Equal("0210", task.ToolClassID)
        Assert.Equal("150", task.Variables(EnumVarName.VOLUME.ToString()).HighRange)
        ' Mixing is off (Mix Type OFF), so the vortex settings, Vortex Mix Time with them, are hidden
        ' and left out of the range check.
        Assert.True(task.Variables(EnumVarName.MIX_TIME.ToString()).IsHidden)
    End Sub

    ''' <summary>
    ''' A settings group's heading (Add Reagent's Basic Settings) opens its rows.
    ''' </summary>
    <Fact>
    Public Sub ASettingsGroupHeadingOpensItsRows()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Add Reagent")
        ChooseTool(editor, "Add Reagent")
        ' The editor on top, as its Activated sets it.
        AppGlobals.ActiveForm = editor
        Press(Find(Of daltaRa.but_ListButton)(editor, Function(b) b.AuxText = "Basic Settings"))
        Dim task As wfTaskBase = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(0)
        Dim expanded As Boolean = task.Variables(EnumVarName.AspirateFlowrate.ToString()).IsExpanded
        editor.Dispose()
        Assert.True(expanded)
    End Sub

    ''' <summary>
    ''' Validate (the editor's pre-run validation: the tasks' checks, then the run in validation
    ''' mode) of an Add Reagent and an Aliquot Sample given their tools, tubes and volumes into
    ''' tubes on a vortex mixer rack, a Vortex Mix of those tubes and a timed Pause, with
    ''' the instrument stand-in as the demo dongle. The demo mode its connection sets would stay
    ''' for a later connection to an instrument that leaves it as it is (DeckTests' stand-in), so
    ''' it is put back.
    ''' </summary>
    <Fact>
    Public Sub LiquidTasksGivenToolsTubesAndVolumesPassValidate()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Add Reagent", "Aliquot Sample", "Vortex Mix", "Pause")
        PlaceVialRacks()
        Dim vortexRack As daltaRa.Database.DbRack = daltaRa.Database.DeckData.gWFRacks(1)
        vortexRack.ClassID = "0030"
        vortexRack.RackClass = SysData.UofW.RackClasses.GetSingle("0030")
        SetDeckGroup(editor, 0, EnumGroupType.Aux, Sub(ge) Invoke(ge, "RackSelect", 0))
        SetDeckGroup(editor, 0, EnumGroupType.Output, Sub(ge) Invoke(ge, "RackSelect", 1))
        SetDeckGroup(editor, 1, EnumGroupType.Input, Sub(ge) Invoke(ge, "RackSelect", 2))
        SetDeckGroup(editor, 1, EnumGroupType.Output, Sub(ge) Invoke(ge, "SelectGroup", 2))
        SetDeckGroup(editor, 2, EnumGroupType.Output, Sub(ge) Invoke(ge, "SelectGroup", 2))
        ChooseTool(editor, "Add Reagent")
        ChooseTool(editor, "Aliquot Sample")
        Dim tasks = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks
        tasks(0).Variables(EnumVarName.TRANSFER_VOL.ToString()).Value = "100"
        tasks(1).Variables(EnumVarName.VOLUME.ToString()).Value = "50"
        tasks(2).Variables(EnumVarName.MIX_TIME.ToString()).Value = "60"
        tasks(3).Variables(EnumVarName.PAUSE.ToString()).Value = "Pause Time"
        tasks(3).Variables(EnumVarName.PAUSE_TIME.ToString()).Value = "1"
        For g As Integer = 1 To 3
            For Each tube In daltaRa.Declarations.EditWorkFlow.DeckGroups(g).DeckObjects
                tube.SetTubeVolume = 1000
            Next
        Next

        ValidateOnInstrument(editor)
        Dim statuses = daltaRa.Workflow.wfValidator.Validation_Status(0)
        Dim found As String = String.Join(" ", statuses.Select(Function(status) status.ErrorText & status.SourceErrorText & status.OutputErrorText))
        Assert.True(daltaRa.Validation.WorkflowValidationCompleted AndAlso Not daltaRa.Validation.Errorsfound, found)
        Assert.DoesNotContain(statuses, Function(status) status.HasErrors OrElse status.HasSourceErrors OrElse status.HasOutputErrors)
    End Sub

    ''' <summary>
    ''' Validate of a task group of Aliquot Sample (100 µL of each of 6 samples) then Add Reagent
    ''' (900 µL into each of the 6 aliquots, 5.4 mL, from reagent tubes holding 2 and 1.8 mL), opened
    ''' in the editor: the reagent volume is refused; with 200 µL the same workflow validates, with
    ''' an estimated run time above that of the same workflow on 2 samples.
    ''' </summary>
    <Fact>
    Public Sub ValidateChecksTheVolumesOfTheTaskAfterAnAliquotSample()
        Dim name As String = "Aliquot then reagent " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim tubes = Function(volumes As Integer()) String.Concat(volumes.Select(Function(v, i) String.Format("<Object Volume=""{0}:{1}"" />", i, v)))
        Dim group = Function(g As Integer, count As Integer, objects As String) String.Format(
            "<DeckGroup GroupNo=""{0}"" ObjType=""TUBE"" StartPos=""0"" EndPos=""{1}"" StartRack=""{2}"" EndRack=""{2}"" RecordBarcodes=""False"" ObjCapped=""Yes"" ObjCount=""{3}"" Description="""" Name="""" NeedleToBaseOffset=""-1"" EnableVolumeValidation=""Enabled""><Objects>{4}</Objects></DeckGroup>", g, count - 1, g - 1, count, objects)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.EditorTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each samples As Integer In {6, 2}
            File.WriteAllText(Path.Combine(folder, name & samples & ".xml"),
                "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
                "<Racks>" & String.Concat({0, 1, 2}.Select(Function(r) String.Format("<Rack ObjHeight=""40"" Index=""{0}"" ClassID=""0010"" Position=""{0}"" SetVolume=""2000"" />", r))) & "</Racks>" &
                "<DeckGroups>" & group(1, samples, tubes(Enumerable.Repeat(1000, samples).ToArray())) & group(2, samples, "") & group(3, 2, tubes({2000, 1800})) & "</DeckGroups>" &
                "<TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Sequential""><Tasks>" &
                "<Task TaskID=""TKD002"" Name=""Aliquot Sample"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""#0210"" ToolClass=""0210"" ToolType=""MC384_150ul"" InputGroupIndex=""1"" AuxGroupIndex=""-1"" OutputGroupIndex=""2"">" &
                "<Variables><Variable Name=""VOLUME"" Value=""100"" /></Variables></Task>" &
                "<Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""0"" TaskNo=""1"" ToolSerialNo=""#0200"" ToolClass=""0200"" ToolType=""DISPOSABLE_TIP"" InputGroupIndex=""-3"" AuxGroupIndex=""3"" OutputGroupIndex=""2"">" &
                "<Variables><Variable Name=""TRANSFER_VOL"" Value=""900"" /></Variables></Task>" &
                "</Tasks></TaskGroup></TaskGroups></Workflow>")
        Next
        Call New daltaRa.BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)

        Dim found As New List(Of String)
        Dim estimates As New List(Of Single)
        For Each attempt As String() In {({"6", "900"}), ({"6", "200"}), ({"2", "200"})}
            Dim editor As New daltaRa.Editor_Workflow()
            editor.LoadForm(name & attempt(0))
            editor.Show()
            daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(1).Variables(EnumVarName.TRANSFER_VOL.ToString()).Value = attempt(1)
            ValidateOnInstrument(editor)
            Dim status = daltaRa.Workflow.wfValidator.Validation_Status(0)(1)
            found.Add(If(daltaRa.Validation.WorkflowValidationCompleted AndAlso Not daltaRa.Validation.Errorsfound, "Validated", "Refused: " & status.SourceErrorText))
            estimates.Add(WF_RUN_TIME.remainTime)
        Next

        Assert.StartsWith("Refused: <point>Insufficient usable volume in the 'Tube Group 3' to complete the task(s).", found(0))
        Assert.Equal({"Validated", "Validated"}, found.Skip(1))
        Assert.InRange(estimates(2), 1, estimates(1) - 1)
    End Sub

    ''' <summary>
    ''' The Errors page of a workflow of two Vortex Mix tasks, the first on a 2 Pin mixer at deck
    ''' position 4, the second on a 4 Pin mixer at deck position 14, where it would need deck
    ''' positions 14 to 17: the second mixer's place is listed.
    ''' </summary>
    <Fact>
    Public Sub ASecondVortexMixHasItsMixerPlaceChecked()
        Dim name As String = "Two vortex mixes " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.EditorTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name & ".xml"),
            "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
            "<Racks>" & String.Concat({3, 13}.Select(Function(r) String.Format("<Rack ObjHeight=""40"" Index=""{0}"" ClassID=""0030"" Position=""{0}"" SetVolume=""2000"" />", r))) & "</Racks><DeckGroups>" &
            String.Concat({3, 13}.Select(Function(r, g) String.Format("<DeckGroup GroupNo=""{0}"" ObjType=""TUBE"" StartPos=""0"" EndPos=""23"" StartRack=""{1}"" EndRack=""{1}"" RecordBarcodes=""False"" ObjCapped=""Yes"" ObjCount=""24"" Description="""" Name="""" NeedleToBaseOffset=""-1"" EnableVolumeValidation=""Enabled""><Objects /></DeckGroup>", g + 1, r))) &
            "</DeckGroups><TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Separate""><Tasks>" &
            String.Concat({"2 Pin", "4 Pin"}.Select(Function(pins, t) String.Format("<Task TaskID=""TKD016"" Name=""Vortex Mix"" GroupNo=""0"" TaskNo=""{0}"" InputGroupIndex=""-3"" AuxGroupIndex=""-3"" OutputGroupIndex=""{1}""><Variables><Variable Name=""MIX_TYPE"" Value=""{2}"" /></Variables></Task>", t, t + 1, pins))) &
            "</Tasks></TaskGroup></TaskGroups></Workflow>")
        Call New daltaRa.BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)

        Dim editor As New daltaRa.Editor_Workflow()
        editor.LoadForm(name)
        editor.Show()
        Assert.Contains("Vortex mixers cannot be installed at deck position 14", ErrorsListed(editor))
    End Sub

    ''' <summary>
    ''' An Add Reagent on the shipped (generic) 1mL disposable tip, its Requires Serial No. Tool
    ''' set to Yes on its row: the Errors page lists that a registered tool is required.
    ''' </summary>
    <Fact>
    Public Sub AnAddReagentRequiringASerialNumberedToolOnAGenericToolIsListed()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Add Reagent")
        ChooseTool(editor, "Add Reagent")
        WhenOpen(Of daltaRa.DropDownList)(Sub(list) Invoke(list, "Item_Click", Find(Of daltaRa.but_ListButton)(list, "Yes"), Nothing))
        Press(SettingRow(editor, "Requires Serial No. Tool"))
        Assert.Equal("Yes", daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(0).Variables(EnumVarName.REQUIRE_SERIAL_NO_TOOL.ToString()).Value)
        Assert.Contains("A registered tool of up to 1000uL is required (Requires Serial No. Tool)", ErrorsListed(editor))
    End Sub

    ''' <summary>
    ''' A task group of µSPEed Condition on the generic multisampler syringe, Load on the µSPEed
    ''' syringe, then Wash on a registered multisampler syringe and Elute on the generic one, opened
    ''' in the editor: the tool type changes at Load and again at Wash, so Wash starts the run of
    ''' common tool tasks that Elute ends, and Elute takes Wash's syringe.
    ''' </summary>
    <Fact>
    Public Sub ATaskTakesTheToolOfTheCommonToolRunItIsIn()
        Dim register As New daltaRa.Deck_Register()
        register.LoadForm(daltaRa.Declarations.RegType.Tools, 5, "MS-4712", "0280")
        register.Toolname.Text = "Multisampler 4712"
        Invoke(register, "RegTool_Click", New daltaRa.but_SimpleButton With {.Tag = "ToolReg"}, EventArgs.Empty)
        Dim name As String = "Common tool runs " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.EditorTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim tasks = {({"TKD208", "µSPEed Condition", "#0280", "0280", "MULTISAMPLER"}), ({"TKD212", "µSPEed Load", "#0290", "0290", "µSPEed"}),
                     ({"TKD207", "µSPEed Wash", "MS-4712", "0280", "MULTISAMPLER"}), ({"TKD211", "µSPEed Elute", "#0280", "0280", "MULTISAMPLER"})}
        File.WriteAllText(Path.Combine(folder, name & ".xml"),
            "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
            "<Racks /><DeckGroups /><TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Sequential""><Tasks>" &
            String.Concat(tasks.Select(Function(task, t) String.Format("<Task TaskID=""{0}"" Name=""{1}"" GroupNo=""0"" TaskNo=""{5}"" ToolSerialNo=""{2}"" ToolClass=""{3}"" ToolType=""{4}"" InputGroupIndex=""-1"" AuxGroupIndex=""-1"" OutputGroupIndex=""-1""><Variables /></Task>", task(0), task(1), task(2), task(3), task(4), t))) &
            "</Tasks></TaskGroup></TaskGroups></Workflow>")
        Call New daltaRa.BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)

        Dim editor As New daltaRa.Editor_Workflow()
        editor.LoadForm(name)
        editor.Show()
        Dim tools As String() = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks.Select(Function(t) t.ToolSerialNo).ToArray()
        editor.Dispose()
        Assert.Equal({"#0280", "#0290", "MS-4712", "MS-4712"}, tools)
    End Sub

    ''' <summary>
    ''' The editor's Validate with the instrument stand-in connected (Validate reads its
    ''' calibration); the editor is closed after.
    ''' </summary>
    Private Shared Sub ValidateOnInstrument(editor As daltaRa.Editor_Workflow)
        Dim demo As Boolean = Mode.IsDemo
        Dim instrument As Process = RunTests.StartInstrument()
        Try
            editor.PageMenu_Click_New(MenuButton(editor, "Validate"), EventArgs.Empty)
        Finally
            RunTests.StopInstrument(instrument)
            Mode.IsDemo = demo
        End Try
        editor.Dispose()
    End Sub

    ''' <summary>
    ''' Validate with no instrument connected: the tasks' checks pass and the run in validation
    ''' mode stops at its first move. The Errors page lists why (it validated the tasks again, which
    ''' dropped what the run had found).
    ''' </summary>
    <Fact>
    Public Sub AFailedValidateIsListedOnTheErrorsPage()
        Dim editor As daltaRa.Editor_Workflow = NewWorkflow("Pause")
        Dim task As wfTaskBase = daltaRa.Declarations.EditWorkFlow.TaskGroups(0).Tasks(0)
        task.Variables(EnumVarName.PAUSE.ToString()).Value = "Pause Time"
        task.Variables(EnumVarName.PAUSE_TIME.ToString()).Value = "5"
        editor.PageMenu_Click_New(MenuButton(editor, "Validate"), EventArgs.Empty)
        Assert.Contains("Error Detected while validating volumes", ErrorsListed(editor))
    End Sub

    ''' <summary>
    ''' The task's button in its group: its settings panel opens.
    ''' </summary>
    Private Shared Sub OpenTask(editor As daltaRa.Editor_Workflow, taskName As String)
        Invoke(editor, "ButTask_click", Find(Of daltaRa.but_TaskButton)(editor, taskName), EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The task's "Select a tool": the first tool listed of the types the task takes (the shipped
    ''' default tools are not registered) is selected.
    ''' </summary>
    Private Shared Sub ChooseTool(editor As daltaRa.Editor_Workflow, taskName As String)
        OpenTask(editor, taskName)
        WhenOpen(Of daltaRa.Deck_Tools)(Sub(tools)
                                            tools.PageMenu_Click_New(tools.but_Menu.First(Function(b) b.Tag.ToString() = "Unregister"), EventArgs.Empty)
                                            Invoke(tools, "ToolRow_Click", tools.ButList.First(Function(b) b.TagEx IsNot Nothing), EventArgs.Empty)
                                            tools.PageMenu_Click_New(tools.but_Menu.First(Function(b) b IsNot Nothing AndAlso b.Tag.ToString() = "Select"), EventArgs.Empty)
                                        End Sub)
        Invoke(editor, "ButTool_Click", editor.ButTool, Nothing)
    End Sub

    Private Shared Function SettingRow(editor As daltaRa.Editor_Workflow, label As String) As daltaRa.but_ListButton
        Return Find(Of daltaRa.but_ListButton)(editor, Function(b) b.Text.StartsWith(label))
    End Function

    ''' <summary>
    ''' A press and release on the middle of a button, as the screen gives them.
    ''' </summary>
    Private Shared Sub Press(button As Control)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, button.Width \ 2, button.Height \ 2, 0)
        For Each handler As String In {"OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, New Object() {e})
        Next
    End Sub
End Class
