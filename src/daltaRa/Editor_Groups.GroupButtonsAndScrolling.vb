Imports daltaRa.Common.Enums_E
Imports daltaRa.Common.Enums_L
Imports daltaRa.Common.Msg
Imports daltaRa.Database
Imports daltaRa.Accessories
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.Validator
Imports daltaRa.Common.Enums_C
Imports daltaRa.Common
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Common.Interfaces_VB
Imports daltaRa.Common.Events_C
Imports daltaRa.Common.Events_VB
Imports daltaRa.Sampler

Partial Public Class Editor_Groups
    Inherits System.Windows.Forms.Form
    Implements iDS
    Implements iFormDisplay_New

    Private m_CompatibleRacksExist As Boolean
#Region "      Create Groups Page"
    ''' <summary>
    ''' The page header (HeaderPanel) by the name the dialogs opened from this page hide it under.
    ''' </summary>
    Private ReadOnly Property Header_new As pnl_SimplePanel
        Get
            Return HeaderPanel
        End Get
    End Property

    ' groups panel

    Private LastGroupIndex As Integer
    Private LastAccIndex As Integer
    Private LeftGroup As Integer
    Private TopGroup As Integer

    ' Accessory button

    Private Sub CreateGroupButton(ByVal index As Integer, Optional ByVal isHighLighted As Boolean = False, Optional startRackPos As Integer = -1)
        Try
            ' Empty deck group slots get no button.
            If IsNothing(EditWorkFlow.DeckGroups(index)) = True Then
                Exit Sub
            End If
            ' Grows the array to exactly index and keeps the existing buttons. RackGroupBut must
            ' already be dimensioned for UBound to work; otherwise the error is only logged.
            If index > UBound(RackGroupBut) Then
                ReDim Preserve RackGroupBut(0 To index)
            End If

            ' An existing button at this index is reused rather than replaced.
            If IsNothing(RackGroupBut(index)) = True Then
                RackGroupBut(index) = New but_ListButton
                RackGroupBut(index).Index(0) = Nothing   ' menu index
            End If

            ' Positions above 15 become accessory buttons. Positions of 15 and below, including
            ' the default -1, become rack buttons.
            If startRackPos > 15 Then
                AddAccButton(index, isHighLighted, startRackPos)
            Else
                AddRackButton(index, isHighLighted, startRackPos)
            End If

        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub AddRackButton(ByVal index As Integer, Optional ByVal isHighLighted As Boolean = False, Optional startRack As Integer = -1)
        Try
            Dim but As but_ListButton = RackGroupBut(index)

            but.Parent = GroupScroller

            If EditMode = enumEditMode.EditNew Then
                Skin_1.Set_GroupSelButton_New(RackGroupBut(index), GetGroupColor(index), ButtonDirection.Up)

                'show group number, pos is rack position not real group number at this stage
                but.AuxText = String.Format("Group {0}", index)

                ' In EditNew mode the group data is written at SelectedGroup, not at index, so
                ' SelectedGroup must be set before this call.
                EditWorkFlow.DeckGroups(SelectedGroup).GroupObjType = compatibleObjectType
                EditWorkFlow.DeckGroups(SelectedGroup).StartRack = startRack           ' SelectedGroup =  rack position
                EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack = startRack      ' SelectedGroup = rack position
            Else
                Skin_1.Set_GroupSelButton_New(RackGroupBut(index), GetGroupColor(index), ButtonDirection.Up)
                but.AuxText = EditWorkFlow.DeckGroups(index).StrGroupIndex ' show real group number.
            End If

            ' Left is not set here; RedrawGroupsButs places the button.
            but.Width = GroupButWidth
            but.Top = 0
            but.Height = GroupScroller.Height
            but.Text = EditWorkFlow.DeckGroups(index).Name

            ' The comparison with String.Empty is true for any non-empty name, so only named
            ' groups get a fitted font.
            If but.Text > String.Empty Then
                Dim Size As Integer = SysTools.FontSize_ToFit_Auto(RackGroupBut(index), but.Text, SysTools.sn(8), SysTools.sn(11))
                RackGroupBut(index).Font = eFont.Font(RackGroupBut(index).Font.Name, Size, RackGroupBut(index).Font.Style)
            End If

            but.Index(1) = GroupType.Rack
            ' Passing False skips RackInterferenceCheck, so building rack buttons raises no
            ' interference dialog. Accessory buttons keep the default and do run the check.
            UpdateGroup(index, False) ' set no rack 'auxtext2
            but.Tag = index
            but.BringToFront()

            SetGroupArrows()

            but.AuthDisabled = True
            but.AuthShowWarn = False
            but.AuthTask = EnumPermission.EditDeckGroupPerm
            AddHandler but.ButCLick, AddressOf Me.butSelectGroup_Click
            AddHandler but.GestureMove, AddressOf Me.ScrollGroups
            AddHandler but.GestureStop, AddressOf Me.ScrollGroupsReleased

            ' This clears only the local reference; the button stays in RackGroupBut.
            but = Nothing

            ' Highlighting runs last, after the button's parent and size are set.
            HighLightGroupBut(index, isHighLighted)
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub AddAccButton(ByVal index As Integer, Optional ByVal isHighLighted As Boolean = False, Optional startRack As Integer = -1)
        Try
            RackGroupBut(index).Parent = AccScroller
            Skin_1.Set_AccSelButton_New(RackGroupBut(index), GetGroupColor(index), ButtonDirection.Right)

            If EditMode = enumEditMode.EditNew Then
                ManageNewDeckGroup(index, startRack)
            Else
                ManageExistingDeckGroup(index)
            End If

            RackGroupBut(index).Index(1) = GroupType.Accessory
            UpdateGroup(index)
            Dim Size As Integer = SysTools.FontSize_ToFit_Auto(RackGroupBut(index), RackGroupBut(index).Aux2Text, SysTools.sn(9), SysTools.sn(9))
            RackGroupBut(index).Aux2Font = eFont.Font(RackGroupBut(index).Font.Name, Size, RackGroupBut(index).Font.Style)

            RackGroupBut(index).Tag = index
            ' Top is not set here; RedrawGroupsButs stacks the button.
            RackGroupBut(index).Width = AccScroller.Width
            RackGroupBut(index).Height = AccButHeight
            RackGroupBut(index).BringToFront()   ' shows it in parent order

            RackGroupBut(index).Enabled = True

            SetAccArrows()

            RackGroupBut(index).AuthDisabled = True
            RackGroupBut(index).AuthShowWarn = False
            RackGroupBut(index).AuthTask = EnumPermission.EditDeckGroupPerm

            AddHandler RackGroupBut(index).ButCLick, AddressOf Me.butSelectGroup_Click
            AddHandler RackGroupBut(index).GestureMove, AddressOf Me.ScrollAcc
            AddHandler RackGroupBut(index).GestureStop, AddressOf Me.ScrollAccReleased

            HighLightGroupBut(index, isHighLighted)
            ' Adding any accessory button makes the accessory area visible.
            AccHolder.Visible = True
            AccScroller.Visible = True

        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    'Manage New Deck Group
    Private Sub ManageNewDeckGroup(ByVal index As Integer, startRack As Integer)

        Dim FntSize As Integer = 0

        ' show group number, pos is rack position not real group number at this stage
        RackGroupBut(index).AuxText = String.Format("Group {0}", index)

        EditWorkFlow.DeckGroups(SelectedGroup).StartRack = startRack   ' SelectedGroup =  rack position
        EditWorkFlow.DeckGroups(SelectedGroup).GroupStartRack = startRack ' SelectedGroup = rack position
        EditWorkFlow.DeckGroups(SelectedGroup).GroupObjType = compatibleObjectType

        ManageDeckGroupFontAndSize(index)
    End Sub

    'Manage Existing Deck Group
    Private Sub ManageExistingDeckGroup(ByVal index As Integer)
        RackGroupBut(index).Text = EditWorkFlow.DeckGroups(index).Name
        RackGroupBut(index).AuxText = EditWorkFlow.DeckGroups(index).StrGroupIndex
        'add font check to expand font if text overlaps small buttons
        ManageDeckGroupFontAndSize(index)
    End Sub

    Private Sub ManageDeckGroupFontAndSize(ByVal index As Integer)
        Dim FntSize As Integer = 0
        If RackGroupBut(index).Text.Length = 0 Then
            ' Pages 1920 pixels wide or more get sn(11), and narrower pages get sn(10). The same
            ' size is passed as both limits.
            FntSize = CInt(IIf(SystemSettings.frmPageWidth > 1919, SysTools.sn(11), SysTools.sn(10)))
        Else
            'find string size to fit into
            Dim iDefaultSize As Integer = CInt(IIf(SystemSettings.frmPageWidth > 1919, SysTools.sn(11), SysTools.sn(10)))
            FntSize = SysTools.FontSize_ToFit_Auto(RackGroupBut(index), RackGroupBut(index).Text, iDefaultSize, iDefaultSize)
        End If
        RackGroupBut(index).Font = eFont.Font(RackGroupBut(index).Font.Name, FntSize, RackGroupBut(index).Font.Style)

        If RackGroupBut(index).AuxText.Length = 0 Then
            FntSize = SysTools.sn(8)
        Else
            'find string size to fit into
            FntSize = SysTools.FontSize_ToFit_Auto(RackGroupBut(index), RackGroupBut(index).AuxText, SysTools.sn(8), SysTools.sn(8))
        End If
        RackGroupBut(index).AuxFont = eFont.Font(RackGroupBut(index).Font.Name, FntSize, RackGroupBut(index).Font.Style)


        If RackGroupBut(index).Aux2Text.Length = 0 Then
            FntSize = SysTools.sn(8)
        Else
            'find string size to fit into
            FntSize = SysTools.FontSize_ToFit_Auto(RackGroupBut(index), RackGroupBut(index).Aux2Text, SysTools.sn(8), SysTools.sn(8))
        End If
        RackGroupBut(index).Aux2Font = eFont.Font(RackGroupBut(index).Font.Name, FntSize, RackGroupBut(index).Font.Style)
    End Sub
    ' highlight selected button, unselect previous
    Private Sub HighLightGroupBut(ByVal index As Integer, ByVal Status_ON As Boolean)
        Try
            ' Only turning the highlight on scrolls the button into view.
            If Status_ON Then
                ' if off the screen bring into view
                BringButIntoView(index)

                Skin_1.HLGroupSelButton_New(RackGroupBut(index), True)
            Else
                Skin_1.HLGroupSelButton_New(RackGroupBut(index), False)
            End If
        Catch

        End Try
    End Sub

    Private Sub ScrollAcc(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
        Try
            ' Gesture scrolling works only while no group is selected.
            If SelectedGroup < 1 Then
                Dim newTop As Integer
                If AccScroller.Height > AccHolder.Height Then  ' need to scroll 

                    If (AccScroller.Top + YVal) > 0 Then
                        newTop = 0
                    Else
                        ' Clamps Top between -(scroller height - holder height) and 0. Example:
                        ' scroller 600, holder 400, Top -150, YVal -100. Since 250 + 400 is not
                        ' below 600, Top becomes -200.
                        If Math.Abs(AccScroller.Top + YVal) + AccHolder.Height < AccScroller.Height Then
                            newTop = AccScroller.Top + YVal
                        Else
                            newTop = -1 * (AccScroller.Height - AccHolder.Height)
                        End If
                    End If
                    If Not newTop = AccScroller.Top Then
                        AccScroller.Top = newTop
                        AccScroller.Update()
                    End If
                End If

                SetAccArrows()
            End If
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub ScrollAccReleased(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If SelectedGroup < 1 Then
            AccScrollreleased()
            SetAccArrows()
        End If
    End Sub

    ' update the group with the number of objects on it + any aux text
    Private Sub UpdateGroup(ByVal Index As Integer, Optional ByVal checkRackInterference As Boolean = True)

        If GroupIsAccessory(Index) Then
            Dim params(1) As Object
            params(0) = EditWorkFlow.DeckGroups(Index)
            params(1) = False

            ' The description is requested with the ClassID of the rack at the group's StartRack,
            ' so StartRack must be a valid index into gWFRacks.
            Dim strGroupText As String = CStr(AccessoryBase.AccCommand(params, "DG_Description", gWFRacks(EditWorkFlow.DeckGroups(Index).StartRack).RackClass.ClassID))
            RackGroupBut(Index).Aux2Text = strGroupText
        Else
            ' The shown count is one more than MaxObjects returns, so 23 displays as "24
            ' selected".
            Dim NumberOfObjects As Integer = Editor.MaxObjects(EditWorkFlow.DeckGroups(Index), gWFRacks) + 1

            If EditWorkFlow.DeckGroups(Index).ObjCapped = EnumCapped.enCapped Then
                RackGroupBut(Index).Aux2Text = String.Format("{0} Capped", NumberOfObjects)
            Else
                RackGroupBut(Index).Aux2Text = String.Format("{0} selected ", NumberOfObjects)
            End If
        End If

        If checkRackInterference = True Then
            RackInterferenceCheck()
        End If

    End Sub

    Public Function RackInterferenceCheck() As Boolean
        Dim lstResult As List(Of String) = Deck_Scan.RackInterferenceCheck()
        Dim errorMsg As String = ""
        ' Each reported problem is followed by a blank line. An empty list leaves errorMsg empty,
        ' and the function returns False.
        For Each item As String In lstResult
            errorMsg &= item & vbNewLine & vbNewLine
        Next
        If errorMsg.Length > 0 Then ' display error message

            Dim newErrorMessage As String = "Rack Interference Error" & vbNewLine & vbNewLine & _
                                            errorMsg & _
                                            "NOTE* To move a rack delete all deck groups on the rack first"

            ' The dialog appears only when this text differs from the last one shown. An identical
            ' repeat clears the stored text instead, so the same interference is shown on every
            ' second check rather than on every check.
            If Deck_Scan.lastRackIntereferenceErrorMessage <> newErrorMessage Then
                FrmDialog.DisplayMessage(newErrorMessage, "OK")
                FrmDialog.ShowDialog(Me)
                Deck_Scan.lastRackIntereferenceErrorMessage = newErrorMessage
            Else
                Deck_Scan.lastRackIntereferenceErrorMessage = ""
            End If
            ' True is returned whenever any interference is found, even when the dialog was
            ' skipped this time.
            Return True
        End If

        Return False
    End Function

    Private Function GroupIsAccessory(ByVal index As Integer) As Boolean
        'check group is an accessory group
        If IsNothing(RackGroupBut(index)) = False Then
            ' Index(1) holds the GroupType set by AddAccButton or AddRackButton, so the literal 2
            ' must stay equal to GroupType.Accessory. A missing button falls through and returns
            ' the default False.
            Return CInt(RackGroupBut(index).Index(1)) = 2
        End If
    End Function

    Private Function GroupIsRack(ByVal index As Integer) As Boolean
        'Check group is a rack group
        If IsNothing(RackGroupBut(index)) = False Then
            ' The literal 1 must stay equal to GroupType.Rack. A missing button returns False.
            Return CInt(RackGroupBut(index).Index(1)) = 1
        End If
    End Function

    ' move buttons to the left when when button deleted
    Private Sub RedrawGroupsButs(ByVal WhichButs As GroupType, Optional ByVal groupIndex As Integer = -1)
        Try
            Dim i As Integer
            Dim StartIndex As Integer
            Dim EndIndex As Integer
            ' These are reset so the first matching button goes to position 0.
            LastGroupIndex = -1  ' last one created 
            LastAccIndex = -1 ' last one created     
            If groupIndex = -1 Then
                StartIndex = 1
                EndIndex = EditWorkFlow.DeckGroups.Count - 1
            Else
                StartIndex = groupIndex
                EndIndex = groupIndex
            End If

            ' Accessory buttons stack top to bottom and rack buttons run left to right, in index
            ' order, skipping empty slots. Slot 0 is never laid out. Each scroller is sized to end
            ' at the last button placed. If there is no button of a type, that scroller keeps its
            ' old size.
            For i = 1 To EditWorkFlow.DeckGroups.Count - 1
                If IsNothing(EditWorkFlow.DeckGroups(i)) Then Continue For
                If WhichButs = GroupType.All Or WhichButs = GroupType.Accessory Then ' accessory only
                    If GroupIsAccessory(i) Then
                        If LastAccIndex = -1 Then       ' then this is the first
                            RackGroupBut(i).Top = 0
                        Else
                            RackGroupBut(i).Top = RackGroupBut(LastAccIndex).Top + RackGroupBut(LastAccIndex).Height
                        End If
                        LastAccIndex = i
                        AccScroller.Height = RackGroupBut(LastAccIndex).Top + RackGroupBut(LastAccIndex).Height
                    End If
                End If
                If WhichButs = GroupType.All Or WhichButs = GroupType.Rack Then ' groups only
                    If GroupIsRack(i) = True Then
                        If LastGroupIndex = -1 Then     ' then this is the first
                            RackGroupBut(i).Left = 0
                        Else
                            RackGroupBut(i).Left = RackGroupBut(LastGroupIndex).Left + RackGroupBut(LastGroupIndex).Width
                        End If
                        LastGroupIndex = i      ' last one created

                        GroupScroller.Width = RackGroupBut(LastGroupIndex).Left + RackGroupBut(LastGroupIndex).Width
                    End If
                End If
            Next

        Catch ex As Exception
            WriteDebugError(ex)
        End Try

    End Sub

    'finds a group button and brings it into view, if required
    Private Sub BringGroupButIntoView(ByVal index As Integer)
        Dim Newposition As Integer = GroupScroller.Left

        ' When the button starts left of the visible area, its left edge is aligned with the
        ' holder's left.
        If System.Math.Abs(GroupScroller.Left) > RackGroupBut(index).Left Then
            Newposition = -1 * RackGroupBut(index).Left
        Else
            ' A button whose left edge lies within sn(5) of the visible right edge counts as out
            ' of view.
            If RackGroupBut(index).Left < Math.Abs(GroupScroller.Left) + GroupHolder.Width - SysTools.sn(5) Then
                'no need to shift
            Else
                ' Aligns the button's right edge with the holder's right. Example: holder 800,
                ' button at 1000 with width 200, so Left becomes -400.
                Newposition = -1 * (RackGroupBut(index).Left + (RackGroupBut(index).Width) - GroupHolder.Width)
            End If
        End If

        If Not Newposition = GroupScroller.Left Then
            GroupScroller.Left = Newposition
            GroupScroller.Update()
            ' After moving, the scroller snaps so that a whole button sits at the left edge.
            GroupScrollreleased()
        End If

    End Sub

    Private Sub BringAccButIntoView(ByVal index As Integer)
        ' Does nothing while accessories are hidden.
        If showAccessories Then
            Dim Newposition As Integer = AccScroller.Top

            If System.Math.Abs(AccScroller.Top) > RackGroupBut(index).Top Then
                Newposition = -1 * RackGroupBut(index).Top
            Else
                If RackGroupBut(index).Top < Math.Abs(AccScroller.Top) + AccHolder.Height - SysTools.sn(5) Then
                    'no need to shift
                Else
                    Newposition = -1 * (RackGroupBut(index).Top + (RackGroupBut(index).Height) - AccHolder.Height)
                End If
            End If

            If Not Newposition = AccScroller.Top Then
                AccScroller.Top = Newposition
                AccScroller.Update()
                AccScrollreleased()
            End If
        End If
    End Sub

    Private Sub ScrollGroups(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)
        Try
            If SelectedGroup < 1 Then
                Dim newLeft As Integer
                If GroupScroller.Width > GroupHolder.Width Then  ' need to scroll

                    ' make sure left end of scroller is never past the left end of viewable part
                    ' and right end is never past the right end of visible part
                    If (GroupScroller.Left + XVal) > 0 Then
                        newLeft = 0
                    Else
                        ' Clamps Left the same way. Example: scroller 1000, holder 800, Left -100,
                        ' XVal -150. Since 250 + 800 is not below 1000, Left becomes -200.
                        If Math.Abs(GroupScroller.Left + XVal) + GroupHolder.Width < GroupScroller.Width Then
                            newLeft = GroupScroller.Left + XVal
                        Else
                            newLeft = -1 * (GroupScroller.Width - GroupHolder.Width)
                        End If
                    End If
                    If Not newLeft = GroupScroller.Left Then
                        GroupScroller.Left = newLeft
                        GroupScroller.Update()
                    End If

                End If
                SetGroupArrows()

            End If
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub ScrollGroupsReleased(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If SelectedGroup < 1 Then
            GroupScrollreleased()
            SetGroupArrows()

        End If
    End Sub

    ' Called when gesture scroll is released
    Private Sub GroupScrollreleased()
        If SelectedGroup < 1 Then
            'get leftmost deck group that is visible
            For i As Integer = 1 To EditWorkFlow.DeckGroups.Count - 1
                If (GroupIsRack(i) = True) Then
                    ' The first rack button whose centre lies right of the visible left edge
                    ' becomes LeftGroup, and the scroller snaps to its left edge. Example: with
                    ' Left -250, a button at 200 with width 100 has its centre at 250, which is
                    ' not past 250, so the next button is tried.
                    If (RackGroupBut(i).Left + (RackGroupBut(i).Width / 2) > (-1 * GroupScroller.Left)) Then
                        SysTools.DoGestureStop_H(GroupScroller, RackGroupBut(i).Left) ' manually do gesture release end 
                        LeftGroup = i  ' global
                        GroupScroller.Update()
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub AccScrollreleased()
        If SelectedGroup < 1 Then
            ' Unlike the rack loop, this one runs from 0 and is bounded by NumberofAccButs, not by
            ' the deck group count.
            For i As Integer = 0 To NumberofAccButs - 1
                If GroupIsAccessory(i) = True Then
                    If RackGroupBut(i).Top + (RackGroupBut(i).Height / 2) > (-1 * AccScroller.Top) Then
                        SysTools.DoGestureStop_V(AccScroller, RackGroupBut(i).Top) ' manually do gesture release end 
                        TopGroup = i  ' global
                        AccScroller.Update()
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub ScrollLeftArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim newLeft As Integer = GroupScroller.Left

            If GroupScroller.Width > GroupHolder.Width Then  ' need to scroll

                ' make sure left end of scroller is never past the left end of viewable part
                ' and right end is never past the right end of visible part
                If (GroupScroller.Left + GroupButWidth) > 0 Then
                    newLeft = 0
                Else
                    newLeft = GroupScroller.Left + GroupButWidth
                End If
                If Not newLeft = GroupScroller.Left Then
                    GroupScroller.Left = newLeft
                    GroupScroller.Update()
                End If

                GroupScrollreleased()
                SetGroupArrows()
            End If

        Catch ex As Exception
            WriteDebugError(ex)
        End Try

    End Sub
    Private Sub ScrollRightArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim newLeft As Integer = GroupScroller.Left
            If GroupScroller.Width > GroupHolder.Width Then  ' need to scroll

                ' make sure left end of scroller is never past the left end of viewable part
                ' and right end is never past the right end of visible part
                If Math.Abs(GroupScroller.Left) + GroupHolder.Width + GroupButWidth < GroupScroller.Width + SysTools.sn(5) Then
                    newLeft = GroupScroller.Left - (GroupButWidth)
                End If
                If Not newLeft = GroupScroller.Left Then
                    GroupScroller.Left = newLeft
                    GroupScroller.Update()
                End If

                GroupScrollreleased()
                SetGroupArrows()
            End If
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub ScrollAccDwnArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim newpos As Integer = GroupScroller.Left

            If AccScroller.Height > AccHolder.Height Then  ' need to scroll

                ' make sure left end of scroller is never past the left end of viewable part
                ' and right end is never past the right end of visible part
                If (AccScroller.Top + AccButHeight) > 0 Then
                    newpos = 0
                Else
                    newpos = AccScroller.Top + AccButHeight
                End If
                If newpos <> AccScroller.Top Then
                    AccScroller.Top = newpos
                    AccScroller.Update()
                End If

                AccScrollreleased()
            End If
            SetAccArrows()
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub ScrollAccUpArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim newpos As Integer = AccScroller.Top

            If AccScroller.Height > AccHolder.Height Then  ' need to scroll

                ' make sure left end of scroller is never past the left end of viewable part
                ' and right end is never past the bottom end of visible part

                If Math.Abs(AccScroller.Top) + AccHolder.Height + AccButHeight < AccScroller.Height + SysTools.sn(5) Then
                    newpos = AccScroller.Top - AccButHeight
                End If
                If Not newpos = AccScroller.Top Then
                    AccScroller.Top = newpos
                    AccScroller.Update()
                End If

                AccScrollreleased()
            End If

            SetAccArrows()
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub SetGroupArrows()
        ' set scroll arrows to visible or not
        If GroupScroller.Width < GroupHolder.Width Then    ' no need to scroll
            ScrollLeftArrow.Visible = False
            ScrollRightArrow.Visible = False
        Else ' need to scroll so just disable arrow
            ScrollLeftArrow.Visible = True
            ScrollRightArrow.Visible = True
            ' While a group is selected, both arrows are shown but disabled, matching the gesture
            ' handlers that ignore input then.
            If SelectedGroup > 0 Then    'in edit mode so disable both arrows
                ScrollLeftArrow.Enabled = False
                ScrollRightArrow.Enabled = False
            Else    ' in create mode , display as is
                ' check if right arrow needs to be disabled
                If Math.Abs(GroupScroller.Left) + GroupHolder.Width < GroupScroller.Width - SysTools.sn(5) Then
                    ScrollRightArrow.Enabled = True
                Else
                    ScrollRightArrow.Enabled = False
                End If
                If GroupScroller.Left < 0 Then
                    ScrollLeftArrow.Enabled = True
                Else
                    ScrollLeftArrow.Enabled = False
                End If
            End If
        End If
    End Sub


    Private Sub SetAccArrows()
        ' set scroll arrows to visible or not
        If showAccessories Then
            If AccScroller.Height < AccHolder.Height Then    ' no need to scroll
                ScrollAccUpArrow.Visible = False
                ScrollAccDwnArrow.Visible = False
            Else ' need to scroll so just disable arrow
                ScrollAccUpArrow.Visible = True
                ScrollAccDwnArrow.Visible = True
                If SelectedGroup > 0 Then    'in edit mode so disable both arrows
                    ScrollAccUpArrow.Enabled = False
                    ScrollAccDwnArrow.Enabled = False
                Else    ' in create mode , display as is
                    ' check if right arrow needs to be disabled
                    If Math.Abs(AccScroller.Top) + AccHolder.Height < AccScroller.Height - SysTools.sn(5) Then
                        ScrollAccUpArrow.Enabled = True
                    Else
                        ScrollAccUpArrow.Enabled = False
                    End If
                    If AccScroller.Top < 0 Then
                        ScrollAccDwnArrow.Enabled = True
                    Else
                        ScrollAccDwnArrow.Enabled = False
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub SetTubeNumbering(ByVal NumberStyle As Obj_Numbering)
        ' The previous style is saved before switching. ObjPos lights ButFunc(7), ObjNo lights
        ' ButFunc(8), and ObjSelect lights neither. Any other value changes nothing.
        Select Case NumberStyle
            Case Obj_Numbering.ObjNo
                PrevObjNumbering = ObjNumbering
                ObjNumbering = NumberStyle
                ButFunc(7).HLState = False
                ButFunc(8).HLState = True
            Case Obj_Numbering.ObjPos
                PrevObjNumbering = ObjNumbering
                ObjNumbering = NumberStyle
                ButFunc(8).HLState = False
                ButFunc(7).HLState = True   'numbering by OSN
            Case Obj_Numbering.ObjSelect
                PrevObjNumbering = ObjNumbering
                ObjNumbering = NumberStyle
                ButFunc(8).HLState = False
                ButFunc(7).HLState = False
        End Select
    End Sub

    Public Sub ButManual_Click(ByVal sender As Object, ByVal e As EventArgs)
        DisplayManualConfig()
    End Sub

    Private Sub DisplayManualConfig()
        PrevSelectedGroup = SelectedGroup
        ' This must run before Loadform so the dialog sees which object types occupy each
        ' position.
        Editor.SetRacksUsed(EditWorkFlow, gWFRacks)      ' record which object types at each position, so manual rack config knows
        Deck_Configure.Loadform(Me)
        ' The header is hidden only while the modal dialog is open.
        Header_new.Hide()
        Deck_Configure.ShowDialog(Me)   ' show manual rack config overlay
        Header_new.Show()

        ' Only the "CHANGED" result redraws. Deck stays hidden until DisplayInstalledracks shows
        ' it again.
        If dialogMessage = "CHANGED" Then  ' if racks changed update display 
            Deck.Visible = False
            DisplayInstalledracks(-1, True)
            m_CompatibleRacksExist = CheckForCompatibleRacks()
            SetPnlNoteText()
        End If

        ' PrevSelectedGroup was taken before the dialog opened, so a group selected then is
        ' selected again afterwards.
        If PrevSelectedGroup > 0 Then SelectGroup(PrevSelectedGroup)

    End Sub

    Private Sub DisplayInstalledracks(ByVal prevSelectedgroup As Integer, Optional newOnly As Boolean = False)
        ' Racks are installed first because the compatibility check, the buttons and the note text
        ' below all depend on them.
        InstallWFRacks(False, newOnly)      ' config group num based on position
        m_CompatibleRacksExist = CheckForCompatibleRacks()
        UpdateButtons()
        EnablePage(True) 'enable/disable buttons
        pnlNote.Text = SetPnlNoteText()
        DeckDisplay.SetRackClusters(gWFRacks)

        ' Deck is shown last, so it appears only after the buttons and rack clusters are updated.
        Deck.Visible = True
    End Sub
#End Region

End Class
