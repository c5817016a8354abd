Imports daltaRa.Common
Imports daltaRa.Database

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

#Region "Scroll Function Builds and Sets"
    Private Sub SetScrollPanelHeight()
        Dim count = categoryOrder.Count - 1
        ' The last entry in display order is the lowest panel, so its bottom plus half a spacer
        ' sets the scroll content height.
        pnlListScroll.Height = pnlTasks(categoryOrder(count).index).Top + pnlTasks(categoryOrder(count).index).Height + sn(VarsSpacer) / 2
        ' The scroll panel is never shorter than its holder, so the scroll range cannot go
        ' negative.
        If pnlListScroll.Height < pnlListScrollHolder.Height Then pnlListScroll.Height = pnlListScrollHolder.Height
        Dim visibleCount As Integer = 0
        ' pnlTasks and categoryOrder are expected to have the same count. Each category owns one
        ' panel.
        For i As Integer = 0 To pnlTasks.Count - 1
            If categoryOrder(i).visible Then visibleCount += 1
        Next
        ' With at most one category marked visible, any leftover scroll offset is reset so the list
        ' is not left scrolled past its content.
        If visibleCount <= 1 And pnlListScroll.Top < 0 Then pnlListScroll.Top = 0
    End Sub

    Private Sub LoadTaskHeaderBut(ByVal counter As Integer, ByVal headertext As String)
        ' counter must equal the current header count, because the new button is read back at that
        ' position.
        butTaskListHeader.Add(new but_ListButton)
        With butTaskListHeader(counter)
            .Parent = pnlTasks(counter)
            .Name = "ButListHeader"
            .Enabled = True
            .Visible = True
            .BringToFront()

            ' At load time the entry at position counter is assumed to be the category with index
            ' counter.
            .Tag = categoryOrder(counter)
            .Item(0) = 0
            .Left = sn(1)
            .Height = VarsButHeight
            .Width = pnlListScroll.Width - .Left * 2
            .Top = 0
            .ForeColor = Color.Yellow
            .Text = "►"
            .AuxText = categoryOrder(counter).category
            ' The header is identified by its category name. Show_Tasks_ListDisplaySettings
            ' matches on this name.
            .Name = categoryOrder(counter).category
            Set_EditListHeaderButton_New(butTaskListHeader(counter))

            .HelpIndex = categoryOrder(counter).category + "|" + enumHelpType.TaskList.ToString
            .AuthTask = EnumPermission.EditWorkflow

            AddHandler .GestureMove, AddressOf ScrollListGesture
            AddHandler .ButCLick, AddressOf butTaskListHeader_Click
            AddHandler .GestureStop, AddressOf ScrollGroupedListReleased
        End With
    End Sub

    Public Function CategoryText(ByVal text As String) As String
        Select Case text
            Case "daltaRa.Tasks.LH.dll"
                Return TaskCategories.LIQUID_HANDLING
            Case "daltaRa.Tasks.SPEed.dll"
                Return TaskCategories.SPEED
            Case "daltaRa.Tasks.Filtering.dll"
                Return TaskCategories.FILTERING
            Case "daltaRa.Tasks.Shake.dll"
                Return TaskCategories.MIXING_TASKS
            Case "daltaRa.Tasks.Wash.dll"
                Return TaskCategories.EXTRA_TOOL_WASH
            Case "daltaRa.Tasks.SPEmx.dll"
                Return TaskCategories.MICRO_SPEMX
            Case "daltaRa.Tasks.IO.dll"
                Return TaskCategories.DIGITAL_IO
            Case "daltaRa.Tasks.Support.dll"
                Return TaskCategories.SUPPORT
            Case "daltaRa.Tasks.SPSPE.dll"
                Return TaskCategories.SPSPE_CARTRIDGE
            Case "daltaRa.Tasks.TempControl.dll"
                Return TaskCategories.TEMPERATURE_CONTROL
        End Select
        ' A library file not listed here gets an empty category name.
        Return ""
    End Function

    Private Sub Load_Grouped_TaskButs(ByVal counter As Integer, ByVal task As DbTask)

        Dim taskCount As Integer = But_GroupedTaskList(counter).Count
        If taskCount < 0 Then taskCount = 0
        But_GroupedTaskList(counter).Add(new but_ListButton)
        With But_GroupedTaskList(counter)(taskCount)
            .Parent = pnlTasks(counter)
            .Name = "ButGroupedList"
            .Enabled = True
            .Visible = True
            .BringToFront()

            .Tag = task
            .Left = sn(10)
            'set buttons to autofill the list of tasks in the proper order
            If taskCount = 0 Then
                .Top = butTaskListHeader(counter).Top + butTaskListHeader(counter).Height + sn(VarsSpacer) / 2
            Else
                .Top = But_GroupedTaskList(counter)(taskCount - 1).Top + But_GroupedTaskList(counter)(taskCount - 1).Height + sn(VarsSpacer)
            End If


            .Height = VarsButHeight
            .Width = pnlListScroll.Width - .Left * 2
            Set_EditListButton_New(But_GroupedTaskList(counter)(taskCount))
            .AuthTask = EnumPermission.EditWorkflow

            .Text = task.BaseName
            .HelpIndex = task.BaseName + "|" + enumHelpType.TaskList.ToString

            AddHandler .GestureMove, AddressOf ScrollListGesture
            AddHandler .ButDoubleCLick, AddressOf butTaskList_DoubleClick
            AddHandler .ButCLick, AddressOf butTaskList_Click
            AddHandler .GestureStop, AddressOf ScrollGroupedListReleased
        End With
    End Sub

    Public Sub Show_Tasks_ListDisplaySettings()
        'Forces the default task list header to open
        For ind As Integer = 0 To butTaskListHeader.Count - 1
            ' The header is opened with forceOn, so it ends up expanded whatever its state was.
            If (DEFAULT_HEADER_DISPLAYED_IN_TASK_LIST = butTaskListHeader(ind).Name) Then
                butTaskListHeader_Click(butTaskListHeader(ind), Nothing, True)
            End If
        Next
    End Sub

    Public Sub butTaskListHeader_Click(ByVal sender As but_ListButton, ByVal e As System.Windows.Forms.MouseEventArgs, Optional ByVal forceOn As Boolean = False)
        Dim count As Integer = CType(sender.Tag, catDisp).index

        ' Item 0 holds the header state: 0 is collapsed and 1 is expanded. forceOn always takes
        ' the expand branch, even when the header is already expanded.
        If sender(0) = 0 Or forceOn Then
            Dim buttonCount = But_GroupedTaskList(count).Count - 1
            ' Expanding sizes the panel to its last task button, so each category needs at least
            ' one task button or this index is -1.
            pnlTasks(count).Height = But_GroupedTaskList(count)(buttonCount).Top + But_GroupedTaskList(count)(buttonCount).Height + sn(VarsSpacer) / 2
            pnlTasks(count).BorderShow = True
            sender(0) = 1
            sender.Text = "▼"

            SetCategoryOrder(sender, count, True)

        ElseIf sender(0) = 1 Then
            pnlTasks(count).Height = butTaskListHeader(count).Height - sn(VarsSpacer)
            pnlTasks(count).BorderShow = False
            sender(0) = 0
            sender.Text = "►"

            SetCategoryOrder(sender, count, False)

        End If

        ' Order matters here. The display order is updated first, then the panels are stacked,
        ' then the scroll height is read from the last panel's new position.
        Display_TaskPanels()
        SetScrollPanelHeight()
    End Sub

    Private Sub SetCategoryOrder(ByVal sender As but_ListButton, ByVal index As Integer, ByVal isvisible As Boolean)
        Dim categoryHolder As New catDisp
        Dim wasInserted As Boolean = False

        ' The order field is only current after Display_TaskPanels renumbers it, so every call
        ' here must be followed by Display_TaskPanels before the next header click.
        categoryOrder.RemoveAt(CType(sender.Tag, catDisp).order)
        categoryHolder = CType(sender.Tag, catDisp)

        ' An expanded category is placed just before the first collapsed one, so it lands at the
        ' end of the expanded block. A collapsed category is placed among the collapsed ones by
        ' ascending index. For example, collapsed indexes 1 and 3 with index 2 being collapsed
        ' gives 1, 2, 3.
        For i As Integer = 0 To categoryOrder.Count - 1
            If isvisible Then
                If Not categoryOrder(i).visible Then
                    categoryOrder.Insert(i, categoryHolder)
                    categoryOrder(i).visible = True
                    wasInserted = True
                    Exit For
                End If
            Else
                If Not isvisible Then
                    If categoryOrder(i).visible = False Then
                        If categoryOrder(i).index > categoryHolder.index Then
                            categoryOrder.Insert(i, categoryHolder)
                            categoryOrder(i).visible = False
                            wasInserted = True
                            Exit For
                        Else
                            If i = categoryOrder.Count - 1 Then
                                categoryOrder.Insert(i + 1, categoryHolder)
                                categoryOrder(i + 1).visible = False
                                wasInserted = True
                                Exit For
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' If no slot was found (no collapsed entries, or the list is empty), the category goes to
        ' the end.
        If Not wasInserted Then
            Dim newOrder As Integer = categoryOrder.Count
            categoryOrder.Insert(newOrder, categoryHolder)
            categoryOrder(newOrder).visible = isvisible
        End If
    End Sub
    Private Sub Display_TaskPanels()
        ' Panels are stacked top to bottom in display order, not by index. The first starts half a
        ' spacer down.
        For i As Integer = 0 To pnlTasks.Count - 1
            If i = 0 Then
                pnlTasks(categoryOrder(i).index).Top = sn(VarsSpacer) / 2
            Else
                pnlTasks(categoryOrder(i).index).Top = pnlTasks(categoryOrder(i - 1).index).Top + pnlTasks(categoryOrder(i - 1).index).Height + sn(VarsSpacer)
            End If
            ' This renumbering is what lets SetCategoryOrder remove the entry at the right
            ' position.
            categoryOrder(i).order = i
        Next
    End Sub
