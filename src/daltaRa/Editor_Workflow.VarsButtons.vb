Imports daltaRa.Data
Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

#Region "Nested Types"

#End Region

#Region "Vars Button Functions"
    ''' <summary>
    ''' The Tag text chosen here must match the button texts given in FuncVarsMenu, e.g. "Expand"
    ''' selects EXPAND.
    ''' </summary>
    Public Sub ButVarsFunc_Click(sender As but_SimpleButton, e As EventArgs)
        Select Case Unify(CStr(sender.Tag))
            ' Cancel leaves the editor without calling UpdateTaskVars or validation, so edits are
            ' not written back.
            Case "CANCEL"
                If HelpInfo_Active Then
                    HelpForm.CloseHelpInfo()
                End If
                selected_WFTask.HLState = False
                pnlVarsEditor.Hide()
                Set_DisActiveTask(selected_WFTask)
                EnableHeader(True)
                Me.DisableForm(DisableType.None)
                Me.DisplayEditorArrows(True)
                Edit_Mode = EditMode.None
                selected_WFTask = Nothing
                Me.Display_TaskButton_Variable(ActiveEditGroup, ActiveEditTask)
            Case "EXPAND"
                ' butVars(index) must be the button for TaskVariables(index), since both lists
                ' share the index.
                For index = 0 To TaskVariables.Count - 1
                    If TaskVariables(index).DataType = Common.EnumDataType.Subgroup Then
                        Dim wasExpanded As Boolean = TaskVariables(index).IsExpanded
                        EditorVariables.ExpandSubgroup(butVars(index))
                        ' The counter rises only for subgroups that were not already open.
                        If Not wasExpanded Then expanded_VariableGoups += 1
                    End If
                Next
            Case "COLLAPSE"
                For index = 0 To TaskVariables.Count - 1
                    If TaskVariables(index).IsExpanded Then
                        EditorVariables.CollapseSubgroup(butVars(index))
                        expanded_VariableGoups -= 1
                    End If
                Next
            Case "CLOSE"
                VarsEditor_Close(sender)
        End Select

    End Sub


    Private Sub VarsEditor_Close(sender As Object)
        Commands.CommandBase.ProcessMode = Common.EnumProcessMode.Active
        If HelpInfo_Active Then
            If Not IsNothing(HelpForm) Then
                HelpForm.CloseHelpInfo()
            End If
        End If

        ' Task variables are saved before the variable buttons are removed. Reversing these steps
        ' would drop the values being saved.
        HighlightTaskGroup(ActiveEditGroup, SelectType.UnSelect, True)
        UpdateTaskVars()
        UpdateTaskGroup(ActiveEditGroup, False, True, False)
        RemoveAllVariableButtons()
        pnlVarsEditor.Hide()

        Set_DisActiveTask(selected_WFTask)
        Me.DisplayEditorArrows(True)
        Edit_Mode = EditMode.None

        selected_WFTask = Nothing

        ' The form is repainted before validation, so the closed editor is gone from the screen
        ' while ValidateMe runs.
        Me.Refresh()
        If VarsHaveChanged Or NeedToValidate Then
            ValidateMe(-1, -1, True, Nothing, True, False)
        End If
        selected_WFTask = Nothing
        ActiveTaskdata = Nothing
        EnableHeader(True)
        Me.DisableForm(DisableType.None)

    End Sub
#End Region
#Region "Highlighting"

    Private Sub ClearHighlight(ByVal Clear_mode As ClearHighlightMode)

        If Clear_mode = ClearHighlightMode.Task Or Clear_mode = ClearHighlightMode.Both Then
            If Not IsNothing(selected_ListTask) Then
                Skin_1.Skin.Editor.ListEditor.Set_TaskButton_UnSelected(selected_ListTask)
                selected_ListTask = Nothing
            End If
        End If
        If Clear_mode = ClearHighlightMode.Workflow Or Clear_mode = ClearHighlightMode.Both Then
            If Not IsNothing(selected_WFTask) Then
                ' The group and task indexes are read from the Tag before selected_WFTask is
                ' cleared below.
                Dim groupindex = Editor.GetGroupIndex(selected_WFTask.Tag)
                Dim taskindex = Editor.GetTaskIndex(selected_WFTask.Tag)


                UpdateSelButs(SelButHLight.UnDef, groupindex, taskindex, -1)
                selected_WFTask.HLState = False
                selected_WFTask = Nothing
            End If
        End If
        ' This runs in every mode, so the list buttons always follow the selection just cleared.
        UpdateListFuncButs()


    End Sub
