Imports daltaRa.Common
Imports daltaRa.Common.Rack_Info
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.Database
Imports daltaRa.Sampler
Imports daltaRa.Presentation
Imports daltaRa.Presentation.CustomerLanguagePresenter
Imports daltaRa.PresentationLayer

Partial Public Class Editor_Groups
    Inherits Form

    Private selectedRack As Integer
    Private SelRackGroup As Integer
    ' hold buttons in case of re-size

#Region "Create Groups Functions"
#Region "Button Click Events"
    Private Sub CancelChanges()
        'undo changes to group if any have been made before reset
        Try
            ' A new group is only removed from the display here.
            If EditMode = enumEditMode.EditNew Then
                RemoveTubeGroupFromDisplay(SelectedGroup)
            ElseIf EditMode = enumEditMode.EditGroup Then
                ' Only the four start and end bounds are restored from the copy. Rack objects are
                ' then re-marked from these bounds before the repaint.
                EditWorkFlow.DeckGroups(SelectedGroup).StartPos = DeckGroupCopy.StartPos
                EditWorkFlow.DeckGroups(SelectedGroup).StartRack = DeckGroupCopy.StartRack
                EditWorkFlow.DeckGroups(SelectedGroup).EndPos = DeckGroupCopy.EndPos
                EditWorkFlow.DeckGroups(SelectedGroup).EndRack = DeckGroupCopy.EndRack

                'setGroupObjects
                DeckDisplay.SetDeckGroup_Objects(EditWorkFlow.DeckGroups(SelectedGroup), SelectedGroup, DeckData.gWFRacks)

                DeckDisplay.PaintRange(Me, SelectedGroup, GraphicTopViewObj, EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack, EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack, False, Nothing)
                Dim t As Integer = NoOfSelectedRacks
                NoOfSelectedRacks = EditWorkFlow.DeckGroups(SelectedGroup).EndRack - EditWorkFlow.DeckGroups(SelectedGroup).StartRack + 1
            End If
            UpdateButtons()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub
    Private Sub RackSelect_DoubleClick(sender As pnl_SimplePanel, e As System.Windows.Forms.MouseEventArgs)
        ' GetType Is matches the exact runtime type, so subclasses of but_Button are not handled
        ' here.
        If sender.GetType Is GetType(but_Button) Then
            selectedRack = DirectCast(sender.Tag, Rack_Data).Deck_pos
            Do_EditTubes(True)
            Return
        End If
    End Sub
    Private Sub RackSelect_Click(sender As pnl_SimplePanel, e As System.Windows.Forms.MouseEventArgs)
        Dim RackPos As Integer
        Dim groupIsInThisRack As Boolean = False
        Dim rack_start As Integer
        Dim rack_end As Integer
        ' Only an exact pnl_SimplePanel carries Rack_Data in its Tag. Other senders return.
        If sender.GetType Is GetType(pnl_SimplePanel) Then
            RackPos = DirectCast(sender.Tag, Rack_Data).Deck_pos
        Else
            Return
        End If

        If SelectedGroup > 0 Then
            rack_start = EditWorkFlow.DeckGroups(SelectedGroup).StartRack
            rack_end = EditWorkFlow.DeckGroups(SelectedGroup).EndRack
            ' Uses the group's StartRack and EndRack, inclusive. This test only runs when a group
            ' is selected.
            If RackPos >= rack_start And RackPos <= rack_end Then
                groupIsInThisRack = True
            End If
        End If

        Try

            If EditMode = enumEditMode.EditGroup Then
                selectedRack = RackPos
                ' Port groups change their racks by rack clicks. Other groups open tube editing
                ' only when the click is inside the group's racks, and clicks outside are ignored.
                If SelectedGroupIsPort Then
                    RackSelect(RackPos)
                ElseIf groupIsInThisRack Then
                    Do_EditTubes(True)
                End If
            ElseIf EditMode = enumEditMode.EditNew Or EditMode = enumEditMode.None Then
                selectedRack = RackPos
                RackSelect(RackPos)
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub
    Private Sub TubeSelect_DoubleClick(sender As but_TubeButton, e As System.Windows.Forms.MouseEventArgs)
        Dim groupnumber As Integer

        If sender.GetType Is GetType(but_Button) Then
            groupnumber = DirectCast(sender.Tag, ObjectData).GroupIndex
            If groupnumber = SelectedGroup Then Do_EditTubes(True)
        Else
            Exit Sub
        End If
    End Sub
    Private Sub TubeSelect_Click(sender As but_TubeButton, e As System.Windows.Forms.MouseEventArgs)
        Dim TubeNumber As Integer
        If EditMode = enumEditMode.EditNew Or EditMode = enumEditMode.None Then

        Else
            ' Outside EditNew and None, tube clicks are ignored until a group is selected.
            If SelectedGroup < 1 Then Exit Sub
        End If

        Try
            If sender.GetType Is GetType(but_TubeButton) Then
                ' TubeNumber holds the deck position of the tube's parent rack, not a tube index.
                TubeNumber = (DirectCast(sender.Parent.Tag, Rack_Data)).Deck_pos

                Dim groupnumber As Integer = DirectCast(sender.Tag, ObjectData).GroupIndex

                If groupnumber = 0 Then
                    If EditMode = enumEditMode.EditNew Or EditMode = enumEditMode.None Then
                        RackSelect(TubeNumber)
                        Return
                    End If
                End If

                If EditMode = enumEditMode.EditGroup Then
                    If SelectedGroup = -1 Then
                        selectedRack = TubeNumber
                        SelectGroup(groupnumber)
                    ElseIf groupnumber > 0 And groupnumber <> SelectedGroup Then
                        selectedRack = TubeNumber
                        SelectGroup(groupnumber)
                    ElseIf Math.Abs(groupnumber) = SelectedGroup Or groupnumber = SelectedGroup _
                    Or TubeNumber = selectedRack Then
                        selectedRack = TubeNumber
                        Do_EditTubes(True)
                    End If
                ElseIf EditMode = enumEditMode.EditNew Or EditMode = enumEditMode.None Then
                    ' In EditNew and None, only free tubes or tubes of the selected group, of
                    ' either sign, extend or shrink the selection. Tubes of other groups are
                    ' ignored.
                    If groupnumber = 0 Or groupnumber = SelectedGroup _
                    Or groupnumber = -1 * SelectedGroup Then
                        selectedRack = TubeNumber
                        RackSelect(TubeNumber)
                    End If
                End If
            Else
                selectedRack = TubeNumber
                RackSelect(TubeNumber)
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub


    Private Sub AccTargetSelect_DoubleClick(sender As but_TubeButton, e As System.Windows.Forms.MouseEventArgs)
        Dim groupnumber As Integer
        If sender.GetType Is GetType(but_Button) Then
            groupnumber = DirectCast(sender.Tag, ObjectData).GroupIndex
            If groupnumber = SelectedGroup Then Do_EditTubes(True)

            Return
        End If
    End Sub
    Private Sub AccTargetSelect_Click(sender As but_TubeButton, e As System.Windows.Forms.MouseEventArgs)
        Dim TubeNumber As Integer
        ' Unlike TubeSelect_Click, this exits without a selected group in every mode.
        If SelectedGroup < 1 Then Exit Sub
        Try

            If sender.GetType Is GetType(but_TubeButton) Then
                TubeNumber = (DirectCast(sender.Parent.Tag, Rack_Data)).Deck_pos

                Dim groupnumber As Integer = DirectCast(sender.Tag, ObjectData).GroupIndex

                If EditMode = enumEditMode.EditGroup Then
                    If SelectedGroup = -1 Then
                        selectedRack = TubeNumber
                        SelectGroup(groupnumber)
                    ElseIf groupnumber > 0 And groupnumber <> SelectedGroup Then
                        selectedRack = TubeNumber
                        SelectGroup(groupnumber)
                    ElseIf Math.Abs(groupnumber) = SelectedGroup Or groupnumber = SelectedGroup _
                    Or TubeNumber = selectedRack Then
                        selectedRack = TubeNumber
                        Do_EditTubes(True)
                    End If
                ElseIf EditMode = enumEditMode.EditNew Or EditMode = enumEditMode.None Then
                    If groupnumber = 0 Or groupnumber = SelectedGroup _
                    Or groupnumber = -1 * SelectedGroup Then
                        selectedRack = TubeNumber
                        RackSelect(TubeNumber)
                    End If
                End If
            Else
                selectedRack = TubeNumber
                RackSelect(TubeNumber)
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub


