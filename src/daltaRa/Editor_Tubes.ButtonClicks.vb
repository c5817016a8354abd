Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models

Partial Public Class Editor_Tubes
    Inherits System.Windows.Forms.Form
    Implements Interfaces_C.iDS
    Implements Interfaces_VB.iFormDisplay_New

    Private EditRack() As pnl_SimplePanel
    Private SettingStatus As SetState
    Private TotalMats As Integer
    Private SelObj As Integer
    Private SelRack As Integer
    Private pnlLayer() As pnl_SimplePanel
    Private ObjectType As String
    Private MyYPos As Integer

    Private Function UpdateDeckGroupRacksVolumes(deckGroup As Sampler.wfDeckGroup, newMaxTubeVolume As Single, newTubeType As String, Optional showStartVolumeWarning As Boolean = True) As Boolean
        Dim startVolumesWarningShown As Boolean = False
        Dim newObjectHeight As Single
        Dim updateTooltip As String

        'In case the max volume selected is smaller than one or more of the starting volumes:
        For j As Integer = 0 To deckGroup.DeckObjects.Count - 1
            ' Only tubes whose starting volume exceeds the new maximum are changed; each is
            ' clamped down to the maximum. With the warning suppressed this happens silently and
            ' the volume buttons are not refreshed.
            If deckGroup.DeckObjects(j).SetTubeVolume > newMaxTubeVolume Then
                If showStartVolumeWarning AndAlso Not startVolumesWarningShown Then
                    startVolumesWarningShown = True
                    Dim dialogMessage = $"Some of the previously set starting-volumes for tubes in deckgroups using this rack{Environment.NewLine}will exceed the maximum tube volume selected{Environment.NewLine}{Environment.NewLine}Press 'OK' to reset these starting volumes to the selected maximum tube volume.{Environment.NewLine}Press 'Cancel' to keep the previously selected maximum tube volume"
                    Dim dialogMessageShort = $"This occurred due the change of maximum tube volume selected"
                    FrmDialog.DisplayMessage(dialogMessage, "OK|Cancel", Me, dialogMessageShort)
                    FrmDialog.ShowDialog(Me)
                    ' The warning is raised at the first over-limit tube, before any volume in the
                    ' loop has been changed, so Cancel returns False with all tube volumes and
                    ' racks left as they were.
                    If Msg.dialogReply = DialogResult.Cancel Then
                        Return False
                    End If
                End If
                deckGroup.DeckObjects(j).SetTubeVolume = newMaxTubeVolume
                If showStartVolumeWarning Then
                    ' Volumes are held in thousandths of a millilitre and shown in ml, so 1500 is
                    ' shown as 1.5. ButVol must have an entry for every deck object index reached
                    ' here.
                    ButVol(j).Text = newMaxTubeVolume / 1000
                End If
            End If
        Next

        'Update all Racks in deckgroup and the tooltip:
        newObjectHeight = _EdRacks(deckGroup.StartRack).RackClass.GetHeightByVolumeAndTubeType(newMaxTubeVolume, newTubeType)
        For k As Integer = deckGroup.StartRack To deckGroup.EndRack
            ' The tube-type flag for every rack in the range depends on the start rack's class,
            ' not on rack k.
            If Not IsNothing(_EdRacks(deckGroup.StartRack).RackClass) AndAlso _EdRacks(deckGroup.StartRack).RackClass.HasVolumeRange Then
                _EdRacks(k).IsTubeTypeSelected = True
            End If
            _EdRacks(k).MaxTubeVolume = newMaxTubeVolume
            _EdRacks(k).DefaultObjectHeight = newObjectHeight
            _EdRacks(k).Changed = True
        Next

        updateTooltip = $"{Convert.ToInt32(newMaxTubeVolume) / 1000} ml - ({newObjectHeight} mm) {newTubeType}"

        Return True
    End Function

