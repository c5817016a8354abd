#Region "Imports"
Imports daltaRa.Interfaces_VB
Imports daltaRa.Structures
Imports daltaRa.Workflow
Imports daltaRa.Tasks.ToolInfo
Imports System.Linq
Imports TelroLix.Core
Imports daltaRa.Tasks.Common
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

#End Region

Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements iFormDisplay_New

#Region "Layout Parameters"
#End Region
#Region "Panels"

#End Region
#Region "Buttons"

#End Region
#Region "Editor Window"
#End Region

#Region "Public Function - Run WorkFlow"
    ''' <summary>
    ''' Perform workflow validation and then run the workflow
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <returns>bool RunOK </returns>
    ''' <remarks>Notes if True the running Workflow is launched if false we go back to the editor </remarks>
    Public Function ExecuteWfRunFromWfEditor(ByVal sender As but_SimpleButton) As Boolean
        ' Every early Exit returns False, which keeps the user in the editor.
        ExecuteWfRunFromWfEditor = False
        If WF_WARNING.RACK.HasWarning(WF_WARNING.RACK.WarningType.Rack) Then
            Dim strMsg As String
            ' runState must be set before MakeMessage builds the text.
            WF_WARNING.RACK.runState = "RunFromEditor"
            strMsg = WF_WARNING.RACK.MakeMessage(WF_WARNING.RACK.WarningType.Rack)
            DispMsg(strMsg, "OK", Me)
            Exit Function
        End If
        If Not ValidateMagneticStirrerPulseTime() Then
            Exit Function
        End If
        '----------------------------------------------------------------------------------------------------------------------------------
        'Check if user is in demo mode and prompt if in DemoMode
        If daltaRa.Common.Mode.IsDemo And Not EditWorkFlow.HasErrors And Not Me.m_Mode = EditorMode.ViewFromRecoverWF Then
            ' The offline prompt appears only in demo mode for a workflow without errors. It is
            ' skipped when the workflow was opened from recovery or from the run database.
            If Not Me.m_Mode = EditorMode.ViewFromWFRunDB Then
                FrmDialog.DisplayMessage("System is running in Offline Mode" & vbNewLine & "do you wish to continue?", "Yes|No", Me.Owner)
                FrmDialog.ShowDialog(Me.Owner)
                'Check that they don't want to run the workflow in DemoMode
                If dialogReply = DialogResult.No Then
                    Exit Function
                End If
            End If
        End If

        '-----------------------------------------------------------------------------------------------------------------------------------
        'Start of Validation of Structurally Invalid Tool entries
        'Check If Multiple DeckGroups for a location are filled by "TestTube/Poly" Locations
        'deckGroup summary is in-case used to validate the rogue deck groups in Tools and Tasks Involved
        'If they are then prompt the user to update.
        'If no Multiple DeckGroups then continue.

        If Me.ManageRogueDeckGroups(sender.Tag.ToString) = UnusedDeckGroupsMessageReply.CancelCurrentOperation Then
            Exit Function
        End If

        ' A workflow that was never stored, is a recovered copy or is missing from the database
        ' cannot run. The method returns False even after a save, so the user has to start the run
        ' again.
        If EditWorkFlow.Name = "" Or EditWorkFlow.Name.Contains("(Recovered)") Or EditWorkFlow.WorkflowID = String.Empty OrElse Not SysData.UofW.Workflows.Contains(EditWorkFlow.WorkflowID) Then
            FrmDialog.DisplayMessage("Workflow must be saved before running. Would you like to save now?", "Yes|Cancel")
            FrmDialog.ShowDialog()
            'Check that the user wants to save the workflow.
            If dialogReply = DialogResult.Yes Then
                Me.SaveWorkflow()
            End If
            Exit Function
        End If

        'Do the pre run validation 
        'Check for empty bins
        'Check if Tools available for lock
        Me.SaveAndValidateWorkflow(sender)

        ' SaveAndValidateWorkflow reports problems through Validation.Errorsfound, not through a
        ' return value.
        If Validation.Errorsfound Then
            Exit Function
            'Prevent workflow run if there are errors.
        End If

        '-----------------------------------------------------------------------------------------------------------------------------------
        'If no multiple DeckGroup Exists then
        'Check if the workflow has been saved 
        'Done in-Case of change of TG name.
        Validation.PreRunValidationCompleted = True 'Set It Here as after Starting Task we set it to false!!!!!!!
        ' NeedToSave is the shared needToSave field, since VB names ignore case.
        If NeedToSave Then
            FrmDialog.DisplayMessage("Save Workflow before running?", "Cancel|No|Yes")
            FrmDialog.ShowDialog()
            If dialogReply = DialogResult.Cancel Then
                Exit Function
                'Dropped out nothing more to be done
            ElseIf dialogReply = DialogResult.Yes Then
                Me.SaveWorkflow()
                ' A failed save leaves NeedToSave set, and that aborts the run.
                If NeedToSave = False Then
                    ' dialogMessage carries the run request as "RUNFROMEDITOR:<name>".
                    Msg.dialogMessage = String.Format("RUNFROMEDITOR:{0}", EditWorkFlow.Name)
                Else
                    'Save Has Not been sucessful can't continue so abort!
                    Exit Function
                End If

            ElseIf dialogReply = DialogResult.No Then
                ' Choosing No still writes a temporary copy, and the request is tagged _UNSAVED
                ' instead.
                Me.SaveWorkflow(eSaveType.MakeTempCopy)
                Msg.dialogMessage = String.Format("RUNFROMEDITOR_UNSAVED:{0}", EditWorkFlow.Name)
            End If
            '--------------------------------------------------------------------------------------------------------------------
        Else
            Msg.dialogMessage = String.Format("RUNFROMEDITOR:{0}", EditWorkFlow.Name)
        End If
        ' Reached only after validation has passed and the save question is settled.
        ExecuteWfRunFromWfEditor = True
    End Function
#End Region
#Region "Used to Display the Group Edit functions Menus"
    ''' <summary>
    ''' Builds the three bottom menu panels and their buttons only once. The validate message panel
    ''' is rebuilt on every call, and SelectMessage is built once.
    ''' </summary>
    Public Sub DisplayTaskGroupFuncMenu(Optional ByVal DisabledState As Boolean = False)
        Dim det(6) As String
        Dim w As Integer = gutter

        ' Entries 0-3 go on pnl_BottomMenu, entry 4 on pnl_BottomMenu_Edit and entries 5-6 on
        ' pnl_BottomMenu_Move, following the index ranges passed to CreateMenuStrip_new. Each
        ' index is also cast to BottomMenu for the button Tag, so this order must match that enum.
        det(0) = "23,1,Add Task Group,N," & EnumPermission.CanLogin.ToString
        det(1) = "24,1,Insert Task Group,N," & EnumPermission.CanLogin.ToString
        det(2) = "25,1,Delete Task Group,N," & EnumPermission.CanLogin.ToString
        det(3) = "28,1,Duplicate Task Group,N," & EnumPermission.CanLogin.ToString
        det(4) = "100,1,Edit Task Group,N," & EnumPermission.CanLogin.ToString
        det(5) = "50,0,Move ▲,N," & EnumPermission.CanLogin.ToString
        det(6) = "50,0,Move ▼,N," & EnumPermission.CanLogin.ToString

        If Me.pnl_BottomMenu Is Nothing Then
            Me.pnl_BottomMenu = New pnl_SimplePanel()
            With Me.pnl_BottomMenu
                .Parent = Me
                Set_Transparent(Me.pnl_BottomMenu)
                .Height = CInt(sbheight * 0.9)
                .Top = Skin.Background.FramePos_bottom - .Height - sn(20)
                .Left = Me.EditorHolder.Left
                .Width = EditorHolder.Left + (Me.pnlScrollHolder.Width * 0.609F)
                .BringToFront()
                .ColorFillSolid = Color.Transparent
                .BorderShow = False
                .BorderWidth = 0
                .Padding = New Windows.Forms.Padding(0)
                .Margin = New Windows.Forms.Padding(0)

            End With

            ' The panels chain left to right, each Left read from the panel before it, so they
            ' must be created in this order.
            Me.pnl_BottomMenu_Edit = New pnl_SimplePanel()
            With Me.pnl_BottomMenu_Edit
                .Parent = Me
                Set_Transparent(Me.pnl_BottomMenu_Edit)
                .Height = Me.pnl_BottomMenu.Height
                .Top = Me.pnl_BottomMenu.Top
                .Left = Me.pnl_BottomMenu.Left + Me.pnl_BottomMenu.Width + sn(15)
                .Width = sn(180)
                .BringToFront()
                .ColorFillSolid = Color.Transparent
                .BorderShow = False
                .BorderWidth = 0
                .Padding = New Windows.Forms.Padding(0)
                .Margin = New Windows.Forms.Padding(0)
            End With

            Me.pnl_BottomMenu_Move = New pnl_SimplePanel()
            With Me.pnl_BottomMenu_Move
                .Parent = Me
                Set_Transparent(Me.pnl_BottomMenu_Move)
                .Height = Me.pnl_BottomMenu.Height
                .Top = Me.pnl_BottomMenu.Top
                .Left = Me.pnl_BottomMenu_Edit.Left + Me.pnl_BottomMenu_Edit.Width + sn(15)
                ' Stretches the move panel to the right edge of EditorHolder.
                .Width = EditorHolder.Left + Me.EditorHolder.Width - Me.pnl_BottomMenu_Move.Left
                .BringToFront()
                .ColorFillSolid = Color.Transparent
                .BorderShow = False
                .BorderWidth = 0
                .TextAlign = ContentAlignment.TopRight
                .TextMargin = New Windows.Forms.Padding(0, 0, (Me.pnl_BottomMenu_Move.Width - sn(100) + sn(10)), 0)
                .Font = eFont.Font("Arial", sn(11), FontStyle.Regular)
                .Padding = New Windows.Forms.Padding(0)
                .Margin = New Windows.Forms.Padding(0)
            End With

            Me.pnl_BottomMenu_Edit.BringToFront()

            Dim X, Y As Integer
            X = 0
            Y = 0

            FunctionButtons.CreateMenuStrip_new(pnl_BottomMenu, det, but_BottomMenu, MeasureType.Percentage, 0, 3, 0, X, 0, Y)
            FunctionButtons.CreateMenuStrip_new(pnl_BottomMenu_Edit, det, but_BottomMenu, MeasureType.Percentage, 4, 4, 0, X, 0, Y)
            FunctionButtons.CreateMenuStrip_new(pnl_BottomMenu_Move, det, but_BottomMenu, MeasureType.Percentage, 5, 6, 0, X, 0, Y)

            Dim k As Integer


            For k = 0 To UBound(det)
                Me.but_BottomMenu(k).Tag = CType(k, BottomMenu).ToString
                ' Every button starts disabled.
                Me.but_BottomMenu(k).Enabled = False
                AddHandler but_BottomMenu(k).ButMouseUp, AddressOf ButBottomMenu_Click

                If IsNothing(Me.but_BottomMenu(k)) = False Then
                    Me.but_BottomMenu(k).HelpIndex = Me.but_BottomMenu(k).Text
                End If
            Next k
        End If
        '-----------------------------------------------------------------------
        ' Settings for the Validate Message Panel, Fixed Shape!
        Me.pnlMessage = New pnl_SimplePanel
        With Me.pnlMessage
            .Parent = Me
            Set_SimplePanel_new(pnlMessage)
            .Left = Me.EditorHolder.Left
            .ColorFillSolid = Skin.Panels.PanelColor
            .Height = sn(35)
            ' Sits directly above the bottom menu and stays hidden until shown.
            .Top = Me.pnl_BottomMenu.Top - .Height
            .Width = Me.EditorHolder.Width
            .AuxSpacePercent = 0.00

            .BorderShow = False
            .BorderWidth = 0

            ' A radius just under half the height gives rounded ends.
            .Corners.All = (.Height / 2) - 1


            .ForeColor = Color.Black
            .TextAlign = ContentAlignment.MiddleLeft
            .TextMargin = New Padding(sn(10), 0, sn(10), 0)
            .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)


            .AuxForeColor = Color.Black
            .AuxTextAlign = ContentAlignment.MiddleRight
            .AuxTextMargin = New Padding(sn(10), 0, sn(10), 0)
            .AuxFont = eFont.Font("Arial", sn(12), FontStyle.Regular)

            .Visible = False
        End With
        If IsNothing(Me.SelectMessage) Then
            Me.SelectMessage = New pnl_SimplePanel
            With Me.SelectMessage
                .Parent = Me
                Set_SimplePanel_new(SelectMessage)
                .Left = Me.pnl_BottomMenu.Left
                .Font = eFont.Font("Arial", sn(10), FontStyle.Regular)
                ' Fills the gap between the editor and the bottom menu, starting 2 units below the
                ' editor.
                .Top = Me.EditorHolder.Top + Me.EditorHolder.Height + sn(2)
                .Height = Me.pnl_BottomMenu.Top - .Top
                .Width = Me.pnl_BottomMenu_Move.Left - Me.pnl_BottomMenu.Left

            End With
        End If
    End Sub
#End Region
#Region "Add Input Button"
    ''' <summary>
    ''' Fills the input slot of a task. A task with TaskMsg shows that text in a locked button with
    ''' no click handler, ending 20 units short of the group panel's right edge. Otherwise a
    ''' clickable tube group button is used.
    ''' </summary>
    Private Sub AddInputBut(ByVal TaskGroup As Integer, ByVal TaskNo As Integer)

        'Check if the Input Button information is an external message flag
        'If it is then the Button should be disabled
        If EditWorkFlow.TaskGroups(TaskGroup).Tasks(TaskNo).TaskMsg <> String.Empty Then
            If Not ButtonUsed(Me.InputBut, TaskGroup, TaskNo) Then
                Me.InputBut(TaskGroup)(TaskNo) = New but_ListButton
            End If

            With Me.InputBut(TaskGroup)(TaskNo)
                .Parent = Me.Task(TaskGroup)
                .BorderShow = False
                .BorderWidth = 0
                .ColorFillSolid = Me.Task(TaskGroup).ColorFillSolid
                .Font = New Font("Calibri", sn(12), FontStyle.Regular)
                .Top = Me.TaskBut(TaskGroup)(TaskNo).Top
                .Height = SystemSettings.TasKButHeight
                .Left = Editor.ButLeftPos(2) + Editor.butPadding
                .Width = Me.Task(TaskGroup).Width - .Left - sn(20)
                .Padding = New Windows.Forms.Padding(0, 0, Editor.butPadding, 0)
                .Margin = New Windows.Forms.Padding(sn(2))
                .Locked = True
                .Text = EditWorkFlow.TaskGroups(TaskGroup).Tasks(TaskNo).TaskMsg
            End With
        Else
            ' An existing button is only shown again; its tag, handlers and text are left as they
            ' were.
            If ButtonUsed(Me.InputBut, TaskGroup, TaskNo) Then
                Me.InputBut(TaskGroup)(TaskNo).Visible = True
            Else
                Me.InputBut(TaskGroup)(TaskNo) = New but_ListButton
                Dim id As Integer = 2 '2 = the Input area 0=Func 1=Task 3=Output of the button structure of wfTaskBase
                With Me.InputBut(TaskGroup)(TaskNo)
                    .Parent = Me.Task(TaskGroup)
                    .Top = Me.TaskBut(TaskGroup)(TaskNo).Top
                    Set_WFButton_New(Me.InputBut(TaskGroup)(TaskNo), EnumGroupType.Input, False)
                    .Tag = Editor.SetGroupData(TaskGroup, TaskNo, EnumGroupType.Input)
                    .NotSelected = -1
                    .HelpIndex = "Tube Group Editor"
                    Me.Task(TaskGroup).Controls.Add(Me.InputBut(TaskGroup)(TaskNo))
                    .AuthTask = EnumPermission.EditWorkFlowDefinition
                    AddHandler .ButCLick, AddressOf butGroup_Click
                    AddHandler .GestureMove, AddressOf ScrollGesture
                End With
                Me.InputBut(TaskGroup)(TaskNo).Visible = True
            End If
        End If
    End Sub
