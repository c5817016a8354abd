Imports System.Linq

Imports daltaRa.Presentation

Imports TelroLix.Collections
Imports TelroLix.Common
Imports TelroLix.Core
Imports TelroLix.Core.Extensions
Imports TelroLix.Data

Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Extensions
Imports daltaRa.PresentationLayer.Debug

Imports iPresentation = daltaRa.Interfaces_VB.iPresentation

Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Workflow
Imports daltaRa.Tasks.Common
Imports daltaRa.Database
Imports daltaRa.Authentication
Imports TelroLix.Security

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

#Region " Handle Validation (actually in Workflow Module now) "

#Region " Run Validation "

    Private Sub ValidateMe(Optional ByVal groupNo As Integer = -1, Optional ByVal taskNo As Integer = -1, Optional ByVal withWFMessages As Boolean = False, Optional ByVal sender As But_SimpleButton = Nothing, Optional ByVal doHighlight As Boolean = False, Optional ByVal forceValidation As Boolean = False)
        SetValidationBtn(True)
        Dim but As But_SimpleButton = but_Menu(1)
        AutoPopulateSPERack()
        Dim prevText = but.Text
        Dim prevForeColor As Color = but.ForeColor
        With but
            Try
                .ForeColor = Skin.daltaRaLogo.Orange
                .BorderShow = False
                .Text = "Validating"
                ' Refresh repaints immediately, so "Validating" is shown before the blocking
                ' validation call.
                .Refresh()
                Validation.DoValidation(-1, -1, -1, withWFMessages)
                UpdateErrorDisplay()
                ' This is cleared only when both validation and the display update finish without
                ' throwing. After a failure it keeps its old value.
                NeedToValidate = False

            Catch ex As Exception
                DebugHelper.WriteDebugError(ex.Message)
            Finally
                .ForeColor = prevForeColor
                .BorderShow = True
                .Text = prevText
                .Refresh()
            End Try
        End With
        UpdatePageMenu()
    End Sub

#End Region

#Region " Update Error & Warning Display "


    Private Sub UpdateErrorDisplay()
        If IsNothing(wfValidator.Validation_Status) Then Exit Sub
        ' Validation_Status and SelBut must both hold an entry for every group and task of
        ' EditWorkFlow.
        For g As Integer = 0 To EditWorkFlow.TaskGroups.Count - 1
            For t As Integer = 0 To EditWorkFlow.TaskGroups(g).Tasks.Count - 1
                ' Errors take precedence over warnings, and warnings over info. The last branch
                ' clears the marker for a task with none of them.
                If wfValidator.Validation_Status(g)(t).HasErrors Or wfValidator.Validation_Status(g)(t).HasSourceErrors Or wfValidator.Validation_Status(g)(t).HasOutputErrors Then
                    SelBut(g)(t).Name = "Err"
                ElseIf wfValidator.Validation_Status(g)(t).HasWarnings Or wfValidator.Validation_Status(g)(t).HasSourceWarnings Or wfValidator.Validation_Status(g)(t).HasOutputWarnings Then
                    SelBut(g)(t).Name = "Warn"
                ElseIf wfValidator.Validation_Status(g)(t).HasInfo Then
                    SelBut(g)(t).Name = "Info"
                ElseIf Not wfValidator.Validation_Status(g)(t).HasErrors And Not wfValidator.Validation_Status(g)(t).HasWarnings Then
                    SelBut(g)(t).Name = ""
                End If
            Next
        Next

        UpdateSelButs(SelButHLight.Validate, -1, -1, -1)
        UpdatePageMenu()
    End Sub