#End Region
#Region "Control Enabling"

    Private Sub UpdateListFuncButs()
        Dim subGroup As Integer
        Try
            ' The four branches cover every mix of list selection and workflow selection. Buttons
            ' 0 and 1 depend only on the list selection.
            If IsNothing(selected_ListTask) And IsNothing(selected_WFTask) Then
                ButListFunc(0).Enabled = False      'edit

                ButListFunc(1).Enabled = False      'edit
                ButListFunc(2).Enabled = False      'up
                ButListFunc(3).Enabled = False      'down
                ButListFunc(4).Enabled = False      'up
                ButListFunc(5).Enabled = False      'down

            ElseIf Not IsNothing(selected_ListTask) And IsNothing(selected_WFTask) Then
                ButListFunc(0).Enabled = True       'edit
                ButListFunc(1).Enabled = False      'edit
                ButListFunc(2).Enabled = False      'up
                ButListFunc(3).Enabled = False      'down
                ButListFunc(4).Enabled = False      'up
                ButListFunc(5).Enabled = False      'down

            ElseIf Not IsNothing(selected_ListTask) And Not IsNothing(selected_WFTask) Then
                ButListFunc(0).Enabled = False      'edit
                ButListFunc(1).Enabled = True       'edit
                ButListFunc(2).Enabled = False      'up
                ButListFunc(3).Enabled = False      'down
                ButListFunc(4).Enabled = False      'up
                ButListFunc(5).Enabled = False      'down

            ElseIf IsNothing(selected_ListTask) And Not IsNothing(selected_WFTask) Then

                ButListFunc(0).Enabled = False      'edit
                ButListFunc(1).Enabled = False      'edit
                ButListFunc(2).Enabled = True       'up
                ButListFunc(3).Enabled = True       'down

                subGroup = Editor.GetTaskIndex(selected_WFTask.Tag)
                Dim maxtasks = SysGroupData(ActiveEditGroup).MaxTasks
                ' Index 0 is the first task and MaxTasks is the last. With MaxTasks = 3, index 3
                ' enables only up. If MaxTasks is 0, index 0 takes the first branch and enables
                ' down.
                If subGroup = 0 Then
                    ButListFunc(4).Enabled = False      'up
                    ButListFunc(5).Enabled = True       'down
                ElseIf subGroup = maxtasks Then
                    ButListFunc(4).Enabled = True       'up
                    ButListFunc(5).Enabled = False      'down
                ElseIf subGroup <> 0 And Not subGroup = maxtasks Then
                    ButListFunc(4).Enabled = True       'up
                    ButListFunc(5).Enabled = True       'down
                End If
            End If
            If ActiveEditGroup > -1 Then
                ' The message panel is shown only when the active group holds no tasks.
                If SysGroupData(ActiveEditGroup).MaxTasks = 0 Then
                    pnlMsg.Visible = True
                Else
                    pnlMsg.Visible = False
                End If
                UpdateUndoTaskListButs()
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region
#Region "Vars Calls"

    Public Sub Show_TaskVars(Optional varsindex As Integer = -1)
        If EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolType = Common.ToolData.EnumToolType.None Then
            NoToolTask = True
        Else
            NoToolTask = False
        End If
        ' Variables are adjusted before the edit group is reset and the buttons are created, so
        ' both work on the adjusted list.
        EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).AdjustVariables()

        If EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).Variables.Contains(Common.EnumVarName.PiercerWash) Then
            Common.AppGlobals.m_piercerWashWas = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).Variables(Common.EnumVarName.PiercerWash).StringValue
        End If

        Reset_EditGroup_Vars(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask))
        ShowSelectMessage(False, True)

        mEditPriority = 3
        Edit_Mode = EditMode.VarsEdit
        VisibleButs = 6
        CreateVariables(Nothing)


        DisplayVarsEditor()
        DisplayVarsFuncButs(False)

        ' The panel is shown and painted before the variables are laid out in it.
        pnlVarsEditor.Visible = True
        pnlVarsEditor.Update()
        DisplayVars(False)

        EditorVariables.DisplayGroupedVars()
        UpdateUndoButs()
        UpdateErrButton()

    End Sub
    Private Sub DisplayVarsFuncButs(ByVal DisabledState As Boolean)
        Dim butGutter As Integer
        Dim sbheight As Integer = Page_Menus_New.sbheight
        ' The strip is built only when the first slot is empty or fewer than two slots exist.
        ' Otherwise the existing buttons are kept.
        If ButVarsFunc(0) Is Nothing OrElse ButVarsFunc.Count - 1 < 1 Then
            'clear down the buttons

            On Error Resume Next
            For Index As Integer = 0 To ButVarsFunc.Count - 1
                If Not IsNothing(ButVarsFunc(Index)) Then
                    ButVarsFunc(Index).Hide()
                End If
                ButVarsFunc(Index) = Nothing
            Next
            On Error GoTo 0
            butGutter = gutter

            FuncVarsMenu(0) = New ButtonProperties(100, True, "Close", "Close", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.None)

            FuncVarsMenu(1) = New ButtonProperties(50, True, "Expand All", "Expand", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.None)   'opens  hide subgroups and show all vars

            FuncVarsMenu(2) = New ButtonProperties(50, True, "Collapse All", "Collapse", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.None)

            ' The first strip gets the left 60% and the second strip gets the rest after an sn(10)
            ' gap. On a 500 px panel, the first strip is 300 px wide and the second starts at 300
            ' + sn(10).
            Dim width = CInt(pnlVarsFunc.Width * 0.6)
            FunctionButtons.CreateMenuStrip_new(pnlVarsFunc, FuncVarsMenu, ButVarsFunc, MeasureType.Percentage, 1, 2, 0, 0, width, 0, False)
            FunctionButtons.CreateMenuStrip_new(pnlVarsFunc, FuncVarsMenu, ButVarsFunc, MeasureType.Percentage, 0, 0, width + sn(10), 0, pnlVarsFunc.Width - width - sn(10), 0, False)

            ' ButVarsFunc and FuncVarsMenu need at least six slots, because this loop indexes 0 to
            ' 5.
            For index As Integer = 0 To 5
                If Not IsNothing(ButVarsFunc(index)) Then AddHandler ButVarsFunc(index).ButMouseUp, AddressOf ButVarsFunc_Click
                If Not IsNothing(FuncVarsMenu(index)) Then ButVarsFunc(index).HelpIndex = FuncVarsMenu(index).mText
            Next


        End If
    End Sub