#End Region

#Region "Sets Up THE: Task Editor"
    Private Sub DisplayListFuncButs()
        ' Only slots 0 to 5 are filled.
        Dim buts(6) As ButtonProperties
        'wipe the functions buttons before you start.
        On Error Resume Next
        ' Earlier buttons are hidden and released before the menu strips fill the array again.
        For n As Integer = 0 To ButListFunc.Length - 1
            If IsNothing(ButListFunc(n)) Then Continue For
            ButListFunc(n).Hide()
            ButListFunc(n) = Nothing
        Next
        On Error GoTo 0
        'this area defines the locations and sets up the menu grid as well.
        Dim VarsGutterX As Integer = gutter
        Dim VarsButDistFromBottom As Integer = pnlListFunc.Height - sn(10)

        'this area defines which buttons are visible and enabled
        buts(0) = New ButtonProperties(22, True, "Add Task", ButtonProperties.eHLStyle.Normal, EnumPermission.EditWorkflow)
        buts(1) = New ButtonProperties(22, True, "Insert Task", ButtonProperties.eHLStyle.Normal, EnumPermission.EditWorkflow)
        buts(2) = New ButtonProperties(23, True, "Delete Task", ButtonProperties.eHLStyle.Normal, EnumPermission.EditWorkflow)
        buts(3) = New ButtonProperties(33, True, "Duplicate Task", ButtonProperties.eHLStyle.Normal, EnumPermission.EditWorkflow)
        buts(4) = New ButtonProperties(50, True, "Move ▲", ButtonProperties.eHLStyle.Normal, EnumPermission.EditWorkflow)
        buts(5) = New ButtonProperties(50, True, "Move ▼", ButtonProperties.eHLStyle.Normal, EnumPermission.EditWorkflow)

        'left column
        FunctionButtons.CreateMenuStrip_new(pnlListFunc, buts, ButListFunc, Declarations.MeasureType.Percentage, 0, 3, 0, 0, 0, 0, False)
        'right column
        FunctionButtons.CreateMenuStrip_new(pnlListFunc2, buts, ButListFunc, Declarations.MeasureType.Percentage, 4, 5, 0, 0, 0, 0, False)

        'set text color of disabled buttons
        For i As Integer = 0 To 3
            ButListFunc(i).DisabledTextCol = Color.LightGray
            ButListFunc(i).HelpIndex = ButListFunc(i).Text
            AddHandler ButListFunc(i).LockedButClick, AddressOf LockedButListFunc_Click
        Next

        'set font for secondary column
        For i As Integer = 4 To 5
            ButListFunc(i).Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
        Next

        'set click handlers
        For i As Integer = 0 To 5
            AddHandler ButListFunc(i).ButCLick, AddressOf ButListFunc_Click
        Next

        'after we create the list func buttons, we need to see where the bottom sits so we can size this panel.
        pnlTaskEditor.Height = butClose.Top + butClose.Height + sn(11)
    End Sub
