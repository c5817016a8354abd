Option Strict Off
Option Explicit On

Imports daltaRa.PresentationLayer
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Sampler
Partial Public Class Editor_Groups
    Inherits System.Windows.Forms.Form
    Implements Common.Interfaces_C.iDS
    Implements Interfaces_VB.iFormDisplay_New

    Private RackDescActive As RC_TaskPanel
    Friend WithEvents GenTimer As System.Windows.Forms.Timer

    Private Sub ShowRackDescription(ByVal status As Boolean, Optional ByVal rackIndex As Integer = -1)
        Const Display As Boolean = True
        ' Any exception is swallowed, so a failed lookup can leave Text updated while AuxText
        ' still holds its old value.
        Try
            Select Case status
                Case False
                    lblDesc.Text = ""
                    lblDesc.AuxText = ""
                    EditMenuHolder.Visible = False
                Case Display
                    ' -1 describes the selected group's rack class; any other value describes that
                    ' single rack.
                    If rackIndex = -1 Then 'overall
                        Dim rackClassName As String
                        rackClassName = SysData.UofW.RackClasses.GetSingle(EditWorkFlow.DeckGroups(SelectedGroup).RackClassID).Name
                        lblDesc.Text = rackClassName
                        lblDesc.AuxText = SysData.UofW.RackClasses.GetSingle(EditWorkFlow.DeckGroups(SelectedGroup).RackClassID).Description
                    Else 'individual rack
                        lblDesc.Text = DeckData.gWFRacks(rackIndex).RackClass.Name
                        lblDesc.AuxText = DeckData.gWFRacks(rackIndex).RackClass.Description
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BringButIntoView(ByVal groupIndex As Integer)
        ' Group 0, groups without a button, and groups that are neither rack nor accessory are
        ' ignored.
        If groupIndex > 0 AndAlso Not IsNothing(RackGroupBut(groupIndex)) Then
            If GroupIsRack(groupIndex) Then
                BringGroupButIntoView(groupIndex)
            ElseIf GroupIsAccessory(groupIndex) Then
                BringAccButIntoView(groupIndex)
            End If
        End If
    End Sub

    Private Function Selecting_Different_Group(ByVal NewGroup As Integer) As Boolean
        ' Negative values never count as a new selection.
        Return NewGroup > -1 And NewGroup <> SelectedGroup
    End Function

    Private Function Selecting_Same_Group(ByVal NewGroup As Integer) As Boolean
        ' True when NewGroup equals SelectedGroup, or when NewGroup is 0 while SelectedGroup is
        ' below -100.
        Return NewGroup = SelectedGroup Or (NewGroup = 0 And SelectedGroup < -100)
    End Function

    Private Sub SetUndoGroupData(Optional ByVal groupIndex As Integer = -1, Optional ByVal isPort As Boolean = False)
        Try
            ' -1 means the currently selected group.
            If groupIndex = -1 Then groupIndex = SelectedGroup
            ' The same undo copy is reused across calls and overwritten each time.
            If DeckGroupCopy Is Nothing Then DeckGroupCopy = New wfDeckGroup
            If Not isPort Then
                ' When the group can be skipped, only GroupIndex is zeroed and the other fields
                ' keep the values of the last copy.
                If canSkipGroup Then
                    DeckGroupCopy.GroupIndex = 0
                Else
                    With DeckGroupCopy
                        .StartRack = EditWorkFlow.DeckGroups(groupIndex).StartRack
                        .StartPos = EditWorkFlow.DeckGroups(groupIndex).StartPos
                        .EndRack = EditWorkFlow.DeckGroups(groupIndex).EndRack
                        .EndPos = EditWorkFlow.DeckGroups(groupIndex).EndPos
                        .GroupIndex = EditWorkFlow.DeckGroups(groupIndex).GroupIndex
                    End With
                End If
            Else
                ' A port copy covers one position, so start and end are the same.
                With DeckGroupCopy
                    .StartRack = EditWorkFlow.DeckGroups(groupIndex).StartRack
                    .StartPos = GetFirstAvailablePort(EditWorkFlow.DeckGroups(groupIndex))
                    .EndRack = .StartRack
                    .EndPos = .StartPos
                    .GroupIndex = EditWorkFlow.DeckGroups(groupIndex).GroupIndex
                End With
            End If
        Catch ex As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Function GetFirstAvailablePort(ByVal dg As wfDeckGroup) As Integer
        Return 0

    End Function

    Private Sub ResetRackTubes(ByVal groupIndex As Integer, Optional ByVal RackIndex As Integer = -1, Optional ByVal Unselect As Boolean = True)
        ' Cells are reset to 0, so group indexes below 1 are never walked.
        If groupIndex < 1 Then Exit Sub
        Dim StartPos, EndPos, Endrack, maxPos As Integer
        Try
            If RackIndex = -1 Then
                RackIndex = EditWorkFlow.DeckGroups(groupIndex).StartRack
                StartPos = EditWorkFlow.DeckGroups(groupIndex).StartPos - 1 'decrement, as this is incremented within the loop
                EndPos = EditWorkFlow.DeckGroups(groupIndex).EndPos
                Endrack = EditWorkFlow.DeckGroups(groupIndex).EndRack
            Else
                StartPos = -1
                ' For a single rack the walk runs over the whole rack and ends at its last
                ' position.
                EndPos = DeckDisplay.GetMaxObjects(RackIndex, Nothing)
                maxPos = EndPos
                Endrack = RackIndex
            End If
            ' The start rack and every rack entered later are deselected unless Unselect is False.
            If Unselect Then RackSelected(RackIndex) = False
            Do
                StartPos += 1
                ' Past the last position the walk moves to the next rack; -1 ends it even if the
                ' end position was not reached.
                If StartPos > DeckDisplay.GetMaxObjects(RackIndex, Nothing) Then
                    RackIndex = GetNextRackIndex(RackIndex)
                    If RackIndex = -1 Then
                        Exit Do
                    Else
                        If Unselect Then RackSelected(RackIndex) = False
                        StartPos = 1
                    End If
                End If
                ' A cell may hold the group number with either sign; both forms are reset to 0.
                If Math.Abs(DeckDisplay.getGroupNumber(RackIndex, StartPos, Nothing)) = groupIndex Then DeckDisplay.SetgroupNumber(RackIndex, StartPos, 0)
            Loop Until RackIndex = Endrack And StartPos = EndPos
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RemoveTubeGroupFromDisplay(Optional ByVal GroupId As Integer = 0)
        Dim StartRack As Integer = EditWorkFlow.DeckGroups(GroupId).GroupStartRack
        Dim StartPos As Integer = EditWorkFlow.DeckGroups(GroupId).GroupStartPos - 1 'decrement, as this is incremented within the loop

        ' Every rack the walk enters is deselected.
        RackSelected(StartRack) = False

        Do

            StartPos += 1
            If StartPos > DeckDisplay.GetMaxObjects(StartRack, Nothing) Then
                StartRack = GetNextRackIndex(StartRack)
                If StartRack = -1 Then
                    Exit Do
                Else
                    RackSelected(StartRack) = False
                    StartPos = 0
                End If
            End If
            If Math.Abs(DeckDisplay.getGroupNumber(StartRack, StartPos, Nothing)) = GroupId Then
                DeckDisplay.SetgroupNumber(StartRack, StartPos, 0)
            End If
        Loop Until StartRack = EditWorkFlow.DeckGroups(GroupId).GroupEndRack And StartPos = EditWorkFlow.DeckGroups(GroupId).GroupEndPos

        ' This repaint has to run before DeleteGroup, which sets this group's entry to Nothing,
        ' after which its rack range can no longer be read.
        DeckDisplay.PaintRange(Me, SelectedGroup, GraphicTopViewObj, EditWorkFlow.DeckGroups(GroupId).GroupStartRack, EditWorkFlow.DeckGroups(GroupId).GroupEndRack, False, Nothing)
        ' DeleteGroup reads SelectedGroup, so SelectedGroup must still refer to this group here.
        DeleteGroup(GroupId)

        NoOfSelectedRacks = 0
        EditMode = enumEditMode.None

        SelectedGroup = -1
        UpdateButtons()
    End Sub

    Private Sub RemoveTubeGroupFromWorkflow(ByVal groupId As Integer)
        Dim wftask As Tasks.Common.wfTaskBase = Nothing
        Dim loopindex As Integer = -1
        ' Both bounds are inclusive upper indexes.
        For i As Integer = 0 To SystemSettings.TaskGroup_Max
            For j As Integer = 0 To SysGroupData(i).MaxTasks
                wftask = EditWorkFlow.TaskGroups(i).Tasks(j)

                ' Each of the input, output and aux slots is cleared to -1 on its own, so a task
                ' using the group in several slots gets one audit entry per slot.
                If wftask.InputGroupIndex = groupId Then
                    wftask.InputGroupIndex = -1
                    Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.DeleteTubeGroupfromTaskMethod.ToString, wftask.InputGroupID, groupId, wftask.Name)
                End If
                If wftask.OutputGroupIndex = groupId Then
                    wftask.OutputGroupIndex = -1
                    Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.DeleteTubeGroupfromTaskMethod.ToString, wftask.OutputGroupID, groupId, wftask.Name)
                End If
                If wftask.AuxGroupIndex = groupId Then
                    wftask.AuxGroupIndex = -1
                    Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.DeleteTubeGroupfromTaskMethod.ToString, wftask.AuxGroupID, groupId, wftask.Name)
                End If
                ' Only values containing ':' are checked; the second ':' field holds the group
                ' index. A non-numeric field or one outside Int16 range makes Convert.ToInt16
                ' throw, and nothing here catches it.
                If wftask.Variables.Contains(EnumVarName.PlateRotororCupGroup) AndAlso wftask.Variables(EnumVarName.PlateRotororCupGroup).Value.Contains(":") Then
                    loopindex = Convert.ToInt16(MyString.GetSplit(1, wftask.Variables(EnumVarName.PlateRotororCupGroup).Value, ":"))
                    If loopindex = groupId Then
                        ' The reference is replaced by "*" and the removal is audited.
                        wftask.Variables(EnumVarName.PlateRotororCupGroup).Value = "*"
                        Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.DeletefromLoopMethod.ToString, groupId, wftask.Name)
                    End If
                End If
                If wftask.Variables.Contains(EnumVarName.SampleorSolutionTubeorTipGroup) AndAlso wftask.Variables(EnumVarName.SampleorSolutionTubeorTipGroup).Value.Contains(":") Then
                    loopindex = Convert.ToInt16(MyString.GetSplit(1, wftask.Variables(EnumVarName.SampleorSolutionTubeorTipGroup).Value, ":"))
                    If loopindex = groupId Then
                        wftask.Variables(EnumVarName.SampleorSolutionTubeorTipGroup).Value = "*"
                        Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.DeletefromLoadDrawerMethod.ToString, groupId, wftask.Name)
                    End If
                End If
                If wftask.Variables.Contains(EnumVarName.InputTubeSettingsGroup) AndAlso wftask.Variables(EnumVarName.InputTubeSettingsGroup).Value.Contains(":") Then
                    loopindex = Convert.ToInt16(MyString.GetSplit(1, wftask.Variables(EnumVarName.InputTubeSettingsGroup).Value, ":"))
                    If loopindex = groupId Then
                        wftask.Variables(EnumVarName.InputTubeSettingsGroup).Value = "*"
                        Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.DeletefromCommonofHyamastarandAgilent.ToString, groupId, wftask.Name)
                    End If
                End If
                If wftask.Variables.Contains(EnumVarName.WasteTubeorTipsGroup) AndAlso wftask.Variables(EnumVarName.WasteTubeorTipsGroup).Value.Contains(":") Then
                    loopindex = Convert.ToInt16(MyString.GetSplit(1, wftask.Variables(EnumVarName.WasteTubeorTipsGroup).Value, ":"))
                    If loopindex = groupId Then
                        wftask.Variables(EnumVarName.WasteTubeorTipsGroup).Value = "*"
                        Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.DeletefromUnload.ToString, groupId, wftask.Name)
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub DeleteGroup(Optional ByVal GroupId As Integer = 0)
        Dim objcount As Object
        ' Only the start rack is marked unused, and only when its index is 15 or less.
        If EditWorkFlow.DeckGroups(SelectedGroup).StartRack <= 15 Then DeckData.gWFRacks(EditWorkFlow.DeckGroups(SelectedGroup).StartRack).IsUsedByWorkflow = False
        For item As Integer = EditWorkFlow.DeckGroups(SelectedGroup).StartRack To EditWorkFlow.DeckGroups(SelectedGroup).EndRack
            objcount = DeckData.IsPositionExist(item)
            ' Racks without a position entry are skipped.
            If Not objcount Then Continue For
            ' The tube type flag is kept while another group still uses the rack.
            If Not EditWorkFlow.IsRackStillUsed(SelectedGroup, item) Then
                DeckData.gWFRacks(item).IsTubeTypeSelected = False
            End If
        Next

        HLTubeGroup(GroupId, False)

        ' Group entries are set to Nothing rather than removed from the list, so the indexes of
        ' the other groups stay valid.
        RackGroupBut(GroupId).Dispose()
        RackGroupBut(GroupId) = Nothing
        EditWorkFlow.DeckGroups(GroupId) = Nothing

        ' Both the GroupId entry and the SelectedGroup entry are cleared.
        EditWorkFlow.DeckGroups(SelectedGroup) = Nothing
        ' we are not deleting the group from the database as we are maintaining cache data
        'delete it in the end when user has saves the data wit his action (Save or Save as)
