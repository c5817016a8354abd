Imports daltaRa.Common
Imports daltaRa.Presentation.Views
Imports daltaRa.Presentation.DataModels
Imports daltaRa.Tasks.Common
Imports daltaRa.TelroLix.Core
Imports daltaRa.Tasks
Imports daltaRa.DeckLayout
Imports daltaRa.Workflow
Imports daltaRa.Accessories

Partial Public Class Editor_Workflow
    Inherits Form

#Region "Private Variables"
#End Region

    Private Sub SwapTaskGroups(Task_From As Integer, Task_To As Integer)
        ' Slot TaskGroup_Max + 1 serves as the spare place for a three-way swap, in panels, group
        ' data and the workflow. Each of the three needs that slot before the moves below.
        ReDim Preserve Task(SystemSettings.TaskGroup_Max + 1)
        Check_GroupData(SystemSettings.TaskGroup_Max + 1)

        EditWorkFlow.TaskGroups.Insert(SystemSettings.TaskGroup_Max + 1, New wfTaskGroup())
        Task(SystemSettings.TaskGroup_Max + 1) = New pnl_SimplePanel
        Task(Task_From).Visible = False
        Task(Task_To).Visible = False

        ' The order is To into the spare slot, From into To, then the spare into From. Any other
        ' order overwrites a group before it is saved.
        Do_MoveTaskGroups(Task_To, SystemSettings.TaskGroup_Max + 1, True)
        EditWorkFlow.TaskGroups(SystemSettings.TaskGroup_Max + 1) = EditWorkFlow.TaskGroups(Task_To)
        UpdateSelButs(SelButHLight.None, SystemSettings.TaskGroup_Max + 1, -1, -1)

        Do_MoveTaskGroups(Task_From, Task_To, True)
        EditWorkFlow.TaskGroups(Task_To) = EditWorkFlow.TaskGroups(Task_From)
        UpdateSelButs(SelButHLight.None, Task_To, -1, -1)

        Do_MoveTaskGroups(SystemSettings.TaskGroup_Max + 1, Task_From, True)
        EditWorkFlow.TaskGroups(Task_From) = EditWorkFlow.TaskGroups(SystemSettings.TaskGroup_Max + 1)
        UpdateSelButs(SelButHLight.None, Task_From, -1, -1)

        Task(Task_To).Update()
        Task(Task_From).Update()

        ' The spare group is removed from the lists before renumbering, so the indices of real
        ' groups stay 0 to TaskGroup_Max.
        EditWorkFlow.TaskGroups.RemoveAt(SystemSettings.TaskGroup_Max + 1)
        SysGroupData.RemoveAt(SystemSettings.TaskGroup_Max + 1)

        ' After the move, each group and all of its tasks still hold their old GroupNo. They must
        ' be set to the new index.
        EditWorkFlow.TaskGroups(Task_From).GroupNo = Task_From
        UpdateGroupNo(Task_From)

        EditWorkFlow.TaskGroups(Task_To).GroupNo = Task_To
        UpdateGroupNo(Task_To)

    End Sub

    Private Sub UpdateGroupNo(ByVal GroupNo As Object)
        ' Every task's GroupNo is made to match the group's index.
        For T = 0 To (EditWorkFlow.TaskGroups(CInt(GroupNo)).Tasks.Count - 1)
            EditWorkFlow.TaskGroups(CInt(GroupNo)).Tasks(T).GroupNo = CInt(GroupNo)
        Next
    End Sub

    Private Sub SwapTasks(groupIndex As Integer, Task_To As Integer, Task_From As Integer)
        ' The appended task at index MaxTasks is the spare place for the swap. It is removed and
        ' MaxTasks is lowered, so the count ends as it began.
        AppendTask(groupIndex, False)
        Dim RemoveTask_Index As Integer = SysGroupData(groupIndex).MaxTasks
        Dim appent_type As EnumTaskType
        ' This reads MaxTasks after the spare task was added.
        If SysGroupData(groupIndex).MaxTasks = 0 Then
            appent_type = EnumTaskType.Standard
        Else
            appent_type = EnumTaskType.CommonSubTask
        End If

        MoveTask(groupIndex, RemoveTask_Index, Task_To, appent_type)
        MoveTask(groupIndex, Task_To, Task_From, appent_type)
        MoveTask(groupIndex, Task_From, RemoveTask_Index, appent_type)
        RemoveTask(groupIndex, RemoveTask_Index, False)

        SysGroupData(groupIndex).MaxTasks -= 1
        SetSelButtonShape(groupIndex, -1)
        SystemSettings.ActiveEditTask = Task_From
        HighlightSelectedTask(TaskBut(SystemSettings.ActiveEditGroup)(SystemSettings.ActiveEditTask))

        UpdateListFuncButs()
    End Sub

    Private Sub CreateTaskList(ByVal TakGroup As Integer)
        editTaskList.Clear()
        ' This uses ActiveEditGroup, not the parameter. The bound is inclusive of MaxTasks.
        For T As Integer = 0 To SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks
            editTaskList.Add(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(T).Name)
        Next
    End Sub

    Private Sub EditWFTask(ByVal GroupNo As Integer)
        ' ActiveEditGroup is set first because the calls below read it.
        SystemSettings.ActiveEditGroup = GroupNo
        Task_type = SysGroupData(GroupNo).TaskGroupType

        SetUpSysGroupdata(SystemSettings.ActiveEditGroup, SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks)
        Task(SystemSettings.ActiveEditGroup).ColorFillSolid = Skin.Editor.ListEditor.SelectedTaskGroup
        UpdateSelButs(SelButHLight.Edit, SystemSettings.ActiveEditGroup, -1, -1)

        Show_TaskList()
        DisableForm(DisableType.All)
        Edit_Mode = EditMode.TaskGroupEdit
    End Sub

    Public Sub CompleteTask(Group_Index As Integer, Task_Index As Integer, Optional TaskID As String = "", Optional newTask As Boolean = False)
        ' Any error skips to the next statement, so a failing task or button step leaves the rest
        ' of the loop running on partial state.
        On Error Resume Next
        Dim GroupStart, GroupEnd As Integer
        If Group_Index > -1 Then
            GroupStart = Group_Index
            GroupEnd = GroupStart
        Else
            GroupStart = 0
            GroupEnd = SystemSettings.TaskGroup_Max
        End If

        Dim TaskStart, TaskEnd As Integer
        For G = GroupStart To GroupEnd
            ' -1 for the group means every group and every task. -1 for the task means every task
            ' of the given group. Bounds are inclusive because MaxTasks is the last index, not a
            ' count.
            If Group_Index = -1 Or Task_Index = -1 Then
                TaskStart = 0
                TaskEnd = SysGroupData(G).MaxTasks
            Else
                TaskStart = Task_Index
                TaskEnd = Task_Index
            End If

            For T = TaskStart To TaskEnd
                TaskBut(G)(T).Style = but_TaskButton.eStyle.Task
                NumberOfButs += 1

                If TaskID <> "" Then
                    If IsNothing(EditWorkFlow.TaskGroups(G).Tasks(T)) Then EditWorkFlow.TaskGroups(G).Tasks(T) = New wfTaskBase
                    If TaskID <> EditWorkFlow.TaskGroups(G).Tasks(T).TaskID Then
                        EditWorkFlow.TaskGroups(G).Tasks(T).TaskID = TaskID
                        EditWorkFlow.TaskGroups(G).Tasks(T) = CType(m_viewController, WorkflowDataModel).CreateTask(TaskID)
                        ' The task reads its deck groups from the workflow's, as a loaded workflow's tasks do.
                        EditWorkFlow.TaskGroups(G).Tasks(T).DeckGroups = EditWorkFlow.DeckGroups

                        EditWorkFlow.TaskGroups(G).Tasks(T).GroupNo = G
                        EditWorkFlow.TaskGroups(G).Tasks(T).TaskNo = T
                        ' A group whose only task is index 0 holds a Standard task. Any larger
                        ' group holds CommonSubTasks.
                        If SysGroupData(G).MaxTasks = 0 Then
                            EditWorkFlow.TaskGroups(G).Tasks(T).TaskType = EnumTaskType.Standard
                        Else
                            EditWorkFlow.TaskGroups(G).Tasks(T).TaskType = EnumTaskType.CommonSubTask
                        End If

                        EditWorkFlow.TaskGroups(G).Tasks(T).Name = SetTaskName(G, T)
                        ' The tool is cleared so that a newly created task starts with no tool
                        ' chosen.
                        EditWorkFlow.TaskGroups(G).Tasks(T).ToolSerialNo = ""
                        PopulateTask(EditWorkFlow.TaskGroups(G).Tasks(T))
                        EditWorkFlow.TaskGroups(G).Tasks(T).LoadVariables()
                    End If
                End If

                Init_Buttons(EnumGroupType.Task, G, T)

                ' A task with a message gets only its input button. Continue For then moves on to
                ' the next task, so later tasks, RenumberSelButs and UpdatePageMenu are still reached.
                If EditWorkFlow.TaskGroups(G).Tasks(T).TaskMsg > "" Then
                    AddInputBut(G, T)
                    Continue For
                End If

                If DeckGroupRequired(EnumGroupType.Input, G, T, False) Then
                    AddInputBut(G, T)
                    ' -2 marks a group that is not required. It is turned into -1 when the group
                    ' is required again. Values of -3 or below are never changed here.
                    If EditWorkFlow.TaskGroups(G).Tasks(T).InputGroupIndex = -2 Then EditWorkFlow.TaskGroups(G).Tasks(T).InputGroupIndex = -1
                    UpdateInputGroup(G, T)
                Else
                    ' Only the slot is set to Nothing, so the list keeps the same length and index
                    ' for each task.
                    If EditWorkFlow.TaskGroups(G).Tasks(T).InputGroupIndex > -3 Then
                        EditWorkFlow.TaskGroups(G).Tasks(T).InputGroupIndex = -2
                        If ButtonExists(InputBut, G, T) = True Then
                            InputBut(G)(T).Visible = False
                            InputBut(G)(T) = Nothing
                        End If
                    End If
                End If

                If DeckGroupRequired(EnumGroupType.Auxiliary, G, T, False) Then
                    AddAuxBut(G, T)
                    If EditWorkFlow.TaskGroups(G).Tasks(T).AuxGroupIndex = -2 Then EditWorkFlow.TaskGroups(G).Tasks(T).AuxGroupIndex = -1
                    UpdateAuxGroup(G, T)
                Else
                    If EditWorkFlow.TaskGroups(G).Tasks(T).AuxGroupIndex > -3 Then
                        EditWorkFlow.TaskGroups(G).Tasks(T).AuxGroupIndex = -2
                        If ButtonExists(AuxBut, G, T) = True Then
                            AuxBut(G)(T).Visible = False
                            AuxBut(G)(T) = Nothing
                        End If
                    End If
                End If
                If DeckGroupRequired(EnumGroupType.Output, G, T, False) Then
                    AddOutputBut(G, T)
                    If EditWorkFlow.TaskGroups(G).Tasks(T).OutputGroupIndex = -2 Then EditWorkFlow.TaskGroups(G).Tasks(T).OutputGroupIndex = -1
                    UpdateOutputGroup(G, T)
                Else
                    If EditWorkFlow.TaskGroups(G).Tasks(T).OutputGroupIndex > -3 Then
                        EditWorkFlow.TaskGroups(G).Tasks(T).OutputGroupIndex = -2
                        If ButtonExists(OutputBut, G, T) = True Then
                            OutputBut(G)(T).Visible = False
                            OutputBut(G)(T) = Nothing
                        End If
                    End If
                End If
            Next
            RenumberSelButs(G, -1)
        Next

        UpdatePageMenu()
    End Sub

    ''' <summary>
    ''' All three list buttons are created, whatever whichButtons says, so that the Add and Update
    ''' calls that follow find a slot.
    ''' </summary>
    Private Sub Init_Buttons(ByVal whichButtons As EnumGroupType, ByVal groupIndex As Integer, ByVal taskIndex As Integer)
        If ButtonExists(InputBut, groupIndex, taskIndex) = False Then Init_ListButton(InputBut, groupIndex, taskIndex)
        If ButtonExists(OutputBut, groupIndex, taskIndex) = False Then Init_ListButton(OutputBut, groupIndex, taskIndex)
        If ButtonExists(AuxBut, groupIndex, taskIndex) = False Then Init_ListButton(AuxBut, groupIndex, taskIndex)
    End Sub

    Private Sub SetCommonToolStatus(groupIndex As Integer)
        Dim checkForCommonTool As Boolean = False
        Dim checkForCommonToolSkip As Boolean = False
        Dim tol_ID As String = ""
        Dim tolName As String = ""
        Dim toolType As ToolData.EnumToolType = 0
        Dim toolStart As Integer = -1
        Dim toolEndDrop As Integer = -1
        Dim toolEndSkip As Integer = -1
        Dim maxTasks As Integer = SysGroupData(groupIndex).MaxTasks
        Dim drop As Integer = -1
        Dim skip As Integer = -1
        ' The extra pass at maxTasks + 1 closes a run that reaches the last task. No task is read
        ' on that pass.
        For t As Integer = 0 To maxTasks + 1
            ' Statuses: 0 not in a run, 1 run start, 2 inside, 3 run end, 4 a run of one task. For
            ' CommonTool flags T,T,F,T with one tool type the result is 1,2,0,3, since the run
            ' closed at task 1 reopens at task 3.
            If t > maxTasks OrElse Not EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonTool Then
                If checkForCommonTool Then
                    toolEndDrop = t - 1
                    drop = toolEndDrop
                    If toolStart = toolEndDrop Then
                        EditWorkFlow.TaskGroups(groupIndex).Tasks(toolStart).CommonToolStatus = 4
                        skip = toolStart
                        drop = -1
                    Else
                        EditWorkFlow.TaskGroups(groupIndex).Tasks(toolEndDrop).CommonToolStatus = 3
                    End If
                    checkForCommonTool = False
                End If
                If t <= maxTasks Then
                    EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = 0
                    If GroupVisible.IsSkipped(EditWorkFlow.TaskGroups(groupIndex).Tasks(t).OutputGroupIndex) Then
                        If checkForCommonToolSkip Then
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = -3
                            checkForCommonToolSkip = False
                        End If
                    ElseIf GroupVisible.IsSkipped(EditWorkFlow.TaskGroups(groupIndex).Tasks(t).OutputGroupIndex) Then
                        If Not checkForCommonToolSkip Then
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = -1
                            checkForCommonToolSkip = True
                        Else
                            If checkForCommonToolSkip Then
                                EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = -2
                            End If
                        End If
                    End If
                End If
            Else
                If EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonTool Then
                    If Not checkForCommonTool Then
                        ' drop and skip keep the last closed run until a new run uses them, so
                        ' tasks without a common tool in between do not stop the merge. A merged
                        ' run keeps its old toolStart.
                        If drop > -1 And toolType = EditWorkFlow.TaskGroups(groupIndex).Tasks(t).ToolType Then
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(drop).CommonToolStatus = 2
                            drop = -1
                        ElseIf skip > -1 And toolType = EditWorkFlow.TaskGroups(groupIndex).Tasks(t).ToolType Then
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(skip).CommonToolStatus = 1
                            toolStart = skip
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = 2
                            skip = -1
                        Else
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = 1
                            toolStart = t
                        End If
                        checkForCommonTool = True
                    Else
                        ' toolType is the last non-NONE tool type seen before this task. It may
                        ' come from a task outside the run. A change of type starts a new run
                        ' without ending the old one with 3.
                        If toolType = EditWorkFlow.TaskGroups(groupIndex).Tasks(t).ToolType Then
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = 2
                        Else
                            EditWorkFlow.TaskGroups(groupIndex).Tasks(t).CommonToolStatus = 1
                            toolStart = t
                        End If
                    End If
                End If
            End If

            If t <= maxTasks Then
                If EditWorkFlow.TaskGroups(groupIndex).Tasks(t).ToolType <> ToolData.EnumToolType.NONE Then
                    toolType = EditWorkFlow.TaskGroups(groupIndex).Tasks(t).ToolType
                End If
            End If
        Next
    End Sub

    Private Sub SetTaskCommonTools(groupIndex As Integer, newToolClass As Boolean)
        Dim tol_ID As String = String.Empty
        Dim tolName As String = String.Empty
        Dim tolClassId As String = String.Empty
        Dim inToolClass As Boolean = False
        Dim toolType As ToolData.EnumToolType = 0
        Dim expandCommonTool As Boolean = False
        Dim maxTasks As Integer = SysGroupData(groupIndex).MaxTasks

        For t As Integer = 0 To maxTasks
            Dim currentTask = EditWorkFlow.TaskGroups(groupIndex).Tasks(t)
            If currentTask.InheritTool = ToolData.EnumInheritToolData.Machine Or currentTask.InheritTool = ToolData.EnumInheritToolData.MachineOverride Then
                expandCommonTool = True
            End If
            ' The run's first task supplies the tool. A status 1 met while a run is open starts
            ' a new run (its tool type changed), so its tool replaces the earlier one. Only a
            ' start met with no run open reloads its settings, as before.
            If currentTask.CommonToolStatus = 1 Then
                tol_ID = currentTask.ToolSerialNo
                tolName = currentTask.ToolName
                tolClassId = currentTask.ToolClassID
                toolType = currentTask.ToolType
                If newToolClass AndAlso Not inToolClass Then LoadTaskVariables(groupIndex, t, True)
                inToolClass = True
            ElseIf currentTask.CommonToolStatus = 2 Then
                If inToolClass Then
                    If currentTask.ToolSerialNo <> tol_ID Then
                        ' A task takes the shared tool only if it lists the start task's tool type
                        ' among its options. Otherwise it keeps its own tool.
                        If currentTask.ToolType_Options.Contains(toolType) Then
                            currentTask.ToolSerialNo = tol_ID
                            currentTask.ToolName = tolName
                            currentTask.ToolClassID = tolClassId
                            If newToolClass Then LoadTaskVariables(groupIndex, t, True)
                        End If
                    End If
                End If
            ElseIf currentTask.CommonToolStatus = 3 Then
                If inToolClass Then
                    If currentTask.ToolSerialNo <> tol_ID Then
                        If currentTask.ToolType_Options.Contains(toolType) Then
                            currentTask.ToolSerialNo = tol_ID
                            currentTask.ToolName = tolName
                            currentTask.ToolClassID = tolClassId
                            If newToolClass Then LoadTaskVariables(groupIndex, t, True)
                        End If
                    End If
                    inToolClass = False
                End If
            Else
                inToolClass = False
            End If
        Next

        ' This runs after the loop, so tasks that inherit from the machine see the tools copied
        ' above.
        If expandCommonTool Then SetTaskInheritedTool(groupIndex, newToolClass)
    End Sub
End Class
