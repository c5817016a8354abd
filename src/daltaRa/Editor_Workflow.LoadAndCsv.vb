Imports daltaRa.Common
Imports daltaRa.Sampler
Imports daltaRa.Workflow
Imports daltaRa.Tasks.Common
Imports daltaRa.Commands
Imports daltaRa.Presentation.Views
Imports daltaRa.Data
Imports daltaRa.PresentationLayer.Models

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form


    Private Sub Workflow_Editor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SysTools.SetPos(Me)
        Me.Show()
        Me.BringToFront()
        Transition.fade_in(Me)

        Dim ToEdit As Boolean = False
        Dim newWorkflow As Boolean = False

        ' force workflow to be editted
        EditWorkFlow = New wfWorkflow
        ' Without the permission, the form closes and is disposed before any workflow is loaded.
        If Not Authority.IsAuthorised(EnumPermission.OpenWorkflows) Then

            'User not authorised to open workflows so just close the form
            m_viewController = New WorkflowEditViewController(SysData.DataContext)
            SysTools.WaitDisplay(Me, False)
            Messages.DispMsg(Authority.GetNotAuthorisedMessage("open workflows"), "OK", Nothing)
            ' Inside Load: the page closes once its Load is over, and ShowDialog returns.
            Me.BeginInvoke(New MethodInvoker(AddressOf CloseMe))
            Exit Sub

        End If

        ' A workflow passed to LoadForm skips every database and recovery load.
        If IsNothing(PreLoadedWorkflow) Then
            m_viewController = New WorkflowEditViewController(SysData.DataContext)

            If isWFRecovery Then

                'If WF Recover Then Convert to Workflow

                If LoadRecoveryWorkflow() = False Then

                    SysTools.WaitDisplay(Me, False)

                    ' The generic message is shown only when LoadError is empty. Either way, the
                    ' form closes afterwards.
                    If EditWorkFlow.LoadError = String.Empty Then

                        'Load Error
                        dialogMessage = String.Empty
                        dialogReply = DialogResult.None
                        Messages.DispMsg("Recovered Workflow could not be loaded or was not found", "OK|Configure Accessories", Nothing)
                        While dialogMessage = String.Empty And dialogReply = DialogResult.None
                            ' stop here until reply is clicked
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        ' The reply is compared with the upper-cased label, so it only matches an
                        ' upper-case reply.
                        If dialogMessage = "Configure Accessories".ToUpper Then

                            AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Configure_Accessories_Form.ToString)

                            Dim f = New Deck_Accessories()
                            f.LoadForm()
                            If Header_new IsNot Nothing Then
                                Header_new.Hide()
                            End If
                            f.ShowDialog()

                        End If
                    End If


                    ' Inside Load: the page closes once its Load is over, and ShowDialog returns.
                    Me.BeginInvoke(New MethodInvoker(AddressOf CloseMe))
                    Exit Sub

                Else

                    ' " (Recovered)" is appended only once. For example, "Prep A" becomes "Prep A
                    ' (Recovered)". An unnamed workflow gets a unique recovered name.
                    If EditWorkFlow.Name <> String.Empty Then
                        If EditWorkFlow.Name.EndsWith(" (Recovered)") = False Then
                            EditWorkFlow.Name = EditWorkFlow.Name & " (Recovered)"
                        End If
                    Else
                        EditWorkFlow.Name = GetUniqueRecoveredName()
                    End If

                    m_workflowName = EditWorkFlow.Name

                End If

            Else

                If m_Mode = EditorMode.FromRun Or m_Mode = EditorMode.ViewFromRun Then

                    If LoadRunWorkflow() = False Then
                        ' load error

                        SysTools.WaitDisplay(Me, False)

                        If EditWorkFlow.LoadError = String.Empty Then

                            'Load Error
                            dialogMessage = String.Empty
                            dialogReply = DialogResult.None
                            Messages.DispMsg("Active Workflow could not be loaded or was not found", "OK|Configure Accessories", Nothing)
                            While dialogMessage = String.Empty And dialogReply = DialogResult.None
                                ' stop here until reply is clicked
                                System.Windows.Forms.Application.DoEvents()
                            End While
                            If dialogMessage = "Configure Accessories".ToUpper Then

                                AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Configure_Accessories_Form.ToString)

                                Dim f = New Deck_Accessories()
                                f.LoadForm()
                                If Header_new IsNot Nothing Then
                                    Header_new.Hide()
                                End If
                                f.ShowDialog()

                            End If
                        End If

                        ' Inside Load: the page closes once its Load is over, and ShowDialog returns.
                        Me.BeginInvoke(New MethodInvoker(AddressOf CloseMe))
                        Exit Sub

                    End If

                Else 'from wf datbase tables

                    If m_Mode = EditorMode.ViewFromWFRunDB Or m_Mode = EditorMode.ViewFromRecoverWF Then

                        Dim aWorkflow As wfWorkflow = m_viewController.LoadWorkflowFromWFRunDatabase(m_workflowRunID)
                        If LoadWorkflow(aWorkflow, newWorkflow) = False Then
                            'Workflow load error
                            SysTools.WaitDisplay(Me, False)
                            ' The not-found message is shown only when there is no LoadError and
                            ' newWorkflow is still False after the load.
                            If EditWorkFlow.LoadError = String.Empty And newWorkflow = False Then
                                Messages.DispMsg(String.Format("Workflow named: '{0}' could not be found", m_workflowName), "OK", Nothing)
                            End If
                            ' Inside Load: the page closes once its Load is over, and ShowDialog returns.
                            Me.BeginInvoke(New MethodInvoker(AddressOf CloseMe))
                            Exit Sub
                        End If

                    Else

                        'load workflow from database
                        If m_workflowName <> "" Then

                            If LoadWorkflow(m_workflowName, newWorkflow) = False Then

                                SysTools.WaitDisplay(Me, False)
                                If EditWorkFlow.LoadError = String.Empty And newWorkflow = False Then
                                    Messages.DispMsg(String.Format("Workflow named: '{0}' could not be found", m_workflowName), "OK", Nothing)
                                End If
                                ' Inside Load: the page closes once its Load is over, and ShowDialog returns.
                                Me.BeginInvoke(New MethodInvoker(AddressOf CloseMe))
                                Exit Sub

                            End If

                        Else

                            'new workflow
                            If m_workflowName = "" Then EditWorkFlow.ResetWFRacks()

                        End If

                    End If
                End If

            End If
        Else
            EditWorkFlow = PreLoadedWorkflow
        End If

        ' Slot 0 is filled with Nothing so real deck groups start at index 1. The import loop and
        ' the saved relationship indexes rely on this.
        If EditWorkFlow.DeckGroups.Count = 0 Then
            EditWorkFlow.DeckGroups.Insert(0, Nothing)
        End If

        If Not EditWorkFlow Is Nothing Then ToEdit = True

        SetTaskDeckGroups(EditWorkFlow)

        pnlScrollHolder.Visible = True
        Edit_Mode = EditMode.None

        SetTaskArrows()
        UpdatePageMenu()
        PageMenu = "Workflow Editor"
        Global.daltaRa.Header_New.ShowPageHelp(PageMenu)

        SetHeaderText(m_workflowName)
        ImportSavedRelationshipsFromWorkflow()

        If ToEdit = True Then
            DisplayWaitMessge("Validating workflow: " & m_workflowName)
            ValidateMe()
        End If

        SysTools.WaitDisplay(Me, False)

        UpdateTaskGroupFuncMenu()
        DisableForm()


        ' An unnamed (new) workflow starts as if the first bottom menu button had been clicked.
        If m_workflowName = "" Then ButBottomMenu_Click(but_BottomMenu(0), Nothing)

        ShowtaskGroupdata()

        SysTools.WaitDisplay(Me, False)

        ' An accessory mismatch found on load opens Deck Display, which is menu entry 4.
        If EditWorkFlow.accessoriesToConfirmOnWFLoadMisMatch.Length > 0 Then
            PageMenu_Click_New(but_Menu(4), Nothing)
        End If

    End Sub


    Public Sub ButVarsHeader_Click(ByVal sender As but_ListButton, ByVal e As System.EventArgs)

        ' Tag holds the index into TaskVariables for this header.
        Dim indx As Integer = sender.Tag
        Dim functionIndex As Integer = CType(sender(0), EditorVariables.VarsInfo).functionIndex

        If TaskVariables(indx).IsExpanded Then
            EditorVariables.CollapseSubgroup(sender)
            expanded_VariableGoups -= 1
            ' Collapsing restores the top button position recorded at the last expand.
            EditorVariables.VarsTopBut = PrevVarsTopBut
        Else
            ' Task variables are adjusted only when this editor is the active form and the task
            ' has a BaseClass.
            If AppGlobals.ActiveForm.Name = "Workflow_Editor" Then

                Dim t As wfTaskBase = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask)
                If Not IsNothing(t.BaseClass) Then
                    Dim b As String = t.BaseClass.ToUpper
                    AdjustTask.Variables(t, b, functionIndex)
                End If

            End If

            EditorVariables.ExpandSubgroup(sender)
            expanded_VariableGoups += 1
            PrevVarsTopBut = EditorVariables.VarsTopBut
        End If

        SetVarsArrows()

    End Sub