#Region " ManageToolList "

    Private Sub ManageToolList(ByVal Mode As Mng_Tools, ByVal Group As Integer, ByVal Task As Integer, ByVal Sno As String)
        ' The tool list is loaded once and holds only registered tools. A tool that throws while
        ' being checked is reported and skipped.
        If WF_Tools.Count = 0 Then
            Dim t As Integer = 0
            Dim tools = SysData.UofW.Tools.SelectAll.ToList()
            For Each tool As DbTool In tools
                Try


                    If tool.IsRegistered Then
                        WF_Tools.Add(tool)
                    End If
                Catch ex As Exception
                    Messages.ShowMsg(String.Format("Error '{0}'{1},loading tool: {2} (Tool Class: {3})", _
                                ex.Message, vbNewLine, tool.Name_SafeGet, tool.ToolClassID), "Ok", Nothing, "", False, Date.MinValue, "")
                End Try

            Next
        End If

        ' The serial number is normalised before the empty check and the register lookup.
        Sno = SysTools.Unify(Sno)
        ' Refresh zeroes every counter first, then counts this task as one use.
        If Mode = Mng_Tools.Refresh Then ResetToolUsedRegister()

        ' Only tasks with CommonToolStatus above 1 and a non-empty serial number are counted.
        If EditWorkFlow.TaskGroups(Group).Tasks(Task).CommonToolStatus > 1 And Not Sno = "" Then
            Dim ndx As Integer = Editor.GetRegIndex(Sno)
            Select Case Mode
                Case Mng_Tools.Delete
                    ' Delete decrements with no lower bound, so Add and Delete calls must stay
                    ' paired.
                    WF_Tools(ndx).GroupsusingTool -= 1

                Case Mng_Tools.Add, Declarations.Mng_Tools.Refresh
                    WF_Tools(ndx).GroupsusingTool += 1

            End Select
        End If
    End Sub


    Private Sub ResetToolUsedRegister()
        For i As Integer = 0 To WF_Tools.Count - 1
            WF_Tools(i).GroupsusingTool = 0

        Next
    End Sub

#End Region

#End Region

#End Region

