#Region " Imports "

Imports System.Threading
Imports System.Threading.Thread
Imports System.IO
Imports System.Runtime.InteropServices
Imports daltaRa.Common
Imports daltaRa.Workflow
Imports daltaRa.Sampler
Imports daltaRa.Database
Imports daltaRa.Presentation
Imports daltaRa.Presentation.Views
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.BusinessLayer
Imports daltaRa.ApplicationLayer

Imports daltaRa.Commands
Imports daltaRa.Tasks.Baseline
Imports daltaRa.Tasks.Shake
Imports daltaRa.Tasks.DeckCalibration
Imports daltaRa.Tasks.AutoCalibration
Imports daltaRa.Tasks.MultiDose

#End Region

Partial Class Editor_Workflow
    Inherits Form
    Implements Interfaces_VB.iFormDisplay_New

#Region " Properties and Fields "

#End Region ' Properties and Fields

#Region " File, Save, Close stuff "

    Private Function SaveWorkflow(Optional ByVal saveType As eSaveType = eSaveType.Safe) As Boolean
        ' ChangeTubes returns here with success before any field, name or rack list is touched.
        If saveType = eSaveType.ChangeTubes Then
            Return True
        End If

        Dim wfRack As Sampler.wfRack
        ' Validation flags, description and user are refreshed on every save type except
        ' ChangeTubes, before any name is chosen.
        With EditWorkFlow
            .HasErrors = Validation.Errorsfound
            .HasWarnings = Validation.Warningsfound
            .Description = m_description
            .CreatedBy = ActiveSession.User.Username
        End With

        If saveType = eSaveType.SaveAs Then

            Selector_Workflow.LoadForm(Me, ListDisplay.SaveFile, EditWorkFlow)

            Header_new.Hide()
            Selector_Workflow.ShowDialog()
            Header_new.Show()

            If String.IsNullOrEmpty(Msg.dialogMessage) Then
                Return False
            End If

            ' A '|' in the returned text separates the new name from the new description. Without
            ' it, the description set above is kept.
            If Msg.dialogMessage.Contains("|") Then
                EditWorkFlow.Name = SysTools.GetSplit(0, Msg.dialogMessage, "|", False)
                EditWorkFlow.Description = SysTools.GetSplit(1, Msg.dialogMessage, "|", False)
            Else
                EditWorkFlow.Name = Msg.dialogMessage
            End If

            ' Trimming after the split keeps spaces around the '|' out of the stored name and out
            ' of both copies made next.
            EditWorkFlow.Name = EditWorkFlow.Name.Trim
            m_workflowName = EditWorkFlow.Name
            gActiveWorkFlowName = EditWorkFlow.Name
            SetHeaderText(EditWorkFlow.Name)
            ' In Visual Basic a Nothing string also equals String.Empty, so a workflow with no
            ' status becomes a draft.
            If EditWorkFlow.Status = String.Empty Then
                EditWorkFlow.Status = "Draft"
            End If

        ElseIf saveType = eSaveType.QuickSave Then
            ' An unnamed workflow gets a fixed name. Only the copies are trimmed here, not
            ' EditWorkFlow.Name itself.
            If String.IsNullOrEmpty(EditWorkFlow.Name) Then
                EditWorkFlow.Name = "VVWF-80164A98788C"
            End If
            m_workflowName = EditWorkFlow.Name.Trim
            gActiveWorkFlowName = EditWorkFlow.Name.Trim

        End If

        ReSetDeckGroupUsed()

        With EditWorkFlow
            .WFRacks_List.Clear()
        End With

        For rackindex As Integer = 0 To EditWorkFlow.WFRacks_List.Count - 1
            EditWorkFlow.WFRacks_List(rackindex) = Nothing
        Next

        Dim doSave As Boolean
        ' With no deck racks the workflow is saved with an empty rack list and no needle or bin
        ' rack.
        If Not IsNothing(DeckData.gWFRacks) AndAlso DeckData.gWFRacks.Count > 0 Then
            ' Deck positions 0 to 22 are scanned. gWFRacks is indexed directly for every position
            ' RackExists accepts, so it must cover those indexes.
            For rackindex As Integer = 0 To 22
                If DeckDisplay.RackExists(rackindex, Nothing) Then

                    doSave = If(saveType = eSaveType.ChangeTubes, True, DeckData.gWFRacks.Item(rackindex).IsUsedByWorkflow)

                    If doSave Then
                        wfRack = New Sampler.wfRack

                        With wfRack
                            .Index = rackindex
                            .Position = DeckData.gWFRacks(rackindex).Position
                            .ClassID = DeckData.gWFRacks(rackindex).ClassID
                            .MaxTubeVolume = DeckData.gWFRacks(rackindex).MaxTubeVolume
                            '2015.12.08 ST-466 Use CB based heights.
                            .DefaultObjHeight = DeckData.gWFRacks(rackindex).DefaultObjectHeight
                            ' A zero or negative rack height falls back to the rack class default;
                            ' the needle and bin racks below do the same.
                            If .DefaultObjHeight <= 0 Then
                                .DefaultObjHeight = DeckData.gWFRacks(rackindex).RackClass.DefaultObjectHeight
                            End If
                            .InstalledSubTool = DeckData.gWFRacks(rackindex).InstalledSubTool
                            .IsUsed = doSave
                            EditWorkFlow.WFRacks_List.Add(wfRack)
                        End With
                    End If
                End If
            Next

            ' At most one needle station rack and one disposal bin rack are added, however many
            ' tasks need them. Each flag stops further lookups once its rack is found.
            Dim NeedleRackRequired As Boolean = False

            Dim DisposalRequired As Boolean = False

            ' Does Workflow use needles? - If so accumulate racks in EditWorkFlow.WFRacks_List
            For Each grp As wfTaskGroup In EditWorkFlow.TaskGroups
                For Each tk As Tasks.Common.wfTaskBase In grp.Tasks
                    ' Only LTUBE tool tasks are checked, so a task of another tool type never adds
                    ' a needle station or a bin, whatever its name.
                    If tk.ToolType = ToolData.EnumToolType.LTUBE Then

                        If Not NeedleRackRequired Then
                            Dim ndlIndx As Integer = NeedleRequired(tk)
                            If ndlIndx > -1 Then
                                NeedleRackRequired = True
                                wfRack = New Sampler.wfRack
                                With wfRack
                                    .Index = ndlIndx
                                    .Position = DeckData.gWFRacks.Item(ndlIndx).Position
                                    .ClassID = DeckData.gWFRacks.Item(ndlIndx).ClassID
                                    ' Needle station and bin racks hold no tubes, so their volume
                                    ' is 0.
                                    .MaxTubeVolume = 0
                                    '2015.12.08 ST-466 Use CB based heights.
                                    .DefaultObjHeight = DeckData.gWFRacks(ndlIndx).DefaultObjectHeight
                                    If .DefaultObjHeight <= 0 Then
                                        .DefaultObjHeight = DeckData.gWFRacks(ndlIndx).RackClass.DefaultObjectHeight
                                    End If
                                    .IsUsed = True
                                    EditWorkFlow.WFRacks_List.Add(wfRack)
                                End With
                            End If
                        End If

                        If Not DisposalRequired Then
                            Dim wsterackindex As Integer = DisposalBinRequired(tk)
                            If wsterackindex > -1 Then
                                DisposalRequired = True
                                wfRack = New Sampler.wfRack
                                With wfRack
                                    .Index = wsterackindex
                                    .Position = DeckData.gWFRacks.Item(wsterackindex).Position
                                    .ClassID = DeckData.gWFRacks.Item(wsterackindex).ClassID
                                    .MaxTubeVolume = 0
                                    '2015.12.08 ST-466 Use CB based heights.
                                    .DefaultObjHeight = DeckData.gWFRacks(wsterackindex).DefaultObjectHeight
                                    If .DefaultObjHeight <= 0 Then
                                        .DefaultObjHeight = DeckData.gWFRacks(wsterackindex).RackClass.DefaultObjectHeight
                                    End If
                                    .IsUsed = True
                                    EditWorkFlow.WFRacks_List.Add(wfRack)
                                End With
                            End If
                        End If

                    End If
                Next
            Next
        End If

        If saveType = eSaveType.CreateRunFile Then
            Try
                m_viewController.SaveWorkflowRunFile(EditWorkFlow)
            Catch ex As Exception
                DebugHelper.WriteDebugError(ex.Message)
            End Try
        ElseIf saveType = eSaveType.ChangeTubes Then
            Try
                m_viewController.SaveRecoveryWorkflow(EditWorkFlow)
            Catch ex As Exception
                DebugHelper.WriteDebugError(ex.Message)
            End Try
        ElseIf saveType = eSaveType.SaveAs Then
            Try
                Try
                    ' Service Tool does not store into machine.config phase 0
                    m_viewController.Save(EditWorkFlow, False)
                    m_viewController.DeleteRecoveryWorkflow()
                    DebugHelper.WriteDebug(String.Format("Workflow: '{0}' saved", EditWorkFlow.Name))
                    FileList.Force_WF_FileReLoad = True
                    SetToolDataBase()
                Catch ex As Exception
                    DebugHelper.WriteDebug(ex.Message)
                    Return False
                End Try
            Finally
            End Try
        End If

        ' Once a name is set, True is returned even when the run file or recovery write failed,
        ' since those errors are only logged. QuickSave writes nothing in this method; it
        ' only updates the name and the rack list in memory.
        Return True
    End Function

    Private Function NeedleRequired(task As Tasks.Common.wfTaskBase) As Integer

        Dim NeedleFound As Boolean = False
        ' IsType receives both types as one comma-separated list; a match in any of the six deck
        ' groups below requires the needle station.
        Dim TubeType As String = String.Format("{0},{1}", "TUBE", "LTUBE")

        If Not IsNothing(task.InputDeckGroup) Then
            If task.InputDeckGroup.IsType(TubeType, -1, True) Then
                NeedleFound = True
            End If
        End If

        If Not IsNothing(task.AuxDeckGroup) Then
            If task.AuxDeckGroup.IsType(TubeType, -1, True) Then
                NeedleFound = True
            End If
        End If

        If Not IsNothing(task.OutputDeckGroup) Then
            If task.OutputDeckGroup.IsType(TubeType, -1, True) Then
                NeedleFound = True
            End If
        End If

        If Not IsNothing(task.GetTaskDeckGroup(EnumVarName.PlateTubes)) Then
            If task.GetTaskDeckGroup(EnumVarName.PlateTubes).IsType(TubeType, -1, True) Then
                NeedleFound = True
            End If
        End If

        If Not IsNothing(task.GetTaskDeckGroup(EnumVarName.RepLoad1)) Then
            If task.GetTaskDeckGroup(EnumVarName.RepLoad1).IsType(TubeType, -1, True) Then
                NeedleFound = True
            End If
        End If

        If Not IsNothing(task.GetTaskDeckGroup(EnumVarName.RepLoad2)) Then
            If task.GetTaskDeckGroup(EnumVarName.RepLoad2).IsType(TubeType, -1, True) Then
                NeedleFound = True
            End If
        End If

        Dim NeedlestationRackIndex As Integer = -1

        If NeedleFound Then
            ' The accessory entry is read as text with the rack index after the first ':'. An
            ' entry without ':' or with a non-numeric part there throws. -1 is returned when no
            ' deck group is a tube type or no station is installed.
            Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION")
            If Rack_Info.AccNeedleStation <> String.Empty Then
                NeedlestationRackIndex = Convert.ToInt16(Rack_Info.AccNeedleStation.Split(":")(1))
            End If
        End If

        Return NeedlestationRackIndex

    End Function
    Private Function DisposalBinRequired(task As Tasks.Common.wfTaskBase) As Integer

        Dim DisposalFound As Boolean = False
        Dim NeedleSPEFound As Boolean = False

        ' Exact, case-sensitive name matches; any other task name gets no disposal bin.
        If task.BaseName = "Filter Samples" Then
            DisposalFound = True
        End If

        If task.BaseName = "spSPE Load" Then
            DisposalFound = True
            NeedleSPEFound = True
        End If

        Dim DisposalBinRackIndex As Integer = -1

        If DisposalFound Then
            ' This reuses Rack_Info.AccNeedleStation, so after a save the field holds whichever
            ' lookup ran last, the needle station or the bin.
            Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType("BIN")
            If Rack_Info.AccNeedleStation <> String.Empty Then
                DisposalBinRackIndex = Convert.ToInt16(Rack_Info.AccNeedleStation.Split(":")(1))
            End If
        End If

        Return DisposalBinRackIndex

    End Function

