Option Strict Off
Imports System.Windows.Forms
Imports System.Drawing
Imports daltaRa.Common
Imports daltaRa.Database
Imports daltaRa.Tasks.Common
Imports daltaRa.Workflow
Imports System.Math
Imports daltaRa.Validator
Imports daltaRa.Accessories
Imports daltaRa.Commands

Partial Public Class Editor_Workflow : Inherits System.Windows.Forms.Form : Implements Interfaces_VB.iFormDisplay_New
#Region "Declarations"
#End Region

#Region "Controls Events"
    ''' <summary>
    ''' Copies an aux button's look and data into another group and task slot, creating and wiring
    ''' the target if needed. KillFrom hides and drops the source. If the source group has no aux
    ''' button at the source task index, the target is removed or initialised empty.
    ''' </summary>
    Private Sub MoveAuxBut(ByVal fromTaskNo As Integer, ByVal toTaskNo As Integer, ByVal fromGroupNo As Integer, ByVal toGroupNo As Integer, ByVal tasktype As EnumTaskType, ByVal KillFrom As Boolean)
        If ButtonUsed(AuxBut, fromGroupNo, fromTaskNo) Then

            If Not ButtonUsed(AuxBut, toGroupNo, toTaskNo) Then
                Init_ListButton(AuxBut, toGroupNo, toTaskNo)
                AuxBut(toGroupNo)(toTaskNo) = New but_ListButton()
                With AuxBut(toGroupNo)(toTaskNo)
                    .Parent = Task(toGroupNo)
                    Set_WFButton_New(AuxBut(toGroupNo)(toTaskNo), EnumGroupType.Aux, False)
                    AddHandler .ButCLick, AddressOf butGroup_Click
                    AddHandler .GestureMove, AddressOf ScrollGesture
                End With
            End If
            With AuxBut(toGroupNo)(toTaskNo)
                .Top = TaskBut(toGroupNo)(toTaskNo).Top
                .Text = AuxBut(fromGroupNo)(fromTaskNo).Text
                .AuxText = AuxBut(fromGroupNo)(fromTaskNo).AuxText
                .AuxSpacePercent = AuxBut(fromGroupNo)(fromTaskNo).AuxSpacePercent
                .HL_LineColor = AuxBut(fromGroupNo)(fromTaskNo).HL_LineColor
                UpdateGroupColor(AuxBut(toGroupNo)(toTaskNo), .HL_LineColor, False)
                ' The Tag is rebuilt for the new position so clicks resolve to the destination
                ' slot.
                .Tag = Editor.SetGroupData(toGroupNo, toTaskNo, EnumGroupType.Aux)
                .Item(0) = AuxBut(fromGroupNo)(fromTaskNo).Item(0)
                .Name = AuxBut(fromGroupNo)(fromTaskNo).Name
                .Font = AuxBut(fromGroupNo)(fromTaskNo).Font
                .AuxFont = AuxBut(fromGroupNo)(fromTaskNo).AuxFont
                Skin.Editor.HighLightTaskButton(AuxBut(toGroupNo)(toTaskNo), False)
            End With
            If KillFrom Then
                AuxBut(fromGroupNo)(fromTaskNo).Visible = False
                AuxBut(fromGroupNo)(fromTaskNo) = Nothing
            End If
        Else
            If ButtonUsed(AuxBut, toGroupNo, toTaskNo) Then
                AuxBut(toGroupNo)(toTaskNo).Visible = False
                AuxBut(toGroupNo)(toTaskNo) = Nothing
            Else
                Init_ListButton(AuxBut, toGroupNo, toTaskNo)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same as MoveAuxBut, for output buttons.
    ''' </summary>
    Private Sub MoveOutputBut(ByVal fromTaskNo As Integer, ByVal toTaskNo As Integer, ByVal fromGroupNo As Integer, ByVal toGroupNo As Integer, ByVal tasktype As EnumTaskType, ByVal KillFrom As Boolean)
        If ButtonUsed(OutputBut, fromGroupNo, fromTaskNo) Then

            If Not ButtonUsed(OutputBut, toGroupNo, toTaskNo) Then
                Init_ListButton(OutputBut, toGroupNo, toTaskNo)
                OutputBut(toGroupNo)(toTaskNo) = New but_ListButton()
                With OutputBut(toGroupNo)(toTaskNo)
                    .Parent = Task(toGroupNo)
                    Set_WFButton_New(OutputBut(toGroupNo)(toTaskNo), EnumGroupType.Output, False)
                    AddHandler .ButCLick, AddressOf butGroup_Click
                    AddHandler .GestureMove, AddressOf ScrollGesture
                End With
            End If
            With OutputBut(toGroupNo)(toTaskNo)
                .Top = TaskBut(toGroupNo)(toTaskNo).Top
                .Text = OutputBut(fromGroupNo)(fromTaskNo).Text
                .AuxText = OutputBut(fromGroupNo)(fromTaskNo).AuxText
                .AuxSpacePercent = OutputBut(fromGroupNo)(fromTaskNo).AuxSpacePercent
                .HL_LineColor = OutputBut(fromGroupNo)(fromTaskNo).HL_LineColor
                UpdateGroupColor(OutputBut(toGroupNo)(toTaskNo), .HL_LineColor, False)

                .Tag = Editor.SetGroupData(toGroupNo, toTaskNo, EnumGroupType.Output)
                .Item(0) = OutputBut(fromGroupNo)(fromTaskNo).Item(0)
                .Name = OutputBut(fromGroupNo)(fromTaskNo).Name
                .Font = OutputBut(fromGroupNo)(fromTaskNo).Font
                .AuxFont = OutputBut(fromGroupNo)(fromTaskNo).AuxFont
                Skin.Editor.HighLightTaskButton(OutputBut(toGroupNo)(toTaskNo), False)
            End With
            If KillFrom Then
                OutputBut(fromGroupNo)(fromTaskNo).Visible = False
                OutputBut(fromGroupNo)(fromTaskNo) = Nothing
            End If
        Else
            If ButtonUsed(OutputBut, toGroupNo, toTaskNo) Then
                OutputBut(toGroupNo)(toTaskNo).Visible = False
                OutputBut(toGroupNo)(toTaskNo) = Nothing
            Else
                Init_ListButton(OutputBut, toGroupNo, toTaskNo)
            End If
        End If
    End Sub

