Imports daltaRa.Common
Imports daltaRa.Common.ToolData
Imports daltaRa.Tasks.Common
Imports daltaRa.Common.TaskData
Imports daltaRa.Workflow
Imports daltaRa.Common.EnumGroups
Imports daltaRa.Common.EnumTaskButton
Imports daltaRa.Common.EnumDeckGroup
Imports daltaRa.Data.SysData
Imports daltaRa.Data.SysData.UofW
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Common.EnumVarButton
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.Commands
Imports System.Math
Imports System.Drawing
Imports daltaRa.Declarations

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form


#Region "Tool Setup"

    Private Sub ButTool_Click(ByVal sender As but_ListButton, ByVal e As System.Windows.Forms.MouseEventArgs)

        Try
            Button_Flash.FlashText(ButTool, 0, Nothing, Nothing, False)
            Common.Msg.dialogMessage = ""

            'Init local vars
            Dim CurrentTask As wfTaskBase = Nothing
            Dim TaskType As EnumToolType
            Dim OptionTypes As New List(Of EnumToolType)
            Dim OptionDeck_Type As EnumToolType
            Dim OptionDeckGroups As New List(Of TaskData.EditControl)
            Dim CurrentToolSN As String = String.Empty
            Dim CurrentToolClass As String = String.Empty
            Dim CurrentToolName As String = String.Empty
            Dim CurrentToolType As EnumToolType
            Dim CurrentTool As Database.DbTool = Nothing
            Dim NewToolSerialNo As String = String.Empty
            Dim NewToolClassID As String = String.Empty
            Dim NewToolName As String = String.Empty
            Dim SameToolType As String = String.Empty
            Dim ToolChanged As Boolean = False
            Dim ToolInfo As String = String.Empty
            Dim ExpiredToolSiWarningMessage As String
            Dim input_DeckType As String = String.Empty
            Dim aux_DeckType As String = String.Empty
            Dim output_DeckType As String = String.Empty
            Dim Form As Deck_Tools

            CommandBase.CreateGenericTool("", False, True)
            CurrentTask = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask)

            'Check Tool Type
            TaskType = EnumToolType.None
            TaskType = CurrentTask.ToolType
            OptionTypes = CurrentTask.ToolType_Options
            OptionDeckGroups = CurrentTask.EditControl_Options
            If CurrentTask.TaskType = EnumTaskType.WorkFlowStep Then OptionTypes.Remove(EnumToolType.Repipette_On_Span16) ' Remove Repipette On Span16 as WFS should not have access to it

            If OptionDeckGroups.Contains(EditControl.Input_DeckArea) Then

                ' Each deck type is the rack class type with spaces removed; it stays empty when
                ' the area is not offered, the index is 0 or below, or no group is set.
                If CurrentTask.InputGroupIndex > 0 Then
                    If Not IsNothing(CurrentTask.InputDeckGroup) Then
                        input_DeckType = UofW.RackClasses.GetSingle(CurrentTask.InputDeckGroup.RackClassID).Type.Replace(" ", "")
                    End If
                End If

            End If
            If OptionDeckGroups.Contains(EditControl.Aux_DeckArea) Then

                If CurrentTask.AuxGroupIndex > 0 Then
                    If Not IsNothing(CurrentTask.AuxDeckGroup) Then

                        aux_DeckType = UofW.RackClasses.GetSingle(CurrentTask.AuxDeckGroup.RackClassID).Type.Replace(" ", "")
                    End If
                End If

            End If
            If OptionDeckGroups.Contains(EditControl.Output_DeckArea) Then

                If CurrentTask.OutputGroupIndex > 0 Then

                    If Not IsNothing(CurrentTask.OutputDeckGroup) Then

                        output_DeckType = UofW.RackClasses.GetSingle(CurrentTask.OutputDeckGroup.RackClassID).Type.Replace(" ", "")
                    End If
                End If
            End If

            CurrentToolSN = CurrentTask.ToolSerialNo
            CurrentToolClass = CurrentTask.ToolClassID
            CurrentToolName = CurrentTask.ToolName
            CurrentToolType = CurrentTask.ToolType

            ' Does current tool exist
            If Not CurrentToolSN = String.Empty Then
                CurrentTool = UofW.Tools.GetSingle(CurrentToolSN)
            End If

            Dim previousToolRequiresRegistration = False
            ' When the task requires a registered tool, the user is shown the current tool's type
            ' and max volume before choosing a replacement.
            If CurrentTask.Variables.Contains(EnumVarName.Requires_Registered_Tool.ToString()) Then
                Dim previousToolRequiresRegistrationVariable = CurrentTask.Variables(EnumVarName.Requires_Registered_Tool).Value
                If previousToolRequiresRegistrationVariable = "Yes" Then
                    previousToolRequiresRegistration = True
                    If Not IsNothing(CurrentTool) Then
                    ExpiredToolSiWarningMessage = String.Format(
                    "{2}Registered Tool Replacement Warning{2}________________________________________________________{2}{2}" &
                    "The currently selected Task requires a Serial Numbered Tool.{2}{2}" &
                    "Ensure the Tool you are about to select is of TYPE: {2}" & "→  " & AppGlobals.O_DQ & "{0}" & AppGlobals.C_DQ & "{2}{2}" &
                    "And has a VOLUME of: {2}" & "→  " & AppGlobals.O_DQ & "{1}ul" & AppGlobals.C_DQ & "." & "{2}{2}" &
                    "Selecting a different TYPE and/or VOLUME will" & "{2}" & "clear all settings for the currently selected task.",
                            GetToolTypeDescriptionFromEnum(Database.UofW.UofWork.ToolClasses.GetSingle(CurrentTool.ToolClassID).ToolType),
                            Database.UofW.UofWork.ToolClasses.GetSingle(CurrentTool.ToolClassID).MaxVolume, Environment.NewLine)
                    Messages.ShowMessage(ExpiredToolSiWarningMessage, "OK", Me)
                    End If
                End If
            End If
            Form = New Deck_Tools
            Form.LoadFormSelect(Me, OptionTypes, CurrentTool, Data_Display.Scanned, previousToolRequiresRegistration)
            ' The header is hidden only while the modal tool dialog is open.
            Header_new.Hide()
            Form.ShowDialog()
            Form.Dispose()
            Form = Nothing
            Header_new.Show()
            ToolInfo = Common.Msg.dialogMessage

            '' Set this to the id returned OR the existing ID (NO changes)
            If Common.Msg.dialogMessage.Contains(":") = True Then
                If IsNumeric(GetSplit(0, Common.Msg.dialogMessage, ":", False)) = True Then
                    NewToolSerialNo = GetSplit(1, Common.Msg.dialogMessage, ":", False)
                    NewToolClassID = GetSplit(0, Common.Msg.dialogMessage, ":", False)
                End If
            ElseIf Common.Msg.dialogMessage <> "" Then
                NewToolSerialNo = Common.Msg.dialogMessage
                NewToolClassID = ""
                If NewToolSerialNo <> "" AndAlso UofW.Tools.ContainsSerialNo(NewToolSerialNo) Then NewToolClassID = UofW.Tools.GetSingle(NewToolSerialNo).ToolClassID
            Else  '' NO Change
                NewToolSerialNo = CurrentToolSN
                NewToolClassID = CurrentToolClass
            End If

            ' An empty serial here means nothing was chosen, so the task is left untouched.
            If NewToolSerialNo = "" Then Exit Sub

            ' Unregistered serials are rejected before any task field changes.
            If UofW.Tools.ContainsSerialNo(NewToolSerialNo) Then
                CurrentTool = UofW.Tools.GetSingle(NewToolSerialNo, False)
                NewToolName = CurrentTool.Name
            Else
                Messages.DispMsg("Selected Tool is not registered", "Ok", Nothing)
                Exit Sub
            End If

            ' Tool set to none / cancel
            If CurrentToolClass = String.Empty Then CurrentToolType = EnumToolType.None

            ' Get tool setting data
            OptionDeck_Type = UofW.Tools.GetSingle(NewToolSerialNo).ToolClass.ToolType

            ' Clear ready flag  when tool not same
            If Not NewToolSerialNo = CurrentToolSN Then
                ' Any DeckGroups selected for this task?
                If OptionDeck_Type <> EnumToolType.None AndAlso CurrentToolType <> OptionDeck_Type Then
                    ' Reset Deck Groups IF Changed and NOT  EnumControlOption.DeckGroups
                    If Not OptionDeckGroups.Contains(EditControl.DeckGroups) Then
                        Dim strWarningMessage As String = String.Empty
                        If AnyDeckGroupsSelected(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask)) Then
                            'the warning message must be modified based on the type of selected tool compare to the options of toolTypes
                            'for this task. So far we handled two cases. Deck grounp or consumble, and serial numbered tool
                            If CurrentToolType = EnumToolType.None AndAlso OptionTypes.Count > 1 Then
                                strWarningMessage = String.Format("The deck groups have been selected before selecting the tool. If the selected deck groups are incompatible with the selected tool '{0}', you would need to re-select the deck groups for the task.",
                            UofW.Tools.GetSingle(NewToolSerialNo).Name_SafeGet())
                            ElseIf CurrentToolType <> EnumToolType.None Then ' for changing between serial numbered tools with different toolType
                                strWarningMessage = String.Format("Selecting the '{0}' tool requires deck groups in this task to be reset",
                             UofW.Tools.GetSingle(NewToolSerialNo).Name_SafeGet()) 'in case tool type equal to none, there is no need for this warning message
                            End If
                        End If

                        If strWarningMessage IsNot String.Empty Then
                            FrmDialog.DisplayMessage(strWarningMessage, "OK|Cancel", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                            FrmDialog.ShowDialog(Me)
                            ' Cancel leaves the task unchanged, because nothing has been written
                            ' to it yet.
                            If Common.Msg.dialogReply = DialogResult.Cancel Then
                                Exit Sub
                            End If
                        End If

                        ' The task's type is set before the compatibility check, so deck group
                        ' usage is recalculated against the new type.
                        EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolType = CurrentTool.ToolClass.ToolType
                        UpdateTaskDeckGroupsCompatibilityByToolType(CurrentTask, NewToolClassID)
                    End If
                End If
                needToSave = True
                Dim previousTool = UofW.Tools.GetSingle(CurrentToolSN) 'put it here because current variable changes above
                ' Validation is needed when the tool class changes, or when the class stays the
                ' same but the tool being replaced had expired conformance.
                If Not CurrentToolClass = NewToolClassID Then
                    ToolChanged = True
                    NeedToValidate = True
                Else
                    If PreviousToolExpired(previousTool) Then
                        NeedToValidate = True
                    Else
                        NeedToValidate = False
                    End If
                End If

                ' Each tool is added to WF_Tools once, even when several tasks use it.
                If Not WF_Tools.Contains(CurrentTool) Then
                    WF_Tools.Add(CurrentTool)
                End If
                ' This must run after NeedToValidate is set above; it can only raise it to True,
                ' and calling it earlier would let the class and expiry checks overwrite it.
                ForceRequiresRegisteredToolToNo(CurrentTask, NewToolSerialNo)

                Button_Flash.FlashText(ButTool, 0, Nothing, Nothing, False)
                CommandBase.ToolSerialNo(NewToolSerialNo)
                EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolSerialNo = NewToolSerialNo
                EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolClassID = NewToolClassID
                EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolName = NewToolName
                EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolType = CurrentTool.ToolClass.ToolType
                EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolCanLock = ToolEditor.CheckToolCanLock(CurrentTool, wfID, ActiveEditGroup, ActiveEditTask)
                ' The tool is locked only when CheckToolCanLock returns ToolCanLockAndLock; every
                ' other result unlocks it.
                If EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolCanLock = LockStatus.ToolCanLockAndLock Then EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolLocked = True Else EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolLocked = False

                ' An empty previous serial is audited as an assignment; otherwise the old and new
                ' tool are both recorded as a change.
                If CurrentToolSN = String.Empty Then
                    AuditTrailsModel.ReportAction(
                        "Edit Record",
                        EditWorkFlow.Name, EnumAuditEventLabel.wf_Tool_Assigned.ToString(),
                                              CurrentTask.Name, NewToolName, NewToolSerialNo)
                Else
                    AuditTrailsModel.ReportAction(
                        "Edit Record",
                        EditWorkFlow.Name, EnumAuditEventLabel.wf_Tool_Changed.ToString(),
                                              CurrentTask.Name, CurrentToolName, CurrentToolSN,
                                              NewToolName, NewToolSerialNo)
                End If

                ' Variables are cleared and rebuilt only when the class changes, and the panel
                ' scrolls back to the top so the new list starts visible.
                If ToolChanged = True Then
                    EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).Variables.Clear()
                    pnlVarsScroll.Top = 0


                    LoadTaskVariables(ActiveEditGroup, ActiveEditTask, True)
                    AdjustVariables(ActiveEditGroup, -1, -1)
                End If

                ' if this is a WorkFlow Step change cfor any cTools in the group as well
                If (CurrentTask.TaskType = EnumTaskType.WorkFlowStep And (CurrentTask.CommonToolStatus = EnumCommonToolStatus.IsFirst Or CurrentTask.CommonToolStatus = EnumCommonToolStatus.NotDefined)) Then
                    Dim i As Integer = 0