#Region "Buttons - Click"
    Private Sub ButFunc_Click(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)
        sender.Update()
        Select Case CStr(sender.Tag)
            Case "TubeIndex"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                SetObjNumbering(Declarations.Obj_Numbering.ObjNo)
            Case "TubePos"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                SetObjNumbering(Declarations.Obj_Numbering.ObjPos)

            Case "StartPos"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                ' Acts only after a tube has been picked (SetObj). SettingStatus is briefly
                ' StartObj so that doReSetTubes applies the pick as the start, then it is cleared.
                If SettingStatus = SetState.SetObj Then
                    SettingStatus = SetState.StartObj
                    doReSetTubes()

                    EndSelect()
                    SettingStatus = SetState.None
                    If _EdRacks(_EdDeckGroup.StartRack).IsType("TUBE") Then
                        ' The group takes the maximum volume and tube type from the end rack, the
                        ' side not just moved. The return value is ignored, so after a Cancel
                        ' UpdateChanges still runs with the old volumes.
                        UpdateDeckGroupRacksVolumes(_EdDeckGroup, _EdRacks(_EdDeckGroup.EndRack).MaxTubeVolume, _EdRacks(_EdDeckGroup.EndRack).TubeType)
                    End If

                    UpdateChanges(ChangeType.StartPos)
                End If
            Case "SetStartPos"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                If SettingStatus = SetState.StartObj Then
                    sender.HLState = False
                    ' Select All (ButFunc(2)) stays disabled while a start or end pick is pending
                    ' and is enabled again when the pick is toggled off.
                    ButFunc(2).Enabled = True
                    SettingStatus = SetState.None
                    pnl_set.ColorFillSolid = Color.Transparent
                    pnl_set.Text = ""
                Else
                    Highlightbut(0)
                    ButFunc(2).Enabled = False
                    SettingStatus = SetState.StartObj
                    pnl_set.ColorFillSolid = Color.Gold
                    pnl_set.Text = $"Select start {ObjectType}"
                End If
            Case "EndPos"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                If SettingStatus = SetState.SetObj Then
                    SettingStatus = SetState.EndObj
                    doReSetTubes()

                    EndSelect()
                    SettingStatus = SetState.None
                    If _EdRacks(_EdDeckGroup.EndRack).IsType("TUBE") Then
                        ' This mirrors StartPos: the start rack, the side not just moved, supplies
                        ' the volume and tube type.
                        UpdateDeckGroupRacksVolumes(_EdDeckGroup, _EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume, _EdRacks(_EdDeckGroup.StartRack).TubeType)
                    End If
                    UpdateChanges(ChangeType.EndPos)
                End If
            Case "SetEndPos"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                If SettingStatus = SetState.EndObj Then
                    sender.HLState = False
                    ButFunc(2).Enabled = True
                    SettingStatus = SetState.None
                    pnl_set.ColorFillSolid = Color.Transparent
                    pnl_set.Text = ""
                Else
                    Highlightbut(1)
                    ButFunc(2).Enabled = False
                    SettingStatus = SetState.EndObj
                    pnl_set.ColorFillSolid = Color.Gold
                    pnl_set.Text = $"Select end {ObjectType}"
                End If
            Case "SelectPort"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                EndSelect()
                Highlightbut(3)
                pnl_set.ColorFillSolid = Color.Transparent
                pnl_set.Text = ""
                ' SelObj is 1-based and deck positions are 0-based. Equal start and end make a
                ' one-tube group on the selected rack.
                _EdDeckGroup.StartPos = (SelObj - 1)
                _EdDeckGroup.StartRack = SelRack
                _EdDeckGroup.EndPos = (SelObj - 1)
                _EdDeckGroup.EndRack = SelRack
                doReSetTubes()
                Highlightbut(-1)
                SettingStatus = SetState.None
                UpdateChanges(ChangeType.SelectPort)

            Case "SelectAll"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, sender.Text)
                Highlightbut(2)
                ' Select All restores the group's full bounds (Group* fields) as the working start
                ' and end.
                _EdDeckGroup.StartPos = _EdDeckGroup.GroupStartPos
                _EdDeckGroup.StartRack = _EdDeckGroup.GroupStartRack
                _EdDeckGroup.EndPos = _EdDeckGroup.GroupEndPos
                _EdDeckGroup.EndRack = _EdDeckGroup.GroupEndRack
                doReSetTubes()
                Highlightbut(-1)
                SettingStatus = SetState.None
                If _EdRacks(_EdDeckGroup.StartRack).IsType("TUBE") Then
                    UpdateDeckGroupRacksVolumes(_EdDeckGroup, _EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume, _EdRacks(_EdDeckGroup.StartRack).TubeType)
                End If
                UpdateChanges(ChangeType.SelectAll)
            Case "+"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.SetupMagnifyTool.ToString, "+")
                ButFunc(6).HLState = True
                ' Zoom runs from 1 to 3 in steps of 0.2. After repeated float additions the value
                ' may not land exactly on a step, so the clamp, not the step count, enforces the
                ' limit.
                ScaleFactor += 0.2F
                If ScaleFactor > 3 Then ScaleFactor = 3
                Magnify()
                ButFunc(6).HLState = False
                ResetMagnifyButttons()
            Case "1:1"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.SetupMagnifyTool.ToString, "[1:1]")
                ButFunc(7).HLState = True
                ScaleFactor = 1
                ' The panel is put back at the top before magnifying, so checkpos centres it from
                ' a known position.
                backpanel.Top = 0
                Magnify()
                checkpos()
                ButFunc(7).HLState = False
                ResetMagnifyButttons()
            Case "-"
                AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.SetupMagnifyTool.ToString, "-")
                ButFunc(8).HLState = True
                ScaleFactor -= 0.2F
                If ScaleFactor < 1 Then
                    ScaleFactor = 1
                    ' Top is reset only when the clamp to 1 hits. Zooming in never calls checkpos.
                    backpanel.Top = 0
                End If
                Magnify()
                checkpos()
                ButFunc(8).HLState = False
                ResetMagnifyButttons()
            Case "Yes"
                ' All "Yes" buttons share one Tag, so the option is identified by which button
                ' sent the click.
                If sender Is ButFunc(9) Then
                    ButFunc(9).HLState = True
                    ButFunc(10).HLState = False
                    _EdDeckGroup.RecordBarCodes = True
                    UpdateChanges(ChangeType.Barcode)
                ElseIf sender Is ButFunc(11) Then
                    ButFunc(11).HLState = True
                    ButFunc(12).HLState = False
                    _EdDeckGroup.ObjCapped = EnumCapped.Capped
                    UpdateChanges(ChangeType.Capped)
                ElseIf sender Is ButFunc(15) Then

                    AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, $"Show Layers: {sender.Text}")
                    ButFunc(15).HLState = True
                    ButFunc(16).HLState = False
                    DisplayLayers(True)

                ElseIf sender Is ButFunc(17) Then
                    ButFunc(17).HLState = True
                    ButFunc(18).HLState = False
                    _EdDeckGroup.EnableVolumeValidaion = EnumEnableVolumeValidation.Enabled
                    UpdateChanges(ChangeType.EnableVolumeValidation, True)
                End If

            Case "No"
                ' Barcode and cap "No" buttons are identified by their parent panel, so
                ' ButFunc(10) and ButFunc(12) must sit in pnlBut_Barcode and pnlBut_Capped.
                If sender.Parent Is pnlBut_Barcode Then
                    ButFunc(9).HLState = False
                    ButFunc(10).HLState = True
                    _EdDeckGroup.RecordBarCodes = False
                    UpdateChanges(ChangeType.Barcode)
                ElseIf sender.Parent Is pnlBut_Capped Then
                    ButFunc(11).HLState = False
                    ButFunc(12).HLState = True
                    _EdDeckGroup.ObjCapped = EnumCapped.Decapped
                    UpdateChanges(ChangeType.Capped)


                ElseIf sender Is ButFunc(16) Then

                    AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.WorkFlowChange.ToString, $"Show Layers: {sender.Text}")
                    ButFunc(16).HLState = True
                    ButFunc(15).HLState = False
                    DisplayLayers(False)

                ElseIf sender Is ButFunc(18) Then
                    ButFunc(18).HLState = True
                    ButFunc(17).HLState = False
                    FrmDialog.DisplayMessage($"WARNING{vbCrLf}{vbCrLf}" &
                                             $"Disabling Volume Validation for Group {_EdDeckGroup.GroupIndex} is NOT RECOMMENDED.{vbCrLf}" &
                                             $"This will disable all vial volume checking on Group {_EdDeckGroup.GroupIndex}.{vbCrLf}{vbCrLf}" &
                                             $"If Group {_EdDeckGroup.GroupIndex} is used as a reagent (source) group or as a waste group,{vbCrLf}" &
                                             $"the system will not move to the next vial if the vial capacity is exceeded.{vbCrLf}{vbCrLf}" &
                                             $"This may cause the syringe to aspirate air{vbCrLf}" &
                                             "Or vial overfilling causing leakage.",
                                                "OK")

                    ' The dialog offers only OK, so validation is disabled whatever the reply.
                    FrmDialog.ShowDialog(Me)
                    _EdDeckGroup.EnableVolumeValidaion = EnumEnableVolumeValidation.Disabled
                    UpdateChanges(ChangeType.EnableVolumeValidation)
                End If


        End Select


    End Sub



    Private Sub ButCapType_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)

        Dim c As String
        c = ""
        ' Pressing the cap type button sets the group's capped state and each rack's installed
        ' sub-tool and object height from the drop-down choice.
        Call Button_Flash.FlashText(Me.btnTubeType, 0, Color.White)


        sender.HLState = True
        sender.BorderShow = False
        sender.BorderWidth = 0

        Dim D As New DropDownList
        With D


            .ListItems = New List(Of String)
            .ListItems.Add("No")
            .ListItems.Add("Yes")
            .ListItems.Add("Yes with Luer Cap")
            ' c is always empty, so any choice differs from it and is applied, even if it matches
            ' the current setting.
            .Selection = c
            .VisibleButtons = 4

            .HeaderText = String.Empty
            .ExitButtonsPos = Declarations.ButtonDirection.Right
            .ButtonBorderColor = sender.HLColorClickSolid
            .SelectType = DropDownList.SelectionType.SelectAndExit
            .LoadForm(Me, sender.Width * 1.2, _
                      sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, c)
            ' The reply is cleared first so a stale message from an earlier dialog is not read as
            ' a choice. Closing without a choice leaves it empty and nothing changes.
            Msg.dialogMessage = String.Empty
            .ShowDialog(Me)
            .Close()
            .Dispose()
        End With
        If Not Msg.dialogMessage = String.Empty Then
            ' The reply has the form "Select|<item>". Only a "Select" reply is applied.
            If SysTools.GetSplit(0, Msg.dialogMessage, "|") = "Select" Then


                Dim newVal = SysTools.GetSplit(1, Msg.dialogMessage, "|")

                If newVal <> c Then
                    'Update Table values:

                    For i = _EdDeckGroup.StartRack To _EdDeckGroup.EndRack

                        If newVal = "Yes with Luer Cap" Then
                            ' The group-wide capped state and its change notice are set again on
                            ' every pass of the rack loop.
                            _EdDeckGroup.ObjCapped = EnumCapped.Capped
                            UpdateChanges(ChangeType.Capped)
                            _EdRacks(i).InstalledSubTool = "0909"
                            ' With the luer cap, the object height is the rack class default plus
                            ' the sub-tool's installed height. The other choices clear the
                            ' sub-tool and use the class default alone.
                            _EdRacks(i).DefaultObjectHeight = SysData.UofW.RackClasses.GetSingle(_EdRacks(i).ClassID).DefaultObjectHeight + SysData.UofW.SubToolClasses.GetSingle(_EdRacks(i).InstalledSubTool).InstalledHeight
                            UpdateChanges(ChangeType.InstalledSubTool)
                        ElseIf newVal = "Yes" Then
                            _EdDeckGroup.ObjCapped = EnumCapped.Capped
                            UpdateChanges(ChangeType.Capped)
                            _EdRacks(i).InstalledSubTool = ""
                            _EdRacks(i).DefaultObjectHeight = SysData.UofW.RackClasses.GetSingle(_EdRacks(i).ClassID).DefaultObjectHeight
                            UpdateChanges(ChangeType.InstalledSubTool)


                        Else
                            _EdDeckGroup.ObjCapped = EnumCapped.Decapped
                            UpdateChanges(ChangeType.Capped)
                            _EdRacks(i).InstalledSubTool = ""
                            _EdRacks(i).DefaultObjectHeight = SysData.UofW.RackClasses.GetSingle(_EdRacks(i).ClassID).DefaultObjectHeight
                            UpdateChanges(ChangeType.InstalledSubTool)

                        End If
                        _EdRacks(i).Changed = True
                    Next


                    sender.Text = newVal


                End If


            End If
        End If
        ' The button is returned to its idle look whether or not a choice was made.
        sender.HLState = False
        sender.BorderShow = True
        sender.BorderWidth = SysTools.sn(1)

    End Sub