#End Region
    Sub AddHandlers(rackindex As Integer, tubeindex As Integer) Implements Common.Interfaces_C.iDS.AddHandlers
        ' Calling this twice for the same button attaches the handlers twice, and each click then
        ' runs them twice.
        AddHandler GraphicTopViewObj(rackindex)(tubeindex).ButCLick, AddressOf TubeSelect_Click
        AddHandler GraphicTopViewObj(rackindex)(tubeindex).ButDoubleCLick, AddressOf TubeSelect_DoubleClick
    End Sub
    Private Function CreateDeckGroups(ByVal RackIndex As Integer, ByVal Action As enumCheckType) As Boolean
        Try
            Dim created As Boolean = False
            Dim dir_Group As Integer
            ' Positive numbering is used for a new group or an empty selection. Otherwise
            ' numbering is negative, and the mode switch below stays in effect even when nothing
            ' is created.
            If EditMode = enumEditMode.EditNew Or NoOfSelectedRacks = 0 Then
                dir_Group = 1
            Else
                dir_Group = -1
                EditMode = enumEditMode.EditGroup           ' Makes paint fn use change_group
            End If

            Dim prev_rackindex As Integer = GetPrevRackIndex(RackIndex)
            Dim next_rackindex As Integer = GetNextRackIndex(RackIndex)
            Select Case Action
                Case enumCheckType.FirstPort
                    created = False
                    FirstRackGroups = -1
                    Dim PortCreated As Boolean = False
                    ' The result of this call is ignored. Only the Compatible flags it leaves on
                    ' the rack objects are used below.
                    DeckData.gWFRacks(RackIndex).IsType(compatibleObjectType, -1, True) ' legacy's just stops program from erroring. racks objects should check in new version.
                    ' PortCreated is never set in this case, so every free, compatible position
                    ' becomes its own single-position entry.
                    For ts = 0 To DeckData.gWFRacks(RackIndex).MaxObjects
                        If DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo = 0 And DeckData.gWFRacks(RackIndex).Objects(ts).Compatible Then
                            If Not (PortCreated) Then
                                FirstRackGroups += 1
                                ' MultiRackGroup must hold MaxObjects + 1 entries, because each
                                ' position can start its own entry.
                                MultiRackGroup(FirstRackGroups) = New MultiRack_Group()
                                MultiRackGroup(FirstRackGroups).StartRack = RackIndex
                                MultiRackGroup(FirstRackGroups).StartPos = ts
                                MultiRackGroup(FirstRackGroups).EndRack = RackIndex
                                MultiRackGroup(FirstRackGroups).EndPos = ts
                                created = True
                            End If
                        End If
                    Next
                    Return created

                Case enumCheckType.First
                    created = False
                    FirstRackGroups = -1
                    Dim PortCreated As Boolean = False
                    ' Groups runs of positions that are free or already in the selected group. Any
                    ' other value, including the negative of the selected group, ends the run. For
                    ' example, with 10 positions and positions 4 and 5 in another group, this
                    ' gives entries 0 to 3 and 6 to 9.
                    For ts = 0 To DeckData.gWFRacks(RackIndex).MaxObjects
                        If DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo = 0 Or DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo = SelectedGroup Then
                            If Not (PortCreated) Then
                                FirstRackGroups += 1
                                MultiRackGroup(FirstRackGroups) = New MultiRack_Group()
                                MultiRackGroup(FirstRackGroups).StartRack = RackIndex
                                MultiRackGroup(FirstRackGroups).StartPos = ts
                                MultiRackGroup(FirstRackGroups).EndRack = RackIndex
                                created = True
                                PortCreated = True
                            End If
                            MultiRackGroup(FirstRackGroups).EndPos = ts

                        Else
                            PortCreated = False
                        End If
                    Next
                    Return created
                Case enumCheckType.Add
                    If DeckData.gWFRacks(RackIndex).ClusterNo = SelRackGroup Then
                        If prev_rackindex > -1 AndAlso RackSelected(prev_rackindex) = True Then
                            ' Extending forward requires the previous rack's last tube to be in
                            ' the selected group (either sign), and this rack's position 1 to be
                            ' free or negative. The new tubes take the sign of that last tube, so
                            ' the group keeps one direction across racks.
                            If Math.Abs((DeckData.gWFRacks(prev_rackindex).Objects(DeckData.gWFRacks(prev_rackindex).MaxObjects).GroupNo)) = SelectedGroup And DeckData.gWFRacks(RackIndex).Objects(1).GroupNo <= 0 Then
                                If DeckData.gWFRacks(prev_rackindex).Objects(DeckData.gWFRacks(prev_rackindex).MaxObjects).GroupNo = SelectedGroup Then
                                    dir_Group = 1
                                Else
                                    dir_Group = -1
                                End If

                                ' Fills from position 0 upward and stops at the first tube with a
                                ' positive group number. For example, a rack with 8 positions
                                ' where position 5 belongs to group 2 gets positions 0 to 4 only.
                                For ts = 0 To DeckData.gWFRacks(RackIndex).MaxObjects
                                    If DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo <= 0 Then
                                        DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo = SelectedGroup * dir_Group

                                        ' GroupEnd always follows the filled tubes. End moves only
                                        ' for a positive group, and EditNew then copies GroupEnd
                                        ' into End.
                                        EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack = RackIndex
                                        EditWorkFlow.DeckGroups(SelectedGroup).GroupEndPos = ts
                                        If dir_Group = 1 Then
                                            EditWorkFlow.DeckGroups(SelectedGroup).EndRack = RackIndex
                                            EditWorkFlow.DeckGroups(SelectedGroup).EndPos = ts
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Next ts

                                If EditMode = enumEditMode.EditNew Then
                                    EditWorkFlow.DeckGroups(SelectedGroup).EndRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack
                                    EditWorkFlow.DeckGroups(SelectedGroup).EndPos = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndPos
                                End If
                                created = True
                            End If
                        ElseIf next_rackindex > -1 AndAlso RackSelected(next_rackindex) Then

                            Dim tempval As Integer = 0

                            If Math.Abs((DeckData.gWFRacks(next_rackindex).Objects(1).GroupNo)) = SelectedGroup And DeckData.gWFRacks(RackIndex).Objects(DeckData.gWFRacks(RackIndex).MaxObjects).GroupNo <= 0 Then
                                If DeckData.gWFRacks(next_rackindex).Objects(1).GroupNo = SelectedGroup Then
                                    dir_Group = 1
                                Else
                                    dir_Group = -1
                                End If

                                ' Mirror of the forward case: fills from the last position
                                ' downward until a positive group number stops it.
                                For ts = DeckData.gWFRacks(RackIndex).MaxObjects To 0 Step -1
                                    If DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo <= 0 Then
                                        DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo = SelectedGroup * dir_Group

                                        EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack = RackIndex
                                        EditWorkFlow.DeckGroups(SelectedGroup).GroupStartPos = ts
                                        If dir_Group = 1 Then
                                            EditWorkFlow.DeckGroups(SelectedGroup).StartRack = RackIndex
                                            EditWorkFlow.DeckGroups(SelectedGroup).StartPos = ts
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Next
                                If EditMode = enumEditMode.EditNew Then
                                    EditWorkFlow.DeckGroups(SelectedGroup).StartRack = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack
                                    EditWorkFlow.DeckGroups(SelectedGroup).StartPos = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartPos
                                End If
                                created = True
                            End If
                        End If

                        ' Add returns False when neither neighbour is selected and part of the
                        ' group, or when the rack is in another cluster.
                        If Not (created) Then
                            Return False
                        End If
                    End If
                Case enumCheckType.Remove


                    ' Only a rack at either end of the group can be removed. Any other rack falls
                    ' through and the function returns False.
                    If RackIndex = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack _
                    Or RackIndex = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack Then
                        For ts = 0 To DeckData.gWFRacks(RackIndex).MaxObjects
                            If Math.Abs(DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo) = SelectedGroup Then
                                ' Removed tubes keep the group number with a negative sign rather
                                ' than being freed, so Add can still take them back.
                                DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo = -1 * SelectedGroup
                                GraphicTopViewObj(RackIndex)(ts).Tag = DeckData.gWFRacks(RackIndex).Objects(ts).GroupNo
                            End If
                        Next

                        ' Removing the only selected rack clears all four rack bounds to 0.
                        If NoOfSelectedRacks = 1 Then
                            EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack = 0
                            EditWorkFlow.DeckGroups(SelectedGroup).StartRack = 0
                            EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack = 0
                            EditWorkFlow.DeckGroups(SelectedGroup).EndRack = 0
                        Else
                            If RackIndex = EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack Then
                                'plain last rack selected...when plain last clicked on
                                ' set Group_End and end as last rack to have groups
                                EditWorkFlow.DeckGroups(SelectedGroup).EndRack = prev_rackindex
                                EditWorkFlow.DeckGroups(SelectedGroup).EndPos = EditWorkFlow.DeckGroups(SelectedGroup).EndPos
                                EditWorkFlow.DeckGroups(SelectedGroup).GroupEndRack = prev_rackindex
                                EditWorkFlow.DeckGroups(SelectedGroup).GroupEndPos = DeckData.gWFRacks(prev_rackindex).MaxObjects
                            ElseIf RackIndex = EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack Then
                                EditWorkFlow.DeckGroups(SelectedGroup).StartRack = next_rackindex
                                EditWorkFlow.DeckGroups(SelectedGroup).StartPos = EditWorkFlow.DeckGroups(SelectedGroup).StartPos
                                EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack = next_rackindex
                                EditWorkFlow.DeckGroups(SelectedGroup).GroupStartPos = 1
                            End If
                        End If
                        created = True
                    End If


            End Select
            Return created


        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        Return False
    End Function
    Private Function GetPrevRackIndex(ByVal refRackIndex As Integer) As Integer
        Dim i As Integer = refRackIndex - 1
        ' Skips empty deck slots, so the neighbour need not be at index - 1. Returns -1 when no
        ' lower rack exists.
        While i >= 0
            If DeckDisplay.RackExists(i, Nothing) Then Return i
            i -= 1
        End While
        Return -1
    End Function
    Private Function GetNextRackIndex(ByVal refRackIndex As Integer) As Integer
        ' Deck positions run from 0 to 15. Position 15 and anything above it have no next rack and
        ' return -1.
        If refRackIndex > 15 Then Return -1
        Dim i As Integer = refRackIndex + 1
        While i <= 15
            If DeckDisplay.RackExists(i, Nothing) Then Return i
            i += 1
        End While
        Return -1
    End Function


    Private Sub CreateRackCopy(ByVal StartRack As Integer, _
    Optional ByVal EndRack As Integer = 0)

        Try
            ' EndRack = 0 means a single rack, so a range cannot be requested to end at rack 0
            ' unless it also starts there.
            If EndRack = 0 Then
                EndRack = StartRack
            End If
            For r = StartRack To EndRack
                If DeckDisplay.RackExists(r, DeckData.gWFRacks) Then
                    ' Each existing rack in the range is replaced by its clone in place. Missing
                    ' slots are skipped.
                    DeckData.gWFRacks(r) = DeckData.gWFRacks(r).Clone
                End If
            Next

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub



#End Region

End Class