#Region "Update all cTools server information"
                    ' The loop starts at ActiveEditTask + 1, so the active task is never
                    ' rewritten. It stops after the sibling marked IsLast or at MaxTasks. Only
                    ' serial, class and name are copied; siblings are re-checked and reloaded only
                    ' when the tool class changed.
                    If ActiveEditTask < SysGroupData(ActiveEditGroup).MaxTasks Then
                    Do
                        i += 1
                        Dim nextTaskIndex As Integer = ActiveEditTask + i 'Participates in condition checking

                        '' New code to set the CommonToolID tool info to all the other common tools in the workflowstep
                        With EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(nextTaskIndex)
                            ' A sibling is updated only when it is a common tool and accepts the
                            ' active task's new tool type.
                            If .CommonTool AndAlso .ToolType_Options.Contains(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolType) Then ' Subsequent (common tool?) tool is same type as the first 'ActiveEditTask'

                                .ToolSerialNo = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolSerialNo
                                .ToolClassID = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolClassID
                                .ToolName = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolName
                                If ToolChanged Then
                                    UpdateTaskDeckGroupsCompatibilityByToolType(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(nextTaskIndex), .ToolClassID)

                                    .Variables.Clear()

                                    LoadTaskVariables(ActiveEditGroup, nextTaskIndex, True)
                                    AdjustVariables(ActiveEditGroup, nextTaskIndex, -1)
                                End If
                            End If
                        End With
                        ' Exit loop when last common tool has been updated  TFS 148
                    Loop Until (EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask + i).CommonToolStatus = EnumCommonToolStatus.IsLast OrElse ActiveEditTask + i = SysGroupData(ActiveEditGroup).MaxTasks)
                    End If
