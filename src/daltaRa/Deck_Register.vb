Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Declarations
Imports daltaRa.Graphics_Interpreter
Imports daltaRa.ToolEditor
Imports daltaRa.Common

Public Class Deck_Register

    Implements Interfaces_VB.iFormDisplay_New

#Region "Declarations"

    Private Enum ViewButs
        Scanned
        Registered
        Workflow
        Unregistered
        Scan
        SortVol
        SortUsed
    End Enum

    Private Const K_CMD_SCAN_TOOLS As String = "Scan Tools"
    Private Const K_CMD_CANCEL_SCAN As String = "Cancel Scan"

    Private MyOwner As Form
    Public pnlEditor As pnl_SimplePanel
    Public pnlEditorScrollHolder As pnl_SimplePanel
    Public pnlEditorScroll As pnl_SimplePanel
    Public pnlEditorFunc As pnl_SimplePanel
    Public ListUpArrow As but_IndentedRound
    Public InfoLabel As pnl_SimplePanel
    Public InfoLabel2 As pnl_SimplePanel
    Public ListDwnArrow As but_IndentedRound
    Public NumberOfVisibleButtons As Integer = 7
    Public butheight As Integer
    Public PnlToolInfoHolder As pnl_SimplePanel
    Public pnlInfoHolder As pnl_SimplePanel
    Public PnlToolInfo As pnl_SimplePanel
    Public pnlPicHolder As pnl_SimplePanel
    Public PicPanel As pnl_SimplePanel
    Public Toolname As pnl_SimpleText
    Public ToolInfo As pnl_SimplePanel
    Public OptionInfo As pnl_SimplePanel
    Public Info() As pnl_SimpleText
    Public Usage() As pnl_SimpleText
    Public Calib() As pnl_SimpleText
    Public SelectedTool As DbTool
    Public TargetTool As DbTool
    Public LeftCalDataPnl As RC_Simple_Button
    Public RightCalDataPnl As RC_Simple_Button
    Private classID As String   'Tool Class or Rack Class ID
    Private serialNo As String  'Tangible Item Tag ID
    Private posIndex As Integer
    Private Reg_type As Declarations.RegType = Declarations.RegType.None
    Private selectedTools As List(Of DbTool) = Nothing
    Private pnlBut As pnl_SimplePanel
    Public spacer As Integer
    Public ButList As New List(Of but_ListButton)
    Private ButListActive As Integer = -1
    Private Counter As Integer
    Private SelectedToolClass As DbToolClass
    Private but_Option1 As but_SimpleButton
    Private but_Option2 As but_SimpleButton
    Private but_Option3 As but_SimpleButton
    Private ToolRegBut As but_SimpleButton
    Private ToolNameBut As but_SimpleButton
    Private mSelectedSNo As String
    Private ToolClass As String = ""

    Private _auditTrailsService As New BusinessLayer.AuditTrails.AuditTrailsService

    Private pnlHeader_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

#End Region

#Region "Form State"

    ''' <summary>
    ''' LoadForm must run before LoadResource. It sets butheight and spacer, which the list layout
    ''' uses.
    ''' </summary>
    Public Overloads Sub LoadForm(regType As Declarations.RegType, pos_Index As Integer, tag_ID As String, Optional class_ID As String = "")

        Me.LoadForm()
        Me.LoadResource(regType, pos_Index, tag_ID, class_ID)
    End Sub

    Private Overloads Sub LoadForm()

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        Active_Form = Me

        ' The form is kept hidden and fully transparent while its controls are built. The Load
        ' handler shows it and fades it in.
        Me.Visible = False
        Me.Opacity = 0

        SendToBack()

        '----- Default Panel Sizing setup
        '      -------------------------
        Header_New.SetSize_New(Me, False, True, True, True)

        Me.Visible = False
        DrawHeader_New("Tool Resources//Registration")

        ' butheight and spacer are the row pitch used by CreateButList and the scroll arrows.
        butheight = sn(46) + sn(7)
        spacer = sn(7)

    End Sub

    Private Sub LoadResource(regType As Declarations.RegType, pos_Index As Integer, tag_ID As String, Optional class_ID As String = "")

        classID = class_ID
        serialNo = tag_ID
        posIndex = pos_Index
        Reg_type = regType

        If regType = Declarations.RegType.Tools Then
            ToolRegistration(classID)
        ElseIf regType = Declarations.RegType.Racks Then
            RackRegistration()
        End If

        Counter = -1

    End Sub