#Region "IFormDisplay Members"

    Public Sub CloseMe()

        Me.Close()
        Me.Dispose()

    End Sub

    Public Sub LoadFormWithWorkflowRunID(workflowRunId As String, Optional recoverWF As Boolean = False)

        m_workflowRunID = workflowRunId
        If recoverWF Then
            ' Run-database loads pass an empty name, and the mode chooses between recovery view
            ' and run view.
            LoadForm("", , EditorMode.ViewFromRecoverWF)
        Else
            LoadForm("", , EditorMode.ViewFromWFRunDB)
        End If

    End Sub

    Public Sub LoadForm(Optional ByVal workflowName As String = "", Optional wf As wfWorkflow = Nothing, Optional Mode As EditorMode = EditorMode.Edit)

        Me.Cursor = AppGlobals.CursorType

        PreLoadedWorkflow = wf

        needToSave = False

        isWFRecovery = False
        ' This sentinel name selects the recovery path. A recovered workflow is marked unsaved, so
        ' export is refused until it is saved.
        If workflowName = "~#recovery#~" Then
            isWFRecovery = True
            workflowName = "Recovered Workflow"
            needToSave = True
        End If

        SelectedGroup = -1
        PrevSelectedGroup = -1

        m_workflowName = workflowName
        m_Mode = Mode

        InitializeGlobalData()

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        PageMenu = "Workflow Editor"

        Me.Visible = False

        Global.daltaRa.Header_New.SetSize_New(Me, False, True, True)
        TaskGroup_Max = -1
        Me.Visible = False
        Me.Opacity = 0
        DrawHeader_New()

        DisplayPageMenu()
        TasKButHeight = TaskHeight - TaskSpacing

        SystemSettings.Init()
        DrawWorkFlowEditor()
        DisplayTaskGroupFuncMenu()
        DrawSkipMessage()
        GroupColors.LoadColors()

        ActiveEditGroup = -1
        Prev_ActiveEditGroup = -1
        CommandBase.ProcessMode = EnumProcessMode.Edit
        Edit_Mode = EditMode.None

        UpdatePageMenu()
        UpdateTaskGroupFuncMenu()
        LoadHelpButton()

        ' Relationships left from a previously opened workflow are cleared here. Load then imports
        ' the ones saved in this workflow.
        SavedRelationships.Instance.Clear()
        AppGlobals.loadedWorkflowHasSampleTableRelationships = False

        RunCommands.ConnectToDaltara(False, False, False, True)
        Me.Enabled = True

    End Sub


    Private Sub DisplayPageMenu()

        'Parts;
        '1st = display or not display (if just 0 or 1 use default);
        '2nd = button name;
        '3rd = button image name (default);
        '4th = button back color;
        '5 = button index;

        MenuArray(0) = "1,Error List,,Blue," & (0).ToString
        'deprecated
        MenuArray(1) = "1,Validate,ValidON,Blue," & (0).ToString
        MenuArray(2) = "1,Save,,Blue," & (19).ToString
        MenuArray(3) = "1,Run,,Blue," & (20).ToString
        MenuArray(4) = "1,Deck Display,,Blue," & (0).ToString
        ' The Approve and View Signatures entries get display flag "1" only when electronic
        ' signatures are enabled.
        Dim strEnabled As String = "0"

        If SysData.UofW.Settings.GetSingle("Electronic_Signatures").BoolValue Then strEnabled = "1"

        MenuArray(5) = strEnabled & ",Approve,Approve,Blue," & (12).ToString
        MenuArray(6) = strEnabled & ",View Signatures,ViewSignatures,Blue," & (13).ToString

        ' but_Menu indexes follow MenuArray positions, which ManageApproveButtonState and Load
        ' rely on (5 Approve, 6 View Signatures, 4 Deck Display).
        DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
        Dim isFirstTimeSave As Boolean = False
        ManageApproveButtonState(isFirstTimeSave)
        ' The help index is taken from the second field of the Error List entry.
        but_Menu(0).HelpIndex = MenuArray(0).Split(CChar(","))(1)

    End Sub
    'True means User appraised/signed WF. False means not.
    Public Sub ManageApproveButtonState(Optional ByVal isFirstTimeWorkflowSave As Object = False)
        'Duplicate or modificatiion of existing wf: unless there were signatures before, this is "new"
        'so there is nothing to view

        If SysData.UofW.Settings.GetSingle("Electronic_Signatures").BoolValue Then
            ' Both signature buttons are always visible. Only their Enabled state changes.
            but_Menu(5).Enabled = True
            but_Menu(5).Visible = True
            'there were no signed signatures
            If isFirstTimeWorkflowSave Then
                but_Menu(6).Enabled = False
                but_Menu(6).Visible = True
            Else

                ' An unnamed workflow has no stored signatures, so both buttons are disabled.
                If m_workflowName = "" Then
                    'No signatures and approve button should be there but disabled
                    but_Menu(5).Enabled = False
                    but_Menu(5).Visible = True
                    but_Menu(6).Enabled = False
                    but_Menu(6).Visible = True
                Else
                    Dim currentworkflowdto As Database.DbWorkflow = SysData.UofW.Workflows.GetSingleByName(m_workflowName)
                    ' If no stored workflow has this name, View Signatures keeps its previous
                    ' state.
                    If Not IsNothing(currentworkflowdto) Then
                        Dim elects As System.Collections.Generic.List(Of ElectronicSignatures.SignEvent) = _
                            daltaRa.ElectronicSignatures.SigningManager.GetFilteredSignEventsFromDatabase(currentworkflowdto.WorkflowID, 0, 0)
                        ' View Signatures is enabled only when sign events exist for this
                        ' workflow.
                        If elects.Count > 0 Then
                            but_Menu(6).Enabled = True
                            but_Menu(6).Visible = True
                        Else
                            but_Menu(6).Enabled = False
                            but_Menu(6).Visible = True
                        End If
                    End If
                End If
            End If
        Else
            'No signatures and approve button should be there but disabled
            but_Menu(5).Enabled = False
            but_Menu(5).Visible = True
            but_Menu(6).Enabled = False
            but_Menu(6).Visible = True
        End If

    End Sub

    Public Sub ImportSavedRelationshipsFromWorkflow()

        Dim myRelData As New Editor_SampleGroups.RelationshipData, myRelDataList As New List(Of Editor_SampleGroups.RelationshipData)
        Dim savedList As New List(Of String)(EditWorkFlow.Get_SampleTableRelationships())

        Dim DGroup As wfDeckGroup = Nothing, Idx As Integer = savedList.Count - 1
        Dim DGIdx As Integer = -1, DGName As String = ""

        For p As Integer = 0 To Idx
            ' Each saved entry holds "input,output" deck group indexes. For example, "2,5" links
            ' group 2 as input to group 5 as output.
            DGIdx = Convert.ToInt32(savedList(p).Split(","c)(0))
            DGroup = EditWorkFlow.DeckGroups(DGIdx)
            ' A group with no name is shown by its StrGroupIndex.
            DGName = IIf(DGroup.Name.Length > 0, DGroup.Name, DGroup.StrGroupIndex)
            myRelData.PopulateIn(DGName, DGIdx, GroupColors.GetGroupColor(DGIdx))

            DGIdx = Convert.ToInt32(savedList(p).Split(","c)(1))
            DGroup = EditWorkFlow.DeckGroups(DGIdx)
            DGName = IIf(DGroup.Name.Length > 0, DGroup.Name, DGroup.StrGroupIndex)
            myRelData.PopulateOut(DGName, DGIdx, GroupColors.GetGroupColor(DGIdx))

            ' A copy is added because myRelData is reused and cleared for the next entry.
            Dim myRelData2 As New Editor_SampleGroups.RelationshipData
            With myRelData2
                .m_groupName_in = myRelData.m_groupName_in
                .m_groupIndex_in = myRelData.m_groupIndex_in
                .m_groupColor_in = myRelData.m_groupColor_in
                .m_groupName_out = myRelData.m_groupName_out
                .m_groupIndex_out = myRelData.m_groupIndex_out
                .m_groupColor_out = myRelData.m_groupColor_out
            End With
            myRelDataList.Add(myRelData2)

            myRelData.Clear()
        Next

        ' An empty saved list leaves SavedRelationships as LoadForm cleared it.
        If myRelDataList.Count > 0 Then
            SavedRelationships.Instance.Set_(myRelDataList)
        End If

    End Sub

    Friend Function ImportCSV_ToSampleTableList() As Boolean

        Dim numSampleRelationshipsUpdated As Integer = 0
        Dim dgInput As wfDeckGroup = Nothing, dgOutput As wfDeckGroup = Nothing, dgTarget As wfDeckGroup = Nothing

        Dim err As String = ""

        ' The current table is handed over as export rows before the import, so the import sees
        ' the present sample data.
        SampleTable.Instance.SetExportRows(GetSampleDataFromSampleTable(False))

        If SampleTable.Instance.ImportFromCSV(err, m_workflowName) Then

            Dim numRowsToImport As Object = SampleTable.Instance.GetImportRowsCount

            Dim myRelData As New Editor_SampleGroups.RelationshipData, myRelDataList As New List(Of Editor_SampleGroups.RelationshipData)

            Dim in_groupName As Object = "", out_groupName As Object = "", in_groupIndex As Object = "", out_groupIndex As Object = ""
            Dim in_vialPosition As Integer = -1, out_vialPosition As Integer = -1

            Dim DGroupName_input As String = "", DGroupName_output As String = ""
            Dim foundInputVial As Boolean = False, foundOutputVial As Boolean = False, tgtDeckGroupFnd As Boolean = False
            Dim DGroupName_target As String = ""
            Dim newRelationship As Boolean = False

            Dim totalRowsToImport As Integer = CInt(numRowsToImport)

            Dim CheckIn As Boolean = False

            ' Sample rows are numbered from 1.
            For i_Sample As Integer = 1 To totalRowsToImport

                in_groupName = SampleTable.Instance.GetInputGroupName(i_Sample)
                out_groupName = SampleTable.Instance.GetOutputGroupName(i_Sample)

                ' in_groupIndex and out_groupIndex hold the previous row's group names, so only a
                ' change of group pair starts a new relationship. For example, rows with pairs
                ' (A,B), (A,B), (C,D) give two relationships, not three.
                If in_groupIndex = in_groupName And out_groupIndex = out_groupName Then
                    newRelationship = False
                Else
                    newRelationship = True
                End If
                in_groupIndex = in_groupName
                out_groupIndex = out_groupName

                in_vialPosition = SampleTable.Instance.GetInputVialPosition(i_Sample)
                out_vialPosition = SampleTable.Instance.GetOutputVialPosition(i_Sample)

                foundInputVial = False
                foundOutputVial = False

                For deckGroupNum As Integer = 1 To (EditWorkFlow.DeckGroups.Count - 1)  'start from 1 because 0 is not used(there is no group index zero)

                    If Not IsNothing(EditWorkFlow.DeckGroups(deckGroupNum)) Then

                        dgTarget = EditWorkFlow.DeckGroups(deckGroupNum)
                        tgtDeckGroupFnd = False
                        ' Group names fall back from Name to StrGroupIndex, then to "Group n", so
                        ' they can match the names in the CSV.
                        DGroupName_target = IIf(dgTarget.Name.Length > 0, dgTarget.Name, dgTarget.StrGroupIndex)
                        If DGroupName_target = "" Then DGroupName_target = "Group " & dgTarget.GroupIndex.ToString

                        ' A group whose name matches the input side takes the input vial position.
                        ' Otherwise the output vial position is used. A group matching neither is
                        ' skipped.
                        If DGroupName_target = in_groupName Then
                            tgtDeckGroupFnd = True
                        ElseIf DGroupName_target = out_groupName Then
                            tgtDeckGroupFnd = False
                        Else
                            Continue For
                        End If

                        Dim targetObjFnd As Boolean = False

                        For deckObjNum As Integer = 0 To (dgTarget.DeckObjects.Count - 1)

                            If tgtDeckGroupFnd Then
                                If dgTarget.DeckObjects(deckObjNum).ObjPos = in_vialPosition Then targetObjFnd = True
                            Else
                                If dgTarget.DeckObjects(deckObjNum).ObjPos = out_vialPosition Then targetObjFnd = True
                            End If

                            If targetObjFnd Then

                                If tgtDeckGroupFnd Then
                                    ' Writes go through dgTarget.GroupIndex rather than
                                    ' deckGroupNum, so each group's GroupIndex must equal its
                                    ' position in DeckGroups.
                                    EditWorkFlow.DeckGroups(dgTarget.GroupIndex).DeckObjects(deckObjNum).SampleName = SampleTable.Instance.GetSampleName(i_Sample)
                                    EditWorkFlow.DeckGroups(dgTarget.GroupIndex).DeckObjects(deckObjNum).SampleType = SampleTable.Instance.GetType(i_Sample)
                                    If newRelationship Then myRelData.PopulateIn(in_groupName, dgTarget.GroupIndex, GroupColors.GetGroupColor(dgTarget.GroupIndex))
                                Else
                                    EditWorkFlow.DeckGroups(dgTarget.GroupIndex).DeckObjects(deckObjNum).SampleName = SampleTable.Instance.GetSampleName(i_Sample)
                                    EditWorkFlow.DeckGroups(dgTarget.GroupIndex).DeckObjects(deckObjNum).SampleType = SampleTable.Instance.GetType(i_Sample)
                                    If newRelationship Then myRelData.PopulateOut(out_groupName, dgTarget.GroupIndex, GroupColors.GetGroupColor(dgTarget.GroupIndex))
                                End If

                                ' An entry is complete only after both its input and output sides
                                ' are filled. A fresh copy is stored so that clearing the working
                                ' entry for the next pair leaves the stored one intact.
                                If myRelData.EntryIsComplete() Then

                                    Dim myRelData2 As New Editor_SampleGroups.RelationshipData
                                    With myRelData2
                                        .m_groupName_in = myRelData.m_groupName_in
                                        .m_groupIndex_in = myRelData.m_groupIndex_in
                                        .m_groupColor_in = myRelData.m_groupColor_in
                                        .m_groupName_out = myRelData.m_groupName_out
                                        .m_groupIndex_out = myRelData.m_groupIndex_out
                                        .m_groupColor_out = myRelData.m_groupColor_out
                                    End With
                                    myRelDataList.Add(myRelData2)

                                    myRelData.Clear()
                                    numSampleRelationshipsUpdated += 1
                                    CheckIn = True

                                End If

                                Exit For

                            End If
                        Next

                        ' Once a relationship is stored, the rest of the deck groups are skipped
                        ' for this sample row.
                        If CheckIn Then
                            CheckIn = False
                            Exit For
                        End If
                    End If

                    ' On the last deck group, any stored entry that is still incomplete aborts the
                    ' whole import with False.
                    If deckGroupNum = (EditWorkFlow.DeckGroups.Count - 1) Then
                        Dim inx As Integer = myRelDataList.Count - 1
                        For cx As Integer = 0 To inx
                            If Not myRelDataList(cx).EntryIsComplete Then
                                ShowSimpleErrorWith_OK_Button("IMPORT ERROR" & vbCrLf & vbCrLf & _
                                                              "Workflow Deck Group data does not match Sample Table data" & vbCrLf & _
                                                              "Try loading workflow again then import the Sample Table before making any workflow modifications")
                                Return (False)
                            End If
                        Next
                    End If

                Next deckGroupNum

            Next i_Sample

            ' The relationship list is applied only when the number built equals the sample
            ' table's relationship count. If the counts differ, the sample names and types already
            ' written stay on the deck objects, no relationships are stored, and the function
            ' still returns True.
            If SampleTable.Instance.GetNumberOfRelationships = numSampleRelationshipsUpdated Then
                If myRelDataList.Count > 0 Then
                    SavedRelationships.Instance.Set_(myRelDataList)
                    wfValidator.Instance.Clear_GeneralError_Validation_Status(ERR_SAMPLE_TABLE_TOKEN)
                    ' Errorsfound is reset only when no general validation errors remain after the
                    ' sample table ones are removed.
                    If wfValidator.GeneralError_Validation_Status.Count = 0 Then
                        Errorsfound = False
                    End If
                    Show_SampleTable_Msg(err)
                End If
            End If


        Else
            ShowSimpleErrorWith_OK_Button(err)
            Return (False)
        End If

        Return (True)

    End Function

    Friend Sub ExportCSV(Optional ByRef includeSampleAndType As Boolean = False, Optional ByVal exportFromSuccessfulWorkflowRun As Boolean = False)

        ' The file is named after the editor's workflow name, or after the workflow's own name
        ' when that is empty.
        Dim wfNm As Object = IIf(m_workflowName = "", EditWorkFlow.Name, m_workflowName)
        Dim err As String = ""

        ' Export after a run skips the unsaved-changes check and the relationship validation.
        If exportFromSuccessfulWorkflowRun Then

            If Not SampleTable.Instance.ExportToCSV(err, GetSampleDataFromSampleTable(includeSampleAndType), CStr(wfNm), True) Then
                ManageExportError(err)
            Else
                Show_SampleTable_Msg(err)
            End If

        Else

            ' An edited export is refused while changes are unsaved, and runs only after the
            ' sample table relationships validate.
            If needToSave Then
                ShowSimpleErrorWith_OK_Button("EXPORT ERROR" & vbCrLf & vbCrLf & _
                                              "Workflow has unsaved changes" & vbCrLf & _
                                              "Please save changes then try to export again")
            Else
                Dim ed As Editor_SampleGroups = GlobalForms.esg
                If ed.ValidateSampleTableRelationships(True, True, True, "", False) Then
                    If Not SampleTable.Instance.ExportToCSV(err, GetSampleDataFromSampleTable(includeSampleAndType), CStr(wfNm), False) Then
                        ManageExportError(err)
                    Else
                        GlobalForms.esg.ClearAllSampleTableErrorsFromValidator()
                        Show_SampleTable_Msg(err)
                    End If

                End If
            End If
        End If

    End Sub

    Private Sub ManageExportError(err As String)

        ' An empty error shows nothing. Literal backslash-n sequences become spaces.
        If err.Length > 0 Then
            err = err.Replace("\n", " ")
            ShowSimpleErrorWith_OK_Button("EXPORT ERROR" & vbCrLf & vbCrLf & _
                                          err & vbCrLf & vbCrLf & _
                                          "Please correct error then try to export again")
        End If

    End Sub

#End Region

End Class