#End Region

                End If

                If NeedToValidate Then
                    ValidateMe(ActiveEditGroup, -1, True, Nothing, False, True)
                End If

                If needToSave Then
                    Me.SaveWorkflow(Common.eSaveType.Safe)
                End If
                ' This only matches when the dialog returned a plain serial; the "classID:serial"
                ' form never equals the stored serial.
                If CurrentTask.ToolSerialNo = Common.Msg.dialogMessage Then pnlVarsScroll.Enabled = True

                If ToolChanged = True And Not CurrentTask.ToolSerialNo = CurrentToolSN Then
                    If CurrentTask.CommonToolStatus < 0 Then
                        If GroupVisible.IsSkipped(CurrentTask.OutputGroupIndex) Then
                            CurrentTask.OutputGroupIndex = -1
                        Else
                            ' A negative CommonToolStatus resets the output index to Abs(index -
                            ' 100), e.g. 103 becomes 3 and 40 becomes 60, unless that group is
                            ' skipped, in which case it becomes -1.
                            CurrentTask.OutputGroupIndex = Math.Abs(CurrentTask.OutputGroupIndex - 100)
                        End If
                        CurrentTask.CommonToolStatus = EnumCommonToolStatus.None
                    End If
                End If

                ' A class change rebuilds the group, variables and display; the same class only
                ' refreshes the display.
                If ToolChanged = True Then
                    Reset_EditGroup_Vars(CurrentTask)
                    UpdateTaskGroup(ActiveEditGroup, False, True, ToolChanged)
                    CreateVariables(Nothing)
                    DisplayVars(False)
                    EditorVariables.DisplayGroupedVars()
                    UpdateVarsDisplay(CurrentTask.ToolSerialNo)
                Else
                    DisplayVars(True)
                End If

            Else
                ForceRequiresRegisteredToolToNo(CurrentTask, NewToolSerialNo)
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Function PreviousToolExpired(previousTool As Database.DbTool) As Boolean
        If Not IsNothing(previousTool) Then
            ' Expired means expiry is required, an expiry is set (> 0) and its DateTime ticks are
            ' not after now. A Nothing tool is never expired.
            If previousTool.ConformanceExpiryRequired AndAlso previousTool.ConformanceExpiry > 0 AndAlso Not previousTool.ConformanceExpiry > DateTime.Now.Ticks Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub ForceRequiresRegisteredToolToNo(ByRef task As wfTaskBase, ByVal serialNumber As String)
        If task.Variables.Contains(EnumVarName.Requires_Registered_Tool) Then
            ' A serial containing "#" forces Requires_Registered_Tool to "No" and reformats its
            ' function group. If the value is still "Yes", validation is required.
            If serialNumber.Contains("#") Then
                Dim requireToolRegistrationVariable = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).Variables.GetSingle(EnumVarName.Requires_Registered_Tool.ToString())
                requireToolRegistrationVariable.Value = "No"
                FormatVariables(task.Variables(requireToolRegistrationVariable.VarIndex).FunctionGroup, True)
            End If
            If task.Variables(EnumVarName.Requires_Registered_Tool).Value = "Yes" Then
                NeedToValidate = True
            End If
        End If
    End Sub

    Private Function UpdateTaskDeckGroupsCompatibilityByToolType(ByVal task As wfTaskBase, ByVal toolClassID As String)
        ' Transfer_Channel and Transfer_Head tools clear an assigned aux deck group (index -1).
        If task.EditControl_Options.Contains(EditControl.Aux_DeckArea) _
                        AndAlso (UofW.ToolClasses.GetSingle(toolClassID).ToolType = EnumToolType.Transfer_Channel Or
                            UofW.ToolClasses.GetSingle(toolClassID).ToolType = EnumToolType.Transfer_Head) Then
            If Not IsNothing(task.AuxDeckGroup) Then
                task.AuxGroupIndex = -1
            End If
        End If

        If task.EditControl_Options.Contains(EditControl.Repipette_Control_Deck_1_Area) Then
            task.EditControl(True)
        End If

        ' Runs last, after any group index has changed, so deck group usage reflects the new
        ' assignments.
        Editor.ReSetDeckGroupUsed()
    End Function

    Private Function AnyDeckGroupsSelected(ByVal task As wfTaskBase) As Boolean

        ' A required group counts as selected at index 0 or above.
        If Editor.DeckGroupRequired(EnumGroupType.In_Cont, task.GroupNo, task.TaskNo, False) AndAlso task.InputGroupIndex > -1 Then Return True
        If Editor.DeckGroupRequired(EnumGroupType.Aux_Cont, task.GroupNo, task.TaskNo, False) AndAlso task.AuxGroupIndex > -1 Then Return True

        If Editor.DeckGroupRequired(EnumGroupType.Out_Cont, task.GroupNo, task.TaskNo, False) AndAlso task.OutputGroupIndex > -1 Then Return True
        Return False
    End Function

    Private Sub ButToolLock_Click(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim tool As Database.DbTool
        Dim [SET] As Boolean = True

        tool = SysData.UofW.Tools.GetSingle(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolSerialNo)
        Dim toolIsLocked As Boolean = EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolLocked
        If toolIsLocked = False Then
            EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolLocked = True
            ButToolLock.Text = "Ï"

            ' Locking applies to every task in the workflow that uses the same serial.
            UpdateTaskToolLocks(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolSerialNo, True)
        Else
            ' [SET] is always True, so a locked tool is always unlocked here.
            If toolIsLocked = [SET] Then
                EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolLocked = False
                ButToolLock.Text = "Ð"

                UpdateTaskToolLocks(EditWorkFlow.TaskGroups(ActiveEditGroup).Tasks(ActiveEditTask).ToolSerialNo, False)
            End If
        End If
        needToSave = True
    End Sub

    Private Sub UpdateTaskToolLocks(ByVal sNo As String, ByVal status As Boolean)

        ' Every group is scanned, so all tasks sharing a serial end up with the same lock state.
        ' An empty serial matches every task with no tool.
        For Each g As wfTaskGroup In EditWorkFlow.TaskGroups
            For Each t As wfTaskBase In g.Tasks
                If t.ToolSerialNo = sNo Then t.ToolLocked = status
            Next
        Next
    End Sub
#End Region
#Region "Setup the Variable collection"

    Private Sub LoadTaskVariables(ByVal group_Index As Integer, ByVal task_Index As Integer, Optional ByVal Reload As Boolean = False)

        ' Has this task been setup 
        Dim G1, G2 As Integer
        Dim T, T1, T2 As Integer

        ' Group -1 covers groups 0 to TaskGroup_Max inclusive. Either index at -1 covers tasks 0
        ' to MaxTasks inclusive in each group.
        If group_Index > -1 Then
            G1 = group_Index
            G2 = G1
        Else
            G1 = 0
            G2 = TaskGroup_Max
        End If

        For G As Integer = G1 To G2

            If group_Index = -1 Or task_Index = -1 Then
                T1 = 0
                T2 = SysGroupData(G).MaxTasks
            Else
                T1 = task_Index
                T2 = task_Index
            End If

            For T = T1 To T2
                ' TFS182, Saved Variable lost after reopen the edited workflow.
                If IsEmptyList(EditWorkFlow.TaskGroups(G).Tasks(T).Variables) Or EditWorkFlow.TaskGroups(G).Tasks(T).Variables.Count = 0 Or Reload Then
                    EditWorkFlow.TaskGroups(G).Tasks(T).Reloadvariables = True
                    EditWorkFlow.TaskGroups(G).Tasks(T).LoadVariables()
                End If

                Reset_EditGroup_Vars(EditWorkFlow.TaskGroups(G).Tasks(T))

            Next
        Next

    End Sub

#End Region
    Public Sub butTaskList_Click(ByVal sender As but_ListButton, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' A double click is ignored here; butTaskList_DoubleClick handles it.
        If Not IsNothing(e) AndAlso e.Clicks = 2 Then
            Return
            ' Do nothing with DblClick
        Else
            ' Mark selected/De-select all others

            On Error Resume Next

            ' Clicking the selected button deselects it; clicking another one moves the selection
            ' and restores the previous button's look.
            If sender Is selected_ListTask Then
                Skin.Editor.ListEditor.Set_TaskButton_UnSelected(sender)
                selected_ListTask = Nothing
                ButListInfo.AsHelpButton = True
            Else
                Skin.Editor.ListEditor.Set_TaskButton_Selected(sender)

                If Not selected_ListTask Is Nothing Then
                    selected_ListTask.HLState = False
                    Skin.Editor.ListEditor.Set_TaskButton_UnSelected(selected_ListTask)
                End If
                selected_ListTask = sender
                ButListInfo.AsHelpButton = False
                If Declarations.HelpInfo_Active Then
                    ListHelpForm.ShowHelp_FromFile(selected_ListTask.Text, False)
                End If
            End If

            UpdateListFuncButs()
        End If
    End Sub

    Public Sub butTaskList_DoubleClick(ByVal sender As but_ListButton, ByVal e As System.Windows.Forms.MouseEventArgs)

        Try
            selected_ListTask = sender
            ' Double click - If no task in editor add to the end of the current group
            If Not selected_ListTask Is Nothing And selected_WFTask Is Nothing Then
                Do_AddTask(True, Nothing)
                Skin.Editor.ListEditor.Set_TaskButton_UnSelected(sender)
            Else
                ' Got TASK but No TaskView selected - Add TASK to END OF Task Group
                If Not selected_ListTask Is Nothing And Not selected_WFTask Is Nothing Then
                    Do_InsertTask(True, WFlowEditType.InsertTask, "", "")
                    Skin.Editor.ListEditor.Set_TaskButton_UnSelected(sender)
                End If
            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub SetUpSysGroupdata(ByVal G As Integer, ByVal t As Integer)

        ' The backup object is created once and reused; it takes a copy of the group before
        ' GroupIndex and MaxTasks are overwritten.
        If IsNothing(GroupDataBackUp) Then GroupDataBackUp = New Group_Data

        GroupDataBackUp.Clone(SysGroupData(G))

        SysGroupData(G).GroupIndex = G
        SysGroupData(G).MaxTasks = t

    End Sub

End Class
