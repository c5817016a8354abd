Imports daltaRa.Tasks.Common
Imports daltaRa.Workflow
Imports daltaRa.Common
Imports daltaRa.PresentationLayer.Models
Imports System.Text.RegularExpressions

Partial Public Class Editor_Workflow
    Inherits Form
    Implements iFormDisplay_New
    'Variables

    '''<summary>
    ''' Sets the tool propery for tasks who have "Inherit Tool" option selected.
    ''' </summary>
    ''' <param name="groupIndex"></param>
    ''' <remarks></remarks>
    Private Sub SetTaskInheritedTool(groupIndex As Integer, newToolClass As Boolean)
        Dim toolSerialNo As String = String.Empty
        Dim toolName As String = String.Empty
        Dim toolClassID As String = String.Empty
        Dim inheritTool_ToolType As ToolData.EnumToolType = Nothing
        Dim inheritTool_GroupIndex As Integer = -1
        Dim inheritTool_TaskIndex As Integer = -1
        Dim t0 As Integer = -1

        'Following loop looks for the start point of the group that has define tool...
        For taskIndex As Integer = 0 To SysGroupData(groupIndex).MaxTasks
            'If task definies common tool...then skip it...no need to set tool
            'If task do not respect "Inherit Tool" option...skip it
            If EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).CommonTool Then Continue For
            ' Only a task with its own tool can be a source: not a common tool, set to NoInherit,
            ' and with a tool serial.
            If EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).InheritTool <> ToolData.EnumInheritToolData.NoInherit Then Continue For

            'If task do not have tool selected then skip it (in previous versions, before that bug has been fixed, lot of workflows has corrupted
            'data for tasks that have not selected tool but expected to inherit it from next tasks)
            If EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).ToolSerialNo = Nothing Then Continue For

            ' In VB, comparing a String with Nothing is also true for "", so a task with an empty
            ' serial is skipped too and never becomes a source.
            toolSerialNo = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).ToolSerialNo
            toolClassID = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).ToolClassID
            toolName = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).ToolName
            inheritTool_ToolType = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).ToolType

            ' These are copied into InheritedToolInfo on every inheriting task, so each one points
            ' back to this source task.
            inheritTool_GroupIndex = groupIndex
            inheritTool_TaskIndex = taskIndex

            'We found first task that defined tool ToolSerialNo
            'Now assign this value to previous defined consecutive task
            'This loop handles previous tasks'ToolSerialNo property
            t0 = taskIndex
            Dim i As Integer
            Dim tempTask As wfTaskBase
            ' Walking backwards, tasks set to InheritTool take the tool of the next task that
            ' defines one, provided their ToolType_Options include its type.
            For i = t0 - 1 To 0 Step -1
                tempTask = EditWorkFlow.TaskGroups(groupIndex).Tasks(i)
                'Previous task is consecutive to group firstTask...able to inherit tool
                If tempTask.InheritTool = ToolData.EnumInheritToolData.InheritTool _
                                AndAlso tempTask.ToolType_Options.Contains(inheritTool_ToolType) Then
                    tempTask.ToolType = inheritTool_ToolType
                    tempTask.ToolSerialNo = toolSerialNo
                    tempTask.ToolClassID = toolClassID
                    tempTask.ToolName = toolName
                    With tempTask.InheritedToolInfo
                        .inheritTool_GroupIndex = inheritTool_GroupIndex
                        .inheritTool_TaskIndex = inheritTool_TaskIndex
                    End With

                    ' Deck groups and variables are reset only when the tool class changed;
                    ' otherwise only the tool fields are copied.
                    If newToolClass Then
                        'New Tool class...erase decks...refresh variables
                        UpdateTaskDeckGroupsCompatibilityByToolType(tempTask, tempTask.ToolClassID)
                        LoadTaskVariables(groupIndex, i, True)
                    End If
                ElseIf Not tempTask.InheritTool Then
                    Exit For
                End If
            Next

            'The following loop goes through tasks followig to the startpoint task of inherit-tool tasks
            For i = t0 + 1 To EditWorkFlow.TaskGroups(groupIndex).Tasks.Count - 1
                ' Walking forwards, tasks set to InheritNextTools take the tool of the source task
                ' before them, under the same tool type check.
                tempTask = EditWorkFlow.TaskGroups(groupIndex).Tasks(i)
                'Next task is consecutive to group firstTask...able to inherit tool
                If tempTask.InheritTool = ToolData.EnumInheritToolData.InheritNextTools _
                                AndAlso tempTask.ToolType_Options.Contains(inheritTool_ToolType) Then
                    tempTask.ToolType = inheritTool_ToolType
                    tempTask.ToolSerialNo = toolSerialNo
                    tempTask.ToolClassID = toolClassID
                    tempTask.ToolName = toolName
                    With tempTask.InheritedToolInfo
                        .inheritTool_GroupIndex = inheritTool_GroupIndex
                        .inheritTool_TaskIndex = inheritTool_TaskIndex
                    End With

                    If newToolClass Then
                        'New Tool class...erase decks...refresh variables
                        UpdateTaskDeckGroupsCompatibilityByToolType(tempTask, tempTask.ToolClassID)
                        LoadTaskVariables(groupIndex, i, True)
                    End If
                Else
                    ' The forward run ends at the first task that is not InheritNextTools or
                    ' cannot take this tool type, so one such task cuts off every later task from
                    ' this source.
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adjust the visibility,access of variables according to property values for all or selectedgroup,task
    ''' </summary>
    ''' <param name="group_index">if not mentioned ,all group varibles are checked else vars of only that group are checked</param>
    ''' <param name="task_index">if not mentioned ,all task variables are checked else vars of only that task are checked</param>
    ''' <remarks></remarks>
    Public Sub AdjustVariables(Optional ByVal group_index As Integer = -1, Optional ByVal task_index As Integer = -1, Optional ByVal LoadTask As Integer = -1)
        Dim t0 As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim currTask As wfTaskBase
        Dim currVar As wfTaskVariable
        Dim Var_List As New List(Of wfTaskVariable)

        ' -1 means every group from 0 to TaskGroup_Max. A task_index other than -1 is used in each
        ' group, e.g. (-1, 2) adjusts task 2 of every group.
        If group_index = -1 Then
            t0 = 0
            t1 = SystemSettings.TaskGroup_Max
        Else
            t0 = group_index
            t1 = group_index
        End If

        For g_index As Integer = t0 To t1
            If task_index = -1 Then
                t2 = 0
                t3 = SysGroupData(g_index).MaxTasks
            Else
                t2 = task_index
                t3 = task_index
            End If
            If Not IsNothing(EditWorkFlow) AndAlso Not IsNothing(EditWorkFlow.DeckGroups) Then
                For addr_index As Integer = t2 To t3
                    ' Tasks with no variable list, or an empty one, are skipped.
                    If Not IsNothing(EditWorkFlow.TaskGroups(g_index).Tasks(addr_index).Variables) Then
                        If EditWorkFlow.TaskGroups(g_index).Tasks(addr_index).Variables.Count > 0 Then
                            EditWorkFlow.TaskGroups(g_index).Tasks(addr_index).AdjustVariables()
                        End If
                    End If
                Next
            End If
            ' Descriptions are refreshed for every group in range, even when the workflow checks
            ' above fail.
            SetGroupDescriptions(g_index, -1)
        Next
    End Sub

    ''' <summary>
    ''' Deletes the given Selection button,TaskBUtton,Input,Outputand aux buttons
    ''' </summary>
    ''' <param name="G"></param>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    Private Sub RemoveTask(ByVal G As Integer, ByVal t As Integer, Optional ByVal LeaveSelBut As Boolean = False)
        ' Button slots are set to Nothing, not removed, so each button list keeps its length while
        ' Tasks loses one entry and task indices after t shift down against their buttons. Any
        ' exception is caught and dropped, so a failure partway leaves the earlier steps done.
        Try
            If Not LeaveSelBut Then ' optional if we want to keep the selection button
                If Not IsNothing(SelBut(G)(t)) Then
                    SelBut(G)(t).Visible = False
                    SelBut(G)(t) = Nothing
                End If
            End If

            If Not IsNothing(TaskBut(G)(t)) Then
                TaskBut(G)(t).Visible = False
                TaskBut(G)(t) = Nothing
            End If
            If ButtonExists(InputBut, G, t) Then
                InputBut(G)(t).Visible = False
                InputBut(G)(t) = Nothing
            End If
            If ButtonExists(AuxBut, G, t) Then
                AuxBut(G)(t).Visible = False
                AuxBut(G)(t) = Nothing
            End If
            If ButtonExists(OutputBut, G, t) Then
                OutputBut(G)(t).Visible = False
                OutputBut(G)(t) = Nothing
            End If

            ' And remove the task
            EditWorkFlow.TaskGroups(G).Tasks(t) = Nothing
            EditWorkFlow.TaskGroups(G).Tasks.RemoveAt(t)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Renumbers group/task selection buttons
    ''' </summary>
    ''' <param name="startGroup"></param>
    ''' <param name="endGroup"></param>
    ''' <remarks></remarks>
    Private Sub RenumberSelButs(Optional ByVal startGroup As Integer = 0, Optional ByVal endGroup As Integer = -1)
        If endGroup = -1 Then
            endGroup = SystemSettings.TaskGroup_Max
        End If
        ' This always covers every group, whatever startGroup and endGroup are, and each slot up
        ' to MaxTasks must hold a button or setting Text fails.
        For g As Integer = 0 To SystemSettings.TaskGroup_Max
            For t As Integer = 0 To SysGroupData(g).MaxTasks
                If SysGroupData(g).TaskGroupType = 3 Then
                    ' Str puts a leading space before a positive number, e.g. Str(0 + 1) gives "
                    ' 1", so Trim is needed. Type 3 groups add the task letter; other groups give
                    ' every task the bare group number.
                    SelBut(g)(t).Text = GetFormattedSelectionButtonText(Trim(Str(g + 1) & GetSequentialTaskLetter(t)))
                Else
                    SelBut(g)(t).Text = Trim(Str(g + 1))
                End If
            Next
        Next
    End Sub

    'Displays task disabled message if selected task is disabled in task list
    Private Sub TaskDisabledMessage()
        FrmDialog.DisplayMessage("This task cannot be used in this task group configuration - see 'Errors' for details", "Ok", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
        FrmDialog.ShowDialog(Me)
    End Sub

    'This function handles updates of Deck group tasks when the groups are deleted from the settings screen.
    Public Sub UpdateDeletedGroups(Optional ByVal groupid As Integer = -1)

        ' Feeds each task's stored indices back through the Update methods so the buttons show the
        ' current deck groups. groupid has no effect, and every task up to MaxTasks must exist.
        For G As Integer = 0 To SystemSettings.TaskGroup_Max
            For T As Integer = 0 To SysGroupData(G).MaxTasks
                UpdateInputGroup(G, T, EditWorkFlow.TaskGroups(G).Tasks(T).InputGroupIndex.ToString)
                UpdateOutputGroup(G, T, EditWorkFlow.TaskGroups(G).Tasks(T).OutputGroupIndex.ToString)
                UpdateAuxGroup(G, T, EditWorkFlow.TaskGroups(G).Tasks(T).AuxGroupIndex.ToString)
                EditWorkFlow.UpdateSettingsDeckGroups(EditWorkFlow.TaskGroups(G).Tasks(T))
            Next
        Next
    End Sub
    'Updates for if the deck groups are renamed.
    Public Sub UpdateRenamedGroups()

        ' This is the same full pass as UpdateDeletedGroups, so renamed groups show their new
        ' names.
        For G As Integer = 0 To SystemSettings.TaskGroup_Max
            For T As Integer = 0 To SysGroupData(G).MaxTasks
                UpdateInputGroup(G, T, EditWorkFlow.TaskGroups(G).Tasks(T).InputGroupIndex.ToString)
                UpdateOutputGroup(G, T, EditWorkFlow.TaskGroups(G).Tasks(T).OutputGroupIndex.ToString)
                UpdateAuxGroup(G, T, EditWorkFlow.TaskGroups(G).Tasks(T).AuxGroupIndex.ToString)
                EditWorkFlow.UpdateSettingsDeckGroups(EditWorkFlow.TaskGroups(G).Tasks(T))
            Next
        Next
    End Sub

    ''' <summary>
    '''     Updates the Input/Output and Auxiliary buttons Group Colors
    ''' </summary>
    ''' <param name="But"></param>
    ''' <param name="GroupColorIndex"></param>
    ''' <param name="NoGroup"></param>
    ''' <remarks></remarks>
    Private Sub UpdateGroupColor(ByRef But As but_ListButton, ByVal GroupColorIndex As Integer, Optional ByVal NoGroup As Boolean = False)
        ' An Integer argument selects this overload, which takes the color from GroupColors by
        ' index.
        Dim Clr As Color
        But.HL_Linepos = but_ListButton.Line_Pos.None

        ' 0 and -1 carry no group color: the line keeps its current color and the flag is cleared.
        If GroupColorIndex = 0 Or GroupColorIndex = -1 Then
            Clr = But.HL_LineColor
            But.FlagColor = Color.Transparent

        Else
            Clr = GroupColors.GetGroupColor(GroupColorIndex)
            But.HL_LineColor = Clr
            But.FlagColor = Clr
        End If

    End Sub
    Private Sub UpdateGroupColor(ByRef But As but_ListButton, Optional ByVal GroupColor As Color = Nothing, Optional ByVal NoGroup As Boolean = False)
        Dim Clr As Color
        But.HL_Linepos = but_ListButton.Line_Pos.None

        ' Nothing for a Color is Color.Empty. Color.Transparent differs from it, so passing
        ' Transparent makes both line and flag transparent. Omitting the color copies the current
        ' line color into the flag.
        If GroupColor = Nothing Then
            Clr = But.HL_LineColor
        Else
            Clr = GroupColor
        End If


        But.HL_LineColor = Clr
        But.FlagColor = Clr

    End Sub

    ''' <summary>
    ''' Displays the group button text and sets the group color in the button
    '''    if group is not defined then sets the group as select.
    '''    if group is skipped then sets as skip
    ''' </summary>
    ''' <param name="groupIndex"></param>
    ''' <param name="taskIndex"></param>
    ''' <param name="groupType"></param>
    ''' <param name="groupNo"></param>
    ''' <remarks></remarks>
    Private Sub DisplayGroupButtonText(groupIndex As Integer, taskIndex As Integer, groupType As EnumGroupType, groupNo As Integer)
        Dim but As New but_ListButton
        Dim tempStr = String.Empty, groupIDtext = String.Empty
        Dim margin As Padding
        Dim groupID As Integer = -1

        Select Case groupType
            Case EnumGroupType.Input
                but = InputBut(groupIndex)(taskIndex)
                tempStr = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).InputGroupDesc
                groupIDtext = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).InputGroupID
                groupID = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).InputGroupIndex

                ' When the common tool is not available the input button is disabled, and with no
                ' group chosen yet it asks for a group above.
                If EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).CommonToolStatus = ToolData.EnumCommonToolStatus.CommonTool_NotAvaiable Then
                    InputBut(groupIndex)(taskIndex).Enabled = False
                    If EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).InputGroupIndex = -1 Then
                        tempStr = "Select Group above"
                    End If
                End If

            Case EnumGroupType.Aux
                but = AuxBut(groupIndex)(taskIndex)
                tempStr = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).AuxGroupDesc
                groupIDtext = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).AuxGroupID
                groupID = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).AuxGroupIndex

            Case EnumGroupType.Output
                but = OutputBut(groupIndex)(taskIndex)
                tempStr = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).OutputGroupDesc
                groupIDtext = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).OutputGroupID
                groupID = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).OutputGroupIndex
        End Select

        Select Case groupNo
            Case -3
                'hide
            Case -1
                'select
                With but
                    .TextMargin = New Padding(0, sn(1), 0, 0)

                    .TextAlign = ContentAlignment.BottomCenter
                    .Font = eFont.Font("Arial Narrow", sn(4), FontStyle.Regular)
                    .AuxSpacePercent = 50
                    .AuxTextMargin = New Padding(sn(1), sn(1), 0, sn(1))
                    .AuxTextAlign = ContentAlignment.TopCenter
                    .AuxFont = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                    .AuxFontRange = "4-" & SysTools.sn(10).ToString
                    .Text = "Select"
                    .AuxText = tempStr
                    ' Name holds the task's stored index here; skipped buttons carry the skip code
                    ' instead.
                    .Name = groupID.ToString
                    .SkipStatus = but_ListButton.eSkip.Normal
                End With
                UpdateGroupColor(but, Color.Transparent, True)
            ' Cases are tested in order, so -3, -2 and -1 never reach this one; any code below
            ' -100 marks a skipped step.
            Case Is < -100
                'Skip
                With but
                    .AuxSpacePercent = 70
                    .AuxTextAlign = ContentAlignment.TopCenter
                    .AuxForeColor = Color.Gray
                    ' Chr(13) & Chr(10) breaks the line, so "SKIPPED" sits above the description.
                    .AuxText = "SKIPPED" & Chr(13) & Chr(10) & tempStr
                    .Text = ""
                    .Name = groupNo.ToString
                End With
                UpdateGroupColor(but, Color.Transparent, True)
            Case -2
                'deck
            Case Else
                'Group
                If EditWorkFlow.DeckGroups(groupID).Name > String.Empty Then
                    ' A non-empty deck group name replaces the task's stored description; a
                    ' Nothing name compares as "" and keeps it.
                    tempStr = EditWorkFlow.DeckGroups(groupID).Name
                End If
                With but
                    ' Case Else looks up DeckGroups with groupNo, so it needs a valid deck group
                    ' index; other negative codes such as -4 also land here.
                    If EditWorkFlow.DeckGroups(groupNo).IsAccessory Then
                        'accessory
                        .TextAlign = ContentAlignment.BottomCenter
                        .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Bold)
                        .FontRange = "4-" & SysTools.sn(10).ToString
                        .AuxSpacePercent = 50
                        .AuxTextMargin = New Padding(sn(1), sn(1), sn(1), 0)
                        .AuxTextAlign = ContentAlignment.TopCenter
                        .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)
                        .AuxFontRange = "4-" & SysTools.sn(8).ToString
                        .Text = tempStr

                        .AuxText = GetButtonTextForAccessoryGroup(groupNo)
                        .Name = groupNo.ToString
                        UpdateGroupColor(but, groupNo)
                    Else
                        'normal/special deck
                        .TextAlign = ContentAlignment.BottomCenter
                        .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Bold)
                        .FontRange = "4-" & SysTools.sn(10).ToString
                        .AuxSpacePercent = 50
                        .AuxTextMargin = New Padding(sn(1), sn(1), sn(1), 0)
                        .AuxTextAlign = ContentAlignment.TopCenter
                        .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)
                        .AuxFontRange = "4-" & SysTools.sn(8).ToString
                        .Text = tempStr
                        .AuxText = EditWorkFlow.DeckGroups(groupNo).StrGroupIndex
                        .Name = groupNo.ToString
                        UpdateGroupColor(but, groupNo)
                    End If
                End With
        End Select
        ' Repaints at once so the new text shows without waiting.
        but.Refresh()
    End Sub

    ''' <summary>
    '''  Resets the Deck groups information for the task and resets the variables.
    ''' </summary>
    Public Sub ResetDeckGroups(ByVal grpIndex As Integer, ByVal TskIndex As Integer)
        ' -3 clears each group and hides its button, but only where that button slot is in use;
        ' elsewhere the stored index is left as it was.
        UpdateInputGroup(grpIndex, TskIndex, (-3).ToString)
        UpdateOutputGroup(grpIndex, TskIndex, (-3).ToString)
        UpdateAuxGroup(grpIndex, TskIndex, (-3).ToString)

        With EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex)
            ' The variable panel is scrolled back to the top before it is reloaded.
            pnlVarsScroll.Top = 0
            .EditControl(True)
            ' Variables are loaded for the active edit task, not for grpIndex and TskIndex.
            LoadTaskVariables(SystemSettings.ActiveEditGroup, SystemSettings.ActiveEditTask, True)

            .AdjustVariables()
            ' Buttons are added back only for groups whose index is above -3 after
            ' AdjustVariables.
            If .InputGroupIndex > -3 Then AddInputBut(grpIndex, TskIndex)
            If .AuxGroupIndex > -3 Then AddAuxBut(grpIndex, TskIndex)
            If .OutputGroupIndex > -3 Then AddOutputBut(grpIndex, TskIndex)

        End With
    End Sub

    ''' <summary>
    '''  Updates the Group information for the task and resets the variables.
    ''' </summary>
    Public Sub UpdateInputGroup(ByVal grpIndex As Integer, ByVal TskIndex As Integer)
        ' Redraws the button from the index already stored on the task.
        UpdateInputGroup(grpIndex, TskIndex, EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).InputGroupIndex.ToString)

    End Sub
    Public Sub UpdateInputGroup(ByVal grpIndex As Integer, ByVal TskIndex As Integer, ByVal message As String)
        Dim inputbutDesc As String = String.Empty
        message = Unify(message)
        'This this tasks currently NOT showing a input group button?
        If Not ButtonUsed(InputBut, grpIndex, TskIndex) Then Exit Sub

        ' Non-numeric messages leave both the task and the button unchanged.
        If IsNumeric(message) Then
            Dim inputGrpIndx = CInt(message)
            Dim prevInputGrpIndx As Integer = EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).InputGroupIndex
            EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).InputGroupIndex = inputGrpIndx
            ' -3 means no group: the button is hidden, its slot cleared, and the task keeps -3 as
            ' its index.
            If inputGrpIndx = -3 Then    'no group selected..
                If ButtonExists(InputBut, grpIndex, TskIndex) Then
                    InputBut(grpIndex)(TskIndex).Hide()
                    InputBut(grpIndex)(TskIndex) = Nothing
                End If
                Exit Sub
            ElseIf inputGrpIndx = -1 Then     'During TaskCreation
                ' -1 is set while the task is being created and shows the "Select" prompt.
                With InputBut(grpIndex)(TskIndex)
                    DisplayGroupButtonText(grpIndex, TskIndex, EnumGroupType.Input, -1)
                End With
            Else
                With InputBut(grpIndex)(TskIndex)
                    SetButSkipStatus(grpIndex, TskIndex, EnumGroupType.Input)

                    ' The stored index is read again after SetButSkipStatus rather than taken from
                    ' inputGrpIndx; a value below -100 shows the step as skipped.
                    If EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).InputGroupIndex < -100 Then
                        DisplayGroupButtonText(grpIndex, TskIndex, EnumGroupType.Input, EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).InputGroupIndex)
                        ' A disabled-step audit entry is written only when the step was not
                        ' already skipped, so the full passes in UpdateDeletedGroups and
                        ' UpdateRenamedGroups do not repeat it.
                        If prevInputGrpIndx >= -100 Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.Work_Flow_Step_Disabled.ToString, EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).InputGroupID, EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).Name)
                    Else
                        DisplayGroupButtonText(grpIndex, TskIndex, EnumGroupType.Input, inputGrpIndx)
                    End If
                End With

            End If
            ' Reached only while the slot still holds a button, because the -3 branch exits above
            ' after clearing it. This stores the requested index, not the one read again after
            ' SetButSkipStatus.
            InputBut(grpIndex)(TskIndex)(0) = inputGrpIndx
            InputBut(grpIndex)(TskIndex).Update()
        End If
    End Sub
    Public Sub UpdateOutputGroup(ByVal grpIndex As Integer, ByVal TskIndex As Integer)
        UpdateOutputGroup(grpIndex, TskIndex, EditWorkFlow.TaskGroups(grpIndex).Tasks(TskIndex).OutputGroupIndex.ToString)
    End Sub
    Public Sub UpdateOutputGroup(ByVal grpindex As Integer, ByVal tskindex As Integer, ByVal message As String)
        ' Exit this function if the button doesn't exist
        If Not ButtonUsed(OutputBut, grpindex, tskindex) Then Exit Sub
        message = Unify(message)

        If IsNumeric(message) Then
            Dim outputGrp = CInt(message)
            Dim prevOutputGrp As Integer = EditWorkFlow.TaskGroups(grpindex).Tasks(tskindex).OutputGroupIndex
            EditWorkFlow.TaskGroups(grpindex).Tasks(tskindex).OutputGroupIndex = outputGrp
            If outputGrp = -3 Then  'No group selected
                If Not IsNothing(OutputBut(grpindex)(tskindex)) Then
                    OutputBut(grpindex)(tskindex).Hide()
                    OutputBut(grpindex)(tskindex) = Nothing
                End If
                Exit Sub
            ElseIf outputGrp = -1 Then     'During TaskCreation
                DisplayGroupButtonText(grpindex, tskindex, EnumGroupType.Output, -1)
            Else
                With OutputBut(grpindex)(tskindex)
                    SetButSkipStatus(grpindex, tskindex, EnumGroupType.Output)
                    ' The stored index is read again after SetButSkipStatus; a value below -100
                    ' shows the step as skipped.
                    If EditWorkFlow.TaskGroups(grpindex).Tasks(tskindex).OutputGroupIndex < -100 Then
                        DisplayGroupButtonText(grpindex, tskindex, EnumGroupType.Output, EditWorkFlow.TaskGroups(grpindex).Tasks(tskindex).OutputGroupIndex)
                        ' Logged only when the step was not already skipped, so repeated
                        ' refreshes do not log it again.
                        If prevOutputGrp >= -100 Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.Work_Flow_Step_Disabled.ToString, EditWorkFlow.TaskGroups(grpindex).Tasks(tskindex).OutputGroupID, EditWorkFlow.TaskGroups(grpindex).Tasks(tskindex).Name)
                    Else
                        DisplayGroupButtonText(grpindex, tskindex, EnumGroupType.Output, outputGrp)
                    End If
                End With
            End If
            ' Stores the requested index, not the one read again after SetButSkipStatus; the -3
            ' branch never gets here.
            OutputBut(grpindex)(tskindex)(0) = outputGrp
            OutputBut(grpindex)(tskindex).Update()
        End If


    End Sub

End Class