#End Region
#Region "Add Output Button"
    ''' <summary>
    ''' Same as the clickable input path, for the output slot.
    ''' </summary>
    Private Sub AddOutputBut(ByVal TaskGroup As Integer, ByVal TaskNo As Integer)

        If ButtonUsed(Me.OutputBut, TaskGroup, TaskNo) Then
            Me.OutputBut(TaskGroup)(TaskNo).Visible = True
        Else
            Me.OutputBut(TaskGroup)(TaskNo) = New but_ListButton
            Dim id As Integer = 4
            With Me.OutputBut(TaskGroup)(TaskNo)
                .Parent = Me.Task(TaskGroup)
                .Top = Me.TaskBut(TaskGroup)(TaskNo).Top
                Set_WFButton_New(Me.OutputBut(TaskGroup)(TaskNo), EnumGroupType.Output, False)
                .Tag = Editor.SetGroupData(TaskGroup, TaskNo, EnumGroupType.Output)
                .NotSelected = -1
                .HelpIndex = "Tube Group Editor"
                Me.Task(TaskGroup).Controls.Add(Me.OutputBut(TaskGroup)(TaskNo))
                .AuthTask = EnumPermission.EditWorkFlowDefinition
                AddHandler .ButCLick, AddressOf butGroup_Click
                AddHandler .GestureMove, AddressOf ScrollGesture
            End With
            Me.OutputBut(TaskGroup)(TaskNo).Visible = True
            Me.OutputBut(TaskGroup)(TaskNo).Refresh()
        End If
    End Sub
#End Region
#Region "Add Aux Button"
    ''' <summary>
    ''' Same as the clickable input path, for the auxiliary slot.
    ''' </summary>
    Private Sub AddAuxBut(ByVal TaskGroup As Integer, ByVal TaskNo As Integer)

        If ButtonUsed(Me.AuxBut, TaskGroup, TaskNo) Then
            Me.AuxBut(TaskGroup)(TaskNo).Visible = True
        Else
            Me.AuxBut(TaskGroup)(TaskNo) = New but_ListButton
            With Me.AuxBut(TaskGroup)(TaskNo)
                .Parent = Me.Task(TaskGroup)
                .Top = Me.TaskBut(TaskGroup)(TaskNo).Top
                Set_WFButton_New(Me.AuxBut(TaskGroup)(TaskNo), EnumGroupType.Aux, False)
                .Tag = Editor.SetGroupData(TaskGroup, TaskNo, EnumGroupType.Aux)
                .NotSelected = -1
                .HelpIndex = "Tube Group Editor"
                Me.Task(TaskGroup).Controls.Add(Me.AuxBut(TaskGroup)(TaskNo))
                .AuthTask = EnumPermission.EditWorkFlowDefinition
                AddHandler .ButCLick, AddressOf butGroup_Click
                AddHandler .GestureMove, AddressOf ScrollGesture
            End With
            Me.AuxBut(TaskGroup)(TaskNo).Visible = True
        End If

    End Sub
