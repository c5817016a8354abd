Imports daltaRa.Common
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Sampler

Partial Public Class Editor_Tubes
    Inherits Form
    Implements iDS
    Implements Interfaces_VB.iFormDisplay_New
    Private SetSelectedVolumes As Boolean
    Private pnlbut_NeedleBaseOffset As but_SimpleButton
    Private pnl_NeedleBaseOffset As pnl_SimplePanel

#Region "Max Tube Volumes"
    Private Sub SetMaxVolumeForSetSampleVolumeTask(maxTubeVolume As Single, Optional dfeaultTube As Boolean = False)
        If Not IsNothing(m_data) AndAlso m_data.GroupIndex > -1 AndAlso m_data.TaskIndex > -1 Then
            If Not IsNothing(EditWorkFlow.TaskGroups.Item(m_data.GroupIndex).Tasks.Item(m_data.TaskIndex)) Then
                ' Defaults are filled only for the task with this exact name.
                If EditWorkFlow.TaskGroups.Item(m_data.GroupIndex).Tasks.Item(m_data.TaskIndex).Name = "Set Sample Volume" Then
                    For i As Integer = 0 To MaxObjects(_EdDeckGroup, _EdRacks)
                        ' Only objects with no volume (zero or below) get the maximum. Volumes
                        ' already entered are kept.
                        If _EdDeckGroup.DeckObjects(i).SetTubeVolume <= 0 Then
                            VolChanged = True
                            AllVolChanged = True
                            _EdDeckGroup.DeckObjects(i).SetTubeVolume = maxTubeVolume
                        End If
                    Next
                End If
            End If
        End If
        ' With dfeaultTube set, the volumes are filled but the display and button highlight are
        ' left untouched.
        If Not dfeaultTube Then
            DisplayVolumeInUnits()
            ButSameVol.HLState = False
        End If
    End Sub
#End Region

