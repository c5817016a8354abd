Imports System.Drawing.Drawing2D
Imports daltaRa.Common
Imports daltaRa.Devices
Imports daltaRa.Reports
Imports daltaRa.Accessories
Partial Public Class Editor_Tubes
    Inherits Form
    Implements Common.Interfaces_C.iDS, Interfaces_VB.iFormDisplay_New

    ''' <summary>
    ''' Arrange racks to fit screen estate
    ''' </summary>
    Private Sub Install_Racks()
        Dim xpos As Integer
        Dim prevSpan As Integer
        Dim tmppath As String = ""

        ' The array is dropped so ReDim Preserve below rebuilds it from empty. It is indexed by
        ' rack number, so slots for racks before GroupStartRack or missing racks stay Nothing and
        ' readers must check for that.
        EditRack = Nothing 'Reset the racks info array....
        Deck.Controls.Clear()
        For n = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
            If DeckDisplay.RackExists(n, _EdRacks) Then
                ' The first existing rack sits in column 0; each later rack starts after the
                ' previous rack's MatSpan columns.
                If n > _EdDeckGroup.GroupStartRack Then
                    xpos += prevSpan
                End If
                ReDim Preserve EditRack(n)

                ReDim Preserve EditID_But(n)
                EditRack(n) = New pnl_SimplePanel
                EditID_But(n) = New but_SimpleButton
                Set_SimplePanel_New(EditRack(n))
                EditRack(n).Corners = New CornersProperty(2)
                EditRack(n).BorderShow = False
                ' Deck is a table layout: the panel goes to column xpos, row 0, and spans MatSpan
                ' columns below.
                Deck.Controls.Add(EditRack(n), xpos, 0)
                With EditRack(n)
                    .BackColor = Color.Transparent
                    .Dock = DockStyle.Fill
                    .Margin = New Padding(1, 1, 1, 1)
                End With

                Deck.SetColumnSpan(EditRack(n), _EdRacks(n).RackClass.MatSpan)
                prevSpan = _EdRacks(n).RackClass.MatSpan

                EditRack(n).BackgroundImageLayout = ImageLayout.Stretch
                ' The blank top view is preferred; the plain top view is the fallback when no
                ' blank image path is returned.
                tmppath = Images.Rack_Image(_EdRacks(n), Images.Rack_View.Top_Blank)
                If tmppath = Nothing Or tmppath = String.Empty Then
                    tmppath = Images.Rack_Image(_EdRacks(n), Images.Rack_View.Top)
                End If
                ' Image.FromFile is called only for a non-empty path.
                If Not IsNothing(tmppath) And tmppath <> String.Empty Then
                    EditRack(n).BackgroundImage = Images.SetBitmap(Image.FromFile(tmppath), rackColorTransparent)
                End If
                EditRack(n).Tag = New Rack_Info.Rack_Data
                ' Tube buttons look up their rack through this Tag, so it must stay a Rack_Data
                ' with Index set to the rack number.
                Dim RD As New Rack_Info.Rack_Data
                RD.ClassID = _EdRacks(n).ClassID
                RD.Deck_pos = xpos
                RD.Index = n
                EditRack(n).Tag = RD
                ' Dragging on a rack panel scrolls the deck the same way as dragging on a tube.
                AddHandler EditRack(n).GestureMove, AddressOf DoGesture
                AddHandler EditRack(n).GestureStop, AddressOf GestureReleased

                Dim lab As but_SimpleButton
                lab = EditID_But(n)
                With lab
                    Set_SimpleButton_New(EditID_But(n), Nothing)
                    .Corners.All = 0
                    .FillType = but_SimpleButton.eFillType.Solid
                    .ColorFillSolid = Color.Black
                    .ForeColor = Color.LightGray
                    .BorderShow = False
                    .Margin = New Padding(1, 1, 1, 1)

                    .Text = _EdRacks(n).RackClass.Name
                    .Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)
                    .Dock = DockStyle.Fill
                    .Tag = New Rack_Info.Rack_Data
                    Dim ID As New Rack_Info.Rack_Data
                    ID.ClassID = _EdRacks(n).ClassID
                    ID.Index = n
                    ID.Deck_pos = xpos
                    .Tag = ID

                End With
            End If
        Next
        Deck.Update()


    End Sub

    ''' <summary>
    ''' Arrange accessories to fit screen estate
    ''' </summary>
    Private Sub Install_Acccessory()
        Dim tmppath As String = ""
        Dim rack_data As Rack_Info.Rack_Data
        ' Panels from an earlier layout are hidden, removed and disposed before new ones are built at the same indices.
        If Not IsNothing(EditRack) Then
            For n As Integer = 0 To EditRack.Count - 1
                If Not IsNothing(EditRack(n)) Then
                    EditRack(n).Visible = False
                    RemoveHandler EditRack(n).GestureMove, AddressOf DoGesture
                    RemoveHandler EditRack(n).GestureStop, AddressOf GestureReleased
                    Deck.Controls.Remove(EditRack(n))
                    EditRack(n).Dispose()
                    EditRack(n) = Nothing
                End If
            Next
        End If

        For n As Integer = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
            If DeckDisplay.RackExists(n, _EdRacks) Then

                ReDim Preserve EditRack(n)
                ReDim Preserve EditID_But(n)
                EditRack(n) = New pnl_SimplePanel
                EditID_But(n) = New but_SimpleButton

                Set_SimplePanel_New(EditRack(n))
                EditRack(n).Corners = New CornersProperty(2)
                EditRack(n).BorderShow = False
                ' Accessories all go to column 0, row 0 and span MatSpan rows, so they stack
                ' vertically rather than side by side.
                Deck.Controls.Add(EditRack(n), 0, 0)
                With EditRack(n)
                    .BackColor = Color.Transparent
                    .Dock = DockStyle.Fill

                End With

                Deck.SetRowSpan(EditRack(n), _EdRacks(n).RackClass.MatSpan)
                EditRack(n).BackgroundImageLayout = ImageLayout.Stretch
                ' Unlike racks there is no fallback image and no empty-path check before
                ' Image.FromFile.
                tmppath = Images.Acc_Image(_EdRacks(n), Images.Rack_View.Top)
                EditRack(n).BackgroundImage = Images.SetBitmap(Image.FromFile(tmppath), rackColorTransparent)
                EditRack(n).Tag = New Rack_Info.Rack_Data
                rack_data = New Rack_Info.Rack_Data
                rack_data.ClassID = _EdRacks(n).ClassID
                rack_data.Deck_pos = 1
                rack_data.Index = n
                EditRack(n).Tag = rack_data
                If _EdRacks(n).IsAccessory Then
                    ' The description is taken for the group's start rack, and every "|" in it
                    ' becomes a line break.
                    EditRack(n).Text = _EdRacks(n).Description(_EdDeckGroup.GroupStartRack).Replace("|", ControlChars.CrLf)
                    EditRack(n).TextAlign = ContentAlignment.MiddleLeft
                    EditRack(n).Font = eFont.Font("Arial Narrow", SysTools.sn(10), FontStyle.Regular)
                End If

                AddHandler EditRack(n).GestureMove, AddressOf DoGesture
                AddHandler EditRack(n).GestureStop, AddressOf GestureReleased


                Dim lab As but_SimpleButton
                lab = EditID_But(n)
                Set_SimpleButton_New(EditID_But(n), Nothing)
                With lab
                    .Corners.All = 0
                    .FillType = but_SimpleButton.eFillType.Solid
                    .ColorFillSolid = Color.Black
                    .ForeColor = Color.LightGray
                    .BorderShow = False
                    .Margin = New Padding(1, 1, 1, 1)

                    .Text = _EdRacks(n).RackClass.Name
                    .Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)
                    .Dock = DockStyle.Fill
                    .Tag = New Rack_Info.Rack_Data
                    rack_data = New Rack_Info.Rack_Data

                    rack_data.ClassID = _EdRacks(n).ClassID
                    rack_data.Index = n
                    rack_data.Deck_pos = 1
                    .Tag = rack_data
                End With



            End If
        Next
        Deck.Update()


    End Sub

    ''' <summary>
    ''' Handles movements in the deck as fingure gestures are made
    ''' </summary>
    Private Sub DoGesture(sender As Object, XVal As Single, YVal As Single)
        Dim MyYPos As Integer = backpanel.Top
        Dim MyXPos As Integer = backpanel.Left

        ' Groups starting after rack 16 scroll horizontally under ScrollEnabled and vertically
        ' only when the panel is taller than the frame; other groups swap the two axes.
        If _EdDeckGroup.GroupStartRack > 16 Then
            If ScrollEnabled = True Then
                ' Left is kept between -(backpanel.Width - Deckframe.Width) and 0. Example: panel
                ' 1200 wide, frame 800, Left -300, XVal -150 gives 450 + 800 >= 1200, so Left is
                ' clamped to -400.
                If backpanel.Left + XVal > 0 Then
                    MyXPos = 0
                ElseIf Math.Abs(backpanel.Left + XVal) + Deckframe.Width < backpanel.Width Then
                    MyXPos = backpanel.Left + XVal
                Else
                    MyXPos = -1 * (backpanel.Width - Deckframe.Width)
                End If
            End If
            If backpanel.Height > Deckframe.Height Then
                If backpanel.Top + YVal > 0 Then
                    MyYPos = 0
                ElseIf Math.Abs(backpanel.Top + YVal) + Deckframe.Height < backpanel.Height Then
                    MyYPos = backpanel.Top + YVal
                Else
                    MyYPos = -1 * (backpanel.Height - Deckframe.Height)
                End If
            Else
                MyYPos = backpanel.Top + YVal
                If MyYPos < 0 Then
                    MyYPos = 0
                ElseIf MyYPos > -1 * (backpanel.Height - Deckframe.Height) Then
                    MyYPos = -1 * (backpanel.Height - Deckframe.Height)
                End If
            End If
        Else
            If ScrollEnabled = True Then
                If backpanel.Top + YVal > 0 Then
                    MyYPos = 0
                ElseIf Math.Abs(backpanel.Top + YVal) + Deckframe.Height < backpanel.Height Then
                    MyYPos = backpanel.Top + YVal
                Else
                    MyYPos = -1 * (backpanel.Height - Deckframe.Height)
                End If
            End If
            If backpanel.Width > Deckframe.Width Then
                If backpanel.Left + XVal > 0 Then
                    MyXPos = 0
                ElseIf Math.Abs(backpanel.Left + XVal) + Deckframe.Width < backpanel.Width Then
                    MyXPos = backpanel.Left + XVal
                Else
                    MyXPos = -1 * (backpanel.Width - Deckframe.Width)
                End If
            Else
                MyXPos = backpanel.Left + XVal
                If MyXPos < 0 Then
                    MyXPos = 0
                ElseIf MyXPos > -1 * (backpanel.Width - Deckframe.Width) Then
                    MyXPos = -1 * (backpanel.Width - Deckframe.Width)
                End If
            End If
        End If

        ' The panel is moved and repainted only when the position actually changes.
        If Not backpanel.Top = MyYPos Or Not backpanel.Left = MyXPos Then
            backpanel.Top = MyYPos
            backpanel.Left = MyXPos
            backpanel.Update()
        End If

    End Sub

    ''' <summary>
    ''' Releases from gestures
    ''' </summary>
    Private Sub GestureReleased(sender As Object, e As System.Windows.Forms.MouseEventArgs)

        ' When the panel fits inside the frame both ways it is centred horizontally and pinned to
        ' the top; e.g. frame 800 and panel 600 wide give a left of 100.
        If backpanel.Width <= Deckframe.Width And backpanel.Height <= Deckframe.Height Then
            MyXPos = (Deckframe.Width / 2) - (backpanel.Width / 2)
            backpanel.Location = New Point(MyXPos, sn(0))
        End If
        backpanel.Update()
    End Sub

    Private Sub Tube_Editor_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
    End Sub

    Private Sub Tube_Editor_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Deckframe = Nothing
        DeckHeader = Nothing
        EditObj = Nothing
        EditID_But = Nothing
        Deck = Nothing
        DeckSelect = Nothing
        EditRack = Nothing
        GroupHolder = Nothing
        backpanel = Nothing
        DeckLeftArrow = Nothing
        DeckRightArrow = Nothing
        PosOffset = 0
        pnlObj = Nothing
        MenuArray = Nothing
        but_Menu = Nothing
        pnl_Menu = Nothing
        pnlButSellAll = Nothing
        pnl_set = Nothing
        pnlPortMsg = Nothing
        pnlBut_Zoom = Nothing
        pnlBut_Barcode = Nothing
        ButFunc = Nothing
        volEditor = Nothing
        VolScrollHolder = Nothing
        VolScroll = Nothing
        ButVol = Nothing
        pnlVol = Nothing
        UpArrow = Nothing
        DownArrow = Nothing
        ButSameVol = Nothing
        NumberOfButs = 0
        VisibleButs = 0
        TopBut = 0
        TotalVol = Nothing
        but_func = Nothing
        SettingStatus = SetState.None
        loaded = False
        ObjCount = 0
        MyOwner = Nothing
        TotalMats = 0
        MatWidth = 0
        MyParent = Nothing
        PrevStartPos = 0
        PrevEndPos = 0
        PrevStartRack = 0
        PrevEndRack = 0
        _EdRacks = Nothing
        _EdDeckGroup = Nothing
        MyXPos = 0
        ScaleFactor = 0
        StartWidth = 0
        StartHeight = 0
        ScrollEnabled = False
        MoveCounter = 0
        VolChanged = False
    End Sub

    ''' <summary>
    ''' Handles all the delegate stuff among gestures
    ''' </summary>
    Overloads Public Sub AddHandlers(rackindex As Integer, tubeIndex As Integer) Implements Common.Interfaces_C.iDS.AddHandlers

        ' EditObj is indexed by rack, then tube. Tube buttons feed the same gesture handlers as
        ' racks, and mouse-up ends the gesture.
        AddHandler EditObj(rackindex)(tubeIndex).GestureMove, AddressOf DoGesture
        AddHandler EditObj(rackindex)(tubeIndex).ButMouseUp, AddressOf GestureReleased
        AddHandler EditObj(rackindex)(tubeIndex).ButCLick, AddressOf TubeSelect_Click

    End Sub

    Private Sub TubeSelect_Click(sender As but_TubeButton, e As EventArgs)

        sender.Refresh()

        ' SettingStatus is captured here because StartSelect, EndSelect and doReSetTubes all
        ' change it; the Finally block needs the state as it was when the tube was clicked.
        Dim status As SetState = SettingStatus
        ' Clicks on a tube of another group change nothing except re-enabling ButFunc(2) while a
        ' start or end is being picked; GroupIndex is compared by absolute value.
        If Not Selected_Group = Math.Abs(CType(sender.Tag, Declarations.ObjectData).GroupIndex) Then
            If status = SetState.StartObj Or status = SetState.EndObj Then
                ButFunc(2).Enabled = True
            End If
        Else
            Try
                ' The tube button's parent must carry a Rack_Info.Rack_Data Tag, as set in
                ' Install_Racks and Install_Acccessory; its Index is the rack number.
                SelRack = CType(sender.Parent.Tag, Rack_Info.Rack_Data).Index
                ' ObjPos is 1-based while the group stores 0-based positions, hence the SelObj - 1
                ' used below.
                SelObj = CInt(CType(sender.Tag, Declarations.ObjectData).ObjPos)
                ' A ports group selects one position, so start and end are set to the same rack
                ' and position.
                If isPorts Then

                    _EdDeckGroup.StartPos = SelObj - 1
                    _EdDeckGroup.StartRack = SelRack
                    _EdDeckGroup.EndPos = SelObj - 1
                    _EdDeckGroup.EndRack = SelRack

                    doReSetTubes()
                    UpdateChanges(ChangeType.SelectPort, True)

                    ' Exit Sub inside Try still runs the Finally block.
                    Exit Sub
                End If

                Select Case SettingStatus
                    Case SetState.None
                        StartSelect(sender)
                    Case SetState.SetObj
                        ' Procced only if another tube button is selected.
                        ' Not already selected button
                        If Not sender Is ActiveTube Then
                            EndSelect()
                            StartSelect(sender)
                        Else
                            EndSelect()
                        End If
                    Case SetState.StartObj 'Start Position is selected
                        pnl_set.ColorFillSolid = Color.Transparent
                        pnl_set.Text = ""
                        _EdDeckGroup.StartPos = SelObj - 1
                        _EdDeckGroup.StartRack = SelRack
                        doReSetTubes()
                        ' The new range gets the end rack's volume and tube type; the EndObj case
                        ' below uses the start rack's instead.
                        If _EdRacks(_EdDeckGroup.StartRack).IsType("TUBE", -1, True) Then
                            UpdateDeckGroupRacksVolumes(_EdDeckGroup, _EdRacks(_EdDeckGroup.EndRack).MaxTubeVolume, _EdRacks(_EdDeckGroup.EndRack).TubeType, True)
                        End If
                        UpdateChanges(ChangeType.StartPos, True) 'Update the selected tube Group

                    Case SetState.EndObj ' End position is selected....
                        pnl_set.ColorFillSolid = Color.Transparent
                        pnl_set.Text = ""
                        _EdDeckGroup.EndPos = SelObj - 1
                        _EdDeckGroup.EndRack = SelRack
                        doReSetTubes()
                        If _EdRacks(_EdDeckGroup.EndRack).IsType("TUBE", -1, True) Then
                            UpdateDeckGroupRacksVolumes(_EdDeckGroup, _EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume, _EdRacks(_EdDeckGroup.StartRack).TubeType, True)
                        End If
                        UpdateChanges(ChangeType.EndPos, True) 'Update the selected tube Group
                End Select
            Finally
                If status = SetState.StartObj Or status = SetState.EndObj Then
                    ButFunc(2).Enabled = True
                End If
            End Try
        End If

    End Sub

    Private Sub doReSetTubes()
        ' ArrangeTubes must run before Highlightbut(-1), because it reads SettingStatus and
        ' Highlightbut(-1) resets it to None.
        ArrangeTubes()
        DeckDisplay.Create_DeckGroupObjects(_EdDeckGroup, _EdRacks)
        DeckDisplay.SetDeckGroup_Objects(_EdDeckGroup, Selected_Group, _EdRacks)
        DeckDisplay.PaintRange(Me, Selected_Group, EditObj, _EdDeckGroup.GroupStartRack, _EdDeckGroup.GroupEndRack, False, _EdRacks)
        Highlightbut(-1)
        UpdateTubeVols()
        ManageMsg()
    End Sub

    Private Sub StartSelect(sender As but_TubeButton)
        ActiveTube = sender
        ' The active tube flashes until EndSelect sets its Flashrate back to 0.
        sender.Flashrate = 500
        Try
            pnl_set.ColorFillSolid = Color.Gold
            ' Until EndSelect runs, the first two function buttons become the start/end choices
            ' and the other menu panels are disabled.
            pnl_set.Text = String.Format("Set selected {0} as", ObjectType)
            ButFunc(0).Text = "Start Pos"
            ButFunc(0).Tag = "StartPos"
            ButFunc(1).Text = "End Pos"
            ButFunc(1).Tag = "EndPos"
            SettingStatus = SetState.SetObj
            'Disable buttons....
            pnl_Menu.Enabled = False
            pnlButSellAll.Enabled = False
            pnlBut_Zoom.Enabled = False
            pnlBut_Barcode.Enabled = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub EndSelect()
        ' ActiveTube must already be set by StartSelect, since it is used outside the Try.
        ActiveTube.Flashrate = 0
        Try
            pnl_set.ColorFillSolid = Color.Transparent
            pnl_set.Text = ""
            ButFunc(0).Text = "Set Start Pos"
            ButFunc(0).Tag = "SetStartPos"
            ButFunc(1).Text = "Set End Pos"
            ButFunc(1).Tag = "SetEndPos"
            SettingStatus = SetState.None
            pnl_Menu.Enabled = True
            pnlButSellAll.Enabled = True
            pnlBut_Zoom.Enabled = True
            pnlBut_Barcode.Enabled = True
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Maked sure the volume panel agrees with current racks and tubes
    ''' </summary>
    Private Sub UpdateTubeVols()
        ' A ports group has no volume panel to rebuild.
        If m_data.GroupIsType = EnumGroupIs.Ports Then Exit Sub

        For n As Integer = 0 To pnlVol.Count - 1
            pnlVol(n).Visible = False
            pnlVol(n) = Nothing
            ButVol(n).Visible = False
            ButVol(n) = Nothing
        Next
        pnlVol.Clear()
        ButVol.Clear()

        ' Deck objects are reset before MaxObjects is read for the new range.
        _EdDeckGroup.ResetDeckObjects()


        ' MaxObjects is an inclusive upper bound, so MaxObjects + 1 buttons are made; NumberOfButs
        ' holds that last index, not the count.
        For n As Integer = 0 To Editor.MaxObjects(_EdDeckGroup, _EdRacks)

            If IsNothing(pnlVol) OrElse n > pnlVol.Count - 1 Then
                pnlVol.Add(New but_ListButton)
                ButVol.Add(New but_ListButton)
                SetVolumeButtons(n)
            End If
        Next

        RenumberVolumeButs()
        DisplayVolumeInUnits()
        NumberOfButs = Editor.MaxObjects(_EdDeckGroup, _EdRacks)
        TopBut = 0
        ' Scrolling starts at the first button, which must exist after the loop above.
        VolScroll.Top = -1 * pnlVol(TopBut).Top
        SetArrows(0, UpArrow, DownArrow)

    End Sub

    ''' <summary>
    ''' Adjust the selected start and end possitions
    ''' </summary>
    Private Sub ArrangeTubes()

        Dim tempPos As Integer = SelObj - 1
        ' Only StartObj and EndObj change the group; any other state leaves it untouched.
        Select Case SettingStatus

            Case SetState.StartObj  ' Start Position is selected....
                ' If the start possition is bigger then the end
                If SelRack >= _EdDeckGroup.EndRack And tempPos > _EdDeckGroup.EndPos Then
                    _EdDeckGroup.StartRack = SelRack ' Force the start possition to be <= the end possition
                    _EdDeckGroup.StartPos = tempPos
                    _EdDeckGroup.EndRack = _EdDeckGroup.GroupEndRack ' Set the end rack and possition to the end of the current group
                    _EdDeckGroup.EndPos = _EdDeckGroup.GroupEndPos
                Else
                    _EdDeckGroup.StartPos = tempPos
                    _EdDeckGroup.StartRack = SelRack
                End If

            Case SetState.EndObj ' End position is selected....
                If SelRack <= _EdDeckGroup.StartRack And tempPos < _EdDeckGroup.StartPos Then
                    ' An end placed before the current start moves the start back to the group's
                    ' first rack and position.
                    _EdDeckGroup.StartRack = _EdDeckGroup.GroupStartRack ' Force the start possition to be <= the end possition
                    _EdDeckGroup.StartPos = _EdDeckGroup.GroupStartPos
                    _EdDeckGroup.EndRack = SelRack
                    _EdDeckGroup.EndPos = tempPos
                Else
                    _EdDeckGroup.EndPos = tempPos
                    _EdDeckGroup.EndRack = SelRack
                End If

        End Select ' End of selecting a tube button.

    End Sub

    ''' <summary>
    ''' Sets status of function buttons to highlight in mode
    ''' </summary>
    Private Sub Highlightbut(ByVal butno As Integer)
        ' -1 clears every highlight and also ends any start/end selection; any other value
        ' highlights only that button. MaxFuncButs is inclusive.
        If butno = -1 Then
            For n As Integer = 0 To MaxFuncButs
                ButFunc(n).HLState = False
            Next
            SettingStatus = SetState.None
        Else
            For n As Integer = 0 To MaxFuncButs
                If n = butno Then
                    ButFunc(n).HLState = True
                Else
                    ButFunc(n).HLState = False
                End If
            Next
        End If
    End Sub

    Private Sub btnTubeType_Click(sender As but_ListButton, e As EventArgs)
        Dim BtnString As String = ""
        Button_Flash.FlashText(btnTubeType, 0, Color.White, Nothing, False)
        sender.HLState = True
        sender.BorderShow = False
        sender.BorderWidth = 0

        Dim frm As New DropDownList
        With frm
            ' A DefaultObjVolumeRange starting with "<" marks a rack fitted with sub-tools; the
            ' list key is the text between "<" and the first ">", e.g. "<X>rest" gives "X".
            If _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.StartsWith("<") Then
                If _EdRacks(_EdDeckGroup.StartRack).InstalledSubTool <> "" Then BtnString = Data.SysData.UofW.SubToolClasses.GetSingle(_EdRacks(_EdDeckGroup.StartRack).InstalledSubTool).Description
                Dim ssList As String = (_EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.Replace("<", "")).Split(">")(0)
                .ListItems = Data.SysData.UofW.SubToolClasses.DescritpionList(ssList)
                .FuncButWidthPercent = 80
            Else
                If _IsTubeTypeSelected Then
                    Dim ttype = _EdRacks(_EdDeckGroup.StartRack).TubeType
                    BtnString = TaskData.FormatSelectedTubeVolumeAndHeight(_EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume, ttype, _EdRacks(_EdDeckGroup.StartRack).RackClass.GetHeightByVolumeAndTubeType(_EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume, ttype))
                Else
                    BtnString = ""
                End If
                .ListItems = _EdRacks(_EdDeckGroup.StartRack).RackClass.CompatibleTubeVolumesAndTypesList()
                .FuncButWidthPercent = 80
            End If
            .Selection = BtnString
            .VisibleButtons = 4
            .HeaderText = ""
            .ExitButtonsPos = ButtonDirection.Right
            .ButtonBorderColor = sender.HLColorClickSolid
            .SelectType = DropDownList.SelectionType.SelectAndExit
            .LoadForm(Me, sender.Width * 1.2, sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, BtnString, False)

            ' dialogMessage is shared, so it is cleared before the dialog opens; otherwise an
            ' earlier reply could be read as this one.
            Msg.dialogMessage = "" ' Shared variable
            .ShowDialog(Me)
            .Close()
            .Dispose()
        End With

        If Not Msg.dialogMessage = String.Empty Then
            ' The dialog replies as "Select|<item>"; any other reply, or an empty one, leaves the
            ' racks unchanged.
            If SysTools.GetSplit(0, Msg.dialogMessage, "|", False) = "Select" Then
                Dim answer As String = SysTools.GetSplit(1, Msg.dialogMessage, "|", False)
                ' Picking the item already shown changes nothing.
                If Not answer = BtnString Then
                    'Change the sub-tool, or volume if changing to non-sub-tool
                    If _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.StartsWith("<") Then
                        ' The sub-tool is applied to every rack from StartRack to EndRack. Each
                        ' rack's object height becomes its class height plus the sub-tool's
                        ' installed height.
                        For x = _EdDeckGroup.StartRack To _EdDeckGroup.EndRack
                            _EdRacks(x).InstalledSubTool = Data.SysData.UofW.SubToolClasses.SubToolClasses_byDescription(answer).SubToolClassID
                            _EdRacks(x).DefaultObjectHeight = Data.SysData.UofW.RackClasses.GetSingle(_EdRacks(x).ClassID).Height + Convert.ToSingle(Data.SysData.UofW.SubToolClasses.GetSingle(_EdRacks(x).InstalledSubTool).InstalledHeight)
                            _EdRacks(x).Changed = True
                        Next
                        sender.Text = answer
                        UpdateChanges(ChangeType.InstalledSubTool, True)
                    Else
                        Dim newVol As Single = 0.0
                        Dim newType = ""
                        Try
                            ' The list item's leading number is scaled by 1000; e.g. an item
                            ' reading 1.5 gives 1500.
                            newVol = (New eVal(answer)).ToFloat * 1000
                            ' The tube type is the text after the first "-"; without one the Split
                            ' throws, the volume is recomputed in the Catch and the type stays "".
                            newType = answer.Split("-")(1).Trim
                        Catch ex As Exception
                            PresentationLayer.Debug.DebugHelper.WriteException("btnTubeType_Click() Exception:\n" & ex.Message)
                            newVol = (New eVal(answer)).ToFloat * 1000
                        End Try
                        If IsNumeric(newVol) Then
                            SetMaxVolumeForSetSampleVolumeTask(newVol, False)

                            ' When the volume update fails, the button's look is restored and its
                            ' text, the changes flag and the panels are left as they were.
                            If Not UpdateDeckGroupRacksVolumes(_EdDeckGroup, newVol, newType, True) Then
                                sender.HLState = False
                                sender.BorderShow = True
                                sender.BorderWidth = sn(1)
                                Exit Sub
                            End If

                            sender.Text = answer
                        End If
                        UpdateChanges(ChangeType.TubeType, False)
                        volEditorHolder.Enabled = True
                        pnl_NeedleBaseOffset.Enabled = True
                        ManageMsg()
                    End If
                End If
            End If
        End If

        ' Restores the button look set at the top of this handler.
        sender.HLState = False
        sender.BorderShow = True
        sender.BorderWidth = sn(1)
    End Sub

    Private Function UpdatePresetVolumes(ByVal maxVol As Single, ByVal startRack As Integer, ByVal endRack As Integer) As Boolean
        Dim retVal As Boolean = False
        Dim ListOfTubeVols As List(Of Single) = _EdRacks(startRack).RackClass.CompatibleTubeVolumes
        Dim offset As Single = maxVol - ListOfTubeVols(0) * 1000
        Dim newHeight As Single = _EdRacks(startRack).RackClass.GetHeightByVolume(maxVol)

        Dim currentDG As Sampler.wfDeckGroup
        For Each currentDG In EditWorkFlow.DeckGroups
            If Not IsNothing(currentDG) Then
                ' A deck group is affected when either its start rack or its end rack lies in the
                ' given range.
                If (currentDG.StartRack >= startRack And currentDG.StartRack <= endRack) Or (currentDG.EndRack >= startRack And currentDG.EndRack <= endRack) Then
                    For r As Integer = currentDG.StartRack To currentDG.EndRack
                        For c As Integer = 0 To MaxObjects(currentDG, _EdRacks)
                            ' Volumes are only lowered to maxVol, never raised.
                            If currentDG.DeckObjects(c).SetTubeVolume > maxVol Then
                                currentDG.DeckObjects(c).SetTubeVolume = maxVol
                            End If
                        Next
                    Next
                End If
            End If
        Next

        ' The result is always True.
        Return True
    End Function

End Class