#End Region
#Region "Set Tool Database"
    ''' <summary>
    ''' Rewrites each tool's LockedTo record for this workflow. In this code a record is a
    ''' dash-separated list of workflow numbers such as "-3-12-", with an optional "P:" or "L:"
    ''' prefix. "", "-" and anything starting "U:" count as free. All changes are saved once, at the
    ''' end.
    ''' </summary>
    Private Sub SetToolDataBase()
        ' Runs first so that tools dropped from every task lose this workflow's number and leave
        ' UsedTools before the list is rebuilt. Its result seeds Changes_Made so those edits are
        ' saved too.
        Dim Changes_Made As Boolean = CleanupWorkflowReferences()

        'Read Through the task groups and add tools to the UsedSerialNo List
        Dim tmp_locks As List(Of String) = New List(Of String)
        For Each TG In EditWorkFlow.TaskGroups
            For Each Tsk In TG.Tasks
                ' Empty serials and serials starting with "#" are skipped. Each serial is listed
                ' once, however many tasks use it.
                If Tsk.ToolSerialNo <> String.Empty And Not Tsk.ToolSerialNo.StartsWith("#") Then
                    If Not UsedTools.Contains(Tsk.ToolSerialNo) Then
                        UsedTools.Add(Tsk.ToolSerialNo)
                    End If
                    If Tsk.ToolLocked = True Then
                        If Not tmp_locks.Contains(Tsk.ToolSerialNo) Then
                            tmp_locks.Add(Tsk.ToolSerialNo)
                        End If
                    End If
                End If
            Next Tsk
        Next TG
        'If in the editor a tool has been removed then we should add it to the RemovedTools list 
        'if it is in the StartingTool list but not in the usedTools list.
        For Each strTool As String In StartingTools
            If Not UsedTools.Contains(strTool) Then
                RemovedTools.Add(strTool)
            End If
        Next
        'Now lets modify the data
        Dim rowID As String = ""
        Dim OsData As DbTool
        Dim OsDataNeedsLock As Boolean = False
        Dim HasbeenLocked As Boolean = False
        For Each CurrentSerialNo As String In UsedTools
            ' The workflow number drops the "WF" prefix and any leading zeros, so "WF0012" gives
            ' "12". Short.Parse throws if the rest is not a whole number within -32768..32767.
            rowID = String.Format("{0}", Short.Parse(EditWorkFlow.WorkflowID.Replace("WF", "")))
            OsData = SysData.UofW.Tools.GetSingle(CurrentSerialNo)

            ' A tool needs a lock when at least one of its tasks has ToolLocked set.
            OsDataNeedsLock = tmp_locks.Contains(CurrentSerialNo)

            ' A free tool gets a fresh record listing only this workflow, overwriting any "U:"
            ' text. "P:" is added when a task has the tool locked.
            If OsData.LockedTo = "" Or OsData.LockedTo = "-" Or OsData.LockedTo.StartsWith("U:") Then
                If OsDataNeedsLock Then
                    OsData.LockedTo = String.Format("P:-{0}-", rowID)
                    HasbeenLocked = True
                Else
                    OsData.LockedTo = String.Format("-{0}-", rowID) 'Set Lock Status for the file.
                    HasbeenLocked = True
                End If
                Changes_Made = True
            ElseIf OsData.isLocked = False Then
                If OsDataNeedsLock = False Then
                    ' The Tool Does not need to be locked.
                    If OsData.LockedTo.Contains(String.Format("-{0}-", rowID)) = False Then
                        ' Appending keeps the list form: "-3-" with rowID 12 becomes "-3-12-".
                        OsData.LockedTo = String.Format("{0}{1}-", OsData.LockedTo, rowID)
                        HasbeenLocked = True
                        Changes_Made = True
                    Else
                        'Already Locked to the current WF-no changes to make
                        HasbeenLocked = True
                    End If
                ElseIf OsDataNeedsLock Then
                    ' The record is replaced with the preferred form only when the tool is used
                    ' exclusively with this workflow; otherwise it is left as it is.
                    If OsData.Used_Exclusive_With_WFID(rowID) Then
                        OsData.LockedTo = String.Format("P:-{0}-", rowID)
                        HasbeenLocked = True
                        Changes_Made = True
                    End If
                End If
                Changes_Made = True
            ElseIf OsData.isLocked Then
                If Not OsDataNeedsLock Then
                    ' So As We are not using the tool in this WF the lock should be removed
                    Dim strIsPreferred, strIsLocked As String
                    Dim foundAsPreferred As Boolean = False
                    strIsPreferred = "-" & rowID & "-"
                    'Check if not used as preferred
                    For Each TG In EditWorkFlow.TaskGroups
                        For Each Tsk In TG.Tasks
                            If Tsk.ToolSerialNo.Contains("#") = False Then
                                If Tsk.ToolSerialNo = OsData.SerialNo Then
                                    foundAsPreferred = True
                                    Exit For
                                End If
                            End If
                        Next Tsk
                        If foundAsPreferred Then Exit For
                    Next TG

                    ' The tool is still in a task, so only the "P:" and "L:" prefixes are dropped
                    ' and the workflow number stays as a plain reservation.
                    If foundAsPreferred Then
                        'the tool is still used in the workflow
                        'so we need to remove all lock status holders
                        strIsPreferred = String.Format("P:-{0}-", rowID)
                        strIsLocked = String.Format("L:-{0}-", rowID)
                        If OsData.LockedTo.Contains(strIsPreferred) Then
                            OsData.LockedTo = OsData.LockedTo.Replace("P:", "")
                            HasbeenLocked = True
                            Changes_Made = True
                        End If
                        If OsData.LockedTo.Contains(strIsLocked) Then
                            OsData.LockedTo = OsData.LockedTo.Replace("L:", "")
                            HasbeenLocked = True
                            Changes_Made = True
                        End If
                    Else
                        'not a preferred tool, just remove the workflow id data.
                        If OsData.LockedTo.Contains(String.Format("-{0}-", rowID)) Then
                            ' Cuts "12-" out, so "-3-12-" becomes "-3-".
                            OsData.LockedTo = OsData.LockedTo.Replace(String.Format("{0}-", rowID), "")
                            HasbeenLocked = True
                            Changes_Made = True
                            ' Once the last workflow number is gone, only the prefix and a dash
                            ' remain. That is turned back into the free marker "U:".
                            If OsData.LockedTo = "P:-" Or OsData.LockedTo = "L:-" Then
                                OsData.LockedTo = "U:"
                            End If
                        End If
                    End If
                ElseIf OsDataNeedsLock Then
                    'the tool is still used in the workflow
                    If OsData.LockedTo.Contains(String.Format("-{0}-", rowID)) = False Then
                        OsData.LockedTo = String.Format("{0}{1}-", OsData.LockedTo, rowID)
                        HasbeenLocked = True
                        Changes_Made = True
                    Else
                        'Already Locked to the current WF-no changes to make
                        HasbeenLocked = True
                    End If
                End If
            ElseIf OsDataNeedsLock Then
                If OsData.LockedTo.Contains(String.Format("-{0}-", rowID)) = False Then
                    OsData.LockedTo = String.Format("{0}{1}-", OsData.LockedTo, rowID)
                    HasbeenLocked = True
                    Changes_Made = True
                End If
            End If
            'LockTo Data get an extra "-" on the end than needed, need to find where it added but
            'getting rid of it here:
            OsData.LockedTo = OsData.LockedTo.Replace("--", "-")
            ' If no branch recorded the workflow, the user is told, and every task using this
            ' serial has ToolLocked cleared so the workflow no longer claims the lock.
            If HasbeenLocked = False Then
                FrmDialog.DisplayMessage(String.Format("Could not update the status of the tool with Serial No: {0} due to conflicts with its current status", OsData.SerialNo), "OK", Me, "This is most likely due to a conflict in the database entry")
                FrmDialog.ShowDialog(Me)
                ConvertWFToolLocked(EditWorkFlow, CurrentSerialNo, False)
            End If
        Next

        ' One save for every change, including those made by CleanupWorkflowReferences.
        If Changes_Made Then SysData.UofW.Tools.SaveChanges()
    End Sub
