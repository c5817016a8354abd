Imports daltaRa.Common
Imports daltaRa.Common.ToolData
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Tasks.Common

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    ''' <summary>
    ''' Renames the active task. An empty reply from the keyboard leaves the name unchanged, so a
    ''' task cannot be renamed to an empty string.
    ''' </summary>
    Private Sub TaskName(ByVal sender As Object, ByVal e As System.EventArgs)

        AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.TabViewSwitch.ToString, sender.Text)

        KB_Alpha.Display(Me, TaskBut(SystemSettings.ActiveEditGroup)(SystemSettings.ActiveEditTask), False, "Enter new task name", EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Name, Declarations.KB_Enter.AlphaEntry, "Enter", New Size, 90, False, False, ScrollBars.None, 14, 3)
        KB_Alpha.ShowDialog(Me)

        If Msg.dialogMessage = "" Then
            TaskBut(SystemSettings.ActiveEditGroup)(SystemSettings.ActiveEditTask).Text = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Name
        Else
            ' The old name is captured before the overwrite so that the audit record holds both
            ' the old and the new name.
            Dim strTaskName As String = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Name
            Dim strNew As String = Msg.dialogMessage
            EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Name = Msg.dialogMessage
            TaskBut(SystemSettings.ActiveEditGroup)(SystemSettings.ActiveEditTask).Text = Msg.dialogMessage
            ' Group and task numbers are written 1-based, so the first task of the first group is
            ' logged as 1, 1.
            AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.WorkflowTaskEdit.ToString, SystemSettings.ActiveEditGroup + 1, SystemSettings.ActiveEditTask + 1, EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Name, sender.Text, strTaskName, strNew)
        End If

        TaskBut(SystemSettings.ActiveEditGroup)(SystemSettings.ActiveEditTask).Update()

    End Sub

    ''' <summary>
    ''' Reverts the most recent setting change of the active task. The Undo button is enabled only
    ''' while this task's Undolist has entries, and any exception is logged by the Catch.
    ''' </summary>
    Private Sub Undo(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.TabViewSwitch.ToString, sender.Text)

            Dim ListPos As Int32 = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist.Count - 1
            Dim UndoEntry As String = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist(ListPos).ToString
            ' The entry is removed before it is applied, so an exception further on still drops it
            ' from the list.
            EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist.RemoveAt(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist.Count - 1)

            ' Entries have the form "index,value". An index of "T" marks a tool change; any other
            ' index is a variable index and must convert with CInt.
            Dim VarIndex As String = SysTools.GetSplit(0, UndoEntry, ",", False)
            Dim PrevValue As String = SysTools.GetSplit(1, UndoEntry, ",", False)
            ' CurValue keeps the restored value for the audit record. For tool entries,
            ' cur_varname and cur_varvalue are never assigned.
            Dim CurValue As String = PrevValue
            Dim cur_varname As String
            Dim cur_varvalue As String

            If VarIndex = "T" Then
                If PrevValue <> "" Then
                    ' Tool values are split on "|", and field 1 is the serial number.
                    Dim SNo As String = SysTools.GetSplit(1, PrevValue, "|", False)
                    Dim ToolName As String = Editor.GetToolNameFromSNo(SNo, EnumToolType.PartHandler)
                    ButTool.AuxFont = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Regular)
                    ' A lookup result equal to the PartHandler type name counts as no named tool.
                    ' The button shows the prompt and the raw tag instead.
                    If ToolName <> EnumToolType.PartHandler.ToString Then
                        ButTool.Text = ToolName
                        ButTool.Tag = PrevValue
                        ButTool.AuxText = "SNo: " & SysTools.GetSplit(1, PrevValue, "|", False)
                    Else
                        ButTool.Text = "Select a tool"
                        ButTool.Tag = PrevValue.Trim("|"c)
                        ButTool.AuxText = CStr(ButTool.Tag)
                    End If
                    EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolSerialNo = SNo
                    EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolName = Editor.GetToolNameFromSNo(SNo, EnumToolType.PartHandler)
                ElseIf PrevValue = "" Then
                    ButTool.Text = "Select a tool"
                    ButTool.AuxText = ""
                    ' Keeps the part of the tag before the first "|" and drops the serial number.
                    ' For example, "A|123" becomes "A".
                    ButTool.Tag = SysTools.GetSplit(0, ButTool.Tag.ToString, "|", False) & PrevValue
                    EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolSerialNo = PrevValue
                    EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolName = ""
                End If
                ValidateMe(SystemSettings.ActiveEditGroup, -1, False, Nothing, False, False)
                UpdateVarsDisplay(PrevValue)
            Else

                Dim VI As Integer = CInt(VarIndex)
                Dim ip As Integer
                ' If no displayed variable has this index, ip stays 0 and the subgroup search
                ' starts from the first button.
                For i = 0 To TaskVariables.Count - 1
                    If TaskVariables(i).VarIndex = VI Then
                        cur_varname = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(TaskVariables(i).VarIndex).Name
                        cur_varvalue = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(TaskVariables(i).VarIndex).Value
                        butVars(i).AuxText = PrevValue
                        TaskVariables(i).Value = PrevValue
                        TaskVariables(i).HasChanges = True
                        EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(TaskVariables(i).VarIndex).Value = PrevValue
                        If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(TaskVariables(i).VarIndex).DataType <> EnumDataType.Image Then ValidateVars(SystemSettings.ActiveEditGroup)
                        ip = i
                        Exit For
                    End If
                Next
                Dim sti As Integer = -1
                ' Walks upward from the restored variable to the nearest PopUpSubgroup header and
                ' refreshes that header's summary text.
                For i = ip To 0 Step -1
                    If TaskVariables(TaskVariables(i).VarIndex).DataType = EnumDataType.PopUpSubgroup Then
                        Dim UndoVarDispl As String = TaskVariables(TaskVariables(i).VarIndex).Display.ToString
                        If UndoVarDispl.ToUpper <> "NONE" Then
                            butVars(i).Aux2Text = TaskVariables.Find(Function(x) x.VarIndex = UndoVarDispl).UndoValue.ToString
                        Else
                            butVars(i).Aux2Text = ""
                        End If
                        If TaskVariables(TaskVariables(i).VarIndex).IsExpanded Then sti = i
                        Exit For
                    End If
                Next

                ' AdjustVariables runs after the value is written back, so any logic-dependent
                ' formatting below sees the restored value.
                EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).AdjustVariables()
                If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables.Contains(EnumVarName.IsShakeYAxisEnabled) Then
                    If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(TaskVariables(VI).VarIndex).WithLogic Then FormatVariables(TaskVariables(VI).FunctionGroup, True)
                End If

                ' A subgroup that was expanded before the undo is expanded again. The counter is
                ' then decremented, as RestoreAll also does after each ExpandSubgroup.
                If sti > -1 Then
                    EditorVariables.ExpandSubgroup(butVars(sti))
                    expanded_VariableGoups -= 1
                End If

            End If

            ' Without a tool there are no settings to edit, so every variable button is hidden.
            If ButTool.Text = "Select a tool" Then
                With EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask)
                    For i = 0 To butVars.Count - 1
                        butVars(i).Hide()
                    Next
                End With
            End If

            UpdateUndoButs()

            ' The workflow is saved before the audit record is written, so the undo is logged only
            ' if saving did not throw.
            SaveWorkflow(eSaveType.Undo)

            AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.WorkflowTaskEdit.ToString, SystemSettings.ActiveEditGroup + 1, SystemSettings.ActiveEditTask + 1, EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Name, cur_varname, cur_varvalue, CurValue)
        Catch ex As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Enables Undo only for a non-empty task undo list. Function buttons 1 and 2 are enabled only
    ''' when the task has a tool serial number, and null menu entries are skipped.
    ''' </summary>
    Private Sub UpdateUndoButs()

        If IsNothing(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist) OrElse _
           EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist.Count <= 0 Then
            butUndo.Enabled = False
        Else
            butUndo.Enabled = True
        End If

        If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolSerialNo <> "" Then
            If Not IsNothing(FuncVarsMenu(1)) Then ButVarsFunc(1).Enabled = True
            If Not IsNothing(FuncVarsMenu(2)) Then ButVarsFunc(2).Enabled = True
        Else
            If Not IsNothing(FuncVarsMenu(1)) Then ButVarsFunc(1).Enabled = False
            If Not IsNothing(FuncVarsMenu(2)) Then ButVarsFunc(2).Enabled = False
        End If

        ButRestoreAll.Enabled = False
        For i = 0 To EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables.Count - 1
            ' Only variables with FunctionIndex above 0.5 (1 and up for whole values) can enable
            ' Restore All. Variables(i) is compared with TaskVariables(i) at the same position.
            If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(i).FunctionIndex > 0.5D Then
                If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(i).Value <> TaskVariables(i).DefaultValue Then
                    ButRestoreAll.Enabled = True
                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Task-list undo uses the group's SysGroupData list but shares butUndo with the per-task
    ''' setting undo.
    ''' </summary>
    Private Sub UpdateUndoTaskListButs()
        If IsNothing(SysGroupData(SystemSettings.ActiveEditGroup).UndoList) OrElse _
           SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Count <= 0 Then
            butUndo.Enabled = False
        Else
            butUndo.Enabled = True
        End If

        butUndo.Update()

    End Sub

    Private Sub RestoreAll(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim i As Integer

        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.TabViewSwitch.ToString, sender.Text)

        FrmDialog.DisplayMessage("This will restore all the settings to their default values", "Cancel|OK", Me, "Cannot undo these changes", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
        FrmDialog.ShowDialog(Me)
        ' Only Cancel aborts. Any other reply goes on to reset every setting.
        If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then Exit Sub

        Dim expanded_VarGroups As New List(Of Integer)
        For i = 0 To TaskVariables.Count - 1
            ' Subgroup headers keep their own value. Only their summary text is refreshed from the
            ' default of the variable named by Display.
            If TaskVariables(TaskVariables(i).VarIndex).DataType = EnumDataType.PopUpSubgroup Then
                Dim VarDispl As String = TaskVariables(TaskVariables(i).VarIndex).Display.ToString
                If VarDispl.ToUpper <> "NONE" Then
                    butVars(i).Aux2Text = TaskVariables.Find(Function(x) x.VarIndex = VarDispl).DefaultValue.ToString
                Else
                    butVars(i).Aux2Text = ""
                End If
                If TaskVariables(TaskVariables(i).VarIndex).IsExpanded Then expanded_VarGroups.Add(i)
            Else
                TaskVariables(i).Value = TaskVariables(i).DefaultValue
                butVars(i).AuxText = TaskVariables(i).Value
                ' HasChanges is cleared here, whereas Undo sets it to True.
                TaskVariables(i).HasChanges = False
                EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables(TaskVariables(i).VarIndex).Value = TaskVariables(i).DefaultValue
            End If
        Next

        ' Expanded subgroups are reopened only after AdjustVariables has applied the defaults.
        EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).AdjustVariables()
        For i = 0 To expanded_VarGroups.Count - 1
            EditorVariables.ExpandSubgroup(butVars(expanded_VarGroups(i)))
            expanded_VariableGoups -= 1
        Next

        If Not IsNothing(UndoList) AndAlso Not IsNothing(UndoList(SystemSettings.ActiveEditGroup)) Then
            UndoList(SystemSettings.ActiveEditGroup) = Nothing
        End If
        If Not IsNothing(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist) Then
            EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist.Clear()
        End If
        butUndo.Enabled = False
        ButRestoreAll.Enabled = False

        ValidateVars(SystemSettings.ActiveEditGroup)

        AuditTrailsModel.ReportAction("Edit Record", "Workflow", EnumAuditEventLabel.WorkflowRestoreAll.ToString, String.Format("Restored all variables to default values for the tool: '{0}' in task: '{1}'", EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolName, EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Name))

    End Sub

    Sub LockedButListFunc_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)

    End Sub

    Sub ButListFunc_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        sender.Update()
        ' The case labels are upper-case, so a button matches only if Unify returns its text in
        ' upper case.
        Select Case SysTools.Unify(sender.Text)
            Case "CLOSE".ToUpper
                If selected_ListTask IsNot Nothing Then
                    Skin_1.Skin.Editor.ListEditor.Set_TaskButton_UnSelected(selected_ListTask)
                    selected_ListTask = Nothing
                    pnlListInfo.Visible = False
                    ButListInfo.HLState = False
                End If

                sender.HLState = False
                Do_TaskEditClose(True)

                Hide_ButListInfo()
                pnlMsg.Visible = False

                Refresh()

                If NeedToValidate Then
                    ValidateMe(-1, -1, True, Nothing, True, False)
                End If

                LockTasks(-1)
                EnableHeader(True)


            Case "ADD TASK".ToUpper
                Do_AddTask(True, Nothing)
                sender.HLState = False

            Case "INSERT TASK".ToUpper
                Do_InsertTask(True, WFlowEditType.InsertTask, "", "")
                sender.HLState = False

            Case "DELETE TASK".ToUpper
                Do_DeleteTask(True, Nothing, "")
                sender.HLState = False


            Case "DUPLICATE TASK".ToUpper
                DuplicateTask(SystemSettings.ActiveEditGroup, SystemSettings.ActiveEditTask)
                sender.HLState = False

            ' At the first task the target index is -1, and at the last task it is one past the
            ' end. SwapTasks receives these values unchanged.
            Case "MOVE ▲".ToUpper
                SwapTasks(SystemSettings.ActiveEditGroup, SystemSettings.ActiveEditTask, SystemSettings.ActiveEditTask - 1)
                sender.HLState = False

            Case "MOVE ▼".ToUpper
                SwapTasks(SystemSettings.ActiveEditGroup, SystemSettings.ActiveEditTask, SystemSettings.ActiveEditTask + 1)
                sender.HLState = False

        End Select


        ' Runs for every button, including text that matched no case.
        sender.Update()

        UpdateListFuncButs()
        UpdatePageMenu()


    End Sub

