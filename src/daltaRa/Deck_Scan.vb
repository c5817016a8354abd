Imports System.Threading
Imports daltaRa.Common
Imports daltaRa.Common.ToolData
Imports daltaRa.Commands
Imports daltaRa.Database
Imports daltaRa.Declarations
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' The scan of the racks or tools on the deck, with what it found (Editor_Groups' Scan Racks, the
''' run's and the accessories' scans). Shown, it runs 005's scan of its registration type on a
''' thread, lists the racks and tools the scan reports, checks the racks for interference and
''' closes when the scan ends. Stop (but_Menu(0)) aborts the scan. The outcome goes back in
''' Msg.dialogMessage: "" when the scan passed, "SCAN.ABORTED:cause" when it was stopped or
''' failed or (checking a workflow) its racks are not on the deck, "STOPPED" when a check for none
''' found racks or was stopped. The interference check of the deck is RunCommands'.
''' </summary>
Public Class Deck_Scan
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    Public Enum Checking
        NoChecking
        CheckForNone
        DeckGroupEditor
        Workflow
    End Enum

    ''' <summary>
    ''' The last interference message shown, so the same one is not shown twice.
    ''' </summary>
    Public Shared lastRackIntereferenceErrorMessage As String = ""
    Public HadRackInterference As Boolean = False
    Public but_Menu(3) As but_SimpleButton
    Public MenuArray(3) As String
    Private pnl_Menu As pnl_SimplePanel

    Private pnlHeader_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    ''' <summary>
    ''' What the scan found, one row each.
    ''' </summary>
    Private pnlFound As pnl_SimplePanel
    Private Found As New List(Of String)
    Private RacksFound As Integer = 0

    Private MyOwner As Object
    Private Registration As RegType
    Private ActiveWf As Workflow.wfWorkflow
    Private Check As Checking
    Private ToolsToLock As List(Of ToolInfo)
    Private FromRun As Boolean
    Private ScanThread As Thread
    ''' <summary>
    ''' The scan's result when it failed ("" when it passed), and the cause of a stop.
    ''' </summary>
    Private ScanResult As String = ""
    Private AbortCause As String = ""

    Public Sub New()
        Name = "Deck_Scan"
        FormBorderStyle = FormBorderStyle.None
        ControlBox = False
        MaximizeBox = False
        MinimizeBox = False
    End Sub

    ''' <summary>
    ''' registration: what is scanned (Racks, Tools, ToolsAndRacks or Accessories); check: what is
    ''' checked when it ends; toolsToLock: the tools a tool scan locks to wf. The form always waits
    ''' for the scan to end before it closes.
    ''' </summary>
    Public Sub Loadform(ByVal owner As Object, ByVal registration As Declarations.RegType, Optional ByVal wf As Object = Nothing,
                        Optional ByVal check As Checking = Checking.NoChecking, Optional ByVal waitForScan As Boolean = True,
                        Optional ByVal toolsToLock As Object = Nothing, Optional ByVal fromRun As Boolean = False)
        MyOwner = owner
        Me.Registration = registration
        ActiveWf = TryCast(wf, Workflow.wfWorkflow)
        Me.Check = check
        Me.ToolsToLock = TryCast(toolsToLock, List(Of ToolInfo))
        Me.FromRun = fromRun
        HadRackInterference = False
        ScanResult = ""
        AbortCause = ""
        Msg.dialogMessage = ""
        If Not IsNothing(pnlFound) Then Exit Sub

        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Visible = False
        Opacity = 0
        Header_New.SetSize_New(Me, False, True, True, True)
        Visible = False
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, "Deck Scan//Scanning " & If(registration = RegType.ToolsAndRacks, "Tools and Racks", registration.ToString))

        MenuArray(0) = "1,Stop,Stop,Blue,0"
        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)

        pnlFound = New pnl_SimplePanel
        With pnlFound
            .Parent = Me
            Set_Panel_New(pnlFound)
            .ColorFillSolid = Skin.Panels.PanelColor
            .BorderShow = False
            .Left = Skin.Background.FramePos_left + sn(150)
            .Width = Skin.Background.FrameSize_Width - sn(300)
            .Top = PageTop_New + sn(30)
            .Height = Skin.Background.FramePos_top + Skin.Background.FrameSize_Height - .Top - sn(30)
        End With
    End Sub

    Private Sub Deck_Scan_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetPos(Me)
        Show()
        Transition.fade_in(Me, 3)
        BringToFront()
    End Sub

    Private Sub Deck_Scan_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
        Header_New.SetDemoMode()
    End Sub

    ''' <summary>
    ''' The scan starts once the form shows; its graphic commands come here while it runs. The run
    ''' screen's status polling stops first: its position graphics would wait on the graphic
    ''' router that the scan thread holds while this form draws.
    ''' </summary>
    Private Sub Deck_Scan_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If ScanThread IsNot Nothing Then Exit Sub
        RunCommands.GetStatus_ON(False)
        Header_New.HeaderButtons_Enabled(False, but_back_new, but_help_new, but_user_new, but_settings_new, but_bat_new)
        AppGlobals.stoppedFromScan = False
        ScanRacksCommands.abortedByUser = False
        ScanToolsCommands.abortedByUser = False
        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        ScanThread = New Thread(AddressOf RunScan) With {.IsBackground = True, .Name = "Deck_Scan"}
        ScanThread.Start()
    End Sub

    Private Sub Deck_Scan_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
    End Sub

    ''' <summary>
    ''' The scan thread: the tools, then the racks, or the accessories. A rack scan whose
    ''' accessories ask for it is repeated. The scans work the instrument only in the run's
    ''' process mode (Running), which they run in; the caller's mode (e.g. the deck group
    ''' editor's EditWorkflow) comes back after.
    ''' </summary>
    Private Sub RunScan()
        Dim callerMode As EnumProcessMode = CommandBase.ProcessMode
        CommandBase.ProcessMode = EnumProcessMode.Running
        Try
            If Registration = RegType.Tools Or Registration = RegType.ToolsAndRacks Then
                ScanToolsCommands.Instance.ScanToolsCommand_init()
                ScanToolsCommands.Instance.SetScanWithLock(If(ActiveWf Is Nothing, "", ActiveWf.Name), ToolsToLock)
                ScanToolsCommands.Instance.StartToolScan(MyOwner)
            End If
            If (Registration = RegType.Racks Or Registration = RegType.ToolsAndRacks) And Not AppGlobals.stoppedFromScan Then
                Do
                    ScanResult = ScanRacksCommands.Instance.StartRackScan(FromRun)
                Loop While ScanResult = "rescan" And Not AppGlobals.stoppedFromScan
                ' A "#" list names the racks found on the vortex mixers: the scan passed.
                If ScanResult.StartsWith("#") Then ScanResult = ""
            End If
            If Registration = RegType.Accessories Then
                ScanAccessoriesCommands.Instance.Start_AccessoryScan()
            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            ScanResult = ex.Message
        Finally
            CommandBase.ProcessMode = callerMode
        End Try
        Try
            BeginInvoke(New MethodInvoker(AddressOf ScanEnded))
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The outcome into Msg.dialogMessage, the rack checks, then the form closes.
    ''' </summary>
    Private Sub ScanEnded()
        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        Msg.dialogMessage = ""
        If AppGlobals.stoppedFromScan Then
            Msg.dialogMessage = If(Check = Checking.CheckForNone, "STOPPED", "SCAN.ABORTED:" & AbortCause)
        ElseIf ScanResult = EnumGraphicCommandID.InstallVortexMixer.ToString Then
            Msg.dialogMessage = "SCAN.ABORTED:The workflow needs a vortex mixer installed on the deck"
        ElseIf ScanResult <> "" Then
            Msg.dialogMessage = "SCAN.ABORTED:" & ScanResult
        ElseIf Check = Checking.CheckForNone Then
            If RacksFound > 0 Then
                FrmDialog.DisplayMessage("Racks were found on the deck." & vbNewLine & "Remove all racks and adapter plates from the deck and scan again.", "OK")
                FrmDialog.ShowDialog(Me)
                Msg.dialogMessage = "STOPPED"
            End If
        ElseIf Registration = RegType.Racks Or Registration = RegType.ToolsAndRacks Then
            Dim missing As String = If(Check = Checking.Workflow And ActiveWf IsNot Nothing, WorkflowRacksNotOnDeck(), "")
            If missing <> "" Then Msg.dialogMessage = "SCAN.ABORTED:" & missing Else ShowRackInterference()
        End If
        AppGlobals.stoppedFromScan = False
        Dim reply As String = Msg.dialogMessage
        DialogResult = DialogResult.OK
        Close()
        Msg.dialogMessage = reply
    End Sub

    ''' <summary>
    ''' Sets HadRackInterference when racks on the deck interfere, with the message shown as the
    ''' deck group editor shows it (not twice in a row).
    ''' </summary>
    Private Sub ShowRackInterference()
        Dim errorMsg As String = ""
        For Each item As String In RackInterferenceCheck()
            errorMsg &= item & vbNewLine & vbNewLine
        Next
        If errorMsg.Length = 0 Then Exit Sub
        HadRackInterference = True
        Dim newErrorMessage As String = "Rack Interference Error" & vbNewLine & vbNewLine & errorMsg &
                                        "NOTE* To move a rack delete all deck groups on the rack first"
        If lastRackIntereferenceErrorMessage <> newErrorMessage Then
            FrmDialog.DisplayMessage(newErrorMessage, "OK")
            FrmDialog.ShowDialog(Me)
            lastRackIntereferenceErrorMessage = newErrorMessage
        Else
            lastRackIntereferenceErrorMessage = ""
        End If
    End Sub

    ''' <summary>
    ''' The scan's graphic commands, on this form's thread: the racks (AddRack: class, position,
    ''' serial, object height) and tools (AddNewResourceToList_13: position, serial, class, code)
    ''' it reads are listed here; the rest go to the interpreter.
    ''' </summary>
    Private Sub OnGraphicCommand(sender As Object, args As wfGraphicEventArgs)
        Try
            If InvokeRequired Then
                Invoke(New wfGraphicEventDelegate(AddressOf DoGraphicCommand), New Object() {args})
            Else
                DoGraphicCommand(args)
            End If
        Catch ex As Exception
            DebugHelper.WriteDebug(ex.ToString)
        End Try
    End Sub

    Private Sub DoGraphicCommand(ByVal args As wfGraphicEventArgs)
        Dim arg() As String = Split(args.GetArgs, ",")
        Select Case args.GraphicMessageID
            Case EnumGraphicCommandID.AddRack
                If arg.Length >= 3 Then AddRackID(arg(1), arg(0), arg(2), If(arg.Length > 3, arg(3), ""))
            Case EnumGraphicCommandID.AddNewResourceToList_13
                If arg.Length >= 3 Then AddToolID(arg(1), arg(2), CInt(arg(0)), If(arg.Length > 3, CInt(arg(3)), 0))
            Case Else
                Graphics_Interpreter.Active_Form = Me
                Graphics_Interpreter.Graphic_Handler(args)
        End Select
    End Sub

    ''' <summary>
    ''' A rack the scan read: 0-based deck position, rack class and rack id (serial).
    ''' </summary>
    Public Sub AddRackID(ByVal position As String, ByVal classID As String, ByVal rackID As String, Optional ByVal extra As String = "")
        Dim rackClass As DbRackClass = SysData.UofW.RackClasses.GetSingle(classID)
        Dim pos As Integer
        Integer.TryParse(position, pos)
        RacksFound += 1
        AddRow(String.Format("Deck position {0}:   {1} ({2})   {3}", pos + 1, If(rackClass Is Nothing, "Unknown rack", rackClass.Name), classID, rackID))
    End Sub

    ''' <summary>
    ''' A tool the scan read: serial, tool class, park position and the scan's result code.
    ''' </summary>
    Public Sub AddToolID(ByVal toolID As String, ByVal classID As String, ByVal position As Integer, ByVal barcode As Integer)
        Dim toolClass As DbToolClass = SysData.UofW.ToolClasses.GetSingle(classID)
        AddRow(String.Format("Tool position {0}:   {1} ({2})   Serial No. {3}", position, If(toolClass Is Nothing, "Unknown tool", toolClass.Description), classID, toolID))
    End Sub

    Private Sub AddRow(ByVal text As String)
        Found.Add(text)
        If IsNothing(pnlFound) Then Exit Sub
        Dim row As New pnl_SimpleText
        With row
            .Parent = pnlFound
            .Left = sn(15)
            .Top = sn(10) + (Found.Count - 1) * sn(30)
            .Width = pnlFound.Width - sn(30)
            .Height = sn(28)
            .Font = eFont.Font("Arial", sn(10), FontStyle.Regular)
            .ForeColor = Color.White
            .ColorFillSolid = Color.Transparent
            .TextAlign = ContentAlignment.MiddleLeft
            .Text = text
        End With
        row.Refresh()
    End Sub

    ''' <summary>
    ''' The scan reported that it failed (ScanAbort): it ends as stopped.
    ''' </summary>
    Public Sub ScanFailed()
        Abort("The deck scan failed")
    End Sub

    ''' <summary>
    ''' Stops the running scan the way 005's AbortButton does, and the sampler with it.
    ''' </summary>
    Private Sub Abort(ByVal cause As String)
        If ScanThread Is Nothing OrElse Not ScanThread.IsAlive Then Exit Sub
        AbortCause = cause
        AppGlobals.stoppedFromScan = True
        Try
            Select Case Registration
                Case RegType.Accessories
                    ScanAccessoriesCommands.Instance.AbortScan()
                Case RegType.Racks
                    ScanRacksCommands.abortedByUser = True
                    ScanRacksCommands.Instance.AbortScan()
                Case Else
                    ScanToolsCommands.abortedByUser = True
                    ScanRacksCommands.abortedByUser = True
                    ScanToolsCommands.Instance.AbortScan()
            End Select
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The workflow's racks that the scanned deck lacks or holds in another class
    ''' (RacksDataModel.CheckInstalledRacks), one line each; "" when all are there.
    ''' </summary>
    Private Function WorkflowRacksNotOnDeck() As String
        Dim missing As New List(Of String)
        Using racksData As New Workflow.RacksDataModel()
            For Each rack As wfRack In ActiveWf.WFRacks
                If rack Is Nothing OrElse Not rack.IsUsed Then Continue For
                If racksData.CheckInstalledRacks(New wfRacks From {rack}) > 0 Then
                    Dim rackClass As DbRackClass = SysData.UofW.RackClasses.GetSingle(rack.ClassID)
                    missing.Add(String.Format("The workflow's {0} ({1}) is not at deck position {2}", If(rackClass Is Nothing, "rack", rackClass.Name), rack.ClassID, rack.Position + 1))
                End If
            Next
        End Using
        Return String.Join(vbNewLine, missing)
    End Function

    ''' <summary>
    ''' The racks of the deck that interfere ("a:b," pairs of deck positions).
    ''' </summary>
    Public Function RackInterferenceCheck() As List(Of String)
        Return RunCommands.RackInterferences(-1, DeckData.gWFRacks, False)
    End Function

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        Abort("Stopped by user")
    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        sender.HLState = False
        If sender.Tag.ToString = "Stop" Then Abort("Stopped by user")
    End Sub

End Class
