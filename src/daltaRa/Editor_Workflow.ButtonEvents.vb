#Region " Imports "

Imports System.ComponentModel

Imports daltaRa.Common
Imports daltaRa.Connectivity
Imports daltaRa.Tasks.Common
Imports daltaRa.Commands
Imports daltaRa.ApplicationLayer.ValidatorManagement
Imports daltaRa.Validator
Imports daltaRa.Workflow
Imports daltaRa.Accessories
Imports daltaRa.Sampler

Imports TelroLix.Datamatrix.ReaderComponent
Imports TelroLix.Datamatrix.ReaderComponent.Barcode

#End Region

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form

#Region " Member Vars "

    'Visual task container objects - used to display tasks & groups in group list
#End Region ' Member Vars


#Region " Button Events "

    ''' <summary>
    ''' Passes the task's stored AuxGroupIndex back in as text, so the button is redrawn from the
    ''' current model value.
    ''' </summary>
    Public Sub UpdateAuxGroup(ByVal grpIndex As Integer, ByVal TskIndex As Integer)
        UpdateAuxGroup(grpIndex, TskIndex, EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).AuxGroupIndex.ToString)
    End Sub

    Public Sub UpdateAuxGroup(ByVal grpindex As Integer, ByVal tskindex As Integer, ByVal message As String)
        ' Exits before touching the model when the task has no aux button in use.
        If Not ButtonUsed(AuxBut, grpindex, tskindex) Then Exit Sub

        Dim g As but_ListButton
        message = SysTools.Unify(message)

        Dim val As Integer

        ' Non-numeric text is ignored entirely: neither the model nor the button changes.
        If IsNumeric(message) Then
            val = CInt(message)
            g = AuxBut(grpindex)(tskindex)

            ' The model is updated before the button, so it holds the value even when -3 removes
            ' the button.
            EditWorkFlow.TaskGroups(grpindex).Tasks(tskindex).AuxGroupIndex = val

            ' -3 hides the aux button and clears its slot in AuxBut. Later ButtonUsed checks and
            ' loops then treat this task as having no aux button.
            If val = -3 Then
                If Not IsNothing(AuxBut(grpindex)(tskindex)) Then
                    AuxBut(grpindex)(tskindex).Hide()
                    AuxBut(grpindex)(tskindex) = Nothing
                End If
            Else
                If val = -1 Then
                    DisplayGroupButtonText(grpindex, tskindex, EnumGroupType.Aux, -1)
                Else
                    DisplayGroupButtonText(grpindex, tskindex, EnumGroupType.Aux, val)
                End If

                g = Nothing
                AuxBut(grpindex)(tskindex)(0) = val
                AuxBut(grpindex)(tskindex).Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' For example, groupIndex 3 gives "Acc - Group 3".
    ''' </summary>
    Private Function GetButtonTextForAccessoryGroup(ByVal groupIndex As Integer) As String
        Return String.Format("Acc - Group {0}", groupIndex)
    End Function

    'Checks to see whether the group assigned to the task is skipped
    Public Function IsSkipped(ByVal task As wfTaskBase, ByVal groupType As EnumGroupType) As Boolean
        ' Stays 0 only until the Select below assigns it. Any group type other than Input, Aux or
        ' Output returns False without consulting GroupVisible.
        Dim groupIndex As Integer = 0

        Select Case groupType
            Case EnumGroupType.Input : groupIndex = task.InputGroupIndex
            Case EnumGroupType.Aux : groupIndex = task.AuxGroupIndex
            Case EnumGroupType.Output : groupIndex = task.OutputGroupIndex

            Case Else
                Return False
        End Select

        Return GroupVisible.IsSkipped(groupIndex)
    End Function

    Private Sub SetButSkipStatus(ByVal group As Integer, ByVal task As Integer, ByVal type As EnumGroupType)

        ' Skipped takes precedence over CanSkip. Aux and any other group type leave the buttons
        ' unchanged.
        Select Case type
            Case EnumGroupType.Input
                If GroupVisible.IsSkipped(EditWorkFlow.TaskGroups(group).Tasks(task).InputGroupIndex) Then
                    InputBut(group)(task).SkipStatus = but_ListButton.eSkip.Skipped
                ElseIf EditWorkFlow.TaskGroups(group).Tasks(task).InGroupCanSkip Then
                    InputBut(group)(task).SkipStatus = but_ListButton.eSkip.CanSkip
                Else
                    InputBut(group)(task).SkipStatus = but_ListButton.eSkip.Normal
                End If

            Case EnumGroupType.Output
                If GroupVisible.IsSkipped(EditWorkFlow.TaskGroups(group).Tasks(task).OutputGroupIndex) Then
                    OutputBut(group)(task).SkipStatus = but_ListButton.eSkip.Skipped
                ElseIf EditWorkFlow.TaskGroups(group).Tasks(task).OutGroupCanSkip Then
                    OutputBut(group)(task).SkipStatus = but_ListButton.eSkip.CanSkip
                Else
                    OutputBut(group)(task).SkipStatus = but_ListButton.eSkip.Normal
                End If
        End Select
    End Sub

    Private Sub AutoPopulateTubeGroup(ByVal toMatch As String, ByVal objType As String, ByVal groupIndex As Integer,
                                     ByVal Group_Type As EnumGroupType)


        ' A skipped deck group is never assigned to any task.
        If GroupVisible.IsSkipped(groupIndex) Then Exit Sub

        ' Each direction fills only once. After the first match DefaultInGroup or DefaultOutGroup
        ' stops being -1, and later calls exit here until it is set back to -1.
        If Group_Type = EnumGroupType.Input And DefaultInGroup <> -1 Then Exit Sub
        If Group_Type = EnumGroupType.Output And DefaultOutGroup <> -1 Then Exit Sub

        ' Read here so that an invalid groupIndex fails before the Try.
        Dim grpid As String = EditWorkFlow.DeckGroups(groupIndex).StrGroupIndex

        toMatch = SysTools.Unify(toMatch)
        Try

            Dim tot_tsk As Integer
            ' Both bounds are inclusive: group 0 to TaskGroup_Max, and task 0 to MaxTasks of each
            ' group.
            For grp As Integer = 0 To SystemSettings.TaskGroup_Max

                tot_tsk = SysGroupData(grp).MaxTasks
                For tsk As Integer = 0 To tot_tsk
                    If Group_Type = EnumGroupType.Input Then
                        ' A task matches only if it has an input button, the same object type, no
                        ' group yet (-1), and a group ID equal to toMatch after both are unified.
                        If ButtonExists(InputBut, grp, tsk) And
                            EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputObjectType = objType And
                            EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupIndex = -1 And
                            SysTools.Unify(EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupID) = toMatch Then
                            EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupIndex = groupIndex
                            With InputBut(grp)(tsk)
                                .AuxSpacePercent = 50
                                ' Room for text is the width minus both margins and sn(10). For
                                ' example, width 200 with margins of 8 each and an sn(10) of 10
                                ' leaves 174.
                                Dim availWidth As Integer = .Width - .TextMargin.Left - .TextMargin.Right - SysTools.sn(10)
                                .Text = EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupID & "s"
                                .Font = eFont.Font(.Font.Name, SysTools.FontSize_ToFit(InputBut(grp)(tsk), .TextMargin,
                                                                                 .Text, SysTools.sn(12), 6, availWidth, -1),
                                                   .Font.Style)
                                .AuxText = EditWorkFlow.DeckGroups(groupIndex).StrGroupIndex
                                .Name = groupIndex.ToString
                                UpdateGroupColor(InputBut(grp)(tsk), GroupColors.GetGroupColor(groupIndex), False)
                                ' Set inside the loop, but the loop carries on. Every matching
                                ' task in this pass gets the same group. Only later calls are
                                ' blocked.
                                DefaultInGroup = groupIndex
                            End With
                        End If
                    ElseIf Group_Type = EnumGroupType.Output Then
                        If Not IsNothing(OutputBut(grp)(tsk)) And
                            EditWorkFlow.TaskGroups(grp).Tasks(tsk).OutputObjectType = objType And
                            EditWorkFlow.TaskGroups(grp).Tasks(tsk).OutputGroupIndex = -1 And
                            SysTools.Unify(EditWorkFlow.TaskGroups(grp).Tasks(tsk).OutputGroupID) = toMatch Then
                            EditWorkFlow.TaskGroups(grp).Tasks(tsk).OutputGroupIndex = groupIndex
                            With OutputBut(grp)(tsk)
                                .AuxSpacePercent = 50
                                Dim availWidth As Integer = .Width - .TextMargin.Left - .TextMargin.Right - SysTools.sn(10)

                                .Text = EditWorkFlow.TaskGroups(grp).Tasks(tsk).OutputGroupID & "s"
                                .Font = eFont.Font(.Font.Name, SysTools.FontSize_ToFit(OutputBut(grp)(tsk), .TextMargin,
                                                                                 .Text, SysTools.sn(12), 6, availWidth, -1),
                                                   .Font.Style)
                                .AuxText = EditWorkFlow.DeckGroups(groupIndex).StrGroupIndex
                                .Name = groupIndex.ToString
                                UpdateGroupColor(OutputBut(grp)(tsk), GroupColors.GetGroupColor(groupIndex), False)
                                DefaultOutGroup = groupIndex
                            End With
                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AutoPopulateSPERack()
        Dim CEWGroupIndex As Integer
        Dim CEWAuxText As String = ""
        ' Declared outside both loops, so a source captured in one task group can be handed to an
        ' SPE task in a later group.
        Dim createdVar As Boolean = False

        Try
            Dim tot_tsk As Integer
            For grp As Integer = 0 To SystemSettings.TaskGroup_Max

                tot_tsk = SysGroupData(grp).MaxTasks
                For tsk As Integer = 0 To tot_tsk 'iterate through the tasks in the group

                    ' Tasks without an input button are passed over and do not change createdVar.
                    If Not ButtonExists(InputBut, grp, tsk) Then Continue For

                    Select Case EditWorkFlow.TaskGroups(grp).Tasks(tsk).BaseClass
                        Case "Base_SPE_CEW", "Base_SPE_Load", "Base_SPE_Elute", "Base_SPE_Dry"
                            'if this is first time a source flask was selected or a var was created
                            If EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupIndex = -1 And Not createdVar Then Exit For


                            ' The first common tool task supplies the group index and aux text
                            ' that the next SPE task will copy.
                            If EditWorkFlow.TaskGroups(grp).Tasks(tsk).IsFirstCommonToolTask Then
                                CEWGroupIndex = EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupIndex
                                CEWAuxText = InputBut(grp)(tsk).AuxText
                                createdVar = True
                            ElseIf createdVar Then
                                EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupIndex = CEWGroupIndex
                                With InputBut(grp)(tsk)
                                    .Text = EditWorkFlow.TaskGroups(grp).Tasks(tsk).InputGroupDesc
                                    .AuxText = CEWAuxText
                                    .Name = CEWGroupIndex.ToString
                                    UpdateGroupColor(InputBut(grp)(tsk), GroupColors.GetGroupColor(CEWGroupIndex), False)
                                    DisplayGroupButtonText(grp, tsk, EnumGroupType.Input, CEWGroupIndex)
                                    createdVar = False
                                End With
                            End If
                    End Select
                Next
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ButTask_click(ByVal sender As but_TaskButton, ByVal e As System.EventArgs)
        If (Edit_Mode = EditMode.GroupSelected) Then
            Audit_Type = WFlowEditType.EditGroup
            Do_EditTaskGroup()

        ElseIf Edit_Mode = EditMode.TaskGroupEdit Then
            ' The task button's parent panel carries the group index in its Tag. The active group
            ' is switched only when it differs.
            Dim task_group As pnl_SimplePanel = sender.Parent
            Dim group As Integer = task_group.Tag
            If group <> SystemSettings.ActiveEditGroup Then
                Do_TaskGroupSelected(group, False)

            End If
            HighlightSelectedTask(sender)
        ElseIf Edit_Mode = EditMode.VarsEdit Or Edit_Mode = EditMode.None Then
            If SystemSettings.ActiveEditGroup <> -1 Then

            End If

            ' These are updated before the rack checks below. A check that aborts still leaves the
            ' clicked task as the active edit group and task.
            SystemSettings.ActiveEditGroup = Editor.GetGroupIndex(sender.Tag)
            SystemSettings.ActiveEditTask = Editor.GetTaskIndex(sender.Tag)


            Dim toolclassid As String = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolClassID

            ' The deck group list is set for the tool class even when a rack check below then
            ' refuses the click.
            CommandBase.SetDeckGroupList(toolclassid, EditWorkFlow.DeckGroups)

            'checks to make sure that a rack is selected before a Vortex Mixer Task is configured
            If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName.Contains(
                "Vortex Mix") Then
                ' A Vortex Mix or Magnetic Stirrer task cannot be opened until its output rack is
                ' chosen. The message is shown modally and nothing else changes.
                If IsNothing(
                    EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).OutputDeckGroup
                    ) Then

                    Dim message As String = "A Rack to vortex mix must be selected before this task can be " &
                                            "configured." & vbNewLine & vbNewLine &
                                            "NOTE: The rack you select must be on a Vortex Mixer in order " &
                                            "to run this workflow."

                    daltaRa.FrmDialog.DisplayMessage(message, "Ok", Me, "", -1, -1, True, False, False, "", Nothing, True, False,
                                                   ContentAlignment.TopCenter)
                    daltaRa.FrmDialog.ShowDialog()
                    Exit Sub
                End If
            End If

            If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName.Contains(
                "Magnetic Stirrer") Then
                If IsNothing(
                    EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).OutputDeckGroup
                    ) Then
                    Dim message As String = "A rack to stir must be selected before this task can be " &
                                            "configured."

                    daltaRa.FrmDialog.DisplayMessage(message, "Ok", Me, "", -1, -1, True, False, False, "", Nothing, True, False,
                                                   ContentAlignment.TopCenter)
                    daltaRa.FrmDialog.ShowDialog()
                    Exit Sub
                End If
            End If

            ' A disabled task is never selected. Its highlight is turned off and selected_WFTask
            ' is left as it was.
            If Not EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).TaskEnabled _
            Then
                TaskDisabledMessage()
                sender.HLState = False
            Else
                ' Clicking the task that is already open closes its variable editor.
                If sender Is selected_WFTask Then
                    VarsEditor_Close(sender)
                Else
                    'for when unsaved variables exist for a task
                    If Not selected_WFTask Is Nothing Then
                        ' Runs while ActiveTaskdata still holds the previous task. ActiveTaskdata
                        ' is only replaced a few steps later.
                        UpdateTaskVars()
                        Set_DisActiveTask(selected_WFTask)
                        selected_WFTask.HLState = False
                    End If

                    ' The task's tool and group indices are cached here for the variable editor
                    ' that Show_TaskVars opens.
                    ActiveTaskdata = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask)

                    ActiveToolIndex = Editor.GetRegIndex(ActiveTaskdata.ToolSerialNo)
                    ActiveOutGroupIndex = ActiveTaskdata.OutputGroupIndex
                    ActiveInGroupIndex = ActiveTaskdata.InputGroupIndex
                    ActiveAuxGroupIndex = ActiveTaskdata.AuxGroupIndex

                    'disable everything in the workflow screen
                    DisableForm(DisableType.All)
                    MoveTaskIntoView(SystemSettings.ActiveEditGroup, SystemSettings.ActiveEditTask)

                    Set_ActiveTask(sender)

                    'highlight task button
                    sender.HLState = True
                    sender.HLColorClickSolid = Skin.Editor.VarsEditor.SelectedTask
                    sender.Update()

                    DisplayEditorArrows(False)
                    Show_TaskVars(-1)

                    ' Set last, so the next click on this button is recognised as a close.
                    selected_WFTask = sender
                    Edit_Mode = EditMode.VarsEdit
                End If
            End If
        End If


    End Sub

    Private Sub HighlightSelectedTask(ByVal sender As but_TaskButton)
        '->Task button was clicked upon
        '--->User wants to view variables for given task in expanded group editor
        SystemSettings.ActiveEditTask = Editor.GetTaskIndex(sender.Tag)

        ' Clicking the selected task again deselects it and clears ActiveTaskdata.
        If sender Is selected_WFTask Then
            UpdateSelButs(SelButHLight.VarsSelected, Editor.GetGroupIndex(selected_WFTask.Tag), Editor.GetTaskIndex(selected_WFTask.Tag), -1)

            Skin.Editor.SetTaskButtonUnselected(sender)
            selected_WFTask.HLState = False
            selected_WFTask = Nothing

            ActiveTaskdata = Nothing
            UpdateListFuncButs()

        Else
            ' The previous selection drops back to HLEdit highlighting before the new task is
            ' marked VarsSelected.
            If Not selected_WFTask Is Nothing Then
                Skin.Editor.Set_TaskButton_Unselected(selected_WFTask)
                selected_WFTask.HLState = False
                UpdateSelButs(SelButHLight.HLEdit, Editor.GetGroupIndex(selected_WFTask.Tag), Editor.GetTaskIndex(selected_WFTask.Tag), -1)

            End If
            Skin.Editor.Set_TaskButton_Selected(sender)
            selected_WFTask = sender
            sender.HLState = True

            UpdateListFuncButs()

            UpdateSelButs(SelButHLight.VarsSelected, Editor.GetGroupIndex(selected_WFTask.Tag), Editor.GetTaskIndex(selected_WFTask.Tag), -1)
        End If
    End Sub

    Private Sub ButSel_click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        ' Pending validation runs before another group is selected in TaskGroupEdit mode.
        If Edit_Mode = EditMode.TaskGroupEdit Then
            If NeedToValidate Then ValidateMe(-1, -1, True, Nothing, False, False)
        End If

        ' Group selection is ignored while a task's variable editor is open.
        If (Edit_Mode = EditMode.VarsEdit) Then Return

        ' Saved because Do_TaskGroupSelected may change Edit_Mode. TaskGroupEdit is restored only
        ' if a group is still active afterwards.
        Prev_EditMode = Edit_Mode

        ' List button Tags hold the Deck_Data of their group.
        Dim g As Deck_Data = sender.Tag

        Do_TaskGroupSelected(g.GroupIndex, False)

        If SystemSettings.ActiveEditGroup <> -1 And Prev_EditMode = EditMode.TaskGroupEdit Then
            Edit_Mode = Prev_EditMode
        End If

        UpdateTaskGroupFuncMenu()
    End Sub

    Public Sub Set_ActiveTask(ByVal sender As but_TaskButton)
        Set_ActiveTaskBut(sender)
        UpdateSelButs(SelButHLight.Selected, Editor.GetGroupIndex(sender.Tag), Editor.GetTaskIndex(sender.Tag), -1)
    End Sub

    Public Sub Set_DisActiveTask(ByVal sender As but_TaskButton)
        Set_DisActiveTaskBut(sender)
        UpdateSelButs(SelButHLight.None, Editor.GetGroupIndex(sender.Tag), Editor.GetTaskIndex(sender.Tag), -1)
    End Sub

    Private Sub ButErr_click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        ' The button text is restored after the error dialog closes, which undoes any change made
        ' by validation or the dialog.
        Dim tempText As String = sender.Text
        If NeedToValidate Then ValidateMe(-1, -1, True, sender, False, False)
        Header_new.Hide()

        ErrorDesc.LoadForm(Me)
        ErrorDesc.ShowDialog()

        UpdatePageMenu()

        sender.Text = tempText
    End Sub

    Private Sub ButTaskInfo_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsNothing(selected_ListTask) Then
            ' Each click toggles help. With no list task selected the click does nothing, even
            ' though the help shown is for the active edit task.
            If Not HelpInfo_Active Then
                ButTaskInfo.HLState = True

                HelpForm = New frmHelp
                HelpForm.LoadForm(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName, Declarations.enumHelpType.Task)

                HelpForm.Show(Me)
            Else
                HelpForm.CloseHelpInfo()
                ButTaskInfo.HLState = False
            End If
        End If
    End Sub

    Private Sub ButListInfo_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsNothing(selected_ListTask) Then

            ' InfoActive follows the list help form's open state, which HelpInfo_Active decides.
            If Not HelpInfo_Active Then
                ButListInfo.HLState = True
                ListHelpForm = New frmHelp
                ListHelpForm.LoadForm(selected_ListTask.Text, Declarations.enumHelpType.TaskList)

                ListHelpForm.Show(Me)

                InfoActive = True
            Else
                ListHelpForm.CloseHelpInfo()
                ButListInfo.HLState = False
                InfoActive = False
            End If

        End If

    End Sub

#End Region


End Class
