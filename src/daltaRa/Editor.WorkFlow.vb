Imports System.Timers
Imports System.Drawing.Drawing2D
Imports daltaRa.DAL
Imports daltaRa.Workflow
Imports daltaRa.Tasks
Imports daltaRa.PresentationLayer
Imports daltaRa.ApplicationLayer
Imports daltaRa.BusinessLayer
Imports daltaRa.Tasks.Common
Imports Newtonsoft.Json
Imports daltaRa.Database
Imports daltaRa.Data
Imports TelroLix.Core
Imports daltaRa.Common

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New


    Private Sub HighlightTaskGroup(ByVal Taskgroup As Integer, sel_Type As SelectType, Optional ByVal EnableMenu As Boolean = True)
        ' The empty Catch drops every exception, so a failure partway leaves the group state and
        ' menus partly updated.
        Try
            'Lock group and Task details
            'Disable Function menu and diable selecting other groups
            If Task.Count <= Taskgroup Then Taskgroup = -1
            ' Nothing changes unless at least one task group exists.
            If SystemSettings.TaskGroup_Max > -1 Then
                ' Selected with -1 skips the highlight but still locks and shows the current
                ' ActiveEditGroup. Restore with -1 matches no branch and does nothing.
                If sel_Type = SelectType.Selected Or (sel_Type = SelectType.Restore And Taskgroup <> -1) Then 'Select Taskbutton on task form and Highlight group
                    If Taskgroup >= 0 Then
                        UpdateSelButs(SelButHLight.Selected, Taskgroup)
                        ' Set this before MoveTaskGroupintoView and LockTasks, which read
                        ' ActiveEditGroup.
                        SystemSettings.ActiveEditGroup = Taskgroup
                        ' The Boolean argument makes this call the painting overload below, not a
                        ' recursive call into this method.
                        HighlightTaskGroup(Taskgroup, True)
                    End If
                    MoveTaskGroupintoView(SystemSettings.ActiveEditGroup, WFlowEditType.Show)
                    LockTasks(SystemSettings.ActiveEditGroup)
                    Edit_Mode = EditMode.GroupSelected
                    UpdateTaskGroupFuncMenu()
                ElseIf sel_Type = SelectType.UnSelect Then
                    If Taskgroup >= 0 Then
                        Dim a As Integer = SysGroupData.Item(Taskgroup).MaxTasks
                        UpdateSelButs(SelButHLight.None, Taskgroup)
                        HighlightTaskGroup(Taskgroup, False)
                    End If
                    SystemSettings.Prev_ActiveEditGroup = -1
                    Edit_Mode = EditMode.None
                    SystemSettings.ActiveEditGroup = -1
                    UpdateTaskGroupFuncMenu()
                ElseIf sel_Type = SelectType.UnSelected Then
                    If Taskgroup >= 0 Then
                        Dim a As Integer = SysGroupData.Item(Taskgroup).MaxTasks
                        UpdateSelButs(SelButHLight.None, Taskgroup)
                        HighlightTaskGroup(Taskgroup, False)
                    End If
                    SystemSettings.Prev_ActiveEditGroup = -1
                    Edit_Mode = EditMode.None
                    SystemSettings.ActiveEditGroup = -1
                    UpdateTaskGroupFuncMenu()
                    ' This is the only difference from UnSelect: UnSelected gives the main menu
                    ' back when EnableMenu is set.
                    If EnableMenu Then pnl_Menu.Enabled = True
                ElseIf sel_Type = SelectType.ReSelect Then 'Tasks form just closed, unhighlight previous task group and highlight new
                    'update taskbuttons
                    If SystemSettings.Prev_ActiveEditGroup >= 0 Then
                        Dim a As Integer = SysGroupData.Item(SystemSettings.Prev_ActiveEditGroup).MaxTasks
                        UpdateSelButs(SelButHLight.None, SystemSettings.Prev_ActiveEditGroup)
                        'UnHighlight previous taskgroup button
                        HighlightTaskGroup(SystemSettings.Prev_ActiveEditGroup, False)
                    End If
                    If Taskgroup >= 0 Then Task(Taskgroup).BorderShow = True
                    ' Each of these two lines is skipped when its index is -1. Any exception ends
                    ' the method in the empty Catch, so the new group is then not highlighted or locked.
                    If SystemSettings.Prev_ActiveEditGroup >= 0 Then Task(SystemSettings.Prev_ActiveEditGroup).ColorFillSolid = Skin.Editor.TaskGroup
                    If Taskgroup >= 0 Then
                        Dim a As Integer = SysGroupData.Item(Taskgroup).MaxTasks
                        ' A re-selection made while editing uses the SelectedEdit colours.
                        If Edit_Mode = EditMode.None Then
                            UpdateSelButs(SelButHLight.Selected, Taskgroup)
                        Else
                            UpdateSelButs(SelButHLight.SelectedEdit, Taskgroup)
                        End If
                        'Highlight New Task ButtonGroup
                        HighlightTaskGroup(Taskgroup, True)
                        SystemSettings.ActiveEditGroup = Taskgroup
                        LockTasks(SystemSettings.ActiveEditGroup)
                        UpdateTaskGroupFuncMenu()
                    End If
                    ' A re-selection keeps the main menu disabled while a group is active.
                    If EnableMenu Then pnl_Menu.Enabled = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' This method has no Try, so an index error goes up to the caller's handler.
    ''' </summary>
    Private Sub HighlightTaskGroup(ByVal g As Integer, ByVal status As Boolean, Optional ByVal taskNo As Integer = -1)
        Dim index1, index2 As Integer
        If status = True Then
            ' The border is hidden in both states; only the fill colour marks the selection.
            Task(g).BorderShow = False
            Task(g).ColorFillSolid = Skin.Editor.ListEditor.Panel
        Else
            Task(g).BorderShow = False
            Task(g).ColorFillSolid = Skin.Editor.TaskGroup
        End If
        If taskNo <> -1 Then
            index1 = taskNo
            index2 = taskNo
        Else
            index1 = 0
            index2 = SysGroupData.Item(g).MaxTasks
        End If
        ' The range is inclusive up to MaxTasks, so SelBut(g) and TaskBut(g) need MaxTasks + 1
        ' entries. Only the input, output and aux buttons are optional.
        For i As Integer = index1 To index2
            Skin.Editor.HighLightTaskButton(SelBut(g)(i), status)
            Skin.Editor.HighLightTaskButton(TaskBut(g)(i), status)
            If ButtonExists(InputBut, g, i) Then Skin.Editor.HighLightTaskButton(InputBut(g)(i), status)
            If ButtonExists(OutputBut, g, i) Then Skin.Editor.HighLightTaskButton(OutputBut(g)(i), status)
            If ButtonExists(AuxBut, g, i) Then Skin.Editor.HighLightTaskButton(AuxBut(g)(i), status)
        Next
        Task(g).Refresh()
    End Sub

    Public Sub UpdateSelButs(ByVal HighlightGroup As SelButHLight, Optional ByVal Taskgroup As Integer = -1, Optional ByVal Start_Task As Integer = -1, Optional ByVal End_Task As Integer = -1)
        Dim status, ErrCol, WarnCol, OKCol As Color
        Try
            If HighlightGroup = SelButHLight.None Then
                status = Color.Transparent
                ErrCol = Color.Red
                WarnCol = Color.Orange
                OKCol = Color.Green
            ElseIf HighlightGroup = SelButHLight.Selected Then
                status = Skin.Editor.VarsEditor.SelectedTask
                ErrCol = Color.Red
                WarnCol = Color.Orange
                OKCol = Color.Green
            ElseIf HighlightGroup = SelButHLight.Edit Then
                status = Skin.Editor.ListEditor.SelectedTaskGroup
                ErrCol = Color.Red
                WarnCol = Color.Orange
                OKCol = Color.Green
            ElseIf HighlightGroup = SelButHLight.SelectedEdit Then
                ' In SelectedEdit mode all three status colours are Aqua, so error and warning
                ' states are not shown.
                status = Skin.Editor.ListEditor.SelectedWFTask
                ErrCol = Color.Aqua
                WarnCol = Color.Aqua
                OKCol = Color.Aqua
            ElseIf HighlightGroup = SelButHLight.Validate Then
                status = Color.Black
                ErrCol = Color.Red
                WarnCol = Color.Orange
                OKCol = Color.Green
            ElseIf HighlightGroup = SelButHLight.Highlight Then
                status = Color.Gold
                ErrCol = Color.Red
                WarnCol = Color.Orange
                OKCol = Color.GreenYellow
            End If
            Dim col As Color
            Dim Pos_2 As Boolean = False
            Dim index1, index2, index3, index4 As Integer
            ' -1 means every group, and the end index comes from EditWorkFlow.TaskGroups. SelBut
            ' must have at least that many group lists.
            If Taskgroup = -1 Then
                index1 = 0
                index2 = EditWorkFlow.TaskGroups.Count - 1
            Else
                index1 = Taskgroup
                index2 = Taskgroup
            End If
            If SelBut.Count = 0 Then Return
            If index1 = SelBut.Count Then Return
            For ii As Integer = index1 To index2
                ' Start_Task alone does not set the end index. index4 is only assigned when
                ' Start_Task is -1 or End_Task is given, so pass both or neither.
                If Start_Task = -1 Then
                    index3 = 0
                    index4 = SelBut(ii).Count - 1
                Else
                    index3 = Start_Task
                End If
                If End_Task <> -1 Then index4 = End_Task
                For iii As Integer = index3 To index4
                    If IsNothing(SelBut(ii)(iii)) = False Then
                        ' A button's Name carries its validation state. "Err" and "Warn" pick
                        ' their colours, and any other name counts as OK.
                        If SelBut(ii)(iii).Name = "Err" Then
                            col = ErrCol
                        ElseIf SelBut(ii)(iii).Name = "Warn" Then
                            col = WarnCol
                        Else
                            col = OKCol
                        End If

                        ' In Validate mode the button keeps its current main colour and only the
                        ' status band is recoloured.
                        If HighlightGroup = SelButHLight.Validate Then
                            Dim ColorArray As Color() = SelBut(ii)(iii).ColorFillBlend.iColor
                            ' Comparing with Nothing tests for the default Color value, so a blend
                            ' with no first colour falls back to DarkGray.
                            If ColorArray(0) = Nothing Then
                                status = Color.DarkGray
                            Else
                                status = ColorArray(0)
                            End If
                        End If
                        GetFormattedSelectionButtonText(SelBut(ii)(iii).Text)
                        SelBut(ii)(iii).isSelBut = True
                        SelBut(ii)(iii).Text = GetFormattedSelectionButtonText(SelBut(ii)(iii).Text)
                        ' The status colour fills the blend from 0 to 0.8, and the band then
                        ' switches hard to the validation colour for the last fifth. The repeated
                        ' 0.8 stop gives a sharp edge instead of a fade.
                        SelBut(ii)(iii).ColorFillBlend = New DaltaraControlClass(New Color() {status, status, col, col}, New Single() {0.0F, 0.8F, 0.8F, 1.0F})
                        SelBut(ii)(iii).Update()
                        ' PrevSelButCol ends up holding the status colour of the last button
                        ' processed.
                        PrevSelButCol = status
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetFormattedSelectionButtonText(selButText As String) As String
        Dim testInt As Integer = 0
        Dim firstPart As String = ""
        Dim secondPart As String = ""
        Dim retVal As String = ""
        ' Splits the text at its first letter into a number part and a letter part. "12A" stays
        ' "12A", "12AB" becomes "12", a new line, then "AB", and "123A" becomes "123", a new line,
        ' then "A".
        For i As Integer = 0 To selButText.Length - 1
            If AppGlobals.IsAlpha(selButText(i)) Then
                firstPart = selButText.Substring(0, i).Trim()
                ' Text that starts with a letter gives an empty number part, and Convert.ToInt16
                ' throws on it, as it does on values above 32767. The exception passes to the
                ' caller.
                testInt = Convert.ToInt16(firstPart)
                secondPart = selButText.Substring(i).Trim()
                Exit For
            End If
        Next

        If testInt < 100 And secondPart.Length = 1 Then
            retVal = selButText.Trim()
        ElseIf (testInt < 100 And secondPart.Length > 1) Or testInt > 99 Then
            retVal = firstPart + Environment.NewLine + secondPart
        ElseIf secondPart = "" Then
            retVal = selButText.Trim()
        End If
        Return retVal
    End Function

    Private Sub UpdateTaskGroupFuncMenu()
        ' In ViewFromRun mode every edit and move control stays disabled, and no select message is
        ' shown.
        If m_Mode = EditorMode.ViewFromRun Then
            pnl_BottomMenu_Edit.Enabled = False : pnl_BottomMenu.Enabled = False
            pnl_BottomMenu_Move.Enabled = False : but_Menu(2).Enabled = False : but_Menu(3).Enabled = False
        Else
            If Edit_Mode = EditMode.TaskGroupEdit Then
                ' ActiveEditGroup must be a valid group index in TaskGroupEdit mode. Remove and
                ' refresh need at least one task (MaxTasks >= 0).
                If SysGroupData.Item(SystemSettings.ActiveEditGroup).MaxTasks >= 0 Then
                    but_BottomMenu(0).Enabled = True : but_BottomMenu(1).Enabled = True 'remove and refresh
                    but_BottomMenu(4).Enabled = False : but_BottomMenu(2).Enabled = False
                Else
                    but_BottomMenu(0).Enabled = False : but_BottomMenu(1).Enabled = False 'remove and refresh
                    but_BottomMenu(4).Enabled = False : but_BottomMenu(2).Enabled = False
                End If
            Else
                pnl_BottomMenu_Edit.Visible = True : pnl_BottomMenu_Move.Visible = True
                If SystemSettings.TaskGroup_Max >= 0 Then
                    If SystemSettings.ActiveEditGroup = -1 Then
                        but_BottomMenu(0).Enabled = True : but_BottomMenu(1).Enabled = False 'remove and refresh
                        but_BottomMenu(3).Enabled = False : but_BottomMenu(4).Enabled = False
                        but_BottomMenu(2).Enabled = False
                    Else
                        but_BottomMenu(0).Enabled = True : but_BottomMenu(1).Enabled = True 'remove and refresh
                        but_BottomMenu(3).Enabled = True : but_BottomMenu(4).Enabled = True 'undo and custom
                        but_BottomMenu(2).Enabled = True
                    End If
                Else
                    but_BottomMenu(0).Enabled = True : but_BottomMenu(1).Enabled = False 'remove and refresh
                    but_BottomMenu(3).Enabled = False : but_BottomMenu(4).Enabled = False 'undo and custom
                    but_BottomMenu(2).Enabled = False
                End If
            End If
            UpdateMoveButtons()
            If pnlMessage.Visible = False Then
                If SystemSettings.ActiveEditGroup <> -1 Then 'Taskgroup selected
                    ShowSelectMessage(True, False)
                Else
                    ShowSelectMessage(True, True)
                End If
            Else
                ShowSelectMessage(False, True)
            End If
            ' The read-only modes are applied last so that they override the enables set above.
            If m_Mode = EditorMode.ViewFromWFRunDB Or m_Mode = EditorMode.ViewFromRecoverWF Then
                pnl_BottomMenu_Edit.Enabled = False : pnl_BottomMenu.Enabled = False : pnl_BottomMenu_Move.Enabled = False
            End If
        End If
    End Sub

    Private Sub UpdateMoveButtons()
        'taskroup not selected, then don't see the buttons. If selected, then see
        If Edit_Mode = EditMode.GroupSelected Then
            ' With one group or none, the move panel is hidden, and none of the branches below
            ' show it.
            If SystemSettings.TaskGroup_Max <= 0 Then
                pnl_BottomMenu_Move.Visible = False
            Else
                pnl_BottomMenu_Move.Visible = True
            End If
            ' Group 0 disables button 5 and group TaskGroup_Max disables button 6. Groups in
            ' between enable both.
            If SystemSettings.ActiveEditGroup = 0 And SystemSettings.TaskGroup_Max > 0 Then 'bottom
                pnl_BottomMenu_Move.Visible = True
                but_BottomMenu(5).Enabled = False
                but_BottomMenu(6).Enabled = True
            ElseIf SystemSettings.ActiveEditGroup = SystemSettings.TaskGroup_Max And SystemSettings.TaskGroup_Max > 0 Then 'Top
                pnl_BottomMenu_Move.Visible = True
                but_BottomMenu(5).Enabled = True
                but_BottomMenu(6).Enabled = False
            ElseIf SystemSettings.ActiveEditGroup <> 0 And SystemSettings.ActiveEditGroup <> SystemSettings.TaskGroup_Max Then 'Middle
                pnl_BottomMenu_Move.Visible = True
                but_BottomMenu(5).Enabled = True 'up
                but_BottomMenu(6).Enabled = True 'down
            End If
        Else
            pnl_BottomMenu_Move.Visible = False
        End If
    End Sub

    Public Sub Show_TaskList()
        If IsNothing(pnlTaskEditor) Then Load_TaskList()
        With pnlListInfo
            .Parent = pnlTaskEditor
            ' The info panel takes the width right of the list, less sn(5), and is aligned to the
            ' right edge.
            .Width = pnlTaskEditor.Width - (pnlListScrollHolder.Left + pnlListScrollHolder.Width) - sn(5)
            .Left = pnlTaskEditor.Width - .Width
            .Top = pnlListScrollHolder.Top
            .Visible = False
            .BringToFront() : .Refresh()
        End With
        ButListInfo.AsHelpButton = True : ButListInfo.Tag = "TASK"
        ButListInfo.Left = pnlListInfo.Width / 2 - ButListInfo.Width / 2 : ButListInfo.Refresh()
        pnlTaskEditor.Visible = True
    End Sub

    Public Sub Load_TaskList()
        ShowSelectMessage(False, True)
        DisplayTaskEditor()
        DisplayGroupedTaskList()
        SetListArrows(0)
        DisplayListFuncButs()
        Counter = -1
        ' The down arrow is only enabled when Taskcounter is more than 6.
        If Taskcounter > 6 Then ListDwnArrow.Enabled = True
        ' The editor is built hidden; Show_TaskList makes it visible.
        pnlTaskEditor.Visible = False
        SetGroupedListArrows()
    End Sub

    Public Sub DisplayTaskEditor()
        Try
            Dim lTopPos As Integer = EditorHolder.Top + sn(2)
            Dim lLeftPos As Integer = EditorHolder.Left + pnlScrollHolder.Left + pnlScroll.Left + sn(6) - 1 + Editor.ButLeftPos(2)
            Dim lWidth As Integer = Skin.Background.FramePos_right - lLeftPos - sn(10)
            Dim lHeight As Integer = EditorHolder.Height + SysTools.sn(7) + SysTools.sn(2) + Page_Menus_New.sbheight * 0.9
            Dim Border As Integer = sn(8)

            ButListInfo.AsHelpButton = True
            ' The controls are built only on the first call. Later calls only reset the height and
            ' the arrows.
            If pnlTaskEditor Is Nothing Then
                pnlTaskEditor = New pnl_SimplePanel()
                With pnlTaskEditor
                    .Visible = False
                    .Parent = Me : .BringToFront()
                    Set_TaskListEditor(pnlTaskEditor)
                    .Top = lTopPos : .Left = lLeftPos : .Width = lWidth : .Height = lHeight
                    .Corners.All = sn(20)
                End With
                lblListHeader = New pnl_SimplePanel()
                With lblListHeader
                    .Parent = pnlTaskEditor
                    Set_SimplePanel_New(lblListHeader)
                    .Left = sn(8) : .BorderShow = False : .BorderWidth = 0
                    .ColorFillSolid = pnlTaskEditor.ColorFillSolid
                    .TextAlign = ContentAlignment.MiddleCenter : .TextMargin = New Padding(0)
                    .Font = eFont.Font("Calibri", sn(14), FontStyle.Bold)
                    .Text = "Task List" : .Width = SysTools.GetTextWidth(.Text, lblListHeader, lblListHeader.Font) + sn(50)
                    .Height = sn(40) : .Left = pnlTaskEditor.Width / 2 - .Width / 2 : .Top = sn(5) : .ForeColor = Color.White
                End With
                pnlListScrollHolder = New pnl_SimplePanel
                With pnlListScrollHolder
                    .Parent = pnlTaskEditor
                    Set_SimplePanel_New(pnlListScrollHolder)
                    .ColorFillSolid = pnlTaskEditor.ColorFillSolid
                    .Top = sn(45) : .Left = sn(20)
                    .Name = "List Holder Panel" : .Width = pnlTaskEditor.Width - sn(50) - .Left
                    ' The height fits VisibleListButs rows of button plus spacer, minus the last
                    ' spacer. With 6 rows of 40 and a spacer of 5 that is 6 * 45 - 5 = 265.
                    .Height = VisibleListButs * (EditorVariables.VarsButHeight + SysTools.sn(VarsSpacer)) - SysTools.sn(VarsSpacer)
                End With
                butUndo = New but_SimpleButton
                With butUndo
                    .Parent = pnlTaskEditor : .Top = sn(5) : .Height = sn(40) - (.Top * 2) : Set_FunctionButton_New(butUndo, -1)
                    .BorderWidth = 1 : .Width = 150 : .Left = pnlListScrollHolder.Left
                    .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular) : .Text = "Undo"
                    .BringToFront()
                    .AuthTask = EnumPermission.ViewOnly
                    AddHandler .ButMouseUp, AddressOf UndoTaskList
                End With
                pnlListScroll = New pnl_SimplePanel()
                With pnlListScroll
                    .Parent = pnlListScrollHolder
                    Set_SimplePanel_New(pnlListScroll)
                    .ColorFillSolid = pnlTaskEditor.ColorFillSolid : .Top = 0
                    .Left = sn(1) : .Name = "Scrolling Panel"
                    .Width = pnlListScrollHolder.Width - (.Left * 2)
                    .Height = pnlListScrollHolder.Height
                End With

                pnlListFunc = New pnl_SimplePanel
                With pnlListFunc
                    .Parent = pnlTaskEditor : Set_Transparent(pnlListFunc) : .Left = pnlListScrollHolder.Left
                    .Height = Page_Menus_New.sbheight * 0.9 : .Width = pnlListScrollHolder.Width
                    ' pnlListFunc, butClose, pnlListFunc2 and pnlMsg each take their position from
                    ' the control before them, so they must be created in this order.
                    .Top = pnlListScrollHolder.Top + pnlListScrollHolder.Height + sn(20)
                End With
                butClose = New but_SimpleButton()
                With butClose
                    'close and refresh
                    .Parent = pnlTaskEditor : Set_FunctionButton_New(butClose, -1)
                    .Top = pnlListFunc.Top + pnlListFunc.Height + sn(20)
                    .Width = pnlListFunc.Width * 0.4
                    .Left = pnlListFunc.Left + pnlListFunc.Width - .Width
                    .Height = Page_Menus_New.sbheight * 0.8
                    .Font = eFont.Font("Arial", sn(12), FontStyle.Bold) : .Text = "Close"
                    .BringToFront()
                    ' A radius of half the height, less one, gives rounded ends.
                    .Corners.All = CInt(.Height / 2) - 1
                    .AuthTask = EnumPermission.ViewOnly
                    AddHandler .ButMouseUp, AddressOf ButListFunc_Click
                End With
                pnlListFunc2 = New pnl_SimplePanel
                With pnlListFunc2
                    .Parent = pnlTaskEditor : Set_Transparent(pnlListFunc2) : .Left = pnlListScrollHolder.Left
                    .Height = Page_Menus_New.sbheight * 0.8 : .Width = pnlListScrollHolder.Width * 0.5
                    ' pnlListFunc2 ends at the same bottom edge as butClose.
                    .Top = butClose.Top + butClose.Height - .Height
                    .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
                    .TextAlign = ContentAlignment.TopCenter
                End With

                pnlArrowHolder = New pnl_SimplePanel()
                With pnlArrowHolder
                    .Parent = pnlTaskEditor
                    .BackColor = pnlTaskEditor.ColorFillSolid
                    .Width = sn(40) : .Left = pnlTaskEditor.Width - .Width - sn(3)
                    ' The height reads pnlListInfo.Top as it stands when this panel is created.
                    .Top = pnlListScrollHolder.Top : .Height = pnlListScrollHolder.Height - .Top + pnlListInfo.Top
                End With
                ListUpArrow = New but_IndentedRound
                With ListUpArrow
                    .Parent = pnlArrowHolder : Set_ArrowButton_New(ListUpArrow, ButtonDirection.Up) : .Tag = "List"
                    .Enabled = False
                    .Width = pnlArrowHolder.Width
                    .Height = pnlArrowHolder.Width
                    ' The up and down arrows sit sn(20) above and below the holder's vertical
                    ' middle.
                    .Top = pnlArrowHolder.Height / 2 - sn(20) - .Height : .Left = 0
                    .AuthTask = EnumPermission.ViewOnly
                    AddHandler .ButCLick, AddressOf UpListGroupedArrow_Click
                End With
                ListDwnArrow = New but_IndentedRound
                With ListDwnArrow
                    .Parent = pnlArrowHolder : Set_ArrowButton_New(ListDwnArrow, ButtonDirection.Down) : .Enabled = False
                    .Tag = "List"
                    .Width = pnlArrowHolder.Width : .Height = pnlArrowHolder.Width
                    .Left = 0 : .Top = pnlArrowHolder.Height / 2 + sn(20)
                    .AuthTask = EnumPermission.ViewOnly
                    AddHandler .ButCLick, AddressOf DWNListGroupedArrow_Click
                End With
                pnlMsg = New pnl_SimplePanel
                With pnlMsg
                    .Parent = pnlTaskEditor
                    Set_SimplePanel_New(pnlMsg)
                    .Text = "Add or insert other tasks to create a sequential task group"
                    .ForeColor = Color.Yellow
                    .ColorFillSolid = Color.Transparent
                    .Left = pnlListFunc2.Left : .Height = pnlListFunc2.Height : .Width = pnlListFunc2.Width : .Top = pnlListFunc2.Top
                    .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular) : .Visible = False : .BringToFront()
                End With
            End If
            ' The panel ends sn(40) below the lowest control.
            pnlTaskEditor.Height = pnlListFunc2.Top + pnlListFunc2.Height + sn(40)
            SetListArrows(ListTopBut)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DisplayGroupedTaskList()
        Dim index As Integer
        Dim foundBefore As Boolean
        Dim ListPosition As Integer
        Try
            tasks = SysData.UofW.Tasks.GetAll.ToList
            ' Sorting by SortOrder decides the order in which categories first appear, and so the
            ' order of their panels.
            tasks = tasks.OrderBy(Function(x) x.SortOrder).ToList
            butTaskListHeader = New List(Of but_ListButton)
            But_GroupedTaskList = New List(Of List(Of but_ListButton))

            ' An empty task list returns before clearing, so the panels already built stay shown.
            If tasks.Count > 0 Then
                index = -1
                ' Old category panels are hidden and released before the list is built again.
                For i As Integer = 0 To pnlTasks.Count - 1
                    pnlTasks(i).Visible = False
                    pnlTasks(i).Dispose()
                Next
                pnlTasks.Clear()
                categories.Clear()
                categoryOrder.Clear()
                For j As Integer = 0 To tasks.Count - 1
                    foundBefore = False
                    ' Hidden tasks are skipped completely, so a category whose tasks are all
                    ' hidden gets no panel or header.
                    If tasks(j).IsVisible = True Then
                        If categories.Contains(tasks(j).FileName) = False Then
                            foundBefore = True
                            ' index is passed ByRef and moves to the new category's position. It
                            ' starts at -1, so the first category is 0.
                            AddNewTaskListEntry(tasks(j).FileName, index)
                            ListPosition = index
                        Else
                            For k As Integer = 0 To categories.Count - 1
                                If categories(k) = tasks(j).FileName Then
                                    ListPosition = k
                                    Exit For
                                End If
                            Next
                        End If
                        Load_Grouped_TaskButs(ListPosition, tasks(j))
                        If CommonSettings.Write_To_Console = True Then Console.WriteLine(String.Format("{0}, {1} - {2}", ListPosition, categories(ListPosition), tasks(j).BaseName))
                    End If
                Next
                Display_TaskPanels()
                Show_Tasks_ListDisplaySettings()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Task List", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AddNewTaskListEntry(dllName As String, ByRef counter As Integer)
        categories.Add(dllName)
        counter = counter + 1
        AddCategoryOrder(counter)
    End Sub

    Private Sub AddCategoryOrder(counter As Integer)
        categoryOrder.Add(New SysTools.catDisp)
        ' This assumes categoryOrder had exactly counter entries before the Add. categories,
        ' categoryOrder, pnlTasks and But_GroupedTaskList must stay index-aligned.
        categoryOrder(counter).order = counter
        categoryOrder(counter).visible = False
        categoryOrder(counter).index = counter
        categoryOrder(counter).category = CategoryText(categories(counter))
        LoadTaskPanel(counter)
        LoadTaskHeaderBut(counter, categories(counter))

        But_GroupedTaskList.Add(New List(Of but_ListButton))
    End Sub

    Private Sub LoadTaskPanel(counter As Integer)
        pnlTasks.Add(New pnl_SimplePanel)
        With pnlTasks(counter)
            .Parent = pnlListScroll
            If counter = 0 Then
                .Top = sn(VarsSpacer)
            Else
                ' Panels stack down the scroll panel, each one spacer below the one before, so
                ' they must be created in index order.
                .Top = pnlTasks(counter - 1).Top + pnlTasks(counter - 1).Height + SysTools.sn(VarsSpacer)
            End If
            .Left = sn(1)
            .Height = VarsButHeight * 0.8
            .Width = pnlListScroll.Width - (.Left * 2)
            .BorderWidth = sn(1)
            .BorderShow = False
            .BorderColor = Color.White
            .Corners.All = VarsButHeight / 2
        End With
    End Sub

End Class
