Imports System.Drawing
Imports System.Windows.Forms
Imports daltaRa.Common.AppGlobals

''' <summary>
''' Side panel of rack filters stacked from the top, with one "Clear All Filters" button pinned to
''' the bottom. It keeps one fail counter per rack class that active filters add their masks to.
''' </summary>
Public Class DeckFilterPanel
    Inherits pnl_SimplePanel

    ''' <summary>
    ''' The vertical scaling is the same ratio against the full HD height (1080).
    ''' </summary>
    Friend horizontalScaling As Single ' the ratio of the screen width in use relative to the full HD width (1920)
    Friend verticalScaling As Single
    Private leftEdge, rightEdge, topEdge, bottomEdge As Integer
    ''' <summary>
    ''' Row height used by pushControl and shiftControl. Control heights are divided by it to count
    ''' the rows they take.
    ''' </summary>
    Private controlSpacing As Single
    Private pushCount As Integer = 0
    Private shiftCount As Integer = 0

    Friend list_DeckFilters As New List(Of DeckFilter)
    Friend list_DropDownDisables As New List(Of DeckFilter.DropDownDisable)
    ''' <summary>
    ''' One counter per entry in gRackClasses, resized in the constructor. AddMask and SubtractMask
    ''' index it by rack class.
    ''' </summary>
    Protected Friend FiltersFailCount(0) As Integer

    Public str_FilterData As New List(Of List(Of List(Of String)))
    Public sng_FilterData As New List(Of List(Of List(Of Single)))
    Public dbl_FilterData As New List(Of List(Of List(Of Double)))
    Public int_FilterData As New List(Of List(Of List(Of Integer)))
    Public favouritesIndex As Integer = -1

    Sub New(ByVal pnl_posLeft As Integer, ByVal pnl_posTop As Integer, ByVal pnl_width As Integer, ByVal pnl_height As Integer)
        MyBase.New()

        horizontalScaling = DISPLAY.frmPageWidth / 1920
        verticalScaling = DISPLAY.frmPageHeight / 1080
        leftEdge = Math.Ceiling(10 * horizontalScaling)
        rightEdge = Math.Ceiling(10 * horizontalScaling)
        topEdge = Math.Ceiling(100 * verticalScaling)
        bottomEdge = Math.Ceiling(30 * verticalScaling)
        controlSpacing = Editor_Settings.butHeight + Editor_Settings.spacer
        If controlSpacing < sn(1) Then controlSpacing = sn(1)

        Dim filterCount As Integer = gRackClasses.Count
        If filterCount < 1 Then filterCount = 1
        ReDim FiltersFailCount(filterCount - 1)

        For N = 0 To filterCount - 1
            FiltersFailCount(N) = 0
        Next

        Set_SimplePanel_New(Me)

        Visible = False
        Me.Left = pnl_posLeft
        Me.Top = pnl_posTop
        Me.Width = pnl_width
        Me.Height = pnl_height
        Me.Corners.All = Skin.Panels.PanelCornerRadius
        BorderWidth = sn(1)
        ColorFillSolid = Skin.Panels.PanelColor

        Dim Lbl_title As New Label
        With Lbl_title
            .Text = "Search Racks"
            .TextAlign = ContentAlignment.MiddleCenter
            .Height = 70 * horizontalScaling
            .Left = (15 * horizontalScaling) + sn(6)
            .Top = 15 * verticalScaling
            .Width = Me.Width - 2 * .Left
            .BackColor = Color.Transparent
            .ForeColor = Skin.LightestWhite
            .Font = eFont.Font("Arial Narrow", sn(15), FontStyle.Bold)
        End With

        Me.Controls.Add(Lbl_title)

        Dim favouritesFilter As DeckFilter
        Dim assayFilter As DeckFilter
        Dim volumeFilter As DeckFilter
        Dim accessoriesFilter As DeckFilter
        Dim resetButton As but_SimpleButton

        If filterCount > 0 Then
            ' Each rack class starts with a single 0 entry for the favourites filter.
            int_FilterData.Add(New List(Of List(Of Integer)))

            For N = 0 To gRackClasses.Count - 1
                int_FilterData(int_FilterData.Count - 1).Add(New List(Of Integer))
                int_FilterData(int_FilterData.Count - 1).Last.Add(0)
            Next
        End If

        ' The data index passed is this set's position in int_FilterData. The filters are built
        ' and added in a fixed order, and favouritesIndex records where favourites ended up in
        ' list_DeckFilters.
        favouritesFilter = New DeckFilter("Favourites", filterCount, int_FilterData(int_FilterData.Count - 1), int_FilterData.Count - 1, DeckFilter.FilterType.IsAThing, False, True, True)
        favouritesFilter.btn_EventGen.Text = "Reset"
        ' The text is changed after the filter is built, so the resize handler is run by hand to
        ' fit the button to it.
        favouritesFilter.FilterButton_Resize(favouritesFilter.btn_EventGen, New EventArgs())
        AddHandler favouritesFilter.btn_EventGen.MouseClick, AddressOf Deck_Configure.ClickedResetFavourites
        list_DeckFilters.Add(favouritesFilter)
        list_DropDownDisables.Add(New DeckFilter.DropDownDisable(favouritesFilter))
        favouritesIndex = list_DeckFilters.Count - 1

        pushControl(favouritesFilter)

        If filterCount > 0 Then
            str_FilterData.Add(New List(Of List(Of String)))

            For N = 0 To gRackClasses.Count - 1
                str_FilterData(str_FilterData.Count - 1).Add(New List(Of String))
                str_FilterData(str_FilterData.Count - 1).Last.Add(gRackClasses(N).Name)
            Next
        End If

        assayFilter = New DeckFilter("Name", filterCount, str_FilterData(str_FilterData.Count - 1), str_FilterData.Count - 1, DeckFilter.FilterType.TextSearch, True, False, False)
        list_DeckFilters.Add(assayFilter)
        list_DropDownDisables.Add(New DeckFilter.DropDownDisable(assayFilter))

        pushControl(assayFilter)

        If filterCount > 0 Then
            sng_FilterData.Add(New List(Of List(Of Single)))

            For N = 0 To gRackClasses.Count - 1
                sng_FilterData(sng_FilterData.Count - 1).Add(New List(Of Single))
                ' Rack classes with no compatible volumes still get an empty list, so entry N
                ' stays aligned with rack class N.
                If Not IsNothing(gRackClasses(N).CompatibleTubeVolumes()) Then
                    For Each tubeVolume In gRackClasses(N).CompatibleTubeVolumes()
                        sng_FilterData(sng_FilterData.Count - 1)(N).Add(tubeVolume)
                    Next
                End If
            Next
        End If

        volumeFilter = New DeckFilter("Racks By Vial Volume", filterCount, sng_FilterData(sng_FilterData.Count - 1), sng_FilterData.Count - 1, DeckFilter.FilterType.MatchesValue, True, False, False)
        list_DeckFilters.Add(volumeFilter)
        list_DropDownDisables.Add(New DeckFilter.DropDownDisable(volumeFilter))

        pushControl(volumeFilter)

        If filterCount > 0 Then
            str_FilterData.Add(New List(Of List(Of String)))
            For N = 0 To gRackClasses.Count - 1
                ' Rack classes with no Type get an empty list, so entry N stays aligned with
                ' rack class N. Empty pieces are dropped, so "A,,B" gives {"A", "B"}.
                If Not IsNothing(gRackClasses(N).Type) Then str_FilterData(str_FilterData.Count - 1).Add(gRackClasses(N).Type.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()) Else str_FilterData(str_FilterData.Count - 1).Add(New List(Of String))
            Next
        End If

        accessoriesFilter = New DeckFilter("Accessories Racks", filterCount, str_FilterData(str_FilterData.Count - 1), str_FilterData.Count - 1, DeckFilter.FilterType.DropDown, True, False, False)
        list_DeckFilters.Add(accessoriesFilter)
        ' Here each clear button is registered for disabling, not the filter itself.
        If Not IsNothing(accessoriesFilter.list_ClearButtons) Then
            For Each button In accessoriesFilter.list_ClearButtons
                list_DropDownDisables.Add(New DeckFilter.DropDownDisable(button))
            Next
        End If
        pushControl(accessoriesFilter)

        resetButton = New but_SimpleButton()
        Set_DialogButton_New(resetButton)
        With resetButton
            .Text = "Clear All Filters"
            .Height = Editor_Settings.butHeight
            .Corners.All = 0.5 * .Height
            AddHandler .Click, AddressOf clearAll
        End With
        ' Pinned from the bottom edge, independent of how many filters were stacked above.
        shiftControl(resetButton, 150 * horizontalScaling, 150 * horizontalScaling)

        list_DropDownDisables.Add(New DeckFilter.DropDownDisable(resetButton))

        resetButton.BringToFront()

        Me.Visible = True

    End Sub

    ''' <summary>
    ''' Stacks controls downward from topEdge, counting in whole rows. A 70 px control with 40 px
    ''' spacing takes Ceiling(70/40) = 2 rows.
    ''' </summary>
    Sub pushControl(ByRef newControl As Object, Optional ByVal leftGap As Integer = 0, Optional ByVal rightGap As Integer = 0)

        newControl.Left = leftEdge + leftGap
        ' Exact type match, so only DeckFilter itself gets the extra indent, not subclasses.
        If newControl.GetType() Is GetType(DeckFilter) Then
            newControl.Left += CInt(8 * horizontalScaling)
        End If
        newControl.Width = Me.Width - (leftEdge + leftGap + rightEdge + rightGap)
        newControl.Top = topEdge + (pushCount * controlSpacing)

        Me.Controls.Add(newControl)
        newControl.BringToFront()

        pushCount += Math.Ceiling(newControl.Height / controlSpacing)

    End Sub

    ''' <summary>
    ''' Stacks controls upward from the bottom. With Height 800, bottomEdge 30 and spacing 40, the
    ''' first control's Top is 800 - (30 + 40) = 730.
    ''' </summary>
    Sub shiftControl(ByRef newControl As Object, Optional ByVal leftGap As Integer = 0, Optional ByVal rightGap As Integer = 0)

        newControl.Left = leftEdge + leftGap
        If newControl.GetType() Is GetType(DeckFilter) Then
            newControl.Left += CInt(8 * horizontalScaling)
        End If
        newControl.Width = Me.Width - (leftEdge + leftGap + rightEdge + rightGap)
        newControl.Top = Me.Height - (bottomEdge + (shiftCount + 1) * controlSpacing)

        Me.Controls.Add(newControl)
        newControl.BringToFront()

        shiftCount += Math.Ceiling(newControl.Height / controlSpacing)

    End Sub

    ''' <summary>
    ''' Shared click handler; the sender's Parent must be a DeckFilterPanel. The rack display is
    ''' refreshed once, after every filter is reset.
    ''' </summary>
    Friend Sub clearAll(sender As Object, e As EventArgs)

        Dim dfp As DeckFilterPanel = sender.Parent
        Dim dp As Deck_Configure = dfp.FindForm
        Dim clearedAlready As Boolean = False

        For Each filter As DeckFilter In dfp.list_DeckFilters

            ' Must be reset for each filter, or one filter's result would carry over to the next.
            clearedAlready = False

            ' Filters with clear buttons are reset through ClearFilter. Filters with none, or with
            ' an empty list, are switched off here and forced to Cleared.
            If Not IsNothing(filter.list_ClearButtons) Then
                If filter.list_ClearButtons.Count >= 1 Then
                    For Each clrButton In filter.list_ClearButtons
                        filter.ClearFilter(clrButton, New DeckFilter.ClearEvent(False))
                    Next
                Else : clearedAlready = True
                End If
            Else : clearedAlready = True
            End If

            If clearedAlready Then
                If filter.State = DeckFilter.FilterState.Active Then

                    For Each tglButton In filter.list_ToggleOff
                        tglButton.Toggle(tglButton, New DeckFilter.ToggleEvent(False))
                    Next

                End If

                filter.State = DeckFilter.FilterState.Cleared
            End If

        Next

        dp.DisplayAvailableRacks()
    End Sub

    Sub AddFilterComponentsToForm()

        If Not IsNothing(list_DeckFilters) Then
            For Each filter As DeckFilter In list_DeckFilters
                filter.AddToForm(FindForm())
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds a filter's mask into the per-rack counters. The length is capped at gRackClasses.Count,
    ''' and counters are floored at zero.
    ''' </summary>
    Friend Sub AddMask(ByRef mask As List(Of Integer), maskLength As Integer)

        Dim maskMax As Integer = maskLength
        If maskMax > gRackClasses.Count Then maskMax = gRackClasses.Count

        For N = 0 To maskMax - 1
            FiltersFailCount(N) += mask(N)
            If FiltersFailCount(N) < 0 Then FiltersFailCount(N) = 0
        Next

    End Sub

    ''' <summary>
    ''' Reverses AddMask. The zero floor means an unmatched subtract can never leave a counter
    ''' negative.
    ''' </summary>
    Friend Sub SubtractMask(ByRef mask As List(Of Integer), maskLength As Integer)

        Dim maskMax As Integer = maskLength
        If maskMax > gRackClasses.Count Then maskMax = gRackClasses.Count

        For N = 0 To maskMax - 1
            FiltersFailCount(N) -= mask(N)
            If FiltersFailCount(N) < 0 Then FiltersFailCount(N) = 0
        Next

    End Sub

    Friend Sub UpdateFiltering(ByRef filter As DeckFilter, Optional updateDisplay As Boolean = True)
        UpdateFiltering(filter, filter.StateChange, updateDisplay)
    End Sub

    ''' <summary>
    ''' Only moves into or out of Active touch the counters. Moves between Cleared and Inactive
    ''' change nothing.
    ''' </summary>
    Friend Sub UpdateFiltering(ByRef filter As DeckFilter, action As DeckFilter.FilterChange, Optional updateDisplay As Boolean = True)

        Dim Deck As Deck_Configure = filter.FindForm

        If action = DeckFilter.FilterChange.Unchanged Then
            Exit Sub
        Else
            Select Case action

                Case DeckFilter.FilterChange.Cleared_to_Active
                    AddMask(filter.currentMask, filter.maskLength)
                Case DeckFilter.FilterChange.Cleared_to_Inactive
                Case DeckFilter.FilterChange.Inactive_to_Active
                    AddMask(filter.currentMask, filter.maskLength)
                Case DeckFilter.FilterChange.Inactive_to_Cleared
                Case DeckFilter.FilterChange.Active_to_Inactive
                    SubtractMask(filter.currentMask, filter.maskLength)
                Case DeckFilter.FilterChange.Active_to_Cleared
                    ' When leaving Active by clearing, the mask removed is previousMask, not
                    ' currentMask.
                    SubtractMask(filter.previousMask, filter.maskLength)
                Case DeckFilter.FilterChange.Masks_Changed
                    ' The old mask is removed before the new one is added, so the counters hold
                    ' only the current contribution.
                    SubtractMask(filter.previousMask, filter.maskLength)
                    AddMask(filter.currentMask, filter.maskLength)
            End Select

        End If

        ' Passing False lets callers apply several changes before one refresh.
        If updateDisplay Then Deck.DisplayAvailableRacks()

    End Sub

End Class

Public Class DynamicCheckBox
    Inherits CheckBox
    Private sizeMultiplier As Single = 0.8

    Sub New(ByVal size As Single)
        MyBase.New()
        sizeMultiplier = size
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        ' Draws a box sized to sizeMultiplier of the control height, vertically centred, over the
        ' base paint. Height 20 at 0.8 gives a 16 px box at Top 2.
        Dim boxSize As Integer = Me.Height * sizeMultiplier
        Dim boxBounds As New Rectangle(New Point(0, ((Me.Height * 0.5F) - (boxSize * 0.5F))), New Size(boxSize, boxSize))
        ControlPaint.DrawCheckBox(e.Graphics, boxBounds, If(Me.Checked, ButtonState.Checked, ButtonState.Normal))

    End Sub
End Class