#Region "Needle Base Offset"
    Private Sub DrawNeedleBaseOffset(ByVal display As Boolean)
        Dim tempNeedleToBaseOffset As Single = EditWorkFlow.DeckGroups(SelectedGroup).GetNeedleToBaseOffset(Nothing)
        Try
            ' Existing panel and button are reused, so a redraw only re-applies their layout and
            ' text.
            If IsNothing(pnl_NeedleBaseOffset) Then pnl_NeedleBaseOffset = New pnl_SimplePanel
            With pnl_NeedleBaseOffset
                .Parent = pnl_FuncButtons
                Skin_1.Set_SimplePanel_New(pnl_NeedleBaseOffset)
                .ForeColor = Color.Black
                .ColorFillSolid = Color.Transparent
                .Corners.All = sn(10)
                .Top = pnl_VolSelect.Top + pnl_VolSelect.Height + sn(7)
                .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
                .Height = sn(50)
                .Left = 0
                .Width = pnl_FuncButtons.Width
                .Text = EditWorkFlow.DeckGroups(SelectedGroup).GetNeedleBaseOffsetText()
                .TextAlign = ContentAlignment.TopCenter
                .Visible = True
                .Enabled = display
            End With
            If IsNothing(pnlbut_NeedleBaseOffset) Then pnlbut_NeedleBaseOffset = New but_SimpleButton
            With pnlbut_NeedleBaseOffset
                .Parent = pnl_NeedleBaseOffset
                Skin_1.Set_FunctionButton_New(pnlbut_NeedleBaseOffset, -1)
                .BorderWidth = sn(1)
                .Corners.All = 20
                ' The button starts 20 scaled units down, leaving room for the panel caption above
                ' it.
                .Top = sn(20)
                .Height = pnl_NeedleBaseOffset.Height - .Top
                .Width = pnl_FuncButtons.Width
                .Left = 0
                .Font = eFont.Font("Arial Narrow", sn(11.0F), FontStyle.Regular)
                .BringToFront()
                .Text = String.Format("{0} mm", tempNeedleToBaseOffset)
                .AuthTask = EnumPermission.EWS_Reagents_Prime_Tube
                RemoveHandler .ButCLick, AddressOf SetNeedleBaseOffset
                AddHandler .ButCLick, AddressOf SetNeedleBaseOffset
            End With
        Catch ex As Exception
            daltaRa.PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub SetNeedleBaseOffset(ByVal sender As but_SimpleButton, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim tempNeedleToBaseOffsetValue As Single
        Dim tempRange As String = String.Concat(0, " - ", _EdDeckGroup.MaxNeedleToBaseOffset)
        Dim tempUnit As String = "mm"
        Dim tempDecimal As Integer = 3
        Dim tempIsValueChanged As Boolean = False
        ' The previous value is captured before editing so the audit record can show both the old
        ' and the new value.
        Dim tempPreviousValue As String = _EdDeckGroup.GetNeedleToBaseOffset(Nothing)

        daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.EWS_DN_NeedleBaseOffset.ToString, sender.Text)
        ' The keypad is pre-filled with the current button text minus the unit and is limited to 0
        ' up to the group's maximum offset, with 3 decimals.
        KB_Numeric.Display(Me, Nothing, False, String.Concat(_EdDeckGroup.GetNeedleBaseOffsetText(), ": "), sender.Text.Replace(tempUnit, "").Trim, tempRange, tempUnit, EnumDataType.Dbl, eEntryMode.FromBottom, False, "", "", tempDecimal, Nothing, False, Nothing)
        KB_Numeric.ShowDialog(Me)
        '//START  Bring Hidden Header Form to front, if locked
        BringHideHeaderFormToFrontIfLocked()
        '//END  Bring Hidden Header Form to front, if locked
        If Msg.dialogMessage <> "" And IsNumeric(Msg.dialogMessage) Then
            tempNeedleToBaseOffsetValue = CSng(Msg.dialogMessage)
            tempIsValueChanged = True

            'Check if needle to object base offset is below recommended value
            If _EdDeckGroup.CheckIfNeedleToBaseOffsetIsBelowDefaultValue(tempNeedleToBaseOffsetValue) Then
                ' The reply is reset first so that only this dialog's answer is read. Only Cancel
                ' rejects the value, and any other reply keeps it.
                Msg.dialogReply = Windows.Forms.DialogResult.None
                Dim tempMsg As String = _EdDeckGroup.GetNeedleToBaseOffsetWarningMessage()
                FrmDialog.DisplayMessage(String.Concat(tempMsg, Environment.NewLine, "Are you sure you want to change it?"), "Yes|Cancel", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                FrmDialog.ShowDialog(Me)
                If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then
                    tempIsValueChanged = False
                End If
            End If
        End If
        If tempIsValueChanged Then
            pnlbut_NeedleBaseOffset.Text = String.Format("{0} mm", tempNeedleToBaseOffsetValue)
            _EdDeckGroup.NeedleToBaseOffset = tempNeedleToBaseOffsetValue
            Dim tempValue As String = _EdDeckGroup.GetNeedleToBaseOffset(Nothing)
            daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.EditWorkFlow_Settings_NeedleBaseOffset.ToString, String.Format("{0}mm", tempPreviousValue), String.Format("{0}mm", tempValue))
        End If
        ' Changes are pushed and the warning is refreshed even when the entry was cancelled or
        ' left unchanged.
        UpdateChanges(ChangeType.NeedleBaseOffset, True)
        pnlbut_NeedleBaseOffset.HLState = False
        ManageMsg()
    End Sub

#End Region

