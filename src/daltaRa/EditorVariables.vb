Imports daltaRa.Common
Imports daltaRa.Common.LogLib
Imports daltaRa.Tasks.Common
Imports daltaRa.Validator
Imports daltaRa.Workflow
Imports Newtonsoft.Json

''' <summary>
''' Handles scrolling the sub groups (variables).
''' </summary>
''' <remarks></remarks>
Module EditorVariables
    ' Declaration for the varsInfo
    Public Class VarsInfo
        Public functionIndex As String
        Public groupIndex As Int32
        Public butIndex As Int32
    End Class


    Public NumberOfVarsButs As Int32 = 0
    Public VisibleVarsButs As Int32 = 6
    Public VarsTopBut As Int32 = 0
    Public PrevVarsTopBut As Int32
    Public VarsSpacer As Int32 = 6
    Public VarsButHeight As Int32 = sn(45)
    Public SubVarsButHeight As Int32 = (VarsButHeight * 0.9)

    Private editorWorkflow As Editor_Workflow
    Private myParent As Object
    Private Variables As List(Of wfTaskVariable)

    Public lblVarsHeader As Label
    Public pnlVarsEditor As pnl_SimplePanel
    Public pnlVarsScrollHolder As pnl_SimplePanel
    Public pnlVarsScroll As pnl_SimplePanel
    Public pnlVarsEdit As pnl_SimplePanel
    Public VarsUpArrow As but_IndentedRound
    Public VarsDwnArrow As but_IndentedRound

    Public butVars As New List(Of but_ListButton)
    Public pnlVars As New List(Of pnl_PullDownMenu)

    Public Sub Vars_Init(ByVal editor_Workflow As Editor_Workflow)
        Try
            editorWorkflow = editor_Workflow

            lblVarsHeader = editorWorkflow.lblVarsHeader
            pnlVarsEditor = editorWorkflow.pnlVarsEditor
            pnlVarsScrollHolder = editorWorkflow.pnlVarsScrollHolder
            pnlVarsScroll = editorWorkflow.pnlVarsScroll
            pnlVarsEdit = editorWorkflow.pnlVarsEdit
            VarsUpArrow = editorWorkflow.VarsUpArrow
            VarsDwnArrow = editorWorkflow.VarsDwnArrow

            ' These become the same list instances as the editor's, so clearing them here also
            ' clears the editor's lists.
            butVars = editorWorkflow.butVars
            pnlVars = editorWorkflow.pnlVars
            ' Shares the workflow's variable list by reference. Sorting and IsExpanded changes are
            ' made on that same list.
            Variables = editorWorkflow.TaskVariables

        Catch
        End Try
    End Sub

    Public Sub Display_VarsEditor(ByVal owner As pnl_SimplePanel, ByVal varsTop As Int32, ByVal labelRight As Int32)

        Try

            With lblVarsHeader

                .Parent = pnlVarsEditor
                .Top = varsTop + sn(5)
                .Left = sn(20)
                .Width = labelRight - .Left - sn(5)
                .Height = sn(23)
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.BottomLeft
                .Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                .Text = GetTaskSettingsLabel()

            End With

            With pnlVarsScrollHolder

                .Parent = pnlVarsEditor
                Set_SimplePanel_New(pnlVarsScrollHolder)
                .BackColor = Color.Transparent
                .Top = lblVarsHeader.Top + lblVarsHeader.Height + sn(2)
                .Left = sn(20)
                .Name = "List Holder Panel"
                .Width = pnlVarsEditor.Width - sn(51.6) - .Left
                ' Rows that fit equal the free height divided by the row pitch (button height plus
                ' scaled spacer). The quotient is rounded down, so 500 / 51 = 9.8 gives 9 rows, not
                ' 10.
                VisibleVarsButs = CInt(Math.Floor((SystemSettings.frmPageHeight - pnlVarsEditor.Top - .Top - CInt(Page_Menus_New.sbheight * 0.9)) / (VarsButHeight + sn(VarsSpacer))))
                ' Covers the visible rows without the spacer after the last one, then trims sn(19)
                ' on 3:2 screens or sn(4) on others.
                .Height = (VisibleVarsButs * (VarsButHeight + sn(VarsSpacer))) - sn(VarsSpacer) - IIf(SystemSettings.AspectRatio = "3:2", sn(19), sn(4))

            End With

            With pnlVarsScroll

                .Parent = pnlVarsScrollHolder
                Set_SimplePanel_New(pnlVarsScroll)
                .Top = 0
                .Left = sn(1)
                .Name = "Scrolling Panel"
                .Width = pnlVarsScrollHolder.Width - (.Left * 2)
                AddHandler .GestureMove, AddressOf ScrollVarsGesture
                AddHandler .GestureStop, AddressOf ScrollVarsReleased
            End With

            With pnlVarsEdit

                .Parent = pnlVarsEditor
                Set_SimplePanel_New(pnlVarsEdit)
                .BackColor = Color.Transparent
                .Left = pnlVarsScrollHolder.Left + pnlVarsScrollHolder.Width
                .Top = pnlVarsScrollHolder.Top
                .Width = pnlVarsEditor.Width - .Left
                .Height = pnlVarsScrollHolder.Height

            End With


            With VarsUpArrow

                .Parent = pnlVarsEdit
                Set_ArrowButton_New(VarsUpArrow, ButtonDirection.Up)
                .Tag = "List"
                .Enabled = False
                .Width = sn(36)
                .Height = sn(36)
                ' The arrows sit symmetrically about the vertical centre, sn(20) above and below
                ' it.
                .Top = (pnlVarsEdit.Height / 2) - sn(20) - .Height
                .Left = 10

                .AuthTask = EnumPermission.NoWrite

                AddHandler VarsUpArrow.ButCLick, AddressOf UpVarsArrow_Click

            End With

            With VarsDwnArrow

                .Parent = pnlVarsEdit
                Set_ArrowButton_New(VarsDwnArrow, ButtonDirection.Down)
                .Enabled = False
                .Tag = "List"
                .Width = sn(36)
                .Height = sn(36)
                .Left = 10
                .Top = (pnlVarsEdit.Height / 2) + sn(20)

                .AuthTask = EnumPermission.NoWrite

                AddHandler VarsDwnArrow.ButCLick, AddressOf DWNVarsArrow_Click

            End With

            ' VarsTopBut is 1-based in the arrow logic; the up arrow needs it to be above 1.
            VarsTopBut = 1
            SetVarsArrows(VarsTopBut)

        Catch ex As Exception
            daltaRa.Common.SysDebug.WriteDebugError(ex)
        End Try

    End Sub

    Public Function GetTaskSettingsLabel() As String
        ' A task with BaseName "Drill" gives "Drill Settings:".
        Return EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName & " Settings:"
    End Function

    Private Sub DWNVarsArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            ' The last shown row is VarsTopBut + VisibleVarsButs - 1. With 6 visible rows and 10
            ' variables, the top stops at 5.
            If VarsTopBut + VisibleVarsButs - 1 < NumberOfVarsButs Then
                VarsTopBut = VarsTopBut + 1
                PrevVarsTopBut = VarsTopBut
                ' Moves the scroll panel up so that the chosen button sits at the top edge of the
                ' holder.
                pnlVarsScroll.Top = -1 * VarsRowTop(VarsTopBut)
            End If

            SetVarsArrows(VarsTopBut)

        Catch

        End Try
    End Sub

    Private Sub UpVarsArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            If VarsTopBut > 1 Then
                VarsTopBut = VarsTopBut - 1
                PrevVarsTopBut = VarsTopBut
                pnlVarsScroll.Top = -1 * VarsRowTop(VarsTopBut)
            End If

            SetVarsArrows(VarsTopBut)

        Catch

        End Try
    End Sub

    Private Function VarsRowTop(ByVal row As Int32) As Int32
        Dim count As Int32 = 0
        For j As Int32 = 0 To Variables.Count - 1
            If IsVarsRowShown(j) Then
                count = count + 1
                If count = row Then Return butVars(j).Parent.Top + butVars(j).Top
            End If
        Next
        Return 0
    End Function

    Public Sub SetVarsArrows(ByVal topbut As Int32)

        Try

            ' Reads the field VarsTopBut, not the topbut argument, so callers must update
            ' VarsTopBut first.
            If VarsTopBut > 1 Then VarsUpArrow.Enabled = True Else VarsUpArrow.Enabled = False
            ' The down limit counts only headers and expanded rows, not NumberOfVarsButs.
            If VarsTopBut + (VisibleVarsButs - 1) < VisibleVarsButsCount() Then VarsDwnArrow.Enabled = True _
                Else VarsDwnArrow.Enabled = False

        Catch

        End Try
    End Sub

    Private Sub ScrollVarsGesture(ByVal sender As Object, ByVal xVal As Single, ByVal YVal As Single)

        Try

            Call DoScrollGesture(sender, VisibleVarsButsCount, VisibleVarsButs, pnlVarsScroll, pnlVarsScrollHolder, VarsUpArrow, VarsDwnArrow, YVal)

        Catch

        End Try

    End Sub

    Private Sub ScrollVarsReleased(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Try
            VarsTopBut = DoScrollReleasedVars(butVars, pnlVarsScroll, NumberOfVarsButs - 1)
            PrevVarsTopBut = VarsTopBut
            Call SetVarsArrows(VarsTopBut)
        Catch

        End Try

    End Sub

    Public Function VisibleVarsButsCount() As Integer
        Dim result As Integer = 0

        Try

            For j As Integer = 0 To Variables.Count - 1
                If IsVarsRowShown(j) Then
                    result = result + 1
                End If

            Next
            Return result
        Catch
        End Try
        Return result

    End Function

    ''' <summary>
    ''' A row always counts if it is a header type, has no "." part, or either part around the dot
    ''' is "0" (for example "3", "3.0" or "0.2"). A row like "3.2" counts only while it is expanded.
    ''' </summary>
    Private Function IsVarsRowShown(ByVal j As Int32) As Boolean
        Dim splitFI() As String = Variables(j).FunctionIndex.ToString.Split(".")
        Return Variables(j).DataType = EnumDataType.Header OrElse splitFI.Count = 1 _
            OrElse splitFI(0) = "0" OrElse splitFI(1) = "0" OrElse Variables(j).IsExpanded
    End Function

    ''' <summary>
    ''' Displays the Editor Variables List
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisplayVars()
        Try

            Dim varsTop, varsLeft As Int32

            varsTop = 0
            varsLeft = 0

            ' This is the total row count that bounds the down arrow.
            NumberOfVarsButs = Variables.Count
            For i = 0 To butVars.Count - 1
                butVars(i).Visible = False
                butVars(i) = Nothing
            Next

            ReOrderVariables()
            ' Sorting runs before the rebuild, so button j matches Variables(j).
            butVars.Clear()

            For j As Int32 = 0 To Variables.Count - 1
                Dim button As New but_ListButton
                butVars.Add(button)
                With button
                    .Height = SubVarsButHeight
                    .Enabled = True
                    .Visible = True

                    .BringToFront()

                    SetData(button, Variables(j))
                    .Group(0) = Variables(j).FunctionIndex
                    ' Tag is the row's position in the sorted Variables list, and the expand and
                    ' collapse code uses it as an index. The list must not be reordered again
                    ' without rebuilding the buttons.
                    .Tag = j
                    .Name = Variables(j).VarIndex.ToString()

                    .AuthTask = EnumPermission.ReadWrite

                    'This section makes sure that the possion of the GestureTransperant Buttons get adjusted as well
                    pnlVarsScroll.Height = .Top + .Height + 5

                    AddHandler .GestureMove, AddressOf ScrollVarsGesture
                    AddHandler .GestureStop, AddressOf ScrollVarsReleased
                End With
            Next

            SetVarsArrows(0)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Scans Survivor List and makes sure they are in order based on FI values.  If not, they
    ''' are reordered.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReOrderVariables()

        NumberOfVarsButs = Variables.Count

        ' The sort works on the same List instance as editorWorkflow.TaskVariables, so the
        ' workflow's own list is reordered too.
        StableSortTaskVariables(Variables)

    End Sub

    Public Sub StableSortTaskVariables(ByRef list As List(Of wfTaskVariable))
        If list Is Nothing OrElse list.Count <= 1 Then
            Return
        End If
        ' Perform the merge sort
        MergeSort(list, 0, list.Count - 1)
    End Sub

    Private Sub MergeSort(ByRef list As List(Of wfTaskVariable), ByVal left As Integer, ByVal right As Integer)
        If left < right Then
            ' Find the middle index
            Dim mid As Integer = (left + right) \ 2

            ' Recursively sort the left and right halves
            MergeSort(list, left, mid)
            MergeSort(list, mid + 1, right)

            ' Merge the sorted halves in-place
            MergeInPlace(list, left, mid, right)
        End If
    End Sub

    Private Sub MergeInPlace(ByRef list As List(Of wfTaskVariable), ByVal left As Integer, ByVal mid As Integer, ByVal right As Integer)
        Dim i As Integer = left      ' Index for the left sublist
        Dim j As Integer = mid + 1  ' Index for the right sublist

        ' Create a temporary list to hold the merged elements
        Dim temp As New List(Of wfTaskVariable)()

        ' Perform the merge
        While i <= mid AndAlso j <= right
            ' Using <= takes the left element on ties. This keeps variables with equal
            ' FunctionIndex in their original order, which makes the sort stable.
            If list(i).FunctionIndex <= list(j).FunctionIndex Then
                temp.Add(list(i))
                i += 1
            Else
                temp.Add(list(j))
                j += 1
            End If
        End While

        ' Add remaining elements from the left sublist
        While i <= mid
            temp.Add(list(i))
            i += 1
        End While

        ' Add remaining elements from the right sublist
        While j <= right
            temp.Add(list(j))
            j += 1
        End While

        ' Copy the merged elements back into the original list
        For k As Integer = 0 To temp.Count - 1
            list(left + k) = temp(k)
        Next
    End Sub

    Public Sub DisplayGroupedVars()
        Try
            ' No rows are laid out for a tool task whose ToolName is Server or empty.
            If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolType <> ToolData.EnumToolType.None Then

                If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolName = ToolData.EnumToolType.Server.ToString Then
                    ' DO Nothing
                    Exit Sub
                ElseIf EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolName = String.Empty Then
                    ' DO Nothing
                    Exit Sub
                End If

            End If

            If Variables.Count > 0 Then

                Dim FirstTop As Int32 = sn(0) ' Reset the top of the panal so they stack up on top of each other.
                ' The first header raises this to 0, and each later header raises it by 1 to index
                ' pnlVars.
                Dim groupindex As Int32 = -1 ' This group is -1 so that it will be incremented to 0 below as a count.
                Dim IndentLeft As Int32 = sn(60)
                Dim pnlTopSpace As Int32 = sn(VarsSpacer)

                Dim classIndex As String = ""
                'We need to reset the Panels
                For Each b As but_ListButton In butVars
                    If b IsNot Nothing Then b.Parent = Nothing
                Next
                For J As Int32 = 0 To pnlVars.Count - 1
                    pnlVars(J).Visible = False
                    pnlVars(J).Dispose()
                    pnlVars(J) = Nothing
                Next
                pnlVars.Clear()

                For i As Int32 = 0 To Variables.Count - 1

                    'Define the Values to use in the 2 sub functions.
                    Dim Header As Boolean = False
                    If Variables(i).DataType = EnumDataType.Header Then
                        Header = True
                        Set_VarsHeader_New(butVars(i))
                        If Variables(i).IsHidden Or Variables(i).IsDisabled Then butVars(i).Enabled = False Else butVars(i).Enabled = True
                    Else
                        Set_VarsButton_New(butVars(i))
                    End If
                    Dim splitFI() As String
                    splitFI = Variables(i).FunctionIndex.ToString.Split(".")

                    Dim SubHeader As Boolean = False
                    ' A sub row has two non-zero parts, such as "2.1". Any "0" part, no dot, or
                    ' the Header type makes the row start a new panel instead.
                    If splitFI.Count > 1 AndAlso (splitFI(0) <> "0" And splitFI(1) <> "0") Then
                        SubHeader = True
                    End If

                    Dim isHeader As Boolean = False
                    If Header = True Or splitFI.Count = 1 Then
                        isHeader = True
                    ElseIf splitFI(0) = "0" Then
                        isHeader = True
                    ElseIf splitFI(1) = "0" Then
                        isHeader = True
                    End If

                    If isHeader Then
                        Dim varsPnl As New pnl_PullDownMenu

                        groupindex = groupindex + 1
                        With varsPnl
                            .Parent = pnlVarsScroll
                            Set_PullDownMenu_new(varsPnl)
                            .Left = sn(1)
                            .Height = VarsButHeight
                            .Width = pnlVarsScroll.Width - (.Left * 2)

                            .FrameOffsets(sn(60), sn(0), sn(0), sn(0))
                            ' All corners are rounded with a radius of half the height except the
                            ' upper left one.
                            .FrameCorners.UpperRight = (.Height / 2) - 0.5
                            .FrameCorners.LowerRight = (.Height / 2) - 0.5
                            .FrameCorners.LowerLeft = (.Height / 2) - 0.5

                            ' Pointer marks repeat once per sub row pitch, starting below the
                            ' header's centre.
                            .PointerIntervals = SubVarsButHeight + sn(VarsSpacer)
                            .PointerStartPos = CInt(VarsButHeight * 0.5) + SubVarsButHeight + sn(VarsSpacer) + sn(2)
                            .PointerLinePos = IndentLeft - sn(20)
                            ' A hidden header collapses to zero height with no gap above it. A
                            ' disabled header keeps the gap value left by the previous header.
                            If Variables(i).IsHidden Then
                                .Height = 0
                                pnlTopSpace = 0
                            ElseIf Variables(i).IsDisabled Then
                                .Enabled = False
                            Else
                                pnlTopSpace = sn(VarsSpacer)
                            End If


                            ' Each panel starts at the previous panel's bottom plus the gap.
                            If groupindex = 0 Then .Top = FirstTop Else .Top = pnlVars(groupindex - 1).Top + pnlVars(groupindex - 1).Height + pnlTopSpace

                        End With
                        pnlVars.Add(varsPnl)
                    End If

                    With butVars(i)
                        ' A row laid out again (a setting with logic changed) keeps one handler.
                        RemoveHandler .ButCLick, AddressOf editorWorkflow.ButVarsHeader_Click
                        RemoveHandler .ButCLick, AddressOf editorWorkflow.ButVars_Click
                        ' Every row goes into the most recent header's panel. The first variable
                        ' after sorting must therefore be a header; otherwise groupindex is still
                        ' -1 and the layout ends in the catch.
                        .Parent = pnlVars(groupindex)
                        .Height = VarsButHeight
                        ' Group(0) is replaced here with a VarsInfo. ExpandSubgroup and
                        ' CollapseSubgroup cast Group(0) to VarsInfo, so they only work after this
                        ' layout has run.
                        .Group(0) = New VarsInfo
                        CType(.Group(0), VarsInfo).functionIndex = Variables(i).FunctionIndex.ToString
                        CType(.Group(0), VarsInfo).groupIndex = groupindex
                        CType(.Group(0), VarsInfo).butIndex = i

                        SetData(butVars(i), Variables(i))

                        'This section will set the button above it to expand the sub group.

                        If Not SubHeader Then
                            ' This program creates an empty variable (1A,1B) for editing these variables. when it happens, the button is hidden.  This displays those buttons as the header.
                            .Top = 0
                            .Left = 0
                            .Width = pnlVars(groupindex).Width
                            .Font = Skin.Editor.VarsEditor.Font
                            .AuxFont = Skin.Editor.VarsEditor.AuxFont


                            If Header Then
                                .ForeColor = Color.Yellow
                                .Text = "►"
                                .AuxText = Variables(i).Label
                                Dim newHeight As Single
                                ' Despite its name, newHeight is a width: the label width plus
                                ' 10%. A 110 px label on a 400 px button gives 121 / 400, about
                                ' 30%, and leaves Aux2 about 60%.
                                newHeight = GetTextWidth(.AuxText, butVars(i), .AuxFont) * 1.1
                                .AuxSpacePercent = (newHeight / butVars(i).Width) * 100
                                .Aux2SpacePercent = 90 - .AuxSpacePercent
                                classIndex = Variables(i).Display.ToString
                                ' Display names another variable whose Value is shown beside
                                ' the header; a name no variable has (None, Default, REF_ID)
                                ' shows nothing.
                                If classIndex.ToUpper = "NONE" OrElse Not Variables.Exists(Function(f) f.Name = classIndex) Then
                                    .Aux2Text = ""
                                Else
                                    .Aux2Text = Variables.Find(Function(f) f.Name = classIndex).Value.ToString

                                End If

                                If Variables(i).IsDisabled = True Then
                                    .Enabled = False
                                End If

                                .Font = Skin.Editor.VarsEditor.HeaderFont
                                .AuxFont = Skin.Editor.VarsEditor.HeaderAuxFont
                                .AuthTask = EnumPermission.NoWrite

                                AddHandler .ButCLick, AddressOf editorWorkflow.ButVarsHeader_Click

                            Else
                                .AuthTask = EnumPermission.InvisibleNoWrite
                                AddHandler .ButCLick, AddressOf editorWorkflow.ButVars_Click

                            End If

                        Else
                            .Font = Skin.Editor.VarsEditor.SubFont
                            .AuxFont = Skin.Editor.VarsEditor.SubAuxFont
                            .Height = SubVarsButHeight
                            ' A sub row sits below the previous button, which belongs to the same
                            ' panel because no header came between them.
                            .Top = butVars(i - 1).Top + butVars(i - 1).Height + sn(VarsSpacer)
                            .Left = IndentLeft
                            .Width = pnlVars(groupindex).Width - .Left - sn(5)
                            .AuthTask = EnumPermission.InvisibleNoWrite
                            AddHandler .ButCLick, AddressOf editorWorkflow.ButVars_Click
                        End If

                        If Variables(i).IsDisabled = True Then .Enabled = False

                        ' This is the final AuxSpacePercent and overrides the value set for
                        ' headers above. For example, text 100 px wide on a 400 px button gives
                        ' 100 - (25 + 3) = 72.
                        .AuxSpacePercent = 100 - CInt(((GetTextWidth(.Text, butVars(i)) / .Width) * 100) + 3)

                    End With
                Next

                ' The scroll height is the last panel's bottom plus half a spacer.
                pnlVarsScroll.Height = pnlVars(groupindex).Top + pnlVars(groupindex).Height + (sn(VarsSpacer / 2))
            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Sub SetData(ByRef button As but_ListButton, ByRef data As wfTaskVariable)

        Dim label As String = ""
        Dim units As String = ""
        Dim prompt As String = ""

        Try

            label = data.Label
            ' Only part 0 around "~" and then around "<" is kept for the label.
            If label.Contains("~") Then
                label = GetSplit(0, label, "~")
            End If
            If label.ToUpper.Contains("<") Then
                label = GetSplit(0, label, "<")
            End If
            units = data.Units
            If Not String.IsNullOrEmpty(units) Then
                ' Units replace the {units} placeholder or are appended. For example,
                ' "Speed{units}" with "mm/s" gives "Speed (mm/s)". Without units, the placeholder
                ' is just removed.
                If label.Contains("{units}") Then
                    label = label.Replace("{units}", " (" & units & ")")
                Else
                    label = label & " (" & units & ")"
                End If
            End If
            label = label.Replace("{units}", "")
            button.Text = label

            prompt = data.Value

            Select Case data.DataType
                Case EnumDataType.Integer, EnumDataType.SByte
                    prompt = data.Value
                Case EnumDataType.TimeSpan
                    prompt = data.Value
            End Select

            button.Name = data.VarIndex.ToString
            If data.DataType = (EnumDataType.Assembly) Then
                DisplayPrompt(prompt, button)
            ElseIf data.DataType = (EnumDataType.LookUp) Then
                button.AuxText = prompt
            Else
                ' For types other than Assembly and LookUp, only part 0 of the value around ":" is
                ' shown.
                button.AuxText = GetSplit(0, prompt, ":")
            End If

            If data.DataType = EnumDataType.Header Then
                button.AuthTask = EnumPermission.NoWrite
            Else
                button.AuthTask = EnumPermission.InvisibleNoWrite
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DisplayPrompt(ByVal prompt As String, ByVal button As but_ListButton)

        Dim AuxTextLength As Int32 = 39
        ' VB's = treats Nothing as "", so a null prompt also shows "*".
        If prompt = "" Then
            button.AuxText = "*"

        ElseIf prompt.Length > AuxTextLength Then

            ' Keeps 38 characters plus "...", so a 50-character prompt becomes 41 characters.
            button.AuxText = $"{prompt.Substring(0, AuxTextLength - 1)}..."
        Else
            button.AuxText = prompt
        End If

    End Sub

    Public Sub ExpandSubgroup(ByVal sender As but_ListButton)

        Try

            Dim varsIndex, groupIndex As Int32
            Dim Index As Single
            Dim classIndex As Single ' note, changed to single from string
            Dim lastVariable As Int32 = 0

            Dim varTop As Int32

            varsIndex = CType(sender.Tag, Int32)
            groupIndex = CType(sender.Group(0), VarsInfo).groupIndex
            classIndex = CType(sender.Group(0), VarsInfo).functionIndex

            Index = 0
            Dim isSibling As Boolean = False

            For i = varsIndex To Variables.Count - 1
                Index = Variables(i).FunctionIndex
                ' A row is a sibling when its FunctionIndex lies strictly between classIndex - 1
                ' and classIndex + 1, so header 3 takes in 3.1 and 3.9 but not 4. The scan starts
                ' at the header and stops at the first row outside that range, which relies on the
                ' list being sorted by ReOrderVariables.
                isSibling = Index > classIndex - 1 And Index < classIndex + 1
                If isSibling Then
                    If Not Variables(i).IsHidden Then
                        lastVariable = i
                        Variables(i).IsExpanded = True
                        butVars(i).Visible = True
                        If i = 0 Then
                            butVars(i).Top = 0
                        Else
                            butVars(i).Top = varTop
                        End If
                        ' Each visible sibling stacks below the previous one. varTop starts at 0,
                        ' so the header stays at the top of its panel.
                        varTop = butVars(i).Top + butVars(i).Height + sn(VarsSpacer)
                    Else
                        Variables(i).IsExpanded = False
                        butVars(i).Visible = False
                    End If
                Else
                    Exit For
                End If
            Next

            If lastVariable <> varsIndex Then
                ' The panel grows to the bottom of the last visible sibling. If only the header is
                ' visible, the height is left unchanged.
                pnlVars(groupIndex).Height = butVars(lastVariable).Top + butVars(lastVariable).Height + sn(VarsSpacer * 1)
            Else
            End If

            Variables(varsIndex).IsExpanded = True
            butVars(varsIndex).Text = "▼"
            butVars(varsIndex).Aux2Text = ""

            'Do we need to correct adjust the Top of the Buttons
            ResetVarsMenuPanels(groupIndex)
        Catch ex As Exception
        End Try

    End Sub

    Public Sub CollapseSubgroup(ByVal sender As but_ListButton)

        Try

            Dim varsIndex, groupIndex As Int32
            Dim classIndex As Single
            Dim searchIndex As Single
            Dim lastSibling As Int32 = 0

            varsIndex = CType(sender.Tag, Int32)
            groupIndex = CType(sender.Group(0), VarsInfo).groupIndex
            classIndex = CType(sender.Group(0), VarsInfo).functionIndex
            searchIndex = 0

            lastSibling = 0

            For i As Integer = varsIndex To Variables.Count - 1
                searchIndex = Variables(i).FunctionIndex
                If searchIndex > classIndex - 1 And searchIndex < classIndex + 1 Then
                    lastSibling = i
                    Variables(i).IsExpanded = False
                Else

                    Exit For
                End If
            Next

            ' Shrinks the panel back to one header row. The sub buttons stay in place but are
            ' clipped by the smaller parent.
            pnlVars(groupIndex).Height = VarsButHeight
            Variables(varsIndex).IsExpanded = False
            sender.Text = "►"
            Dim classIndexstr As String = Variables(varsIndex).Display.ToString
            If classIndexstr.ToUpper = "NONE" OrElse Not Variables.Exists(Function(f) f.Name = classIndexstr) Then sender.Aux2Text = "" Else sender.Aux2Text = Variables.Find(Function(f) f.Name = classIndexstr).Value.ToString

            'Make sure the Collapsed Item is moved to the beginning of the page
            ResetVarsMenuPanels(groupIndex)
            ' Returns the list to its start after a collapse, because the old offset may now lie
            ' past the end.
            pnlVarsScroll.Top = 0
            VarsTopBut = 1
            PrevVarsTopBut = VarsTopBut
            SetVarsArrows(VarsTopBut)

        Catch ex As Exception
        End Try

    End Sub

    Private Sub CorrectButtonScroll()

        Try

            Dim NewVarsTopBut As Int32 = VarsTopBut
            Dim VisibleButtons As Int32 = VisibleVarsButsCount()

            ' This applies when fewer rows remain from the top than fit. For example, with 8 rows,
            ' 6 fitting and top 5, 8 - 5 + 1 = 4 < 6, so the top becomes 3.
            If VisibleButtons - NewVarsTopBut + 1 < VisibleVarsButs Then
                NewVarsTopBut = VisibleButtons - VisibleVarsButs + 1
                If NewVarsTopBut < 0 Then NewVarsTopBut = 0
                Call ScrollToVarsHeader(NewVarsTopBut)
            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' This function is called from Expand/collapse subgroup and handles the task of reseting the location of the groups of variables within the scroll area.
    ''' </summary>
    ''' <param name="index"></param>
    ''' <remarks></remarks>
    Public Sub ResetVarsMenuPanels(ByVal index As Int32)
        Dim pnlTopSpace As Int32 = sn(VarsSpacer)
        Try


            ' Panels up to and including index keep their place. Only the panels after it are
            ' restacked.
            For i = index + 1 To pnlVars.Count - 1
                pnlTopSpace = sn(VarsSpacer)
                ' A hidden (zero-height) panel gets no gap, so the next panel closes up against
                ' it.
                If pnlVars(i).Height = 0 Then pnlTopSpace = 0
                pnlVars(i).Top = pnlVars(i - 1).Top + pnlVars(i - 1).Height + pnlTopSpace
            Next

            ' Throws if pnlVars is empty; the catch then leaves the layout unchanged.
            pnlVarsScroll.Height = pnlVars(pnlVars.Count - 1).Top + pnlVars(pnlVars.Count - 1).Height
        Catch
        End Try
    End Sub

    Private Sub ScrollToVarsHeader(ByVal Index As Int32)
        Try

            Dim varsTop As Int32 = pnlVarsScroll.Top
            Dim pnlTop As Int32 = -1 * (pnlVars(Index).Top)
            Dim TopLoop As Int32 = varsTop

            ' With a positive step, the loop only runs when the target is at or below the current
            ' top. Otherwise the panel jumps straight there.
            For i = TopLoop To pnlTop Step 10
                pnlVarsScroll.Top = i
            Next

            ' Lands exactly on the target, since the step of 10 can stop short of it.
            pnlVarsScroll.Top = pnlTop

        Catch
        End Try
    End Sub

    Public Sub HighLightVarsButton(ByVal sender As but_ListButton, ByVal status As Boolean)

        Select Case status
            Case True
                sender.HLState = True
                sender.ForeColor = Skin.Editor.VarsEditor.SelectedForeColor
                sender.AuxForeColor = Skin.Editor.VarsEditor.SelectedAuxForeColor
            Case False
                sender.HLState = False
                sender.ForeColor = Skin.Editor.VarsEditor.ForeColor
                sender.AuxForeColor = Skin.Editor.VarsEditor.AuxForeColor
        End Select

    End Sub

End Module