#Region " Add a New TaskGroup "

    Private Sub AddTaskGroup()

        Dim TempTaskGroup As Integer = 0

        'start off with NO tasks in this group.

        'increment the number of groups on the form.
        TaskGroup_Max += 1

        'redimension the task array to hold one extra task group.
        ReDim Preserve Task(TaskGroup_Max)

        'add the new task group panel to the dynamic array of panels.
        Task(TaskGroup_Max) = New pnl_SimplePanel

        'place it
        With Task(TaskGroup_Max)
            .Parent = pnlScroll
            .Tag = TaskGroup_Max
            .Name = "This is the Task|" & taskrow.ToString
            .Left = SysTools.sn(1)

            'add this readjustment because the new group is still drifting slightly to the left when tasks are removed.
            .Width = pnlScroll.Width - (.Left * 2)
            .Height = SetTaskHeight(0)
            Set_TaskGroup_New(Task(TaskGroup_Max), Nothing)
            .ColorFillSolid = Skin.EDitor.TaskGroup
            Me.BringToFront()

            AddHandler .GestureMove, New pnl_SimplePanel.GestureMoveEventHandler(AddressOf ScrollGesture)
        End With

        Check_GroupData(TaskGroup_Max)

        'assign the appropriate index
        SysGroupData(TaskGroup_Max).GroupIndex = TaskGroup_Max
        'end off with NO tasks in this group.
        SysGroupData(TaskGroup_Max).MaxTasks = -1

        'move things around and make room for new group
        Call PositionTaskGroups(0, -1)

    End Sub

    Private Sub AddTaskGroup_Edit(ByVal GroupRow As Integer, ByVal tasktype As EnumTaskType)

        If Not ActiveEditGroup = -1 Then
            'de-select active task group
            Do_TaskGroupSelected(ActiveEditGroup, False)
        End If

        If GroupRow = -1 Then
            Edit_TaskGroups(WFlowEditType.AddGroup, GroupRow, tasktype, True)
        Else
            Edit_TaskGroups(WFlowEditType.InsertGroup, GroupRow, tasktype, True)
        End If

        'signify change in edit state
        Edit_Mode = EditMode.TaskGroupEdit

        'reveal group controls to user.
        Call ShowtaskGroupdata()


    End Sub

    Private Sub Edit_TaskGroups(ByVal EditType As WFlowEditType, ByVal GroupIndex As Integer, Optional ByVal tasktype As EnumTaskType = Nothing, Optional ByVal withReset As Boolean = True)
        Dim i As Integer

        If EditType = WFlowEditType.InsertGroup Or EditType = WFlowEditType.AddGroup Then AddTaskGroup()

        If EditType = WFlowEditType.AddGroup Then
            ActiveEditGroup = TaskGroup_Max
            Task(ActiveEditGroup).ColorFillSolid = Skin.Editor.ListEditor.SelectedTaskGroup
            Dim _ReCalc As Boolean = False
        ElseIf EditType = WFlowEditType.InsertGroup Then
            ActiveEditGroup = GroupIndex
            Task(ActiveEditGroup).ColorFillSolid = Skin.Editor.ListEditor.SelectedTaskGroup

            'insert group into the workflow
            EditWorkFlow.TaskGroups.Insert(ActiveEditGroup, New wfTaskGroup)

            Dim StartGroupMove As Integer
            Dim EndGroupMove As Integer

            StartGroupMove = TaskGroup_Max
            EndGroupMove = ActiveEditGroup + 1


            ' The groups are shifted down one slot working from the end back, so each group is
            ' copied before its own slot is overwritten. With groups 0..2 and an insert at 1,
            ' TaskGroup_Max is already 3, so group 2 moves to 3, then 1 moves to 2, and slot 1 is
            ' left for the new group.
            For i = StartGroupMove To EndGroupMove Step -1

                Dim _ReCalc As Boolean = False

                ' Only the last move deletes its source buttons. That clears the slot at the
                ' insert position for the empty group. Earlier sources are overwritten by the next
                ' move anyway.
                If i = ActiveEditGroup + 1 Then _ReCalc = True Else _ReCalc = False

                Do_MoveTaskGroups(i - 1, i, _ReCalc)

                EditWorkFlow.TaskGroups(i).GroupNo = i

                UpdateGroupNo(i)

            Next i

            EditWorkFlow.TaskGroups(ActiveEditGroup).GroupNo = ActiveEditGroup

        ElseIf EditType = WFlowEditType.DeleteGroup Then

            'new for selected button handling when user clicks "remove group" button
            HighlightTaskGroup(GroupIndex, SelectType.UnSelected, True)


            ' Only remove the workflow group when the index is inside the list.
            If EditWorkFlow.TaskGroups.Count > GroupIndex Then EditWorkFlow.TaskGroups.RemoveAt(GroupIndex)

            If TaskGroup_Max > 0 Then
                ' Nothing here converts to False, so no source buttons are killed during the
                ' shift.
                Dim FirstGroup As Boolean = Nothing

                ' Each later group is moved up one slot without deleting its source buttons. With
                ' groups 0..3 and slot 1 deleted, 2 moves to 1 and 3 moves to 2, and slot 3 is
                ' destroyed afterwards by DeleteTaskButGroup.
                For i = GroupIndex To TaskGroup_Max - 1

                    Do_MoveTaskGroups(i + 1, i, FirstGroup)

                    EditWorkFlow.TaskGroups(i).GroupNo = i

                    UpdateGroupNo(i)

                Next i

            End If

            'destroy old group
            DeleteTaskButGroup(TaskGroup_Max, -1)

            Task(TaskGroup_Max).Visible = False
            Task(TaskGroup_Max) = Nothing
            SysGroupData(TaskGroup_Max) = Nothing

            SysGroupData.RemoveAt(TaskGroup_Max)

            TaskGroup_Max -= 1

            'fit task, placement, array actuall length size
            ReDim Preserve Task(TaskGroup_Max)

            If TaskGroup_Max > -1 Then
                Call MoveTaskGroupintoView(GroupIndex - 1, WFlowEditType.DeleteGroup)
            End If

            'set data to invalid if withReset = True (default).
            If withReset Then
                ActiveEditGroup = -1
                Prev_ActiveEditGroup = -1
            End If

        End If 'if insert or add

        If EditType = WFlowEditType.InsertGroup Or EditType = WFlowEditType.AddGroup Then
            'set new taskgroups height to 
            'first - for tasktype which have preset no of tasks (we set this from the button click AddGroupBut_click).

            'second - for those without preset tasks.
            'this will be expanded as tasks are added.
            'redim and add group data for group just created

            Task(ActiveEditGroup).Height = SetTaskHeight(0)

            'place new task group in view so it's taskbuttons are fully visible.
            Call MoveTaskGroupintoView(ActiveEditGroup, WFlowEditType.AddGroup)

            With SysGroupData(ActiveEditGroup)
                .GroupIndex = ActiveEditGroup
                .MaxTasks = -1
            End With

            ' For an insert this is the last slot, which now holds the group shifted off the end.
            Task(TaskGroup_Max).Visible = True

        End If 'if insert or add

        On Error GoTo 0

        'Reposition task groups
        'add one row for every taskgroup in AllTasks().
        If TaskGroup_Max > -1 Then
            ' Panels are stacked top to bottom. The first is at sn(2), and each later Top is the
            ' previous Top plus Height plus InterTaskSpacing.
            For i = 0 To TaskGroup_Max
                If i = 0 Then
                    Task(i).Top = SysTools.sn(2)
                Else
                    Task(i).Top = Task(i - 1).Top + Task(i - 1).Height + InterTaskSpacing
                End If
            Next i
            'reset panel height
            pnlScroll.Height = Task(TaskGroup_Max).Top + Task(TaskGroup_Max).Height + InterTaskSpacing
        End If

        'if the bottom of the task group is beneath the bottom of the viewable panel, correct it so it's no longer hidden from view.
        'also position panel so new tasks are no longer hidden.
        If IsNothing(Task) Then
            'add an extra 4 pixels of buffer so when comming up bottom of group is not chopped off.
            If Task(TaskGroup_Max).Top + Task(TaskGroup_Max).Height + 4 > Math.Abs(pnlScroll.Top) + pnlScrollHolder.Height Then
                SysTools.DoGestureStop_V(pnlScroll, (Task(TaskGroup_Max).Top + Task(TaskGroup_Max).Height + 4) - pnlScrollHolder.Height)
            End If
        End If

        'set up/down arrow visible or not visible
        If pnlScroll.Height > pnlScrollHolder.Height Then
            DwnArrow.Enabled = True
        Else
            DwnArrow.Enabled = False
        End If

    End Sub

