Imports daltaRa.Common
Imports daltaRa.Common.ToolData
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Declarations
Imports daltaRa.PresentationLayer.Models

''' <summary>
''' Tool Resources (Resources > Tools, and the workflow editor's tool choice): the tool classes
''' and their tools in the database, listed by class (ToolEditor's list), the chosen tool's data
''' beside them, and the tool rack's park positions 1 to 12 with the tools parked there. The page
''' menu switches between the scanned (installed), registered and unregistered tools; chosen for
''' a task (LoadFormSelect), Select hands back "class:serial" in Msg.dialogMessage.
''' </summary>
Public Class Deck_Tools
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    ' The page's parts ToolEditor draws and fills.
    Public pnlEditor As pnl_SimplePanel
    Public pnlEditorScrollHolder As pnl_SimplePanel
    Public pnlEditorScroll As pnl_SimplePanel
    Public pnlEditorFunc As pnl_SimplePanel
    Public ListUpArrow As but_IndentedRound
    Public ListDwnArrow As but_IndentedRound
    Public NumberOfVisibleButtons As Integer = 7
    Public butheight As Integer = sn(46)
    Public spacer As Integer = sn(7)
    Public PnlToolInfoHolder As pnl_SimplePanel
    Public PnlToolInfo As pnl_SimplePanel
    Public pnlPicHolder As pnl_SimplePanel
    Public PicPanel As pnl_SimplePanel
    Public Toolname As pnl_SimpleText
    Public ToolInfo As pnl_SimplePanel
    Public OptionInfo As pnl_SimplePanel
    Public Info() As pnl_SimpleText
    Public SelectedTool As DbTool
    Public ButList As New List(Of but_ListButton)

    Public MenuArray(3) As String
    Public but_Menu(3) As but_SimpleButton
    Private pnl_Menu As pnl_SimplePanel
    ''' <summary>
    ''' The tool rack: slot 0 is the lock, 1 to 12 the park positions.
    ''' </summary>
    Private ParkSlot(12) As pnl_SimplePanel

    Private pnlHeader_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Private MyOwner As Form
    Private DataSource As Data_Display = Data_Display.Scanned
    ''' <summary>
    ''' Chosen for a task: the tool types the task takes (Nothing lists every class).
    ''' </summary>
    Private ToolTypes As List(Of EnumToolType)
    Private SelectMode As Boolean
    Private RegisteredOnly As Boolean
    Private TopRow As Integer = 0

    Public Sub New()
        Name = "Deck_Tools"
        FormBorderStyle = FormBorderStyle.None
        ControlBox = False
        MaximizeBox = False
        MinimizeBox = False
    End Sub

#Region "Form State"

    Public Sub LoadForm(ByVal owner As Form, ByVal tool As Object, ByVal display As Declarations.Data_Display)
        MyOwner = owner
        DataSource = display
        SelectedTool = TryCast(tool, DbTool)

        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Active_Form = Me
        Visible = False
        Opacity = 0
        Header_New.SetSize_New(Me, False, True, True, True)
        Visible = False
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)

        MenuArray(0) = "1,Scanned Tools," & Data_Display.Scanned.ToString & ",Blue,0"
        MenuArray(1) = "1,Registered Tools," & Data_Display.Registered.ToString & ",Blue,0"
        MenuArray(2) = "1,Unregistered Tools," & Data_Display.Unregister.ToString & ",Blue,0"
        If SelectMode Then MenuArray(3) = "1,Select Tool,Select,Blue," & CInt(EnumPermission.Edit_WFTool).ToString Else MenuArray(3) = "1,Scan Tools,Scan,Blue,0"
        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)

        ToolEditor.DrawEditor(Me, Nothing)
        ToolEditor.DrawToolDataPanel(Me, False)
        AddHandler ListUpArrow.ButCLick, AddressOf UpListArrow_Click
        AddHandler ListDwnArrow.ButCLick, AddressOf DownListArrow_Click
        DrawToolRack()
        ShowTools(DataSource)
    End Sub

    ''' <summary>
    ''' The tool choice of a task (the workflow editor's Tools button): the classes of toolTypes,
    ''' their tools (registered ones only when the task requires a registered tool), and Select.
    ''' </summary>
    Public Sub LoadFormSelect(ByVal owner As Form, ByVal toolTypes As Object, ByVal tool As Object, ByVal display As Declarations.Data_Display, ByVal requiresRegistration As Boolean)
        SelectMode = True
        Me.ToolTypes = TryCast(toolTypes, List(Of EnumToolType))
        RegisteredOnly = requiresRegistration
        Common.Msg.dialogMessage = ""
        LoadForm(owner, tool, display)
    End Sub

    Private Sub Deck_Tools_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetPos(Me)
        Show()
        Transition.fade_in(Me, 3)
        BringToFront()
    End Sub

    Private Sub Deck_Tools_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
        Header_New.SetDemoMode()
    End Sub

#End Region

#Region "Tools"

    ''' <summary>
    ''' The tools of a view: installed (Scanned), registered, or not registered.
    ''' </summary>
    Private Function InView(ByVal tool As DbTool, ByVal view As Data_Display) As Boolean
        If RegisteredOnly AndAlso (Not tool.IsRegistered OrElse tool.isGeneric) Then Return False
        Select Case view
            Case Data_Display.Scanned
                Return tool.IsInstalled
            Case Data_Display.Registered
                Return tool.IsRegistered
            Case Data_Display.Unregister
                Return Not tool.IsRegistered
        End Select
        Return True
    End Function

    ''' <summary>
    ''' One locked row per tool class (of the task's types when choosing), each followed by its
    ''' tools in the view; the chosen tool stays highlighted.
    ''' </summary>
    Private Sub ShowTools(ByVal view As Data_Display)
        DataSource = view
        For i As Integer = 0 To 2
            but_Menu(i).HLState = (but_Menu(i).Tag.ToString = view.ToString)
        Next
        Dim title As String = but_Menu(Array.IndexOf({Data_Display.Scanned, Data_Display.Registered, Data_Display.Unregister}, view)).Text
        Header_New.HeaderText(pnlHeader_new, "Tool Resources//" & title)
        pnlEditor.Text = title

        For Each but As but_ListButton In ButList
            but.Parent = Nothing
            but.Dispose()
        Next
        ButList.Clear()

        Dim tools As List(Of DbTool) = SysData.UofW.Tools.GetAll().ToList()
        For Each toolClass As DbToolClass In SysData.UofW.ToolClasses.GetAll().OrderBy(Function(c) c.ToolClassID).ToList()
            If ToolTypes IsNot Nothing AndAlso Not ToolTypes.Contains(toolClass.ToolType) Then Continue For
            Dim classTools = tools.Where(Function(t) t.ToolClassID = toolClass.ToolClassID AndAlso InView(t, view)).OrderBy(Function(t) t.Name).ToList()
            AddRow(toolClass.Description, String.Format("Tool Class {0}: {1} tool(s)", toolClass.ToolClassID, classTools.Count), Nothing)
            For Each tool As DbTool In classTools
                AddRow("    " & tool.Name, String.Format("Serial No: {0}{1}", tool.SerialNo, If(tool.IsInstalled, "   Position " & tool.ParkPosition, "")), tool)
            Next
        Next
        TopRow = 0
        pnlEditorScroll.Top = 0
        SetListArrows()
        ShowTool(If(SelectedTool IsNot Nothing AndAlso ButList.Any(Function(b) b.TagEx Is SelectedTool), SelectedTool, Nothing))
        ShowToolRack()
    End Sub

    Private Sub AddRow(ByVal text As String, ByVal auxText As String, ByVal tool As DbTool)
        Dim but As New but_ListButton
        With but
            .Parent = pnlEditorScroll
            .Height = butheight
            Skin_1.Set_ListButton_New(but, but_ListButton.eStyle.Task)
            .AuxSpacePercent = 50
            .AuxFont = eFont.Font("Calibri", sn(9), FontStyle.Regular)
            .Left = sn(5)
            .Width = pnlEditorScroll.Width - .Left
            .Top = ButList.Count * (butheight + spacer)
            .Text = text
            .AuxText = auxText
            .TagEx = tool
            .Tag = ButList.Count
            ' A class row only heads its tools.
            .ListLocked = tool Is Nothing
            .ForeColor = If(tool Is Nothing, Color.Gray, Color.White)
            .AuxForeColor = Color.LightGray
            .Visible = True
            AddHandler .ButCLick, AddressOf ToolRow_Click
        End With
        ButList.Add(but)
        pnlEditorScroll.Height = Math.Max(pnlEditorScrollHolder.Height, but.Top + but.Height + spacer)
    End Sub

    Private Sub ToolRow_Click(sender As but_ListButton, e As EventArgs)
        If sender.TagEx Is Nothing Then Exit Sub
        ShowTool(DirectCast(sender.TagEx, DbTool))
    End Sub

    ''' <summary>
    ''' The tool's data beside the list, its row and park position highlighted; Nothing hides it.
    ''' </summary>
    Private Sub ShowTool(ByVal tool As DbTool)
        SelectedTool = tool
        For Each but As but_ListButton In ButList
            but.HLState = tool IsNot Nothing AndAlso but.TagEx Is tool
        Next
        For p As Integer = 1 To 12
            ParkSlot(p).BorderFillBlend = New DaltaraControlClass({Color.DimGray, Color.DimGray}, {0.0F, 1.0F})
        Next
        If SelectMode Then but_Menu(3).Enabled = tool IsNot Nothing
        If tool Is Nothing Then
            PnlToolInfoHolder.Visible = False
            Exit Sub
        End If
        If tool.ParkPosition >= 1 AndAlso tool.ParkPosition <= 12 Then
            ParkSlot(tool.ParkPosition).BorderFillBlend = New DaltaraControlClass({Color.Gold, Color.Gold}, {0.0F, 1.0F})
        End If
        ToolEditor.DisplayToolInfoPanel(Me)
        ToolEditor.DisplayToolInfo(Me, False)
        ToolEditor.DisplayToolPicture(tool, Me)
        ManageToolConformanceVisibility(Me, tool)
        Refresh()
    End Sub

    ''' <summary>
    ''' The tool rack below the list: the lock (0) and park positions 1 to 12, each showing the
    ''' tool parked there in its class colour; a press on one shows that tool.
    ''' </summary>
    Private Sub DrawToolRack()
        Dim rack As New pnl_SimplePanel
        With rack
            .Parent = Me
            Set_Panel_New(rack)
            .Left = pnlEditor.Left
            .Top = pnlEditor.Top + pnlEditor.Height + sn(20)
            .Width = PnlToolInfoHolder.Left + PnlToolInfoHolder.Width - .Left
            .Height = sn(110)
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(sn(15), sn(5), 0, 0)
            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .Text = "Tool Rack"
        End With
        Dim slotWidth As Integer = (rack.Width - sn(20)) \ 13
        For p As Integer = 0 To 12
            ParkSlot(p) = New pnl_SimplePanel
            With ParkSlot(p)
                .Parent = rack
                Set_SimplePanel_New(ParkSlot(p))
                .BorderShow = True
                .BorderWidth = sn(2)
                .Corners.All = sn(6)
                .Left = sn(10) + p * slotWidth
                .Top = sn(30)
                .Width = slotWidth - sn(6)
                .Height = rack.Height - .Top - sn(10)
                .Font = eFont.Font("Arial", sn(8), FontStyle.Regular)
                .ForeColor = Color.White
                .Tag = p
                If p = 0 Then .Text = "Lock"
                AddHandler .ButCLick, AddressOf ParkSlot_Click
            End With
        Next
    End Sub

    Private Sub ShowToolRack()
        Dim parked As List(Of DbTool) = SysData.UofW.Tools.GetAll().ToList().Where(Function(t) t.IsInstalled).ToList()
        For p As Integer = 1 To 12
            Dim tool As DbTool = parked.FirstOrDefault(Function(t) t.ParkPosition = p)
            ParkSlot(p).ColorFillSolid = If(tool Is Nothing OrElse tool.ToolClass Is Nothing, Color.FromArgb(40, 40, 40), Color.FromName(tool.ToolClass.Color))
            ParkSlot(p).Text = If(tool Is Nothing, p.ToString, p.ToString & vbCrLf & tool.Name)
        Next
    End Sub

    Private Sub ParkSlot_Click(sender As pnl_SimplePanel, e As MouseEventArgs)
        Dim tool As DbTool = SysData.UofW.Tools.GetAll().ToList().FirstOrDefault(Function(t) t.IsInstalled AndAlso t.ParkPosition = CInt(sender.Tag))
        If tool Is Nothing Then Exit Sub
        If Not ButList.Any(Function(b) b.TagEx Is tool) Then ShowTools(Data_Display.Scanned)
        If ButList.Any(Function(b) b.TagEx Is tool) Then ShowTool(tool)
    End Sub

    Private Sub SetListArrows()
        ListUpArrow.Enabled = TopRow > 0
        ListDwnArrow.Enabled = TopRow + NumberOfVisibleButtons < ButList.Count
    End Sub

    Private Sub UpListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        If TopRow > 0 Then TopRow -= 1
        pnlEditorScroll.Top = -TopRow * (butheight + spacer)
        SetListArrows()
    End Sub

    Private Sub DownListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        If TopRow + NumberOfVisibleButtons < ButList.Count Then TopRow += 1
        pnlEditorScroll.Top = -TopRow * (butheight + spacer)
        SetListArrows()
    End Sub

#End Region

#Region "Tool conformance"

    ''' <summary>
    ''' The form a signature for a tool is asked on: the page in front.
    ''' </summary>
    Public Shared Function GetParentForm() As Form
        Return If(Graphics_Interpreter.Active_Form, TryCast(AppGlobals.ActiveForm, Form))
    End Function

    ''' <summary>
    ''' Switches the tool's conformance check on ("ENABLE") or off ("DISABLE"): once on, the tool's
    ''' conformance expiry is checked before a run. True when the tool was changed.
    ''' </summary>
    Public Shared Function EnableToolConformance(ByVal tool As Object, ByVal showMessage As Boolean, ByVal owner As Form, ByVal action As String) As Boolean
        Dim t As DbTool = TryCast(tool, DbTool)
        If t Is Nothing Then Return False
        Dim enable As Boolean = action.ToUpper = "ENABLE"
        If Not enable AndAlso action.ToUpper <> "DISABLE" Then Return False
        t.ConformanceExpiryRequired = enable
        If Not enable Then t.ConformanceExpiry = DbTool.K_TOOL_CONFORMANCE_NOT_IN_USE
        SysData.UofW.Tools.SaveChanges()
        AuditTrailsModel.ReportAction("Edit Record", "Tool Resources", EnumAuditEventLabel.EditRecord.ToString, t.Name, t.SerialNo, "Conformance " & If(enable, "enabled", "disabled"))
        If showMessage Then Messages.DispMsg(String.Format("Tool conformance {0} for {1} ({2})", If(enable, "enabled", "disabled"), t.Name, t.SerialNo), "OK", owner)
        Return True
    End Function

    ''' <summary>
    ''' Shows the tool's conformance on the owner's tool data panel (OptionInfo): its expiry while
    ''' the check is on, nothing while it is off.
    ''' </summary>
    Public Sub ManageToolConformanceVisibility(ByVal owner As Object, ByVal tool As DbTool)
        Dim panel As pnl_SimplePanel = owner.OptionInfo
        If panel Is Nothing Then Exit Sub
        If tool Is Nothing OrElse Not tool.ConformanceExpiryRequired Then
            panel.Visible = False
            Exit Sub
        End If
        If tool.ConformanceExpiry > DbTool.K_TOOL_CONFORMANCE_NOT_IN_USE Then
            Dim expiry As New DateTime(tool.ConformanceExpiry)
            panel.Text = "Conformance expires" & vbCrLf & expiry.ToString("dd MMM yyyy")
            panel.ForeColor = If(expiry > DateTime.Now, Color.White, Color.Red)
        Else
            panel.Text = "Conformance check" & vbCrLf & "not yet done"
            panel.ForeColor = Color.Gold
        End If
        panel.Visible = True
    End Sub

#End Region

#Region "Menu"

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        Hide()
        Close()
        Dispose()
    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        Select Case sender.Tag.ToString
            Case "Select"
                If SelectedTool Is Nothing Then Exit Sub
                Common.Msg.dialogMessage = SelectedTool.ToolClassID & ":" & SelectedTool.SerialNo
                Back_Click(but_back_new, e)
            Case "Scan"
                ScanTools()
            Case Else
                ShowTools(DirectCast([Enum].Parse(GetType(Data_Display), sender.Tag.ToString), Data_Display))
        End Select
    End Sub

    ''' <summary>
    ''' Scan Tools (the page the workflow's tool messages send the user to): the tool rack is
    ''' scanned as a run scans it, the registration form opening for each unregistered tool found,
    ''' and the scanned tools are shown.
    ''' </summary>
    Private Sub ScanTools()
        If Mode.IsDemo Then
            Messages.DispMsg("This function is not allowed in Offline Mode", "OK", Nothing)
            Exit Sub
        End If
        RunCommands.ConnectToDaltara(True, False, False, True, True, True)
        If Not daltaRa.Sampler.daltaRaSampler.Instance.IsConnected Then Exit Sub
        If Commands.ToolManager.Instance.CheckToolEngaged(True) Then Exit Sub
        If Not RunCommands.DoInit(Nothing, daltaRa.Sampler.daltaRaSampler.AxisInit.Home, False, True, False, False) Then Exit Sub
        ' The scan form is the shared dscan, as the run opens it: the interpreter opens the
        ' registration form over it for each unregistered tool the scan reports.
        Try
            If IsNothing(dscan) Then dscan = New Deck_Scan
            dscan.Loadform(Me, RegType.Tools)
            dscan.ShowDialog(Me)
        Finally
            dscan = Nothing
            Commands.LockCommands.Instance.LockSystem()
        End Try
        ShowToolRack()
        ShowTools(Data_Display.Scanned)
    End Sub

#End Region

End Class