#End Region

    ''' <summary>
    ''' Strips this workflow's number from every tool record whose serial no task uses any more. A
    ''' preferred or locked entry "P:-12-" becomes "U:". A plain entry is cut out, so "-3-12-5-"
    ''' becomes "-3-5-". Returns True when any record changed.
    ''' </summary>
    Private Function CleanupWorkflowReferences() As Boolean
        CleanupWorkflowReferences = False
        Dim TasksTools As List(Of String) = New List(Of String)
        Dim rowID As String = String.Format("{0}", Short.Parse(EditWorkFlow.WorkflowID.Replace("WF", "")))
        Dim rowFullID = "-" & rowID & "-"
        For Each TG In EditWorkFlow.TaskGroups
            For Each Tsk In TG.Tasks
                ' Here a serial containing "#" anywhere is ignored, whereas SetToolDataBase only
                ' skips serials that start with "#".
                If Not TasksTools.Contains(Tsk.ToolSerialNo) Then
                    If Tsk.ToolSerialNo.Contains("#") = False Then
                        TasksTools.Add(Tsk.ToolSerialNo)
                    End If
                End If
            Next Tsk
        Next TG
        For Each OsData In SysData.UofW.Tools.GetAll
            If OsData.LockedTo.Contains(rowFullID) Then
                If Not TasksTools.Contains(OsData.SerialNo) Then
                    If OsData.LockedTo.Contains("P:" & rowFullID) Then
                        OsData.LockedTo = OsData.LockedTo.Replace("P:" & rowFullID, "U:")
                    ElseIf OsData.LockedTo.Contains("L:" & rowFullID) Then
                        OsData.LockedTo = OsData.LockedTo.Replace("L:" & rowFullID, "U:")
                    Else
                        OsData.LockedTo = OsData.LockedTo.Replace(rowFullID, "-")
                    End If

                    ' Is it also listed in usedtools
                    If UsedTools.Contains(OsData.SerialNo) Then
                        UsedTools.Remove(OsData.SerialNo)
                    End If
                    CleanupWorkflowReferences = True
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets ToolLocked on every task in every group of wf that uses this serial. ToolCanLock is
    ''' recomputed for each task from the active edit group and task, not from the task's own
    ''' position.
    ''' </summary>
    Public Sub ConvertWFToolLocked(ByVal wf As wfWorkflow, ByVal toolsno As String, ByVal SetasLocked As Boolean)
        Dim osData As DbTool = SysData.UofW.Tools.GetSingle(toolsno)
        For Each tg As wfTaskGroup In wf.TaskGroups
            For Each Tsk As daltaRa.Tasks.Common.wfTaskBase In tg.Tasks
                If Tsk.ToolSerialNo = toolsno Then
                    Tsk.ToolLocked = SetasLocked
                    Tsk.ToolCanLock = ToolEditor.CheckToolCanLock(osData, wfID, SystemSettings.ActiveEditGroup, SystemSettings.ActiveEditTask)
                End If
            Next
        Next
    End Sub
End Class
