Imports daltaRa.Common
Imports daltaRa.Workflow
Imports daltaRa.Tasks.Common
Imports daltaRa.Database

Partial Class Editor_Workflow
    Inherits System.Windows.Forms.Form

    '**** Task EDitor *****

#Region "wf Editor"
    Public Sub DisplayVarsEditor()

        Try
            Me.SuspendLayout()

            Dim top As Integer = EditorHolder.Top + sn(2)
            Dim left As Integer = EditorHolder.Left + pnlScrollHolder.Left + pnlScroll.Left + sn(6) - 1 + ButLeftPos(2)
            Dim width As Integer = (EditorHolder.Left + EditorHolder.Width) - left
            Dim height As Integer = EditorHolder.Height + sn(7) + sn(2) + sbheight * 0.9
            Dim manheight As Integer = sn(8)

            EnableHeader(False)

            'Form properties
            If pnlVarsEditor Is Nothing Then
                pnlVarsEditor = New pnl_SimplePanel
                With pnlVarsEditor
                    .Visible = False
                    .Parent = Me
                    .BringToFront()
                    .Top = top
                    .Left = left
                    .Width = width
                    .Height = height
                    Skin_1.Set_TaskVarsEditor(pnlVarsEditor)
                End With
                lblToolHeader = New System.Windows.Forms.Label
                With lblToolHeader
                    .Parent = pnlVarsEditor
                    .Top = sn(32)
                    .Left = sn(7)
                    .Width = sn(60)
                    .Height = sn(16)
                    .BackColor = Color.Transparent
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                    .Text = "   Tool:"
                End With
                ButTool = New but_ListButton
                With ButTool
                    .Parent = pnlVarsEditor
                    .Top = lblToolHeader.Top + lblToolHeader.Height + sn(2)
                    .Left = sn(20)
                    ' Leaves room on the right for the lock button, sn(51) in total before the
                    ' left offset is removed.
                    .Width = pnlVarsEditor.Width - sn(15 + 15 + 7 + 7 + 7) - .Left
                    .Height = sn(45)
                    Skin_1.Set_VarsToolButton_New(ButTool)
                    .AuthTask = EnumPermission.None

                    AddHandler .ButMouseUp, AddressOf ButTool_Click
                End With

                ButToolLock = New but_SimpleButton
                With ButToolLock
                    .Parent = pnlVarsEditor
                    ' The lock button takes the space left after the tool button, is square, and
                    ' is centred vertically on the tool button.
                    .Width = pnlVarsEditor.Width - (ButTool.Left + ButTool.Width) - sn(10)
                    .Height = .Width
                    .Top = ButTool.Top + ButTool.Height / 2 - .Height / 2
                    .Left = ButTool.Left + ButTool.Width + sn(5)
                    Skin_1.Set_FunctionButton_New(ButToolLock, -1)
                    .Font = eFont.Font("Webdings", sn(20), FontStyle.Regular)
                    .Text = "Ð"
                    ButToolLock_Enabled(False)
                    .Visible = False

                    .AuthTask = EnumPermission.PrepareTools

                    AddHandler .ButMouseUp, AddressOf ButToolLock_Click
                End With

                ButErr = New but_SimpleButton
                With ButErr
                    .Parent = pnlVarsEditor
                    .BorderWidth = 1
                    .Top = ButTool.Top - .Height - sn(20)
                    ' Right edge is aligned with the tool button's right edge.
                    .Width = 110 : .Left = ButTool.Left + (ButTool.Width - .Width)
                    .Height = sn(25)
                    Skin_1.Set_FunctionButton_New(ButErr, -1)
                    .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                    .Text = "Errors" : .HelpIndex = .Text : .Tag = .Text
                    .AuthTask = EnumPermission.None
                    AddHandler .ButMouseUp, AddressOf ButErr_click
                End With

                butUndo = New but_SimpleButton
                With butUndo
                    .Parent = pnlVarsEditor
                    .BorderWidth = 1
                    .Height = ButErr.Height : .Top = ButErr.Top
                    .Width = 110
                    ' Undo sits left of Errors and Restore All left of Undo, each sn(5) apart.
                    .Left = ButErr.Left - .Width - sn(5)
                    Skin_1.Set_FunctionButton_New(butUndo, -1)
                    .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                    .Text = "Undo" : .HelpIndex = .Text
                    .AuthTask = EnumPermission.PrepareTools
                    AddHandler .ButMouseUp, AddressOf Undo
                End With

                ButRestoreAll = New but_SimpleButton
                With ButRestoreAll
                    .Parent = pnlVarsEditor
                    .BorderWidth = 1
                    .Top = ButErr.Top
                    .Width = 130
                    .Left = butUndo.Left - .Width - sn(5)
                    .Height = ButErr.Height
                    Skin_1.Set_FunctionButton_New(ButRestoreAll, -1)
                    .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                    .Text = "Restore All" : .HelpIndex = .Text
                    .Visible = False
                    .AuthTask = EnumPermission.PrepareTools
                    AddHandler .ButMouseUp, AddressOf RestoreAll
                End With

                ButTaskInfo = New but_SimpleButton
                With ButTaskInfo
                    Skin_1.Set_VarsHelpButton_New(ButTaskInfo)
                    .BackColor = Color.Transparent
                    .ColorFillSolid = Color.Transparent
                    ' Reads the active task's button, so ActiveEditGroup and ActiveEditTask must
                    ' be valid when the panel is first built.
                    .Corners.UpperLeft = TaskBut(SystemSettings.ActiveEditGroup)(SystemSettings.ActiveEditTask).Corners.UpperLeft
                    .Corners.LowerLeft = .Corners.UpperLeft
                    .Corners.UpperRight = .Corners.UpperLeft
                    .Corners.LowerRight = .Corners.UpperLeft
                    .Font = eFont.Font("Webdings", sn(20), FontStyle.Regular)
                    .Text = "i"
                    .TextMargin = New Padding(sn(3), sn(6), sn(2), sn(2))
                    .TextAlign = ContentAlignment.MiddleCenter
                    .BorderWidth = sn(0)
                    .BorderShow = False
                    .ForeColor = Color.Orange
                    .HLState = False
                    .BringToFront()
                    .AuthTask = EnumPermission.None
                    AddHandler .ButMouseUp, AddressOf ButTaskInfo_click
                End With

                ButNotes = New but_SimpleButton
                With ButNotes
                    .Parent = pnlVarsEditor
                    .BorderWidth = 1
                    .Height = sn(25)
                    .Top = ButTool.Top + ButTool.Height + sn(15)
                    .Width = sn(130)
                    .Left = ButTool.Left + (ButTool.Width - .Width)
                    Skin_1.Set_FunctionButton_New(ButNotes, -1)
                    .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                    .Text = "Task Notes" : .HelpIndex = .Text
                    .AuthTask = EnumPermission.PrepareTools
                    AddHandler .ButMouseUp, AddressOf Notes
                    .Visible = True
                End With

                ButTaskName = New but_SimpleButton
                With ButTaskName
                    .Parent = pnlVarsEditor
                    .BorderWidth = 1
                    .Height = ButNotes.Height
                    .Top = ButNotes.Top
                    .Width = sn(130)
                    .Left = ButNotes.Left - .Width - sn(20)
                    Skin_1.Set_FunctionButton_New(ButTaskName, -1)
                    .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                    .Text = "Task Name" : .HelpIndex = .Text
                    .AuthTask = EnumPermission.PrepareTools
                    AddHandler .ButMouseUp, AddressOf TaskName
                    .Visible = True
                End With
                ' Must run after the buttons exist, since the variables grid is placed below the
                ' notes button.
                EditorVariables.Vars_Init(Me)

                'Variables
                EditorVariables.Display_VarsEditor(pnlVarsEditor, ButNotes.Top + ButNotes.Height - sn(5), ButNotes.Left)

                'PanelButtons
                pnlVarsFunc = New but_Button
                With pnlVarsFunc
                    .Parent = pnlVarsEditor
                    Button_Settings.Set_Transparent(pnlVarsFunc)
                    ' Relies on pnlVarsScrollHolder having been created by Display_VarsEditor
                    ' above.
                    .Left = pnlVarsScrollHolder.Left
                    .Height = sbheight * 0.9
                    .Width = pnlVarsEditor.Width - sn(10) - .Left
                    .Top = pnlVarsScrollHolder.Top + pnlVarsScrollHolder.Height + sn(10)
                End With
                ' The panel is shrunk to end sn(8) below the function bar and to the width of the
                ' edit area.
                pnlVarsEditor.Height = pnlVarsFunc.Top + pnlVarsFunc.Height + sn(8)
                pnlVarsEditor.Width = pnlVarsEdit.Left + pnlVarsEdit.Width
            Else
                EditorVariables.lblVarsHeader.Text = EditorVariables.GetTaskSettingsLabel()
            End If

            With pnlListInfo
                .Parent = pnlVarsEditor
                ' Fills the width to the right of the variables scroll area, less sn(5), and is
                ' right-aligned.
                .Width = pnlVarsEditor.Width - (pnlVarsScrollHolder.Left + pnlVarsScrollHolder.Width) - sn(5)
                .Left = pnlVarsEditor.Width - .Width
                .Top = pnlVarsScrollHolder.Top
                .Visible = False
                .BringToFront()
                .Refresh()

            End With

            ButListInfo.AsHelpButton = True
            ButListInfo.Tag = "VARS"
            ButListInfo.Left = pnlListInfo.Width / 2 - ButListInfo.Width / 2
            ButListInfo.Refresh()

            ' Undo history is reset each time the editor is shown, leaving a single empty slot.
            ReDim UndoList(0)

            ' Both are disabled first and UpdateUndoButs below decides whether to re-enable them
            ' from the reset list.
            butUndo.Enabled = False
            ButRestoreAll.Enabled = False

            pnlVarsEditor.BringToFront()
            pnlVarsScroll.Top = 0
            EditorVariables.VarsTopBut = 1
            Call SetVarsArrows()

            Call UpdateUndoButs()


        Catch ex As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub Hide_ButListInfo()
        ' The help form is closed only while help info is active and the form has been created.
        If HelpInfo_Active Then
            If Not IsNothing(ListHelpForm) Then Call ListHelpForm.CloseHelpInfo()
        End If
    End Sub

    Private Sub Check_TaskData(wf As wfWorkflow, g As Integer, t As Integer)
        'Add Data for group g if needed
        If g > wf.TaskGroups.Count - 1 Then
            For j As Integer = wf.TaskGroups.Count To g
                wf.TaskGroups.Insert(j, New wfTaskGroup)
            Next
        Else
            If IsNothing(wf.TaskGroups(g)) Then wf.TaskGroups(g) = New wfTaskGroup
        End If

        ' A t of -1 only ensures the group exists and leaves its tasks alone.
        If t = -1 Then Exit Sub
        'Add data for task t if needed
        If t > wf.TaskGroups(g).Tasks.Count - 1 Then

            For j As Integer = wf.TaskGroups(g).Tasks.Count To t
                wf.TaskGroups(g).Tasks.Insert(j, Nothing)
            Next
        Else
            ' A task already at slot t is cleared to Nothing, so slot t always ends empty and
            ' ready for the caller to fill.
            If Not IsNothing(wf.TaskGroups(g).Tasks(t)) Then wf.TaskGroups(g).Tasks(t) = Nothing
        End If
    End Sub

    Private Sub Check_GroupData(g As Integer)
        'Add Data for group g if needed
        If g > SysGroupData.Count - 1 Then
            For j As Integer = SysGroupData.Count To g
                SysGroupData.Insert(j, New Group_Data)
            Next
        Else
            If IsNothing(SysGroupData(g)) Then SysGroupData(g) = New Group_Data
        End If
    End Sub

    Private Sub Do_TaskGroupSelected(groupIndex As Integer, Optional deleteMode As Boolean = False)

        'Check if the group currently being edited is different to group passed.
        'If it's a different task, then save the current changes obfore continuing

        If Edit_Mode = EditMode.TaskGroupEdit And Not deleteMode Then Call Do_ApplyChanges(False)


        'Set to new taskgroup, and set task to None
        ActiveEditGroup = groupIndex
        ActiveEditTask = -1
        LockTasks(-1)

        ' First selection uses Selected, a switch from another group uses ReSelect, and clicking
        ' the active group again closes it.
        If ActiveEditGroup <> Prev_ActiveEditGroup And Prev_ActiveEditGroup = -1 Then
            HighlightTaskGroup(ActiveEditGroup, SelectType.Selected, True)
        ElseIf ActiveEditGroup <> Prev_ActiveEditGroup And Prev_ActiveEditGroup <> -1 Then
            HighlightTaskGroup(ActiveEditGroup, SelectType.ReSelect, True)
        ElseIf ActiveEditGroup = Prev_ActiveEditGroup And Prev_ActiveEditGroup <> -1 Then
            'Close Panel
            If Edit_Mode = EditMode.TaskGroupEdit Then
                pnlTaskEditor.Visible = False
                DisableForm(DisableType.None)
                Edit_Mode = EditMode.None
                UpdateTaskGroupFuncMenu()
            End If
            HighlightTaskGroup(ActiveEditGroup, SelectType.UnSelected, True)
            ' Both the active and previous group are reset to -1, so the next click counts as a
            ' first selection.
            ActiveEditGroup = -1
            Prev_ActiveEditGroup = ActiveEditGroup
            UpdateTaskGroupFuncMenu()
            UpdatePageMenu()

            Exit Sub
        End If
        Prev_ActiveEditGroup = ActiveEditGroup

        UpdateTaskGroupFuncMenu()
        UpdatePageMenu()

    End Sub

    Private Sub Disable_TaskGroupFuncMenu()

        ' Requires at least five bottom menu buttons; indexes 0 to 4 are all disabled.
        but_BottomMenu(0).Enabled = False
        but_BottomMenu(1).Enabled = False
        but_BottomMenu(3).Enabled = False
        but_BottomMenu(4).Enabled = False
        but_BottomMenu(2).Enabled = False

    End Sub

    Private Sub Do_TaskEditClose(Optional CloseTaskEditor As Boolean = True)

        ' Cleared first so the WriteAudit call inside Do_ApplyChanges runs with no edit type.
        Audit_Type = WFlowEditType.None
        Call Do_ApplyChanges(CloseTaskEditor)
        Task_Mode = TaskMode.None
        Edit_Mode = EditMode.None

        UpdateTaskGroupFuncMenu()

    End Sub

    Private Sub Do_AddTask(Optional WithUndo As Boolean = True, Optional RestoreData As wfTaskBase = Nothing)

        ' The capacity check comes before any change, so a refused add leaves the workflow and
        ' menus untouched.
        If Not CanAddTaskToWorkflow(1) Then Exit Sub

        ' Blocks the bottom menu so another group action cannot start while the task list is being
        ' changed.
        Disable_TaskGroupFuncMenu()

        Dim _name As String
        Audit_Type = WFlowEditType.AddTask

        ' The name is read before the edit so the undo entry records the list task that was
        ' chosen.
        _name = selected_ListTask.Text

        pnlTaskEditor.Visible = True
        pnlTaskEditor.Update()
        Call Hide_ButListInfo()
        Edit_Tasks(WFlowEditType.AddTask, ActiveEditGroup, -1, "")

        EditorHolder.Update()

        'Scroll to the new task variables datagrid
        MoveTaskIntoView(ActiveEditGroup, SysGroupData(ActiveEditGroup).MaxTasks)

        ' Restored data is applied only when it carries a TaskID; otherwise the fresh task from
        ' Edit_Tasks is kept as it is.
        If Not IsNothing(RestoreData) Then
            'Restore Workflow
            If RestoreData.TaskID <> String.Empty Then RestoreData.ShallowClone(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(SysGroupData(ActiveEditGroup).MaxTasks))
        End If
        EditorHolder.Update()

        ' A Nothing serial compares as an empty string, so the tool-dependent refresh runs only
        ' when a tool is actually assigned.
        If EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(SysGroupData(ActiveEditGroup).MaxTasks).ToolSerialNo > String.Empty Then
            UpdateTaskGroup(ActiveEditGroup, True, True, False)
            LoadTaskVariables(ActiveEditGroup, SysGroupData(ActiveEditGroup).MaxTasks, False)
            AdjustVariables(ActiveEditGroup, -1, -1)
            Display_TaskButton_Variable(ActiveEditGroup, SysGroupData(ActiveEditGroup).MaxTasks)
        End If

        ClearHighlight(ClearHighlightMode.Both)
        UpdateListFuncButs()
        selected_WFTask = Nothing
        mayNeedToSave = True


        NeedToValidate = True

        ' Replays pass WithUndo False so that restoring a task does not push a new entry onto the
        ' undo list.
        If WithUndo Then Call AddTaskListUndo("A", SysGroupData(ActiveEditGroup).MaxTasks, _name, EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(SysGroupData(ActiveEditGroup).MaxTasks))

        pnlTaskEditor.Show()
        Task_Mode = TaskMode.None

        Call WriteAudit(SysGroupData(ActiveEditGroup).MaxTasks, -1, "")

    End Sub

    Private Sub Do_InsertTask(Optional WithUndo As Boolean = True, Optional editType As WFlowEditType = WFlowEditType.InsertTask, Optional _name As String = "", Optional _taskID As String = "")

        If Not CanAddTaskToWorkflow(1) Then Exit Sub

        Disable_TaskGroupFuncMenu()

        Audit_Type = editType
        Call Hide_ButListInfo()

        ' Inserts at the position of the selected workflow task, so a workflow task must be
        ' selected.
        Dim insert_Task As Integer = GetTaskIndex(selected_WFTask.Tag)
        Dim paramName As String = ""
        Dim paramID As String = ""

        If editType = WFlowEditType.DuplicateTask Then
            paramName = _name
            paramID = _taskID
        Else
            paramName = selected_ListTask.Text
            ' The list selection's Tag must hold a DbTask, or the cast throws before anything is
            ' edited.
            paramID = CType(selected_ListTask.Tag, DbTask).TaskID
        End If

        Edit_Tasks(editType, ActiveEditGroup, insert_Task, paramID)
        UpdateSelButs(SelButHLight.None, ActiveEditGroup, -1, -1)

        'Scroll down to the variables of the new task
        MoveTaskIntoView(ActiveEditGroup, insert_Task)

        'Make the initial update of GUI task reset etc
        EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(insert_Task).TaskID = paramID  'Do this to stop any weird stuff happening.

        ' Duplicates pass False as the third argument, unlike plain inserts.
        UpdateTaskGroup(ActiveEditGroup, True, editType <> WFlowEditType.DuplicateTask, False)
        LoadTaskVariables(ActiveEditGroup, insert_Task, False)
        Display_TaskButton_Variable(ActiveEditGroup, insert_Task)

        ClearHighlight(ClearHighlightMode.Both)
        UpdateListFuncButs()
        selected_WFTask = Nothing
        mayNeedToSave = True
        NeedToValidate = True

        If WithUndo Then Call AddTaskListUndo("I", insert_Task, paramName, EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(insert_Task))

        Task_Mode = TaskMode.None

        Call WriteAudit(insert_Task, -1, "")

    End Sub

    Private Sub Do_DeleteTask(Optional WithUndo As Boolean = True, Optional RestoreData As wfTaskBase = Nothing, Optional taskName As String = "")
        Disable_TaskGroupFuncMenu()

        Audit_Type = WFlowEditType.DeleteTask
        pnlTaskEditor.Visible = True
        Dim index As Integer = GetTaskIndex(selected_WFTask.Tag)
        ' The undo entry is taken before Edit_Tasks removes the task, while index, name and task
        ' data still describe the deleted task.
        If WithUndo Then AddTaskListUndo("D", index, selected_WFTask.Text, EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(index))
        Call Hide_ButListInfo()
        Edit_Tasks(WFlowEditType.DeleteTask, ActiveEditGroup, index, "")

        'Make the initial update of GUI task reset etc
        UpdateTaskGroup(ActiveEditGroup, True, True, False)
        AdjustVariables(ActiveEditGroup, -1, -1)


        RenumberSelButs(ActiveEditGroup, -1)
        ClearHighlight(ClearHighlightMode.Both)
        UpdateListFuncButs()
        selected_ListTask = Nothing
        selected_WFTask = Nothing
        mayNeedToSave = True

        NeedToValidate = True
        Task_Mode = TaskMode.None
        pnlTaskEditor.Show()
        ' The audit uses the passed taskName, not the selected button's text.
        Call WriteAudit(index, -1, taskName)
    End Sub

    Private Sub Do_ApplyChanges(Optional CloseTaskEditor As Boolean = True)

        ' Nothing is applied, audited or saved when no group is being edited.
        If ActiveEditGroup = -1 Then Exit Sub

        Call WriteAudit(-1, -1, "")

        ' From here to On Error GoTo 0, a failing step is skipped and the next one still runs, so
        ' the save below is still reached.
        On Error Resume Next
        If Not IsNothing(selected_ListTask) Then selected_ListTask.HLState = False
        If Not IsNothing(selected_WFTask) Then selected_WFTask.HLState = False


        ' Captured once because ActiveEditGroup is reset to -1 further down when the editor
        ' closes, while the group index is still needed afterwards.
        Dim MaxTsk As Integer = SysGroupData(ActiveEditGroup).MaxTasks
        Dim aEdtGrp As Integer = ActiveEditGroup

        ' A negative MaxTasks means the group has no tasks left, so the whole group is deleted
        ' rather than kept empty.
        If MaxTsk < 0 Then
            Call Edit_TaskGroups(WFlowEditType.DeleteGroup, aEdtGrp, EnumTaskType.None, False)
            Call ShowtaskGroupdata()
        Else
            UpdateTaskGroup(ActiveEditGroup, True, True, False)

            ' TaskNo is rewritten to match list position, e.g. after deleting the second of four
            ' tasks the remaining three become 0, 1, 2.
            For i As Integer = 0 To MaxTsk
                EditWorkFlow.TaskGroups(aEdtGrp).Tasks(i).TaskNo = i  'set each task group order.
            Next

            ClearHighlight(ClearHighlightMode.Both)
        End If
        selected_WFTask = Nothing

        If CloseTaskEditor Then
            UpdateTaskGroupFuncMenu()
            HighlightTaskGroup(aEdtGrp, SelectType.UnSelected, True)
            pnlTaskEditor.Visible = False
            DisableForm(DisableType.None)
            ActiveEditGroup = -1
            Prev_ActiveEditGroup = -1
        End If

        On Error GoTo 0
        editTaskList.Clear()
        ' Saves the workflow on every apply, even when no task changed.
        SaveWorkflow(eSaveType.WorkFlowOnly)
        ' The shared flag is only ever raised here, never cleared, and mayNeedToSave is reset so a
        ' later apply with no edits does not raise it again.
        If mayNeedToSave Then needToSave = True
        mayNeedToSave = False
    End Sub

#End Region

End Class
