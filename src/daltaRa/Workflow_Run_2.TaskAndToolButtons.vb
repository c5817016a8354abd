Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Commands
Imports daltaRa.Sampler
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Workflow
Imports daltaRa.Workflow.Workflow
Imports Accessories = daltaRa.Common.Interfaces_C.Accessories
Imports daltaRa.PresentationLayer

Partial Public Class Workflow_Run_2
    Inherits System.Windows.Forms.Form
    Implements Common.Interfaces_C.iDS
    Implements Interfaces_VB.iFormDisplay_New
    Implements iShowConnect

#Region "Deck Objects"

    ''' <summary>
    ''' Owner is late-bound, so its TopViewRack, PosLabel, Deck and deckHolder members are resolved
    ''' only at run time. Any exception is logged and swallowed, which also skips the group counters
    ''' at the end.
    ''' </summary>
    Private Sub Install_TopViewRack(ByVal owner As Object, ByVal Index As Integer)
        Try

            Dim position As Integer = gWFRacks(Index).Position

            ' The panel is created only once per rack index. Later calls reuse it and only
            ' re-place it and reload its image.
            If IsNothing(owner.TopViewRack(Index)) Then
                owner.TopViewRack(Index) = New pnl_SimplePanel
                With owner.TopViewRack(Index)
                    .parent = owner
                    .BackColor = Color.Gray
                    Skin_1.Set_SimplePanel_New(owner.TopViewRack(Index))
                    .BorderWidth = 0
                    .BorderShow = False
                    .BackgroundImageLayout = ImageLayout.Stretch
                    ' Tag packs name|index|position|MatSpan. A rack "X" at index 2, position 4,
                    ' span 2 gives "X|2|4|2".
                    .Tag = gWFRacks(Index).RackClass.Name & "|" & Index.ToString() & "|" & position.ToString & "|" & gWFRacks(Index).RackClass.MatSpan.ToString
                End With
            End If

            Dim sStripImage As String = String.Empty

            ' Positions 0 to 15 are deck slots, each 55 units wide before scaling. Higher
            ' positions are accessories drawn beside the deck.
            If position < 16 Then 'Not accessory

                With owner.TopViewRack(Index)
                    ' Only the label of the rack's first slot turns white, even when the rack
                    ' spans several slots.
                    With owner.PosLabel(position)
                        .ForeColor = Color.White
                    End With

                    .Parent = owner.Deck
                    ' Position 3 with MatSpan 2 gives Left = sd(165) and Width = sd(110).
                    .Left = sd(position * 55)
                    .Top = 0
                    .Height = sd(330.0F)
                    .Width = sd(gWFRacks(Index).RackClass.MatSpan * 55)

                    sStripImage = Rack_Image(gWFRacks(Index), Rack_View.Top)
                End With
            Else
                'Gel rack is accessory 
                If gWFRacks(Index).ClassId = "7712" Then
                    Dim GelRack = gWFRacks(Index).Objects.Find(Function(x) x.ClassID.Contains("7712"))
                    Dim offsetX As Integer = gWFRacks(Index).RackClass.OffsetX
                    Dim offsetY As Integer = gWFRacks(Index).RackClass.OffsetY
                    Dim scaledOffsetX As Single = sd(offsetX)
                    Dim scaledOffsetY As Single = sd(offsetY)

                    With owner.TopViewRack(Index)
                        ' Accessory positions are rebased so 16 becomes 1. The rebased value is
                        ' also what feeds nextPos below.
                        position -= 15
                        .Parent = owner.deckholder
                        .Width = sd(13.0F)
                        .Height = sd(50.0F)
                        .Corners.All = sn(0)
                        .colorfillsolid = Color.Green
                        ' Centres the gel rack horizontally on the deck's left edge plus its
                        ' scaled X offset.
                        .Left = owner.Deck.left + scaledOffsetX - (.width / 2)
                        ' Sits the gel rack above the deck by its height plus the scaled Y offset
                        ' magnitude, overlapping the deck by sd(5).
                        .Top = owner.Deck.top - System.Math.Abs(scaledOffsetY) - .height + sd(5.0F)

                        sStripImage = Acc_Image(gWFRacks(Index), False, False, Rack_View.Top)

                        .bringtofront()
                    End With

                Else
                    With owner.TopViewRack(Index)
                        position -= 15
                        .Parent = owner.deckHolder
                        .Width = sd(220.0F)
                        .Left = 0
                        ' Accessories stack vertically in the holder. Rebased position 2 gives Top
                        ' = sd(110).
                        .Top = sd(position * 55)
                        .Height = sd(gWFRacks(Index).RackClass.MatSpan * 55)

                        ' Accessories the workflow does not use get the dimmed image.
                        If gWFRacks(Index).IsUsedByWorkflow = False Then
                            sStripImage = Acc_Image(gWFRacks(Index), Rack_View.Dimmed)
                        Else
                            sStripImage = Acc_Image(gWFRacks(Index), Rack_View.Top)
                        End If
                    End With
                End If
            End If
            With owner.TopViewRack(Index)
                .BackgroundImage = SetBitmap(Image.FromFile(sStripImage), rackColorTransparent)
            End With

            ' A new group starts at index 1, or when this rack does not begin where the previous
            ' one ended. A rack at 2 with span 3 sets nextPos to 5, so a rack at 5 joins the same
            ' group.
            If Index = 1 Or position <> nextPos Then
                mIndex += 1
                Me.Counter = 0
            End If
            Me.Counter += 1
            Me.nextPos = position + gWFRacks(Index).RackClass.MatSpan

        Catch ex As Exception
            Debug.DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

#End Region

#Region "Display info"

    Private Sub LoadTaskBut(ByVal x As Integer)
        Dim tasktop As Integer = 0
        Dim taskleft As Integer = 0

        Try
            ' The array only grows. An existing button at x is reused and restyled.
            If ButWFTask Is Nothing OrElse x > ButWFTask.Count - 1 Then
                ReDim Preserve ButWFTask(x)
                ButWFTask(x) = New but_ListButton
            End If

            With ButWFTask(x)
                .Parent = TaskScroller
                Skin_1.Set_ListButton_New(ButWFTask(x), but_ListButton.eStyle.Task)
                .Padding = New Padding(0, sn(2), 0, sn(2))

                .Style = but_ListButton.eStyle.Vars
                .Height = pnlTaskHolder.Height - taskleft * 2
                ' A corner radius of half the height gives pill-shaped buttons.
                .Corners.All = (.Height / 2) - 0.5
                .Visible = True
                .Font = eFont.Font("ArialNarrow", sn(10), FontStyle.Regular)
                .AuxFont = eFont.Font("ArialNarrow", sn(12), FontStyle.Regular)
                .ColorFillSolid = Color.RoyalBlue
                .ForeColor = Color.White
                .AuxForeColor = Color.White
                .AuxSpacePercent = 90
                .BringToFront()

                .Tag = x.ToString
                .Left = taskleft
                .Width = TaskScroller.Width - (2 * .Left)
                ' Buttons stack with no gap. The scroller is resized to end 5 units below the last
                ' button, so its height follows the highest index loaded.
                .Top = x * .Height 'Spacing
                TaskScroller.Height = .Top + .Height + sn(5)
                .Update()
                ' The handler is added on every call, including reuse of an existing button.
                AddHandler .ButCLick, AddressOf Display_TaskDetails
            End With

        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadTaskButData(Optional blankButtonOnly As Boolean = False)
        Dim i As Integer = 0
        Dim groupIndex As Integer, taskIndex As Integer
        Dim TaskColor As Color = Skin.Green
        Dim tempTaskColor = Skin.DarkestGray

        If Not ButWFTask Is Nothing Then
            For Each oldBut As Control In ButWFTask
                If oldBut IsNot Nothing Then oldBut.Dispose()
            Next
            ' Emptying the array makes every LoadTaskBut call below create a new button.
            ReDim ButWFTask(-1)
        End If

        ' Slot 0 is always the blank "NoTask" row. With blankButtonOnly it is the only row.
        LoadTaskBut(i)
        With ButWFTask(i)
            .AuxText = ""
            .Name = "NoTask"
            .ColorFillSolid = tempTaskColor
            .AuxForeColor = TaskColor
            .ForeColor = Color.White
        End With

        If blankButtonOnly = True Then Exit Sub

        'PreTask
        i += 1
        LoadTaskBut(i)
        With ButWFTask(i)
            .AuxText = "Starting up"
            .Name = "PreTask"
            .ColorFillSolid = tempTaskColor
            .AuxForeColor = TaskColor
            .ForeColor = Color.White

        End With

        Dim TaskList As List(Of Tasks.Common.wfTaskBase)

        TaskList = ActiveWorkFlow.GetTaskList

        For groupIndex = 0 To ActiveWorkFlow.TaskGroups.Count - 1
            For taskIndex = 0 To ActiveWorkFlow.TaskGroups(groupIndex).Tasks.Count - 1
                Dim taskGroup = groupIndex
                Dim taskIdx = ActiveWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).TaskNo

                i += 1
                LoadTaskBut(i)
                ' Name is "groupIndex|TaskNo" with a zero-based group. Text shows the group
                ' one-based, so group 0 shows "1", plus a letter for Icelink groups.
                ButWFTask(i).Name = taskGroup.ToString & "|" & taskIdx.ToString
                If ActiveWorkFlow.TaskGroups(groupIndex).TaskType = Common.EnumTaskType.Icelink Then
                    ButWFTask(i).Text = (taskGroup + 1).ToString & GetSequentialTaskLetter(taskIdx)
                Else
                    ButWFTask(i).Text = (taskGroup + 1).ToString
                End If
                ButWFTask(i).AuxText = ActiveWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).Name
                ButWFTask(i).ColorFillSolid = TaskColor
                ButWFTask(i).AuxForeColor = tempTaskColor
                ButWFTask(i).ForeColor = Color.White
                AddHandler ButWFTask(i).Click, Sub() ViewWF()
            Next
        Next

        'PostTask
        i += 1
        LoadTaskBut(i)
        With ButWFTask(i)
            .AuxText = "Shutting down"
            .ColorFillSolid = tempTaskColor
            .Name = "PostTask"
            .AuxForeColor = TaskColor
            .ForeColor = Color.White
        End With

        i += 1
        LoadTaskBut(i)
        With ButWFTask(i)
            .AuxText = "Waiting for background processes to complete..."
            .ColorFillSolid = tempTaskColor
            .Name = "EndWait"
            .AuxForeColor = TaskColor
        End With

        i += 1
        LoadTaskBut(i)
        With ButWFTask(i)
            .AuxText = "Workflow Was Completed"
            .ColorFillSolid = tempTaskColor
            .Name = "EndTask"
            .AuxForeColor = TaskColor
        End With

        i += 1
        LoadTaskBut(i)
        With ButWFTask(i)
            .AuxText = "Could not Start the Workflow"
            .Name = "NotStartTask"
            .ColorFillSolid = tempTaskColor
            .AuxForeColor = Color.Orange
        End With

        i += 1
        LoadTaskBut(i)
        With ButWFTask(i)
            .AuxText = "Workflow execution was Stopped"
            .Name = "StoppedTask"
            .ColorFillSolid = tempTaskColor
            .AuxForeColor = TaskColor
        End With
    End Sub

    Private Sub LoadToolBut(ByVal x As Integer)
        Dim tasktop As Integer = 0
        Dim taskleft As Integer = 0

        Try
            If ButWFTool Is Nothing OrElse x > ButWFTool.Count - 1 Then
                ReDim Preserve ButWFTool(x)
                ButWFTool(x) = New but_ListButton
            End If

            With ButWFTool(x)
                .Parent = ToolScroller
                Skin_1.Set_ListButton_New(ButWFTool(x), but_ListButton.eStyle.Task)
                .Padding = New Padding(0, sn(1), 0, sn(1))
                .Style = but_ListButton.eStyle.Vars
                .Height = pnlToolHolder.Height - taskleft * 2
                .Corners.All = (.Height / 2) - 0.5
                .Visible = True
                .Font = eFont.Font("ArialNarrow", sn(10), FontStyle.Regular)
                .AuxFont = eFont.Font("ArialNarrow", sn(10), FontStyle.Regular)
                .ColorFillSolid = Skin.DarkestGray
                .ForeColor = Color.White
                .AuxForeColor = Color.White
                .AuxSpacePercent = 83
                .BringToFront()

                .Tag = x.ToString
                .Left = taskleft
                .Width = pnlToolHolder.Width - (2 * .Left)
                .Top = x * .Height 'Spacing
                ToolScroller.Height = .Top + .Height + sn(5)
                .Update()
                AddHandler .ButCLick, AddressOf Display_TaskDetails
            End With

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' toolList must already exist. It is not cleared here, so serial numbers from earlier calls
    ''' stay in the list.
    ''' </summary>
    Sub LoadToolButData(Optional blankButtonOnly As Boolean = False)
        Dim i As Integer = -1

        Dim groupIndex As Integer, taskIndex As Integer

        'load tools list
        For groupIndex = 0 To ActiveWorkFlow.TaskGroups.Count - 1
            For taskIndex = 0 To ActiveWorkFlow.TaskGroups(groupIndex).Tasks.Count - 1
                If ActiveWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).ToolType Then
                    Dim serialNo = ActiveWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).ToolSerialNo
                    ' Each serial number is listed once, even when several tasks use the same
                    ' tool.
                    If Not toolList.Contains(serialNo) Then toolList.Add(serialNo)
                End If
            Next
        Next

        If ButWFTool IsNot Nothing Then
            For Each oldBut As Control In ButWFTool
                If oldBut IsNot Nothing Then oldBut.Dispose()
            Next
        End If
        ReDim Preserve ButWFTool(-1)

        ' Slot 0 is the "NoTool" placeholder, so tool i goes in slot i + 1.
        LoadToolBut(0)
        With ButWFTool(0)
            .AuxText = " ----"
            .Text = ""
            .Name = "NoTool"
            .AuxForeColor = Skin.LightestWhite
            .ForeColor = Skin.LightGray
        End With

        If blankButtonOnly = True Then Exit Sub

        For i = 0 To toolList.Count - 1
            LoadToolBut(i + 1)
            ButWFTool(i + 1).AuxText = SysData.UofW.Tools.GetSingle(toolList(i)).Name
            ' This is the usable text width. A width of 200 at 83% gives 166, and margins of 4 and
            ' 4 leave 158.
            Dim nw As Integer = (ButWFTool(i + 1).Width * (ButWFTool(i + 1).AuxSpacePercent / 100)) - ButWFTool(i + 1).AuxTextMargin.Left - ButWFTool(i + 1).AuxTextMargin.Right
            Dim fs As Integer = SysTools.FontSize_ToFit(ButWFTool(i + 1), ButWFTool(i + 1).AuxTextMargin, ButWFTool(i + 1).AuxText, 10, 4, nw)
            ButWFTool(i + 1).AuxFont = eFont.Font(ButWFTool(i + 1).Font.FontFamily, fs, ButWFTool(i + 1).Font.Style)

            ButWFTool(i + 1).Name = SysData.UofW.Tools.GetSingle(toolList(i)).Name
            ' TagEx keeps the serial number, because Name holds the display name.
            ButWFTool(i + 1).TagEx = toolList(i)
            ButWFTool(i + 1).AuxForeColor = Skin.LightestWhite
            ButWFTool(i + 1).ForeColor = Skin.LightGray
            AddHandler ButWFTool(i + 1).ButCLick, AddressOf Display_ToolDetails
        Next
    End Sub

    Private Sub ViewWF()
    End Sub


    Private Sub Display_TaskDetails(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub Display_ToolDetails(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

#End Region

End Class