#End Region

    Private Function GetToolTypeDescriptionFromEnum(ByVal toolType As Common.ToolData.EnumToolType) As String
        Select Case toolType
            Case Common.ToolData.EnumToolType.ExchangeSyringe
                Return "Exchange Syringe"
            Case Common.ToolData.EnumToolType.LiquidHandlingSyringe
                Return "Liquid Handling Syringe"
            Case Common.ToolData.EnumToolType.LiquidHandlingHFSyringe
                Return "Liquid Handling High-Flow Syringe"
            Case Common.ToolData.EnumToolType.LiquidHandlingLuerFilterSyringe
                Return "Liquid Handling Luer Filter Syringe"
            Case Common.ToolData.EnumToolType.LiquidHandlingSPEedSyringe
                Return "Liquid Handling uSpeed Syringe"
            Case Common.ToolData.EnumToolType.LiquidHandlingPipetteSyringe
                Return "Liquid Handling Pipette Syringe"
            Case Common.ToolData.EnumToolType.ProbeDispenserTool
                Return "Probe Dispenser Tool"
            Case Common.ToolData.EnumToolType.ProbeDispenserLuerTool
                Return "Probe Dispenser Luer Tool"
            Case Common.ToolData.EnumToolType.LiquidHandlingProbeTool
                Return "Liquid Handling Probe Tool"
            Case Common.ToolData.EnumToolType.LiquidHandlingLuerConnectTool
                Return "Liquid Handling Luer Connect Tool"
            Case Common.ToolData.EnumToolType.LiquidHandlingLuerSyringe
                Return "Liquid Handling Luer Syringe"
            Case Common.ToolData.EnumToolType.GripperTool
                Return "Gripper Tool"
            ' Any tool type not listed here, including one added to the enum later, throws instead
            ' of returning a description.
            Case Else
                Throw New Exception("GetToolTypeDescriptionFromEnum() received incorrect/unknown [EnumToolType] enum: " & toolType.ToString)
        End Select
    End Function

End Class
