Imports daltaRa.Common.Sampler
Imports daltaRa.Common.TaskData
Imports daltaRa.Database
Imports daltaRa.Database.CatLib
Imports daltaRa.Sampler
Imports daltaRa.Tasks
Imports System.ComponentModel
Imports Interfaces_VB
Imports daltaRa.Commands
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Workflow

Partial Class Editor_Groups
#Region "Inits"
	Inherits System.Windows.Forms.Form
	Implements daltaRa.Common.Interfaces_C.iDS
	Implements Interfaces_VB.iFormDisplay_New
	Private MyOwner As System.Windows.Forms.Form
	Private TaskData As daltaRa.Tasks.Common.wfTaskBase

	Private AccDeck As pnl_SimplePanel

	Private refGroup As Integer
	Private group_data As Declarations.Deck_Data
	Private refTask As Integer
	Private Deleted As Boolean


#End Region
#Region "Scan"

	Private Sub Perform_Scan(ByRef ownerForm As Form, ByVal ShowDeck As Boolean)
		' dh takes SelectedGroup each time this runs, so every scan redisplays the current group.
		Dim dh As Integer = SelectedGroup
		If SelectedGroup > 0 Then
			SelectGroup(SelectedGroup)
		End If
		If daltaRa.Common.Mode.IsDemo Then
			Messages.DispMsg("This function is not allowed in Offline Mode", "OK", Nothing)
			Exit Sub
		End If
		ConnectToDaltara(True, False, False, True, True, True)
		'check for tray before home all
		'5744
		If (ToolManager.Instance.CheckToolEngaged(True)) Then
			Exit Sub
		End If

		' The axes are homed before scanning; the scan is abandoned if init fails.
		If Not DoInit(Nothing, daltaRa.Sampler.daltaRaSampler.AxisInit.Home, False, True, False, False) Then
			Exit Sub
		End If

		Try

			If IsNothing(dscan) Then
				dscan = New Deck_Scan

			End If
			' The process mode is switched to EditWorkflow only while the scan dialog is shown,
			' then put back.
			Dim tempAppState As EnumProcessMode = CommandBase.ProcessMode
			CommandBase.ProcessMode = EnumProcessMode.EditWorkflow
			'current screen used to be TMS 473 (Could not scan the rack back into the same position.) and 5302-Could Not Remove Rack 
			dscan.Loadform(Me, Declarations.RegType.Racks, Nothing, Deck_Scan.Checking.DeckGroupEditor, False, Nothing, False)
			Header_new.Visible = False
			Me.Refresh()
			dscan.ShowDialog(Me)
			' The scan form is dropped so the next scan builds a new one.
			dscan = Nothing
			Header_new.Visible = True
			CommandBase.ProcessMode = tempAppState

			' The order matters: interference check, then loading the scan, then redraw, then the
			' compatibility flag that the note text depends on.
			RackInterferences(-1, DeckData.gWFRacks, True)

			LoadScannedRacks()

			DisplayInstalledracks(dh, True)
			m_CompatibleRacksExist = CheckForCompatibleRacks()
			SetPnlNoteText()
		Catch ex As Exception
			DebugHelper.WriteDebugError(ex)
		Finally
			' This runs after both success and exception. It does not run on the early exits above
			' (offline mode, tool engaged, failed init).
			LockCommands.Instance.LockSystem()
		End Try

	End Sub
	''' <summary>
	''' The list is indexed by deck position, so it must hold at least Index + 1 entries.
	''' </summary>
	Private Sub Install_Rack(ByVal Index As Integer, ByVal rack As List(Of DbRack))
		Install_Rack(Index, rack(Index))
	End Sub

	Private Sub Install_Rack(ByVal Index As Integer, ByVal rack As DbRack)
		' Install a rack base on the rack type only
		Try

			' A missing rack, a missing ClassID or "0000" all mean an empty slot. Any panel there
			' is removed; otherwise nothing happens.
			If IsNothing(rack) OrElse IsNothing(rack.ClassID) OrElse rack.ClassID = "0000" Then
				If IsNothing(InstalledRack(Index)) Then
					Exit Sub
				Else
					RemoveRackAt(Index)
				End If

			ElseIf Not IsNothing(rack) AndAlso rack.ClassID <> "0000" Then
				If Not IsNothing(InstalledRack(Index)) Then
					' The same class already drawn here is left untouched. A different class is
					' removed and rebuilt.
					If DirectCast(InstalledRack(Index).Tag, Rack_Info.Rack_Data).ClassID = rack.ClassID Then
						Exit Sub
					Else
						RemoveRackAt(Index)
					End If
				End If

				If IsNothing(InstalledRack(Index)) Then
					InstalledRack(Index) = New pnl_SimplePanel
					InstalledRack(Index).Parent = Deck
					InstalledRack(Index).BackgroundImageLayout = ImageLayout.Stretch
					Skin_1.Set_SimplePanel_New(InstalledRack(Index))
				Else
					InstalledRack(Index).BackgroundImage = Nothing
					InstalledRack(Index).Update()
				End If

				With InstalledRack(Index)
					.Margin = New Padding(0)
					.Top = 0
					' One mat slot is ds(55) wide. A rack with MatSpan 2 at index 3 gets Left
					' ds(165) and Width ds(110).
					.Width = ds(55) * rack.RackClass.MatSpan
					.Left = ds(55) * Index
					.Height = ds(330)
					.ImageName(0) = daltaRa.Common.ImageInfo.enumGraphicDimmed.Image1
				End With
				Pos(Index).Font = eFont.Font("Arial", sn(8), FontStyle.Bold)
				Pos(Index).ForeColor = Drawing.Color.White

				Dim sPath As String
				' The blank top view is preferred and the plain top view is the fallback. If both
				' paths are empty, no background is set.
				sPath = Rack_Image(rack, Rack_View.Top_Blank)
				If sPath = Nothing Or sPath = String.Empty Then
					sPath = Rack_Image(rack, Rack_View.Top)
				End If
				If Not IsNothing(sPath) And sPath <> String.Empty Then
					Using srcImage As Image = Image.FromFile(sPath)
						InstalledRack(Index).BackgroundImage = Images.SetBitmap(srcImage, Declarations.rackColorTransparent)
					End Using
				End If

				Dim showDimRack As Boolean = False

				InstalledRack(Index).Tag = New Rack_Info.Rack_Data
				Dim RackData As New Rack_Info.Rack_Data
				RackData.ClassID = rack.ClassID
				RackData.Deck_pos = Index
				RackData.Mat_Span = rack.RackClass.MatSpan
				RackData.ClassName = rack.RackClass.Name
				InstalledRack(Index).Tag = RackData 'Store the classid for easy access
				RackData = Nothing

				InstalledRack(Index).Visible = True

				InstalledRack(Index).Invalidate()
				InstalledRack(Index).AuthTask = EnumPermission.CanMove
				AddHandler InstalledRack(Index).ButCLick, AddressOf RackSelect_Click

				DeckDisplay.DrawDeckObjects(Me, InstalledRack, GraphicTopViewObj, Index, rack, False, -1, True)
			End If


		Catch ex As Exception
			DebugHelper.WriteDebugError(ex)
		End Try

	End Sub
	Private Sub RemoveRackAt(index As Integer)
		InstalledRack(index).Visible = False
		InstalledRack(index) = Nothing
		' Tubes are removed from GraphicTopViewObj at the same index as the panel.
		DeckDisplay.RemoveTubes(GraphicTopViewObj, index)
	End Sub
	'daltaRa  is queue position : required here
	Private Function AccPosition(ByVal position As Integer) As Integer
		If position >= 16 Then
			Return position - 16
		Else
			Return position
		End If
	End Function

	Private Sub InstallWFAccessories(ByVal racks As List(Of DbRack))


		Dim rackPos As Integer = 0
		Dim accPos As Integer = 0
		Dim accMarkerPosHold As Integer = 0
		Dim accMarkerPos As Integer = 0
		Dim rackIndex As Integer = 0
		Dim imgAccPath As String = String.Empty

		GroupButHeight = sn(55)
		' Rack indices 16 to 22 hold accessories. Panels are indexed by the rack's Position, which
		' need not equal rackIndex.
		For rackIndex = 16 To 22
			If DeckDisplay.RackExists(rackIndex, racks) Then
				'If its not in the deck object then it should not be displayed.

				rackPos = racks(rackIndex).Position
				accPos = AccPosition(rackPos)
				Dim dimmed = False
				Try
					' AccMarker(accPos) is created only together with a new panel. An existing
					' panel reuses the marker set on an earlier pass.
					If IsNothing(InstalledRack(rackPos)) Then
						InstalledRack(rackPos) = New pnl_SimplePanel
						AccMarker(accPos) = New pnl_SimplePanel
					End If
					With InstalledRack(rackPos)
						Skin_1.Set_SimplePanel_New(InstalledRack(rackPos))
						.BackColor = Color.Transparent
						.Margin = New Padding(0)
						.BorderWidth = 0
						.BorderShow = False
						.ImageName(0) = daltaRa.Common.ImageInfo.enumGraphicDimmed.Image1
					End With

					InstalledRack(rackPos).BackgroundImageLayout = ImageLayout.Zoom
					AccMarker(accPos).Parent = InstalledRack(rackPos)
					AccMarker(accPos).Width = sn(7)
					AccMarker(accPos).BringToFront()
					AccMarker(accPos).Top = 0

					' Slot 6 is drawn on Deckframe as a narrow marker. It is centred on the class
					' OffsetX and placed above the deck by |OffsetY|: Left = Deck.Left +
					' ds(OffsetX) - ds(13)/2.
					If accPos = 6 Then
						Dim aRackData As List(Of DbObject) = DeckData.gWFRacks(rackPos).Objects
						Dim aTube As DbObject = aRackData.Find(Function(x) x.ClassID.Contains("7712"))
						Dim aOffsetX As Integer = CInt(DeckData.gWFRacks(rackPos).RackClass.OffsetX)
						Dim aOffsetY As Integer = CInt(DeckData.gWFRacks(rackPos).RackClass.OffsetY)
						Dim tubePosX As Single = ds(aOffsetX)
						Dim tubePosY As Single = ds(aOffsetY)

						InstalledRack(rackPos).Parent = Deckframe
						InstalledRack(rackPos).Width = ds(13)
						InstalledRack(rackPos).Height = ds(50)
						InstalledRack(rackPos).Corners.All = sn(0)

						InstalledRack(rackPos).Left = Deck.Left + tubePosX - InstalledRack(rackPos).Width / 2
						InstalledRack(rackPos).Top = Deck.Top - Math.Abs(tubePosY) - InstalledRack(rackPos).Height + ds(25)
						InstalledRack(rackPos).BackgroundImageLayout = ImageLayout.Stretch
						imgAccPath = Acc_Image(racks(rackIndex), Rack_View.Top)
						AccMarker(accPos).Left = InstalledRack(rackPos).Left
						InstalledRack(rackPos).BringToFront()
					ElseIf accPos >= 0 And accPos <= 5 Then
						InstalledRack(rackPos).Parent = AccDeck
						InstalledRack(rackPos).Height = ds(55) * racks(rackIndex).RackClass.MatSpan
						InstalledRack(rackPos).Width = ds(220)
						InstalledRack(rackPos).Top = ds(55) * (rackPos - 16)
						InstalledRack(rackPos).Left = AccDeck.Width - InstalledRack(rackPos).Width
						imgAccPath = Acc_Image(racks(rackIndex), Rack_View.Top)
						AccMarker(accPos).Left = InstalledRack(rackPos).Width - AccDeck.Width + sn(4)
					End If


					AccMarker(accPos).Height = InstalledRack(rackPos).Height
					' Image.FromFile throws on an empty or missing path. The per-accessory Catch
					' then skips only this accessory.
					InstalledRack(rackPos).BackgroundImage = Images.SetBitmap(Image.FromFile(imgAccPath), Declarations.rackColorTransparent)
					InstalledRack(rackPos).Name = imgAccPath

					'Display Left Deck as disabled if the carousel is not included in the picklist

					InstalledRack(rackPos).Enabled = CheckAccessoryValid(racks(rackIndex).ClassID)

					Dim RackData As New Rack_Info.Rack_Data
					RackData.ClassID = racks(rackIndex).ClassID
					RackData.Deck_pos = rackPos
					RackData.Index = rackPos
					RackData.Mat_Span = racks(rackIndex).RackClass.MatSpan
					RackData.ClassName = racks(rackIndex).RackClass.Name
					InstalledRack(rackPos).Tag = RackData
					RackData = Nothing
					InstalledRack(rackPos).AuthTask = EnumPermission.CanMove
					RemoveHandler InstalledRack(rackPos).ButCLick, AddressOf RackSelect_Click
					AddHandler InstalledRack(rackPos).ButCLick, AddressOf RackSelect_Click
					DeckDisplay.DrawAccObjects(Me, InstalledRack, GraphicTopViewObj, rackPos, racks(rackIndex))
				Catch ex As Exception
					DebugHelper.WriteDebugError(ex)
				End Try
			End If
		Next rackIndex

		Try
		Catch ex As Exception
			DebugHelper.WriteDebugError(ex)
		End Try
	End Sub
	Private Sub ResetWFRackAccImages(ByVal racks As List(Of DbRack), Optional ByVal index As Integer = -1)
		Dim loFromRackPos As Integer = 0
		Dim rackIndexFrom As Integer
		Dim rackIndexTo As Integer
		' An index of -1 means every index from 0 to 22; any other value refreshes that index
		' only.
		If index = -1 Then
			rackIndexFrom = 0
			rackIndexTo = 22
		Else
			rackIndexFrom = index
			rackIndexTo = index
		End If

		Dim imgAccPath As String = String.Empty
		' The Try wraps the whole loop, so one failing index stops the remaining ones.
		Try
			For rackIndex As Integer = rackIndexFrom To rackIndexTo
				If DeckDisplay.RackExists(rackIndex, racks) Then
					loFromRackPos = racks(rackIndex).Position
					imgAccPath = Acc_Image(racks(rackIndex), Rack_View.Top)
					InstalledRack(loFromRackPos).BackgroundImage = Images.SetBitmap(Image.FromFile(imgAccPath), Declarations.rackColorTransparent)
					InstalledRack(loFromRackPos).ImageName(0) = daltaRa.Common.ImageInfo.enumGraphicDimmed.Image1
				End If
			Next rackIndex
		Catch ex As Exception
			DebugHelper.WriteDebugError(ex)
		End Try
	End Sub
	Private Function CheckAccessoryValid(ByVal AccessoryID As String) As Boolean
		Dim lstAcc() As String
		' The group type chooses which comma-separated list applies; other group types allow no
		' accessory.
		Select Case selectedGroupType
			Case Common.EnumGroupType.SampletoReagent
				lstAcc = Split(EditWorkFlow.TaskGroups(refGroup).Tasks(refTask).InputAccessories, ",")
			Case Common.EnumGroupType.CleanUpFluid
				lstAcc = Split(EditWorkFlow.TaskGroups(refGroup).Tasks(refTask).OutputAccessories, ",")
			Case Common.EnumGroupType.Cells
				lstAcc = Split(EditWorkFlow.TaskGroups(refGroup).Tasks(refTask).AuxAccessories, ",")
			Case Else
				Return False
		End Select
		Dim AccCount As Integer = lstAcc.Count
		For Index As Integer = 0 To AccCount - 1
			' Entries are compared exactly, so "A, B" yields " B", which does not match "B".
			If lstAcc(Index) = AccessoryID Then
				Return True
			End If
		Next
		Return False
	End Function

	Private Function AllVolumesSet(ByVal index As Integer) As Boolean
		' MaxObjects is used as the last index, inclusive. A single zero starting volume fails the
		' group.
		For Index2 As Integer = 0 To Editor.MaxObjects(EditWorkFlow.DeckGroups(index), DeckData.gWFRacks)
			If EditWorkFlow.DeckGroups(index).DeckObjects(Index2).SetTubeVolume = 0 Then
				Return False
			End If
		Next
		Return True
	End Function

	Private Function IsFilterDeckGroupVolumeSet(Index As Integer) As Boolean
		For index2 As Integer = 0 To Editor.MaxObjects(EditWorkFlow.DeckGroups(Index), DeckData.gWFRacks)
			' A length of zero or less on any object fails the group.
			If EditWorkFlow.DeckGroups(Index).DeckObjects(index2).ObjLength <= 0 Then
				Return False
			End If
		Next
		Return True
	End Function

	Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
		' TMS 429 
		daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate" _
			, String.Empty _
			, EnumAuditEventLabel.Navigate.ToString() _
			, New Object() {sender.Text} _
		)
		FromWorkFlowGroupButton = False
		_fromSampleTableScreen = False

		If selectedGroupType = EnumGroupType.Configure Then
			If SelectedGroup > 0 Then
				SelectGroup(SelectedGroup)
			End If
		End If
		' The selection is saved before it may be reset to -1 below.
		PrevSelectedGroup = SelectedGroup

		' Leaving a new group unconfirmed removes its tube display and clears the selection.
		If EditMode = enumEditMode.EditNew And SelectedGroup > -1 Then
			EditMode = enumEditMode.ExitPage
			RemoveTubeGroupFromDisplay(SelectedGroup)
			SelectedGroup = -1
		End If
		' DELETED replaces the message and RENAMED appends to it; both give "DELETEDRENAMED|".
		If Deleted Then
			Common.Msg.dialogMessage = "DELETED"
		End If
		If Renamed Then
			Common.Msg.dialogMessage &= "RENAMED"
		End If

		Common.Msg.dialogMessage &= "|"
		sender.HLState = False
		Transition.fade_out(Me, 2)
		Me.Hide()

	End Sub
	''' <summary>
	''' Because this is WithEvents, the Handles clause wires Tick to every new Timer assigned here.
	''' </summary>
	Friend WithEvents timer_scan_ge As System.Windows.Forms.Timer

	Private Sub iFormDisplay_PageMenu_Click(ByVal button As But_SimpleButton, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New

		' TMS 429 
		daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate" _
			, String.Empty _
			, EnumAuditEventLabel.Navigate.ToString() _
			, New Object() {button.Tag} _
		)
		daltaRa.Common.Msg.dialogMessage = ""
		Try
			' These cases match the button Tag text exactly.
			Select Case button.Tag.ToString
				Case "Select Sample In"
					Dim iDeckGroup As daltaRa.Sampler.wfDeckGroup
					iDeckGroup = EditWorkFlow.DeckGroups(SelectedGroup)
					' MyOwner must be an Editor_SampleGroups, otherwise the cast throws into the
					' Catch below. An unnamed group falls back to its index string.
					CType(MyOwner, Editor_SampleGroups).SetGroupData(IIf(iDeckGroup.Name.Length > 0, iDeckGroup.Name, iDeckGroup.StrGroupIndex), SelectedGroup, GroupColors.GetGroupColor(SelectedGroup), True)
					Transition.fade_out(Me, 2)
					Header_new.Hide()
					Me.Hide()
				Case "Select Sample Out"
					Dim iDeckGroup As daltaRa.Sampler.wfDeckGroup
					iDeckGroup = EditWorkFlow.DeckGroups(SelectedGroup)
					CType(MyOwner, Editor_SampleGroups).SetGroupData(IIf(iDeckGroup.Name.Length > 0, iDeckGroup.Name, iDeckGroup.StrGroupIndex), SelectedGroup, GroupColors.GetGroupColor(SelectedGroup), False)
					Transition.fade_out(Me, 2)
					Header_new.Hide()
					Me.Hide()
				Case "Select"
					Dim strid As Integer = EditWorkFlow.DeckGroups(SelectedGroup).StartRack
					Dim rack As DbRack = DeckData.gWFRacks(strid)
					Dim BlnMultiTubeType As Boolean = wfValidator.IsRackMultiTubeTypes(rack)
					' Cancel is preset so that when no prompt is shown, the group is confirmed
					' below rather than sent to tube editing.
					daltaRa.Common.Msg.dialogReply = Windows.Forms.DialogResult.Cancel

					' The tube and volume prompts are skipped when CheckforPrevDeckgroupType is
					' true for the pool group type.
					If Not EditWorkFlow.DeckGroups(SelectedGroup).CheckforPrevDeckgroupType(refGroup, refTask, EnumGroupIs.PoolGroup) Then
						' The tube-type prompt wins over the volume check. A multi-type rack
						' without a chosen type skips the volume check even when its group type
						' gets no prompt.
						If wfValidator.IsRackMultiTubeTypes(rack) And DeckData.gWFRacks(strid).IsTubeTypeSelected = False Then
							If group_data.GroupIsType = EnumGroupIs.FilteredTubeGroup _
							Or group_data.GroupIsType = EnumGroupIs.ReagentGroup _
							Or group_data.GroupIsType = EnumGroupIs.PoolGroup Then
								FrmDialog.DisplayMessage("You must select a tube type for the tube group." & vbCrLf & "Press 'OK' to select a tube type or 'Cancel' to continue" _
									, "Cancel|OK" _
									, Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
								FrmDialog.ShowDialog(Me)
							End If

						ElseIf AllVolumesSet(SelectedGroup) = False Then
							If group_data.GroupIsType = EnumGroupIs.ReagentGroup Then
								FrmDialog.DisplayMessage("This deck group is used for reagent and requires reagent starting volume to be set for each tube in the group." & vbCrLf & "Press 'OK' to edit tube volumes or 'Cancel' to continue" _
									, "Cancel|OK" _
									, Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
								FrmDialog.ShowDialog(Me)

							ElseIf (group_data.GroupIsType = EnumGroupIs.FilteredTubeGroup) _
								AndAlso (EditWorkFlow.TaskGroups(refGroup).Tasks(refTask).TaskFunction = Common.TaskData.LHFunction.Pool) Then
								FrmDialog.DisplayMessage("A starting volume must be set for each tube in the group." & vbCrLf & "Press 'OK' to edit tube volumes or 'Cancel' to continue" _
									, "Cancel|OK" _
									, Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
								FrmDialog.ShowDialog(Me)
							End If
						End If
					End If
					' OK sends the user to tube editing and keeps this screen open. Cancel or no
					' prompt commits the group and leaves.
					If daltaRa.Common.Msg.dialogReply = Windows.Forms.DialogResult.OK Then
						Do_EditTubes(False)
					Else
						PrevSelectedGroup = SelectedGroup
						If EditMode = enumEditMode.EditGroup Or EditMode = enumEditMode.EditNew Then
							Dim dt As Integer
							' SelectedGroup is saved in dt so its value survives SelectGroup.
							dt = SelectedGroup
							SelectGroup(SelectedGroup)
							SelectedGroup = dt
						End If
						If Deleted Then
							Common.Msg.dialogMessage = "DELETED"
						End If
						If Renamed Then
							Common.Msg.dialogMessage &= "RENAMED"
						End If
						Common.Msg.dialogMessage &= "|"
						' The group records the class of its start rack.
						EditWorkFlow.DeckGroups(SelectedGroup).RackClassID = DeckData.gWFRacks(strid).ClassID

						DeckDisplay.ReSet_GroupObjects(SelectedGroup, Nothing, False)
						' TMS 429
						daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Edit Record" _
							, EditWorkFlow.Name _
							, EnumAuditEventLabel.EditRecord.ToString() _
							, New Object() {TaskData.Name, SelectedGroup, selectedGroupType} _
						)
						' The message is built from the empty string set above. Renamed with group
						' 3 gives "RENAMED|3"; with neither flag set it gives "|3".
						daltaRa.Common.Msg.dialogMessage &= SelectedGroup.ToString
						Editor.ReSetDeckGroupUsed()
						PrevSelectedGroup = -1
						SelectedGroup = -1
						Transition.fade_out(Me, 2)
						Header_new.Hide()
						Me.Hide()
					End If
				Case "Configure"
					DisplayManualConfig()
				Case "Scan"
					' A live timer_scan_ge blocks further Scan presses. It is created only after
					' the modal scan returns, and it disposes itself after 15 ticks of 100 ms,
					' about 1.5 s.
					If IsNothing(timer_scan_ge) Then
						Perform_Scan(Me, True)
						counterToKillTimer = 0
						timer_scan_ge = New Timer
						timer_scan_ge.Interval = 100
						timer_scan_ge.Start()
					End If
				Case "Scanned"
					Dim lastScannedOverlaySize As Size
					lastScannedOverlaySize.Width = Deck.Width - sn(40)
					lastScannedOverlaySize.Height = Deck.Height * 0.3
					Dim lastScannedOverlayLocation As Point
					lastScannedOverlayLocation.X = DeckHolder.Left + Deckframe.Left + Deck.Left + sn(20)
					' Overlay coordinates are on the form, found by summing the nested offsets. It
					' is centred vertically on the deck at 30% of the deck height.
					lastScannedOverlayLocation.Y = DeckHolder.Top + Deckframe.Top + Deck.Top + Deck.Height / 2 - lastScannedOverlaySize.Height / 2
					SysTools.WaitDisplay(Me, True, "Previously Scanned Racks are being installed...", String.Empty, lastScannedOverlayLocation, lastScannedOverlaySize, Nothing, Nothing, -1)
					InstallScannedRacks()
					SysTools.WaitDisplay(Me, False, "", "", Nothing, Nothing, Nothing, Nothing, -1)

			End Select
		Catch ex As Exception
			DebugHelper.WriteDebugError(ex)
		Finally
			' Clicks queued during modal or long work are discarded.
			MouseEventsController.FlushMouseMessages()
		End Try
	End Sub

#End Region

#Region "EventHandlers"

	Public Sub timer_scan_ge_Tick(sender As Object, e As EventArgs) Handles timer_scan_ge.Tick
		counterToKillTimer = counterToKillTimer + 1
		' More than 14 means the 15th tick ends the block: 15 x 100 ms = 1500 ms.
		If counterToKillTimer > 14 Then
			timer_scan_ge.Stop()
			timer_scan_ge.Dispose()
			timer_scan_ge = Nothing
			counterToKillTimer = 0
		End If
	End Sub

#End Region
End Class
