Imports daltaRa.BusinessLayer
Imports daltaRa.BusinessLayer.Helper
Imports daltaRa.Common
Imports daltaRa.PresentationLayer.Commands
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Tasks.Common

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New
#Region " Variables Declararations"

    'Left side buttons

    'Replacement for Grp but arrangement for Workflow Taskbuttons
#End Region

#Region " Workflow Edit Variables"

    'Right Tasklist buttons

    'Vars list buttons

#End Region

    ''' <summary>
    ''' Builds one audit text for the current Audit_Type and reports it. Unlisted types return
    ''' without reporting. Any error is swallowed so auditing never interrupts the edit.
    ''' </summary>
    Private Sub WriteAudit(Optional ByVal pos1 As Integer = -1,
                                Optional ByVal pos2 As Integer = -1,
                                Optional ByVal taskName As String = "")
        Try
            Dim str As String = String.Empty
            Dim hdr As String = String.Empty
            Dim hdrL As Integer = 26
            Dim hdrLDetail As Integer = 30
            Select Case Audit_Type
                Case WFlowEditType.DeleteGroup
                    hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1} Deleted:".PadRight(hdrL)
                    ' MaxTasks is the index of the last task, not a count, so the loop is
                    ' inclusive.
                    For i As Integer = 0 To SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks
                        If i = 0 Then
                            str &= $"{hdr} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                        Else
                            ' Follow-on lines are indented by the audit padding plus the
                            ' 26-character header, so each bracketed name lines up under the first
                            ' one.
                            str &= $"{vbCrLf}{Space(SysAudit.padding + hdrL)} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                        End If
                    Next
                    Exit Select
                Case WFlowEditType.AddGroup
                    hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1} Appended:".PadRight(hdrL)
                    For i As Integer = 0 To SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks
                        If i = 0 Then
                            str &= $"{hdr} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                        Else
                            str &= $"{vbCrLf}{Space(SysAudit.padding + hdrL)} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                        End If
                    Next
                    Exit Select
                Case WFlowEditType.InsertGroup
                    hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1} Inserted:".PadRight(hdrL)
                    For i As Integer = 0 To SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks
                        If i = 0 Then
                            str &= $"{hdr} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                        Else
                            str &= $"{vbCrLf}{Space(SysAudit.padding + hdrL)} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                        End If
                    Next
                    Exit Select
                Case WFlowEditType.DuplicateGroup
                    ' The copy is read from the last group, and the header's "TG" number is the
                    ' group count, i.e. the 1-based number of that last group.
                    Dim count As Object = EditWorkFlow.TaskGroups.Count
                    hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1} Duplicated to TG {count} "
                    ' The bound comes from the source group's MaxTasks, which assumes the copy has
                    ' the same number of tasks.
                    For i As Integer = 0 To SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks
                        Dim obj As Object = EditWorkFlow.TaskGroups.Item(EditWorkFlow.TaskGroups.Count - 1).Tasks(i).Name
                        If i = 0 Then
                            str &= $"{hdr} [{obj}]"
                        Else
                            str &= $",{vbCrLf}[{obj}]"
                        End If
                    Next
                    Exit Select
                Case WFlowEditType.EditGroup
                    If TaskGroupChanged() Then
                        hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1} Changed From:".PadRight(hdrL)
                        For i As Integer = 0 To editTaskList.Count - 1
                            If i = 0 Then
                                str &= $"{hdr} [{editTaskList.Item(i)}]"
                            Else
                                str &= $"{vbCrLf}{Space(SysAudit.padding + hdrL)} [{editTaskList.Item(i)}]"
                            End If
                        Next
                        For i As Integer = 0 To SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks
                            If i = 0 Then
                                str &= $"{vbCrLf}{Space(SysAudit.padding)}{"To:".PadLeft(hdrL)} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                            Else
                                str &= $"{vbCrLf}{Space(SysAudit.padding + hdrL)} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name}]"
                            End If
                        Next
                    End If
                Case WFlowEditType.MoveDown, WFlowEditType.MoveUp
                    str = $"Task Group {SystemSettings.ActiveEditGroup + 1} moved from position {pos1 + 1} to position {pos2 + 1}"
                    Exit Select
                Case WFlowEditType.AddTask
                    hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1}, Task {pos1 + 1} Appended:".PadRight(hdrLDetail)
                    ' The header above already used pos1 + 1 as passed, so a default of -1 reads
                    ' as task 0 there; the lookup then uses index 0.
                    If pos1 = -1 Then pos1 = 0
                    str &= $"{hdr} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(pos1).Name}]"
                Case WFlowEditType.InsertTask
                    hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1}, Task {pos1 + 1} Inserted:".PadRight(hdrLDetail)
                    If pos1 = -1 Then pos1 = 0
                    str &= $"{hdr} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(pos1).Name}]"
                Case WFlowEditType.DeleteTask
                    hdr = $"Task Group {SystemSettings.ActiveEditGroup + 1}, Task {pos1 + 1} Deleted:".PadRight(hdrLDetail)
                    If pos1 = -1 Then pos1 = 0
                    Dim cnt As Integer = EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks.Count
                    If cnt > 0 Then
                        ' When pos1 equals the remaining count it points one past the end;
                        ' stepping back keeps the index in range.
                        If cnt = pos1 Then pos1 -= 1
                        str &= $"{hdr} [{EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(pos1).Name}]"
                    Else
                        ' An emptied group has no task left to name, so the name comes from the
                        ' newest undo entry, or else from taskName.
                        If SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Count > 0 Then
                            str &= $"{hdr} [{SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Item(SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Count - 1).Undotask}]"
                        Else
                            str &= $"{hdr} [{taskName}]"
                        End If
                    End If
                Case Else
                    Exit Sub
            End Select

            AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.WorkflowEdited.ToString, str)
        Catch otherEx As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Differing task counts mean a change. With equal counts, names are compared position by
    ''' position, so a reorder also counts as a change.
    ''' </summary>
    Private Function TaskGroupChanged() As Boolean
        If editTaskList.Count - 1 <> SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks Then Return True

        For i As Integer = 0 To SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks
            If EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks(i).Name <> editTaskList.Item(i) Then Return True
        Next
        Return False
    End Function
    ''' -- Button scroll wheel event capture + routing ---
    Private Sub ScrollMouse(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        ' A wheel notch of 120 becomes a step of 60.
        Dim Delta As Integer = CInt(e.Delta / 2)

        ' whats visible??
        Select Case Edit_Mode
            Case EditMode.None,
                 EditMode.GroupSelected

                SysTools.DoScrollGesture(sender, NumberOfButs, VisibleButs, pnlScroll, pnlScrollHolder, UpArrow, DwnArrow, Delta)

            Case EditMode.TaskGroupEdit
                SysTools.DoScrollGesture(sender, NumberOfListButs + 1, VisibleButs, pnlListScroll, pnlListScrollHolder, ListUpArrow, ListDwnArrow, Delta)

            Case EditMode.VarsEdit
                Try
                    SysTools.DoScrollGesture(sender, VisibleVarsButsCount, EditorVariables.VisibleVarsButs, pnlVarsScroll, pnlVarsScrollHolder, VarsUpArrow, VarsDwnArrow, Delta)
                Catch
                End Try
            ' In this mode the wheel is ignored.
            Case EditMode.VarsGroupSelect

        End Select

    End Sub
    Private Sub ScrollGesture(sender As Object, XVal As Single, YVal As Single)
        ' Gestures on this panel are ignored while variables are being edited.
        If Not (Edit_Mode = EditMode.VarsEdit) Then SysTools.DoScrollGesture(sender, NumberOfButs, VisibleButs, pnlScroll, pnlScrollHolder, UpArrow, DwnArrow, YVal)
    End Sub

    Public Sub ScrollListGesture(sender As Object, xVal As Single, YVal As Single)
        If pnlListScroll IsNot Nothing Then SysTools.DoScrollGesture(sender, NumberOfListButs + 1, VisibleButs, pnlListScroll, pnlListScrollHolder, ListUpArrow, ListDwnArrow, YVal)
    End Sub

    Private Sub ScrollListReleased(sender As Object, e As MouseEventArgs)
        ' Releasing a drag returns the button index now at the top, and the arrows are reset from
        ' it.
        ListTopBut = SysTools.DoScrollReleasedList(ButTaskList, pnlListScroll, NumberOfListButs - 1)
        SetListArrows(ListTopBut)
    End Sub


    Private Sub ScrollGroupedListReleased(sender As Object, e As MouseEventArgs)
        ListTopBut = SysTools.DoScrollReleasedGroupedList(But_GroupedTaskList, butTaskListHeader, pnlTasks, pnlListScroll, categoryOrder)
        SetGroupedListArrows()
    End Sub

    Private Sub ScrollVarsGesture(sender As Object, xVal As Single, YVal As Single)
        SysTools.DoScrollGesture(sender, VisibleVarsButsCount(), EditorVariables.VisibleVarsButs, pnlVarsScroll, pnlVarsScrollHolder, VarsUpArrow, VarsDwnArrow, YVal)
    End Sub

    Private Sub ScrollVarsReleased(sender As Object, e As MouseEventArgs)
        ' PrevVarsTopBut is kept equal to the new top so the parameter screen refresh sees the
        ' same position.
        EditorVariables.VarsTopBut = SysTools.DoScrollReleasedVars(butVars, pnlVarsScroll, EditorVariables.NumberOfVarsButs - 1)
        PrevVarsTopBut = EditorVariables.VarsTopBut
        SetVarsArrows()
    End Sub

    ''' <summary>
    ''' Up is enabled while the top index is above 0. Down is enabled while the last visible index
    ''' is below NoButs. E.g. top 3, 5 visible, NoButs 8: 3 + 5 - 1 = 7 &lt; 8, so down stays
    ''' enabled.
    ''' </summary>
    Private Sub SetArrows(ByVal TheTopBut As Integer,
                                    ByVal VisButs As Integer,
                                    ByVal NoButs As Integer,
                                    ByRef UArrow As but_IndentedRound,
                                    ByRef DArrow As but_IndentedRound)
        If TheTopBut > 0 Then UArrow.Enabled = True Else UArrow.Enabled = False
        If TheTopBut + VisButs - 1 < NoButs Then DArrow.Enabled = True Else DArrow.Enabled = False
    End Sub
    Private Sub SetTaskArrows()
        ' Uses pixel positions rather than button indices, so it stays correct after a drag leaves
        ' the panel between buttons.
        If pnlScroll.Top < 0 Then UpArrow.Enabled = True Else UpArrow.Enabled = False
        If pnlScroll.Top + pnlScroll.Height > pnlScrollHolder.Height Then DwnArrow.Enabled = True Else DwnArrow.Enabled = False
    End Sub

    Private Sub SetListArrows(topbut As Integer)
        If ListTopBut > 0 Then ListUpArrow.Enabled = True Else ListUpArrow.Enabled = False
        If ListTopBut + (VisibleListButs - 1) < NumberOfListButs Then ListDwnArrow.Enabled = True Else ListDwnArrow.Enabled = False
    End Sub

    Private Sub SetGroupedListArrows()
        If pnlListScroll.Top < 0 Then ListUpArrow.Enabled = True Else ListUpArrow.Enabled = False
        ' Top is 0 or negative, so its absolute value is the scrolled distance; down stays enabled
        ' while content still extends below the holder.
        If Math.Abs(pnlListScroll.Top) + pnlListScrollHolder.Height < pnlListScroll.Height Then ListDwnArrow.Enabled = True Else ListDwnArrow.Enabled = False
    End Sub
    Private Sub SetVarsArrows()
        If EditorVariables.VarsTopBut > 1 Then VarsUpArrow.Enabled = True Else VarsUpArrow.Enabled = False
        If EditorVariables.VarsTopBut + (EditorVariables.VisibleVarsButs - 1) < VisibleVarsButsCount() Then VarsDwnArrow.Enabled = True Else VarsDwnArrow.Enabled = False
    End Sub

    Private Sub UPArrow_Click(sender As Object, e As EventArgs)
        ' Within 1.3 task heights of the top it snaps to 0 rather than leaving a small step. E.g.
        ' TaskHeight 50 gives 65, so Top -60 snaps to 0 and Top -100 moves to -50.
        If pnlScroll.Top + (SystemSettings.TaskHeight * 1.3) >= 0 Then
            pnlScroll.Top = 0
            UpArrow.Enabled = False
        Else
            pnlScroll.Top = pnlScroll.Top + SystemSettings.TaskHeight
        End If
        DwnArrow.Enabled = True
    End Sub

    Private Sub DWNArrow_Click(sender As Object, e As EventArgs)
        ' Near the bottom it snaps so the content's bottom is flush with the holder. E.g. holder
        ' 400, panel 1000 gives Top -600.
        If pnlScroll.Height + pnlScroll.Top - (SystemSettings.TaskHeight * 1.3) < pnlScrollHolder.Height Then
            pnlScroll.Top = -1 * (pnlScroll.Height - pnlScrollHolder.Height)
            DwnArrow.Enabled = False
        Else
            pnlScroll.Top = pnlScroll.Top - SystemSettings.TaskHeight
        End If
        UpArrow.Enabled = True
    End Sub

    Private Sub DWNListArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ListTopBut + VisibleButs - 1 < NumberOfListButs Then
            ListDwnArrow.Enabled = True
            ListTopBut += 1
            ' A negative Top equal to the button's own Top puts that button at the top of the
            ' holder.
            pnlListScroll.Top = -1 * ButTaskList.Item(ListTopBut).Top
        End If
        SetArrows(ListTopBut, VisibleListButs, NumberOfListButs, ListUpArrow, ListDwnArrow)
    End Sub

    Private Sub UpListArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ListTopBut > 0 Then
            ListUpArrow.Enabled = True
            ListTopBut -= 1
            pnlListScroll.Top = -1 * ButTaskList.Item(ListTopBut).Top
        End If
        SetArrows(ListTopBut, VisibleListButs, NumberOfListButs, ListUpArrow, ListDwnArrow)
    End Sub

    Private Sub DWNListGroupedArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' vis is the lowest allowed Top. E.g. holder 300, content 800 gives -500, and each step of
        ' ListButHeight is clamped to it.
        Dim vis As Single = pnlListScrollHolder.Height - pnlListScroll.Height
        If pnlListScroll.Top > vis Then
            pnlListScroll.Top -= ListButHeight
            If pnlListScroll.Top < vis Then pnlListScroll.Top = vis
        End If
        SetGroupedListArrows()
    End Sub

    Private Sub UpListGroupedArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If pnlListScroll.Top < 0 Then
            ' Clamped so the list never scrolls above its first row.
            pnlListScroll.Top += ListButHeight
            If pnlListScroll.Top > 0 Then pnlListScroll.Top = 0
        End If
        SetGroupedListArrows()
    End Sub


    Private Sub DWNVarsArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If EditorVariables.VarsTopBut + EditorVariables.VisibleVarsButs - 1 < EditorVariables.NumberOfVarsButs Then
            VarsDwnArrow.Enabled = True
            EditorVariables.VarsTopBut += 1
            PrevVarsTopBut = EditorVariables.VarsTopBut
            pnlVarsScroll.Top = -1 * butVars.Item(EditorVariables.VarsTopBut).Top
        End If
        SetVarsArrows()
    End Sub

    Private Sub UpVarsArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If EditorVariables.VarsTopBut > 0 Then
            VarsUpArrow.Enabled = True
            EditorVariables.VarsTopBut -= 1
            PrevVarsTopBut = EditorVariables.VarsTopBut
            pnlVarsScroll.Top = -1 * butVars.Item(EditorVariables.VarsTopBut).Top
        End If
        SetVarsArrows()
    End Sub

    ''' <summary>
    ''' Undo pops only the newest entry for the active group. "A" (appended) and "I" (inserted) are
    ''' undone by deleting the task at the stored position, and "D" by re-adding the named task. An
    ''' exception anywhere is swallowed, so a failed undo may already have consumed the entry.
    ''' </summary>
    Private Sub UndoTaskList(ByVal sender As Object, ByVal e As EventArgs)
        Try

            If SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Count > 0 Then
                Dim UndoState As TaskUndo
                UndoState = SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Item(SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Count - 1)
                Dim undoType As String = UndoState.UndoType
                Dim undoTaskNo As Integer = UndoState.UndoPos
                Dim undoTask As String = UndoState.Undotask

                ''-- prepare a shallow clone of the active wf task panel that can be used in memory,
                ''   if needed, to create an identical task record (when the undo is handled)
                Dim currentTaskSettings As New wfTaskBase
                ' The stored task settings are copied only when the entry carries a TaskID;
                ' otherwise an empty wfTaskBase is passed on.
                If Not IsNothing(UndoState.UndoTaskData.TaskID) Then currentTaskSettings.ShallowClone(UndoState.UndoTaskData)
                ' The entry is removed before it is replayed, so the buttons refresh from the
                ' shortened list even if the replay throws.
                SysGroupData(SystemSettings.ActiveEditGroup).UndoList.RemoveAt(SysGroupData(SystemSettings.ActiveEditGroup).UndoList.Count - 1)
                UpdateUndoTaskListButs()

                Dim ndx As Integer = -1

                Select Case undoType
                    Case "A"

                        selected_WFTask = TaskBut(SystemSettings.ActiveEditGroup).Item(undoTaskNo)
                        Do_DeleteTask(False, currentTaskSettings, undoTask)

                    Case "I"

                        selected_WFTask = TaskBut(SystemSettings.ActiveEditGroup).Item(undoTaskNo)
                        Do_DeleteTask(False, currentTaskSettings, "")

                    Case "D"
                        ndx = GetListIndexFromName(undoTask)
                        ' If the deleted task's name no longer matches any list button, the entry
                        ' is dropped and nothing is restored.
                        If Not ndx = -1 Then
                            selected_ListTask = ButTaskList.Item(ndx)

                            ' A position past MaxTasks means the deleted task was the last one, so
                            ' it is appended; otherwise it is inserted before the task now at that
                            ' position.
                            If undoTaskNo > SysGroupData(SystemSettings.ActiveEditGroup).MaxTasks Then
                                Do_AddTask(False, currentTaskSettings)
                            Else
                                selected_WFTask = TaskBut(SystemSettings.ActiveEditGroup).Item(undoTaskNo)
                                Do_InsertTask(False, WFlowEditType.InsertTask, "", "")
                            End If
                        End If

                    Case Else
                End Select

            Else
                UpdateUndoTaskListButs()
                butUndo.Update()
                Return
            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' FunctionIndex is read as "category.sub". Category headers always count: a Category data
    ''' type, no dot, or a sub part of "0" (e.g. "3" or "3.0"). Any other row counts only when
    ''' expanded or in category "0", and only if not hidden.
    ''' </summary>
    Private Function VisibleVarsButsCount() As Integer

        Dim ivisible As Integer = 0
        Dim catSplit() As String
        For i As Integer = 0 To TaskVariables.Count - 1
            catSplit = Split(TaskVariables.Item(i).FunctionIndex.ToString, ".")
            Dim findCat As Boolean = False
            If TaskVariables.Item(i).DataType = EnumDataType.Category _
                Or catSplit.Count = 1 _
                Or (catSplit.Count > 1 AndAlso catSplit(1) = "0") Then findCat = True

            If findCat Then
                ivisible += 1
            ElseIf findCat _
                Or TaskVariables.Item(i).IsExpanded _
                Or catSplit(0) = "0" Then
                If TaskVariables.Item(i).IsHidden = False Then ivisible += 1
            End If
        Next
        Return ivisible
    End Function

    Private Function GetListIndexFromName(taskName As String) As Integer
        ' Both sides are passed through Unify before comparing; the first match wins, and -1 means
        ' no match.
        taskName = SysTools.Unify(taskName)
        For k As Integer = 0 To ButTaskList.Count - 1
            If SysTools.Unify(ButTaskList.Item(k).Text) = taskName Then Return k
        Next
        Return -1
    End Function
    '''---- Redirect Calls from child classes
    Private Sub Notes(sender As Object, e As EventArgs)
        ' The visit is audited before the dialog opens. The note is for ActiveEditTask within
        ' ActiveEditGroup, and sender must expose Text.
        Call AuditTrailsModel.ReportAction("Navigate", "Workflow", EnumAuditEventLabel.Notes.ToString, sender.Text)
        If GlobalForms.nt IsNot Nothing Then GlobalForms.nt.Dispose()
        GlobalForms.nt = New Note
        GlobalForms.nt.LoadForm(Me, EditWorkFlow.TaskGroups.Item(SystemSettings.ActiveEditGroup).Tasks.Item(SystemSettings.ActiveEditTask))
        GlobalForms.nt.ShowDialog(Me)


    End Sub
End Class
