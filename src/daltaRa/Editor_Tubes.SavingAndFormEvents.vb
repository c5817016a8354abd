Imports daltaRa.Common

Imports daltaRa.Presentation
Imports Newtonsoft.Json.Linq
Imports daltaRa.Sampler
Imports daltaRa.Common.CommonMethods
Imports System.Threading.Thread
Imports System.Math
Imports System.Net.Sockets
Imports daltaRa.Common.CommonMethods.IniFile
Imports System.ComponentModel

Imports daltaRa.FileSystem
Imports daltaRa.BusinessLogic
Imports daltaRa.Workflow
Imports daltaRa.Common.Logger
Imports System.Drawing
Imports daltaRa.Presentation.UIFactory
Imports daltaRa.Database
Imports daltaRa.Common.Assays.NVTL
Imports daltaRa.PresentationLayer.Models

Partial Public Class Editor_Tubes
    Inherits System.Windows.Forms.Form

    Implements Interfaces_VB.iFormDisplay_New

#Region "Variables"
    Dim PrevStartPos, PrevEndPos As Integer
    Dim PrevStartRack, PrevEndRack As Integer
    Dim pnl_FilterLengthEntry As pnl_SimplePanel
#End Region

#Region "Update: Editor_Tubes - Header and Deck"
    Private Sub Magnify() 'Code adjusted for resizing the deck
        Dim Group As wfDeckGroup = _EdDeckGroup

        ' The panel stays hidden while it is resized and its tubes are redrawn. It is shown once
        ' at the end rather than repainted at each step.
        backpanel.Visible = False
        ' For example, a start width of 800 at a scale factor of 1.5 gives a panel 1200 wide.
        backpanel.Width = StartWidth * ScaleFactor 'Code adjusted for resizing the application based on user resolution
        backpanel.Height = StartHeight * ScaleFactor 'Code adjusted for resizing the application based on user resolution

        ' Redraws the tubes so that they resize with the Magnify level
        If Not IsNothing(ButFunc(15)) And Not IsNothing(ButFunc(16)) AndAlso Not ButFunc(16).HLState Then
            ShowLayers()
        Else
            ' Only racks present in the edited rack list are redrawn. Gaps in the group's rack
            ' range are skipped.
            For i = Group.GroupStartRack To Group.GroupEndRack
                If (DeckDisplay.RackExists(i, _EdRacks)) Then
                    DeckDisplay.DrawDeckObjects(Me, EditRack, EditObj, i, _EdRacks(i))
                End If
            Next
        End If
        backpanel.Visible = True

    End Sub

    Private Sub ResetMagnifyButttons() 'Code adjusted for Resolutions
        ' The scale factor runs from 1 to 3. At 3, button 6 is disabled.
        If ScaleFactor >= 3 Then
            ButFunc(6).Enabled = False 'Magnify Out button
            ScrollEnabled = True
        Else
            ButFunc(6).Enabled = True 'Magnify Out button
            ScrollEnabled = True
        End If
        ' At a scale factor of 1 the deck fits, so scrolling is turned off. This block alone
        ' decides the final value of ScrollEnabled.
        If ScaleFactor <= 1 Then
            ButFunc(7).Enabled = False 'Upward scroll button
            ButFunc(8).Enabled = False 'Downward scroll button
            ScrollEnabled = False
        Else
            ButFunc(7).Enabled = True 'Upward scroll button
            ButFunc(8).Enabled = True 'Downward scroll button
            ScrollEnabled = True
        End If
    End Sub

#End Region

#Region "Functions Buttons"
    Private Function AllVolumesSet() As Boolean
        ' A single object with a zero starting volume makes the result False.
        For I1 = 0 To Editor.MaxObjects(_EdDeckGroup, _EdRacks)
            If _EdDeckGroup.DeckObjects(I1).SetTubeVolume = 0 Then
                Return False
            End If
        Next
        Return True
    End Function


#Region "Reset"