#End Region ' File, Save, Close stuff

#Region " Bottom Menu buttons "

    ''' <summary> 
    ''' handles Bottom Menu button click for inserting, editing, moving or deleting task groups
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ButBottomMenu_Click(sender As but_SimpleButton, e As EventArgs)

        ' Tag is compared with the BottomMenu names, so every menu button's Tag must produce one
        ' of them; a Tag of Nothing throws here.
        Select Case sender.Tag.ToString
            Case BottomMenu.AddGroup.ToString
                Audit_Type = WFlowEditType.AddGroup
                Do_AddTaskGroup()
                EnableHeader(False)

            Case BottomMenu.InsertGroup.ToString
                sender.HLState = False
                Audit_Type = WFlowEditType.InsertGroup
                Do_InsertTaskGroup()

            Case BottomMenu.DeleteGroup.ToString
                sender.HLState = False
                Audit_Type = WFlowEditType.DeleteGroup
                Do_DeleteTaskGroup()

            Case BottomMenu.DuplicateGroup.ToString
                sender.HLState = False
                Audit_Type = WFlowEditType.DuplicateGroup
                DuplicateTaskGroup(ActiveEditGroup)

            Case BottomMenu.EditGroup.ToString
                sender.HLState = False
                Audit_Type = WFlowEditType.EditGroup
                Do_EditTaskGroup()
            Case BottomMenu.MoveUp.ToString
                Audit_Type = WFlowEditType.MoveUp
                Do_MoveUpTaskGroup()
            Case BottomMenu.MoveDown.ToString
                Audit_Type = WFlowEditType.MoveDown
                Do_MoveDownTaskGroup()
        End Select

    End Sub