#Region "Button Functions"

    ''' <summary>
    ''' Records one task-list change (Delete, Insert or add) for the active group. The list is
    ''' created on first use.
    ''' </summary>
    Private Sub AddTaskListUndo(ByVal UndoType As String, ByVal UndoPos As Int32, ByVal UndoTask As String, Optional ByVal Undodata As wfTaskBase = Nothing)
        Dim CurUndo As New TaskUndo
        CurUndo.UndoTaskData = New wfTaskBase
        CurUndo.UndoType = UndoType 'Delete,Insert,add
        CurUndo.UndoPos = UndoPos
        CurUndo.Undotask = UndoTask

        ' The task data is cloned into a new wfTaskBase instead of storing the caller's object.
        If Not IsNothing(Undodata) Then CurUndo.UndoTaskData.ShallowClone(Undodata)

        If IsNothing(SysGroupData(SystemSettings.ActiveEditGroup).UndoList) Then
            SysGroupData(SystemSettings.ActiveEditGroup).UndoList = New List(Of TaskUndo)
        End If

        SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Add(CurUndo)
        Undodata = Nothing

        ' The list always holds at least one entry after Add, so Undo is always enabled here.
        If SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Count > 0 Then butUndo.Enabled = True

    End Sub

    ''' <summary>
    ''' strUndo must follow the "index,value" format that Undo parses. "T" as the index marks a tool
    ''' entry.
    ''' </summary>
    Private Sub AddUndo(ByVal strUndo As String)
        If IsNothing(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist) Then EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist = New ArrayList
        EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Undolist.Add(strUndo)
        UpdateUndoButs()

    End Sub

#End Region

    ''' <summary>
    ''' Zero tasks are sized as one, so an empty group still gets one row. Example: 3 tasks, height
    ''' 40, spacing 5 gives 3 * 45 + 5 = 140.
    ''' </summary>
    Private Function SetTaskHeight(ByVal MaxTasks As Integer) As Integer

        If MaxTasks = 0 Then MaxTasks = 1
        Return MaxTasks * (SystemSettings.TasKButHeight + SystemSettings.TaskSpacing) + SystemSettings.TaskSpacing

    End Function

End Class