#End Region

    Public Sub Back_Click(sender As but_IndentedRound, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Back_Button.ToString(), sender.Text)
        Dim [exit] As Boolean = False

        ' Passing False checks for changes without writing audit entries. The audit is written
        ' only when changes are accepted.
        If UpdateChanges(Editor_Tubes.ChangeType.All, False) Then
            FrmDialog.DisplayMessage("There are unsaved changes, would you like to save them?", "Yes|No", Me, , , , True, , , , , True)
            FrmDialog.ShowDialog(Me)
            If Common.Msg.dialogReply = System.Windows.Forms.DialogResult.Yes Then
                ' Saving closes the form itself, so the form is only disposed here. Answering No
                ' falls through and closes without saving.
                UpdateChanges(Editor_Tubes.ChangeType.All, True)
                SaveUnsavedChanges()
                If Not Me.Visible Then Me.Dispose()
                Exit Sub
            End If
        End If

        Transition.fade_out(Me, 2)
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        Select Case sender.Tag.ToString()
            Case "Accept Changes"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.Back_Button.ToString(), sender.Tag.ToString())
                ' Passing True writes one audit entry for each changed setting before saving.
                If UpdateChanges(Editor_Tubes.ChangeType.All, True) Then
                    SaveUnsavedChanges()
                    If Not Me.Visible Then Me.Dispose()
                    Exit Sub
                End If
                ' When nothing changed, the caller is told so and the form closes without saving.
                Common.Msg.dialogMessage = "Not Changed"
                Transition.fade_out(Me, 2)
                Me.Hide()
                Me.Close()
                Me.Dispose()
        End Select
    End Sub
#End Region

#Region "Saving Changes"
    Private Sub SaveUnsavedChanges()
        Dim selectedTubeVolume As Single
        Dim deckGroupCluster As New List(Of Integer)
        ' The group's first rack sets the tube volume applied to every shared group. It is read
        ' before anything is copied back into the workflow.
        selectedTubeVolume = _EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume
        WaitDisplay(Me, True, "Applying changes. Please wait...")

        ' The cluster is only built when the tube type changed. Otherwise the list stays empty and
        ' the loop below updates no other group.
        If UpdateChanges(Editor_Tubes.ChangeType.TubeType, False) Then
            If Not UpdateDeckGroupClusterRacksVolumes(deckGroupCluster, selectedTubeVolume) Then
                WaitDisplay(Me)
                Exit Sub
            End If
        End If
        ' This compares against the workflow's stored group before the clone below replaces it.
        ' Moving this check after the clone would always find the volumes equal.
        If _EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume <> EditWorkFlow.DeckGroups(_EdDeckGroup.GroupIndex).CurrentRack.MaxTubeVolume Then
            UpdatePresetVolumes(_EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume, _EdDeckGroup.StartRack, _EdDeckGroup.EndRack)
        End If
        ' The other groups are updated only after this clone. That way the group's own entry in
        ' the cluster is adjusted on the copy just stored.
        EditWorkFlow.DeckGroups(Selected_Group) = _EdDeckGroup.Clone()

        For Each groupIndex In deckGroupCluster
            Dim deckGroup As wfDeckGroup
            deckGroup = EditWorkFlow.DeckGroups(groupIndex)
            UpdateDeckGroupRacksVolumes(deckGroup, selectedTubeVolume, _EdRacks(_EdDeckGroup.StartRack).TubeType, False)
        Next

        For I1 = 0 To _EdRacks.Count - 1
            ' Only racks that exist, have a position and are marked changed are written back to
            ' the deck data. Their edit panels are hidden and released so they are not reused.
            If (DeckDisplay.RackExists(I1, _EdRacks) AndAlso _EdRacks(I1).Position > -1 AndAlso _EdRacks(I1).Changed = True) Then
                DeckData.gWFRacks(I1) = _EdRacks(I1).Clone()
                If I1 < EditRack.Length AndAlso EditRack(I1) IsNot Nothing Then
                    EditRack(I1).Visible = False
                    EditRack(I1) = Nothing
                End If
            End If
        Next
        DeckDisplay.SetDeckGroup_Objects(EditWorkFlow.DeckGroups(Selected_Group), Selected_Group, Nothing)
        WaitDisplay(Me)
        ' The caller reads this message to tell whether the editor changed anything.
        Common.Msg.dialogMessage = "Changed"
        Editor_Workflow.needToSave = True

        Transition.fade_out(Me, 2)
        Me.Hide()
        Me.Close()
    End Sub