#End Region ' bottom menu stuff

#Region " Create / edit Task group "

    ''' <summary> 
    ''' Adds a new task group and opens it for editing
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Do_AddTaskGroup()
        If Not CanAddTaskToWorkflow(1) Then Exit Sub

        DisableForm(DisableType.NotBottomMenu)

        ' A group already open is applied and unhighlighted first, since the new group replaces it
        ' as ActiveEditGroup.
        If Edit_Mode = EditMode.TaskGroupEdit Then
            ' turn off the highlight for the current group
            Do_ApplyChanges(False)
            HighlightTaskGroup(Prev_ActiveEditGroup, SelectType.UnSelected, True)
        End If

        Show_TaskList()
        AddTaskGroup_Edit(-1, EnumTaskType.tbSolvent)
        LockTasks(ActiveEditGroup)
        Edit_Mode = EditMode.TaskGroupEdit
        Prev_ActiveEditGroup = ActiveEditGroup
        UpdateTaskGroupFuncMenu()
        UpdateListFuncButs()
        ShowtaskGroupdata()
    End Sub

    Private Sub Do_InsertTaskGroup()
        If Not CanAddTaskToWorkflow(1) Then Exit Sub

        DisableForm(DisableType.NotBottomMenu)
        CreateTaskList(ActiveEditGroup)
        ' Inserted at the highlighted group's index, so the new group lands above it.
        AddTaskGroup_Edit(ActiveEditGroup, EnumTaskType.tbSolvent)
        Show_TaskList()
        LockTasks(ActiveEditGroup)
        UpdateListFuncButs()
        Edit_Mode = EditMode.TaskGroupEdit
        UpdateTaskGroupFuncMenu()
        UpdateListFuncButs()
        ShowtaskGroupdata()
    End Sub

    Private Sub Do_DeleteTaskGroup()
        Dim TaskGroup As Integer = ActiveEditGroup

        WriteAudit(-1, -1, "")
        Edit_TaskGroups(WFlowEditType.DeleteGroup, ActiveEditGroup, Nothing, True)
        editTaskList.Clear()
        SaveWorkflow(eSaveType.ChangeTubes)
        needToSave = True
        ValidateMe(-1, -1, True, Nothing, False, False)

        ' After a delete no group is open and all groups are unlocked.
        Edit_Mode = EditMode.None
        DisableForm(DisableType.None)
        LockTasks(-1)
        UpdatePageMenu()
        UpdateTaskGroupFuncMenu()
        ShowtaskGroupdata()
    End Sub

    Private Sub Do_EditTaskGroup()
        DisableForm(DisableType.NotBottomMenu)
        LockTasks(ActiveEditGroup)
        CreateTaskList(ActiveEditGroup)
        EditWFTask(ActiveEditGroup)  'highlights all of the tasks
        UpdatePageMenu()
        ' MaxTasks is the last task index, not a count; 0 means the group has one task.
        If SysGroupData(ActiveEditGroup).MaxTasks = 0 Then
            pnlMsg.Visible = True
        Else
            pnlMsg.Visible = False
        End If

        UpdateListFuncButs()
        Edit_Mode = EditMode.TaskGroupEdit
        UpdateTaskGroupFuncMenu()
    End Sub

    ''' <summary> selected Group has been moved UP one position</summary>
    ''' <remarks></remarks>
    Private Sub Do_MoveUpTaskGroup()
        ' ActiveEditGroup must be at least 1 here, as there is no bounds check and group 0 would
        ' swap with -1.
        Dim TaskGroup As Integer = ActiveEditGroup

        HighlightTaskGroup(TaskGroup, SelectType.UnSelected, True)
        SwapTaskGroups(TaskGroup, TaskGroup - 1)

        WriteAudit(TaskGroup, TaskGroup - 1, "")

        ' reposition task groups
        PositionTaskGroups(TaskGroup - 1, -1)
        TaskGroup -= 1
        ActiveEditGroup = TaskGroup
        HighlightTaskGroup(TaskGroup, SelectType.Selected, True)

        '  need to set the previous so we dont do a remove
        Prev_ActiveEditGroup = ActiveEditGroup
        UpdateMoveButtons()

        MoveTaskGroupintoView(ActiveEditGroup, WFlowEditType.MoveUp)
        UpdatePageMenu()
        needToSave = True
        UpdateTaskGroupFuncMenu()
        ValidateMe(-1, -1, False, Nothing, False, False)
    End Sub

    ''' <summary> selected Group has been moved DOWN one position</summary>
    ''' <remarks></remarks>
    Private Sub Do_MoveDownTaskGroup()
        ' ActiveEditGroup must be below TaskGroup_Max here, as there is no bounds check.
        Dim TaskGroup As Integer = ActiveEditGroup

        HighlightTaskGroup(TaskGroup, SelectType.UnSelected, True)
        SwapTaskGroups(TaskGroup + 1, TaskGroup)
        WriteAudit(TaskGroup, TaskGroup + 1, "")
        ' reposition task groups
        PositionTaskGroups(TaskGroup, -1)
        TaskGroup += 1
        ActiveEditGroup = TaskGroup
        HighlightTaskGroup(TaskGroup, SelectType.Selected, True)

        '  need to set the previous so we dont do a remove
        Prev_ActiveEditGroup = ActiveEditGroup
        UpdateMoveButtons()

        MoveTaskGroupintoView(ActiveEditGroup, WFlowEditType.MoveDown)
        UpdatePageMenu()
        needToSave = True
        UpdateTaskGroupFuncMenu()
        ValidateMe(-1, -1, False, Nothing, False, False)
    End Sub

    ''' <summary> makes the group unable to add tasks to group</summary>
    ''' <param name="unlockedtaskGroup"></param>
    ''' <remarks></remarks>
    Private Sub LockTasks(ByVal unlockedtaskGroup As Integer)
        Dim MaxTasks As Integer
        For TaskGroup As Integer = 0 To TaskGroup_Max

            ' -1 unlocks every group. Locked groups are also repainted with the plain group
            ' colour, while unlocked ones keep theirs.
            If TaskGroup = unlockedtaskGroup Or unlockedtaskGroup = -1 Then ' allow changes to taskGroup
                MaxTasks = SysGroupData(TaskGroup).MaxTasks
                For TaskNo As Integer = 0 To MaxTasks
                    TaskBut(TaskGroup)(TaskNo).Locked = False
                    SelBut(TaskGroup)(TaskNo).Locked = False
                Next
            Else
                Task(TaskGroup).ColorFillSolid = Skin.Editor.TaskGroup
                MaxTasks = SysGroupData(TaskGroup).MaxTasks
                For TaskNo As Integer = 0 To MaxTasks
                    TaskBut(TaskGroup)(TaskNo).Locked = True
                    SelBut(TaskGroup)(TaskNo).Locked = True
                Next
            End If
        Next TaskGroup

    End Sub

    ''' <summary> shows the select message</summary>
    ''' <param name="show"></param>
    ''' <param name="doSelect"></param>
    ''' <remarks></remarks>
    Private Sub ShowSelectMessage(ByVal show As Boolean, ByVal doSelect As Boolean)

        ' With TaskGroup_Max below 0 there are no groups to select, so the message is hidden.
        If show And TaskGroup_Max >= 0 Then
            If doSelect = True Then
                SelectMessage.Text = "Press the Select tab to highlight a task group to Insert above, Delete, Edit or Move"
            ElseIf doSelect = False Then
                SelectMessage.Text = "Press the Select tab to deselect the highlighted task group"
            End If
            SelectMessage.Visible = True
        Else
            SelectMessage.Visible = False
        End If

    End Sub

#End Region ' Create / edit Task group

#Region " Functions buttons Set Button Shape "

    ''' <summary> removes the buttons of one task, or of all tasks, of a task group</summary>
    ''' <param name="groupno"></param>
    ''' <param name="taskNo">-1 removes all tasks of the group</param>
    ''' <remarks></remarks>
    Private Sub DeleteTaskButGroup(ByVal groupno As Integer, Optional ByVal taskNo As Integer = -1)
        Dim firstTask As Integer = 0
        Dim lastTask As Integer = SysGroupData(groupno).MaxTasks
        Dim stepValue As Integer = -1

        ' For a single task the loop runs once, from taskNo to taskNo.
        If Not taskNo = -1 Then
            firstTask = taskNo
            lastTask = taskNo
            stepValue = 1
        End If

        ' work backwards so the remaining indexes stay valid
        For index As Integer = lastTask To firstTask Step stepValue
            ' Each button list is checked on its own, so lists of different lengths do not stop
            ' the others being removed.
            If TaskGroupButton_CanBeRemoved(SelBut, groupno, index) Then
                If Not IsNothing(SelBut(groupno)(index)) Then
                    SelBut(groupno)(index).Visible = False
                End If
                SelBut(groupno)(index) = Nothing
                SelBut(groupno).RemoveAt(index)
            End If

            If TaskGroupButton_CanBeRemoved(TaskBut, groupno, index) Then
                If Not IsNothing(TaskBut(groupno)(index)) Then
                    TaskBut(groupno)(index).Visible = False
                End If
                TaskBut(groupno)(index) = Nothing
                TaskBut(groupno).RemoveAt(index)
            End If

            If TaskGroupButton_CanBeRemoved(InputBut, groupno, index) Then
                If Not IsNothing(InputBut(groupno)(index)) Then
                    InputBut(groupno)(index).Visible = False
                End If
                InputBut(groupno)(index) = Nothing
                InputBut(groupno).RemoveAt(index)
            End If

            If TaskGroupButton_CanBeRemoved(AuxBut, groupno, index) Then
                If Not IsNothing(AuxBut(groupno)(index)) Then
                    AuxBut(groupno)(index).Visible = False
                End If
                AuxBut(groupno)(index) = Nothing
                AuxBut(groupno).RemoveAt(index)
            End If

            If TaskGroupButton_CanBeRemoved(OutputBut, groupno, index) Then
                If Not IsNothing(OutputBut(groupno)(index)) Then
                    OutputBut(groupno)(index).Visible = False
                End If
                OutputBut(groupno)(index) = Nothing
                OutputBut(groupno).RemoveAt(index)
            End If
        Next

        ' Removing a single task leaves MaxTasks unchanged; the caller must lower it.
        If taskNo = -1 Then
            SysGroupData(groupno).MaxTasks = 0
        End If
    End Sub

    Private Sub AddSelectionButton(ByVal TaskGroup As Integer, ByVal TaskNo As Integer, tasktype As Common.EnumTaskType, Optional ByVal resetShape As Boolean = True)
        'Sequential tasks are create as xA, xB, xC...
        'Common tasks are create as 1, 2, 3...

        If IsNothing(SelBut) OrElse TaskGroup > SelBut.Count - 1 Then
            SelBut.Insert(TaskGroup, New List(Of but_ListButton))
        End If

        SelBut(TaskGroup).Insert(TaskNo, New but_ListButton)
        With SelBut(TaskGroup)(TaskNo)
            .Parent = Task(TaskGroup)
            Set_SelButton_New(SelBut(TaskGroup)(TaskNo))
            .Name = "Err"
            .Tag = SetGroupData(TaskGroup, TaskNo, EnumGroupType.SelBut)
            Task(TaskGroup).Controls.Add(SelBut(TaskGroup)(TaskNo))
            .AuthTask = EnumPermission.None
            .Left = ButLeftPos(0) + sn(5)
            .Height = TasKButHeight
            ' Equal width and height make the single-task button round.
            .Width = .Height
            .isSelBut = True

            If TaskNo = 0 Then
                .Top = TaskSpacing
            Else
                .Top = SelBut(TaskGroup)(TaskNo - 1).Top + SelBut(TaskGroup)(TaskNo - 1).Height + TaskSpacing
            End If

            ' Sequential Task change
            If tasktype = EnumTaskType.tbSequential Then
                ' Group index 2 gives text "3" plus the task letter. Task types other than
                ' sequential and solvent keep the button's default text.
                .Text = GetFormattedSelectionButtonText((TaskGroup + 1).ToString & GetSequentialTaskLetter(TaskNo))
            ElseIf tasktype = Common.EnumTaskType.tbSolvent Then
                .Text = (TaskGroup + 1).ToString
            End If

            .AuthTask = EnumPermission.SelPage
            AddHandler SelBut(TaskGroup)(TaskNo).ButCLick, AddressOf ButSel_click

            AddHandler .GestureMove, AddressOf ScrollGesture
        End With

        ' The Top set above is only provisional; SetSelButtonShape recomputes it for buttons 0 to
        ' TaskNo.
        If resetShape Then
            SetSelButtonShape(TaskGroup, TaskNo)
        End If
    End Sub

    ''' <summary>
    ''' Top is rebuilt from button 0 each pass, so every later button depends on the ones above it.
    ''' Given taskNo, only buttons 0 to taskNo are reshaped and later ones keep their old Top and
    ''' corners. SelBut(taskgroup) must hold MaxTasks + 1 buttons.
    ''' </summary>
    Private Sub SetSelButtonShape(ByVal taskgroup As Integer, Optional ByVal taskNo As Integer = -1)

        'Reset shape of select buttons 
        Dim max As Integer
        Dim maxtasks As Integer = SysGroupData(taskgroup).MaxTasks
        If taskNo = -1 Then
            taskNo = 0
            max = maxtasks
        Else
            max = taskNo
        End If
        For taskNo = 0 To max
            SelBut(taskgroup)(taskNo).Top = TaskSpacing
            If taskNo = 0 Then
                If maxtasks = 0 Then
                    '1 Task
                    With SelBut(taskgroup)(taskNo)
                        .Height = TasKButHeight
                        .Width = .Height
                        ' CInt rounds halves to even, so the + 0.5 does not always round up.
                        ' Height 40 gives CInt(20.5) = 20, a full semicircle; height 45 gives 23.
                        .Corners.All = CInt(.Height / 2 + 0.5)
                        .Top = TaskSpacing
                    End With
                Else
                    With SelBut(taskgroup)(taskNo)
                        ' Adjacent buttons touch and share the spacing, forming one bar with
                        ' rounded ends. With TasKButHeight 40 and TaskSpacing 10, three tasks are
                        ' 45, 50 and 45 high at tops 10, 55 and 105, so 140 in all, the same as
                        ' three buttons and two gaps.
                        .Height = CInt(TasKButHeight + TaskSpacing / 2)
                        .Corners.All = 0
                        .Corners.UpperLeft = CInt(.Height / 2 + 0.5)
                        .Corners.UpperRight = CInt(.Height / 2 + 0.5)
                    End With
                End If
            ElseIf taskNo > 0 And taskNo < maxtasks Then
                With SelBut(taskgroup)(taskNo)
                    .Height = TasKButHeight + TaskSpacing
                    .Top = SelBut(taskgroup)(taskNo - 1).Top + SelBut(taskgroup)(taskNo - 1).Height
                    .Corners.All = 0
                End With
            ElseIf taskNo = maxtasks Then
                With SelBut(taskgroup)(taskNo)
                    .Height = CInt(TasKButHeight + TaskSpacing * 0.5)
                    .Top = SelBut(taskgroup)(taskNo - 1).Top + SelBut(taskgroup)(taskNo - 1).Height
                    .Corners.All = 0
                    .Corners.LowerLeft = CInt(.Height / 2 + 0.5)
                    .Corners.LowerRight = CInt(.Height / 2 + 0.5)
                End With
            End If
        Next
    End Sub

#End Region ' Functions Set Button Shape

End Class
