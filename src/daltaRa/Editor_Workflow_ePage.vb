Option Strict Off
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.BusinessLayer
Imports daltaRa.Database
Imports daltaRa.ApplicationLayer
Imports daltaRa.Data
Imports daltaRa.Common
Imports daltaRa.Workflow
Imports daltaRa.Tasks.Common
Imports daltaRa.Tasks.DeckCalibration
Imports daltaRa.Presentation.DataModels
Imports daltaRa.Presentation.Views
Imports daltaRa.Sampler
Imports daltaRa.Commands
Partial Public Class Editor_Workflow
    Inherits Form
    Implements Interfaces_VB.iFormDisplay_New

    Private Function GetSampleDataFromSampleTable(Optional includeSampleAndType As Object = False) As List(Of String)

        Dim lg As Integer = 0

        Dim retStr As New List(Of String)

        Dim DeckGroupIn As wfDeckGroup = Nothing
        Dim DeckGroupOut As wfDeckGroup = Nothing

        Dim zRack As Object = -1
        Dim klp As Integer = 0
        Dim zLast As Integer

        zLast = SampleTable.m_groupsWithMissingTubes.Count

        Dim rlist As List(Of Editor_SampleGroups.RelationshipData) = Nothing

        If IsNothing(esg) Then rlist = SavedRelationships.Instance.Get_() Else rlist = esg.GetRelationshipDataList

        Dim zRLast As Integer = rlist.Count

        For zrlp As Integer = 0 To zLast - 1
            ' Each entry is comma-separated: the first field is the rack or group index and the
            ' rest are missing positions. For example, "3,0,4" means rack 3 with positions 0 and 4
            ' missing. Any non-integer field throws.
            zRack = Convert.ToInt32(SampleTable.m_groupsWithMissingTubes.Item(zrlp).Split(","c)(0))

            Dim zMissSamples As Array =
                SampleTable.m_groupsWithMissingTubes.Item(zrlp).Split(","c).Select(Function(n) Integer.Parse(n)).ToArray()

            For klp = 0 To zRLast - 1

                ' A relationship matches whether the rack is its input or its output group, but
                ' only the output group's objects are marked.
                If zRack = rlist(klp).m_groupIndex_in Or zRack = rlist(klp).m_groupIndex_out Then

                    DeckGroupOut = EditWorkFlow.DeckGroups(rlist(klp).m_groupIndex_out)

                    For zsample As Integer = 0 To DeckGroupOut.DeckObjects.Count - 1

                        ' The loop starts at 1 because element 0 of zMissSamples is the rack
                        ' index, not a position. Positions are matched against the zero-based
                        ' DeckObjects index.
                        For zMissSmplPosIndex As Integer = 1 To zMissSamples.Length - 1

                            If zMissSamples(zMissSmplPosIndex) = zsample Then
                                DeckGroupOut.DeckObjects(zsample).SampleName = "Missing"
                            End If
                        Next

                    Next zsample

                End If

            Next

        Next

        For rlp As Integer = 0 To rlist.Count - 1

            DeckGroupIn = EditWorkFlow.DeckGroups(rlist(rlp).m_groupIndex_in)
            DeckGroupOut = EditWorkFlow.DeckGroups(rlist(rlp).m_groupIndex_out)

            If DeckGroupIn.DeckObjects.Count > 0 Then

                ' Rows are written only when the input group is non-empty and no larger than the
                ' output group. Input sample i is paired with output sample i, and other
                ' relationships add no rows.
                If DeckGroupIn.DeckObjects.Count <= DeckGroupOut.DeckObjects.Count Then

                    For zsample As Integer = 0 To DeckGroupIn.DeckObjects.Count - 1

                        ' lg keeps counting across all relationships, so row indexes start at 1
                        ' and never restart per group.
                        lg += 1

                        Dim pnl3GrpName As String = CStr(IIf(DeckGroupIn.Name.Length > 0, DeckGroupIn.Name, DeckGroupIn.StrGroupIndex))
                        Dim pnl2GrpName As String = CStr(IIf(DeckGroupOut.Name.Length > 0, DeckGroupOut.Name, DeckGroupOut.StrGroupIndex))

                        ' With Option Strict Off, any value that converts to True picks the
                        ' six-field layout. Fields are joined as they are, without quoting.
                        If includeSampleAndType Then

                            ' Index, Workflow Name, Sample Name, Sample Type, Group Name, Group Pos
                            retStr.Add(
                                String.Format("{0},{1},{2},{3},{4},{5}", lg, EditWorkFlow.Name,
                                              DeckGroupOut.DeckObjects(zsample).SampleName,
                                              DeckGroupOut.DeckObjects(zsample).SampleType,
                                              pnl2GrpName, DeckGroupOut.DeckObjects(zsample).ObjPos))

                        Else
                            ' Index, Workflow Name, In Sample Name, In Sample Type, In Group Name, In Group Pos, Out Group Name, Out Group Pos
                            retStr.Add(
                                String.Format("{0},{1},{2},{3},{4},{5},{6},{7}", lg, EditWorkFlow.Name, DeckGroupIn.DeckObjects(zsample).SampleName,
                                              DeckGroupIn.DeckObjects(zsample).SampleType, pnl3GrpName,
                                              DeckGroupIn.DeckObjects(zsample).ObjPos,
                                              pnl2GrpName, DeckGroupOut.DeckObjects(zsample).ObjPos))

                        End If
                    Next

                Else
                End If
            Else
            End If

        Next rlp

        Return retStr

    End Function

    Public Sub ShowSimpleErrorWith_OK_Button(ByVal msg_ As String)

        ' An empty message shows no dialog.
        If msg_.Length > 0 Then

            Show_SampleTable_Msg(msg_)
        End If

    End Sub

    Public Sub Show_SampleTable_Msg(ByVal msg_ As String)

        ' The shared Msg fields are cleared before and after, so no reply from another dialog is
        ' read or left behind.
        Msg.dialogMessage = "" : Msg.dialogReply = DialogResult.None

        FrmDialog.DisplayMessage(msg_, "Ok", Me, "")

        FrmDialog.ShowDialog(Me)

        Msg.dialogMessage = "" : Msg.dialogReply = DialogResult.None

    End Sub