#Region "update changes"
    ''' <summary>
    ''' Applies selected volume changes to deck groups sharing same deck.
    ''' </summary>
    ''' <param name="deckGroupCluster">Deck groups sharing same deck.</param>
    ''' <param name="deckGroupMaxTubeVolume">Selected maximum tube volume.</param>
    Private Function UpdateDeckGroupClusterRacksVolumes(ByRef deckGroupCluster As List(Of Integer), deckGroupMaxTubeVolume As Single) As Boolean
        Dim locations As New List(Of Integer)
        Dim msg As String = String.Format( _
            "A rack can only have one type of tubes.{0} The {1} in position(s): ", _
            Environment.NewLine, _
            _EdRacks(_EdDeckGroup.StartRack).RackClass.Name _
        )

        ' The cluster always starts with this group's own index, and the caller later updates
        ' every group in the list. That includes this group, even when no other group shares a
        ' rack.
        deckGroupCluster.Add(_EdDeckGroup.GroupIndex)
        For i As Integer = _EdDeckGroup.StartRack To _EdDeckGroup.EndRack
            locations.Add(i)
        Next

        For groupIndex = 0 To EditWorkFlow.DeckGroups.Count - 1
            Dim isPartOfCluster As Boolean
            Dim deckGroup As wfDeckGroup

            If deckGroupCluster.Contains(groupIndex) Then
                Continue For
            End If

            deckGroup = EditWorkFlow.DeckGroups(groupIndex)
            If deckGroup Is Nothing Then
                Continue For
            End If

            isPartOfCluster = False
            For rackPos = deckGroup.StartRack To deckGroup.EndRack
                If (locations.Contains(rackPos)) Then
                    isPartOfCluster = True
                End If
            Next

            If (isPartOfCluster = True) Then
                deckGroupCluster.Add(groupIndex)
                For rackPos = deckGroup.StartRack To deckGroup.EndRack
                    If (Not locations.Contains(rackPos)) Then
                        locations.Add(rackPos)
                    End If
                Next

                ' Setting the index to -1 makes the loop's Next bring it back to 0, so the scan
                ' starts over after each new group joins. A group that overlaps only racks added
                ' in this pass is still found. The scan ends because a restart happens only after
                ' another group has been added, and groups already in the cluster are skipped.
                groupIndex = -1
            End If
        Next

        ' The warning and the confirmation appear only when at least one other group shares a
        ' rack. With a cluster of one, the function returns True without asking.
        If (deckGroupCluster.Count > 1) Then
            Dim deckGroupVolumesReset As String
            locations.Sort()
            For i As Integer = 0 To locations.Count - 1
                If (i <> 0) Then
                    msg &= ", "
                End If
                ' Rack locations are stored from 0 but shown from 1, so location 0 appears as "1".
                msg &= (locations(i) + 1).ToString()
            Next

            msg &= String.Format( _
                " share(s) multiple deck groups.{0}{0}" & _
                " By changing the tube type of the current 'Group {1}' to {2}ml you will also change the tube type for all these deck groups to {2}ml: ", _
                Environment.NewLine, _
                _EdDeckGroup.GroupIndex, _
                deckGroupMaxTubeVolume / 1000 _
            )
            deckGroupCluster.Sort()
            For i As Integer = 0 To deckGroupCluster.Count - 1
                If (i <> 0) Then
                    msg &= ", "
                End If
                msg &= "Group " & deckGroupCluster(i).ToString()
            Next
            msg &= ", as these deck groups must be of the same tube type."

            deckGroupVolumesReset = ""
            For Each groupIndex In deckGroupCluster
                Dim deckGroup As wfDeckGroup
                deckGroup = EditWorkFlow.DeckGroups(groupIndex)
                For deckObjIndex = 0 To deckGroup.DeckObjects.Count - 1
                    If (deckGroup.DeckObjects(deckObjIndex).SetTubeVolume > deckGroupMaxTubeVolume) Then
                        deckGroupVolumesReset = String.Format( _
                            "{0}{0}Additionally, some of the previously set starting-volumes for tubes in these deck groups will exceed the maximum tube volume selected. These starting volumes will be reset to the new selected maximum tube volume of {1}ml.", _
                            Environment.NewLine, _
                            deckGroupMaxTubeVolume / 1000 _
                        )
                        ' One exceeding tube is enough to add the reset notice. The outer loop
                        ' then stops as well, so the notice appears at most once.
                        Exit For
                    End If
                Next

                If (Not CommonMethods.IsNullOrEmpty(deckGroupVolumesReset)) Then
                    Exit For
                End If
            Next

            msg &= String.Format( _
                deckGroupVolumesReset & _
                "{0}{0}Press 'OK' to agree to all mentioned changes.{0}Press 'Cancel' to keep the previously selected maximum tube volume.", _
                Environment.NewLine _
            )

            FrmDialog.DisplayMessage(msg, "OK|Cancel", Me, , , , True, , , , , True)
            FrmDialog.ShowDialog(Me)
            ' On Cancel the caller abandons the save. The cluster groups keep their previous tube
            ' type.
            If (Common.Msg.dialogReply = DialogResult.Cancel) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns whether any setting in the requested category differs from the stored workflow. As a
    ''' side effect it enables or disables the Accept button, even when called only as a check.
    ''' </summary>
    Private Function UpdateChanges(change_Type As ChangeType, Optional writeaudit As Boolean = True) As Boolean
        Dim UpdateVar As Boolean = False
        Dim txt As String = String.Format("Deck Group {0}: ", _EdDeckGroup.GroupIndex)
        Dim strMsg As String = String.Empty

        If (change_Type = Editor_Tubes.ChangeType.StartPos) Or (change_Type = Editor_Tubes.ChangeType.SelectAll) Or (change_Type = Editor_Tubes.ChangeType.SelectPort) Or (change_Type = Editor_Tubes.ChangeType.All) Then  'Start Position
            If (PrevStartRack <> _EdDeckGroup.StartRack) Or (PrevStartPos <> _EdDeckGroup.StartPos) Then
                UpdateVar = True
                ' Positions and racks are recorded from 1, while the group stores them from 0.
                If writeaudit Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                            EnumAuditEventLabel.Edit_Deck_Group_Start_Pos.ToString(), txt, EditWorkFlow.DeckGroups(Selected_Group).StartPos + 1, EditWorkFlow.DeckGroups(Selected_Group).StartRack + 1, _EdDeckGroup.StartPos + 1, _EdDeckGroup.StartRack + 1)
            End If
        End If

        If (change_Type = Editor_Tubes.ChangeType.EndPos) Or (change_Type = Editor_Tubes.ChangeType.SelectAll) Or (change_Type = Editor_Tubes.ChangeType.SelectPort) Or (change_Type = Editor_Tubes.ChangeType.All) Then  'End Position
            If (PrevEndRack <> _EdDeckGroup.EndRack) Or (PrevEndPos <> _EdDeckGroup.EndPos) Then
                UpdateVar = True
                If writeaudit Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                          EnumAuditEventLabel.Edit_Deck_Group_End_Pos.ToString(), txt, EditWorkFlow.DeckGroups(Selected_Group).EndPos + 1, EditWorkFlow.DeckGroups(Selected_Group).EndRack + 1, _EdDeckGroup.EndPos + 1, _EdDeckGroup.EndRack + 1)
            End If
        End If

        If (change_Type = Editor_Tubes.ChangeType.Capped) Or (change_Type = Editor_Tubes.ChangeType.All) Then 'Capped
            If (_EdDeckGroup.ObjCapped <> EditWorkFlow.DeckGroups(Selected_Group).ObjCapped) Then
                UpdateVar = True
                If writeaudit Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                                 EnumAuditEventLabel.Edit_Modify_Tube_Cap.ToString(), txt, EditWorkFlow.DeckGroups(Selected_Group).ObjCapped.ToString(), _EdDeckGroup.ObjCapped.ToString())
            End If
        End If

        If (change_Type = Editor_Tubes.ChangeType.EnableVolumeValidation) Or (change_Type = Editor_Tubes.ChangeType.All) Then 'Validate volume transferred
            If (_EdDeckGroup.EnableVolumeValidaion <> EditWorkFlow.DeckGroups(Selected_Group).EnableVolumeValidaion) Then
                UpdateVar = True
                If writeaudit Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                            EnumAuditEventLabel.Turn_Volume_Validation_On_Off.ToString(), txt,
                                            EditWorkFlow.DeckGroups(Selected_Group).EnableVolumeValidaion.ToString(), _EdDeckGroup.EnableVolumeValidaion.ToString())
            End If
        End If

        If (change_Type = Editor_Tubes.ChangeType.Barcode) Or (change_Type = Editor_Tubes.ChangeType.All) Then  'Barcode
            If (_EdDeckGroup.RecordBarCodes <> EditWorkFlow.DeckGroups(Selected_Group).RecordBarCodes) Then
                UpdateVar = True
                If writeaudit Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                         EnumAuditEventLabel.Edit_Modify_Tube_Barcode.ToString(), txt, EditWorkFlow.DeckGroups(Selected_Group).RecordBarCodes.ToString(), _EdDeckGroup.RecordBarCodes.ToString())
            End If
        End If

        If (change_Type = Editor_Tubes.ChangeType.TubeType) Or (change_Type = Editor_Tubes.ChangeType.All) Then  'TubeTypes
            For iRack = _EdDeckGroup.StartRack To _EdDeckGroup.EndRack
                If (DeckDisplay.RackExists(iRack, _EdRacks)) Then
                    If (_EdRacks(iRack).MaxTubeVolume <> DeckData.gWFRacks(iRack).MaxTubeVolume) Or _
                        (_EdRacks(iRack).TubeType <> DeckData.gWFRacks(iRack).TubeType) Or _
                        (_EdRacks(iRack).IsTubeTypeSelected <> DeckData.gWFRacks(iRack).IsTubeTypeSelected) Then
                        UpdateVar = True
                        If writeaudit Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                                     EnumAuditEventLabel.Deck_Group_Preset_Tubes_Change.ToString(), txt,
                                       TaskData.FormatSelectedTube(DeckData.gWFRacks(iRack).MaxTubeVolume, DeckData.gWFRacks(iRack).TubeType.ToString(), DeckData.gWFRacks(iRack).DefaultObjectHeight.ToString()),
                                       TaskData.FormatSelectedTube(_EdRacks(iRack).MaxTubeVolume, _EdRacks(iRack).TubeType, DeckData.gWFRacks(iRack).DefaultObjectHeight.ToString()))
                    End If
                End If
            Next
        End If

        If (change_Type = Editor_Tubes.ChangeType.SetVolume) Then
            ' A volume-set request always counts as a change, with no comparison against the
            ' stored values.
            UpdateVar = True
            If writeaudit Then
                For iRack = _EdDeckGroup.StartRack To _EdDeckGroup.EndRack
                    If (DeckDisplay.RackExists(iRack, _EdRacks)) Then
                        Dim preTubeType As String = _EdRacks(_EdDeckGroup.StartRack).TubeType
                        AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                           EnumAuditEventLabel.Deck_Group_Preset_Tubes_Change.ToString(), txt,
                                   TaskData.FormatSelectedTube(DeckData.gWFRacks(iRack).MaxTubeVolume, DeckData.gWFRacks(iRack).TubeType.ToString(), DeckData.gWFRacks(iRack).DefaultObjectHeight.ToString()),
                                   TaskData.FormatSelectedTube(_EdRacks(iRack).MaxTubeVolume, preTubeType, DeckData.gWFRacks(iRack).DefaultObjectHeight.ToString()))
                    End If
                Next
            End If

        End If


        If (change_Type = Editor_Tubes.ChangeType.AllVolume) Or (change_Type = Editor_Tubes.ChangeType.All) Then
            If (AllVolChanged = True) Then
                UpdateVar = True
                ' Only the first object's volume is recorded for a fill-all change.
                If writeaudit Then AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name,
                                        EnumAuditEventLabel.Edit_Set_Fill_All_Cells_Volume_To.ToString(), txt, EditWorkFlow.DeckGroups(Selected_Group).DeckObjects(0).SetTubeVolume, _EdDeckGroup.DeckObjects(0).SetTubeVolume)
            End If
        End If

        If (change_Type = Editor_Tubes.ChangeType.Volume) Or (change_Type = Editor_Tubes.ChangeType.All) Then
            If (VolChanged = True) Then
                UpdateVar = True
                If writeaudit Then
                    For I1 = 0 To Editor.MaxObjects(_EdDeckGroup, _EdRacks)
                        Try
                            If EditWorkFlow.DeckGroups(Selected_Group).DeckObjects(I1).SetTubeVolume <> _EdDeckGroup.DeckObjects(I1).SetTubeVolume Then
                                AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, _
                                        EnumAuditEventLabel.Edit_Change_Fill_Cell_Volume.ToString(), txt, I1 + 1, EditWorkFlow.DeckGroups(Selected_Group).DeckObjects(I1).SetTubeVolume, _EdDeckGroup.DeckObjects(I1).SetTubeVolume)
                            End If
                        Catch ex As Exception
                            If ex.Message.ToLower.Contains("index was out of range") Then
                                AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, _
                                    EnumAuditEventLabel.Edit_Change_Fill_Cell_Volume_Deleted.ToString(), I1 + 1, _EdDeckGroup.DeckObjects(I1).SetTubeVolume)
                            End If
                        End Try
                    Next
                End If
            End If
        End If

        If (change_Type = Editor_Tubes.ChangeType.InstalledSubTool) Or (change_Type = Editor_Tubes.ChangeType.All) Then 'subtool.
            For iRack = _EdDeckGroup.StartRack To _EdDeckGroup.EndRack
                If ((DeckDisplay.RackExists(iRack, _EdRacks)) AndAlso (_EdRacks(iRack).InstalledSubTool <> DeckData.gWFRacks(iRack).InstalledSubTool)) Then
                    UpdateVar = True
                    If writeaudit Then
                        Dim preTubeType As String = _EdRacks(_EdDeckGroup.StartRack).TubeType
                        AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.Edit_sub_tool.ToString(), txt,
                               TaskData.FormatSelectedTube(DeckData.gWFRacks(iRack).MaxTubeVolume, DeckData.gWFRacks(iRack).TubeType.ToString(), DeckData.gWFRacks(iRack).DefaultObjectHeight.ToString()),
                               TaskData.FormatSelectedTube(_EdRacks(iRack).MaxTubeVolume, preTubeType, DeckData.gWFRacks(iRack).DefaultObjectHeight.ToString()))
                    End If
                End If
            Next
        End If

        If (change_Type = Editor_Tubes.ChangeType.CartridgeType) OrElse (change_Type = Editor_Tubes.ChangeType.All) Then
            If (_EdDeckGroup.CurrentDeckObj.CartridgeTypeId <> EditWorkFlow.DeckGroups(Selected_Group).CurrentDeckObj.CartridgeTypeId) Then
                UpdateVar = True
                If writeaudit Then
                    Dim cartridgeTypes = New CartridgeTypes()
                    Dim preCartridgeType = cartridgeTypes.GetDescriptionByID(EditWorkFlow.DeckGroups(Selected_Group).CurrentDeckObj.CartridgeTypeId)
                    Dim curCartridgeType = cartridgeTypes.GetDescriptionByID(_EdDeckGroup.CurrentDeckObj.CartridgeTypeId)
                    AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.Edit_pre_cartridge.ToString(), txt, preCartridgeType, curCartridgeType)
                End If
            End If

        End If

        If (change_Type = Editor_Tubes.ChangeType.NeedleBaseOffset) Or (change_Type = Editor_Tubes.ChangeType.All) Then
            If _EdDeckGroup.NeedleToBaseOffset <> EditWorkFlow.DeckGroups(SelectedGroup).NeedleToBaseOffset Then
                UpdateVar = True
            End If
        End If

        ' Even with changes, the result is False while any existing rack in the group has no tube
        ' type selected. This keeps Accept disabled until every rack has one.
        If (UpdateVar) Then
            For iRack = _EdDeckGroup.StartRack To _EdDeckGroup.EndRack
                If (DeckDisplay.RackExists(iRack, _EdRacks)) Then
                    If (Not Workflow.wfValidator.IsTubeTypeSelected(_EdRacks(iRack))) Then
                        UpdateVar = False
                        Exit For
                    End If
                End If
            Next
        End If

        but_Menu(0).Enabled = UpdateVar
        Return (UpdateVar)
    End Function

#End Region

#End Region

#Region "Rack"

#End Region

#Region "Deck"
#End Region

#Region "Rack Label"
#End Region

#Region "Rack Volumes"
#End Region

#Region "Filter Length"

    Private Sub UpdateFilterLength(Index As Integer, LengthValue As Integer?, Optional IsValidated As Boolean = False)
        ' A null length leaves the stored length and the button text unchanged, but the entry
        ' state is still refreshed.
        If LengthValue.HasValue Then
            _EdDeckGroup.DeckObjects(Index).ObjLength = LengthValue
            butEnterFilterLength.Text = LengthValue.ToString()
        End If
        SetFilterLengthUI(IsValidated)
    End Sub

    Private Sub SetFilterLengthUI(IsValidated As Boolean)
        If IsValidated Then
            Button_Flash.FlashText(pnl_FilterLengthEntry, 0, Color.White, Nothing, False)
            but_Menu(0).Enabled = True
        Else
            ' An unvalidated length flashes the entry panel orange and shows "0". Accept stays
            ' disabled until a validated length is entered.
            Button_Flash.FlashText(pnl_FilterLengthEntry, 500, Color.White, Skin_1.Skin.Orange, False)
            butEnterFilterLength.Text = "0"
            but_Menu(0).Enabled = False
        End If
    End Sub

#End Region

#Region "Numerical Buttons"

    Private Sub RenumberVolumeButs()
        ' Renumber volume buttons(1-6)

        For I1 = 0 To (Editor.MaxObjects(_EdDeckGroup, _EdRacks) - 1)
            ' Button labels start at 1, while the list index starts at 0.
            pnlVol(I1).Text = (I1 + 1).ToString()
        Next
    End Sub
#End Region

#Region "KeyPad"
#End Region

#Region "Form Handlers"
    Private Sub Tube_Editor_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub
    Private Sub Editor_Tubes_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The page name must be set before the help header is shown, because the header reads it.
        Declarations.PageMenu = "Tube Editor"
        Header_New.ShowPageHelp(PageMenu, False)
        SetPos(Me)
        Show()
        Me.BringToFront()
        Transition.fade_in(Me, 10)
    End Sub

    Private Sub Tube_Editor_MouseEnter(sender As Object, e As System.EventArgs) Handles Me.MouseEnter
    End Sub

    Private Sub Tube_Editor_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
        If Visible Then
            ' The form is positioned again every time it becomes visible, not only when it is
            ' first loaded.
            SetPos(Me)
        End If
    End Sub

#End Region


    Partial Private Class CartridgeTypeSelector
    End Class


End Class
