Imports daltaRa.Tasks.Common
Imports daltaRa.Workflow
Imports daltaRa.Database
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' Members of the workflow editor: the drawing of the editor, the page menu's dispatcher and
''' Back, and the updates of task groups, tasks and variables.
''' </summary>
Partial Public Class Editor_Workflow

#Region "Page menu and Back"

    ''' <summary>
    ''' The page menu's entries (DisplayPageMenu) by the key each button carries in its Tag.
    ''' </summary>
    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As EventArgs) Implements iFormDisplay_New.PageMenu_Click_New
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.NavigateToClickedItem.ToString, sender.Text)
        Try
            Select Case sender.Tag.ToString
                Case "Error List"
                    ' What Validate's run found stays listed until the workflow changes.
                    If NeedToValidate Then ValidateMe(-1, -1, True, sender, False, False)
                    Header_new.Hide()
                    ErrorDesc.LoadForm(Me)
                    ErrorDesc.ShowDialog()
                    Header_new.Show()
                    UpdatePageMenu()

                Case "ValidON"
                    ' The task checks, then the volumes the run would take from each tube.
                    ValidateMe(-1, -1, True, sender, True, True)
                    If Not Errorsfound Then
                        Try
                            Main.DoVolumeValidation()
                        Catch ex As Exception
                            DebugHelper.WriteDebugError(ex)
                        End Try
                        UpdateErrorDisplay()
                        SetValidationBtn(Errorsfound Or Not Validation.WorkflowValidationCompleted)
                    End If

                Case "Save"
                    Dim firstSave As Boolean = (EditWorkFlow.WorkflowID = String.Empty)
                    If SaveWorkflow(eSaveType.SaveAs) Then
                        needToSave = False
                        mayNeedToSave = False
                        ManageApproveButtonState(firstSave)
                        UpdatePageMenu()
                    End If

                Case "Run"
                    ' A run request goes back to the main menu in Msg.dialogMessage.
                    If ExecuteWfRunFromWfEditor(sender) Then
                        Me.Close()
                        Me.Dispose()
                        Return
                    End If

                Case "Deck Display"
                    ShowDeckEditor(New Deck_Data With {.GroupIndex = -1, .TaskIndex = -1, .GroupType = EnumGroupType.LastGroup}, True)

                Case "Approve"
                    If needToSave OrElse EditWorkFlow.WorkflowID = String.Empty Then
                        Messages.DispMsg("The workflow must be saved before it is approved", "OK", Me)
                    ElseIf Helpers.SignDocument(Me, "Workflow: " & EditWorkFlow.Name, EditWorkFlow.WorkflowID,
                                                ElectronicSignatures.ElectronicRecordType.Workflow, New daltaRaDateTime().GetStandardDateString(False)) Then
                        EditWorkFlow.Status = "Approved"
                        m_viewController.Save(EditWorkFlow, False)
                        ManageApproveButtonState(False)
                        UpdatePageMenu()
                    End If

                Case "ViewSignatures"
                    Helpers.ShowSignatures(Me, "Workflow: " & EditWorkFlow.Name, EditWorkFlow.WorkflowID)
            End Select
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        sender.HLState = False
    End Sub

    ''' <summary>
    ''' Leaves the editor. Unsaved changes are offered for saving first; Cancel stays in the
    ''' editor.
    ''' </summary>
    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements iFormDisplay_New.Back_Click
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.OpenPreviousForm.ToString)
        sender.HLState = False
        If needToSave AndAlso m_Mode = EditorMode.Edit AndAlso LoadedTasks() Then
            FrmDialog.DisplayMessage("The workflow has unsaved changes." & vbNewLine & "Save them before closing?", "Cancel|No|Yes", Me)
            FrmDialog.ShowDialog(Me)
            If Msg.dialogReply = DialogResult.Cancel Then Exit Sub
            If Msg.dialogReply = DialogResult.Yes AndAlso Not SaveWorkflow(eSaveType.SaveAs) Then Exit Sub
        End If
        needToSave = False
        Msg.dialogMessage = ""
        Me.Close()
        Me.Dispose()
    End Sub

#End Region

#Region "Drawing"

    ''' <summary>
    ''' The editor's area between the page menu and the task group menu at the foot of the page:
    ''' the scrolling list of task groups, with its arrows at the right. Each task row has five
    ''' columns: the select tab, the task, then its input, auxiliary and output deck groups.
    ''' </summary>
    Private Sub DrawWorkFlowEditor()
        Dim arrowSize As Integer = sn(40)
        gutter = sn(10)
        ' DisplayTaskGroupFuncMenu puts the task group menu at this height.
        Dim bottomMenuTop As Integer = Skin.Background.FramePos_bottom - CInt(sbheight * 0.9) - sn(20)

        EditorHolder = New pnl_SimplePanel
        With EditorHolder
            .Parent = Me
            Set_Transparent(EditorHolder)
            .Left = Skin.Background.FramePos_left + sn(10)
            .Top = PageTop_New + sn(10)
            .Width = Skin.Background.FrameSize_Width - sn(20)
            .Height = bottomMenuTop - sn(30) - .Top
        End With

        pnlScrollHolder = New pnl_SimplePanel
        With pnlScrollHolder
            .Parent = EditorHolder
            Set_Transparent(pnlScrollHolder)
            .Left = 0
            .Top = 0
            .Width = EditorHolder.Width - arrowSize - gutter
            .Height = EditorHolder.Height
            .Visible = False
        End With

        pnlScroll = New pnl_SimplePanel
        With pnlScroll
            .Parent = pnlScrollHolder
            Set_Transparent(pnlScroll)
            .Left = 0
            .Top = 0
            .Width = pnlScrollHolder.Width
            .Height = pnlScrollHolder.Height
            AddHandler .GestureMove, New pnl_SimplePanel.GestureMoveEventHandler(AddressOf ScrollGesture)
        End With

        UpArrow = New but_IndentedRound
        With UpArrow
            .Parent = EditorHolder
            Set_ArrowButton_New(UpArrow, ButtonDirection.Up)
            .Width = arrowSize
            .Height = arrowSize
            .Left = EditorHolder.Width - arrowSize
            .Top = EditorHolder.Height / 2 - sn(20) - .Height
            .Enabled = False
            .AuthTask = EnumPermission.ViewOnly
            AddHandler .ButCLick, AddressOf UPArrow_Click
        End With

        DwnArrow = New but_IndentedRound
        With DwnArrow
            .Parent = EditorHolder
            Set_ArrowButton_New(DwnArrow, ButtonDirection.Down)
            .Width = arrowSize
            .Height = arrowSize
            .Left = EditorHolder.Width - arrowSize
            .Top = EditorHolder.Height / 2 + sn(20)
            .Enabled = False
            .AuthTask = EnumPermission.ViewOnly
            AddHandler .ButCLick, AddressOf DWNArrow_Click
        End With

        ' A task group panel is the scroll panel's width less sn(1) each side.
        Dim rowWidth As Integer = pnlScroll.Width - sn(2)
        ButLeftPos(0) = 0
        ButWidth(0) = TasKButHeight + sn(10)
        ButLeftPos(1) = ButWidth(0)
        ButWidth(1) = CInt((rowWidth - ButWidth(0)) * 0.38)
        ButLeftPos(2) = ButLeftPos(1) + ButWidth(1) + butPadding
        Dim groupWidth As Integer = (rowWidth - ButLeftPos(2) - gutter) \ 3
        For column As Integer = 2 To 4
            ButLeftPos(column) = ButLeftPos(2) + (column - 2) * groupWidth
            ButWidth(column) = groupWidth - butPadding
        Next
    End Sub

    ''' <summary>
    ''' The note shown under the editor while a task group has skipped deck groups.
    ''' </summary>
    Private Sub DrawSkipMessage()
        SkipMessage = New pnl_SimplePanel
        With SkipMessage
            .Parent = Me
            Set_SimplePanel_New(SkipMessage)
            .ColorFillSolid = Color.Transparent
            .BorderShow = False
            .Left = EditorHolder.Left
            .Top = EditorHolder.Top + EditorHolder.Height + sn(2)
            .Width = EditorHolder.Width
            .Height = sn(25)
            .Font = eFont.Font("Arial", sn(10), FontStyle.Regular)
            .ForeColor = Color.Gray
            .TextAlign = ContentAlignment.MiddleRight
            .Text = "SKIPPED deck groups are left out when the workflow runs"
            .Visible = SkipMessageStatus
        End With
    End Sub

    ''' <summary>
    ''' All disables the page menu and the task group menus, None enables them, and the other two
    ''' leave the menu they name enabled.
    ''' </summary>
    Public Sub DisableForm(Optional ByVal type As DisableType = DisableType.None)
        pnl_Menu.Enabled = (type = DisableType.None Or type = DisableType.NotPageMenu)
        Dim bottomEnabled As Boolean = (type = DisableType.None Or type = DisableType.NotBottomMenu)
        pnl_BottomMenu.Enabled = bottomEnabled
        pnl_BottomMenu_Edit.Enabled = bottomEnabled
        pnl_BottomMenu_Move.Enabled = bottomEnabled
        ' View modes keep the task group menus off (UpdateTaskGroupFuncMenu).
        If m_Mode = EditorMode.ViewFromRun OrElse m_Mode = EditorMode.ViewFromWFRunDB OrElse m_Mode = EditorMode.ViewFromRecoverWF Then UpdateTaskGroupFuncMenu()
    End Sub

    Public Sub DisplayEditorArrows(ByVal show As Boolean)
        UpArrow.Visible = show
        DwnArrow.Visible = show
        If show Then SetTaskArrows()
    End Sub

#End Region

#Region "Deck groups"

    ''' <summary>
    ''' A task's input, auxiliary or output button: the deck group editor chooses the group, and
    ''' the task takes it.
    ''' </summary>
    Private Sub butGroup_Click(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)
        ' Another task's settings or the task list are open: their own buttons close them first.
        If Edit_Mode = EditMode.VarsEdit Or Edit_Mode = EditMode.TaskGroupEdit Then Exit Sub
        Dim data As Deck_Data = sender.Tag
        SystemSettings.ActiveEditGroup = data.GroupIndex
        SystemSettings.ActiveEditTask = data.TaskIndex
        ShowDeckEditor(data, False)
        SystemSettings.ActiveEditGroup = -1
        SystemSettings.ActiveEditTask = -1
        sender.HLState = False
    End Sub

    ''' <summary>
    ''' Opens the deck group editor (GlobalForms.ge) for a task's group, or for the whole deck. Its
    ''' reply in Msg.dialogMessage reads "[DELETED][RENAMED]|[group]".
    ''' </summary>
    Private Sub ShowDeckEditor(ByVal data As Deck_Data, ByVal wholeDeck As Boolean)
        If IsNothing(GlobalForms.ge) OrElse GlobalForms.ge.IsDisposed Then
            GlobalForms.ge = New Editor_Groups
            Editor.Editor_Group_Loaded = False
        End If
        GlobalForms.ge._fromWFEditorDeckDisplayButton = wholeDeck
        GlobalForms.ge.FromWorkFlowGroupButton = Not wholeDeck
        Msg.dialogMessage = ""
        GlobalForms.ge.Loadform(Me, data)
        Header_new.Hide()
        GlobalForms.ge.ShowDialog(Me)
        Header_new.Show()
        GlobalForms.ge._fromWFEditorDeckDisplayButton = False

        Dim reply As String = Msg.dialogMessage
        Msg.dialogMessage = ""
        If reply.Contains("DELETED") Then UpdateDeletedGroups()
        If reply.Contains("RENAMED") Then UpdateRenamedGroups()

        Dim groupNo As String = SysTools.GetSplit(1, reply, "|", False)
        If Not wholeDeck AndAlso IsNumeric(groupNo) Then
            Select Case data.GroupType
                Case EnumGroupType.Input : UpdateInputGroup(data.GroupIndex, data.TaskIndex, groupNo)
                Case EnumGroupType.Aux : UpdateAuxGroup(data.GroupIndex, data.TaskIndex, groupNo)
                Case EnumGroupType.Output : UpdateOutputGroup(data.GroupIndex, data.TaskIndex, groupNo)
            End Select
            EditWorkFlow.TaskGroups(data.GroupIndex).Tasks(data.TaskIndex).AdjustVariables()
            Display_TaskButton_Variable(data.GroupIndex, data.TaskIndex)
            needToSave = True
            NeedToValidate = True
        End If
        If reply <> "" Then
            ValidateMe(-1, -1, True, Nothing, False, False)
            UpdatePageMenu()
        End If
    End Sub

    ''' <summary>
    ''' The sample table's group choice (Editor_SampleGroups' Select Sample In/Out): the deck
    ''' editor over the whole deck, whose Select button hands the group back to the sample table.
    ''' </summary>
    Public Sub ShowDeckDisplayFromSampleGroups(ByVal sender As Object, ByVal e As EventArgs, ByVal title As String)
        If IsNothing(GlobalForms.ge) OrElse GlobalForms.ge.IsDisposed Then
            GlobalForms.ge = New Editor_Groups
            Editor.Editor_Group_Loaded = False
        End If
        GlobalForms.ge._fromSampleTableScreen = True
        GlobalForms.ge.Loadform(GlobalForms.esg, New Deck_Data With {.GroupIndex = -1, .TaskIndex = -1, .GroupType = EnumGroupType.LastGroup}, -1, True, title)
        GlobalForms.ge.ShowDialog(GlobalForms.esg)
        GlobalForms.ge._fromSampleTableScreen = False
    End Sub

    ''' <summary>
    ''' Deck groups that no task uses. Before a run the user may go on, and lose them, or cancel.
    ''' </summary>
    Private Function ManageRogueDeckGroups(ByVal operation As String) As Object
        Editor.ReSetDeckGroupUsed()
        Dim unused As New List(Of Integer)
        For index As Integer = 1 To EditWorkFlow.DeckGroups.Count - 1
            If Not IsNothing(EditWorkFlow.DeckGroups(index)) AndAlso Not EditWorkFlow.DeckGroups(index).IsUsed Then unused.Add(index)
        Next
        If unused.Count = 0 Then Return UnusedDeckGroupsMessageReply.AllDeckGroupsAreAssignedToTasks

        FrmDialog.DisplayMessage(String.Format("{0} deck group(s) are not used by any task." & vbNewLine &
                                               "Continue to {1} without them, or Cancel to assign them.", unused.Count, operation), "Cancel|Continue", Me)
        FrmDialog.ShowDialog(Me)
        If Msg.dialogReply = DialogResult.Cancel Then Return UnusedDeckGroupsMessageReply.CancelCurrentOperation

        For Each index As Integer In unused
            EditWorkFlow.DeckGroups(index) = Nothing
        Next
        needToSave = True
        Return UnusedDeckGroupsMessageReply.ContinueAndLoseDeckGroupData
    End Function

