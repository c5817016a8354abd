Imports daltaRa.Database
Imports daltaRa.PresentationLayer.Models

''' <summary>
''' The list of the workflows in the database, to open one for editing or running (Workflow >
''' Open and Run), or the name to save the edited workflow under (the editor's Save As) or to
''' export a file under (Description). The choice goes back in Msg.dialogMessage:
''' "EDITFILE:name" or "RUNFILE:name" from a list, the name alone from a save or export, and ""
''' when the user goes Back.
''' </summary>
Public Class Selector_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    Private MyOwner As Form
    Private m_display As Declarations.ListDisplay
    Private m_workflow As wfWorkflowName = Nothing
    Private m_name As String = ""

    Private pnlHeader_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Private BackPanel As pnl_SimplePanel
    Private pnlListHeader As pnl_SimplePanel
    Private scrollholder As pnl_SimplePanel
    Private pnlListScroll As pnl_SimplePanel
    Private pnlName As pnl_SimplePanel
    Private ListUpArrow As but_IndentedRound
    Private ListDownArrow As but_IndentedRound
    Private butFunc As New List(Of but_SimpleButton)
    Private ButList As New List(Of but_ListButton)
    Private butHeight As Integer = SysTools.sn(50)
    Private m_numberOfButtons As Integer = -1
    Private m_numberOfVisibleButs As Integer = 8
    Private listTopBut As Integer = 0
    ''' <summary>
    ''' -1 means no row is highlighted.
    ''' </summary>
    Private m_selectedItemIndex As Integer = -1
    Private m_workflows As New List(Of DbWorkflow)

    ''' <summary>
    ''' The workflow being saved: its name is offered, and saving over it asks nothing.
    ''' </summary>
    Private Class wfWorkflowName
        Public Name As String
        Public WorkflowID As String
    End Class

    Public Sub New()
        Me.Name = "Selector_Workflow"
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
    End Sub

    ''' <summary>
    ''' data is the workflow being saved (SaveFile) or the file name offered (Export).
    ''' </summary>
    Public Sub LoadForm(ByVal owner As Form, ByVal display As Declarations.ListDisplay, Optional ByVal data As Object = Nothing)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        MyOwner = owner
        m_display = display
        Msg.dialogMessage = ""
        If TypeOf data Is Workflow.wfWorkflow Then
            Dim wf As Workflow.wfWorkflow = data
            m_workflow = New wfWorkflowName With {.Name = wf.Name, .WorkflowID = wf.WorkflowID}
            m_name = If(wf.Name, "")
        ElseIf data IsNot Nothing Then
            m_name = data.ToString
        End If
        Me.Opacity = 0
        Header_New.SetSize_New(Me, False, True, True, True)
        Me.Visible = False
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, "Workflow Selector//" & HeaderTitle())
    End Sub

    Private Function HeaderTitle() As String
        Select Case m_display
            Case ListDisplay.EditFile : Return "Open Workflow"
            Case ListDisplay.RunFile : Return "Run Workflow"
            Case ListDisplay.Export : Return "Export"
            Case Else : Return "Save Workflow As"
        End Select
    End Function

    Private Sub Selector_Workflow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
    End Sub

    Private Sub Selector_Workflow_Load(sender As Object, e As EventArgs) Handles Me.Load
        SetPos(Me)
        Me.Show()
        Me.BringToFront()
        Transition.fade_in(Me, 5)
        PageMenu = "Workflow Selector"
        Header_New.ShowPageHelp(PageMenu, False)
        Me.Update()
        DrawLister()
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.OpenPreviousForm.ToString)
        sender.HLState = False
        Msg.dialogMessage = ""
        Me.Close()
        Me.Dispose()
    End Sub

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

    Private ReadOnly Property Listing As Boolean
        Get
            Return m_display = ListDisplay.EditFile Or m_display = ListDisplay.RunFile
        End Get
    End Property

    Private Sub DrawLister()
        Dim PanelLeft As Integer = Skin.Background.FramePos_left + SysTools.sn(150)
        Dim PanelWidth As Integer = Skin.Background.FrameSize_Width - (2 * PanelLeft) - SysTools.sn(20)
        Dim PanelTop As Integer = Skin.Background.FramePos_top + SysTools.sn(50)

        BackPanel = New pnl_SimplePanel
        With BackPanel
            .Parent = Me
            Set_Panel_New(BackPanel)
            .ColorFillSolid = Skin.Panels.PanelColor
            .BorderWidth = 0
            .BorderShow = False
            .Top = PanelTop
            .Left = PanelLeft
            .Width = PanelWidth
            .Name = "BackPanel"
        End With

        Dim top As Integer = SysTools.sn(5)
        If Not Listing Then
            ' The name: a press opens the keyboard.
            pnlName = New pnl_SimplePanel
            With pnlName
                .Parent = BackPanel
                Set_SimplePanel_New(pnlName)
                .Top = SysTools.sn(15)
                .Left = SysTools.sn(15)
                .Width = BackPanel.Width - .Left - SysTools.sn(80)
                .Height = butHeight
                .Corners.All = .Height / 2 - 1
                .ColorFillSolid = Skin.DarkestGray
                .ForeColor = Color.White
                .AuxForeColor = Skin.Orange
                .AuxText = If(m_display = ListDisplay.Export, "File Name", "Workflow Name")
                .AuxTextAlign = ContentAlignment.TopLeft
                .AuxTextMargin = New Padding(SysTools.sn(20), SysTools.sn(2), 0, 0)
                .AuxFont = eFont.Font("Arial", SysTools.sn(10), FontStyle.Italic)
                .TextAlign = ContentAlignment.MiddleCenter
                .Font = eFont.Font("Arial", SysTools.sn(16), FontStyle.Bold)
                .Text = m_name
                AddHandler .ButCLick, AddressOf EnterName
            End With
            top = pnlName.Top + pnlName.Height + SysTools.sn(10)
        End If

        pnlListHeader = New pnl_SimplePanel
        With pnlListHeader
            .Parent = BackPanel
            .Top = top
            .Left = SysTools.sn(15)
            .Width = BackPanel.Width - .Left - SysTools.sn(80)
            .Height = SysTools.sn(30)
            .BackColor = System.Drawing.Color.Transparent
            .Name = "List Header"
            .Text = If(m_display = ListDisplay.Export, "", "Workflows")
        End With

        Dim maxHeight As Integer = Skin.Background.FrameSize_Height - BackPanel.Top - pnlListHeader.Top - pnlListHeader.Height - SysTools.sn(120)
        m_numberOfVisibleButs = Math.Max(1, CInt(Math.Floor(maxHeight / butHeight)))
        If m_display = ListDisplay.Export Then m_numberOfVisibleButs = 0

        scrollholder = New pnl_SimplePanel
        With scrollholder
            .Parent = BackPanel
            Set_SimplePanel_New(scrollholder)
            .Corners.All = SysTools.sn(10)
            .ColorFillSolid = Skin.Panels.PanelColor
            .BorderWidth = 0
            .BorderShow = False
            .Top = pnlListHeader.Top + pnlListHeader.Height + SysTools.sn(8)
            .Left = pnlListHeader.Left
            .Width = pnlListHeader.Width
            .Height = m_numberOfVisibleButs * butHeight
        End With

        pnlListScroll = New pnl_SimplePanel
        With pnlListScroll
            .Parent = scrollholder
            .TransPortion = 0
            Set_SimplePanel_New(pnlListScroll)
            .ColorFillSolid = Skin.Panels.PanelColor
            .Top = 0
            .Left = 1
            .Name = "Scrolling Panel"
            .Width = scrollholder.Width - 2
            .BringToFront()
        End With

        ListUpArrow = New but_IndentedRound
        With ListUpArrow
            .Parent = BackPanel
            .UserTransparency = 0
            Set_ArrowButton_New(ListUpArrow, ButtonDirection.Up)
            .Enabled = False
            .Tag = "List"
            .Width = SysTools.sn(40)
            .Height = SysTools.sn(40)
            .Left = BackPanel.Width - .Width - SysTools.sn(7)
            .Top = scrollholder.Top + (scrollholder.Height / 2) - .Height - SysTools.sn(10)
        End With
        AddHandler ListUpArrow.ButCLick, AddressOf UpListArrow_Click

        ListDownArrow = New but_IndentedRound
        With ListDownArrow
            .Parent = BackPanel
            .UserTransparency = 0
            Set_ArrowButton_New(ListDownArrow, ButtonDirection.Down)
            .Enabled = False
            .Tag = "List"
            .Width = SysTools.sn(40)
            .Height = SysTools.sn(40)
            .Left = BackPanel.Width - .Width - SysTools.sn(7)
            .Top = scrollholder.Top + (scrollholder.Height / 2) + SysTools.sn(10)
        End With
        AddHandler ListDownArrow.ButCLick, AddressOf DWNListArrow_Click

        ' The function buttons, right-aligned under the list.
        Dim texts As New List(Of String)
        Select Case m_display
            Case ListDisplay.EditFile : texts.AddRange({"Run", "Open"})
            Case ListDisplay.RunFile : texts.Add("Run")
            Case ListDisplay.Export : texts.Add("Export")
            Case Else : texts.Add("Save")
        End Select
        Dim right As Integer = scrollholder.Left + scrollholder.Width
        For i As Integer = texts.Count - 1 To 0 Step -1
            Dim but As New but_SimpleButton
            With but
                .Parent = BackPanel
                .Height = SysTools.sn(40)
                Set_FunctionButton_New(but, -1)
                .Top = scrollholder.Top + scrollholder.Height + SysTools.sn(20)
                .Width = SysTools.sn(200)
                .Left = right - .Width
                .Text = texts(i)
                .Tag = texts(i)
                .Enabled = Not Listing
                .AuthTask = If(texts(i) = "Run", EnumPermission.WOM_Execute, EnumPermission.None)
            End With
            right = but.Left - SysTools.sn(20)
            AddHandler but.ButCLick, AddressOf Func_Click
            butFunc.Add(but)
        Next
        BackPanel.Height = butFunc(0).Top + butFunc(0).Height + SysTools.sn(15)

        If m_display <> ListDisplay.Export Then DisplayWorkflows()
    End Sub

    ''' <summary>
    ''' The workflows in the database that are not archived, by name.
    ''' </summary>
    Private Sub DisplayWorkflows()
        m_workflows = SysData.UofW.Workflows.GetAll.Where(Function(w) Not w.Archived).OrderBy(Function(w) w.Name).ToList
        For Each but As but_ListButton In ButList
            but.Visible = False
        Next
        ButList.Clear()
        For a As Integer = 0 To m_workflows.Count - 1
            Dim but As New but_ListButton
            ButList.Add(but)
            With but
                .Parent = pnlListScroll
                .Height = butHeight
                Set_FileListButton_New(but)
                .Tag = a
                .Left = SysTools.sn(1)
                .Width = pnlListScroll.Width - SysTools.sn(2)
                .Top = a * butHeight
                .Text = m_workflows(a).Name
                .AuxText = String.Format("{0}   {1}", m_workflows(a).Status, New DateTime(m_workflows(a).ModifiedDate).ToLocalTime.ToString("g"))
                pnlListScroll.Height = .Top + .Height
                AddHandler .ButCLick, AddressOf ListItem_Click
                AddHandler .ButDoubleCLick, AddressOf ListItem_DoubleClick
                AddHandler .GestureMove, AddressOf ScrollGesture
                AddHandler .GestureStop, AddressOf Scrollreleased
            End With
        Next
        m_numberOfButtons = m_workflows.Count - 1
        listTopBut = 0
        pnlListScroll.Top = 0
        SetListArrows()
    End Sub

    Private Sub ListItem_Click(sender As but_ListButton, e As MouseEventArgs)
        Dim index As Integer = CInt(sender.Tag)
        If m_selectedItemIndex > -1 AndAlso m_selectedItemIndex <> index Then ButList(m_selectedItemIndex).HLState = False
        m_selectedItemIndex = index
        sender.HLState = True
        If Listing Then
            For Each but As but_SimpleButton In butFunc
                but.Enabled = True
            Next
        Else
            ' A name from the list is the one to save over.
            m_name = m_workflows(index).Name
            pnlName.Text = m_name
        End If
    End Sub

    Private Sub ListItem_DoubleClick(sender As but_ListButton, e As MouseEventArgs)
        ListItem_Click(sender, e)
        If Listing Then ReplyWith(If(m_display = ListDisplay.EditFile, "Open", "Run"))
    End Sub

    Private Sub EnterName(sender As pnl_SimplePanel, e As MouseEventArgs)
        KB_Alpha.Display(Me, pnlName, False, If(m_display = ListDisplay.Export, "Enter File Name", "Enter Workflow Name"), m_name,
                         Declarations.KB_Enter.AlphaEntry, "Enter", Nothing, DbWorkflow.WORKFLOW_NAME_MAX_LENGTH)
        KB_Alpha.ShowDialog(Me)
        If Msg.dialogMessage.Trim <> "" Then m_name = Msg.dialogMessage.Trim
        Msg.dialogMessage = ""
        pnlName.Text = m_name
    End Sub

    Private Sub Func_Click(sender As but_SimpleButton, e As MouseEventArgs)
        sender.HLState = False
        ReplyWith(sender.Tag.ToString)
    End Sub

    Private Sub ReplyWith(ByVal action As String)
        Select Case action
            Case "Open", "Run"
                If m_selectedItemIndex < 0 Then Exit Sub
                Dim kind As ListDisplay = If(action = "Open", ListDisplay.EditFile, ListDisplay.RunFile)
                Msg.dialogMessage = kind.ToString.ToUpper & ":" & m_workflows(m_selectedItemIndex).Name
            Case "Export"
                If m_name = "" Then Exit Sub
                Msg.dialogMessage = m_name
            Case Else
                If m_name = "" Then
                    Messages.DispMsg("Enter a name for the workflow", "OK", Me)
                    Exit Sub
                End If
                ' Another workflow of that name is replaced only when the user agrees.
                Dim existing As DbWorkflow = SysData.UofW.Workflows.GetSingleByName(m_name)
                If Not IsNothing(existing) AndAlso (IsNothing(m_workflow) OrElse existing.WorkflowID <> m_workflow.WorkflowID) Then
                    FrmDialog.DisplayMessage(String.Format("A workflow named '{0}' exists already." & vbNewLine & "Replace it?", m_name), "Cancel|OK", Me)
                    FrmDialog.ShowDialog(Me)
                    If Msg.dialogReply <> DialogResult.OK Then
                        Msg.dialogMessage = ""
                        Exit Sub
                    End If
                End If
                Msg.dialogMessage = m_name
        End Select
        Dim reply As String = Msg.dialogMessage
        Me.Close()
        Me.Dispose()
        Msg.dialogMessage = reply
    End Sub

    Private Sub ScrollGesture(ByVal sender As but_ListButton, ByVal XVal As Single, ByVal YVal As Single)
        DoScrollGesture(sender, m_numberOfButtons + 1, m_numberOfVisibleButs, pnlListScroll, scrollholder, ListUpArrow, ListDownArrow, YVal)
    End Sub

    Private Sub ScrollMouse(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        DoScrollGesture(sender, m_numberOfButtons + 1, m_numberOfVisibleButs, pnlListScroll, scrollholder, ListUpArrow, ListDownArrow, CInt(e.Delta / 2))
    End Sub

    Private Sub Scrollreleased(sender As but_ListButton, e As MouseEventArgs)
        listTopBut = DoScrollReleasedFile(ButList, pnlListScroll, m_numberOfButtons, 0)
        SetListArrows()
    End Sub

    Private Sub SetListArrows()
        ListUpArrow.Enabled = listTopBut > 0
        ListDownArrow.Enabled = listTopBut + m_numberOfVisibleButs - 1 < m_numberOfButtons
    End Sub

    Private Sub DWNListArrow_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs)
        If listTopBut + m_numberOfVisibleButs - 1 < m_numberOfButtons Then
            listTopBut += 1
            pnlListScroll.Top = -1 * ButList(listTopBut).Top
        End If
        SetListArrows()
    End Sub

    Private Sub UpListArrow_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs)
        If listTopBut > 0 Then
            listTopBut -= 1
            pnlListScroll.Top = -1 * ButList(listTopBut).Top
        End If
        SetListArrows()
    End Sub

End Class
