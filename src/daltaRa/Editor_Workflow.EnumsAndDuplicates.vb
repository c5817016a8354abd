Imports System.ComponentModel
Imports daltaRa.Common
Imports daltaRa.Tasks.TaskTools
Imports daltaRa.Validator
Imports daltaRa.Accessories.Xpnd
Imports daltaRa.Common.ColorTypes
Partial Public Class Editor_Workflow
    Inherits Form

#Region " "

    Public Enum DisableType
        All = 0
        None = 1
        NotPageMenu = 2
        NotBottomMenu = 3
    End Enum


    Private Enum eMenuButs
        ErrorList = 0
        Validate
        Save
        Run
        DeckDisp
        Approve
        ShowSignatures
        SampleImportExport
    End Enum

    Private Enum EditMode
        None
        GroupSelected
        TaskGroupEdit
        VarsEdit
        VarsGroupSelect
    End Enum

    Private Enum UnusedDeckGroupsMessageReply
        CancelCurrentOperation
        ContinueAndLoseDeckGroupData
        AllDeckGroupsAreAssignedToTasks
    End Enum

    Private Enum But_List
        Add
        Insert
        Delete
        Duplicate
        MoveUp
        MoveDown
    End Enum

    Public Enum BottomMenu
        AddGroup
        InsertGroup
        DeleteGroup
        DuplicateGroup
        EditGroup
        MoveUp
        MoveDown
        Cancel
        Done
    End Enum

    Private Enum TaskMode
        None
        TaskEdit
        Prep_AddTask
        Prep_InsertTask
        Prep_DeleteTask
        Prep_MoveUp
        Prep_MoveDown
    End Enum

    Private Enum ClearHighlightMode
        Workflow
        Task
        Both
    End Enum

    Private Enum WFlowEditType
        None
        AddGroup
        EditGroup
        InsertGroup
        DuplicateGroup
        DeleteGroup
        MoveUp
        MoveDown
        AddTask
        InsertTask
        DeleteTask
        DuplicateTask
        EditTask
        Quit
        Show
    End Enum

    Public Enum EditorMode
        Edit
        FromRun
        ViewFromRun
        ViewFromWFRunDB
        ViewFromRecoverWF
    End Enum

    Public Enum SelButHLight
        None
        Selected
        Edit
        SelectedEdit
        Validate
        Highlight
        VarsSelected
        HLEdit
        UnDef
    End Enum

#End Region

