Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' A run of a workflow with a liquid task on the instrument stand-in's deck (issue 25), through
''' the program's run screens as RunAsUser drives them.
''' </summary>
Partial Public Class RunTests

    ''' <summary>
    ''' Workflow > Run of an Add Reagent on a registered tip (vial racks at deck positions 1 to 3,
    ''' the tip in tool rack slot 2, a new multichannel head in slot 3): the run's deck scan finds
    ''' the racks and tools, the new head is registered on the registration form the scan opens,
    ''' and the task picks its tip up from the slot the scan found it in (the coupling closes on it).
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
        ' The user at the registration form: Register Tool, the name offered (Enter), Complete Registration.
        Dim registering As New Timer With {.Interval = 300}
        AddHandler registering.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Visible).ToList()
                    If TypeOf f Is daltaRa.KB_Alpha Then
                        f.GetType().GetMethod("DoEnter", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, Nothing)
                    ElseIf TypeOf f Is daltaRa.Deck_Register AndAlso Not Application.OpenForms.OfType(Of daltaRa.KB_Alpha)().Any(Function(k) k.Visible) Then
                        Click(f, "RegTool_Click", f.GetType().GetField("ToolRegBut", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), EventArgs.Empty)
                    End If
                Next
            End Sub
        registering.Start()
        Try
            RunAsUser(Sub() NewMain().PerformOperation(daltaRa.Main.enumOperation.Run, "Liquid Test"), False,
                      "--rack 1=0010 --rack 2=0010 --rack 3=0010 --tool 2=0200:NP12Y --tool 3=0210:NP13Y --verbose")
        Finally
            registering.Stop()
        End Try

        Dim head As DbTool = SysData.UofW.Tools.GetSingle("NP13Y", False)
        Assert.True(head IsNot Nothing AndAlso head.IsRegistered AndAlso head.ParkPosition = 3)
        SyncLock DeckTests.Frames
            Assert.Contains("<- j,0", DeckTests.Frames)
            Assert.Contains("-> ,O,0,-300", DeckTests.Frames)
        End SyncLock
    End Sub
End Class