#End Region

#Region "Show TaskGroup Data"

    Private Sub ShowtaskGroupdata()

    End Sub

#End Region

#Region "Move Task Groups"

    Private Sub Do_MoveTaskGroups(ByVal fromGroupNo As Integer, ByVal toGroupNo As Integer, ByVal KillFrom As Boolean)

        Dim fromGroupMaxTasks As Integer = SysGroupData(fromGroupNo).MaxTasks
        Dim fromGroupTaskType As EnumTaskType = SysGroupData(fromGroupNo).TaskGroupType
        Dim toGroupMaxTasks As Integer = SysGroupData(toGroupNo).MaxTasks

        ' Surplus task buttons on the target beyond the source's task count are deleted, highest
        ' index first. A target with MaxTasks 4 and a source with MaxTasks 2 loses indices 4 and
        ' 3.
        If toGroupMaxTasks > fromGroupMaxTasks Then
            For i = toGroupMaxTasks To fromGroupMaxTasks + 1 Step -1
                DeleteTaskButGroup(toGroupNo, i)
            Next
        End If
        Task(toGroupNo).Visible = False
        Task(fromGroupNo).Visible = False


        For i = 0 To fromGroupMaxTasks
            MoveSelBut(i, i, fromGroupNo, toGroupNo, fromGroupTaskType, KillFrom)
            ' The order matters: MoveInputBut positions its button from the task button this call
            ' has just placed.
            MoveTaskBut(i, i, fromGroupNo, toGroupNo, fromGroupTaskType, KillFrom)

            MoveInputBut(i, i, fromGroupNo, toGroupNo, fromGroupTaskType, KillFrom)
            MoveAuxBut(i, i, fromGroupNo, toGroupNo, fromGroupTaskType, KillFrom)
            MoveOutputBut(i, i, fromGroupNo, toGroupNo, fromGroupTaskType, KillFrom)

            Task(toGroupNo).Height = SetTaskHeight(i + 1)
        Next
        ' GroupIndex is set again after Clone so the target keeps its own position rather than the
        ' source's.
        SysGroupData(toGroupNo).Clone(SysGroupData(fromGroupNo))
        SysGroupData(toGroupNo).GroupIndex = toGroupNo


        If KillFrom Then
            DeleteTaskButGroup(fromGroupNo, -1)
        End If

        Task(toGroupNo).Refresh()
        Task(toGroupNo).Visible = True

        Task(fromGroupNo).Refresh()
        Task(fromGroupNo).Visible = True


        CreateGroupData(toGroupNo)

        ' MaxTasks is the highest task index, so the height is for MaxTasks + 1 tasks. MaxTasks -1
        ' gives SetTaskHeight(0).
        Task(toGroupNo).Height = SetTaskHeight(SysGroupData(toGroupNo).MaxTasks + 1)

        SetSelButtonShape(toGroupNo, -1)
        ' Any move changes group positions, so the workflow is marked for revalidation.
        NeedToValidate = True

    End Sub

