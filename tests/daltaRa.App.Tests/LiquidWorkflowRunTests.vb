Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common

''' <summary>
''' A run of a workflow of several liquid tasks as the workflow editor makes them, on the instrument
''' stand-in's deck.
''' </summary>
Partial Public Class RunTests

    ''' <summary>
    ''' Workflow > Run of an Aliquot Sample and an Add Reagent, each in a task group of its own and
    ''' on the generic tool of its class (#0210, #0200: the editor's choice while no tool has been
    ''' scanned), the reagent added only to the tubes dispensed into before (the editor's default):
    ''' each generic tool is picked up from the slot the run's scan found a tool of its class in,
    ''' and the reagent goes into the tubes the aliquot filled.
    ''' </summary>
    <Fact>
    Public Sub AWorkflowOfEditorMadeLiquidTasksRunsOnTheToolsTheScanFound()
        ActiveSession.User.Username = "Admin"
        Assert.True(daltaRa.ToolEditor.RegisterTool("NP12Y", "Tool NP12Y", "0200", -1))
        Assert.True(daltaRa.ToolEditor.RegisterTool("NP13Y", "Tool NP13Y", "0210", -1))
        Dim tubes As String = String.Concat(Enumerable.Range(0, 3).Select(Function(i) String.Format("<Object Volume=""{0}:1000"" />", i)))
        Dim messages As List(Of String) = RunOnDeck("Liquid Workflow Test",
            String.Concat({0, 1, 2}.Select(Function(r) String.Format("<Rack ObjHeight=""40"" Index=""{0}"" ClassID=""0010"" Position=""{0}"" SetVolume=""2000"" />", r))),
            String.Concat({1, 2, 3}.Select(Function(g) String.Format(
                "<DeckGroup GroupNo=""{0}"" ObjType=""TUBE"" StartPos=""0"" EndPos=""2"" StartRack=""{1}"" EndRack=""{1}"" RecordBarcodes=""False"" ObjCapped=""Yes"" ObjCount=""3"" Description="""" Name="""" NeedleToBaseOffset=""-1"" EnableVolumeValidation=""Enabled""><Objects>{2}</Objects></DeckGroup>", g, g - 1, If(g = 2, "", tubes)))),
            "<Task TaskID=""TKD002"" Name=""Aliquot Sample"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""#0210"" ToolClass=""0210"" ToolType=""MC384_150ul"" InputGroupIndex=""1"" AuxGroupIndex=""-1"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""VOLUME"" Value=""50"" /></Variables></Task>" &
            "</Tasks></TaskGroup><TaskGroup GroupNo=""1"" TaskType=""Separate""><Tasks>" &
            "<Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""1"" TaskNo=""0"" ToolSerialNo=""#0200"" ToolClass=""0200"" ToolType=""DISPOSABLE_TIP"" InputGroupIndex=""-3"" AuxGroupIndex=""3"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""TRANSFER_VOL"" Value=""100"" /><Variable Name=""Prev_Dispensed"" Value=""Yes"" /></Variables></Task>",
            "--rack 1=0010 --rack 2=0010 --rack 3=0010 --tool 2=0200:NP12Y --tool 3=0210:NP13Y --verbose")

        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.Equal({"1", "2", "3"}, TubesIn("from", 1))
        ' The aliquots, then the reagent into the same tubes.
        Assert.Equal({"1", "2", "3", "1", "2", "3"}, TubesIn("µl into", 2))
    End Sub

    ''' <summary>
    ''' Workflow > Run of a workflow whose task names a tool not registered here, its warning
    ''' answered "Go Back To Main Menu": the run ends there, back at the main menu, with no
    ''' pre-run validation of the workflow whose load was given up (it said the workflow had errors).
    ''' </summary>
    <Fact>
    Public Sub GoingBackFromTheUnregisteredToolsWarningEndsTheRunQuietly()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.LiquidWorkflowRunTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "Unregistered Tool Test.xml"),
            "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
            "<Racks /><DeckGroups /><TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Separate""><Tasks><Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""NP77Y"" ToolClass=""0200"" ToolName=""Tip 77"" ToolType=""DISPOSABLE_TIP"" /></Tasks></TaskGroup></TaskGroups></Workflow>")
        Call New BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)
        ' The user: Go Back To Main Menu where offered, else Cancel (or OK); each message's text kept.
        Dim told As New List(Of String)
        Dim user As New Timer With {.Interval = 200}
        AddHandler user.Tick,
            Sub()
                For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "FrmDialog").ToList()
                    Dim buttons = FindAll(dialog).Where(Function(b) b.Visible AndAlso {"GO BACK TO MAIN MENU", "CANCEL", "OK"}.Contains(b.Text.ToUpper())).OrderBy(Function(b) b.Text.Length).ToList()
                    If buttons.Count = 0 Then Continue For
                    told.Add(AllText(dialog))
                    dialog.GetType().GetMethod("ReplyBut_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, {buttons.Last(), EventArgs.Empty})
                Next
            End Sub
        user.Start()
        Try
            NewMain().PerformOperation(daltaRa.Main.enumOperation.Run, "Unregistered Tool Test")
        Finally
            user.Stop()
        End Try

        Assert.Equal(1, told.Count)
        Assert.Contains("not registered(scanned)", told(0))
    End Sub
End Class