#End Region

#Region "Task groups and tasks"

    ''' <summary>
    ''' Brings the buttons of a task group (-1: every group) up to date with its tasks: common and
    ''' inherited tools, the deck group buttons each task needs (redraw), and the task buttons'
    ''' names, tools and values (selectTask).
    ''' </summary>
    Private Sub UpdateTaskGroup(ByVal groupIndex As Integer, ByVal redraw As Boolean, ByVal selectTask As Boolean, Optional ByVal toolChanged As Boolean = False)
        Dim firstGroup As Integer = groupIndex
        Dim lastGroup As Integer = groupIndex
        If groupIndex = -1 Then
            firstGroup = 0
            lastGroup = TaskGroup_Max
        End If
        For g As Integer = firstGroup To lastGroup
            If SysGroupData(g).MaxTasks < 0 Then Continue For
            SetCommonToolStatus(g)
            SetTaskCommonTools(g, toolChanged)
            If redraw Then CompleteTask(g, -1)
            If selectTask Then UpdateTaskBut(g, 0, -1)
            SetSelButtonShape(g, -1)
        Next
    End Sub

    ''' <summary>
    ''' The task buttons of a group from firstTask to lastTask (-1: its last task): name, tool and
    ''' the value the task shows.
    ''' </summary>
    Private Sub UpdateTaskBut(ByVal groupIndex As Integer, ByVal firstTask As Integer, ByVal lastTask As Integer)
        If lastTask = -1 Then lastTask = SysGroupData(groupIndex).MaxTasks
        For t As Integer = firstTask To lastTask
            TaskBut(groupIndex)(t).Text = EditWorkFlow.TaskGroups(groupIndex).Tasks(t).Name
            FormatTaskButton_ToolDisplay(groupIndex, t, EditWorkFlow.TaskGroups(groupIndex).Tasks(t).ReplacementFound)
        Next
    End Sub

    ''' <summary>
    ''' Names a task after its kind; a second task of the same kind in the workflow is numbered,
    ''' as PopulateTask reads it back: "Aliquot Sample", "Aliquot Sample (2)".
    ''' </summary>
    Private Function SetTaskName(ByVal groupIndex As Integer, ByVal taskIndex As Integer) As String
        Dim task As wfTaskBase = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex)
        Dim found As Boolean = False
        Dim highest As Integer = 1
        For Each group As wfTaskGroup In EditWorkFlow.TaskGroups
            For Each other As wfTaskBase In group.Tasks
                If other Is Nothing OrElse other Is task OrElse other.BaseName <> task.BaseName Then Continue For
                found = True
                highest = Math.Max(highest, other.TasknameIndex)
            Next
        Next
        If found Then
            task.TasknameIndex = highest + 1
            task.Name = String.Format("{0} ({1})", task.BaseName, task.TasknameIndex)
        Else
            task.TasknameIndex = 0
            task.Name = task.BaseName
        End If
        Return task.Name
    End Function

    ''' <summary>
    ''' Refreshes the deck group buttons of a group's tasks (-1: all) after their settings changed.
    ''' A task without such a button is left alone.
    ''' </summary>
    Private Sub SetGroupDescriptions(ByVal groupIndex As Integer, ByVal taskIndex As Integer)
        Dim firstTask As Integer = taskIndex
        Dim lastTask As Integer = taskIndex
        If taskIndex = -1 Then
            firstTask = 0
            lastTask = SysGroupData(groupIndex).MaxTasks
        End If
        For t As Integer = firstTask To lastTask
            UpdateInputGroup(groupIndex, t)
            UpdateAuxGroup(groupIndex, t)
            UpdateOutputGroup(groupIndex, t)
        Next
    End Sub

    ''' <summary>
    ''' The value a task button shows under the tool: the setting the task names in
    ''' DisplayVariableValue, after its label, e.g. "Sample Volume: 100 µL".
    ''' </summary>
    Private Function GetTaskDisplayVariableValue(ByVal groupIndex As Integer, ByVal taskIndex As Integer) As String
        Dim task As wfTaskBase = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex)
        If String.IsNullOrEmpty(task.DisplayVariableValue) Then Return ""
        Dim variable As wfTaskVariable = task.Variables(task.DisplayVariableValue)
        If IsNothing(variable) Then Return ""
        Return String.Format("{0}: {1} {2}", task.DisplayVariableLabel, variable.Value, variable.Units).Trim
    End Function

    ''' <summary>
    ''' The kind of tool a task wants, as its button names it while none is chosen.
    ''' </summary>
    Private Function FormatTaskToolType(ByVal task As wfTaskBase) As String
        Dim toolType As ToolData.EnumToolType = task.ToolType
        If toolType = ToolData.EnumToolType.None AndAlso task.ToolType_Options.Count > 0 Then toolType = task.ToolType_Options(0)
        If toolType = ToolData.EnumToolType.None Then Return "Tool"
        Return toolType.ToString.Replace("_", " ")
    End Function

    ''' <summary>
    ''' Before a run: a Magnetic Stirrer task in pulse mode needs a total pulse time of at least one
    ''' interval and its pause.
    ''' </summary>
    Private Function ValidateMagneticStirrerPulseTime() As Boolean
        For Each group As wfTaskGroup In EditWorkFlow.TaskGroups
            For Each task As wfTaskBase In group.Tasks
                If task.BaseName <> "Magnetic Stirrer" Then Continue For
                Dim total As wfTaskVariable = task.Variables(EnumVarName.Pulse_Intervals_Time)
                Dim interval As wfTaskVariable = task.Variables(EnumVarName.Pulse_SP_Interval_Time)
                Dim pause As wfTaskVariable = task.Variables(EnumVarName.Pulse_SP_Interval_Pause)
                If IsNothing(total) OrElse IsNothing(interval) OrElse IsNothing(pause) OrElse total.IsHidden Then Continue For
                If total.IntegerValue < interval.IntegerValue + pause.IntegerValue Then
                    Messages.DispMsg(String.Format("{0}: the total pulse time ({1}) is shorter than one pulse interval and its pause ({2})",
                                                   task.Name, total.IntegerValue, interval.IntegerValue + pause.IntegerValue), "OK", Me)
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' The pre-run validation of the run from the editor: the tasks, then the volumes (Validate).
    ''' Problems are left in Validation.Errorsfound.
    ''' </summary>
    Private Sub SaveAndValidateWorkflow(ByVal sender As Object)
        ValidateMe(-1, -1, True, Nothing, True, True)
        If Errorsfound Then Exit Sub
        Try
            Main.DoVolumeValidation()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        UpdateErrorDisplay()
    End Sub

