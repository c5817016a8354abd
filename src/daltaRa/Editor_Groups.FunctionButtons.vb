Imports daltaRa.Common
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Sampler
Imports TelroLix.Core

Partial Public Class Editor_Groups
    Inherits System.Windows.Forms.Form
    Implements iDS, Interfaces_VB.iFormDisplay_New

    Private canSkipGroup As Boolean 'To Enable Scroll Arrow, Keeps track of whether the user can skip the current deck group which is inactive(not edited)
    Private prevTubeGroupViewed As Integer

    Private NoOfSelectedRacks As Integer

    'TRUE if we just deleted a workflow deck group

    ''' <summary>
    ''' Get the positions of the racks from SystemSettings (configured in Administration) and install/remove racks
    ''' on WF as needed.  Also, make sure Racks list is set up with Class information... Everything is coming from
    ''' the Administration Hardware Settings.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InstallScannedRacks()
        Dim Pos As Integer = 0, i As Integer
        Dim CID As String = ""
        Dim changesWereMade As Boolean = False

        Dim sysRacks = SysData.UofW.Racks.GetAll().ToList()

        Try
            ' Examine the system racks and see if the workflow racks need to be updated...
            For i = 0 To 15
                Pos = sysRacks(i).Position
                ' A Position of -1 marks a slot with no rack configured.
                If Pos > -1 Then 'We have an allowed configuration
                    CID = sysRacks(i).ClassID
                    'Rack is to be installed
                    If DeckData.gWFRacks(i).ClassID <> CID Then
                        With DeckData.gWFRacks(i)
                            .Position = Pos
                            .ClassID = CID
                            .IsInstalled = True
                            .IsUsedByWorkflow = False
                            SetRackClass(CID, DeckData.gWFRacks(i))
                            changesWereMade = True
                        End With
                    End If
                Else          'We want to remove the rack as shown below
                    ' "0000" is the class an empty slot carries, so a slot already emptied is left
                    ' alone.
                    If DeckData.gWFRacks(i).ClassID <> "0000" Then
                        With DeckData.gWFRacks(i)
                            .Position = -1
                            .ClassID = "0000"
                            .IsInstalled = False
                            .IsUsedByWorkflow = False
                            .RackClass = Nothing
                            changesWereMade = True
                        End With
                    End If
                End If
            Next

            'Set rack cluster stuff
            SetRackClusters(DeckData.gWFRacks)
            InstallWFRacks(True, False)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Disable or Enable the main editing page components so no accidental data entry can take place.
    ''' </summary>
    ''' <param name="Status"></param>
    ''' <remarks></remarks>
    Private Sub EnablePage(Status As Boolean)
        Try
            Me.EditMenuHolder.Enabled = False
            Me.EditMenuHolder.Enabled = Status

            If Not IsNothing(pnlNumbering) Then
                pnlNumbering.Visible = False
                pnlNumbering.Enabled = Status
            End If

            ' Deckframe is hidden while its Enabled state changes, then always shown again.
            Me.Deckframe.Visible = False
            Me.Deckframe.Enabled = Status
            Me.GroupDisplayHolder.Visible = Status

            Me.Deckframe.Visible = True
            ' EditMenuHolder always ends enabled whatever Status is. Only Deckframe and the
            ' numbering panel follow Status.
            Me.EditMenuHolder.Enabled = True

            ' The numbering panel's visibility comes from ShowTubeNumbering, not from Status.
            If Not IsNothing(pnlNumbering) Then pnlNumbering.Visible = ShowTubeNumbering()

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Called to redisplay the Description after a change has been made
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub Description_Click(sender As pnl_SimplePanel, e As EventArgs)
        Dim kbSize As New Size(GetPanelTextBoxWidth(), sn(50))
        Dim sTitle As String = "Enter Deck Group Description (" & 250 & ")"
        ' dialogMessage holds the keyboard's text once the modal ShowDialog returns. Input is
        ' limited to 250 characters.
        KB_Alpha.Display(Me, sender, False, sTitle, EditWorkFlow.DeckGroups(SelectedGroup).Description, KB_Enter.DG_Description, "Enter", kbSize, 250, False, False, ScrollBars.None, 14, 3)
        KB_Alpha.ShowDialog(Me)

        ' The previous description is kept in DeckGroupCopy before being overwritten. It is
        ' replaced even when unchanged, and no audit entry is recorded here.
        Declarations.DeckGroupCopy.Description = EditWorkFlow.DeckGroups(SelectedGroup).Description
        EditWorkFlow.DeckGroups(SelectedGroup).Description = dialogMessage

        ShowDescription()

    End Sub

    ''' <summary>
    ''' The main button control processes which will switch, activate, re-label data.
    ''' Note that some tubes/stripes have to be present in order for this to work.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ButFunc_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        Try
            ' These Case strings must match the Tag text set on the buttons.
            Dim Test As String = CStr(sender.Tag)
            Dim auditEventLabelMessage = CType(EnumAuditEventLabel.UserSelectsAButtonToEditDeckGroup, EnumAuditEventLabel).ToString()
            ' Every press is audited before the action runs, including deletes that are then
            ' cancelled.
            AuditTrailsModel.ReportAction("Navigate", "Workflow", auditEventLabelMessage, sender.Text)
            Select Case Test
                Case "New"
                    SelectGroup(SelectedGroup)
                Case "Switch"
                    EditMode = enumEditMode.EditNew
                    SwitchMultiGroups(-1, False)
                Case "Undo"
                    CancelChanges()
                Case "Edit"
                    Do_EditTubes(True)

                Case "Vial No.", "Index"
                    ' Pressing the active numbering button again returns to ObjSelect, so each
                    ' button toggles.
                    If ObjNumbering = Obj_Numbering.ObjNo Then SetTubeNumbering(Obj_Numbering.ObjSelect) Else SetTubeNumbering(Obj_Numbering.ObjNo)

                Case "Rack Pos."
                    If ObjNumbering = Obj_Numbering.ObjPos Then SetTubeNumbering(Obj_Numbering.ObjSelect) Else SetTubeNumbering(Obj_Numbering.ObjPos)

                Case "Delete", "Delete New Group"
                    Dim Msg As String = String.Empty
                    If EditWorkFlow.DeckGroups(SelectedGroup).IsUsed Then
                        FrmDialog.DisplayMessage("This deck group is used in the workflow." & vbNewLine & "Deleting it will remove it from the workflow" & vbNewLine & "Continue?", "OK|Cancel", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                        FrmDialog.ShowDialog(Me)
                        ' Msg records in the audit whether the deleted group was in use.
                        Msg = "was used"
                    Else
                        FrmDialog.DisplayMessage("This action will delete the deck group" & vbNewLine & "Continue?", "OK|Cancel", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                        FrmDialog.ShowDialog(Me)
                        Msg = "is un-used"
                    End If

                    ' dialogReply is set by the modal dialog. Any reply but OK leaves the group
                    ' untouched.
                    If dialogReply = DialogResult.OK Then
                        Dim cSelGroup As Integer = SelectedGroup

                        RemoveTubeGroupFromWorkflow(cSelGroup)
                        RemoveTubeGroupFromDisplay(cSelGroup)

                        ' Logged before SelectedGroup is cleared below, so the entry carries the
                        ' deleted group's index.
                        AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                                      CType(EnumAuditEventLabel.UserDeletesAGroup, EnumAuditEventLabel).ToString(), SelectedGroup, Msg)

                        SelectedGroup = -1
                        Deleted = True
                        UpdateButtons()
                    End If

                Case "All"
                    ' Resets the working range to the group's full stored bounds, then rebuilds
                    ' and repaints it.
                    EditWorkFlow.DeckGroups(SelectedGroup).StartPos = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartPos

                    EditWorkFlow.DeckGroups(SelectedGroup).StartRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack
                    EditWorkFlow.DeckGroups(SelectedGroup).EndPos = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndPos
                    EditWorkFlow.DeckGroups(SelectedGroup).EndRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack

                    Create_DeckGroupObjects(EditWorkFlow.DeckGroups(SelectedGroup), Nothing)

                    SetTubes_ByGroup(GraphicTopViewObj, EditWorkFlow.DeckGroups, SelectedGroup, Nothing)
                    PaintRange(Me, SelectedGroup, GraphicTopViewObj, EditWorkFlow.DeckGroups(SelectedGroup).StartRack, EditWorkFlow.DeckGroups(SelectedGroup).EndRack, False, Nothing)

                    UpdateButtons()


                Case "Name"

                    KB_Alpha.Display(Me, pnlDescription, False, "Enter Deck Group Name (" & 40 & ")", EditWorkFlow.DeckGroups(SelectedGroup).Name, KB_Enter.DG_Description, "Enter", New Size(GetPanelTextBoxWidth(), sn(25)), 40, False, False, ScrollBars.None, 14, 3)
                    KB_Alpha.ShowDialog(Me)

                    ' An unchanged name records no audit entry.
                    If EditWorkFlow.DeckGroups(SelectedGroup).Name <> dialogMessage Then
                        If DeckGroupNameExists(dialogMessage) Then
                            Call FrmDialog.DisplayMessage($"Deck Group Name already exists.{Environment.NewLine}Select a unique name for this Deck Group", "OK", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                            Call FrmDialog.ShowDialog(Me)
                            ' A duplicate name leaves the group's name as it was.
                            Return
                        Else
                            Dim auditMessage As String

                            ' An empty previous name is logged as an addition rather than a
                            ' change.
                            If EditWorkFlow.DeckGroups(SelectedGroup).Name <> "" Then
                                auditMessage = $"'{EditWorkFlow.DeckGroups(SelectedGroup).StrGroupIndex}' Name changed from '{EditWorkFlow.DeckGroups(SelectedGroup).Name}' to '{ dialogMessage}'"
                            Else
                                auditMessage = $"'{EditWorkFlow.DeckGroups(SelectedGroup).StrGroupIndex}' Name '{dialogMessage}' added."
                            End If

                            AuditTrailsModel.ReportAction("Edit Record", "Workflow",
                                                          CType(EnumAuditEventLabel.UserChangesAGroupName, EnumAuditEventLabel).ToString(), auditMessage)
                            EditWorkFlow.DeckGroups(SelectedGroup).Name = dialogMessage
                            UpdateName(EditWorkFlow.DeckGroups(SelectedGroup).Name)
                        End If

                    End If

                Case "Desc"
                    Dim kbSize As New Size(GetPanelTextBoxWidth(), sn(50))
                    KB_Alpha.Display(Me, pnlDescription, False, "Enter Deck Group Description (" & 250 & ")", EditWorkFlow.DeckGroups(SelectedGroup).Description, KB_Enter.DG_Description, "Enter", kbSize, 250, False, False, ScrollBars.None, 14, 3)
                    KB_Alpha.ShowDialog(Me)

                    If EditWorkFlow.DeckGroups(SelectedGroup).Description <> dialogMessage Then

                        Dim auditMessage As String

                        If EditWorkFlow.DeckGroups(SelectedGroup).Description <> "" Then
                            auditMessage = $"'{EditWorkFlow.DeckGroups(SelectedGroup).StrGroupIndex}' Description changed from '{EditWorkFlow.DeckGroups(SelectedGroup).Description}' to '{ dialogMessage}'"
                        Else
                            auditMessage = $"'{EditWorkFlow.DeckGroups(SelectedGroup).StrGroupIndex}' Description '{dialogMessage}' added."
                        End If

                        AuditTrailsModel.ReportAction("Edit Record", "Workflow",
                                                          CType(EnumAuditEventLabel.UserChangesAGroupName, EnumAuditEventLabel).ToString(), auditMessage)
                        EditWorkFlow.DeckGroups(SelectedGroup).Description = dialogMessage
                    End If

                    ShowDescription()
            End Select
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub


    Private Function GetPanelTextBoxWidth()
        ' 58% of the page width. A page width of 1000 gives 580.
        Return SystemSettings.frmPageWidth * 0.58F
    End Function

    Private Function DeckGroupNameExists(ByVal name As String) As Boolean
        For Each deckGroup In EditWorkFlow.DeckGroups
            ' Nothing entries are skipped. The current group is compared too, but the caller only
            ' asks when the new name differs from it.
            If Not IsNothing(deckGroup) AndAlso deckGroup.Name = name Then Return True
        Next
        Return False
    End Function


    '********************************************************************************************************
    '* Name :   ShowTubeGroup
    '* Description: Shows the tubes of a selected group.
    '********************************************************************************************************
    Private Sub ShowTubeGroup(ByVal Name As String)
        Dim Rack, Pos, i As Integer
        Dim Index As Integer

        ' The search starts at 1, so entry 0 is never matched. With no match Index stays 0.
        For i = 1 To EditWorkFlow.DeckGroups.Count - 1
            If EditWorkFlow.DeckGroups(i).StrGroupIndex = Name Then
                Index = i
                Exit For
            End If
        Next

        ' 0 means no group's tubes are currently shown.
        If prevTubeGroupViewed <> 0 Then
            Rack = EditWorkFlow.DeckGroups(prevTubeGroupViewed).StartRack
            ' Starts one before StartPos because the loop increments before using Pos.
            Pos = EditWorkFlow.DeckGroups(prevTubeGroupViewed).StartPos - 1
            Do
                Pos = Pos + 1
                ' Positions run up to MaxObjects inclusive. After a move to the next rack Pos is
                ' set to 0, so the next pass starts that rack at position 1.
                If Pos > DeckData.gWFRacks(Rack).MaxObjects Then
                    Rack = GetNextRackIndex(Rack)
                    ' GetNextRackIndex returning -1 ends the walk with no further racks.
                    If Rack = -1 Then Exit Do
                    If Rack > EditWorkFlow.DeckGroups(prevTubeGroupViewed).EndRack Then
                        Pos = -1
                        Exit Do
                    End If
                    Pos = 0
                Else

                    GraphicTopViewObj(Rack)(Pos).Hide()

                End If
            Loop Until Rack = EditWorkFlow.DeckGroups(prevTubeGroupViewed).EndRack And Pos = EditWorkFlow.DeckGroups(prevTubeGroupViewed).EndPos
        End If

        ' When the same group is requested again, the block above has just hidden its tubes and
        ' this block is skipped, so the group is toggled off.
        If prevTubeGroupViewed <> Index Then
            Rack = EditWorkFlow.DeckGroups(Index).StartRack
            Pos = EditWorkFlow.DeckGroups(Index).StartPos - 1
            Do
                Pos = Pos + 1
                If Pos > DeckData.gWFRacks(Rack).MaxObjects Then
                    Rack = GetNextRackIndex(Rack)
                    If Rack = -1 Then Exit Do
                    If Rack > EditWorkFlow.DeckGroups(Index).EndRack Then
                        Pos = -1
                        Exit Do
                    End If
                    Pos = 0
                Else

                    GraphicTopViewObj(Rack)(Pos).Show()

                End If
            Loop Until Rack = EditWorkFlow.DeckGroups(Index).EndRack And Pos = EditWorkFlow.DeckGroups(Index).EndPos
            prevTubeGroupViewed = Index
        Else
            prevTubeGroupViewed = 0
            ButFunc(4).Text = "Show deck groups"
            Return
        End If
        ' ButFunc must hold at least five buttons.
        ButFunc(4).Text = "Hide deck groups"
    End Sub

#Region "Set Group"

    Private Sub SetGroup(ByVal GroupIndex As Integer, ByVal selected As Boolean)
        Dim i, to1, from1 As Integer
        Try
            If selected Then
                ' Undo data is captured before the defaults are applied.
                SetUndoGroupData(-1, False)
                SetDefaultGroupdata()
                from1 = EditWorkFlow.DeckGroups(GroupIndex).StartRack
                to1 = EditWorkFlow.DeckGroups(GroupIndex).EndRack
                ' Marks every rack from StartRack to EndRack inclusive, so RackSelected must cover
                ' those indices.
                For i = from1 To to1
                    RackSelected(i) = True
                Next
                ' getmaxRacks reads SelectedGroup, not GroupIndex, so the count is only right when
                ' they match. For example StartRack 2 and EndRack 4 gives 3.
                NoOfSelectedRacks = getmaxRacks()

                SetDeckGroup_Objects(EditWorkFlow.DeckGroups(GroupIndex), SelectedGroup, DeckData.gWFRacks)
                Search_Set_DeckGroup(EditWorkFlow.DeckGroups, GraphicTopViewObj, GroupIndex, True, Nothing, 0)
                UpdateButtons()
            Else
                If Not IsNothing(EditWorkFlow.DeckGroups(GroupIndex)) Then
                    Editor.ResetDeckGroup_isUsed(EditWorkFlow.DeckGroups)
                    ReSet_GroupObjects(GroupIndex, Nothing, False)
                End If
                ' Reset even when the group entry is Nothing.
                NoOfSelectedRacks = 0
            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub



#End Region

    Private Function getmaxRacks() As Integer
        Return EditWorkFlow.DeckGroups(SelectedGroup).EndRack - EditWorkFlow.DeckGroups(SelectedGroup).StartRack + 1
    End Function


    Private Sub AddNewGroup()
        ' The group that was at SelectedGroup, and every group after it, moves up one index.
        ' SelectedGroup then refers to the new empty group.
        EditWorkFlow.DeckGroups.Insert(SelectedGroup, New wfDeckGroup)
        AcceptChanges(True)
        PaintRange(Me, SelectedGroup, GraphicTopViewObj, EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack, EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack, False, Nothing)
    End Sub

    Private Sub AcceptChanges(Optional ByVal accept As Boolean = True)

        'Check to see if we are in a valid deckgroup – if not exit, else…
        If SelectedGroup = -1 Then Return

        ' Only these two modes touch the group's data. Validation and rack usage below are still
        ' refreshed in every mode.
        If EditMode = enumEditMode.EditGroup Or EditMode = enumEditMode.EditNew Then

            ' Rejecting clears the range to -1 and empties GroupObjType, leaving the group with no
            ' tubes.
            If Not accept Then
                With EditWorkFlow.DeckGroups(SelectedGroup)

                    'Overwrite values that could have been added
                    .StartPos = -1
                    .EndPos = -1

                    .StartRack = -1
                    .EndRack = -1

                    .GroupObjType = ""

                End With
            Else
                ' When the current group can be skipped, colours and object info are left as they
                ' are.
                If Not canSkipGroup Then

                    GroupColors.Reset()
                    Editor.SetDeckObjInfo(EditWorkFlow.DeckGroups(SelectedGroup), Nothing)
                End If
            End If
        End If

        ' Set even on reject, so every accepted or rejected edit forces validation.
        Editor.NeedToDoValidation = True
        Editor.SetRacksUsed(EditWorkFlow, DeckData.gWFRacks)

        UpdateButtons()
    End Sub

End Class