#End Region

    Private Function FindAirGap() As Single
        For index = 0 To TaskVariables.Count - 1
            ' The first variable tagged "AspirateAirGap" wins. -1 is returned when there is none.
            If CStr(TaskVariables(index).Tag) = "AspirateAirGap" Then
                Return CSng(TaskVariables(index).Value)
            End If
        Next
        Return -1
    End Function

    Public Sub ButVars_Click(sender As but_ListButton, e As EventArgs)
        'Prepare the program to get an edit value on this variable (sent from Frmvars

        EditorVariables.HighLightVarsButton(sender, True)
        EditVarsValues(sender)


    End Sub
    Public Function ConstructValue(index As Integer) As String
        ' A lastIndex of -1 means no button was edited before. Otherwise the earlier button's
        ' value is committed before the new one is highlighted.
        If lastIndex > -1 Then
            UpdateVarsValues(butVars(lastIndex), Common.Msg.dialogMessage)
        End If
        EditorVariables.HighLightVarsButton(butVars(index), True)
        lastIndex = index
        MoveVarsIntoView(index)
        ' The button's Tag, not its list position, selects the task variable.
        Dim varindex = CInt(butVars(index).Tag)
        Dim value As String = TaskVariables(varindex).DefaultValue
        ' If AuxText is "A" and the default is "5", the result is "A:5".
        Return String.Format("{0}:{1}", butVars(index).AuxText, value)
    End Function
    ''' <summary>
    ''' Finds the beginning of an edit group.
    ''' </summary>
    ''' <param name="taskVars">List of task variables.</param>
    ''' <param name="startAt">The index to start the search.</param>
    ''' <returns>The index of the beginning of the edit group representing StartAt.</returns>
    ''' <remarks></remarks>
    Private Function Find_EditGroup_Start(taskVars As List(Of Tasks.Common.wfTaskVariable), startAt As Integer) As Integer
        Dim group_key = taskVars(startAt).EditGroup
        Dim startIndex As Integer = startAt

        ' Edit groups must be contiguous, because the walk stops at the first different group. For
        ' groups [1,1,2,2,2,3] and startAt 3, the start is 2.
        For index As Integer = startAt To 0 Step -1
            If taskVars(index).EditGroup = group_key Then
                startIndex = index
            Else
                Exit For
            End If
        Next
        Return startIndex
    End Function
    ''' <summary>
    ''' Finds the end of an edit group.
    ''' </summary>
    ''' <param name="taskVars">List of task variables.</param>
    ''' <param name="startAt">The index to start the search.</param>
    ''' <returns>The index where the edit group representing the startAt variable ends.</returns>
    ''' <remarks></remarks>
    Private Function Find_EditGroup_End(taskVars As List(Of Tasks.Common.wfTaskVariable), startAt As Integer) As Integer
        Dim group_key = taskVars(startAt).EditGroup
        Dim endIndex As Integer = startAt

        ' For groups [1,1,2,2,2,3] and startAt 3, the end is 4.
        For index As Integer = startAt To taskVars.Count - 1
            If taskVars(index).EditGroup = group_key Then
                endIndex = index
            Else
                Exit For
            End If
        Next
        Return endIndex
    End Function
End Class