#End Region

#Region "Task settings (variables)"

    Private Sub ButToolLock_Enabled(ByVal enabled As Boolean)
        ButToolLock.Enabled = enabled
    End Sub

    ''' <summary>
    ''' The Errors button of the settings panel shows what validation found for the open task.
    ''' </summary>
    Private Sub UpdateErrButton()
        Dim status = wfValidator.Validation_Status
        ButErr.Enabled = False
        ButErr.Text = "Errors"
        If IsNothing(status) OrElse status.Count <= ActiveEditGroup OrElse status(ActiveEditGroup).Count <= ActiveEditTask Then Exit Sub
        With status(ActiveEditGroup)(ActiveEditTask)
            If .HasErrors Or .HasSourceErrors Or .HasOutputErrors Then
                ButErr.Enabled = True
            ElseIf .HasWarnings Or .HasSourceWarnings Or .HasOutputWarnings Then
                ButErr.Enabled = True
                ButErr.Text = "Warnings"
            End If
        End With
        ButErr.Refresh()
    End Sub

    ''' <summary>
    ''' The open task's settings, in the list the settings panel shows (the list instance stays, as
    ''' EditorVariables holds it).
    ''' </summary>
    Private Sub CreateVariables(ByVal sender As Object)
        If IsNothing(TaskVariables) Then TaskVariables = New List(Of wfTaskVariable)
        TaskVariables.Clear()
        TaskVariables.AddRange(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).Variables)
        VarsHaveChanged = False
        lastIndex = -1
    End Sub

    Private Sub RemoveAllVariableButtons()
        For Each button As but_ListButton In butVars
            button.Visible = False
            button.Parent = Nothing
        Next
        butVars.Clear()
        For Each panel As pnl_PullDownMenu In pnlVars
            panel.Visible = False
            panel.Parent = Nothing
        Next
        pnlVars.Clear()
    End Sub

    ''' <summary>
    ''' The settings panel edits the task's own settings, so on leaving a task only its button and
    ''' the save state follow the changes made.
    ''' </summary>
    Private Sub UpdateTaskVars()
        If IsNothing(TaskVariables) OrElse ActiveEditGroup < 0 OrElse ActiveEditTask < 0 Then Exit Sub
        If TaskVariables.Any(Function(v) v.HasChanges) Then
            VarsHaveChanged = True
            needToSave = True
        End If
        Display_TaskButton_Variable(ActiveEditGroup, ActiveEditTask)
    End Sub

    ''' <summary>
    ''' A value entered for a setting (the keyboards' and lists' reply); an empty reply changes
    ''' nothing. The old value goes on the task's undo list ("index,value").
    ''' </summary>
    Private Sub UpdateVarsValues(ByVal sender As Object, ByVal value As String)
        Dim button As but_ListButton = sender
        EditorVariables.HighLightVarsButton(button, False)
        If String.IsNullOrEmpty(value) Then Exit Sub

        Dim variable As wfTaskVariable = TaskVariables(CInt(button.Tag))
        ' A list's choice comes as "Select|item"; its Exit button gives no value.
        If variable.DataType = EnumDataType.Dropdown Or variable.DataType = EnumDataType.Boolean Or variable.DataType = EnumDataType.Dropdown_Select Then
            If Not value.StartsWith("Select|", StringComparison.OrdinalIgnoreCase) Then Exit Sub
            value = SysTools.GetSplit(1, value, "|", False)
        End If
        If variable.Value = value Then Exit Sub
        Dim task As wfTaskBase = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask)
        Dim oldValue As String = variable.Value
        AddUndo(String.Format("{0},{1}", variable.VarIndex, oldValue))
        variable.UndoValue = oldValue
        variable.Value = value
        variable.HasChanges = True
        button.AuxText = SysTools.GetSplit(0, value, ":", False)

        VarsHaveChanged = True
        needToSave = True
        NeedToValidate = True
        If variable.WithLogic Then
            FormatVariables(variable.FunctionGroup, True)
        Else
            task.AdjustVariables()
        End If
        Display_TaskButton_Variable(ActiveEditGroup, ActiveEditTask)
        UpdateUndoButs()

        AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.WorkflowTaskEdit.ToString,
                                      ActiveEditGroup + 1, ActiveEditTask + 1, task.Name, variable.Label, oldValue, value)
    End Sub

    ''' <summary>
    ''' The tool button of the settings panel, for the open task's tool (serialNo).
    ''' </summary>
    Private Sub UpdateVarsDisplay(ByVal serialNo As String)
        Dim task As wfTaskBase = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask)
        ButTool.AuxFont = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Regular)
        If String.IsNullOrEmpty(task.ToolSerialNo) Then
            ButTool.Text = "Select a tool"
            ButTool.AuxText = ""
        Else
            ButTool.Text = task.ToolName
            ButTool.AuxText = "SNo: " & task.ToolSerialNo
        End If
        ButTool.Tag = task.ToolClassID & "|" & task.ToolSerialNo
        ButTool.Visible = task.ToolType_Options.Count > 0
        ButToolLock.Visible = task.ToolSerialNo <> "" AndAlso Not task.ToolSerialNo.StartsWith("#")
        ButToolLock.Text = If(task.ToolLocked, "Ï", "Ð")
        ButToolLock_Enabled(task.ToolCanLock = ToolData.LockStatus.Can_Lock Or task.ToolCanLock = ToolData.LockStatus.ToolCanLockAndLock)
        ButTool.Refresh()
    End Sub

    ''' <summary>
    ''' Redraws a settings group after a setting with logic changed (withLogic: the task first
    ''' adjusts which of its settings apply).
    ''' </summary>
    Private Sub FormatVariables(ByVal functionGroup As Integer, ByVal withLogic As Boolean)
        Dim task As wfTaskBase = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask)
        If withLogic Then task.AdjustVariables()
        If IsNothing(TaskVariables) Then Exit Sub
        For i As Integer = 0 To Math.Min(TaskVariables.Count, butVars.Count) - 1
            If TaskVariables(i).FunctionGroup <> functionGroup Then Continue For
            EditorVariables.SetData(butVars(i), TaskVariables(i))
            butVars(i).Enabled = Not TaskVariables(i).IsDisabled
            butVars(i).Refresh()
        Next
        ' The settings the change shows or hides take or give up their rows.
        If withLogic Then EditorVariables.DisplayGroupedVars()
    End Sub

    ''' <summary>
    ''' Settings not in an edit group of their own are edited one at a time (EditGroup -1, as
    ''' EditVarsValues reads it).
    ''' </summary>
    Private Sub Reset_EditGroup_Vars(ByVal task As wfTaskBase)
        If IsNothing(task) OrElse IsNothing(task.Variables) Then Exit Sub
        For Each variable As wfTaskVariable In task.Variables
            If variable.EditGroup <= 0 Then variable.EditGroup = -1
        Next
    End Sub

    ''' <summary>
    ''' The settings list of the open task: built again (refreshOnly False), or only its values and
    ''' tool shown again.
    ''' </summary>
    Private Sub DisplayVars(ByVal refreshOnly As Boolean)
        UpdateVarsDisplay(ActiveTaskdata.ToolSerialNo)
        If refreshOnly Then
            For i As Integer = 0 To Math.Min(TaskVariables.Count, butVars.Count) - 1
                EditorVariables.SetData(butVars(i), TaskVariables(i))
            Next
        Else
            RemoveAllVariableButtons()
            EditorVariables.DisplayVars()
        End If
        pnlVarsScroll.Top = 0
        SetVarsArrows()
    End Sub

#End Region

End Class