#End Region

#Region " Create Objects "

    Private Function TaskGroupButton_CanBeRemoved(ByVal obj As List(Of List(Of but_ListButton)), ByVal gIndex As Integer, ByVal tIndex As Integer) As Boolean
        TaskGroupButton_CanBeRemoved = False

        'check parameters
        If gIndex < obj.Count AndAlso Not IsNothing(obj.ElementAt(gIndex)) Then
            If tIndex < obj(gIndex).Count Then TaskGroupButton_CanBeRemoved = True

        End If
    End Function

    Private Function TaskGroupButton_CanBeRemoved(ByVal obj As List(Of List(Of but_TaskButton)), ByVal gIndex As Integer, ByVal tIndex As Integer) As Boolean
        TaskGroupButton_CanBeRemoved = False

        'check parameters
        If gIndex < obj.Count AndAlso Not IsNothing(obj.ElementAt(gIndex)) Then
            If tIndex < obj(gIndex).Count Then TaskGroupButton_CanBeRemoved = True

        End If
    End Function

    Private Function ButtonExists(ByVal obj As List(Of List(Of but_ListButton)), ByVal gIndex As Integer, ByVal tIndex As Integer) As Boolean
        ButtonExists = False

        'check parameters
        If gIndex < obj.Count AndAlso Not IsNothing(obj.ElementAt(gIndex)) Then
            ' Unlike TaskGroupButton_CanBeRemoved, this also requires the slot to hold a button.
            If tIndex < obj(gIndex).Count AndAlso Not IsNothing(obj(gIndex).ElementAt(tIndex)) Then ButtonExists = True

        End If
    End Function

    Private Function ButtonUsed(ByVal obj As List(Of List(Of but_ListButton)), ByVal gIndex As Integer, ByVal tIndex As Integer) As Boolean
        ButtonUsed = False

        If ButtonExists(obj, gIndex, tIndex) Then

            ButtonUsed = True
        End If
    End Function

    Private Sub Init_ListButton(ByVal obj As List(Of List(Of but_ListButton)), ByVal gIndex As Integer, ByVal tIndex As Integer)
        ' List.Insert throws when the index is past Count, so gIndex and tIndex may be at most one
        ' past the last entry. Afterwards the slot exists and holds Nothing, and any button
        ' already in it is hidden and dropped.
        If gIndex > obj.Count - 1 Then
            obj.Insert(gIndex, New List(Of but_ListButton))
            obj(gIndex).Insert(tIndex, Nothing)
        Else
            If tIndex > obj(gIndex).Count - 1 Then obj(gIndex).Insert(tIndex, Nothing) : Exit Sub

            If Not IsNothing(obj(gIndex)(tIndex)) Then
                obj(gIndex)(tIndex).Visible = False
                obj(gIndex)(tIndex).Dispose()
                obj(gIndex)(tIndex) = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a group or a task had to be created. Indices have the same
    ''' one-past-the-end limit as List.Insert.
    ''' </summary>
    Private Function CreateTask(ByVal gIndex As Integer, ByVal tIndex As Integer) As Boolean

        If gIndex > EditWorkFlow.TaskGroups.Count - 1 Then
            CreateTask = False
            EditWorkFlow.TaskGroups.Insert(gIndex, New wfTaskGroup)
            CreateTask = True

        ElseIf IsNothing(EditWorkFlow.TaskGroups.ElementAt(gIndex)) Then
            CreateTask = False
            EditWorkFlow.TaskGroups(gIndex) = New wfTaskGroup
            CreateTask = True

        End If

        If tIndex > EditWorkFlow.TaskGroups(gIndex).Tasks.Count - 1 Then
            CreateTask = False
            EditWorkFlow.TaskGroups(gIndex).Tasks.Insert(tIndex, New wfTaskBase)
            CreateTask = True

        ElseIf IsNothing(EditWorkFlow.TaskGroups(gIndex).Tasks.ElementAt(tIndex)) Then
            CreateTask = False
            EditWorkFlow.TaskGroups(gIndex).Tasks(tIndex) = New wfTaskBase
            CreateTask = True
        End If
    End Function

    Private Sub CreateGroupData(ByVal gIndex As Integer)
        ' An entry is added only when the index is past the end or the slot holds Nothing.
        If gIndex > SysGroupData.Count - 1 OrElse IsNothing(SysGroupData.ElementAt(gIndex)) Then
            Dim created As Boolean = False
            SysGroupData.Insert(gIndex, New Group_Data)
            created = True
        End If
    End Sub

    Private Function CreateTaskButton(ByVal obj As List(Of List(Of but_TaskButton)), ByVal gIndex As Integer, ByVal tIndex As Integer) As Boolean
        If gIndex > obj.Count - 1 OrElse IsNothing(obj.ElementAt(gIndex)) Then
            CreateTaskButton = False
            obj.Insert(gIndex, New List(Of but_TaskButton))
            CreateTaskButton = True
        End If

        If tIndex > obj(gIndex).Count - 1 OrElse IsNothing(obj(gIndex).ElementAt(tIndex)) Then
            CreateTaskButton = False
            obj(gIndex).Insert(tIndex, New but_TaskButton)
            CreateTaskButton = True
        End If
    End Function

