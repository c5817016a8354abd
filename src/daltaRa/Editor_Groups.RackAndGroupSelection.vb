Imports daltaRa.Common
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.PresentationLayer
Imports daltaRa.Sampler


Partial Public Class Editor_Groups
    Inherits System.Windows.Forms.Form
    Implements iDS, Interfaces_VB.iFormDisplay_New

#Region "Multi-racks"

    Private MultiGroupSelected As Integer
#End Region

    Private groupIsSkipped As Boolean

#Region "TopViv Form Variables"

    Private FirstGroupDisp As Integer

#End Region

#Region "Form Control Procedures"

    ''' <summary>
    ''' Handles a click on the deck rack at index, depending on EditMode and the racks already
    ''' selected.
    ''' </summary>
    Private Sub RackSelect(ByVal index As Integer)
        Try
            Dim RackStartPos As Integer
            Dim RackEndPos As Integer
            Dim objType As String = String.Join(",", AppGlobals.DeckObjectTypes().ToArray())
            Dim isSelectable As Boolean = False
            Dim redraw As Boolean = False

            ' Three branches. A first click in None or EditNew starts a group. A click on an
            ' unselected rack tries to extend the current group. A click on a selected rack in
            ' EditNew, or any other click while the group is a port group, removes a rack, deletes
            ' the group or cycles ranges. Or and And here evaluate both sides.
            If ((EditMode = enumEditMode.None) Or (EditMode = enumEditMode.EditNew)) And (NoOfSelectedRacks = 0) Then

                If gWFRacks(index).IsType(objType, -1, True) Then
                    isSelectable = True
                End If
                ' A rack can start a group only when its type is in the deck object list and at
                ' least one of its objects is still ungrouped.
                If isSelectable And CanSelectForNewGroup(index) Then
                    SelectedGroup = EditWorkFlow.GetNextDeckGroup(True) 'Find next available group
                    If IsNothing(EditWorkFlow.DeckGroups(SelectedGroup)) Then
                        EditWorkFlow.DeckGroups(SelectedGroup) = New wfDeckGroup
                    End If

                    EditWorkFlow.DeckGroups(SelectedGroup).GroupIndex = SelectedGroup
                    EditWorkFlow.DeckGroups(SelectedGroup).Color = GroupColors.GetGroupColor(SelectedGroup)

                    SelectedGroupIsPort = gWFRacks(index).isPortType("", True)
                    ' A tube group starts as capped only when the rack class has a positive
                    ' default cap thickness.
                    If gWFRacks(index).IsType("TUBE", -1, True) AndAlso gWFRacks(index).RackClass.DefaultCapThickness > 0 Then
                        EditWorkFlow.DeckGroups(SelectedGroup).ObjCapped = EnumCapped.Capped
                    Else
                        EditWorkFlow.DeckGroups(SelectedGroup).ObjCapped = EnumCapped.NotCapped
                    End If
                    ' Volume validation starts enabled only for tube and port groups.
                    If gWFRacks(index).IsType("TUBE", -1, True) OrElse SelectedGroupIsPort Then
                        EditWorkFlow.DeckGroups(SelectedGroup).EnableVolumeValidaion = EnumEnableVolumeValidation.Enabled
                    Else
                        EditWorkFlow.DeckGroups(SelectedGroup).EnableVolumeValidaion = EnumEnableVolumeValidation.Disabled
                    End If
                    EditWorkFlow.DeckGroups(SelectedGroup).RecordBarCodes = False
                    ' Called before EditMode becomes EditNew and before CreateDeckGroups sets the
                    ' group's range.
                    SetUndoGroupData(-1, False)
                    EditMode = enumEditMode.EditNew
                    ShowRackDescription(True, index)
                    If SelectedGroupIsPort Then
                        If CreateDeckGroups(index, enumCheckType.FirstPort) Then

                            MultiGroupSelected = 0
                            NoOfSelectedRacks += 1
                            SelRackGroup = gWFRacks(index).ClusterNo
                            ' MultiRackGroup is filled by CreateDeckGroups, so this must stay
                            ' after that call succeeds.
                            CreateGroupButton(SelectedGroup, True, MultiRackGroup(FirstRackGroups).StartRack)
                            RedrawGroupsButs(GroupType.All, -1)
                            BringGroupButIntoView(SelectedGroup)
                            HighLightGroupBut(SelectedGroup, True)
                            UpdateButtons()
                            ' RackSelected and the count change only when CreateDeckGroups
                            ' succeeds. On failure EditMode is already EditNew with no racks
                            ' selected, so the next click goes through the first-rack path again.
                            RackSelected(index) = True
                            redraw = True
                            EditMenuHolder.Visible = True
                            ShowDescription()
                            ResetEditMenu(SelectedGroup)
                        End If
                    Else
                        If CreateDeckGroups(index, enumCheckType.First) Then

                            MultiGroupSelected = 0
                            NoOfSelectedRacks += 1
                            SelRackGroup = gWFRacks(index).ClusterNo
                            CreateGroupButton(SelectedGroup, True, MultiRackGroup(FirstRackGroups).StartRack)
                            RedrawGroupsButs(GroupType.All, -1)
                            BringGroupButIntoView(SelectedGroup)
                            HighLightGroupBut(SelectedGroup, True)
                            UpdateButtons()
                            RackSelected(index) = True
                            redraw = True
                            EditMenuHolder.Visible = True
                            ShowDescription()
                            ResetEditMenu(SelectedGroup)
                        End If

                    End If

                End If

            ElseIf Not RackSelected(index) Then 'Add rack to group?
                ' Only racks of the same ClassID as the group's current rack can extend it. Other
                ' clicks are ignored without a message.
                If EditWorkFlow.DeckGroups(SelectedGroup).CurrentRack.ClassID = gWFRacks(index).ClassID Then
                    If CreateDeckGroups(index, enumCheckType.Add) Then
                        NoOfSelectedRacks += 1
                        UpdateGroup(SelectedGroup, True)
                        RackSelected(index) = True
                        redraw = True
                        ' Once a second rack is added, FirstRackGroups drops to 0, so later range
                        ' cycling always stays on range 0.
                        FirstRackGroups = 0
                        UpdateButtons()

                    End If
                End If

            ElseIf (RackSelected(index) And EditMode = enumEditMode.EditNew) Or SelectedGroupIsPort Then 'Remove rack from group?

                ' When the first rack offers more than one range, clicking a selected rack cycles
                ' to the next range instead of removing it. SwitchMultiGroups(-1) wraps after
                ' FirstRackGroups, so with FirstRackGroups = 2 the order is 0, 1, 2, 0.
                If MultiRackGroup.Count > 1 Then
                    SwitchMultiGroups(-1, False)
                Else
                    ' The span is captured before removal so that PaintRange below repaints the
                    ' old extent.
                    RackStartPos = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack
                    RackEndPos = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack
                    Dim validDeleteion As Boolean = True
                    ' Removing the last selected rack deletes the whole group, and only after the
                    ' user confirms. dialogReply is read after DispMsg returns.
                    If NoOfSelectedRacks = 1 Then 'Check if group is used
                        If EditWorkFlow.DeckGroups(SelectedGroup).IsUsed Then
                            DispMsg("This deck group is used in the workflow." & vbNewLine & "Deleting this deck group will remove it from the workflow" & vbNewLine & "Do you want to continue?", "Yes|No", Nothing)
                        Else
                            DispMsg("This action will delete the deck group" & vbNewLine & "Do you want to continue?", "Yes|No", Nothing)
                        End If

                        If dialogReply = DialogResult.Yes Then 'Delete the deck group
                            RemoveTubeGroupFromWorkflow(SelectedGroup)
                            RemoveTubeGroupFromDisplay(SelectedGroup)
                            redraw = True
                            SelectedGroup = -1
                            Deleted = True
                            UpdateButtons()

                        End If
                    Else 'Remove the selected rack from the group
                        If CreateDeckGroups(index, enumCheckType.Remove) Then
                            NoOfSelectedRacks -= 1
                            RackSelected(index) = False
                            PaintRange(Me, SelectedGroup, GraphicTopViewObj, RackStartPos, RackEndPos, False, Nothing)
                            ' When a new group is back down to one rack, it is rebuilt as a first
                            ' rack from GroupStartRack so that its range options are recalculated.
                            If NoOfSelectedRacks = 1 Then
                                If EditMode = enumEditMode.EditNew Then 'Redo as new group
                                    If CreateDeckGroups(EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack, enumCheckType.First) Then
                                    End If
                                End If
                            End If
                            UpdateButtons()
                            redraw = True
                        End If
                    End If
                End If
            End If

            If redraw And NoOfSelectedRacks > 0 Then 'Show
                ShowObjects()
                UpdateButtons()
            End If
        Catch ex As Exception
            ' Exceptions are only logged. State already changed above is not rolled back.
            daltaRa.PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when any object in slots 0 to MaxObjects has GroupNo 0. A missing rack gives
    ''' False.
    ''' </summary>
    Private Function CanSelectForNewGroup(ByVal rackIndex As Integer) As Boolean
        If Not IsNothing(gWFRacks(rackIndex)) Then
            Dim maxObjects As Integer = gWFRacks(rackIndex).MaxObjects
            For i As Integer = 0 To maxObjects
                If gWFRacks(rackIndex).Objects(i).GroupNo = 0 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only when the current Start/End selection differs from the group's full Group range, so
    ''' Select All would change something. SelectedGroup -1, above 40, or an empty slot gives False.
    ''' </summary>
    Private Function CheckSelectAll() As Boolean
        If SelectedGroup > 40 Then Return False
        If SelectedGroup = -1 OrElse IsNothing(EditWorkFlow.DeckGroups(SelectedGroup)) Then
            Return False
        Else
            With EditWorkFlow.DeckGroups(SelectedGroup)
                If .StartRack = .GroupStartRack And .EndRack = .GroupEndRack And .StartPos = .GroupStartPos And .EndPos = .GroupEndPos Then
                    Return False
                Else
                    Return True
                End If
            End With
        End If
    End Function

    ''' <summary>
    ''' Returns "Ports" when the first rack's class type contains PORT in any case. Any exception
    ''' falls back to "Tubes".
    ''' </summary>
    Private Function FormatSourceType()
        Dim sourceType As String = "Tubes"
        Try
            Dim firstRackIndex As Integer = -1
            If SelectedGroup > -1 Then
                firstRackIndex = EditWorkFlow.DeckGroups(SelectedGroup).StartRack
                If firstRackIndex > -1 Then
                    If gWFRacks(firstRackIndex).RackClass.Type.ToUpper().Contains("PORT") Then
                        sourceType = "Ports"
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return sourceType
    End Function

    Private Sub UpdateButtons()

        ' For example, "Edit Ports & Volumes" when the first rack is a port rack.
        ButFunc(1).Text = $"Edit {FormatSourceType()} & Volumes"

        ' Menus 4 and 5 are enabled only while no groups exist.
        If GroupsExist() Then 'Either Tube groups or Pools exist. Display Compress method
            but_Menu(4).Enabled = False
            but_Menu(5).Enabled = False
        Else
            but_Menu(4).Enabled = True
            but_Menu(5).Enabled = True

        End If


        '** Enable Editing
        ButFunc(3).Enabled = True

        ' View-only users skip all mode-specific layout. Of the edit buttons, only ButFunc(1)
        ' stays enabled.
        If Not Authority.IsAuthorised(EnumPermission.EditDeckGroup) Then
            ButFunc(6).Visible = False
            ButFunc(2).Enabled = False
            ButFunc(0).Enabled = False
            ButFunc(1).Enabled = True
            ButFunc(3).Enabled = False
            pnlNumbering.Visible = False
            ButFunc(7).Enabled = False
            ButFunc(8).Enabled = False
            but_Menu(0).Enabled = False

            pnlNote.Text = "Group Editor is View Only"
            pnlNote.Visible = True
            Deckframe.Text = ""
            Exit Sub
        End If

        If EditMode = enumEditMode.None Then
            ButFunc(6).Visible = False

            '** Select None  

            ButFunc(2).Enabled = CheckForChanges(Nothing, -1)

            '** Edit
            ButFunc(0).Enabled = False
            ButFunc(1).Enabled = False
            '** Delete

            ButFunc(7).Enabled = False
            ButFunc(8).Enabled = False
            but_Menu(0).Enabled = False
            but_Menu(0).Visible = False
            Deckframe.Font = eFont.Font(Deckframe.Font.Name, SysTools.sn(14))

            pnlNote.Text = SetPnlNoteText()
            pnlNote.Visible = True
            pnlNote.ForeColor = Skin.Black
            EditMenuHolder.Visible = False
            '**Need to remove text from the Edit frame
            ShowDescription()

        ElseIf EditMode = enumEditMode.EditNew Then

            '** Undo Edit
            ButFunc(6).Visible = True

            '** Select None
            ButFunc(2).Enabled = CheckForChanges(Nothing, -1)

            '** Edit
            ButFunc(0).Enabled = True
            ButFunc(1).Enabled = True
            '** Delete
            but_Menu(0).Enabled = True
            but_Menu(0).Visible = True
            pnlNumbering.Visible = ShowTubeNumbering()
            ButFunc(7).Enabled = True
            ButFunc(8).Enabled = True
            Deckframe.Text = ""
            Deckframe.Font = eFont.Font(Deckframe.Font.Name, SysTools.sn(14))
            pnlNote.Visible = False

            FlashText(pnlNote, 0, Nothing, Nothing, False)
            ' When opened from the deck display button, the delete menu stays hidden even while
            ' creating a group.
            If _fromWFEditorDeckDisplayButton = True Then
                but_Menu(0).Enabled = False
                but_Menu(0).Visible = False
            End If


        ElseIf EditMode = enumEditMode.EditGroup Then
            '** Undo Edit
            ButFunc(6).Visible = True

            '** Select None
            ButFunc(2).Enabled = CheckForChanges(Nothing, -1)

            '** Edit
            ButFunc(3).Enabled = False
            ' Group 0 is the "none" group chosen in SelectGroup. Accessory groups keep the edit
            ' buttons but not numbering or buttons 7 and 8.
            If SelectedGroup > 0 And Not EditWorkFlow.DeckGroups(SelectedGroup).IsAccessory Then
                ButFunc(0).Enabled = True
                ButFunc(1).Enabled = True
                pnlNumbering.Visible = ShowTubeNumbering()
                ButFunc(7).Enabled = True
                ButFunc(8).Enabled = True
            Else
                ' Reached with SelectedGroup 0 as well, so DeckGroups(0) must exist in EditGroup
                ' mode.
                If EditWorkFlow.DeckGroups(SelectedGroup).IsAccessory Then
                    ButFunc(0).Enabled = True
                    ButFunc(1).Enabled = True
                    pnlNumbering.Visible = False
                    ButFunc(7).Enabled = False
                    ButFunc(8).Enabled = False
                Else
                    If SelectedGroup = 0 Then
                        EditMenuHolder.Visible = True
                        ShowDescription()

                        ShowDescription()

                        pnlNumbering.Visible = False
                    Else
                        EditMenuHolder.Visible = False
                        ShowDescription()
                        pnlNumbering.Visible = False
                    End If

                End If
            End If

            If Not _fromWFEditorDeckDisplayButton Then
                but_Menu(0).Visible = True
                but_Menu(0).Enabled = True
            End If

            Deckframe.Text = ""
            Deckframe.Font = eFont.Font(Deckframe.Font.Name, SysTools.sn(14))
            pnlNote.Visible = False
            FlashText(pnlNote, 0, Nothing, Nothing, False)

        End If
    End Sub

    ''' <summary>
    ''' Always False, so no mode branch ever shows pnlNumbering.
    ''' </summary>
    Private Function ShowTubeNumbering() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds the idle hint from GroupObjType. For three types the list reads "A(s), B(s) or C(s)".
    ''' Empty descriptions are left out. Nothing or "" gives an empty note.
    ''' </summary>
    Private Function SetPnlNoteText() As String
        If IsNothing(group_data.GroupObjType) Or group_data.GroupObjType = "" Then Return ""
        Dim objType As String
        objType = group_data.GroupObjType


        Dim messages As String
        Dim types As String()
        Dim txt As String = String.Empty
        types = Split(objType, ",")
        Dim objString As New List(Of String)
        Dim accessories = SysData.UofW.Accessories.GetAll.ToList()

        For cnt As Integer = 0 To types.Count - 1
            ' Types containing SPEED in any case get a fixed label instead of the description
            ' lookup.
            If types(cnt).ToUpper.Contains("SPEED") Then
                objString.Add($"SPEed Cartridge")
            Else
                objString.Add(ObjectHelper.GetTypeDescription(types(cnt)))
            End If

        Next

        For t As Integer = 0 To objString.Count - 1

            If Not objString(t) = String.Empty Then
                txt = txt & objString(t).Trim() & "(s)"
                If t = objString.Count - 2 Then
                    txt = txt & " or "
                ElseIf t = objString.Count - 1 Then
                Else
                    txt = txt & ", "
                End If
            End If
        Next
        Erase types
        ' The wording depends on whether compatible racks are installed.
        If m_CompatibleRacksExist Then 'The racks exist, but are all in use
            messages = $"Select a rack with unselected {txt} to start a new {selectedGroupID} group"
            If EditWorkFlow.DeckGroups.Count > 0 Then
                messages &= vbNewLine & $"or select an existing {ObjectHelper.GetTypeDescription(objType)} group"
            End If
        Else 'No suitable racks installed
            messages = $"No suitable rack is installed for {selectedGroupID}s"
            messages &= vbNewLine & $"Configure the deck with a rack that holds {txt} and continue"
        End If

        Return messages
    End Function

    ''' <summary>
    ''' In EditNew with a single rack, the current range choice is reapplied and the objects are
    ''' rebuilt. With more racks, only the group's span is repainted.
    ''' </summary>
    Private Sub ShowObjects() ' 'Display objects previous and current group.
        Select Case EditMode
            Case enumEditMode.EditNew
                If NoOfSelectedRacks > 1 Then
                    PaintRange(Me, SelectedGroup, GraphicTopViewObj, EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack, EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack, False, Nothing)
                Else 'Create a new group for first button.
                    SwitchMultiGroups(MultiGroupSelected, False)
                    DeckDisplay.Create_DeckGroupObjects(EditWorkFlow.DeckGroups(SelectedGroup), Nothing)
                    UpdateGroup(SelectedGroup, True)
                End If

            Case enumEditMode.EditGroup
                PaintRange(Me, SelectedGroup, GraphicTopViewObj, EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack, EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack, False, Nothing)
        End Select

    End Sub

#End Region

#Region "Group"

    ''' <summary>
    ''' Puts the group onto range index of MultiRackGroup. An index of -1 advances
    ''' MultiGroupSelected and wraps to 0 after FirstRackGroups.
    ''' </summary>
    Private Sub SwitchMultiGroups(Optional ByVal index As Integer = -1, Optional ByVal isPort As Boolean = False)    'Switch between racks

        If index = -1 Then ' Next index
            MultiGroupSelected += 1
            If MultiGroupSelected > FirstRackGroups Then MultiGroupSelected = 0
            index = MultiGroupSelected
        End If
        MultiGroupSelected = index
        ' 23 and -1 act as empty min/max seeds, so the first rack compared replaces both.
        Dim startRack As Integer = 23
        Dim endRack As Integer = -1
        Dim rackNo As Integer
        Dim rackStartPos As Integer
        Dim rackEndPos As Integer
        Dim value As Integer
        If EditMode = enumEditMode.EditNew Then
            value = 1
        Else
            value = -1
        End If

        Select Case SelectedGroup

            Case Is > 0
                ' Existing objects are reset before the range is rewritten, and only for groups
                ' above 0.
                DeckDisplay.ReSet_GroupObjects(SelectedGroup, Nothing, True)
                If MultiRackGroup(index).StartRack < startRack Then startRack = MultiRackGroup(index).StartRack
                If MultiRackGroup(index).EndRack > endRack Then endRack = MultiRackGroup(index).EndRack
        End Select
        rackNo = MultiRackGroup(index).StartRack
        rackStartPos = MultiRackGroup(index).StartPos
        rackEndPos = MultiRackGroup(index).EndPos
        ' A non-port group collapses to the single rack rackNo with the range's positions.
        If Not isPort Then
            EditWorkFlow.DeckGroups(SelectedGroup).StartRack = rackNo
            EditWorkFlow.DeckGroups(SelectedGroup).EndRack = rackNo
            EditWorkFlow.DeckGroups(SelectedGroup).StartPos = rackStartPos
            EditWorkFlow.DeckGroups(SelectedGroup).EndPos = rackEndPos
            EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack = rackNo
            EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack = rackNo
            EditWorkFlow.DeckGroups(SelectedGroup).GroupStartPos = rackStartPos
            EditWorkFlow.DeckGroups(SelectedGroup).GroupEndPos = rackEndPos
            EditWorkFlow.DeckGroups(SelectedGroup).SetRacks(EditWorkFlow.WFRacks)


            If EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack < startRack Then startRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack
            If EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack > endRack Then endRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack

        Else 'port
            ' A port group keeps the rack span but narrows to one position, since start and end
            ' both take rackStartPos.
            EditWorkFlow.DeckGroups(SelectedGroup).StartRack = startRack
            EditWorkFlow.DeckGroups(SelectedGroup).EndRack = endRack
            EditWorkFlow.DeckGroups(SelectedGroup).StartPos = rackStartPos
            EditWorkFlow.DeckGroups(SelectedGroup).EndPos = rackStartPos
            EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack = startRack
            EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack = endRack
            EditWorkFlow.DeckGroups(SelectedGroup).GroupStartPos = rackStartPos
            EditWorkFlow.DeckGroups(SelectedGroup).GroupEndPos = rackStartPos
            EditWorkFlow.DeckGroups(SelectedGroup).SetRacks(EditWorkFlow.WFRacks)


            If EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack < startRack Then startRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack
            If EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack > endRack Then endRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack


        End If
        ' The deck search runs for non-port groups only.
        If Not isPort Then DeckDisplay.Search_Set_DeckGroup(EditWorkFlow.DeckGroups, GraphicTopViewObj, SelectedGroup, True, gWFRacks, 0)
        DeckDisplay.Create_DeckGroupObjects(EditWorkFlow.DeckGroups(SelectedGroup), Nothing)
        DeckDisplay.PaintRange(Me, SelectedGroup, GraphicTopViewObj, startRack, endRack, False, Nothing)
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Copies the current selection into the group's full range.
    ''' </summary>
    Private Sub SetDefaultGroupdata()
        With EditWorkFlow.DeckGroups(SelectedGroup)
            .GroupStartRack = .StartRack
            .GroupEndRack = .EndRack
            .GroupStartPos = .StartPos
            .GroupEndPos = .EndPos
        End With
    End Sub

    Private Sub butSelectGroup_Click(sender As but_ListButton, e As System.EventArgs)
        ' Tag must hold the group index as a number, or CInt throws.
        Dim index As Integer = CInt(sender.Tag)
        SelectGroup(index)
    End Sub

    ''' <summary>
    ''' Above 0 the group is re-highlighted in EditGroup mode. At 0 the "none" group is highlighted
    ''' and may be skipped. At -1 nothing happens.
    ''' </summary>
    Private Sub RestoreTubeGroup()
        If SelectedGroup > 0 Then
            HLTubeGroup(SelectedGroup, True)
            SetGroup(SelectedGroup, True)
            FirstGroupDisp = -1
            canSkipGroup = False

            EditMode = enumEditMode.EditGroup

        ElseIf SelectedGroup = 0 Then
            HLTubeGroup(0, True)
            canSkipGroup = True
            EditMode = enumEditMode.None
        End If

    End Sub

    ''' <summary>
    ''' Clears every rack selection and commits then deselects the current group. It then selects
    ''' newGroup unless that equals the previous group, so clicking the selected group again leaves
    ''' nothing selected.
    ''' </summary>
    Private Sub SelectGroup(Optional ByVal newGroup As Integer = 0)
        Dim index As Integer
        Dim prevGroup As Integer
        Dim selected As Boolean

        For index = 0 To 22
            RackSelected(index) = False
        Next

        prevGroup = SelectedGroup
        PrevSelectedGroup = SelectedGroup
        selected = (SelectedGroup > 0)
        ' From a workflow group button, picking the already selected group keeps it selected
        ' instead of toggling it off. The flag is consumed here.
        If FromWorkFlowGroupButton Then
            If PrevSelectedGroup = newGroup Then selected = False
        End If
        If FromWorkFlowGroupButton Then FromWorkFlowGroupButton = False

        If selected Then 'Deselect Current group
            SetGroup(SelectedGroup, False)
            AcceptChanges(True)
            HLTubeGroup(SelectedGroup, False)
            NoOfSelectedRacks = 0
            FirstGroupDisp = -1
            SelectedGroup = -1
            groupIsSkipped = False
            EditMode = enumEditMode.None

        ElseIf SelectedGroup = 0 Then
            HLTubeGroup(0, False)
            NoOfSelectedRacks = 0
            FirstGroupDisp = -1
            SelectedGroup = -1
            EditMode = enumEditMode.None
        End If

        If Not newGroup = PrevSelectedGroup Then
            If newGroup > 0 Then 'Select New group.

                ' An incompatible group is not selected, so SelectedGroup can stay -1 with
                ' EditMode None.
                If EditWorkFlow.DeckGroups(newGroup).CurrentRack.IsCompatibleRack(selectedTaskBaseName, selectedGroupType) Then
                    AcceptChanges(True)
                    SelectedGroup = newGroup
                    HLTubeGroup(SelectedGroup, True)
                    EditMode = enumEditMode.EditGroup
                    SetGroup(SelectedGroup, True)
                    FirstGroupDisp = LeftGroup
                    groupIsSkipped = False
                End If
            ElseIf newGroup = 0 Then 'Select Tube None

                AcceptChanges(True)
                HLTubeGroup(0, True)
                groupIsSkipped = True
                SelectedGroup = 0
                EditMode = enumEditMode.EditGroup
            End If
        End If
        If SelectedGroup > 0 Then
            ShowRackDescription(True, -1)
            EditMenuHolder.Visible = True
            ShowDescription()
            ButFunc(6).Visible = True

        Else
            ShowRackDescription(False, -1)
            ShowDescription()
            ButFunc(6).Visible = True
        End If
        ChangeTubegroup(prevGroup, newGroup)
        BringButIntoView(newGroup)
        Call UpdateButtons()
        Call SetGroupArrows()

        Call SetAccArrows()
        ' How menu 0 is shown depends on which screen opened the editor and whether a group
        ' remains selected.
        If _fromWFEditorDeckDisplayButton = False And _fromSampleTableScreen = False Then
            If Not SelectedGroup = -1 Then
                but_Menu(0).Enabled = True
                but_Menu(0).Visible = True
            Else
                but_Menu(0).Enabled = False
                but_Menu(0).Visible = True
            End If
        Else

            'From WF Edit Deck Display 'Edit Tube Group button
            If _fromWFEditorDeckDisplayButton = False Then
                If selected And SelectedGroup = -1 Then
                    but_Menu(0).Visible = True
                    but_Menu(0).Enabled = False
                Else
                    but_Menu(0).Visible = True
                End If
            Else
                'From Sample Table DEckdisplay 'Edit tube group button ON
                If _fromSampleTableScreen = True Then
                    If selected And SelectedGroup = -1 Then
                        but_Menu(0).Enabled = False
                        but_Menu(0).Visible = True

                    Else
                        but_Menu(0).Enabled = True
                        but_Menu(0).Visible = True
                    End If

                Else
                    but_Menu(0).Enabled = False
                    but_Menu(0).Visible = False
                End If
            End If

        End If

    End Sub


#End Region
End Class
