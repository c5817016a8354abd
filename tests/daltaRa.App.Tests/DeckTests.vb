Imports System.Diagnostics
Imports System.Windows.Forms
Imports daltaRa.Commands
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Sampler

''' <summary>
''' The deck on the program started on an empty data folder, against the instrument
''' stand-in holding a deck set on its command line, reached as the program's port COM7.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class DeckTests
    Implements IClassFixture(Of StartFixture)

    Private Const Port As Integer = 7

    Friend Shared Function StartInstrument(deck As String) As Process
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim link As String = Path.Combine(folder, "COM" & Port)
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" --link ""{1}"" {2}", Path.Combine(folder, "InstrumentStub.exe"), link, deck)) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardInput = True
        }
        Dim instrument As Process = Process.Start(start)
        Assert.Contains(link, instrument.StandardOutput.ReadLine())
        ' What it prints (with --verbose the frames), read as it comes.
        Frames.Clear()
        Dim reader As New Threading.Thread(
            Sub()
                Dim line As String = instrument.StandardOutput.ReadLine()
                While line IsNot Nothing
                    SyncLock Frames
                        Frames.Add(line)
                    End SyncLock
                    line = instrument.StandardOutput.ReadLine()
                End While
            End Sub) With {.IsBackground = True}
        reader.Start()
        ' A demo dongle connected earlier in the process (RunTests) left the demo mode on, which this
        ' instrument (offline flag 0) leaves as it is.
        Mode.IsDemo = False
        Assert.Equal(Port, daltaRaSampler.Instance.Connect(False, True, True))
        Return instrument
    End Function

    Friend Shared ReadOnly Frames As New List(Of String)

    ''' <summary>
    ''' A timer that answers each dialog with OK, noting its text.
    ''' </summary>
    Private Shared Function Answering(messages As List(Of String)) As Timer
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.Visible AndAlso (TypeOf f Is daltaRa.FrmDialog OrElse TypeOf f Is daltaRa.CSPopup.FrmDialog) Then
                        messages.Add(AllText(f))
                        Msg.dialogReply = DialogResult.OK
                        f.Close()
                    End If
                Next
            End Sub
        Return answer
    End Function

    ''' <summary>
    ''' Scan Racks as the deck group editor opens it (in its EditWorkflow mode) finds the rack the
    ''' instrument holds at deck position 3 and records it installed there.
    ''' </summary>
    <Fact>
    Public Sub TheDeckScanFindsTheRackTheInstrumentHolds()
        Dim messages As New List(Of String)
        Dim answer As Timer = Answering(messages)
        Dim instrument As Process = StartInstrument("--rack 3=0010 --verbose")
        Dim mode As EnumProcessMode = CommandBase.ProcessMode
        CommandBase.ProcessMode = EnumProcessMode.EditWorkflow
        answer.Start()
        Try
            Dim scan As New daltaRa.Deck_Scan()
            scan.Loadform(Nothing, Declarations.RegType.Racks, Nothing, daltaRa.Deck_Scan.Checking.DeckGroupEditor, False, Nothing, False)
            scan.ShowDialog()
            Assert.Equal(EnumProcessMode.EditWorkflow, CommandBase.ProcessMode)
        Finally
            answer.Stop()
            CommandBase.ProcessMode = mode
            RunTests.StopInstrument(instrument)
        End Try

        Assert.True(Msg.dialogMessage = "", Msg.dialogMessage & String.Join("|", messages))
        Dim installed = SysData.UofW.Racks.GetAll().Where(Function(r) r.IsInstalled AndAlso r.ClassID <> "0000").ToList()
        Assert.Equal({"0010@2"}, installed.Select(Function(r) r.ClassID & "@" & r.Position))
    End Sub

    ''' <summary>
    ''' The tool scan (Deck_Scan of the tools, as a run opens it) finds the tool the instrument
    ''' holds in tool rack slot 3 by its magnet, reads its class and serial from its tag and, the
    ''' tool being new, hands it on to be registered.
    ''' </summary>
    <Fact>
    Public Sub TheToolScanFindsTheToolTheInstrumentHolds()
        Dim messages As New List(Of String)
        Dim answer As Timer = Answering(messages)
        Dim found As New List(Of String)
        Dim handler As EventHandler(Of wfGraphicEventArgs) =
            Sub(sender, e)
                If e.GraphicMessageID = EnumGraphicCommandID.AddNewResourceToList_13 Then found.Add(String.Join(",", e.Args))
            End Sub
        Dim instrument As Process = StartInstrument("--tool 3=0050:NP12Y")
        AddHandler wfGraphicRouter.Commands, handler
        answer.Start()
        Try
            Dim scan As New daltaRa.Deck_Scan()
            scan.Loadform(Nothing, Declarations.RegType.Tools, Nothing, daltaRa.Deck_Scan.Checking.NoChecking, True, Nothing, False)
            scan.ShowDialog()
        Finally
            answer.Stop()
            RemoveHandler wfGraphicRouter.Commands, handler
            RunTests.StopInstrument(instrument)
        End Try

        Assert.True(Msg.dialogMessage = "", Msg.dialogMessage & String.Join("|", messages))
        Assert.Equal({"3,NP12Y,0050"}, found)
    End Sub

    ''' <summary>
    ''' Resources > Tools, Scan Tools (where the workflow's missing-tool messages send the user):
    ''' the tool rack is scanned, the registration form comes up for the unregistered tool the
    ''' instrument holds in slot 4, and the tool, named there, is recorded parked there and listed
    ''' on the page.
    ''' </summary>
    <Fact>
    Public Sub ScanToolsOnTheToolsPageRegistersTheNewToolInTheRack()
        Dim messages As New List(Of String)
        Dim answer As Timer = Answering(messages)
        ActiveSession.User.Username = "Admin"
        ' The scan's thread opens the form: it is answered on that thread, once.
        Dim answered As New HashSet(Of daltaRa.Deck_Register)
        Dim registration As Timer = WhenOpen(Of daltaRa.Deck_Register)(
            Sub(form)
                If answered.Add(form) Then form.BeginInvoke(
                    Sub()
                        form.Toolname.Text = "Tip NP14Y"
                        Invoke(form, "RegTool_Click", New daltaRa.but_SimpleButton With {.Tag = "ToolReg"}, EventArgs.Empty)
                    End Sub)
            End Sub, True)
        Dim instrument As Process = StartInstrument("--tool 4=0200:NP14Y")
        answer.Start()
        Dim listed As New List(Of String)
        Try
            Using page As New daltaRa.Deck_Tools()
                page.LoadForm(Nothing, Nothing, Declarations.Data_Display.Scanned)
                page.PageMenu_Click_New(New daltaRa.but_SimpleButton With {.Tag = "Scan"}, EventArgs.Empty)
                listed.AddRange(page.ButList.Where(Function(b) b.TagEx IsNot Nothing).Select(Function(b) b.Text.Trim() & " " & b.AuxText))
            End Using
        Finally
            answer.Stop()
            registration.Stop()
            RunTests.StopInstrument(instrument)
        End Try

        Dim tool As daltaRa.Database.DbTool = SysData.UofW.Tools.GetSingle("NP14Y", False)
        Assert.True(tool IsNot Nothing AndAlso tool.IsRegistered, String.Join("|", messages))
        Assert.Equal(4, tool.ParkPosition)
        Assert.Contains("Tip NP14Y Serial No: NP14Y   Position 4", listed)
    End Sub

    ''' <summary>
    ''' Resources > Accessories: Scan finds the accessory whose tag the instrument's accessories area
    ''' holds at position 2; Accept saves it and finds it on the accessory bus, where the instrument
    ''' has it at address 1 of out and in ports 1.
    ''' </summary>
    <Fact>
    Public Sub TheAccessoriesPageFindsTheAccessoryInTheAreaAndOnTheBus()
        Dim messages As New List(Of String)
        Dim instrument As Process = StartInstrument("--accessory 2=7505 --bus 1=7505 --verbose")
        ScanAndAccept(messages, instrument)

        Dim saved = SysData.UofW.Accessories.GetAll().Select(Function(a) a.ClassID & "@" & a.Position & " " & a.Comms).ToList()
        ' A later rack scan would take the saved accessory as installed in the area.
        SysData.UofW.Accessories.DeleteAll_X()
        Assert.True({"7505@17 A1,1,1"}.SequenceEqual(saved), String.Join(",", saved) & " " & String.Join("|", messages))
        Assert.Contains("-> ,M,0,1W7505<EOT>", Frames)
    End Sub

    ''' <summary>
    ''' Resources > Accessories on an instrument with no accessory in its area or on its bus: Scan
    ''' finds none, and Accept saves none and closes the page at once (it searched the whole bus,
    ''' about 11 minutes, for nothing).
    ''' </summary>
    <Fact>
    Public Sub AcceptWithNoAccessoryFoundClosesThePage()
        Dim messages As New List(Of String)
        Dim instrument As Process = StartInstrument("--verbose")
        Dim accept As TimeSpan = ScanAndAccept(messages, instrument)

        Assert.Empty(SysData.UofW.Accessories.GetAll())
        Assert.True(accept < TimeSpan.FromSeconds(30), accept.ToString() & " " & String.Join("|", messages))
    End Sub

    ''' <summary>
    ''' Resources > Accessories: a scan stopped (AbortScan) once it finds the accessory in the area
    ''' gives back the process mode it was started in.
    ''' </summary>
    <Fact>
    Public Sub AnAbortedAccessoryScanGivesBackTheProcessMode()
        Dim abort As EventHandler(Of wfGraphicEventArgs) =
            Sub(sender, e)
                If e.GraphicMessageID = EnumGraphicCommandID.ptlUpdateAccessoryDisplay Then ScanAccessoriesCommands.Instance.AbortScan()
            End Sub
        Dim mode As EnumProcessMode = CommandBase.ProcessMode
        CommandBase.ProcessMode = EnumProcessMode.EditWorkflow
        AddHandler wfGraphicRouter.Commands, abort
        Try
            ScanAndAccept(New List(Of String), StartInstrument("--accessory 2=7505"), False)
            Assert.Equal(EnumProcessMode.EditWorkflow, CommandBase.ProcessMode)
        Finally
            RemoveHandler wfGraphicRouter.Commands, abort
            CommandBase.ProcessMode = mode
        End Try
    End Sub

    ''' <summary>
    ''' Opens Resources > Accessories as Main opens it and, once shown, presses Scan, then Accept
    ''' (which closes it; with thenAccept False, Back), answering each dialog with OK; gives the time
    ''' Accept took.
    ''' </summary>
    Private Shared Function ScanAndAccept(messages As List(Of String), instrument As Process, Optional thenAccept As Boolean = True) As TimeSpan
        Dim answer As Timer = Answering(messages)
        Dim accept As New Stopwatch()
        answer.Start()
        Try
            ' The page menu's buttons are as high as the screen's dots per cm that the program's first
            ' form measured when the menus were first reached; here the menus may have been reached
            ' first (0 high, their gradient paint throws in a wait's DoEvents and ends the scan).
            Dim menus As Reflection.FieldInfo = GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.Page_Menus_New").GetField("sbheight")
            If CInt(menus.GetValue(Nothing)) = 0 Then
                Using measure As New Form(), g As Drawing.Graphics = measure.CreateGraphics()
                    menus.SetValue(Nothing, CInt(g.DpiY / 2.54))
                End Using
            End If
            Dim page As New daltaRa.Deck_Accessories()
            page.LoadForm()
            AddHandler page.Shown,
                Sub() page.BeginInvoke(New MethodInvoker(
                    Sub()
                        page.PageMenu_Click_New(New daltaRa.but_SimpleButton With {.Tag = "Scan"}, EventArgs.Empty)
                        If Not thenAccept Then
                            page.Back_Click(page.but_back_new, EventArgs.Empty)
                            Return
                        End If
                        accept.Start()
                        page.PageMenu_Click_New(New daltaRa.but_SimpleButton With {.Tag = "Accept"}, EventArgs.Empty)
                        accept.Stop()
                    End Sub))
            page.ShowDialog()
        Finally
            answer.Stop()
            RunTests.StopInstrument(instrument)
        End Try
        Return accept.Elapsed
    End Function

    ''' <summary>
    ''' The deck calibration of Z (Calibrate Deck's run) on a deck whose surface lies 1 mm under the
    ''' program's base and falls 0.002 mm per mm of X: it finds the surface at each corner, and the
    ''' offset and gradients it works out are written to the instrument (f) and read back. The deck
    ''' scan that follows runs on that calibration over the surface without touching it and finds
    ''' the rack.
    ''' </summary>
    <Fact>
    Public Sub TheCalibrationIsComputedFromATiltedSurface()
        Dim instrument As Process = StartInstrument("--surface 251 --tilt 0.002,0 --rack 5=0010 --verbose")
        Dim cal As Calibration = Calibration.Instance
        Dim axes As String = cal.CalibAxes
        Dim mode As EnumProcessMode = CommandBase.ProcessMode
        Dim messages As New List(Of String)
        Dim answer As Timer = Answering(messages)
        Dim ended As New Threading.ManualResetEvent(False)
        Dim outcome As String = Nothing
        Dim handler As EventHandler(Of wfGraphicEventArgs) =
            Sub(sender, e)
                If e.GraphicMessageID = EnumGraphicCommandID.CalibrationExit Then
                    outcome = If(e.Args Is Nothing, "", String.Join(",", e.Args))
                    ended.Set()
                End If
            End Sub
        AddHandler wfGraphicRouter.Commands, handler
        Try
            daltaRaSampler.Instance.Initialize()
            cal.SetCalibAxis("010000")
            Dim calibration As New daltaRa.DeckCalibration()
            calibration.StartAsync("1001")
            Assert.True(ended.WaitOne(TimeSpan.FromMinutes(3)), "the calibration did not end")
            Assert.True(outcome = "", outcome)
            SyncLock Frames
                Assert.Contains(Frames, Function(line) line.StartsWith("<- f,"))
                Frames.Clear()
            End SyncLock
            CommandBase.ProcessMode = EnumProcessMode.EditWorkflow
            answer.Start()
            Dim scan As New daltaRa.Deck_Scan()
            scan.Loadform(Nothing, Declarations.RegType.Racks, Nothing, daltaRa.Deck_Scan.Checking.DeckGroupEditor, False, Nothing, False)
            scan.ShowDialog()
        Finally
            answer.Stop()
            CommandBase.ProcessMode = mode
            RemoveHandler wfGraphicRouter.Commands, handler
            cal.SetCalibAxis(axes)
            RunTests.StopInstrument(instrument)
        End Try

        Assert.Equal(1.0F, cal.ZOffset, 1)
        Assert.Equal(0.002F, cal.ZGradRear, 4)
        Assert.Equal(0.002F, cal.ZGradFront, 4)
        Assert.Equal(0.0F, cal.ZBackToFrontDiff, 1)
        Assert.True(Msg.dialogMessage = "", Msg.dialogMessage & String.Join("|", messages))
        SyncLock Frames
            Assert.DoesNotContain(Frames, Function(line) line.StartsWith("contact"))
        End SyncLock
        Assert.Contains("0010@4", SysData.UofW.Racks.GetAll().Where(Function(r) r.IsInstalled).Select(Function(r) r.ClassID & "@" & r.Position))
    End Sub

    ''' <summary>
    ''' Calibrate Deck twice with the probe fitted, each as the page runs it (homing, probe check,
    ''' the calibration of X and Y and of the tool rack, then the lock, which parks the head at the
    ''' tool rack): each finds the probe, completes and writes its calibration (f).
    ''' </summary>
    <Fact>
    Public Sub TwoCalibrationsInARowEachComplete()
        Dim instrument As Process = StartInstrument("--probe 10 --tilt 0.001,0.0005 --verbose")
        Dim cal As Calibration = Calibration.Instance
        Dim axes As String = cal.CalibAxes
        Dim applied As Boolean = cal.ApplyCalibration
        Dim ended As New Threading.AutoResetEvent(False)
        Dim outcome As String = Nothing
        Dim handler As EventHandler(Of wfGraphicEventArgs) =
            Sub(sender, e)
                If e.GraphicMessageID = EnumGraphicCommandID.CalibrationExit Then
                    outcome = If(e.Args Is Nothing, "", String.Join(",", e.Args))
                    ended.Set()
                End If
            End Sub
        AddHandler wfGraphicRouter.Commands, handler
        Try
            cal.SetCalibAxis("101100")
            cal.ApplyCalibration = False
            For run As Integer = 1 To 2
                Assert.True(daltaRaSampler.Instance.Initialize())
                Assert.True(New daltaRa.DeckCalibration().CheckProbeFitted(, True), "calibration " & run & ": the probe was not found")
                SyncLock Frames
                    Frames.Clear()
                End SyncLock
                Call New daltaRa.DeckCalibration().StartAsync("1001")
                Assert.True(ended.WaitOne(TimeSpan.FromMinutes(3)), "calibration " & run & " did not end")
                Assert.True(outcome = "", "calibration " & run & ": " & outcome)
                SyncLock Frames
                    Assert.Contains(Frames, Function(line) line.StartsWith("<- f,"))
                End SyncLock
                LockCommands.Instance.LockSystem()
            Next
        Finally
            RemoveHandler wfGraphicRouter.Commands, handler
            cal.SetCalibAxis(axes)
            cal.ApplyCalibration = applied
            RunTests.StopInstrument(instrument)
        End Try
    End Sub
End Class