#Region "Header stuff"

    Private Sub DrawHeader_New()
        Global.daltaRa.Header_New.DrawPageHeader_New_3(Me, Header_new, but_back_new, but_help_new, but_user_new, but_bat_new,
                                        but_settings_new, Nothing)
    End Sub

    Private Sub EnableHeader(status As Boolean)
        Global.daltaRa.Header_New.HeaderButtons_Enabled(status, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
    End Sub

    Private Sub SetHeaderText(ByRef workflowName As String)
        ' An empty name or one with the recovery prefix shows the new-workflow header.
        If (String.IsNullOrEmpty(workflowName)) OrElse (workflowName.StartsWith("RECOVERY-80164A98788C")) Then
            Global.daltaRa.Header_New.HeaderText(Header_new, "Workflow//New Workflow")
        Else
            Global.daltaRa.Header_New.HeaderText(Header_new, String.Format("Workflow Editor//{0}", workflowName))
        End If
    End Sub

#End Region


    Private Sub UpdatePageMenu()
        ManageApproveButtonState(False)

        If SystemSettings.TaskGroup_Max <> -1 Then

            ' The text shows the most severe kind present: errors, then warnings, then
            ' information.
            If Errorsfound = True Then
                but_Menu(0).Text = "Errors"
                but_Menu(0).Enabled = True
                ' Only disabled in this method; nothing here enables it again.
                but_Menu(5).Enabled = False
                but_Menu(5).Visible = True

            ElseIf Errorsfound = False And Warningsfound = True Then
                but_Menu(0).Text = "Warnings"
                but_Menu(0).Enabled = True
            ElseIf Errorsfound = False And Warningsfound = False And Infofound = True Then
                but_Menu(0).Text = "Information"
                but_Menu(0).Enabled = True
            Else
                but_Menu(0).Text = "No Errors"
                but_Menu(0).Enabled = False
            End If
            but_Menu(0).Refresh()

            If m_Mode = EditorMode.ViewFromRun Then
                but_Menu(3).Visible = False
            Else
                but_Menu(3).Visible = True
                If LoadedTasks() = False Or Errorsfound = True Then
                    but_Menu(3).Enabled = False
                Else
                    but_Menu(3).Enabled = True
                End If
            End If

            If SysData.UofW.Settings.GetSingle("ValidateVolumes").BoolValue AndAlso LoadedTasks() AndAlso Errorsfound = False Then
                but_Menu(1).Enabled = True
            Else
                but_Menu(1).Enabled = False
            End If

            If CanDescribe() Then
            Else
            End If

            If LoadedTasks() = True Then
                but_Menu(2).Enabled = True
            Else
                but_Menu(2).Enabled = False
            End If

            'Disable buttons based on mode
            If m_Mode = EditorMode.ViewFromWFRunDB OrElse m_Mode = EditorMode.ViewFromRecoverWF Then
                but_Menu(1).Enabled = False ' Validate
                but_Menu(2).Enabled = False ' Run Description
                but_Menu(3).Enabled = False ' Approve
                but_Menu(5).Enabled = False ' Download/usb menu
            End If

            ' An approved workflow needs the reapprove permission instead of the approve
            ' permission.
            If EditWorkFlow.Status = "Approved" Then
                but_Menu(3).AuthTask = EnumPermission.WorkflowReapprove
            Else
                but_Menu(3).AuthTask = EnumPermission.WorkflowApprove
            End If

        Else
            but_Menu(0).Enabled = False
            but_Menu(1).Enabled = False
            but_Menu(2).Enabled = False
            but_Menu(3).Enabled = False

        End If

    End Sub

    Private Sub LoadHelpButton()
        pnlListInfo = New pnl_SimplePanel

        With pnlListInfo
            Set_SimplePanel_New(pnlListInfo)

            .BorderColor = Color.Black
            .ColorFillSolid = Skin.Background.BGColor_FrameBlendtop
            .Height = VarsButHeight
            .Corners.UpperLeft = CInt((.Height / 2) + 0.5)
            .Corners.LowerLeft = CInt((.Height / 2) + 0.5)
            .Corners.UpperRight = 0
            .Corners.LowerRight = 0
            .BorderWidth = 0
            .Visible = True
        End With

        ButListInfo = New but_IndentedRound

        With ButListInfo
            .Parent = pnlListInfo
            Set_HelpButton_new(ButListInfo)
            .Width = Skin.Header.buttonSize_new
            .Height = Skin.Header.buttonSize_new
            .Top = (pnlListInfo.Height / 2) - (.Height / 2)

            .Left = (pnlListInfo.Width / 2) - (.Width / 2)
            .AuxText = "Help"
            .Text = ChrW(&HE11B)

            .TextMargin = New System.Windows.Forms.Padding(sn(3), sn(5), 0, 0)

            .Font = eFont.Font("Segoe MDL2 Assets", sn(18), FontStyle.Regular)

            .HLState = False

            AddHandler ButListInfo.ButMouseUp, AddressOf ButListInfo_click

        End With

    End Sub

#Region "Workflow ID"

    ' If the workflow is called Recovered, it will be Recovered_1, Recovered_2 etc
    Private Function GetUniqueRecoveredName() As String
        Dim rc As Integer = -1
        Dim rname As String

        Dim recoveredTask As DbTask = Nothing

        ' Tries "Recovered", "Recovered_1", "Recovered_2" and so on, and returns the first name
        ' with no entry in the Tasks store. The loop has no upper bound.
        Do
            rc = rc + 1
            If rc = 0 Then
                rname = "Recovered"
            Else
                rname = "Recovered" & "_" & rc.ToString
            End If

            If SysData.UofW.Tasks.GetSingle(rname) Is Nothing Then
                Return rname
            End If
        Loop

    End Function
#End Region

    ''' <summary>
    ''' True only when the slot's group index is -1 and the group is required. Any other group type
    ''' returns False.
    ''' </summary>
    Private Function IsNotSelected(ByVal gindex As Integer, ByVal tindex As Integer, ByVal gt As EnumGroupType) As Boolean
        Dim ret As Boolean = False

        Select Case gt
            Case EnumGroupType.wfGroupIn
                If EditWorkFlow.TaskGroups(gindex).Tasks(tindex).InputGroupIndex = -1 And DeckGroupRequired(gt, gindex, tindex) = True Then
                    ret = True
                End If
            Case EnumGroupType.wfGroupAux
                If EditWorkFlow.TaskGroups(gindex).Tasks(tindex).AuxGroupIndex = -1 And DeckGroupRequired(gt, gindex, tindex) = True Then
                    ret = True
                End If
            Case EnumGroupType.wfGroupOut
                If EditWorkFlow.TaskGroups(gindex).Tasks(tindex).OutputGroupIndex = -1 And DeckGroupRequired(gt, gindex, tindex) = True Then
                    ret = True
                End If
        End Select
        Return ret
    End Function

    Private Function CanDescribe() As Boolean

        If SystemSettings.TaskGroup_Max < 0 Then
            Return False
        Else
            For tg As Integer = 0 To SystemSettings.TaskGroup_Max
                For Tk As Integer = 0 To SysGroupData(tg).MaxTasks
                    ' Fails on the first task whose first tool-type option is set but which has no
                    ' tool serial, or that lacks a required input, output or aux group.
                    If (CBool(EditWorkFlow.TaskGroups(tg).Tasks(Tk).ToolType_Options(0)) And
                        EditWorkFlow.TaskGroups(tg).Tasks(Tk).ToolSerialNo = "") OrElse
                        IsNotSelected(tg, Tk, EnumGroupType.wfGroupIn) OrElse
                        IsNotSelected(tg, Tk, EnumGroupType.wfGroupOut) OrElse
                        IsNotSelected(tg, Tk, EnumGroupType.wfGroupAux) Then

                        Return False
                    End If
                Next Tk
            Next tg

            Return True
        End If

    End Function

#Region "message box"
    Public Sub DisplayWaitMessge(ByVal text As String)

        Dim x As Integer
        Dim y As Integer
        Dim w As Integer
        Dim h As Integer

        h = sn(30)
        ' The bar sits 5 scaled units above the holder's bottom edge. For example, top 100, height
        ' 600 and h 30 give y = 665, with a 5-unit margin on each side.
        y = EditorHolder.Top + EditorHolder.Height - h - sn(5)
        x = EditorHolder.Left + sn(5)
        w = EditorHolder.Width - sn(10)
        WaitDisplay(Me, True, text, "", New Point(x, y), New Size(w, h), Nothing, New Font("Calibri", sn(12), FontStyle.Bold))
    End Sub
#End Region

    Private Function LoadedTasks() As Boolean
        If SystemSettings.TaskGroup_Max < 0 Then Return False Else Return True ' do we have any tasks
    End Function

    ''' <summary>
    ''' Loads the WorkflowRecovery.
    ''' </summary>
    ''' <returns>
    ''' A Boolean result which indicates whether The workflow was loaded successfully, or not.
    ''' </returns>
    ''' <remarks>
    ''' The Boolean result can be ignored.
    ''' </remarks>
    Private Function LoadRecoveryWorkflow() As Boolean
        DisplayWaitMessge(String.Format("Loading recovered workflow..."))

        Dim wf = m_viewController.LoadRecoveryWorkflow()
        Return LoadWorkflow(wf)
    End Function

    ''' <summary>
    ''' Workflow Editor File Run Mode 
    ''' </summary>
    ''' <returns>
    ''' A Boolean result which indicates whether The workflow was loaded successfully, or not.
    ''' </returns>
    ''' <remarks>
    ''' The Boolean result can be ignored.
    ''' </remarks>
    Private Function LoadRunWorkflow() As Boolean
        Dim wf = m_viewController.LoadWorkflowRunFile()
        Return LoadWorkflow(wf)
    End Function

    ''' <summary>
    ''' Load workflow.
    ''' </summary>
    ''' <param name="workflowName">
    ''' The name of The workflow being loaded.
    ''' </param>
    ''' <returns>
    ''' A Boolean result which indicates whether The workflow was loaded successfully, or not.
    ''' </returns>
    Private Function LoadWorkflow(workflowName As String, Optional ByRef avoidMsg As Boolean = False) As Boolean

        DisplayWaitMessge(String.Format("Loading workflow: {0}", workflowName))
        Dim dbWf = m_viewController.Workflows.GetSingleByName(workflowName)
        Return LoadWorkflow(dbWf, avoidMsg)
    End Function

    Private Function LoadWorkflow(dbWf As DbWorkflow, Optional ByRef avoidMsg As Boolean = False) As Boolean
        CommandBase.ProcessMode = EnumProcessMode.wfProcSample
        ' While Load runs, graphic commands go to OnGraphicCommand and ProcessMode is the sample
        ' mode. Both are put back to default straight after Load returns or throws.
        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        Dim wf As wfWorkflow
        Try
            wf = m_viewController.Load(dbWf.WorkflowID)
        Finally
            RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
            CommandBase.ProcessMode = EnumProcessMode.wfProcDefault
        End Try

        ' On load errors no editor controls are built. EditWorkFlow still gets the partly loaded
        ' workflow and False is returned. avoidMsg is set True when registered tools are missing,
        ' which tells the caller to skip its own message.
        If wf.HasLoadErrors Then
            If AppGlobals.missingRegisteredTools.Count > 0 Then
                ' Just avoid the Msg - the tools are not removed from the missingRegistered list
                avoidMsg = True
            End If
            EditWorkFlow = wf
            Return False

        End If

        Return LoadWorkflow(wf, avoidMsg)

    End Function

    ''' <summary>
    ''' Load workflow.
    ''' </summary>
    ''' <param name="wf">
    ''' The workflow being loaded.
    ''' </param>
    ''' <returns>
    ''' A Boolean result which indicates whether The workflow was loaded successfully, or not.
    ''' </returns>
    Private Function LoadWorkflow(wf As wfWorkflow, Optional ByRef avoidMsg As Boolean = False) As Boolean

        Try

            ' The reset makes AllToolsFound, tested further down, describe this load only.
            TaskData.ToolLoad.Reset()

            Dim cp_wfNum As Integer = 0

            ' Reset before the Nothing check, so LoadedTasks reports no tasks even when the form
            ' is closed here.
            TaskGroup_Max = -1
            If wf Is Nothing Then
                Me.Hide()
                Me.Close()
                Return False 'load workflow end return
            End If

            EditWorkFlow = wf

            m_workflowName = EditWorkFlow.Name
            m_description = EditWorkFlow.Description
            If EditWorkFlow.WorkflowID <> String.Empty Then
                ' The ID must be "WF" followed by a number that fits a Short, e.g. "WF0012" gives
                ' wfID "12". A non-numeric ID or one above 32767 throws, and the Catch below
                ' reports it and returns False.
                wfID = String.Format("{0}", Short.Parse(EditWorkFlow.WorkflowID.Replace("WF", "")))
            Else
                wfID = ""
            End If

            For Each gr_ As wfDeckGroup In EditWorkFlow.DeckGroups
                If Not IsNothing(gr_) Then
                    ' Each deck group takes the rack class of the rack it starts on.
                    gr_.RackClassID = EditWorkFlow.WFRacks(gr_.StartRack).ClassID
                    SetDeckObjInfo(gr_)
                End If
            Next

            Dim tgIndex As Integer = -1
            Dim TaskGroupCount As Integer = EditWorkFlow.TaskGroups.Count

            Dim pcTg As Boolean = False

            ' Groups whose Tasks list is Nothing are skipped without using up a tgIndex, so
            ' tgIndex (the screen and SysGroupData index) can run behind tg (the workflow index)
            ' once a group is skipped.
            For tg As Integer = 0 To EditWorkFlow.TaskGroups.Count - 1

                If Not IsNothing(EditWorkFlow.TaskGroups(tg).Tasks) Then

                    tgIndex = tgIndex + 1
                    AddTaskGroup()
                    ' MaxTasks holds the last task index (count - 1), and CanDescribe loops up to
                    ' it inclusively.
                    SysGroupData(tgIndex).MaxTasks = EditWorkFlow.TaskGroups(tg).Tasks.Count - 1
                    Task(tgIndex).Name = EditWorkFlow.TaskGroups(tg).Name
                    Task(tgIndex).Margin = New Padding(0, 0, 0, 0)

                    Dim tInfo As New ToolData.ToolInfo
                    Dim tool As DbTool = Nothing

                    For tk As Integer = 0 To EditWorkFlow.TaskGroups(tg).Tasks.Count - 1

                        PopulateTask(EditWorkFlow.TaskGroups(tg).Tasks(tk))
                        AddTaskButton(tgIndex, tk, EditWorkFlow.TaskGroups(tg).Tasks(tk))

                        ' Only non-empty serials that do not start with "#" are looked up,
                        ' lock-checked and recorded. StartingTools holds each serial once.
                        If EditWorkFlow.TaskGroups(tg).Tasks(tk).ToolSerialNo > "" And Not EditWorkFlow.TaskGroups(tg).Tasks(tk).ToolSerialNo.StartsWith("#") Then
                            tool = SysData.UofW.Tools.GetSingle(EditWorkFlow.TaskGroups(tg).Tasks(tk).ToolSerialNo)
                            EditWorkFlow.TaskGroups(tg).Tasks(tk).ToolCanLock = ToolEditor.CheckToolCanLock(tool, wfID, SystemSettings.ActiveEditGroup, SystemSettings.ActiveEditTask)
                            If Not StartingTools.Contains(EditWorkFlow.TaskGroups(tg).Tasks(tk).ToolSerialNo) Then StartingTools.Add(EditWorkFlow.TaskGroups(tg).Tasks(tk).ToolSerialNo)
                        End If

                        ' Tasks whose options lack Enabled get their edit control switched off. A
                        ' task whose tool its edit control does not know (none chosen yet, or a
                        ' tip) keeps its own deck object types.
                        If Not EditWorkFlow.TaskGroups(tg).Tasks(tk).EditControl_Options.Contains(TaskData.EditControl.Enabled) Then
                            Try
                                EditWorkFlow.TaskGroups(tg).Tasks(tk).EditControl(False)
                            Catch ex As Exception
                            End Try
                        End If

                    Next

                End If

            Next

            ' Runs after the task buttons are built. In every mode except ViewFromWFRunDB, a tool
            ' conformance expiry error closes the form, sets avoidMsg and returns False.
            If m_Mode <> EditorMode.ViewFromWFRunDB Then

                If EditWorkFlow.HasToolConformanceExpiryError Then

                    avoidMsg = True

                    Me.Hide()
                    Me.Close()

                    Return False

                End If
            End If

            UpdateTaskGroup(-1, True, True)

            AdjustVariables(-1, -1, -1)

            ' The scroll panel ends one spacing below the last group. For example, top 400, height
            ' 120 and spacing 10 give a height of 530.
            If TaskGroup_Max <> -1 Then
                Me.pnlScroll.Height = Me.Task(TaskGroup_Max).Top + Me.Task(TaskGroup_Max).Height +
                                      SystemSettings.InterTaskSpacing
            End If

            gActiveWorkFlowName = EditWorkFlow.Name
            Call RenumberSelButs(0, -1)

            UpdatePageMenu()

            ' Missing tools do not fail the load: True is still returned, after the message.
            If TaskData.ToolLoad.AllToolsFound Then
                DebugHelper.WriteDebug(String.Format("Workflow: '{0}' successfully loaded.", EditWorkFlow.Name))

            Else
                DebugHelper.WriteDebug(String.Format("Workflow: '{0}' successfully loaded - with some tools not found.", EditWorkFlow.Name))

                Messages.DispMsg("Replacement Tools could not be identified for some tasks in this workflow." &
                                 vbCrLf &
                                 "These tools have been removed and need to be manually re-selected", "Ok")
            End If

            SetGroupTypesAre()

            EditorHolder.Visible = True

            pnlScroll.Top = 0

            Return True

        Catch ex As Exception
            Messages.DispMsg(ex.Message, "OK", Me)
            DebugHelper.WriteDebugError(ex)
        End Try

        Return False 'load workflow return

    End Function

    Private Sub OnGraphicCommand(sender As Object, args As wfGraphicEventArgs)
        ' Set before dispatch so the interpreter works on this form.
        Graphics_Interpreter.Active_Form = Me
        If showOnGraphics Then Console.WriteLine("OnGraphics = " & Graphics_Interpreter.Active_Form.Name)

        Try

            ' Off the UI thread the call is marshalled with Invoke, which waits for the
            ' interpreter to finish. Exceptions are only logged, so a failing draw does not stop
            ' the load.
            If Me.InvokeRequired Then
                Dim da = New wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.Invoke(da, New Object() {args})
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If

        Catch ex As Exception
            DebugHelper.WriteDebug(ex.ToString())
        End Try
    End Sub

    Public Sub PopulateTask(ByRef task As wfTaskBase)
        If InStr(task.Name, "(") > 0 Then

            Dim v As Short

            ' Takes the first word after "(" with ")" treated as a space. "Mix (3)" gives 3. "Mix
            ' ()", "Mix (A2)" or text that will not convert gives 0, and a name without "(" also
            ' gives 0.
            Dim t As String = Mid(task.Name, InStr(task.Name, "(") + 1).Replace(")", " ").Split(" "c)(0)

            If t.Length = 0 Then
                task.TasknameIndex = 0
            Else

                For v = 0 To t.Length - 1

                    If Char.IsLetter(t.Chars(v)) = True Then
                        ' -999 only marks that a letter was found and is replaced by 0 just below.
                        task.TasknameIndex = -999
                        Exit For

                    End If
                Next

                If task.TasknameIndex = -999 Then
                    task.TasknameIndex = 0
                Else

                    Dim tIndex As Integer = 0
                    Dim hasErr As Boolean = False

                    Try
                        tIndex = CType(t, Integer)
                    Catch ex As Exception
                        hasErr = True
                    End Try

                    If hasErr Then
                        task.TasknameIndex = 0
                    Else
                        task.TasknameIndex = tIndex
                    End If
                End If
            End If
        Else
            task.TasknameIndex = 0
        End If
        If GroupVisible.IsSkipped(task.InputGroupIndex) = True Then task.GroupSkipped = EnumGroupType.wfGroupIn
        ' If both groups are skipped, the output setting wins because it is assigned second.
        If GroupVisible.IsSkipped(task.OutputGroupIndex) = True Then task.GroupSkipped = EnumGroupType.wfGroupOut

        If task.HasInputGroup = EnumHasGroup.wfNoGroup Then
            ' -3 marks a slot with no group, so IsNotSelected, which tests for -1, does not count
            ' it as unselected. An output index already at -2 is left as it is.
            task.InputGroupIndex = -3
        End If
        If task.HasAuxGroup = EnumHasGroup.wfNoGroup Then
            task.AuxGroupIndex = -3
        End If
        If task.HasOutputGroup = EnumHasGroup.wfNoGroup Then
            If task.OutputGroupIndex <> -2 Then
                task.OutputGroupIndex = -3
            End If
        End If

    End Sub

    Private Sub wfMessageRouter_Messages(ByVal sender As Object, ByVal e As wfMessageEventArgs)
        ' ValidationMessages returns this same repository instance, so messages added later show
        ' up in it.
        m_messageRepository.Add(e)
    End Sub

    ''' <summary>
    '''  Gets a collection of Messages.
    ''' </summary>
    ''' <returns>
    '''  Returns a collection of Messages.
    ''' </returns>
    ''' <remarks>
    ''' Returns all validation messages for the current workflow.
    ''' </remarks>
    Public Function ValidationMessages() As wfMessageRepository
        Return m_messageRepository
    End Function

#Region "iterations"

#End Region

End Class