#Region "Edit Tasks"
    Private Sub Edit_Tasks(ByVal EditType As WFlowEditType, ByVal GroupIndex As Integer, ByVal Taskindex As Integer, Optional ByVal _taskID As String = "")
        Dim maxtask As Integer, maxpos As Integer, minpos As Integer, moveby As Integer, addtask As Boolean, selectedID As String = String.Empty
        Dim newtaskgroupno As Integer = GroupIndex

        If EditType = WFlowEditType.InsertTask Or EditType = WFlowEditType.AddTask _
            Or EditType = WFlowEditType.DuplicateTask Then
            ' A slot is always appended at the end first. Insert and duplicate then shift tasks
            ' down into it.
            AppendTask(newtaskgroupno)
            If EditType = WFlowEditType.DuplicateTask Then
                selectedID = _taskID
            Else
                ' Add and insert need selected_ListTask set and tagged with a DbTask. The cast
                ' fails otherwise.
                selectedID = CType(selected_ListTask.Tag, DbTask).TaskID
            End If

            PositionTaskGroups(newtaskgroupno)
            Task(GroupIndex).Height = SetTaskHeight(SysGroupData(GroupIndex).MaxTasks + 1)
        End If
        If EditType = WFlowEditType.AddTask Then
            ' AppendTask has already raised MaxTasks, so for an add the new task goes into the
            ' freshly appended last slot.
            maxtask = SysGroupData(GroupIndex).MaxTasks
            addtask = False
        ElseIf EditType = WFlowEditType.InsertTask Or EditType = WFlowEditType.DuplicateTask Then
            maxtask = Taskindex
            addtask = True
            maxpos = SysGroupData(GroupIndex).MaxTasks : minpos = Taskindex + 1 : moveby = -1
        ElseIf EditType = WFlowEditType.DeleteTask Then
            maxtask = Taskindex
            addtask = True
            maxpos = Taskindex : minpos = SysGroupData(GroupIndex).MaxTasks - 1 : moveby = 1
        ElseIf EditType = WFlowEditType.EditTask Then
            maxtask = 0
            addtask = False
        End If

        If addtask Then
            Dim tasktype As EnumTaskType
            If SysGroupData(GroupIndex).MaxTasks = 0 Then
                tasktype = EnumTaskType.MandatedInput
            Else : tasktype = EnumTaskType.TaskUnassigned
            End If
            ' MoveTask takes the target slot first and the source second. Insert and duplicate
            ' walk from the new last slot down to Taskindex + 1, so each task is copied before its
            ' old slot is overwritten. For example, with tasks 0 to 3 and an insert at 1, the new
            ' slot 4 gets 3, then 3 gets 2, then 2 gets 1, leaving slot 1 free. Delete walks from
            ' Taskindex up to the old last index minus one, copying each task into the slot above
            ' it. Deleting the last task runs no iterations.
            For i As Integer = maxpos To minpos Step moveby
                MoveTask(newtaskgroupno, i, i + moveby, tasktype)
            Next
        End If
        If EditType = WFlowEditType.AddTask Then
            CompleteTask(newtaskgroupno, maxtask, selectedID, True)
            TaskBut(newtaskgroupno)(maxtask).Text = EditWorkFlow.TaskGroups(newtaskgroupno).Tasks(maxtask).Name
        ElseIf EditType = WFlowEditType.InsertTask Or EditType = WFlowEditType.DuplicateTask Then
            Check_TaskData(EditWorkFlow, newtaskgroupno, maxtask)
            ' MoveTask copies the task reference, so after the shift this slot and the next hold
            ' the same task object. A new one is put here before it is filled, so editing it
            ' leaves the shifted task alone.
            EditWorkFlow.TaskGroups(newtaskgroupno).Tasks(maxtask) = Nothing
            EditWorkFlow.TaskGroups(newtaskgroupno).Tasks(maxtask) = New wfTaskBase ''make a completely new wftask()
            CompleteTask(newtaskgroupno, maxtask, selectedID, True)
            TaskBut(newtaskgroupno)(maxtask).Text = EditWorkFlow.TaskGroups(newtaskgroupno).Tasks(maxtask).Name
        ElseIf EditType = WFlowEditType.DeleteTask Then
            ' After the upward shift, the last slot duplicates the one before it. Its buttons and
            ' data are dropped, and the count falls by one.
            Dim tasktokill As Integer = SysGroupData(GroupIndex).MaxTasks
            SelBut(newtaskgroupno)(tasktokill).Visible = False
            SelBut(newtaskgroupno)(tasktokill) = Nothing

            TaskBut(newtaskgroupno)(tasktokill).Visible = False
            TaskBut(newtaskgroupno)(tasktokill) = Nothing
            If ButtonUsed(InputBut, newtaskgroupno, tasktokill) Then
                InputBut(newtaskgroupno)(tasktokill).Visible = False
                InputBut(newtaskgroupno)(tasktokill) = Nothing
            End If
            If ButtonUsed(AuxBut, newtaskgroupno, tasktokill) Then
                AuxBut(newtaskgroupno)(tasktokill).Visible = False
                AuxBut(newtaskgroupno)(tasktokill) = Nothing
            End If
            If ButtonUsed(OutputBut, newtaskgroupno, tasktokill) Then
                OutputBut(newtaskgroupno)(tasktokill).Visible = False
                OutputBut(newtaskgroupno)(tasktokill) = Nothing
            End If

            EditWorkFlow.TaskGroups(newtaskgroupno).Tasks(tasktokill) = Nothing
            EditWorkFlow.TaskGroups(newtaskgroupno).Tasks.RemoveAt(tasktokill)
            SysGroupData(GroupIndex).MaxTasks -= 1
            PositionTaskGroups(newtaskgroupno)
        End If
        SetSelButtonShape(GroupIndex, -1)
        UpdateSelButs(SelButHLight.Edit, newtaskgroupno, -1, -1)
        On Error GoTo 0
        If Not IsNothing(Task) Then
            ' pnlScroll.Top goes negative as it scrolls, so its absolute value is the current
            ' offset. If the group's bottom plus a 4 pixel margin falls below the visible area,
            ' the group's bottom is brought to the holder's bottom edge.
            If Task(newtaskgroupno).Top + Task(newtaskgroupno).Height + 4 > Math.Abs(pnlScroll.Top) + pnlScrollHolder.Height Then
                DoGestureStop_V(pnlScroll, Task(newtaskgroupno).Top + Task(newtaskgroupno).Height + 4 - pnlScrollHolder.Height)
            End If
        End If
        ' The down arrow is only enabled here, never disabled.
        If pnlScroll.Height > pnlScrollHolder.Height Then
            DwnArrow.Enabled = True
        End If
        UpdateTaskGroupFuncMenu()
    End Sub
    ''' <summary>to add Tasks and set them to default</summary>
    Private Sub AppendTask(ByVal GroupIndex As Integer, Optional ByVal resetSelButShape As Boolean = True)
        Dim TaskNo As Integer
        SysGroupData(GroupIndex).MaxTasks += 1
        ' MaxTasks is the index of the last task, so MaxTasks + 1 is the task count. It is
        ' incremented first so TaskNo is the new last slot.
        TaskNo = SysGroupData(GroupIndex).MaxTasks
        CreateTaskButton(TaskBut, GroupIndex, TaskNo)
        CreateTask(GroupIndex, TaskNo)
        ' The width leaves room for the button's horizontal margin.
        With TaskBut(GroupIndex)(TaskNo)
            .Parent = Task(GroupIndex)
            .Height = SystemSettings.TasKButHeight
            .Left = Editor.ButLeftPos(1)
            .Width = Editor.ButWidth(1) - sn(.Margin.Horizontal)
            Set_TaskButton_New(TaskBut(GroupIndex)(TaskNo))
            If TaskNo = 0 Then
                .Top = SystemSettings.TaskSpacing
            Else
                ' Buttons stack under the previous one, so slot TaskNo - 1 must already exist.
                ' With spacing 4 and height 40, the tops are 4, 48 and 92.
                .Top = TaskBut(GroupIndex)(TaskNo - 1).Top + TaskBut(GroupIndex)(TaskNo - 1).Height + SystemSettings.TaskSpacing
            End If
            Task(GroupIndex).Height = SetTaskHeight(TaskNo)
            TaskBut(GroupIndex)(TaskNo).Tag = Editor.SetGroupData(GroupIndex, TaskNo, EnumGroupType.TaskGroup)
            .AuthTask = EnumPermission.PUnassigned

            Task(GroupIndex).Controls.Add(TaskBut(GroupIndex)(TaskNo))

            AddHandler .ButCLick, AddressOf ButTask_click
            AddHandler .GestureMove, AddressOf ScrollGesture
        End With
        AddSelectionButton(GroupIndex, TaskNo, SysGroupData(GroupIndex).TaskGroupType, resetSelButShape)
        UpdateSelButs(SelButHLight.Edit, GroupIndex, TaskNo, -1)
    End Sub
    Private Sub MoveTask(ByVal taskGroupNo As Integer, ByVal toTaskNo As Integer, ByVal fromTaskNo As Integer, ByVal taskType As EnumTaskType)

        With TaskBut(taskGroupNo)(toTaskNo)
            .Parent = Task(taskGroupNo)
            Set_TaskButton_New(TaskBut(taskGroupNo)(toTaskNo))

            ' The reference is shared until the source slot is overwritten by the next step of the
            ' shift or dropped at the end of a delete.
            EditWorkFlow.TaskGroups(taskGroupNo).Tasks(toTaskNo) = EditWorkFlow.TaskGroups(taskGroupNo).Tasks(fromTaskNo)
            EditWorkFlow.TaskGroups(taskGroupNo).Tasks(toTaskNo).TaskNo = toTaskNo

            .Tag = Editor.SetGroupData(taskGroupNo, toTaskNo, EnumGroupType.TaskGroup)
            ' Each source text is cleared after copying, so a vacated slot shows blank until it is
            ' refilled.
            .Text = TaskBut(taskGroupNo)(fromTaskNo).Text : TaskBut(taskGroupNo)(fromTaskNo).Text = ""
            .AuxText = TaskBut(taskGroupNo)(fromTaskNo).AuxText : TaskBut(taskGroupNo)(fromTaskNo).AuxText = ""
            .Aux2Text = TaskBut(taskGroupNo)(fromTaskNo).Aux2Text : TaskBut(taskGroupNo)(fromTaskNo).Aux2Text = ""
            SelBut(taskGroupNo)(toTaskNo).Tag = SelBut(taskGroupNo)(fromTaskNo).Tag
            ' The index is rewritten for the new slot. The Tag is set back afterwards so the
            ' change holds even if Deck_Data is a value type.
            Dim deckData As Deck_Data = CType(SelBut(taskGroupNo)(toTaskNo).Tag, Deck_Data)
            deckData.TaskIndex = toTaskNo : deckData.GroupIndex = taskGroupNo
            SelBut(taskGroupNo)(toTaskNo).Tag = deckData
            SelBut(taskGroupNo)(toTaskNo).Name = SelBut(taskGroupNo)(fromTaskNo).Name
            .Enabled = True
        End With
        ' For each side button, the target slot ends up mirroring the source slot. A missing
        ' target is created and filled, and the source is then hidden and dropped. If the source
        ' has no button, any stale target button is removed.
        If ButtonExists(InputBut, taskGroupNo, fromTaskNo) Then
            If Not ButtonExists(InputBut, taskGroupNo, toTaskNo) Then
                'create new input button
                Init_ListButton(InputBut, taskGroupNo, toTaskNo)
                AddInputBut(taskGroupNo, toTaskNo)
            End If
            With InputBut(taskGroupNo)(toTaskNo)
                ' Aligns the side button with the task button at the destination row.
                .Top = TaskBut(taskGroupNo)(toTaskNo).Top
                .Text = InputBut(taskGroupNo)(fromTaskNo).Text
                .AuxSpacePercent = InputBut(taskGroupNo)(fromTaskNo).AuxSpacePercent
                .AuxText = InputBut(taskGroupNo)(fromTaskNo).AuxText
                .HL_LineColor = InputBut(taskGroupNo)(fromTaskNo).HL_LineColor
                UpdateGroupColor(InputBut(taskGroupNo)(toTaskNo), .HL_LineColor, False)
                .Tag = Editor.SetGroupData(taskGroupNo, toTaskNo, EnumGroupType.Input)
                .Name = InputBut(taskGroupNo)(fromTaskNo).Name
                Task(taskGroupNo).Controls.Add(InputBut(taskGroupNo)(toTaskNo))
            End With
            'kill inputbutton
            InputBut(taskGroupNo)(fromTaskNo).Visible = False
            InputBut(taskGroupNo)(fromTaskNo) = Nothing
        Else
            If ButtonExists(InputBut, taskGroupNo, toTaskNo) Then
                InputBut(taskGroupNo)(toTaskNo).Visible = False
                InputBut(taskGroupNo)(toTaskNo) = Nothing
            End If
        End If
        'setting up new aux button
        If ButtonExists(AuxBut, taskGroupNo, fromTaskNo) Then
            If Not ButtonExists(AuxBut, taskGroupNo, toTaskNo) Then
                Init_ListButton(AuxBut, taskGroupNo, toTaskNo)
                AddAuxBut(taskGroupNo, toTaskNo)
            End If
            With AuxBut(taskGroupNo)(toTaskNo)
                .Top = TaskBut(taskGroupNo)(toTaskNo).Top
                .Width = Editor.ButWidth(3) - sn(.Margin.Horizontal)
                .Left = Editor.ButLeftPos(3)
                .Height = SystemSettings.TasKButHeight
                .Text = AuxBut(taskGroupNo)(fromTaskNo).Text
                .AuxSpacePercent = AuxBut(taskGroupNo)(fromTaskNo).AuxSpacePercent
                .AuxText = AuxBut(taskGroupNo)(fromTaskNo).AuxText
                .HL_LineColor = AuxBut(taskGroupNo)(fromTaskNo).HL_LineColor
                UpdateGroupColor(AuxBut(taskGroupNo)(toTaskNo), .HL_LineColor, False)
                .Tag = Editor.SetGroupData(taskGroupNo, toTaskNo, EnumGroupType.Aux)
                .Name = AuxBut(taskGroupNo)(fromTaskNo).Name
                Task(taskGroupNo).Controls.Add(AuxBut(taskGroupNo)(toTaskNo))
            End With
            'kill aux button
            AuxBut(taskGroupNo)(fromTaskNo).Visible = False
            AuxBut(taskGroupNo)(fromTaskNo) = Nothing
        Else
            If ButtonExists(AuxBut, taskGroupNo, toTaskNo) Then
                AuxBut(taskGroupNo)(toTaskNo).Visible = False
                AuxBut(taskGroupNo)(toTaskNo) = Nothing
            End If
        End If
        'setting up new output button
        If ButtonExists(OutputBut, taskGroupNo, fromTaskNo) Then
            If Not ButtonExists(OutputBut, taskGroupNo, toTaskNo) Then
                Init_ListButton(OutputBut, taskGroupNo, toTaskNo)
                AddOutputBut(taskGroupNo, toTaskNo)
            End If
            With OutputBut(taskGroupNo)(toTaskNo)
                .Top = TaskBut(taskGroupNo)(toTaskNo).Top
                .Width = Editor.ButWidth(4) - sn(.Margin.Horizontal)
                .Left = Editor.ButLeftPos(4)
                .Height = SystemSettings.TasKButHeight

                .Text = OutputBut(taskGroupNo)(fromTaskNo).Text
                .AuxSpacePercent = OutputBut(taskGroupNo)(fromTaskNo).AuxSpacePercent
                .AuxText = OutputBut(taskGroupNo)(fromTaskNo).AuxText
                .HL_LineColor = OutputBut(taskGroupNo)(fromTaskNo).HL_LineColor
                UpdateGroupColor(OutputBut(taskGroupNo)(toTaskNo), .HL_LineColor, False)

                .Tag = Editor.SetGroupData(taskGroupNo, toTaskNo, EnumGroupType.Output)
                .Name = OutputBut(taskGroupNo)(fromTaskNo).Name
                Task(taskGroupNo).Controls.Add(OutputBut(taskGroupNo)(toTaskNo))
            End With
            OutputBut(taskGroupNo)(fromTaskNo).Visible = False
            OutputBut(taskGroupNo)(fromTaskNo) = Nothing
        Else
            If ButtonExists(OutputBut, taskGroupNo, toTaskNo) Then
                OutputBut(taskGroupNo)(toTaskNo).Visible = False
                OutputBut(taskGroupNo)(toTaskNo) = Nothing
            End If
        End If
        Task(taskGroupNo).Refresh()
        ' Any moved task marks the workflow for revalidation.
        NeedToValidate = True
    End Sub
#End Region

#End Region

#Region "tools panel stuff"
    Private Sub PositionTaskGroups(Optional ByVal StartGroup As Integer = 0, Optional ByVal endGroup As Integer = -1)

        ' -1 means position through the last group.
        If endGroup = -1 Then endGroup = SystemSettings.TaskGroup_Max
        ' Groups must be placed in ascending order, because each group's top depends on the group
        ' before it. A StartGroup above 0 relies on earlier groups already being placed. For
        ' example, heights 100 and 60 with spacing 10 give tops 0, 110 and 180.
        For TaskGroupNo As Integer = StartGroup To endGroup
            Task(TaskGroupNo).Height = SetTaskHeight(SysGroupData(TaskGroupNo).MaxTasks + 1)
            ' A group never shrinks below the height of an empty group.
            If Task(TaskGroupNo).Height < SetTaskHeight(0) Then Task(TaskGroupNo).Height = SetTaskHeight(0)
            If TaskGroupNo = 0 Then
                Task(TaskGroupNo).Top = sn(0)
            Else
                Task(TaskGroupNo).Top = Task(TaskGroupNo - 1).Top + Task(TaskGroupNo - 1).Height + SystemSettings.InterTaskSpacing
            End If
            Task(TaskGroupNo).Update()
        Next
        ' The scroll panel height always comes from the last group, whatever range was
        ' repositioned.
        pnlScroll.Height = Task(SystemSettings.TaskGroup_Max).Top + Task(SystemSettings.TaskGroup_Max).Height + SystemSettings.InterTaskSpacing
    End Sub
#End Region

#Region "Move stuff into view"
    Private Sub MoveTaskGroupintoView(ByVal Taskno As Integer, ByVal status As WFlowEditType)
        If status = WFlowEditType.AddGroup Or status = WFlowEditType.InsertGroup Then
            If Task(Taskno).Top + Task(Taskno).Height > Math.Abs(pnlScroll.Top) + pnlScrollHolder.Height Then
                DoGestureStop_V(pnlScroll, Task(Taskno).Top + Task(Taskno).Height - pnlScrollHolder.Height)
            End If
        ElseIf status = WFlowEditType.DeleteGroup Then
            ' On a delete, only the last group needs handling. The panel is shrunk to end at that
            ' group and scrolled to the bottom if taller than the holder, otherwise to the top.
            If Taskno <> -1 Then
                If Taskno = SystemSettings.TaskGroup_Max Then
                    pnlScroll.Height = Task(Taskno).Top + Task(Taskno).Height
                    If Task(Taskno).Top + Task(Taskno).Height > pnlScrollHolder.Height Then
                        DoGestureStop_V(pnlScroll, Task(Taskno).Top + Task(Taskno).Height - pnlScrollHolder.Height)
                    Else
                        DoGestureStop_V(pnlScroll, 0)
                    End If
                End If
            End If
        ElseIf status = WFlowEditType.MoveDown Then
            If Task(Taskno).Top + Task(Taskno).Height > Math.Abs(pnlScroll.Top) + pnlScrollHolder.Height Then
                DoGestureStop_V(pnlScroll, Task(Taskno).Top + Task(Taskno).Height - pnlScrollHolder.Height)
            End If
        ElseIf status = WFlowEditType.MoveUp Then
            ' Moving up only needs the group's top brought into view.
            If Math.Abs(pnlScroll.Top) > Task(Taskno).Top Then
                DoGestureStop_V(pnlScroll, Task(Taskno).Top)
            End If
        ElseIf status = WFlowEditType.Show Then
            ' Show scrolls in whichever direction brings the whole group into view, preferring its
            ' top.
            If Math.Abs(pnlScroll.Top) > Task(Taskno).Top Then
                DoGestureStop_V(pnlScroll, Task(Taskno).Top)
            Else
                If Task(Taskno).Top + Task(Taskno).Height > Math.Abs(pnlScroll.Top) + pnlScrollHolder.Height Then
                    DoGestureStop_V(pnlScroll, Task(Taskno).Top + Task(Taskno).Height - pnlScrollHolder.Height)
                End If
            End If
        End If

    End Sub
    Private Sub MoveTaskIntoView(ByVal TaskGroup As Integer, ByVal Taskno As Integer)
        ' This is the button's position in scroll-panel coordinates, as the group's top plus the
        ' button's top within the group.
        Dim taskpos As Integer = Task(TaskGroup).Top + TaskBut(TaskGroup)(Taskno).Top
        If taskpos > Math.Abs(pnlScroll.Top) + pnlScrollHolder.Height - TaskBut(TaskGroup)(Taskno).Height Then
            ' The button's bottom plus one task spacing lands at the holder's bottom. For example,
            ' a position of 500, height 40, spacing 4 and holder 400 give an offset of 144.
            DoGestureStop_V(pnlScroll, taskpos + SystemSettings.TaskSpacing - pnlScrollHolder.Height + TaskBut(TaskGroup)(Taskno).Height)
        ElseIf taskpos < Math.Abs(pnlScroll.Top) Then
            DoGestureStop_V(pnlScroll, taskpos - SystemSettings.TaskSpacing)
        End If
    End Sub
    Private Sub MoveVarsIntoView(ByVal index As Integer)
        Dim taskpos As Integer = butVars(index).Top
        ' A margin of three button heights is kept at the bottom. After scrolling, two button
        ' heights of room remain below the button. For example, a top of 600, height 30 and holder
        ' 500 give an offset of 190.
        If taskpos > Math.Abs(pnlVarsScroll.Top) + pnlVarsScrollHolder.Height - (butVars(index).Height * 3) Then
            DoGestureStop_V(pnlVarsScroll, taskpos - pnlVarsScrollHolder.Height + (butVars(index).Height * 3))
        ElseIf taskpos < Math.Abs(pnlVarsScroll.Top) Then
            DoGestureStop_V(pnlVarsScroll, taskpos)
        End If
    End Sub
#End Region

#Region "Copy Stuff"
    Private Sub AddTaskButton(ByVal GroupNo As Integer, ByVal TaskNo As Integer, ByVal data As wfTaskBase)

        ' The selection button is added before the task button for this slot.
        AddSelectionButton(GroupNo, TaskNo, SysGroupData(GroupNo).TaskGroupType, True)

        ' Used while rebuilding existing data, so tasks must be added in ascending TaskNo order
        ' for the stacking to work.
        CreateTaskButton(TaskBut, GroupNo, TaskNo)
        With TaskBut(GroupNo)(TaskNo)
            .Parent = Task(GroupNo)
            Task(GroupNo).Controls.Add(TaskBut(GroupNo)(TaskNo))
            .Height = SystemSettings.TasKButHeight
            .Left = Editor.ButLeftPos(1)
            .Width = Editor.ButWidth(1)
            Set_TaskButton_New(TaskBut(GroupNo)(TaskNo))
            .CanLock = True
            If TaskNo = 0 Then
                .Top = SystemSettings.TaskSpacing
            Else
                .Top = TaskBut(GroupNo)(TaskNo - 1).Top + TaskBut(GroupNo)(TaskNo - 1).Height + SystemSettings.TaskSpacing
            End If
            ' The group grows with each loaded task, so its height always fits TaskNo + 1 tasks.
            Task(GroupNo).Height = SetTaskHeight(TaskNo + 1)

            ' The stored task number is brought in line with its slot.
            EditWorkFlow.TaskGroups(GroupNo).Tasks(TaskNo).TaskNo = TaskNo
            .Tag = Editor.SetGroupData(GroupNo, TaskNo, EnumGroupType.TaskGroup)
            .Text = EditWorkFlow.TaskGroups(GroupNo).Tasks(TaskNo).Name
            .Name = data.ToolType.ToString()
            Dim tool As String = Trim(EditWorkFlow.TaskGroups(GroupNo).Tasks(TaskNo).ToolName)
            FormatTaskButton_ToolDisplay(GroupNo, TaskNo, data.ReplacementFound)
            Display_TaskButton_Variable(GroupNo, TaskNo)
            .Enabled = True
            NumberOfButs += 1
            .AuthTask = EnumPermission.PUnassigned
            AddHandler .ButCLick, AddressOf ButTask_click
            AddHandler .GestureMove, AddressOf ScrollGesture
        End With
    End Sub
#End Region

End Class
