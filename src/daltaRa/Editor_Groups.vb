Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Sampler
Imports daltaRa.Workflow

Partial Public Class Editor_Groups
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New
    Implements Common.Interfaces_C.iDS

    Private MyPageBase As Control

    Private pnlNumbering As pnl_SimplePanel
    Private EditMode As enumEditMode

    Private pnlNote As pnl_SimplePanel

    Private lblDesc As pnl_SimplePanel
    Private GroupDisplayHolder As pnl_SimplePanel
    Private GroupHolder As pnl_SimplePanel
    Private SkipGroup As pnl_SimplePanel
    Private GroupScroller As pnl_SimplePanel
    Private ScrollLeftArrow As but_IndentedRound
    Private ScrollRightArrow As but_IndentedRound
    Private GroupButWidth As Integer
    Private GroupButHeight As Integer
    Private GroupButSpacer As Integer

    Private DeckHolder As pnl_SimplePanel
    Private Deckframe As pnl_SimplePanel
    Private Deck As pnl_SimplePanel

    Private Renamed As Boolean

    Public pnlDescription As pnl_SimplePanel
    Public EditMenuHolder As pnl_SimplePanel

    Public DeckScaling As Double

    Private GroupDisplayHeight As Integer

    Private GroupDisplayTop As Integer

    Public editMenuholderleft As Integer
    Public AccDisplayHolder As pnl_SimplePanel
    Public AccHolder As pnl_SimplePanel
    Public AccScroller As pnl_SimplePanel
    Private ScrollAccUpArrow As but_IndentedRound
    Private ScrollAccDwnArrow As but_IndentedRound
    Private AccButHeight As Integer

    ''' <summary>
    ''' Any exception is swallowed, so a bad index simply leaves the highlight unchanged.
    ''' </summary>
    Private Sub HLTubeGroup(ByVal Index As Integer, ByVal StatusON As Boolean)
        Try
            HighLightGroupBut(Index, StatusON)
            If StatusON = True Then
                BringButIntoView(Index)
                If Index = 0 Then
                    EditMenuHolder.Visible = False
                Else
                    EditMenuHolder.Visible = True
                    ShowDescription()
                    ResetEditMenu(Index)
                End If
            ElseIf StatusON = False Then
                EditMenuHolder.Visible = False
            End If
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Unlike HLTubeGroup, this one also toggles the description panel and clears HLState when
    ''' switching off, and does not catch errors.
    ''' </summary>
    Private Sub HLTubeGroup_2(ByVal Index As Integer, ByVal StatusON As Boolean)
        Skin_1.HLGroupSelButton2_New(RackGroupBut(Index), StatusON, AccDisplayHolder)

        If StatusON Then
            BringButIntoView(Index)
            If Index = 0 Then
                EditMenuHolder.Visible = False
                pnlDescription.Visible = False
            Else
                EditMenuHolder.Visible = True
                pnlDescription.Visible = True
                ShowDescription()
                ResetEditMenu(Index)
            End If
        ElseIf StatusON = False Then
            RackGroupBut(Index).HLState = False
            EditMenuHolder.Visible = False
            pnlDescription.Visible = False
        End If
    End Sub

    Private Sub ResetEditMenu(index As Integer)
        Dim GroupColor As Color = GroupColors.GetGroupColor(index)
        Dim Lightness As Integer = GroupColors.GetColorLightness(index)
        ' The loop is inclusive of NoOfEditButs, so ButFunc needs NoOfEditButs+1 entries. A
        ' lightness other than 0 or 1 leaves the text colour unchanged.
        For Menucount As Integer = 0 To NoOfEditButs
            EditMenuHolder.ColorFillSolid = GroupColor
            If Lightness = 0 Then
                ButFunc(Menucount).ForeColor = Color.Black
            ElseIf Lightness = 1 Then
                ButFunc(Menucount).ForeColor = Color.White
            End If
        Next
        EditMenuHolder.BringToFront()
    End Sub

    Private Sub ShowDescription()
        Dim regioncolor As Color = GroupColors.GetGroupColor(SelectedGroup)
        pnlDescription.BorderColor = regioncolor
        ' Group 0 is the Skip Group and never shows a description; neither do negative indexes.
        Select Case SelectedGroup
            Case Is < 1% : pnlDescription.Visible = False
            Case Is > 0%
                pnlDescription.Visible = True
                ' In VB, Nothing compares equal to "", so a missing description is treated as
                ' empty and the button offers Add instead of Edit.
                If EditWorkFlow.DeckGroups(SelectedGroup).Description > String.Empty Then
                    pnlDescription.Visible = True
                    pnlDescription.Text = EditWorkFlow.DeckGroups(SelectedGroup).Description
                    FontToFitTextBox(pnlDescription, 3, 14)
                    ButFunc(5).Text = "Edit Description"
                Else
                    pnlDescription.Visible = False
                    ButFunc(5).Text = "Add Description"
                End If
        End Select
    End Sub

    Private Sub UpdateName(ByVal Groupname As String)
        RackGroupBut(SelectedGroup).Text = Groupname
        ' Wider screens (over 1919 px) get a larger starting font, which FontSize_ToFit_Auto may
        ' shrink to fit the button.
        Dim dsize As Integer = IIf(SystemSettings.frmPageWidth > 1919, sn(11), sn(10))
        Dim fsize As Integer = FontSize_ToFit_Auto(RackGroupBut(SelectedGroup), Groupname, dsize, dsize, False)
        RackGroupBut(SelectedGroup).Font = eFont.Font(RackGroupBut(SelectedGroup).Font.Name, fsize, RackGroupBut(SelectedGroup).Font.Style)
        Dim currentGroup = EditWorkFlow.DeckGroups(SelectedGroup)
        currentGroup.Name = Groupname
        ' Renaming only changes the DeckGroups entry. The relationship list that matches the
        ' current context must be updated too, or it keeps the old name.
        If IsNothing(esg) Then
            'The regionname only gets updated in the deckgroups collection here
            'so we need to update the relationships table if required
            SavedRelationships.Instance.UpdateGroupNameByGroupIndex(SelectedGroup, Groupname)
        Else
            esg.UpdateDeckGroupNameInRelationshipList(SelectedGroup, Groupname)
        End If
        Renamed = True
    End Sub

    ''' <summary>
    ''' Strings go through Val, so "40" scales like 40 and non-numeric text gives 0. For example,
    ''' ds("40") with DeckScaling 1.5 returns 60. CInt rounds halves to even.
    ''' </summary>
    Public Function ds(ByVal value As Object) As Integer Implements Common.Interfaces_C.iDS.ds
        If TypeOf value Is String Then value = Val(value)
        Return CInt(CInt(value) * DeckScaling)
    End Function

    Private Sub DrawGroupButtons()
        GroupButSpacer = sn(4)
        GroupButHeight = sn(70)

        GroupDisplayHeight = GroupButHeight + sn(10)
        GroupDisplayTop = DeckHolder.Top + DeckHolder.Height + sn(10)

        If IsNothing(ButFunc(6)) Then ButFunc(6) = New but_SimpleButton

        With ButFunc(6)
            .Parent = MyPageBase
            .Height = sn(30)
            ' The corner radius is taken from the sn(30) height before Size below replaces it, so
            ' this call must stay before the resize.
            Skin_1.Set_StripButton_New(ButFunc(6), StripButPos.SingleHorizontalBut, (.Height / 2 - 1))
            ' The width is a fixed 140 px, not passed through sn, matching SkipGroup so the strip
            ' is symmetric.
            .Size = New Size(140, GroupDisplayHeight - 14)
            .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
            .Location = New Point(DeckHolder.Left, GroupDisplayTop)
            .Tag = "New"
            .Text = "Create" & Environment.NewLine & "New Group"
            .HelpIndex = "Create New Group"
            .AuthTask = Common.EnumPermission.Edit
            AddHandler .ButMouseUp, AddressOf ButFunc_Click

        End With

        If IsNothing(SkipGroup) Then SkipGroup = New pnl_SimplePanel

        With SkipGroup
            .Parent = MyPageBase
            Skin_1.Set_SimplePanel_New(SkipGroup)
            .Dock = DockStyle.None
            .Size = New Size(140, GroupDisplayHeight - 14)
            .Location = New Point(DeckHolder.Left + DeckHolder.Width - .Width, GroupDisplayTop)
            .ColorFillSolid = Color.Transparent
            .BringToFront()
            .Visible = True
            .AuthTask = Common.EnumPermission.Edit
        End With

        ' Slot 0 is always the Skip Group button. The array must already exist or the index
        ' throws. When slot 0 is empty, this resizes the array to a single element.
        If IsNothing(RackGroupBut(0)) Then
            ReDim Preserve RackGroupBut(0)
            RackGroupBut(0) = New but_ListButton
        End If

        With RackGroupBut(0)
            .Parent = SkipGroup
            Skin_1.Set_GroupSelButton_New(RackGroupBut(0), Color.White, ButtonDirection.Up)
            .Width = SkipGroup.Width
            .Top = 0
            .Left = (SkipGroup.Width / 2 - .Width / 2)
            .AuxText = "Skip Group"
            .HelpIndex = .Text
            .Height = SkipGroup.Height
            .Tag = 0
            ' The Skip Group button starts disabled and is hidden from authorisation warnings.
            .Enabled = False
            .AuthDisabled = True
            .AuthShowWarn = False
            .AuthTask = Common.EnumPermission.Edit
            AddHandler RackGroupBut(0).ButCLick, AddressOf butSelectGroup_Click

        End With

        'INSIDE HOLDER TO HOLD GROUPS
        If IsNothing(GroupDisplayHolder) Then GroupDisplayHolder = New pnl_SimplePanel

        With GroupDisplayHolder
            .Parent = MyPageBase
            Skin_1.Set_SimplePanel_New(GroupDisplayHolder)
            ' Fills the gap between the Create button and the Skip Group, with an sn(10) gap on
            ' each side.
            .Left = ButFunc(6).Left + ButFunc(6).Width + sn(10)
            .Top = GroupDisplayTop
            .Width = SkipGroup.Left - sn(10) - .Left
            .Height = GroupDisplayHeight
            .ColorFillSolid = Color.Transparent
            .BringToFront()
            .BorderWidth = 0
            .BorderShow = False
            .Visible = True
        End With

        If IsNothing(GroupHolder) Then GroupHolder = New pnl_SimplePanel

        With GroupHolder
            .Parent = GroupDisplayHolder
            Skin_1.Set_SimplePanel_New(GroupHolder)
            ' The sn(40) inset on each side leaves room for the sn(36) scroll arrows at either
            ' end.
            .Left = sn(40)
            .Top = 0
            .Width = GroupDisplayHolder.Width - sn(80)
            .Height = GroupDisplayHeight
            .ColorFillSolid = Color.Transparent
            .BringToFront()
            .Visible = True
        End With

        ' The strip width is shared equally by the visible groups, e.g. 800 px over 5 groups gives
        ' 160 px each. NumbofVisGroups must be above zero, because dividing by zero gives Infinity
        ' and CInt then throws.
        GroupButWidth = CInt(GroupHolder.Width / (NumbofVisGroups))

        If IsNothing(GroupScroller) Then GroupScroller = New pnl_SimplePanel

        'NOW THE SCROLLER **********************************************
        With GroupScroller
            .Parent = GroupHolder
            Skin_1.Set_SimplePanel_New(GroupScroller)
            .Left = 0
            .Top = 0
            .Height = GroupHolder.Height

            AddHandler .GestureMove, AddressOf ScrollGroups
            Me.Visible = False
        End With

        If IsNothing(ScrollLeftArrow) Then ScrollLeftArrow = New but_IndentedRound

        'MOVE LEFT GROUPS DISPLAY
        With ScrollLeftArrow
            .Parent = GroupDisplayHolder
            Skin_1.Set_ArrowButton_New(ScrollLeftArrow, ButtonDirection.Left)
            .Tag = "Left"
            .Enabled = False
            .Width = sn(36)
            .Height = sn(36)
            .Left = sn(1)
            ' Centred on the holder height minus the edit menu buffer, and the right arrow copies
            ' this Top so both line up.
            .Top = (GroupDisplayHolder.Height - DeckDisplay.editmenubuffer) / 2 - .Height / 2
            .Visible = True
            ' Scrolling needs only View permission, so read-only users can still browse the
            ' groups.
            .AuthTask = Common.EnumPermission.View
            AddHandler ScrollLeftArrow.ButCLick, AddressOf ScrollLeftArrow_Click
        End With

        If IsNothing(ScrollRightArrow) Then ScrollRightArrow = New but_IndentedRound

        'MOVE RIGHT GROUPS DISPLAY
        With ScrollRightArrow
            .Parent = GroupDisplayHolder
            Skin_1.Set_ArrowButton_New(ScrollRightArrow, ButtonDirection.Right)
            .Enabled = False
            .Tag = "Right"
            .Width = sn(36)
            .Height = sn(36)
            .Left = GroupDisplayHolder.Width - .Width - sn(1)
            .Top = ScrollLeftArrow.Top
            .Visible = True
            .AuthTask = Common.EnumPermission.View

            AddHandler ScrollRightArrow.ButCLick, AddressOf ScrollRightArrow_Click
        End With

        'MENU BUTTONS*****************************************************
        '****************************************************************
        Dim mborder As Integer = sn(3)
        If IsNothing(EditMenuHolder) Then EditMenuHolder = New pnl_SimplePanel

        'Transparent panel to hold the menu buttons
        With EditMenuHolder
            .Parent = MyPageBase
            Skin_1.Set_SimplePanel_New(EditMenuHolder)
            ' Sits directly under the group strip and spans from the Create button's left edge to
            ' the Skip Group's right edge.
            .Top = GroupDisplayHolder.Top + GroupDisplayHolder.Height
            editMenuholderleft = ButFunc(6).Left
            .Left = editMenuholderleft
            .Width = SkipGroup.Left + SkipGroup.Width - .Left
            .BorderWidth = 0
            .BorderShow = False
            .Height = sbheight
            .Corners.All = sn(20)
        End With

        ' Slots 0 to 5 are Delete, Edit, Undo, Switch, Name and Desc; ShowDescription relies on
        ' slot 5 being Desc. With MeasureType.Percentage the first arguments add up to
        ' 14+22+15+14+20+15 = 100.
        But_func(0) = New ButtonProperties(14, True, "Delete Group", "Delete", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.Edit)


        ' Both variants keep the tag "Edit"; only the caption and the required permission differ,
        ' so View users can still open the tube list.
        If Authority.IsAuthorised(Common.EnumPermission.Edit) Then
            But_func(1) = New ButtonProperties(22, True, "Edit " & FormatSourceType() & " & Volumes", "Edit", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.Edit)
        Else
            But_func(1) = New ButtonProperties(22, True, "View Tubes & Volumes", "Edit", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.View)
        End If
        But_func(2) = New ButtonProperties(15, True, "Undo Changes", "Undo", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.Edit)
        But_func(3) = New ButtonProperties(14, True, "Switch Groups", "Switch", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.Edit)
        But_func(4) = New ButtonProperties(20, True, "Rename Deck Group", "Name", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.Edit)
        But_func(5) = New ButtonProperties(15, True, "Add Description", "Desc", ButtonProperties.eHLStyle.Normal, Common.EnumPermission.Edit)

        'PAGE CHANGE****************************************************
        FunctionButtons.CreateMenuStrip_new(EditMenuHolder, But_func, ButFunc, MeasureType.Percentage, 0, NoOfEditButs, mborder, mborder, EditMenuHolder.Width - (mborder * 2), EditMenuHolder.Height - mborder, False)

        ' CreateMenuStrip_new creates the buttons, so styling and handlers have to be applied
        ' after it. HelpIndex is set only where a ButtonProperties entry exists.
        For CT As Integer = 0 To NoOfEditButs

            AddHandler ButFunc(CT).ButMouseUp, AddressOf ButFunc_Click
            ButFunc(CT).Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            ButFunc(CT).ColorFillSolid = Color.Transparent
            ButFunc(CT).ForeColor = Color.Black
            ButFunc(CT).BorderWidth = sn(2)
            ButFunc(CT).BorderShow = True
            ButFunc(CT).HLColorClickSolid = Color.White
            ButFunc(CT).DisabledTextCol = Color.DimGray
            ButFunc(CT).HLForecolor = Color.Black
            ButFunc(CT).BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
            ButFunc(CT).DisBorderFillBlend = ButFunc(CT).BorderFillBlend

            If Not IsNothing(But_func(CT)) Then
                ButFunc(CT).HelpIndex = But_func(CT).mText
            End If
        Next

        If IsNothing(pnlDescription) Then pnlDescription = New pnl_SimplePanel

        With pnlDescription
            .Parent = MyPageBase
            .Height = sn(30)
            Skin_1.Set_SimplePanel_New(pnlDescription)
            .BorderShow = True
            .BorderWidth = sn(1)
            .Left = EditMenuHolder.Left
            .Width = (EditMenuHolder.Width)
            .Top = EditMenuHolder.Top + EditMenuHolder.Height + sn(10)
            ' Stretches from under the edit menu to sn(10) above the frame bottom, so it depends
            ' on EditMenuHolder being placed first.
            .Height = Skin.Background.FramePos_bottom - .Top - sn(10)
            .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
            ' A radius of half the height gives rounded ends. The text margins match the radius so
            ' text keeps clear of the curves.
            Dim Corners As Integer = CInt(.Height / 2)
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(Corners, sn(2), Corners, sn(2))
            .Corners.All = Corners
            .Tag = "Desc"
            .Text = ""
            .AuthTask = Common.EnumPermission.Edit
            AddHandler pnlDescription.ButCLick, AddressOf Description_Click

        End With
    End Sub

    Private Sub DrawNotes()
        If IsNothing(pnlNote) Then pnlNote = New pnl_SimplePanel

        With pnlNote
            .Parent = MyPageBase
            Set_Transparent(pnlNote)
            ' Uses the edit menu height, so DrawGroupButtons must have run first.
            .Height = EditMenuHolder.Height
            .Top = Skin.Background.FramePos_bottom - .Height - sn(10)
            .Width = Skin.Background.FrameSize_Width - sn(40)
            .Left = (Skin.Background.FramePos_left + Skin.Background.FrameSize_Width) / 2 - .Width / 2
            .BorderShow = False
            .ForeColor = Skin.LightBlack
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Arial", sn(13), FontStyle.Regular)
            .BringToFront()
            .Text = SetPnlNoteText()
            .Visible = True
        End With

        'DESCRIPTION NOT DISPLAYED HERE - NOW IN SEPARATE PANEL
        If IsNothing(lblDesc) Then lblDesc = New pnl_SimplePanel

        With lblDesc
            ' Fills the band above the deck inside Deckframe, so Deck must already be sized and
            ' placed.
            .Parent = Deckframe
            .BorderShow = False
            .Style = pnl_SimplePanel.eStyle.Task
            .BorderWidth = sn(0)
            .ColorFillSolid = Color.Transparent
            .Width = Deck.Width
            .Height = Deck.Top - sn(3)
            .Corners.UpperLeft = 0
            .Corners.UpperRight = 0
            .Corners.LowerLeft = 0
            .Corners.LowerRight = 0
            .Top = sn(3)
            .Left = Deck.Left
            .AuxSpacePercent = 50
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0, 0, 0, 0)
            .ForeColor = Color.White
            .Font = eFont.Font("Arial", sn(9), FontStyle.Regular)
            .AuxTextAlign = ContentAlignment.MiddleCenter
            .AuxTextMargin = New Padding(0, 0, 0, 0)
            .AuxForeColor = Skin.MidGray
            .AuxFont = eFont.Font("Arial", sn(8), FontStyle.Regular)
            .BringToFront()
            .Visible = True
        End With
    End Sub

    Private Sub Set_ShowAccessoriesFlag()
        ' Only ever sets the flag to True and never clears it, so an earlier True survives an
        ' empty accessory list.
        Dim c = SysData.UofW.Accessories.GetAll.Count
        If c > 0 Then showAccessories = True
    End Sub

    Private Sub SetDeckposition()
        'Set the deck to the center of the display if we have no Accessories on the deck
        'Doesn't alter the y position
        If Not showAccessories Then
            DeckHolder.Location = New Point(CInt(Skin.Background.FramePos_left + Skin.Background.FrameSize_Width / 2 - DeckHolder.Width / 2), SystemSettings.PageTop + sn(20))
        Else
            ' With accessories, the deck is right-aligned, leaving the left side for the accessory
            ' column. DrawAccSelector sizes that column from DeckHolder.Left.
            DeckHolder.Location = New Point(Skin.Background.FramePos_left + Skin.Background.FrameSize_Width - DeckHolder.Width - sn(10), SystemSettings.PageTop + sn(20))
        End If
    End Sub

    Private Sub ShowAccGroupButtons()
        If showAccessories Then
            DrawAccSelector()
        End If
    End Sub

    Private Sub DisplayObjNumberingOption()
        ' Built only once; later calls keep the first layout even if the frame changed.
        If pnlNumbering Is Nothing Then
            pnlNumbering = New pnl_SimplePanel
            With pnlNumbering
                .Parent = Me
                Set_SimplePanel_New(pnlNumbering)
                .BorderShow = False
                .Height = CInt(sbheight * 0.8)
                .Top = Skin.Background.FramePos_bottom - .Height - sn(10)
                .Width = sn(230)
                .Left = Deckframe.Left + Deckframe.Width - .Width
                .Margin = New Padding(0)
                .Padding = New Padding(0)
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.MiddleLeft
                .Text = "Numbering"
                .Font = eFont.Font("Arial", sn(8), FontStyle.Regular)
                .BackColor = Color.Transparent
                .Enabled = True
                .Visible = True
            End With

            ' The two numbering choices take 50% each of the strip that starts sn(65) in, leaving
            ' that space for the "Numbering" label.
            But_func(7) = New ButtonProperties(50, True, "Rack Pos.", ButtonProperties.eHLStyle.List, Common.EnumPermission.View)
            But_func(8) = New ButtonProperties(50, True, "Vial No.", ButtonProperties.eHLStyle.List, Common.EnumPermission.View)

            FunctionButtons.CreateMenuStrip_new(pnlNumbering, But_func, ButFunc, MeasureType.Percentage, 7, 8, sn(65), 0, pnlNumbering.Width - sn(65), 0, False)

            For CT As Integer = 7 To 8
                AddHandler ButFunc(CT).ButMouseUp, AddressOf ButFunc_Click
                ButFunc(CT).Font = eFont.Font(ButFunc(CT).Font.Name, sn(10), FontStyle.Regular)
                ButFunc(CT).TextMargin = New Padding(1, 2, 1, 1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unlike DrawGroupButtons, this always creates new controls. It needs DeckHolder, Deckframe,
    ''' Deck and EditMenuHolder to be placed already.
    ''' </summary>
    Private Sub DrawAccSelector()

        Dim Remover As Integer = sn(36)

        'INSIDE HOLDER TO HOLD GROUPS
        AccDisplayHolder = New pnl_SimplePanel

        With AccDisplayHolder
            .Parent = MyPageBase
            Skin_1.Set_SimplePanel_New(AccDisplayHolder)
            .Left = Skin.Background.FramePos_left + sn(10)
            .Width = DeckHolder.Left - .Left - sn(10)
            ' Starts one arrow height above the deck's top edge, so the up arrow sits just above
            ' the deck.
            .Top = DeckHolder.Top + Deckframe.Top + Deck.Top - Remover
            .Height = EditMenuHolder.Top - .Top

            .ColorFillSolid = Color.Transparent
            .BringToFront()
            .BorderWidth = 0
            .BorderShow = False
            .Visible = True
        End With

        ScrollAccUpArrow = New but_IndentedRound
        'MOVE LEFT ACCESSORIES DISPLAY
        With ScrollAccUpArrow
            .Parent = AccDisplayHolder
            Skin_1.Set_ArrowButton_New(ScrollAccUpArrow, ButtonDirection.Up)
            .Tag = "Left"
            .Enabled = False
            .Top = sn(0)
            .Width = Remover
            .Height = Remover
            .Left = AccDisplayHolder.Width / 2 - .Width / 2
            .Visible = True
            .AuthTask = Common.EnumPermission.View
            AddHandler .ButCLick, AddressOf ScrollAccUpArrow_Click
        End With


        ScrollAccDwnArrow = New but_IndentedRound
        'MOVE RIGHT ACCESSORIES DISPLAY
        With ScrollAccDwnArrow
            .Parent = AccDisplayHolder
            Skin_1.Set_ArrowButton_New(ScrollAccDwnArrow, ButtonDirection.Down)
            .Enabled = False
            .Tag = "Right"
            .Width = Remover
            .Height = Remover
            .Left = AccDisplayHolder.Width / 2 - .Width / 2
            .Top = Deckframe.Height - .Height
            .Visible = True
            .AuthTask = Common.EnumPermission.View
            AddHandler .ButCLick, AddressOf ScrollAccDwnArrow_Click
        End With

        AccHolder = New pnl_SimplePanel

        With AccHolder
            .Parent = AccDisplayHolder
            Skin_1.Set_SimplePanel_New(AccHolder)
            .Left = Skin.DefaultLinkLineWidth + 1
            .Top = ScrollAccUpArrow.Top + ScrollAccUpArrow.Height + sn(5)
            .Width = AccDisplayHolder.Width - .Left
            .Height = ScrollAccDwnArrow.Top - .Top - sn(5)
            .BringToFront()
            .Visible = True
        End With

        ' The accessory column height is split evenly, e.g. 400 px over 5 visible gives 80 px.
        ' NumbofVisAcc must be above zero or CInt throws.
        AccButHeight = CInt(AccHolder.Height / NumbofVisAcc)

        AccScroller = New pnl_SimplePanel
        'NOW THE SCROLLER **********************************************
        With AccScroller
            .Parent = AccHolder
            Skin_1.Set_SimplePanel_New(AccScroller)
            .Left = 0
            .Top = 0
            .Width = AccHolder.Width
            .AuthTask = Common.EnumPermission.View
            AddHandler .GestureMove, AddressOf ScrollAcc
            Me.Visible = False
        End With
    End Sub

    Private Sub CreateRackList(Optional ByRef racks As List(Of DbRack) = Nothing)
        ' The default is the shared gWFRacks list itself, not a copy, so the placeholders below
        ' are added to the global rack list.
        If IsNothing(racks) Then racks = DeckData.gWFRacks
        ' Adds 23 empty racks (slots 0 to 22) only when the list is empty. A non-empty list is
        ' left as it is, even if it has fewer than 23 entries.
        If IsEmptyList(racks) Then
            For i = 0 To 22
                racks.Add(New DbRack)
            Next
        End If
    End Sub

    Private Sub LoadScannedRacks()
        Try
            Dim scannedRacks As List(Of DbRack) = SysData.UofW.Racks.GetAll.ToList
            If Not IsEmptyList(scannedRacks) Then
                ' Expects at least 23 scanned racks and 23 slots in gWFRacks. A shorter list
                ' throws, the empty Catch swallows it, and slots copied before the throw stay
                ' replaced. A Nothing entry keeps the rack already in that slot.
                For i = 0 To 22
                    If Not IsNothing(scannedRacks(i)) Then DeckData.gWFRacks(i) = scannedRacks(i)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when racks were drawn. Returns False for an empty rack list or any
    ''' exception, with the message shown on the deck only in the empty case.
    ''' </summary>
    Private Function DisplayRacks(Optional newOnly As Boolean = False) As Boolean
        Try
            If Not IsEmptyList(DeckData.gWFRacks) Then
                Deck.Text = ""
                ' Only slots 0 to 15 are installed on the deck, although the rack lists hold 23
                ' slots.
                For i = 0 To 15
                    Install_Rack(i, DeckData.gWFRacks)
                Next
                ' Drawing the racks cancels any edit mode that was in progress.
                EditMode = enumEditMode.None
                Dim grp As wfDeckGroups = EditWorkFlow.DeckGroups
                DeckDisplay.SetTubes_ByGroup(GraphicTopViewObj, grp, -1, Nothing)
                Deck.Update()
                Return True
            Else
                Dim notracks As String = "No racks have been configured For this workflow" + Environment.NewLine +
                "Press 'Configure Racks' to setup the racks required for his workflow" + Environment.NewLine +
                  "or" + Environment.NewLine +
                     "Press 'Scan Racks' to scan the racks currently on the deck"
                Deck.Text = notracks
                Return False
            End If
        Catch : Return False
        End Try
    End Function

End Class
