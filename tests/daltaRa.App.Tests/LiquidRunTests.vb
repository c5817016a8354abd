Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' A run of a workflow with a liquid task on the instrument stand-in's deck (issue 25), through
''' the program's run screens as RunAsUser drives them.
''' </summary>
Partial Public Class RunTests

    ''' <summary>
    ''' Workflow > Run of an Add Reagent on a registered tip (vial racks at deck positions 1 and 2,
    ''' the tip in tool rack slot 2): the run's deck scan finds the racks and the tip, the task
    ''' picks the tip up from the slot the scan found it in (the coupling closes on it), aspirates
    ''' (the plunger drawn in from its home) and dispenses (driven out again), and the run completes.
    ''' </summary>
    <Fact>
    Public Sub ALiquidTaskPicksUpTheToolTheRunsScanFound()
        Dim admin As DbUser = SysData.UofW.UserRepository.GetSingle("Admin")
        ActiveSession.User.Username = admin.Username
        Assert.True(daltaRa.ToolEditor.RegisterTool("NP12Y", "Tip NP12Y", "0200", -1))
        Dim folder As String = Path.Combine(Path.GetTempPath(), "daltaRa.LiquidRunTests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim tubes As String = String.Concat(Enumerable.Range(0, 24).Select(Function(i) String.Format("<Object Volume=""{0}:1000"" />", i)))
        Dim groups As String = String.Concat({1, 2}.Select(Function(g) String.Format(
            "<DeckGroup GroupNo=""{0}"" ObjType=""TUBE"" StartPos=""0"" EndPos=""23"" StartRack=""{1}"" EndRack=""{1}"" RecordBarcodes=""False"" ObjCapped=""Yes"" ObjCount=""24"" Description="""" Name="""" NeedleToBaseOffset=""-1"" EnableVolumeValidation=""Enabled""><Objects>{2}</Objects></DeckGroup>", g, g - 1, tubes)))
        File.WriteAllText(Path.Combine(folder, "Liquid Test.xml"),
            "<?xml version=""1.0"" standalone=""yes""?><Workflow><Header WorkflowID="""" Name="""" CreatedDate="""" Timezone=""UTC"" CreatedBy=""Admin"" ModifiedDate="""" ModifiedBy="""" Status=""Draft"" HasErrors=""False"" HasWarnings=""False"" Version=""1"" Description="""" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />" &
            "<Racks><Rack ObjHeight=""40"" Index=""0"" ClassID=""0010"" Position=""0"" SetVolume=""2000"" /><Rack ObjHeight=""40"" Index=""1"" ClassID=""0010"" Position=""1"" SetVolume=""2000"" /></Racks>" &
            "<DeckGroups>" & groups & "</DeckGroups><TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Separate""><Tasks>" &
            "<Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""NP12Y"" ToolClass=""0200"" ToolType=""DISPOSABLE_TIP"" InputGroupIndex=""-3"" AuxGroupIndex=""1"" OutputGroupIndex=""2"">" &
            "<Variables><Variable Name=""TRANSFER_VOL"" Value=""100"" /></Variables></Task></Tasks></TaskGroup></TaskGroups></Workflow>")
        Call New BusinessLayer.Import.ImportService().ImportDefaultWorkflows(New DirectoryInfo(folder))
        Directory.Delete(folder, True)
        ' The dongle of the earlier runs left the demo mode on; this instrument (offline flag 0) leaves it as it is.
        Dim demo As Boolean = Mode.IsDemo
        Mode.IsDemo = False
        Dim messages As List(Of String)
        Try
            messages = RunAsUser(Sub() NewMain().PerformOperation(daltaRa.Main.enumOperation.Run, "Liquid Test"), False,
                      "--rack 1=0010 --rack 2=0010 --tool 2=0200:NP12Y --verbose")
        Finally
            ' The later tests' head holds no tool, in the mode they had.
            Commands.CommandBase.ActiveTool = Nothing
            Mode.IsDemo = demo
        End Try

        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.Equal(2, SysData.UofW.Tools.GetSingle("NP12Y", False).ParkPosition)
        SyncLock DeckTests.Frames
            Assert.Contains("<- j,0", DeckTests.Frames)
            Assert.Contains("-> ,O,0,-300", DeckTests.Frames)
            Dim plunger = DeckTests.Frames.Where(Function(line) line.StartsWith("<- L,0,")).Select(Function(line) Single.Parse(line.Split(","c)(2), Globalization.CultureInfo.InvariantCulture)).ToList()
            Assert.True(plunger.Count >= 2 AndAlso plunger.Last() > plunger.Min(), String.Join(" ", plunger))
        End SyncLock
    End Sub
End Class