#End Region

    Private Sub DisplayLayers(Optional ByVal status As Boolean = True)
        If status Then ShowLayers() Else HideLayers()
    End Sub
    Private Sub ShowLayers()
        ' The layer count comes from the start rack of the selected group in the edited workflow
        ' and is used for every rack drawn below.
        Dim iRack As Integer = Declarations.EditWorkFlow.DeckGroups(Selected_Group).StartRack
        Dim iEndRack As Integer = Declarations.EditWorkFlow.DeckGroups(Selected_Group).EndRack

        Dim layers As Integer = 0
        Try
            layers = New eVal(_EdRacks(iRack).RackClass.MatSegments).ToInt16
        Catch ex As Exception
            DebugHelper.WriteException("ShowLayers() Exception:\n" & ex.Message)
            layers = 1
        End Try
        Dim newHeight As Integer = _EdRacks(iRack).RackClass.MatSpan * layers

        ' The back panel is sized for every mat repeated once per layer, e.g. 4 mats and 3 layers
        ' give 12.
        CreateBackPanel(TotalMats * layers)
        For rackIndex As Integer = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
            If DeckDisplay.RackExists(rackIndex, _EdRacks) Then
                Dim _rackTop = Images.Rack_Image(_EdRacks(rackIndex), Images.Rack_View.Top_Layers)
                If Not IsNothing(_rackTop) And _rackTop <> String.Empty Then
                    EditRack(rackIndex).BackgroundImage = Images.SetBitmap(Image.FromFile(_rackTop), Declarations.rackColorTransparent)
                End If
                DeckDisplay.DrawDeckObjects(Me, EditRack, EditObj, rackIndex, _EdRacks(rackIndex), True)
            End If
        Next
    End Sub
    Private Sub HideLayers()
        CreateBackPanel(TotalMats)
        For i As Integer = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
            If DeckDisplay.RackExists(i, _EdRacks) Then
                Dim _rackTop = Images.Rack_Image(_EdRacks(i), Images.Rack_View.Top_Blank)
                ' When a rack has no blank top image, its plain top image is used instead.
                If _rackTop = Nothing Or _rackTop = String.Empty Then
                    _rackTop = Images.Rack_Image(_EdRacks(i), Images.Rack_View.Top)
                End If
                If Not IsNothing(_rackTop) And _rackTop <> String.Empty Then
                    EditRack(i).BackgroundImage = Images.SetBitmap(Image.FromFile(_rackTop), Declarations.rackColorTransparent)
                End If

                DeckDisplay.DrawDeckObjects(Me, EditRack, EditObj, i, _EdRacks(i))
            End If
        Next
    End Sub
    Private Sub ShowLayers_2()
        Dim startrack As Integer
        Dim endrack As Integer
        Dim oldstartpos As Integer
        Dim i As Integer
        Dim x As Integer
        Dim r As Integer
        Dim cols As Integer = 0

        ' The array is rebuilt without Preserve, so every layer panel is created anew below.
        ReDim pnlLayer(_EdRacks.Count - 1)

        oldstartpos = 0


        For x = 0 To EditRack.Count - 1
            Deck.Controls.Remove(EditRack(x))
        Next

        Deck = Nothing
        backpanel = Nothing


        ' Each rack is followed by a layer panel of equal width, so the deck needs twice the mat
        ' columns.
        CreateDeck(TotalMats * 2)

        ' After this loop startrack is the highest existing rack index. After the next loop
        ' endrack is the lowest.
        For x = 0 To _EdRacks.Count - 1
            If DeckDisplay.RackExists(x, _EdRacks) Then startrack = x
        Next
        For x = _EdRacks.Count - 1 To 0 Step -1
            If DeckDisplay.RackExists(x, _EdRacks) Then endrack = x
        Next
        r = 0

        For i = endrack To startrack


            If DeckDisplay.RackExists(i, _EdRacks) Then
                ' Column span comes from the startrack class and is applied to every rack.
                cols = _EdRacks(startrack).RackClass.MatSpan
                Deck.Controls.Add(EditRack(i), r, 0)
                Deck.SetColumnSpan(EditRack(i), cols)
                r = r + cols
                If IsNothing(pnlLayer(i)) Then pnlLayer(i) = New pnl_SimplePanel
                Deck.Controls.Add(pnlLayer(i), r, 0)

                Deck.SetColumnSpan(pnlLayer(i), cols)
                With pnlLayer(i)
                    .BackColor = Skin_1.Skin.LightGray
                    .Dock = DockStyle.Fill
                    .Margin = New Padding(1)
                End With
                r = r + cols
                Dim a As Integer

                For a = 0 To _EdRacks(i).Objects.Count - 1
                    ' Objects in sections starting with "1" stay on the rack panel. All others are
                    ' moved onto its layer panel.
                    If _EdRacks(i).Objects(a).Section.StartsWith("1") Then Continue For

                    EditObj(i)(a).Parent = pnlLayer(i)
                Next

            End If

        Next

    End Sub

    ''' <summary>
    ''' The style in use is saved as the previous style before being replaced. ButFunc(5) lights for
    ''' ObjNo and ButFunc(4) for ObjPos, and ObjSelect clears both.
    ''' </summary>
    Private Sub SetObjNumbering(ByVal NumberStyle As Declarations.Obj_Numbering)
        Select Case NumberStyle
            Case Declarations.Obj_Numbering.ObjNo
                Declarations.PrevObjNumbering = Declarations.ObjNumbering
                Declarations.ObjNumbering = NumberStyle
                ButFunc(4).HLState = False
                ButFunc(5).HLState = True
            Case Declarations.Obj_Numbering.ObjPos
                Declarations.PrevObjNumbering = Declarations.ObjNumbering
                Declarations.ObjNumbering = NumberStyle
                ButFunc(5).HLState = False
                ButFunc(4).HLState = True
            Case Declarations.Obj_Numbering.ObjSelect
                Declarations.PrevObjNumbering = Declarations.ObjNumbering
                Declarations.ObjNumbering = NumberStyle
                ButFunc(5).HLState = False
                ButFunc(4).HLState = False
        End Select

        ' The whole group range is repainted so every tube shows the new numbering.
        DeckDisplay.PaintRange(Me, Selected_Group, EditObj, _EdDeckGroup.GroupStartRack, _EdDeckGroup.GroupEndRack)
        ButFunc(5).Refresh()
        ButFunc(4).Refresh()
    End Sub
    Private Sub checkpos()
        ' Groups starting past rack 16 are centred vertically at the left edge, the others
        ' horizontally at the top. Nothing moves unless the panel fits inside the frame in both
        ' directions.
        If _EdDeckGroup.GroupStartRack > 16 Then
            If backpanel.Height <= Deckframe.Height And backpanel.Width <= Deckframe.Width Then
                MyYPos = (Deckframe.Height / 2) - (backpanel.Height / 2)
                backpanel.Location = New Point(SysTools.sn(0), MyYPos)
            End If
        Else
            If backpanel.Width <= Deckframe.Width And backpanel.Height <= Deckframe.Height Then
                ' For example, an 800-wide frame and a 600-wide panel give X = 100.
                MyXPos = (Deckframe.Width / 2) - (backpanel.Width / 2)
                backpanel.Location = New Point(MyXPos, SysTools.sn(0))
            End If
        End If
    End Sub
End Class