#Region "Volume Buttons"
    Private Function ShowTubeNumbering() As Boolean
        ' Numbering is shown when the group spans more than one rack or does not start at position
        ' 0.
        If Not (_EdDeckGroup.GroupStartRack = _EdDeckGroup.GroupEndRack) Or _EdDeckGroup.StartPos <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub SetVolumeButtons(ByVal x As Integer)
        Dim gap As Integer = sn(2)
        Dim pnlTubeButton As but_ListButton = pnlVol(x)
        With pnlTubeButton
            .Parent = VolScroll
            .Height = ButtonHeight
            Skin_1.Set_ListButton_New(pnlVol(x), but_ListButton.eStyle.Task)
            .Style = but_ListButton.eStyle.Button
            .HLStyle = but_ListButton.eHLStyle.List
            ' Rows are stacked at fixed height, and the scroll panel grows to just past the last
            ' row. Example: 10 rows of 40 give a height of 401.
            .Top = (x * .Height)
            .Left = 0
            .BorderWidth = 0
            .ColorFillSolid = Color.Gray
            .BorderShow = False
            .Tag = False
            .Text = (x + 1).ToString
            ' TagEx is the index of the row in DeckObjects, pnlVol and ButVol, which the click
            ' handlers use.
            .TagEx = x
            .Padding = New Padding(0, sn(1), 0, sn(1))
            .Width = VolScroll.Width
            .TextMargin = New Padding(sn(5), sn(2), sn(0), sn(2))
            .TextAlign = ContentAlignment.MiddleLeft
            NumberOfButs += 1
            VolScroll.Height = .Top + .Height + 1
            .AuthTask = EnumPermission.EWS_Reagents_Prime_Tube
            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .GestureStop, AddressOf ScrollReleased
            AddHandler .ButCLick, AddressOf pnlVol_Click
        End With
        With ButVol(x)
            .Parent = pnlVol(x)
            .Top = gap
            .TagEx = x
            .Height = pnlVol(x).Height - (.Top * 2)
            ' The volume button takes the right-hand 70% of the row, inset by the gap, leaving the
            ' number label visible on the left.
            .Width = CInt(pnlVol(x).Width * 0.7)
            .Left = pnlVol(x).Width - .Width - gap
            Skin_1.Set_ListButton_New(ButVol(x), but_ListButton.eStyle.Button)
            .Padding = New Padding(0)
            .Font = eFont.Font("Calibri", sn(12.0F), FontStyle.Bold)
            .TextMargin = New Padding(sn(0), sn(2), sn(2), sn(2))
            .TextAlign = ContentAlignment.MiddleRight
            .AuthTask = EnumPermission.EWS_Reagents_Prime_Tube
            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .GestureStop, AddressOf ScrollReleased
            AddHandler .ButCLick, AddressOf ButVol_Click
        End With
    End Sub
    Private Sub pnlVol_Click(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)
        ' Tag holds the row's selected state as a Boolean, separate from the highlight.
        If Not CBool(sender.Tag) Then 'button not hightlighted
            sender.HLState = True
            sender.Tag = True
            ButSameVol.Text = "Set Selected"
            SetSelectedVolumes = True
        Else 'button is current highlighted, so unhighlight it
            sender.HLState = False
            sender.Tag = False
            ' Set Selected mode stays on while any row is still selected. When the last one is
            ' cleared, the caption returns to Set All plus the object name kept in ButSameVol.Tag.
            For i = 0 To pnlVol.Count - 1
                If CBool(pnlVol(i).Tag) Then 'if true then at least one is still selected, so exit
                    ButSameVol.Text = "Set Selected"
                    SetSelectedVolumes = True
                    Exit Sub
                End If
            Next
            ButSameVol.Text = String.Format("Set All {0}", ButSameVol.Tag)
            SetSelectedVolumes = False
        End If
    End Sub
    Private Sub ChangeUnits(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' Only the two known units are toggled, and each switch is written to the audit trail. Any
        ' other unit is left as it is.
        If VolumeUnit = EnumVolUnit.uL Then
            VolumeUnit = EnumVolUnit.mL
            DisplayVolumeInUnits()
            daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.EWS_UnitChange.ToString, "Units changed from uL to mL")

        ElseIf VolumeUnit = EnumVolUnit.mL Then
            VolumeUnit = EnumVolUnit.uL
            DisplayVolumeInUnits()
            daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.EWS_UnitChange.ToString, "Units changed from mL to uL")
        End If

    End Sub
    Private Sub DisplayVolumeInUnits()
        If VolumeUnit = EnumVolUnit.mL Then
            butVolUnits.Text = " mL"

            For i = 0 To ButVol.Count - 1
                ' Stored µL are divided by 1000 for display. Example: 1500 shows as 1.5. Buttons
                ' are matched to DeckObjects by index, so there must be no more buttons than
                ' objects.
                ButVol(i).Text = (_EdDeckGroup.DeckObjects(i).SetTubeVolume / 1000).ToString
            Next
            TotalVol.AuxText = String.Concat((_EdDeckGroup.DeckObjects.TotalVolume / 1000).ToString, " mL")
        ElseIf VolumeUnit = EnumVolUnit.uL Then
            butVolUnits.Text = " µL"
            For i = 0 To ButVol.Count - 1
                ButVol(i).Text = _EdDeckGroup.DeckObjects(i).SetTubeVolume.ToString
                ButVol(i).Invalidate()
            Next
            TotalVol.AuxText = String.Concat(_EdDeckGroup.DeckObjects.TotalVolume.ToString, " µL")
        End If
    End Sub
    Private Function ConvertVolTounits(ByVal val_As_uL As Single) As Single
        If VolumeUnit = EnumVolUnit.mL Then
            Return val_As_uL / 1000
        ElseIf VolumeUnit = EnumVolUnit.uL Then
            Return val_As_uL
        End If
        Return val_As_uL
    End Function
    Private Sub ButVol_Click(sender As but_ListButton, e As MouseEventArgs)
        'get volume from user and assign to selected object(s)
        Dim Range As String
        Dim Title As String
        Dim Layout As String
        Dim tempDecimal As Integer
        Dim ObjName As String = "Tube"

        If _EdRacks(_EdDeckGroup.StartRack).RackClass.Type.ToUpper.Contains("PORT") Then ObjName = "Port"

        ' While any row is selected, tapping a volume button only clears the highlights and
        ' returns to Set All mode. No volume is asked for.
        If SetSelectedVolumes Then
            For i As Integer = 0 To MaxObjects(_EdDeckGroup, _EdRacks)
                If pnlVol(i).HLState Then
                    pnlVol(i).HLState = False
                    pnlVol(i).Tag = False
                End If
            Next
            ButSameVol.Text = String.Format("Set All {0}", ObjName)
            SetSelectedVolumes = False
        Else
            Range = ""
            Layout = ""
            Title = String.Format("Volume for {0} {1}", ObjName, pnlVol(CInt(sender.TagEx)).Text)
            sender.HLState = True
            Layout = SetVolumeRange()
            If Layout <> String.Empty Then
                Range = String.Format("0 - {0}", Layout)
            End If

            tempDecimal = 0
            If VolumeUnit = EnumVolUnit.uL Then
                tempDecimal = 0
            ElseIf VolumeUnit = EnumVolUnit.mL Then
                ' Three decimals in mL gives a resolution of 0.001 mL, which is 1 µL, the same as
                ' whole µL entry.
                tempDecimal = 3
            End If
            KB_Numeric.Display(Me, Nothing, False, Title, "", Range, SetUnitText(), EnumDataType.Dbl, eEntryMode.FromBottom, False, "", "", tempDecimal, Nothing, False, Nothing)
            KB_Numeric.ShowDialog(Me)
            '//START  Bring Hidden Header Form to front, if locked
            BringHideHeaderFormToFrontIfLocked()
            '//END  Bring Hidden Header Form to front, if locked
            If Msg.dialogMessage <> "" And IsNumeric(Msg.dialogMessage) Then
                Dim number As Single
                ' Volumes are always stored in µL whatever unit is shown. Example: 1.5 entered in
                ' mL is stored as 1500.
                number = ConvertTo_UL(CSng(Msg.dialogMessage))
                ' The changed flag and the enabled first menu button are set only when the value
                ' really differs, so re-entering the same volume marks nothing as changed.
                If _EdDeckGroup.DeckObjects(CInt(sender.TagEx)).SetTubeVolume <> number Then
                    VolChanged = True
                    _EdDeckGroup.DeckObjects(CInt(sender.TagEx)).SetTubeVolume = number
                    but_Menu(0).Enabled = True
                End If

            End If
            DisplayVolumeInUnits()
            ManageMsg()
            sender.HLState = False
        End If
    End Sub
    Private Function ConvertTo_UL(value As Single) As Single
        If VolumeUnit = EnumVolUnit.uL Then
            Return value
        ElseIf VolumeUnit = EnumVolUnit.mL Then
            Return value * 1000
        End If

        Return value
    End Function
    ''' <summary>
    ''' Returns the upper limit in the current display unit, or an empty string when no limit is
    ''' known. Callers then show no range.
    ''' </summary>
    Private Function SetVolumeRange() As String
        Dim theRackclass = _EdRacks(_EdDeckGroup.GroupStartRack).RackClass
        If (theRackclass.ClassID = "7716" Or theRackclass.ClassID = "7726") And theRackclass.HasVolumeRange = False Then
            Return "9999999" 'if the rack is a self standing tube rack don't set the limit
        Else
            If theRackclass.HasVolumeRange = True Then
                If _EdRacks(_EdDeckGroup.GroupStartRack).MaxTubeVolume > 0 Then
                    Return ConvertVolTounits(_EdRacks(_EdDeckGroup.GroupStartRack).MaxTubeVolume).ToString
                Else
                    ' The rack takes tubes of several sizes and none has been chosen yet, so the
                    ' operator is told to pick a tube and no limit is returned.
                    Dim UserMsg As String = "The selected rack can be used with tubes having different maximum volumes. Please select the tube to use before entering the tube volumes"
                    FrmDialog.DisplayMessage(UserMsg, "OK", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                    FrmDialog.ShowDialog(Me)
                    Return ""
                End If
            Else
                ' A MaxTubeVolume of -1 means no limit is known for this rack.
                If Not _EdRacks(_EdDeckGroup.GroupStartRack).MaxTubeVolume = -1 Then
                    Return ConvertVolTounits(_EdRacks(_EdDeckGroup.GroupStartRack).MaxTubeVolume).ToString
                Else
                    Return ""
                End If
            End If
        End If
    End Function
    Private Sub SetAllVolumes(ByVal sender As but_SimpleButton, ByVal e As MouseEventArgs)

        Dim number As Single
        Dim ObjName As String = ""
        Dim Title As String = ""
        Dim Range As String = ""
        Dim Layout As String = ""
        Layout = SetVolumeRange()

        If Layout = String.Empty Then
            Range = ""
        Else
            Range = String.Format("0 - {0}", Layout)
        End If

        Dim tempDecimal As Integer = 0
        If VolumeUnit = EnumVolUnit.uL Then
            tempDecimal = 0
        ElseIf VolumeUnit = EnumVolUnit.mL Then
            tempDecimal = 3
        End If
        ' The branch is chosen from the button caption that pnlVol_Click and ButVol_Click set.
        If Unify(sender.Text).Contains("SET ALL") Then
            KB_Numeric.Display(Me, Nothing, False, String.Format("Volume for all {0}s {1}", sender.Tag, ObjName), "", Range, SetUnitText(), EnumDataType.Dbl, eEntryMode.FromBottom, False, "", Title, tempDecimal, Nothing, False, Nothing)
            KB_Numeric.ShowDialog(Me)
            '//START  Bring Hidden Header Form to front, if locked
            BringHideHeaderFormToFrontIfLocked()
            '//END  Bring Hidden Header Form to front, if locked
            If Msg.dialogMessage <> "" And IsNumeric(Msg.dialogMessage) Then
                number = ConvertTo_UL(CSng(Msg.dialogMessage))
                For i As Integer = 0 To MaxObjects(_EdDeckGroup, _EdRacks)
                    VolChanged = True
                    AllVolChanged = True
                    ' Set All writes every object even when the value is unchanged, and it marks
                    ' both VolChanged and AllVolChanged.
                    _EdDeckGroup.DeckObjects(i).SetTubeVolume = number
                Next
            End If

        ElseIf Unify(sender.Text) = "SET SELECTED" Then
            KB_Numeric.Display(Me, sender, False, String.Concat("Volume for selected tubes ", ObjName), "", Range, SetUnitText(), EnumDataType.Dbl, eEntryMode.FromBottom, False, "", Title, tempDecimal, Nothing, False, Nothing)
            KB_Numeric.ShowDialog(Me)
            If Msg.dialogMessage <> "" And IsNumeric(Msg.dialogMessage) Then
                number = ConvertTo_UL(CSng(Msg.dialogMessage))
                For i = 0 To MaxObjects(_EdDeckGroup, _EdRacks)
                    If pnlVol(i).HLState Then
                        ' Set Selected writes only highlighted rows whose value differs. Each
                        ' highlight is cleared afterwards.
                        If _EdDeckGroup.DeckObjects(i).SetTubeVolume <> number Then
                            VolChanged = True
                            _EdDeckGroup.DeckObjects(i).SetTubeVolume = number
                            ' This text is the raw entry in the current unit. The refresh further
                            ' down rewrites it from the stored µL value.
                            ButVol(i).Text = Msg.dialogMessage

                        End If
                        pnlVol(i).HLState = False
                        pnlVol(i).Tag = False
                    End If
                Next
            End If
            ButSameVol.Text = String.Format("Set All {0}", sender.Tag)
            SetSelectedVolumes = False
        End If
        If VolChanged Then
            but_Menu(0).Enabled = True
        End If
        DisplayVolumeInUnits()
        ButSameVol.HLState = False
        ManageMsg()
    End Sub
    Private Function SetUnitText() As String
        If VolumeUnit = EnumVolUnit.uL Then
            Return "µL"
        ElseIf VolumeUnit = EnumVolUnit.mL Then
            Return "mL"
        End If
        Return ""
    End Function
    Private Sub ManageMsg()
        ' The warning is hidden for users without the volume permission, and while the editor
        ' holder exists but is hidden. A holder of Nothing does not hide it.
        If Not Authority.IsAuthorised(EnumPermission.EWS_Reagents_Prime_Tube) Or (Not IsNothing(volEditorHolder) AndAlso Not volEditorHolder.Visible) Then
            VolWarning.Visible = False
            Exit Sub
        End If
        ' Counting starts at -1, so count ends as the number of objects with a volume minus one,
        ' and -1 means none is set. Example: 8 tubes, all set, gives count 7.
        Dim count As Integer = -1
        For i = 0 To _EdDeckGroup.DeckObjects.Count - 1
            If _EdDeckGroup.DeckObjects(i).SetTubeVolume > 0 Then
                count += 1
            End If
        Next
        If m_data.GroupIsType = EnumGroupIs.Tubes Then
            If count = -1 Then
                If IsAccessory And isPorts Then
                    VolWarning.Visible = True
                    If _EdDeckGroup.DeckObjects.Count = 1 Then
                        VolWarning.Text = String.Format("Starting volume of {0} must be set for this port", m_data.GroupID.Replace(" Tube", ""))
                    Else
                        VolWarning.Text = String.Format("Starting volume of {0} must be set for these ports", m_data.GroupID.Replace(" Tube", ""))
                    End If
                    VolWarning.Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
                    Button_Flash.FlashText(VolWarning, 500, Skin.LightBlack, Skin.DarkestOrange, False)
                Else
                    ' Open-tube groups get a steady, non-flashing hint that the volume is optional
                    ' instead of the flashing required message.
                    If Not EditWorkFlow.DeckGroups(SelectedGroup).MyGroupTypesInclude(EnumGroupIs.OpenTubes) Then
                        VolWarning.Visible = True
                        If _EdDeckGroup.DeckObjects.Count = 1 Then
                            VolWarning.Text = String.Format("Starting volume of {0} must be set for this tube", m_data.GroupID.Replace(" Tube", ""))
                        Else
                            VolWarning.Text = String.Format("Starting volume of {0} must be set for these tubes", m_data.GroupID.Replace(" Tube", ""))
                        End If
                        VolWarning.Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
                        Button_Flash.FlashText(VolWarning, 500, Skin.LightBlack, Skin.DarkestOrange, False)
                    Else
                        VolWarning.Visible = True
                        Button_Flash.FlashText(VolWarning, 0, Nothing, Nothing, False)
                        VolWarning.Text = "Starting volume of intermediate tubes may be optionally set"
                        VolWarning.Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
                        VolWarning.ForeColor = Skin.DarkestOrange
                    End If
                End If
            Else
                ' The loops here use MaxObjects as the last index, so count equals it only when
                ' every object has a volume. Example: MaxObjects 7, all 8 tubes set, count 7, and
                ' the warning is hidden.
                If count = MaxObjects(_EdDeckGroup, _EdRacks) Then
                    VolWarning.Visible = False
                Else
                    VolWarning.Visible = True
                    Button_Flash.FlashText(VolWarning, 0, Nothing, Nothing, False)
                    VolWarning.Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
                    VolWarning.ForeColor = Skin.DarkestOrange
                End If
            End If
        ElseIf m_data.GroupIsType = EnumGroupIs.Meniscus Then
            VolWarning.Text = String.Format("Starting volume for the {0} tube(s) may be optionally set", m_data.GroupID.Replace(" Tube", ""))
            VolWarning.Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
            Button_Flash.FlashText(VolWarning, 0, Nothing, Nothing, False)
            VolWarning.ForeColor = Skin.DarkestOrange
        ElseIf m_data.GroupIsType = EnumGroupIs.ConicalTubes Then
            VolWarning.Text = String.Format("Starting volume for the {0} tube(s) may be optionally set", m_data.GroupID.Replace(" Tube", ""))
            VolWarning.Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
            Button_Flash.FlashText(VolWarning, 0, Nothing, Nothing, False)
            VolWarning.ForeColor = Skin.DarkestOrange
        ElseIf m_data.GroupIsType <> EnumGroupIs.SpecificPositions Then
            VolWarning.Visible = False
        End If
    End Sub
#End Region
#Region "Scroll volume buttons"
    Private Sub ScrollGesture(ByVal sender As but_ListButton, ByVal xVal As Single, ByVal YVal As Single)
        SysTools.DoScrollGesture(sender, NumberOfButs, VisibleButs, VolScroll, VolScrollHolder, UpArrow, DownArrow, YVal)
    End Sub
    Private Sub ScrollReleased(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Snaps the list to a row and keeps the top visible row index so the arrow buttons stay in
        ' step with gesture scrolling.
        TopBut = SysTools.DoScrollReleasedList(pnlVol, VolScroll, NumberOfButs - 1)
        SetArrows(TopBut, UpArrow, DownArrow)
    End Sub
    Private Sub DWNArrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TopBut + VisibleButs < NumberOfButs + 1 Then
            DownArrow.Enabled = True
            TopBut += 1
            ' The scroll panel is shifted up by the top row's offset so that row sits at the top
            ' of the holder.
            VolScroll.Top = -pnlVol(TopBut).Top
        End If
        SetArrows(TopBut, UpArrow, DownArrow)
    End Sub
    Private Sub UpArrow_Click(sender As but_IndentedRound, e As System.EventArgs)
        If TopBut > 0 Then
            UpArrow.Enabled = True
            TopBut -= 1
            VolScroll.Top = -pnlVol(TopBut).Top
        End If
        SetArrows(TopBut, UpArrow, DownArrow)
    End Sub
    Private Sub SetArrows(ByVal TheTopBut As Integer, ByRef UArrow As but_IndentedRound, ByRef DArrow As but_IndentedRound)
        If TheTopBut > 0 Then
            UArrow.Enabled = True
        Else
            UArrow.Enabled = False
        End If
        ' Down stays enabled while rows remain below the visible window. Up is enabled whenever
        ' the list is scrolled past the first row.
        If TheTopBut + VisibleButs - 1 < NumberOfButs Then
            DArrow.Enabled = True
        Else
            DArrow.Enabled = False
        End If
    End Sub

#End Region

End Class