#End Region


#Region "Move Objects"

    Private Sub MoveSelBut(ByVal fromTaskNo As Integer, ByVal toTaskNo As Integer, ByVal fromGroupNo As Integer, ByVal toGroupNo As Integer, ByVal tasktype As EnumTaskType, ByVal KillFrom As Boolean)
        'init target buttons
        Init_ListButton(SelBut, toGroupNo, toTaskNo)
        ' A fresh button is always created here, so its handlers are attached exactly once.
        SelBut(toGroupNo)(toTaskNo) = New but_ListButton

        'place and set size/position buttons
        Task(toGroupNo).Controls.Add(SelBut(toGroupNo)(toTaskNo))

        With SelBut(toGroupNo)(toTaskNo)
            .Parent = Task(toGroupNo)
            Set_SelButton_New(SelBut(toGroupNo)(toTaskNo))
            .Left = SelBut(fromGroupNo)(toTaskNo).Left
            .Top = SelBut(fromGroupNo)(toTaskNo).Top
            .Height = SelBut(fromGroupNo)(toTaskNo).Height
            .Width = SelBut(fromGroupNo)(toTaskNo).Width
            .TextAlign = SelBut(fromGroupNo)(toTaskNo).TextAlign
            .Margin = SelBut(fromGroupNo)(toTaskNo).Margin
            .ForeColor = SelBut(fromGroupNo)(toTaskNo).ForeColor
            .Font = SelBut(fromGroupNo)(toTaskNo).Font
            .Visible = True
            .isSelBut = True
            .AuthTask = EnumPermission.None

            AddHandler .ButCLick, New but_ListButton.ButCLickEventHandler(AddressOf ButSel_click)
            AddHandler .GestureMove, New but_ListButton.GestureMoveEventHandler(AddressOf ScrollGesture)

        End With

        'place text on buttons
        With SelBut(toGroupNo)(toTaskNo)
            ' The Tag is rebuilt for the new position rather than copied from the source.
            .Tag = Editor.SetGroupData(toGroupNo, toTaskNo, EnumGroupType.SelButton)
            If Not IsNothing(SelBut(fromGroupNo)(fromTaskNo).TagEx) Then
                .TagEx = SelBut(fromGroupNo)(fromTaskNo).TagEx
            End If
            .Name = SelBut(fromGroupNo)(fromTaskNo).Name
            .Corners = CloneCorners(SelBut(fromGroupNo)(fromTaskNo).Corners)
            .Height = SelBut(fromGroupNo)(fromTaskNo).Height

            If tasktype = EnumTaskType.PipetteTransfer Then
                ' Str adds a leading space for positive numbers, so group index 1 shows as " 2".
                ' Pipette transfers add the task letter.
                .Text = GetFormattedSelectionButtonText(Str(toGroupNo + 1) & Helpers.GetSequentialTaskLetter(toTaskNo))
            Else
                .Text = Str(toGroupNo + 1)
            End If

            .Top = SelBut(fromGroupNo)(toTaskNo).Top
        End With

        If KillFrom Then
            SelBut(fromGroupNo)(fromTaskNo).Visible = False
            SelBut(fromGroupNo)(fromTaskNo) = Nothing
        End If

    End Sub

    Private Sub MoveTaskBut(ByVal fromTaskNo As Integer, ByVal toTaskNo As Integer, ByVal fromGroupNo As Integer, ByVal toGroupNo As Integer, ByVal tasktype As EnumTaskType, ByVal KillFrom As Boolean)
        ' True only when a new button was created, so the click and gesture handlers are attached
        ' once and a reused button does not get duplicate handlers.
        Dim NewButton As Boolean = CreateTaskButton(TaskBut, toGroupNo, toTaskNo)

        Task(toGroupNo).Controls.Add(TaskBut(toGroupNo)(toTaskNo))
        'set properties of first taskbutton

        With TaskBut(toGroupNo)(toTaskNo)
            .Parent = Task(toGroupNo)
            Set_TaskButton_New(TaskBut(toGroupNo)(toTaskNo))
            .Enabled = True
            If NewButton Then
                AddHandler .ButCLick, New but_TaskButton.ButCLickEventHandler(AddressOf ButTask_click)
                AddHandler .GestureMove, New but_TaskButton.GestureMoveEventHandler(AddressOf ScrollGesture)
            End If

        End With

        'assign properties to first taskbutton
        With TaskBut(toGroupNo)(toTaskNo)
            .Top = TaskBut(fromGroupNo)(fromTaskNo).Top
            .Visible = True
            .Text = TaskBut(fromGroupNo)(fromTaskNo).Text
            .Name = TaskBut(fromGroupNo)(fromTaskNo).Name
            .Tag = Editor.SetGroupData(toGroupNo, fromTaskNo, EnumGroupType.TaskButton)
            .AuxText = TaskBut(fromGroupNo)(fromTaskNo).AuxText
            .Aux2Text = TaskBut(fromGroupNo)(fromTaskNo).Aux2Text

            'set highlight off
            Skin.Editor.HighLightTaskButton(TaskBut(toGroupNo)(toTaskNo), False)
        End With

        If KillFrom Then
            TaskBut(fromGroupNo)(fromTaskNo).Visible = False
            TaskBut(fromGroupNo)(fromTaskNo) = Nothing
        End If


    End Sub

    Private Sub MoveInputBut(ByVal fromTaskNo As Integer, ByVal toTaskNo As Integer, ByVal fromGroupNo As Integer, ByVal toGroupNo As Integer, ByVal tasktype As EnumTaskType, ByVal KillFrom As Boolean)
        ' Three cases. If the source has an input button, it is copied, and a target button is
        ' created if missing. If only the target has one, it is removed so no stale input stays.
        ' If neither has one, an empty slot is reserved.
        If ButtonUsed(InputBut, fromGroupNo, fromTaskNo) Then

            'init target buttons
            If Not ButtonUsed(InputBut, toGroupNo, toTaskNo) Then
                Init_ListButton(InputBut, toGroupNo, toTaskNo)
                InputBut(toGroupNo)(toTaskNo) = New but_ListButton

                'set properties
                With InputBut(toGroupNo)(toTaskNo)
                    .Parent = Task(toGroupNo)
                    Set_WFButton_New(InputBut(toGroupNo)(toTaskNo), EnumGroupType.Input, False)
                    AddHandler .ButCLick, New but_ListButton.ButCLickEventHandler(AddressOf butGroup_Click)
                    AddHandler .GestureMove, New but_ListButton.GestureMoveEventHandler(AddressOf ScrollGesture)

                End With

            End If

            'set properties
            With InputBut(toGroupNo)(toTaskNo)
                ' Top is read from the target group's task button, so MoveTaskBut must run before
                ' MoveInputBut for the same index.
                .Top = TaskBut(toGroupNo)(fromTaskNo).Top


                'set up  input button text, aux  text, color, and apply Tag. 
                .Text = InputBut(fromGroupNo)(fromTaskNo).Text
                .AuxText = InputBut(fromGroupNo)(fromTaskNo).AuxText
                .AuxSpacePercent = InputBut(fromGroupNo)(fromTaskNo).AuxSpacePercent
                .HL_LineColor = InputBut(fromGroupNo)(fromTaskNo).HL_LineColor
                UpdateGroupColor(InputBut(toGroupNo)(fromTaskNo), .HL_LineColor, False)
                .Tag = Editor.SetGroupData(toGroupNo, fromTaskNo, EnumGroupType.Input)

                'transfer  particle data
                .Particle(0) = InputBut(fromGroupNo)(fromTaskNo).Particle(0)
                .Name = InputBut(fromGroupNo)(fromTaskNo).Name
                .Font = InputBut(fromGroupNo)(fromTaskNo).Font
                .AuxFont = InputBut(fromGroupNo)(fromTaskNo).AuxFont

                'Turn off background highlight.
                Skin.Editor.HighLightTaskButton(InputBut(toGroupNo)(toTaskNo), False)


            End With

            If KillFrom Then
                InputBut(fromGroupNo)(fromTaskNo).Visible = False
                InputBut(fromGroupNo)(fromTaskNo) = Nothing
            End If

        ElseIf ButtonUsed(InputBut, toGroupNo, toTaskNo) Then
            InputBut(toGroupNo)(toTaskNo).Visible = False
            InputBut(toGroupNo)(toTaskNo) = Nothing
        Else
            Init_ListButton(InputBut, toGroupNo, toTaskNo)
        End If
    End Sub


#End Region

End Class