#End Region

#Region "Drawing"

#Region "Header"

    Private Sub DrawHeader_New(header_Text As String)

        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, header_Text)

    End Sub

#End Region

#Region "Drawing Methods"

    Private Sub ToolRegistration(strToolClass As String)

        SelectedToolClass = SysData.UofW.ToolClasses.GetSingle(strToolClass)


        If Not IsNothing(SelectedToolClass) Then
            Dim Tools As List(Of DbTool) = SysData.UofW.Tools.GetAll.ToList
            Dim MaxIndex As Integer = -1

            Try
                ' If any registered tool has no ToolClass, the lambda throws. The Catch then
                ' leaves MaxIndex at -1 and selectedTools unchanged.
                Me.selectedTools = Tools.FindAll(Function(p As DbTool)
                                                     Return p.ToolClass.ToolClassID = SelectedToolClass.ToolClassID
                                                 End Function)
                ' MaxIndex is Count - 1. A value of 0 means one matching tool, above 0 means
                ' several, and -1 means none.
                MaxIndex = CType(Me.selectedTools.Count - 1, Integer)
            Catch
            End Try

            ' SelectedTool must exist before DisplayToolData, which skips everything when it is
            ' Nothing.
            SelectedTool = DbTool.Create

            ' classID is the same value LoadResource passed in as strToolClass.
            SelectedTool.ToolClass = SysData.UofW.ToolClasses.GetSingle(classID)

            SelectedTool.SerialNo = serialNo
            SelectedTool.Name = ""

            ' DrawToolEditor must run first. DrawToolDataPanel positions InfoLabel from pnlEditor,
            ' and DisplayToolData fills pnlEditorScroll.
            DrawToolEditor()


            DrawToolDataPanel()
            DisplayToolData(classID)

            ' This runs after DisplayToolData, so this wording replaces the header text set there.
            ' With MaxIndex -1 the header keeps that earlier text.
            If MaxIndex = 0 Then
                pnlEditor.Text = String.Format("Registered {0} Tool", SelectedTool.ToolClass.Description)
            ElseIf MaxIndex > 0 Then
                pnlEditor.Text = String.Format("Registered {0} Tools", SelectedTool.ToolClass.Description)
            End If
            Dim MarginX As Integer = sn(0.9 * DotsPer_CM_Y)


            ' pnlBut is placed below ToolInfo, whose height is set in DisplayToolData, so this
            ' must follow it.
            pnlBut = New pnl_SimplePanel
            With pnlBut
                .Parent = PnlToolInfo
                Skin_1.Set_SimplePanel_New(pnlBut)
                .Top = ToolInfo.Top + ToolInfo.Height + sn(5)
                .Left = sn(13)
                .Height = PnlToolInfo.Height - .Top - sn(5)
                .Width = PnlToolInfo.Width - .Left
                .BackColor = Color.Transparent
                .Enabled = True
            End With
            DisplayToolRegButtons()

            Dim CurUser As DbUser = SysData.UofW.UserRepository.GetSingle(ActiveSession.User.Username)
            Dim CurUserAcc As DbUserAccessLevel = SysData.UofW.UserAccessLevels.GetSingleByID(ActiveSession.User.AccessLevelID, False)

            ' Without RegisterItem permission, the flashing prompt is hidden and the access
            ' message is shown instead. The buttons also carry AuthTask.
            If Not Authority.IsAuthorised(EnumPermission.RegisterItem) Then
                InfoLabel.Visible = False
                DisplayInfoLabel2(SelectedToolClass)

            Else
                Button_Flash.FlashText(InfoLabel, 500, Color.Black, Color.Gold)

                InfoLabel2.Visible = False
            End If

        Else
            DisplayRegOptions("Tool")

        End If

    End Sub

    Private Sub RackRegistration()

    End Sub

    Private Sub DisplayToolData(strToolClass As String)

        Dim MaxIndex As Integer
        Dim Tools As List(Of DbTool)

        MaxIndex = 0
        SelectedToolClass = SysData.UofW.ToolClasses.GetSingle(strToolClass)

        If Not IsNothing(SelectedTool) Then
            Tools = Editor.CreateToolList(Tool_List.Registered)
            MaxIndex = -1

            Try
                Me.selectedTools = Tools.FindAll(Function(p As DbTool)
                                                     Return p.ToolClass.ToolClassID = SelectedToolClass.ToolClassID
                                                 End Function)
                MaxIndex = CType(Me.selectedTools.Count - 1, Integer)
            Catch
            End Try

            If MaxIndex = 0 Then
                pnlEditor.Text = String.Format("Registered {0}", SelectedTool.ToolClass.Description)
            ElseIf MaxIndex > 0 Then
                pnlEditor.Text = String.Format("Registered {0}s", SelectedTool.ToolClass.Description)
            End If

            Dim Sid As String = ""

            pnlEditorScroll.Visible = False

            ' CreateButList loops 0 To MaxIndex, so it makes one row per matching tool and none
            ' when MaxIndex is -1.
            CreateButList(MaxIndex)
            mSelectedSNo = ""

            Dim CurrIndex = -1
            Dim IndexTop = -1
            Dim TopOffset As Integer = 0

            If TopOffset + NumberOfVisibleButtons < 0 Then
                TopOffset = IndexTop + 1 - NumberOfVisibleButtons
                pnlEditorScroll.Top = pnlEditorScroll.Top - TopOffset * (butheight + spacer)
            Else
                pnlEditorScroll.Top = 0
            End If

            pnlEditorScroll.Visible = True

            ' This has to be done for each item otherwise errors thrown
            '===========================================================
            If Not IsNothing(SelectedToolClass) And serialNo > String.Empty Then
                ' IndexTop is -1 here, so no list row counts as selected.
                ButListActive = IndexTop

                DisplayToolInfoPanel(Me)
                DisplayToolInfo(Me, False)
                DisplayToolPicture(SelectedTool, Me)

                ' Info is filled by DisplayToolInfo and must hold at least one row. Otherwise
                ' lastInd is -1.
                Dim lastInd As Integer = Info.Count - 1

                ' ToolInfo grows to the bottom of its last Info row plus sn(5).
                ToolInfo.Height = Info(lastInd).Top + Info(lastInd).Height + sn(5)

                DisplayInfoLabel(SelectedToolClass)

                PnlToolInfoHolder.Visible = True

            End If

        End If

    End Sub

    Private Function GetToolClass(toolClassKey As String) As DbToolClass

        Dim ToolClassRepo As DbToolClassRepository = SysData.UofW.ToolClasses
        Dim _ToolClass As DbToolClass = ToolClassRepo.GetSingle(toolClassKey)

        Return _ToolClass

    End Function

    Private Sub DrawToolButs(ByVal butIndex As Integer, ByVal toolNameText As String)

        ButList.Add(New but_ListButton)
        With ButList(butIndex)

            .Text = String.Format("{0}", toolNameText)
            .AuxText = String.Format("Tool Class: {0} - {1}", SelectedToolClass.ToolClassID, SelectedToolClass.Description)
            .TagEx = ToolClass
            .Tag = butIndex
            .Name = toolNameText
            .HLState = False
            .ForeColor = Color.White
            .AuxForeColor = Color.LightGray
            .ListLocked = False
        End With

    End Sub

    Private Sub DrawRackButs(ByVal butIndex As Integer, ByVal RackClass As DbRackClass, ByVal isLocked As Boolean)

        If butIndex >= ButList.Count Then
            ButList.Add(New but_ListButton)
        End If

        With ButList(butIndex)

            .Text = String.Format("{0}", RackClass.Name)
            .AuxText = String.Format("Rack Class: {0}", RackClass.ClassID)
            .TagEx = RackClass
            .Tag = butIndex
            .Name = RackClass.ClassID
            .HLState = False
            If isLocked Then
                .ForeColor = Color.Gray
                .AuxForeColor = Color.Gray
                .ListLocked = True
                .Tag = Nothing
            Else
                .ForeColor = Color.White
                .AuxForeColor = Color.LightGray
                .ListLocked = False
            End If
        End With

    End Sub

    Private Sub DisplayToolRegButtons()

        ToolRegBut = New but_SimpleButton
        With ToolRegBut
            .Parent = pnlBut
            .Height = sn(34)
            Skin_1.Set_FunctionButton_New(ToolRegBut, -1)
            ' ToolRegBut is pinned to the bottom of pnlBut across its full width. ToolNameBut sits
            ' top right and stays hidden until a unique name is entered.
            .Top = pnlBut.Height - .Height
            .Left = 0
            .Width = pnlBut.Width - (2 * .Left)
            .Text = "Register Tool"
            .Tag = "NameTool"
            .AuthTask = EnumPermission.RegisterItem
            AddHandler .ButMouseUp, AddressOf RegTool_Click
        End With

        ToolNameBut = New but_SimpleButton
        With ToolNameBut
            .Parent = pnlBut
            .Height = sn(25)
            Skin_1.Set_FunctionButton_New(ToolNameBut, -1)
            .Top = 0
            .Width = sn(120)
            .Left = pnlBut.Width - .Width
            .Text = "Rename Tool"
            .Tag = "NameTool"
            .BringToFront()
            .Visible = False
            .AuthTask = EnumPermission.RegisterItem
            AddHandler .ButMouseUp, AddressOf RegTool_Click
        End With

    End Sub

    Private Sub RegTool_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)

        Dim navText As String
        ' Tags are only ever "NameTool" or "ToolReg", so one of these cases always sets navText
        ' before it is logged.
        Select Case sender.Tag.ToString()
            Case "NameTool"
                navText = "Rename Tool"
            Case "ToolReg"
                navText = "Register Tool"
        End Select
        _auditTrailsService.ReportAction("Navigate", "Tool Resources", BusinessLayer.AuditTrails.EnumAuditEventLabel.NavigateGeneric.ToString, navText)

        ' ToolRegBut acts in two steps through its Tag. "NameTool" opens the name keyboard, and
        ' EnterToolname switches the Tag to "ToolReg" only for a unique name. ToolNameBut keeps
        ' "NameTool", so it always reopens naming.
        Select Case sender.Tag.ToString()
            Case "NameTool"
                'Register a new Tool
                '-------------------
                'This is a new Tool to the system.
                'Give it a name
                ToolRegBut.Update()
                Button_Flash.FlashText(InfoLabel, 0, Color.Black)
                Dim tName As String = Toolname.Text
                ' An empty name gets a default. Generic classes use the class description alone.
                ' Other classes append the serial, e.g. description "Tip" and serial "42" give
                ' "Tip - 42". Either default still has to pass the uniqueness check.
                If tName = String.Empty Then
                    If SelectedToolClass.IsGeneric Then
                        tName = SelectedToolClass.Description
                    Else
                        tName = String.Concat(SelectedToolClass.Description, " - ", serialNo)
                    End If
                End If
                EnterToolname(tName)  'This writes the chosen tool into the edit box ToolName

                ' This records the accepted name only when EnterToolname found it unique.
                If ToolRegBut.Tag.ToString() = "ToolReg" Then
                    _auditTrailsService.AddAuditEvent("Tool Resources", BusinessLayer.AuditTrails.EnumAuditEventLabel.ToolCreated.ToString, serialNo, Toolname.Text)
                End If

            Case "ToolReg"
                'Register an existing Tool
                '-------------------------
                'Ready to register this Tool.
                ToolRegBut.Update()
                ' On failure the form stays open with the chosen name, so the user can retry or
                ' press Back.
                If Not RegisterTool() Then
                    InfoLabel.AuxText = String.Format("{0} ({1} has NOT been successfully registered - press 'Back' to continue)", Toolname.Text, serialNo)
                    Button_Flash.FlashText(InfoLabel, 1000, Color.Black, Color.Gold, True)
                Else
                    ' Make sure Tool conformance is set
                    '----------------------------------
                    My.Forms.Deck_Tools.ManageToolConformanceVisibility(Me, SysData.UofW.Tools.GetSingle(serialNo))

                    _auditTrailsService.AddAuditEvent("Tool Resources", BusinessLayer.AuditTrails.EnumAuditEventLabel.ToolRegistered.ToString, Toolname.Text, serialNo)

                    ' After Close and Dispose this instance is finished. ButList is Nothing, so
                    ' the form cannot be loaded again.
                    ButList = Nothing

                    Me.Close()
                    MyBase.Dispose()
                End If
        End Select


    End Sub

    Private Sub EnterToolname(value As String)

        ' "nvarchar(100)" splits to "100)", is trimmed to "100", and subtracting 1 converts it to
        ' a number, so maxLength is 99 characters.
        Dim maxLength As Integer = Convert.ToInt32("nvarchar(100)".Split("(")(1).Trim(")") - 1)

        My.Forms.KB_Alpha.Display(Me, Toolname, False, "Enter a Unique Tool Name to register this tool", value, KB_Enter.AlphaEntry, "Enter", New Size(0, 0), maxLength, False, False, ScrollBars.None, 14, 3)
        My.Forms.KB_Alpha.ShowDialog(Me)

        ' An empty dialogMessage means nothing was entered. The buttons return to the naming step,
        ' and Toolname keeps its previous text.
        If dialogMessage <> "" Then
            ' The name is only shown white and made registrable when no registered tool has the
            ' same name.
            If CheckUniqueToolName(dialogMessage) Then
                'New Toolname is unique
                '----------------------
                Toolname.ForeColor = Color.White
                Toolname.Text = dialogMessage
                ToolNameBut.Visible = True
                ToolRegBut.Text = "Complete Registration"
                ToolRegBut.Tag = "ToolReg"

            Else
                'Tool Name is already registered
                '-------------------------------
                Toolname.ForeColor = Color.Red
                Toolname.Text = dialogMessage
                ToolRegBut.Text = "Register Tool"
                ToolRegBut.Tag = "NameTool"

                ToolNameBut.Visible = False

                ' Trim only affects the message. The uniqueness check used the untrimmed text.
                DispMsg(String.Format("Tool name: {0} is already registered.{1} Enter a unique tool name for the scanned tool",
                                      Trim(dialogMessage),
                                      vbCrLf), "OK", Me)

            End If
        Else
            ToolRegBut.Text = "Register Tool"
            ToolRegBut.Tag = "NameTool"
            ToolNameBut.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' This returns True when the registered list is empty or has no exact match. Names are
    ''' compared with =, with no trimming.
    ''' </summary>
    Private Function CheckUniqueToolName(newToolName As String) As Boolean

        CheckUniqueToolName = True

        Dim Tools As List(Of DbTool) = Editor.CreateToolList(Tool_List.Registered)
        For ind = 0 To Tools.Count - 1
            If newToolName = Tools(ind).Name Then
                Return False
            End If
        Next

    End Function

    Private Function RegisterTool() As Boolean

        Return ToolEditor.RegisterTool(serialNo, Toolname.Text, classID, posIndex)

    End Function

    Private Sub DisplayInfoLabel(ByVal toolClassItem As DbToolClass)

        Dim InfoText As String = String.Format("The {0} scanned in position {1} needs to be registered before it can be used.",
                                               toolClassItem.Description, posIndex)

        InfoLabel.AuxText = InfoText


    End Sub

    Private Sub DisplayInfoLabel2(ByVal toolClassItem As DbToolClass)

        Dim InfoText As String = String.Format("The current User Access Level does not allow registering new tools. Press the 'Back' button to continue scanning.")

        InfoLabel2.AuxText = InfoText


    End Sub

    Public Sub DrawToolEditor(Optional ByVal ScanMode As Boolean = False)

        ToolEditor.DrawEditor(Me, Nothing)

        ' DrawEditor must have created ListUpArrow and ListDwnArrow. AddHandler on Nothing throws.
        AddHandler ListUpArrow.ButCLick, AddressOf UpListArrow_Click
        AddHandler ListDwnArrow.ButCLick, AddressOf DownListArrow_Click

    End Sub

    Private Sub DownListArrow_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs)

        ' If the list bottom would be within 1.3 row heights of the holder bottom, it snaps flush
        ' to the bottom and Down is disabled. This stops a partial step from leaving a gap.
        ' Otherwise it moves up one butheight.
        If pnlEditorScroll.Height + pnlEditorScroll.Top - (butheight * 1.3) < pnlEditorScrollHolder.Height Then
            pnlEditorScroll.Top = -1 * (pnlEditorScroll.Height - pnlEditorScrollHolder.Height)
            ListDwnArrow.Enabled = False
        Else
            pnlEditorScroll.Top = pnlEditorScroll.Top - butheight
        End If
        ListUpArrow.Enabled = True

    End Sub

    Private Sub UpListArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' If the list top is within 1.3 row heights of 0, it snaps to 0 and Up is disabled. For
        ' example, with butheight 53 the threshold is 68.9, so Top -60 goes to 0 rather than -7.
        If pnlEditorScroll.Top + butheight * 1.3 >= 0 Then
            pnlEditorScroll.Top = 0
            ListUpArrow.Enabled = False
        Else
            pnlEditorScroll.Top = pnlEditorScroll.Top + butheight
        End If
        ListDwnArrow.Enabled = True

    End Sub

    Private Sub DrawToolDataPanel()

        ToolEditor.DrawToolDataPanel(Me, True)

        InfoLabel = New pnl_SimplePanel
        With InfoLabel
            .Parent = Me
            .Height = sn(40)
            Skin_1.Set_InfoPanel_New(InfoLabel)
            .Left = pnlEditor.Left
            .Top = pnlEditor.Top - .Height - sn(10)
            ' The width leaves a margin on both sides equal to pnlEditor.Left.
            .Width = Skin.Background.FrameSize_Width - pnlEditor.Left * 2
            .AuxText = ""
            Button_Flash.FlashText(InfoLabel, 500, Color.Black, Color.Gold)
        End With

        InfoLabel2 = New pnl_SimplePanel
        With InfoLabel2
            .Parent = Me
            .Height = sn(60)
            Skin_1.Set_InfoPanel_New(InfoLabel2)


            ' This right-aligns near pnlEditor's right edge, offset by 18% of the primary screen
            ' width, e.g. 230 px on a 1280 px screen.
            .Left = pnlEditor.Left + pnlEditor.Width - Screen.PrimaryScreen.Bounds.Width * 0.18
            .Top = pnlEditor.Bottom - InfoLabel2.Height + sn(60)
            .Width = Skin.Background.FrameSize_Width * 0.65
            .AuxText = ""
            Button_Flash.FlashText(InfoLabel2, 500, Color.Black, Color.Gold)
        End With

    End Sub

    Private Sub ClearButtonList()

        For ind = 0 To ButList.Count - 1
            ButList(ind).Parent = Nothing
        Next
        ButList.Clear()
    End Sub

    Private Sub CreateButList(NoOfButs As Integer)

        Dim X_Top As Integer = 0

        ' Old rows are detached first, so reloading does not leave stale buttons on
        ' pnlEditorScroll.
        ClearButtonList()

        For ind = 0 To NoOfButs
            ButList.Add(New but_ListButton)
            With ButList(ind)
                .Parent = pnlEditorScroll
                .Height = butheight

                Skin_1.Set_ListButton_New(ButList(ind), but_ListButton.eStyle.Task)

                .BorderWidth = sn(1)
                .TextMargin = New Padding(0, sn(5), 0, 0)
                .Padding = New Padding(sn(0), sn(0), sn(20), sn(0))
                .Margin = New Padding(sn(2), SystemSettings.TaskSpacing / 2, sn(5), SystemSettings.TaskSpacing / 2)
                .Name = "ButList"
                .AuxSpacePercent = 50
                .AuxFont = eFont.Font("Calibri", sn(9), FontStyle.Regular)
                .Visible = True
                .BringToFront()
                ' Rows are butheight + spacer apart. Row ind sits at ind * (butheight + spacer).
                .Top = X_Top + (ind * butheight) + (ind * spacer)
                .Left = sn(25)
                .Width = pnlEditorScroll.Width - .Left
                .Tag = Nothing
                ' ind never exceeds selectedTools.Count - 1, because the caller passes Count - 1
                ' as NoOfButs.
                .Text = String.Format("{0}", selectedTools(ind).Name)
                .AuxText = String.Format("Tool Class: {0} - {1}", SelectedToolClass.ToolClassID, SelectedToolClass.Description)
                .TagEx = ToolClass
                .Tag = ind
                .Name = selectedTools(ind).Name
                .HLState = False
                .ForeColor = Color.White
                .AuxForeColor = Color.LightGray
                ' Rows list existing tools for reference only and are locked against selection.
                .ListLocked = True
                ' pnlEditorScroll ends one spacer below the last row. The scroll arrows compare
                ' this height with pnlEditorScrollHolder.
                pnlEditorScroll.Height = .Top + .Height + spacer
            End With

        Next

    End Sub

    Public Sub DisplayRegOptions(Type As String)

        Dim but_bar As New pnl_SimplePanel
        With but_bar
            .Parent = Me
            Skin_1.Set_Dialog_New(but_bar)
            .Left = sn(62)
            .Width = Skin.Background.FrameSize_Width - (.Left * 2)
            .TextAlign = ContentAlignment.TopCenter

            .Text = "Information about this " & Type & " is not available on this system" & vbCrLf & vbCrLf &
                "The following options are availabe for loading the required " & Type & " information:"
            .Font = eFont.Font("Arial", sn(14), FontStyle.Regular)
            .ForeColor = Color.White
            .Height = sn(390)
            ' The panel is centred vertically in the background frame.
            .Top = Skin.Background.FramePos_top + Skin.Background.FrameSize_Height / 2 - (.Height / 2)
        End With

        'Option 1
        '========

        Me.but_Option1 = New but_SimpleButton
        With Me.but_Option1
            .Parent = but_bar
            .Height = sn(60)
            Skin_1.Set_FunctionButton_New(Me.but_Option1, sn(20))
            .Top = sn(100)
            .Width = sn(150)
            .Left = sn(80)
            .Text = "Select"
            AddHandler .ButMouseUp, AddressOf Install_Download
        End With
        Dim but_AutoText As New but_Button
        With but_AutoText
            .Top = Me.but_Option1.Top
            Set_Transparent(but_AutoText)
            .Left = Me.but_Option1.Left + Me.but_Option1.Width + sn(10)
            .Parent = but_bar
            .Width = but_bar.Width - .Left - sn(10)
            .TextAlign = ContentAlignment.MiddleLeft
            .Text = "If this tablet is connected to a network the " & Type & " file can be automatically downloaded and installed."
            .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
            .ForeColor = Color.White
            .Height = Me.but_Option1.Height
        End With

        'Option 2
        '========
        Me.but_Option2 = New but_SimpleButton
        With Me.but_Option2
            .Parent = but_bar
            .Height = Me.but_Option1.Height
            Skin_1.Set_FunctionButton_New(Me.but_Option2, sn(20))
            .Top = Me.but_Option1.Top + Me.but_Option1.Height + sn(30)
            .Width = Me.but_Option1.Width
            .Left = Me.but_Option1.Left
            .Text = "Select"
            AddHandler .ButMouseUp, AddressOf InstallFromFile
        End With
        Dim but_ManText As New but_Button
        With but_ManText
            .Top = Me.but_Option2.Top
            Set_Transparent(but_ManText)
            .Left = Me.but_Option2.Left + Me.but_Option2.Width + sn(10)
            .Parent = but_bar
            .Width = but_bar.Width - .Left - sn(10)
            .TextAlign = ContentAlignment.MiddleLeft
            .Text = "Upload and install the " & Type & " file from a specific location"
            .Font = eFont.Font("Arial", sn(9), FontStyle.Regular)
            .ForeColor = Color.White
            .Height = Me.but_Option2.Height
        End With

        but_bar.Show()

    End Sub

    Public Sub Install_Download(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Public Sub InstallFromFile(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

#End Region

#End Region

#Region "Hardware Menu"

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click

        ' Hiding first means the form is not repainted while it closes.
        Me.Hide()
        Me.Close()
        MyBase.Dispose()

    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New

    End Sub

#End Region

#Region "Events Methods"

    Private Sub Deck_Register_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        ' Both globals are reset on activation, so returning from a dialog such as KB_Alpha points
        ' them back at this form.
        AppGlobals.ActiveForm = Me
        Active_Form = Me

    End Sub
 
#End Region

    Private Sub Deck_Register_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetPos(Me)
        Me.Show()
        Transition.fade_in(Me, 3)
        Me.BringToFront()

    End Sub
End Class
