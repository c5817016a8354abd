Imports System.Diagnostics
Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.BusinessLayer.Debug
Imports daltaRa.BusinessLayer.Import
Imports daltaRa.Commands
Imports daltaRa.Common
Imports daltaRa.Common.ToolData
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Sampler

''' <summary>
''' The program's databases as a first start leaves them (the seed data imported into an empty
''' data folder), for the resources pages.
''' </summary>
Public NotInheritable Class ResourcesDatabase
    Implements IDisposable

    Public Sub New()
        daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.App.Tests." & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProgramData"), daltaRaSpecialFolders.RootFolderOverride)
        ' A class before may have let the database go (SysData.Dispose drops its debug log), and
        ' left the program's debug lines going to its removed folder's audit trail service: the
        ' first one made here takes them.
        SysData.debugService = New DebugService()
        GetType(SysDebug).GetField("ReportAuditEventDebug", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        SysDebug.methodPointerAdded = False
        Assert.True(AuditTrailsData.OpenAuditTrailsDatabase())
        Assert.True(SysData.OpenDatabase())
        daltaRa.Database.UofW.UofWork = SysData.UofW
        WFData.OpenDatabase("WFRunDataBase")
        Call New ImportService().ImportAll(False)
        daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.CalibDataFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SysData.Dispose()
        AuditTrailsData.CleanUpAfterTesting()
        WFData.CleanUpAfterTesting()
        ' The debug log keeps this folder's audit trail database; the rest of the folder goes.
        SysData.debugService = New DebugService()
        For Each folder As String In Directory.GetDirectories(daltaRaSpecialFolders.RootFolderOverride)
            If Not String.Equals(folder, daltaRaSpecialFolders.AuditTrailsDatabaseFolder) Then Directory.Delete(folder, True)
        Next
    End Sub
End Class

''' <summary>
''' Resources > Racks and Tools show the seed's classes and what the database holds of them; the
''' editor's tool choice hands back the tool chosen; a scanned tool is registered; a deck
''' calibration measured on the instrument stand-in is written to it, read back and applied.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class ResourcesTests
    Implements IClassFixture(Of ResourcesDatabase)

    Private Shared Function Fit(name As String, ParamArray args As Object()) As Single()
        Return GetType(daltaRa.DeckCalibration).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    <Fact>
    Public Sub RacksListTheSeedRackClassesAndShowTheirRacksOnTheDeck()
        SysData.UofW.Racks.Add(DbRack.Create("0010", 2, 32, True, False, 1))
        SysData.UofW.Racks.SaveChanges()

        Using page As New daltaRa.Deck_Racks()
            page.Loadform(Nothing, daltaRa.Declarations.Data_Display.Registered)

            Assert.Equal(SysData.UofW.RackClasses.GetAll().Select(Function(c) c.Name).OrderBy(Function(n) n),
                         page.ButList.Select(Function(b) b.Text).OrderBy(Function(n) n))
            Dim vialRack As daltaRa.but_ListButton = page.ButList.Single(Function(b) b.Text = "24 x 2mL Vial Rack")
            Assert.Contains("1 rack(s)", vialRack.AuxText)

            ' The rack stands over mat 3; a press on it chooses its class.
            Dim rack As daltaRa.pnl_SimplePanel = page.Deck.Controls.OfType(Of daltaRa.pnl_SimplePanel)().Single()
            Assert.Equal(2 * rack.Width, rack.Left)
            Invoke(page, "Rack_Click", rack, Nothing)
            Assert.True(vialRack.HLState)
            Assert.Equal("24 x 2mL Vial Rack", page.Toolname.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ToolsListTheSeedToolClassesWithTheirToolsAndTheEditorsChoiceHandsBackClassAndSerial()
        Using page As New daltaRa.Deck_Tools()
            page.LoadForm(Nothing, Nothing, daltaRa.Declarations.Data_Display.Unregister)
            ' Each class, then its tools (the first two classes).
            Assert.Equal({"1mL Syringe", "    1mL Syringe", "Probe Dispenser", "    Probe Dispenser"}, page.ButList.Select(Function(b) b.Text).Take(4).ToArray())
            Assert.Equal({Nothing, "#0050", Nothing, "#0150"}, page.ButList.Select(Function(b) If(b.TagEx Is Nothing, Nothing, DirectCast(b.TagEx, DbTool).SerialNo)).Take(4).ToArray())
        End Using

        ' A task that takes a probe dispenser is offered that class only.
        Using choice As New daltaRa.Deck_Tools()
            choice.LoadFormSelect(Nothing, New List(Of EnumToolType) From {EnumToolType.XT_Dispenser}, Nothing, daltaRa.Declarations.Data_Display.Unregister, False)
            Assert.Equal({"Probe Dispenser", "    Probe Dispenser"}, choice.ButList.Select(Function(b) b.Text).ToArray())
            Invoke(choice, "ToolRow_Click", choice.ButList(1), EventArgs.Empty)
            choice.PageMenu_Click_New(New daltaRa.but_SimpleButton With {.Tag = "Select"}, EventArgs.Empty)
            Assert.Equal("0150:#0150", Msg.dialogMessage)
        End Using
    End Sub

    <Fact>
    Public Sub TheHeadersSimModeSwitchesSimulationSpeedInDemoModeOnlyAndTheResourcePagesSaySo()
        ' The header and the program's forms are the program's own (Friend).
        Dim program As Assembly = GetType(daltaRa.LogIn).Assembly
        Dim changeSimMode As MethodInfo = program.GetType("daltaRa.Header_New").GetMethod("ChangeSimMode")
        Dim forms As Object = program.GetType("daltaRa.My.MyProject").GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Dim base As daltaRa.BaseForm = forms.GetType().GetProperty("BaseForm").GetValue(forms)
        Using page As New daltaRa.Deck_Tools()
            page.LoadForm(Nothing, Nothing, daltaRa.Declarations.Data_Display.Registered)
            Try
                changeSimMode.Invoke(Nothing, Nothing)
                Assert.False(CommonSettings.SimulationMode)
                Mode.IsDemo = True
                changeSimMode.Invoke(Nothing, Nothing)
                Assert.True(CommonSettings.SimulationMode)
                Assert.Equal("OFFLINE MODE - Simulation Speed", base.offline.Text)
            Finally
                Mode.IsDemo = False
                CommonSettings.SimulationMode = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AScannedToolIsRegisteredUnderTheNameGivenAtItsPosition()
        ActiveSession.User.Username = "Admin"
        Dim page As New daltaRa.Deck_Register()
        page.LoadForm(daltaRa.Declarations.RegType.Tools, 3, "SN-4711", "0050")
        page.Toolname.Text = "Syringe 4711"
        Invoke(page, "RegTool_Click", New daltaRa.but_SimpleButton With {.Tag = "ToolReg"}, EventArgs.Empty)

        Dim tool As DbTool = SysData.UofW.Tools.GetSingle("SN-4711")
        Assert.True(tool.IsRegistered)
        Assert.Equal("Syringe 4711", tool.Name)
        Assert.Equal("0050", tool.ToolClassID)
        Assert.Equal(3, tool.ParkPosition)
    End Sub

    ''' <summary>
    ''' The stand-in in demo mode (its offline flag), where a contact search ends where it runs to,
    ''' so the deck it measures lies its overtravel below where it should.
    ''' </summary>
    <Fact>
    Public Sub ADeckCalibrationMeasuredOnTheInstrumentIsWrittenReadBackAndApplied()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim link As String = Path.Combine(folder, "COM7")
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" --link ""{1}"" --offline 1", Path.Combine(folder, "InstrumentStub.exe"), link)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using instrument As Process = Process.Start(start)
            Try
                Assert.Contains(link, instrument.StandardOutput.ReadLine())
                Assert.Equal(7, daltaRaSampler.Instance.Connect(False, True, True))
                Assert.True(Mode.IsDemo)

                Calibration.Instance.SetCalibAxis("010000")
                Invoke(New daltaRa.DeckCalibration(), "Run", "1001")
                Dim measured As Single = Calibration.Instance.ZOffset
                Calibration.Instance.ZOffset = 0

                Assert.Equal(CalibLoad.SUCCESS, Calibration.Instance.LoadCalibData(True))
                Assert.Equal(CSng(DateTime.Now.ToString("yyMMdd")), Calibration.Instance.Calib_Date)
                Assert.Equal(measured, Calibration.Instance.ZOffset)
                Assert.NotEqual(0F, measured)

                ' Sent to the deck's surface at the back left corner, the foot goes where the
                ' calibration found it; with the calibration off, where the surface should be.
                Dim surface As Single = DeckInfo.BasePos - 70
                MoveCommands.Instance.MultiMove(F:=70, Fspeed:=Speed.F)
                For Each applied As Boolean In {True, False}
                    Calibration.Instance.ApplyCalibration = applied
                    MoveCommands.Instance.MultiMove(X:=55, Xspeed:=Speed.X, Y:=10, Yspeed:=Speed.Y, Z:=surface, Zspeed:=Speed.Z)
                    Assert.True(daltaRaSampler.Instance.GetPosition(False))
                    Assert.Equal(surface + If(applied, measured, 0), daltaRaSampler.Instance.mm_Z, 1)
                Next
            Finally
                Calibration.Instance.ApplyCalibration = True
                daltaRaSampler.Instance.SerialPortClose()
                Mode.IsDemo = False
                instrument.Kill()
                instrument.WaitForExit()
                File.Delete(link)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheCalibrationFitsRecoverATiltedDeck()
        ' Corners: back left, front left, front right, back right.
        Dim x As Single() = {55, 55, 825, 825}
        Dim y As Single() = {10, 310, 310, 10}
        Dim t As Single() = y.Select(Function(v) v / 330.0F).ToArray()
        ' Z: 0.5 mm high, rising 0.002 mm/mm along X at the rear and 0.004 at the front, 0.3 mm
        ' higher at the front.
        Dim dz As Single() = Enumerable.Range(0, 4).Select(Function(i) 0.5F + x(i) * (0.002F + 0.002F * t(i)) + 0.3F * t(i)).ToArray()
        Dim z As Single() = Fit("FitDeck", dz, x(0), x(2), t(0), t(1))
        Assert.Equal({0.5F, 0.002F, 0.004F, 0.3F}, z.Select(Function(v) CSng(Math.Round(v, 5))).ToArray())
        ' X: 1.2 mm off, 0.001 mm/mm along X, 0.0005 mm per mm of Y.
        Dim dx As Single() = Enumerable.Range(0, 4).Select(Function(i) 1.2F + 0.001F * x(i) + 0.0005F * y(i)).ToArray()
        Dim p As Single() = Fit("FitPlane", dx, x, y)
        Assert.Equal({1.2F, 0.001F, 0.0005F}, p.Select(Function(v) CSng(Math.Round(v, 5))).ToArray())
    End Sub
End Class