24:     If EditMode <> enumEditMode.ExitPage Then EditMode = enumEditMode.None
25:     RedrawGroupsButs(GroupType.All, -1)
26:     Editor_Workflow.UpdateDeletedGroups(GroupId)

27:     If IsNothing(esg) Then
28:         SavedRelationships.Instance.RemoveGroupsWithGroupIndex(SelectedGroup)
29:     Else
30:         esg.RemoveDeckGroupFromRelationshipsList(SelectedGroup)
31:     End If

32:     SelectedGroup = -1
33:     Editor_Workflow.needToSave = True
34:     Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.deletetubegroup.ToString, GroupId)
    End Sub

    Private Sub DeleteAllGroup(ByVal startrack As Integer, ByVal endrack As Integer, ByVal groupid As Integer)
        RackGroupBut(groupid).Visible = False
        RackGroupBut(groupid).Dispose()
        RackGroupBut(groupid) = Nothing
        EditWorkFlow.DeckGroups(groupid) = Nothing

        EditWorkFlow.DeckGroups(SelectedGroup) = Nothing
    End Sub

    Private Function GetNextAccGroup(Optional ByVal Creategroup As Boolean = False) As Integer
        'This function returns the next available Group number which is greater than 50
        'For Keep compatibility with the GUI topview objects on the deck and the Workflow tube Groups(this range is from 0 to 50)

        SelectedGroup = EditWorkFlow.DeckGroups.Count
        ' Pads the list with Nothing up to index 50 so the search from 50 has entries. With Count
        ' 10, entries 10 to 50 are added and Count becomes 51.
        If EditWorkFlow.DeckGroups.Count < 50 Then
            For J = EditWorkFlow.DeckGroups.Count To 50
                EditWorkFlow.DeckGroups.Insert(J, Nothing)
            Next
        End If
        ' Accessory groups use indexes 50 and up, and the first empty slot is reused. With Count
        ' at 55 and slots 50 to 54 all filled, SelectedGroup stays at 55, one past the end.
        For i As Integer = 50 To EditWorkFlow.DeckGroups.Count - 1
            If IsNothing(EditWorkFlow.DeckGroups(i)) Then
                SelectedGroup = i
                Exit For
            End If
        Next

        If Creategroup Then
            ' Extends the list when SelectedGroup is past its end, as in the 55 case above.
            If SelectedGroup > EditWorkFlow.DeckGroups.Count - 1 Then
                For j As Integer = EditWorkFlow.DeckGroups.Count To SelectedGroup
                    EditWorkFlow.DeckGroups.Insert(j, Nothing)
                Next
            End If
            ' An existing group at this index is kept, not replaced.
            If IsNothing(EditWorkFlow.DeckGroups(SelectedGroup)) Then
                EditWorkFlow.DeckGroups(SelectedGroup) = New daltaRa.Sampler.wfDeckGroup
            End If
        End If
        Return SelectedGroup
    End Function

    Private Sub butEditTubes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Do_EditTubes()
    End Sub
    Private Sub Do_EditTubes(Optional ByVal IsVolumeSet As Boolean = True)
        Try

            ' A fresh tube editor is made when none exists and is released after its modal dialog
            ' closes, so each call starts with a new one.
            If IsNothing(te) Then te = New Editor_Tubes
            group_data.GroupObjType = EditWorkFlow.DeckGroups(SelectedGroup).ObjectTypeByPosition(-1)
            ' The volume check runs only when the caller passes True; False skips it.
            If IsVolumeSet Then IsVolumeSet = IsFilterDeckGroupVolumeSet(SelectedGroup)
            te.LoadForm(Me, group_data, SelectedGroup, IsVolumeSet)
            ' The header is hidden while the modal editor is open and shown again afterwards.
            Header_new.Hide()
            te.ShowDialog(Me)
            te.Dispose()
            te = Nothing
            Header_new.Show()

            ' Only a dialog message of "Changed" switches to group edit mode.
            If Common.Msg.dialogMessage = "Changed" Then EditMode = enumEditMode.EditGroup
            DeckDisplay.PaintRange(Me, SelectedGroup, GraphicTopViewObj, EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack, EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack, False, Nothing)
            SetTubeNumbering(ObjNumbering)
            UpdateButtons()
            daltaRa.Deck_Scan.lastRackIntereferenceErrorMessage = ""
            UpdateGroup(SelectedGroup, True)

        Catch ex As Exception
            ' Errors are shown to the user in a dialog rather than rethrown.
            FrmDialog.DisplayMessage(ex.Message, "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
            FrmDialog.ShowDialog(Me)
        End Try

    End Sub

    Private Sub HideMsg()
        ' The timer is stopped first so it cannot fire again while the message is being hidden.
        GenTimer.Enabled = False
        If Not RackDescActive Is Nothing Then
            ' The active panel's highlight and line position are reset before the reference is
            ' dropped.
            RackDescActive.HLState = False
            RackDescActive.Linepos = RC_TaskPanel.Line_Pos.Bottom
            RackDescActive = Nothing
        End If
        lblDesc.Visible = False
        lblDesc.Text = ""
    End Sub

    Private Sub Editor_Groups_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Registers this form as the active one each time it is activated.
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
        Helpers.BringHideHeaderFormToFrontIfLocked()
    End Sub

    Private Sub Editor_Groups_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub


End Class