#Region " private members "
#End Region

    Private Sub FormatTaskButton_ToolDisplay(groupIndex As Integer, taskIndex As Integer,
                                     Optional toolReplaced As Boolean = False)
        Dim TaskLoc As Tasks.Common.wfTaskBase = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex)


        ' Inherited tools show their name in brackets to set them apart from a task's own tool. A
        ' tool counts as unselected only when both the serial number and the class ID are empty.
        If TaskLoc.InheritTool <> ToolData.EnumInheritToolData.None Then
            If TaskLoc.InheritTool = ToolData.EnumInheritToolData.ReplaceTool Or TaskLoc.InheritTool = ToolData.EnumInheritToolData.UseDeckGroupTool Then
                If TaskLoc.ToolSerialNo = "" And TaskLoc.ToolClassID = "" Then
                    TaskBut(groupIndex)(taskIndex).AuxText = "Inherited Tool not selected"
                Else
                    TaskBut(groupIndex)(taskIndex).AuxText = String.Format("[{0}]", TaskLoc.ToolName)
                End If
            ElseIf TaskLoc.InheritTool = ToolData.EnumInheritToolData.UseTaskTool Then
                If TaskLoc.ToolSerialNo = "" And TaskLoc.ToolClassID = "" Then
                    TaskBut(groupIndex)(taskIndex).AuxText = "Tool not selected"
                Else
                    TaskBut(groupIndex)(taskIndex).AuxText = TaskLoc.ToolName
                End If
            End If
        Else
            If TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.AllowUncommonTool _
                Or TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.ReqdGroupOnSensor _
                Or TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.NoCommon Or TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.None Then
                If TaskLoc.ToolType = ToolData.EnumToolType.None Then
                    TaskBut(groupIndex)(taskIndex).AuxText = ""
                Else
                    If TaskLoc.ToolSerialNo = "" And TaskLoc.ToolClassID = "" Then
                        TaskBut(groupIndex)(taskIndex).AuxText = FormatTaskToolType(TaskLoc) & " not selected"
                    Else
                        TaskBut(groupIndex)(taskIndex).AuxText = TaskLoc.ToolName
                    End If
                End If
            ElseIf TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.ReqCommonBasic _
                    Or TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.ReqCommonGroupOnSensor Then
                If TaskLoc.ToolSerialNo = "" Then
                    TaskBut(groupIndex)(taskIndex).AuxText = "Common Tool not selected"
                Else
                    TaskBut(groupIndex)(taskIndex).AuxText = "..."
                End If
            ElseIf TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.ReqdRepl _
                    Or TaskLoc.CommonToolStatus = ToolData.EnumCommonToolStatus.ReqdReplBasic Then
                If TaskLoc.ToolSerialNo = "" Then
                    TaskBut(groupIndex)(taskIndex).AuxText = "Common Tool not selected"
                Else
                    TaskBut(groupIndex)(taskIndex).AuxText = "..."
                End If
            End If
        End If
        ' Every path ends by refreshing the second line of the button as well.
        Display_TaskButton_Variable(groupIndex, taskIndex)
    End Sub
    Private Sub ManageTools()
        ' Both loops use inclusive bounds, so TaskGroup_Max and MaxTasks are last indices, not
        ' counts. Only tasks that already have a tool serial number are refreshed.
        For tgIDX As Integer = 0 To SystemSettings.TaskGroup_Max
            Dim FinishTask As Integer = SysGroupData(tgIDX).MaxTasks
            For tskIDX As Integer = 0 To FinishTask
                If EditWorkFlow.TaskGroups(tgIDX).Tasks(tskIDX).ToolSerialNo <> "" Then
                    ManageToolList(Mng_Tools.Refresh, tgIDX, tskIDX, EditWorkFlow.TaskGroups(tgIDX).Tasks(tskIDX).ToolSerialNo)
                End If
            Next tskIDX
        Next tgIDX
    End Sub
    Public Sub Display_TaskButton_Variable(GroupIndex As Integer, TaskIndex As Integer)
        ' Declared as Object, so every member below is resolved late, at run time.
        Dim TaskLoc As Object = EditWorkFlow.TaskGroups(GroupIndex).Tasks(TaskIndex)

        Dim shakerOrVortex As Boolean = TaskLoc.BaseName = "Magnetic Stirrer" Or TaskLoc.BaseName = "Vortex Mix"
        Dim pauseOrIO As Boolean = TaskLoc.BaseName = "Pause" Or TaskLoc.BaseName = "IO Control"
        ' An OutputGroupIndex of -1 means the task has no output ports.
        Dim hasPorts As Boolean = TaskLoc.OutputGroupIndex > -1
        Dim isTool As Boolean = TaskLoc.ToolType <> ToolData.EnumToolType.None And TaskLoc.ToolSerialNo <> ""

        Dim sOutput As String = ""
        ' OrElse binds more loosely than And, so this reads as isTool, or a stirrer or vortex with
        ' output ports, or a pause or IO step. Any other task gets an empty second line.
        If isTool OrElse shakerOrVortex And hasPorts OrElse pauseOrIO Then sOutput = GetTaskDisplayVariableValue(GroupIndex, TaskIndex)

        TaskBut(GroupIndex)(TaskIndex).Aux2Text = sOutput
        TaskBut(GroupIndex)(TaskIndex).Refresh()
    End Sub

    Private Function ValidateVars(taskGroup As Integer) As Boolean

        Dim FirstGroup As Integer
        Dim LastGroup As Integer
        ' -1 means every group from 0 to TaskGroup_Max, and both bounds are inclusive.
        If taskGroup = -1 Then
            FirstGroup = 0
            LastGroup = SystemSettings.TaskGroup_Max
        Else
            FirstGroup = taskGroup
            LastGroup = taskGroup
        End If
        For TGidx As Integer = FirstGroup To LastGroup
            ' A failure in one group is only logged, so the remaining groups are still validated.
            Try
                ValidateMe(TGidx, -1, True, Nothing, False, False)
            Catch ex As Exception
                PresentationLayer.Debug.DebugHelper.WriteDebugError(ex.Message)
            End Try
        Next TGidx

        ' The error button stays disabled unless some task has an error or a warning.
        ButErr.Enabled = False
        If Not IsNothing(Workflow.wfValidator.Validation_Status) Then
            For tgIndex As Integer = 0 To EditWorkFlow.TaskGroups.Count - 1
                For tkIndex As Integer = 0 To EditWorkFlow.TaskGroups(tgIndex).Tasks.Count - 1
                    ' Validation_Status is indexed by group and then by task, so it must match the
                    ' shape of TaskGroups.
                    If Workflow.wfValidator.Validation_Status(tgIndex)(tkIndex).HasErrors Or Workflow.wfValidator.Validation_Status(tgIndex)(tkIndex).HasWarnings Then
                        ButErr.Enabled = True
                        If Workflow.wfValidator.Validation_Status(tgIndex)(tkIndex).HasWarnings Then
                            ButErr.Text = "Warn"
                        End If
                        ' The scan stops at the first task with an error and labels the button
                        ' "Error". If no task has an error, the label is "Warn".
                        If Workflow.wfValidator.Validation_Status(tgIndex)(tkIndex).HasErrors Then
                            ButErr.Text = "Error"
                            Return True
                        End If
                    End If
                Next
            Next
        End If
        Return ButErr.Enabled
    End Function


    Private Sub Workflow_Editor_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
        ' The position is set only when the form becomes visible, not when it is hidden.
        If Me.Visible Then
            SysTools.SetPos(Me)
        End If
    End Sub

    Private Sub DuplicateTask(taskGroupNum As Integer, task_to_copy As Integer)
        ' Only one task is added, so one free slot is enough. The check runs before the insert, so
        ' a refusal changes nothing.
        If Not CanAddTaskToWorkflow(1) Then Exit Sub
        Dim taskToCopyID As String = EditWorkFlow.TaskGroups(taskGroupNum).Tasks(task_to_copy).TaskID
        Do_InsertTask(True, WFlowEditType.DuplicateTask, EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).Name, taskToCopyID)
        ' The inserted copy sits at task_to_copy + 1 and is filled from the task at task_to_copy.
        EditWorkFlow.TaskGroups(taskGroupNum).Tasks.Clone(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(task_to_copy + 1), task_to_copy, taskGroupNum)
        SelBut(taskGroupNum)(task_to_copy).ForeColor = Color.White
        SelBut(taskGroupNum)(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks.Count - 1).ForeColor = Color.White
        TaskBut(taskGroupNum)(task_to_copy).Text = SetTaskName(ActiveEditGroup, task_to_copy)
        UpdateTaskBut(taskGroupNum, 0, -1)
        ' Tool text from index 1 onward is reset to a placeholder. The full revalidation below
        ' then runs after the validation messages are rebuilt for the changed workflow.
        For tskIDX As Integer = 1 To SysGroupData(taskGroupNum).MaxTasks
            TaskBut(taskGroupNum)(tskIDX).AuxText = "..."
            TaskBut(taskGroupNum)(tskIDX).Refresh()
        Next tskIDX
        Workflow.wfValidator.Instance.InitValidationMessages(EditWorkFlow)
        ValidateMe(-1, -1, False, Nothing, False, False)
    End Sub

    Private Sub DuplicateTaskGroup(taskGroup_to_copy As Integer)
        ' Capacity is checked before AddTaskGroup runs, so a refused copy leaves no empty group
        ' behind. The whole source group's task count is what gets added.
        If Not CanAddTaskToWorkflow(EditWorkFlow.TaskGroups(taskGroup_to_copy).Tasks.Count) Then Exit Sub
        AddTaskGroup()
        ' The copy goes at TaskGroup_Max as it reads after AddTaskGroup. The group data and the
        ' task data are both cloned before any button is copied.
        Dim TGidx As Integer = SystemSettings.TaskGroup_Max
        EditWorkFlow.TaskGroups.Insert(TGidx, New Workflow.wfTaskGroup)
        SysGroupData(TGidx).Clone(SysGroupData(taskGroup_to_copy))
        SysGroupData(TGidx).GroupIndex = TGidx
        EditWorkFlow.TaskGroups(TGidx).Clone(EditWorkFlow.TaskGroups(taskGroup_to_copy), TGidx)
        Dim LastTask As Integer = SysGroupData(taskGroup_to_copy).MaxTasks
        Dim tasktype As EnumTaskType = SysGroupData(taskGroup_to_copy).TaskGroupType
        ' Height starts at zero and is reset on each pass, so it ends sized for LastTask + 1
        ' tasks.
        Task(TGidx).Height = 0
        For TSKidx As Integer = 0 To LastTask
            SetTaskName(TGidx, TSKidx)
            CopySelBut(TSKidx, TSKidx, taskGroup_to_copy, TGidx, tasktype)
            ' The button text comes from the cloned task's name, so the group Clone above must run
            ' before this loop.
            CopyTaskBut(TSKidx, TSKidx, taskGroup_to_copy, TGidx, tasktype)
            CopyInputBut(TSKidx, TSKidx, taskGroup_to_copy, TGidx, tasktype)
            CopyAuxBut(TSKidx, TSKidx, taskGroup_to_copy, TGidx, tasktype)
            CopyOutputBut(TSKidx, TSKidx, taskGroup_to_copy, TGidx, tasktype)
            Task(TGidx).Height = SetTaskHeight(TSKidx + 1)
        Next

        Task(TGidx).Refresh()
        Task(TGidx).Visible = True
        UpdateSelButs(SelButHLight.None, TGidx, -1, -1)
        Workflow.wfValidator.Instance.InitValidationMessages(EditWorkFlow)
        PositionTaskGroups(0, -1)
        Task(TGidx).Update()
        ' ActiveEditGroup is set to the source group, and the audit below reads MaxTasks from that
        ' group.
        ActiveEditGroup = taskGroup_to_copy
        MoveTaskGroupintoView(TGidx, WFlowEditType.AddGroup)
        UpdatePageMenu()
        Editor_Workflow.needToSave = True
        UpdateTaskGroupFuncMenu()
        ValidateMe(-1, -1, False, Nothing, False, False)
        WriteAudit(SysGroupData(ActiveEditGroup).MaxTasks, -1, "")

    End Sub
    Private Sub CopySelBut(fromTaskNo As Integer, toTaskNo As Integer, fromGroupNo As Integer, toGroupNo As Integer, tasktype As EnumTaskType)
        MoveSelBut(fromTaskNo, toTaskNo, fromGroupNo, toGroupNo, tasktype, False)
        ' The copied selector is drawn in black.
        SelBut(toGroupNo)(toTaskNo).ForeColor = Color.Black
    End Sub

    Private Sub CopyTaskBut(fromTaskNo As Integer, toTaskNo As Integer, fromGroupNo As Integer, toGroupNo As Integer, tasktype As EnumTaskType)
        MoveTaskBut(fromTaskNo, toTaskNo, fromGroupNo, toGroupNo, tasktype, False)
        TaskBut(toGroupNo)(toTaskNo).Text = EditWorkFlow.TaskGroups(toGroupNo).Tasks(toTaskNo).Name
    End Sub

    Private Sub CopyInputBut(fromTaskNo As Integer, toTaskNo As Integer, fromGroupNo As Integer, toGroupNo As Integer, tasktype As EnumTaskType)
        MoveInputBut(fromTaskNo, toTaskNo, fromGroupNo, toGroupNo, tasktype, False)
    End Sub

    Private Sub CopyAuxBut(fromTaskNo As Integer, toTaskNo As Integer, fromGroupNo As Integer, toGroupNo As Integer, tasktype As EnumTaskType)
        MoveAuxBut(fromTaskNo, toTaskNo, fromGroupNo, toGroupNo, tasktype, False)
    End Sub

    Private Sub CopyOutputBut(fromTaskNo As Integer, toTaskNo As Integer, fromGroupNo As Integer, toGroupNo As Integer, tasktype As EnumTaskType)
        MoveOutputBut(fromTaskNo, toTaskNo, fromGroupNo, toGroupNo, tasktype, False)
    End Sub

    Private Function CloneCorners(ByRef cornersFrom As CornersProperty) As CornersProperty

        '***************************************************************************************************
        'Name:  CloneCorners
        'Written For Class: Editor_workflow
        'Written For: Shared Code
        'Written On: 02/04
        'Description: This code copies the corners from the property
        '****************************************************************************************************
        Dim corners As New CornersProperty
        corners.LowerLeft = cornersFrom.LowerLeft
        corners.LowerRight = cornersFrom.LowerRight
        corners.UpperLeft = cornersFrom.UpperLeft
        corners.UpperRight = cornersFrom.UpperRight
        corners.All = cornersFrom.All

        Return corners
    End Function

    ''' <summary>
    ''' The limit is 200 tasks across all groups, and the check is strictly greater than, so
    ''' reaching exactly 200 is allowed. For example, 198 present plus 2 new gives 200 and passes,
    ''' while 199 plus 2 gives 201 and is refused. The message is shown and False is returned, so
    ''' nothing is added.
    ''' </summary>
    Private Function CanAddTaskToWorkflow(Optional numOfNewTasksToAdd As Integer = 1)
        Dim howManyTasksAreInWorkflow As Object
        Dim maxAllowed As Integer = 200

        howManyTasksAreInWorkflow = GetTotalTasksInWorkflow()

        howManyTasksAreInWorkflow += numOfNewTasksToAdd
        If CommonSettings.Write_To_Console Then
            Console.WriteLine(String.Format("TASK COUNT:{0}", howManyTasksAreInWorkflow))
        End If
        If howManyTasksAreInWorkflow > maxAllowed Then
            ' {5} is a line break and {4} is "Task" or "Tasks", depending on how many were being
            ' added. The current total is shown by taking the new count back off.
            Dim msg As String = String.Format("Workflow Task Capacity Will Be Breached: [{0}]{5}{5}Current Total: {1}{5}Trying to Add: {2}{5}═════════════{5}Total Tasks: {3}{5}{5}{4} Cannot be Added." _
                                                       , maxAllowed, howManyTasksAreInWorkflow - numOfNewTasksToAdd, numOfNewTasksToAdd,
                                                       howManyTasksAreInWorkflow,
                                                        IIf(numOfNewTasksToAdd > 1, "Tasks", "Task"), System.Environment.NewLine)
            ShowMsg(msg, "OK", Me, "", False, Date.MinValue, "")
            Return False
        End If

        Return True

    End Function
    Private Function GetTotalTasksInWorkflow()
        Dim TotalTasksInWorkFlow As Integer = 0
        For tgidx As Integer = 0 To EditWorkFlow.TaskGroups.Count - 1
            ' This sums task counts across groups, so an empty workflow gives 0.
            TotalTasksInWorkFlow += EditWorkFlow.TaskGroups(tgidx).Tasks.Count
        Next
        Return TotalTasksInWorkFlow
    End Function
End Class
