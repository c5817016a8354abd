Imports System.Threading
Imports System.Text.RegularExpressions
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Sampler
Imports daltaRa.Tasks.Common
Imports daltaRa.Workflow
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' Holds shared state for a single validation run. The flags and lists below are reset by
''' DoValidation and read by the Editor after it returns.
''' </summary>
Public Module Validation
    Public Errorsfound As Boolean
    Public Warningsfound As Boolean
    Public Infofound As Boolean

    'private variables to validate input groups needing to be Assigned or not.
    Public PreRunValidationCompleted As Boolean = False
    Public WorkflowValidationCompleted As Boolean = False
    Private TaskGroup_Outputgroup As Integer = -1

    Private GenErrIndex As Object = -1
    Public ValidationGroup As Integer
    Public ValidationTask As Integer
    Public mixMessage_Serial As Boolean = False
    Public mixMessage_General As Boolean = False
    Private shakerPos As Integer = -1
    ''' <summary>
    ''' Collects output tube counts across calls for one task group, from its first task to its
    ''' last. That is why it lives at module level and not inside ValidateTask_InGroup.
    ''' </summary>
    Private output_Qty As List(Of Integer) = New List(Of Integer)
    Private maxQty As Integer = 0
    Private FixAllAccessories As Boolean = False
    ''' <summary>
    ''' Recreated by every DoValidation call and left in place afterwards for ValidationMessages.
    ''' </summary>
    Private m_messageRepository As wfMessageRepository = Nothing


    ''' <summary>
    ''' Special format used for EnumInputObjectType.SPE_MX and EnumInputObjectType.SPEED
    ''' </summary>
    Private Function FormatInputObjectTypeStringSPEmxSPEed(inputObjectType As String) As Object
        Select Case inputObjectType
            Case "SPE_MX"
                Return "SPEmx"
            Case "SPEED"
                Return "μSPEed"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Handler to check if the task relies on wfOptionalAccessories to run and if it is not installed.
    ''' Actually only applicable for the Magnetic Stirrer now.
    ''' </summary>
    ''' <param name="g">Taskgroup</param>
    ''' <param name="t">Task</param>
    Private Function MagneticStirrerRequiredByWorkflow(g As Integer, t As Integer)
        Dim result As Boolean = False
        ' make sure the task itself is the Magnetic Stirrer task
        If EditWorkFlow.TaskGroups(g).Tasks(t).BaseName = "Magnetic Stirrer" Then
            result = True
        End If
        ' if the task inside the taskgroup is not the Magnetic Stirrer, check whether its extended task function is the Magnetic Stirrer
        If EditWorkFlow.TaskGroups(g).Tasks(t).BaseName <> "Magnetic Stirrer" Then
            If EditWorkFlow.TaskGroups(g).Tasks(t).Variables.Contains(EnumVarName.ExtendedTaskFunction) Then
                If EditWorkFlow.TaskGroups(g).Tasks(t).Variables(EnumVarName.ExtendedTaskFunction).Value = "Magnetic Stirrer" Then
                    result = True
                End If
            End If
        End If
        Return result
    End Function
    ' *************************************************************************************************
    ' Validation - Validates the workflow for configuration settings via the use of various checks.
    '
    ' Param:       Integer - Task_Group
    '              Integer - Start_Task
    '              Integer - End_Task
    '              Boolean - withWFMessages -> Should we validate and produce errors for tasks which do not produce any WF Messages.
    ' *************************************************************************************************
    Public Function DoValidation(Optional ByVal Task_Group As Integer = -1, Optional ByVal Start_Task As Integer = -1, Optional ByVal End_task As Integer = -1, Optional ByVal withWFMessages As Boolean = False, Optional ByVal keepVolumeData As Boolean = False)

        ' With no task groups, callers receive Nothing instead of a status list.
        If EditWorkFlow.TaskGroups.Count < 1 Then Return Nothing
        Dim firstTask As Integer
        Dim lastTask As Integer
        Dim firstGroup As Integer
        Dim lastGroup As Integer
        Dim validationFailed As Boolean
        Dim task As wfTaskBase

        shakerPos = -1

        Try
            ' The active tool is cleared so checks that depend on the tool start from no tool
            ' selected.
            Commands.CommandBase.ActiveTool = Nothing        'reset activetool before validation starts

            ' When a workflow is active, its runningRestore flag decides how deck groups are
            ' reset. Otherwise they are reset as if not restoring.
            If Not IsNothing(ActiveWorkFlow) Then 'MBD reset configuration Nov
                EditWorkFlow.ResetDeckGroups(ActiveWorkFlow.runningRestore)


            Else
                EditWorkFlow.ResetDeckGroups(False)
            End If

            ' CHECK FOR STACKER GROUPS & ADD TO COMMAND QUEUE IF THERE ARE ANY
            Editor.SetGroupTypesAre()

            ' CLEAR THE VOLUME VALIDATION DATA (kept after a volume check, whose findings it lists)
            If Not keepVolumeData Then ClearThedata()

            ' Initialize the Validation Object
            wfValidator.Instance.InitValidationMessages(EditWorkFlow)

            ' RESET THE TASK GROUP VALIDATION VALUES FOR CAPPING RACK WHICH MAY HAVE CHANGED
            wfValidator.Instance.ResetCheckedCapped()

            wfValidator.Instance.AdjustGroupQty(EditWorkFlow)

            GroupColors.Reset()

            ' These flags are module-wide, so they must be cleared here or results from the
            ' previous run would carry over.
            mixMessage_Serial = False
            mixMessage_General = False
            Warningsfound = False
            Errorsfound = False : Infofound = False

            ' set task group(s) & task(s) to be validated (default = entire workflow)
            If Task_Group = -1 Then
                firstGroup = 0
                lastGroup = EditWorkFlow.TaskGroups.Count - 1
            Else
                firstGroup = Task_Group
                lastGroup = Task_Group
            End If

            ' adjust the workflow variables
            My.Forms.Editor_Workflow.AdjustVariables(-1, -1, -1)

            ' Clear any outstanding WF messages and then process all available messages
            If Not IsNothing(m_messageRepository) Then
                RemoveHandler wfMessageRouter.Messages, AddressOf wfMessageRouter_Messages
                m_messageRepository.Clear()
                m_messageRepository.Dispose()
                m_messageRepository = Nothing
            End If

            m_messageRepository = New wfMessageRepository()
            AddHandler wfMessageRouter.Messages, AddressOf wfMessageRouter_Messages

            ' validate the task groups and tasks required
            validationFailed = False
            For i As Integer = firstGroup To lastGroup

                If IsNothing(EditWorkFlow.TaskGroups(i)) Then Continue For

                ' Start_Task and End_task are applied to every group in the range, so they pick
                ' the same task indices in each group.
                If Start_Task = -1 Then
                    firstTask = 0
                Else
                    firstTask = Start_Task
                End If

                If End_task = -1 Then
                    lastTask = EditWorkFlow.TaskGroups(i).Tasks.Count - 1
                Else
                    lastTask = End_task
                End If

                'check the current task group and see if it is a sequential or batch, 
                'then check if the output group is a capped rack
                'and set the statement for the rest of the tasks in that group based on the initial findings
                TaskGroup_Outputgroup = -1 'set to default of Invalid for every new taskgroup

                ' Starting one below firstTask and incrementing at the top makes the loop cover
                ' firstTask to lastTask inclusive.
                Dim taskNo As Integer = firstTask - 1
                Do
                    taskNo += 1
                    If Not IsNothing(wfValidator.Validation_Status(i)) And wfValidator.Validation_Status(i).Count > 0 Then
                        If Not IsNothing(wfValidator.Validation_Status(i)(taskNo)) Then
                            wfValidator.Validation_Status(i)(taskNo).TaskHeader = GetTaskName(i, taskNo)
                            wfValidator.Validation_Status(i)(taskNo).TaskNo = taskNo
                            ' Each call overwrites validationFailed, so the check after the loop
                            ' sees the result of the last task validated in the group.
                            validationFailed = ValidateTask_InGroup(i, taskNo, , withWFMessages)
                        End If
                    End If
                    ' Needle positions are checked for every task in range, even when no status
                    ' entry exists for it.
                    wfValidator.Instance.CheckNeedlePositions(EditWorkFlow, i, taskNo)
                Loop While taskNo < lastTask

                If validationFailed = False Then

                    For assignedTaskNo As Integer = firstTask To lastTask
                        ' Router messages with no_validator are sorted by prefix. "WARN:" goes to
                        ' warnings and "INFO:" goes to info. Everything else, with or without
                        ' "ERROR:", counts as an error. Each message gets a CRLF appended.
                        Dim messages As List(Of wfMessageEventArgs) = m_messageRepository.FindAll(Function(p) p.MessageID = EnumMessageID.no_validator AndAlso p.GroupNo = i AndAlso p.TaskNo = assignedTaskNo)
                        For Each msg As wfMessageEventArgs In messages
                            If msg.Message <> "" Then
                                If msg.Message.ToUpper.StartsWith("WARN:") Then
                                    wfValidator.Validation_Status(msg.GroupNo)(msg.TaskNo).WarningText = Replace(msg.Message, "WARN:", "") & Chr(13) & Chr(10)
                                ElseIf msg.Message.ToUpper.StartsWith("INFO:") Then
                                    wfValidator.Validation_Status(msg.GroupNo)(msg.TaskNo).InfoText = Replace(msg.Message, "INFO:", "") & Chr(13) & Chr(10)
                                Else
                                    wfValidator.Validation_Status(msg.GroupNo)(msg.TaskNo).ErrorText = Replace(msg.Message, "ERROR:", "") & Chr(13) & Chr(10)
                                End If
                            End If
                        Next
                    Next
                End If
            Next

            wfValidator.Instance.LoadDeckGroupList(EditWorkFlow)

            'check group ids in 'volumes' group and then add any errors after verifying & updating the deck group validation info

            Dim deckGroupPosition As String = ""
            ' There is one slot per deck position, 0 to 15. A slot stays -1 unless a vortex task's
            ' output rack sits there, in which case it becomes 1.
            Dim VortexList() As Integer = {-1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1, -1}
            'track whether the workflow combines a vortex mixer task with a heater cooler task
            Dim TaskHasVortex As Boolean = False
            Dim VortexAtInputOrOutputOrSourcePosition As Boolean = False
            Dim ErroneousVortexLayout As Boolean = False

            ' The task argument is only used as a scratch variable inside the shared-filter check.
            ValidateSharedFilterGroupTasks(firstGroup, lastGroup, task)

            Dim SPE_group_index As List(Of Tuple(Of Integer, String))
            SPE_group_index = New List(Of Tuple(Of Integer, String))

            For j As Integer = firstGroup To lastGroup

                For t As Integer = 0 To EditWorkFlow.TaskGroups(j).Tasks.Count - 1
                    If MagneticStirrerRequiredByWorkflow(j, t) Then
                        ' This loop only exits when the accessory is configured or the user
                        ' cancels. Closing the Accessory Editor without configuring it shows the
                        ' prompt again.
                        Do
                            ' Check for wfOptionalAccessories with Model number 7727
                            If Not SysData.UofW.Accessories.Contains("7727") Then
                                ' Open popup
                                SysTools.WaitDisplay(GlobalForms.we, False, "", "", Nothing, Nothing, Nothing, Nothing, -1)
                                Common.Msg.dialogMessage = ""
                                Common.Msg.dialogReply = DialogResult.None
                                My.Forms.FrmDialog.DisplayMessage("Magnetic Stirrer is required but not configured." + vbCrLf + "Click 'Configure Accessory' to open Accessory Editor.", _
                                                 "Configure Accessory|Cancel", _
                                                 GlobalForms.we, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                                My.Forms.FrmDialog.ShowDialog(GlobalForms.we)
                                ' On Cancel the task keeps an error and the wait message for the
                                ' validation run is shown again.
                                If Common.Msg.dialogReply = DialogResult.Cancel Then
                                    wfValidator.Validation_Status(j)(t).ErrorText = "<point> Magnetic Stirrer must be configured. Use Accessory Editor to configure. Accessory Editor Location: Main Menu > Resources > Accessories"
                                    GlobalForms.we.DisplayWaitMessge("Validating workflow: " & EditWorkFlow.Name)
                                    Exit Do
                                End If

                                ' Open Accessory Editor
                                Common.Msg.dialogMessage = ""
                                Common.Msg.dialogReply = DialogResult.None
                                PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Resources_Accessories.ToString())
                                Dim frmAccessories As New Deck_Accessories
                                frmAccessories.LoadForm()
                                GlobalForms.we.Header_new.Hide()
                                frmAccessories.ShowDialog()
                                ' After the editor closes, the wait message is restored and the
                                ' loop re-checks the accessory list.
                                GlobalForms.we.DisplayWaitMessge("Validating workflow: " & EditWorkFlow.Name)
                            Else
                                Exit Do
                            End If
                        Loop
                    End If

                    If Not IsNothing(EditWorkFlow.TaskGroups(j).Tasks(t)) Then

                        'assign this task and check it's function against 
                        'the current group type (input, screen this group) 

                        task = EditWorkFlow.TaskGroups(j).Tasks(t)

                        CheckFilterLengthForFilterTasks(task, j, t)

                        If task.BaseName = "Vortex Mix" Then
                            TaskHasVortex = True
                        End If

                        If task.BaseName = "Temperature Control" Then
                            VortexAtInputOrOutputOrSourcePosition = True
                        End If

                        ' The error is raised only once per workflow. It lands on whichever task
                        ' completes the pair of a Vortex Mix task and a Temperature Control task,
                        ' in any order.
                        If VortexAtInputOrOutputOrSourcePosition = True And TaskHasVortex = True Then
                            If ErroneousVortexLayout = False Then
                                ErroneousVortexLayout = True
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> Vortex Mixer task and Heater Cooler task cannot be used together in the same workflow." 'WF-4083
                            End If
                        End If

                        If task.ToolType = ToolData.EnumToolType.PD_Luer AndAlso task.TaskType = EnumTaskType.Sequential Then
                            wfValidator.Validation_Status(j)(t).ErrorText = "<point> Batch task with Probe Dispenser with Luer Tip cannot be converted into a Sequential Task. Please recreate this task group with a different tool."
                        End If

                        If Not IsNothing(task.Variables) AndAlso task.Variables.Contains(EnumVarName.MeasuredVolume) AndAlso task.Variables.Contains(EnumVarName.AdjustVolume) Then
                            Dim measured As Single = CSng(task.Variables(EnumVarName.MeasuredVolume).FloatValue)
                            Dim setVol As Single = CSng(task.Variables(EnumVarName.AdjustVolume).FloatValue)
                            Dim maxDeviation As Single = AppGlobals.SET_SAMPLE_VOLUME_MEASURED_VALUE_DEVIATION
                            ' The band is centred on the desired volume and spans the full
                            ' deviation setting. For example, a desired volume of 100 with a
                            ' deviation setting of 0.2 accepts measured volumes from 90 to 110.
                            Dim setVolUpperBound As Single = (setVol + setVol * maxDeviation / 2)
                            Dim setVolLowerBound As Single = (setVol - setVol * maxDeviation / 2)
                            ' A measured volume of 0 means not yet measured. It is skipped here
                            ' and warned about in the Set Sample Volume check below.
                            If measured > 0 Then
                                If measured > setVolUpperBound Or measured < setVolLowerBound Then
                                    Dim warningMessage As String
                                    warningMessage = String.Format("<point> The measured volume {0}ul has a deviation of more than 10% from the desired volume {1}ul which is not ideal. Please review youe procedure or contact daltaRa Support.", measured, setVol)
                                    wfValidator.Validation_Status(j)(t).WarningText = warningMessage
                                End If
                            End If
                        End If

                        ' WF-4422 | Validate the settings range for FLowrates, RPM and Degree Celcius
                        For Each taskVariable As wfTaskVariable In task.Variables
                            Dim variableLowRange As Integer
                            Dim variableHighRange As Integer
                            Dim variableValue As Integer
                            ' Only variables whose low range, high range and value all parse as
                            ' integers are range-checked. Decimal or blank values are skipped.
                            If Integer.TryParse(taskVariable.LowRange, variableLowRange) And Integer.TryParse(taskVariable.HighRange, variableHighRange) And Integer.TryParse(taskVariable.Value, variableValue) Then
                                'The variable is within a valid range Low-High
                                If Not taskVariable.IsHidden Then
                                    ' Volume variables are excluded here and are checked in the
                                    ' Else branch only while StaticTaskVariables is shown and
                                    ' enabled.
                                    If taskVariable.Name <> "AspirateVolume" AndAlso Not taskVariable.Name.Contains("VariableVolume_") AndAlso taskVariable.Name <> "MakeUptoVolume" AndAlso taskVariable.Name <> "MeasuredVolume" AndAlso taskVariable.Name <> "AdjustVolume" Then
                                        If taskVariable.Name = "VolumeIncrement" Then
                                            'Low range is the min and high range is not considered for incremental values
                                            If CInt(taskVariable.Value) <= CInt(taskVariable.LowRange) Then
                                                wfValidator.Validation_Status(j)(t).ErrorText = String.Format("<point> {0} Value ({1} {2}) cannot be less than or equal to {3}{4}.", taskVariable.Label, taskVariable.Value, taskVariable.Units, taskVariable.LowRange, taskVariable.Units)
                                            End If
                                        Else
                                            'Low range is the min and high range is the max
                                            If CInt(taskVariable.Value) < CInt(taskVariable.LowRange) Or CInt(taskVariable.Value) > CInt(taskVariable.HighRange) Then
                                                'Exempt the Set Sample Volume Task; otherwise, all other task validation would stop until the task is deleted
                                                If Not task.BaseName.Contains("Set Sample Volume") Then
                                                    wfValidator.Validation_Status(j)(t).ErrorText = String.Format("<point> {0} Value ({1} {2}) Is outside the min And max threshold values ({3} - {4} {5}).", taskVariable.Label, taskVariable.Value, taskVariable.Units, taskVariable.LowRange, taskVariable.HighRange, taskVariable.Units)
                                                End If
                                            End If
                                        End If

                                    Else
                                        If task.Variables.Contains(EnumVarName.StaticTaskVariables) Then
                                            If Not task.Variables(EnumVarName.StaticTaskVariables).IsHidden Then
                                                If Not task.Variables(EnumVarName.StaticTaskVariables).IsDisabled Then
                                                    'Low range is the min and high range is the max
                                                    If CInt(taskVariable.Value) < CInt(taskVariable.LowRange) Or CInt(taskVariable.Value) > CInt(taskVariable.HighRange) Then
                                                        wfValidator.Validation_Status(j)(t).ErrorText = String.Format("<point> {0} Value ({1} {2}) Is outside the min And max threshold values ({3} - {4} {5}).", taskVariable.Label, taskVariable.Value, taskVariable.Units, taskVariable.LowRange, taskVariable.HighRange, taskVariable.Units)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        Next

                        If task.BaseName.Contains("Set Sample Volume") Then
                            'Get starting tube volume (AspirateVolume variable) and measured volume variables
                            Dim asp_Volume, measured_Volume As Single
                            If Not IsNothing(task.Variables) AndAlso task.Variables.Count > 0 Then
                                asp_Volume = Single.Parse(task.Variables(EnumVarName.AdjustVolume).Value)
                                measured_Volume = Single.Parse(task.Variables(EnumVarName.MeasuredVolume).Value)
                            Else
                                asp_Volume = 0.0
                                measured_Volume = 0.0
                            End If
                            'Instantiate list of set starting tube volumes for each input tube
                            Dim inputTubeVolumes As New List(Of Single)
                            Dim minStartingTubeVolume As Single
                            Dim minInputTubeVolume As Single
                            Dim maxInputTubeVolume As Single
                            If Not IsNothing(task.AuxDeckGroup) Then
                                For i As Integer = 0 To task.AuxDeckGroup.DeckObjects.Count() - 1
                                    'Check if no values have been set, then set volume to rack max vol
                                    If task.AuxDeckGroup.DeckObjects(i).SetTubeVolume = 0 Then
                                        inputTubeVolumes.Add(task.AuxDeckGroup.CurrentRack.MaxTubeVolume)
                                    Else
                                        'Volume values have been entered
                                        inputTubeVolumes.Add(task.AuxDeckGroup.DeckObjects(i).SetTubeVolume)
                                    End If
                                Next
                                minInputTubeVolume = inputTubeVolumes.Min
                                maxInputTubeVolume = inputTubeVolumes.Max
                                minStartingTubeVolume = minInputTubeVolume
                            Else
                                ' With no aux group the starting volume counts as 0, so any
                                ' positive desired volume raises the error below.
                                minStartingTubeVolume = 0.0
                            End If
                            If minStartingTubeVolume < asp_Volume Then wfValidator.Validation_Status(j)(t).ErrorText = "<point> The starting tube volume for a tube is less than the desired sample volume for the Set Sample Volume task. Please enter a starting volume greater than the desired sample volume."
                            If measured_Volume <= 0 Then wfValidator.Validation_Status(j)(t).WarningText = "<point> The Measured Volume entered is 0. Please measure the resulting desired volume and enter it as the 'Measured Volume' before approving the workflow."
                        End If


                        If task.Variables.Contains(EnumVarName.TubeGroupSource) Then
                            ' Group settings have the form "name:number". Field 1 is the deck
                            ' group number, and "*" marks a group that was deleted.
                            If task.Variables(EnumVarName.TubeGroupSource).Value.ToString = task.Variables(EnumVarName.TubeGroupWasteVolume).Value.ToString Then
                                If task.Variables(EnumVarName.TubeGroupSource).Value.ToString <> "*" Then
                                    wfValidator.Validation_Status(j)(t).WarningText = String.Format("<point> Please note that having the 'Wash Source' and 'Waste' as the same tube group (Group {0}) will set the max fill volume of the tube to {1}% of the max tube volume. You can change this percentage value in 'Settings > General Settings > Default Percent Tube Fill'.", task.Variables(EnumVarName.TubeGroupWasteVolume).Value.Split(CChar(":"))(1).ToString, SysData.UofW.Settings.GetSingle("DefaultPercentTubeFill").Value)
                                End If
                            End If
                        End If

                        ' Need to alert the user and skip this task
                        Dim sToolSerial As DbTool = SysData.UofW.Tools.GetSingle(task.ToolSerialNo)
                        If Not IsNothing(sToolSerial) Then
                            Dim sCalstr As String = sToolSerial.ToolCalibrationIncompleteCheck()
                            If sCalstr <> "" Then wfValidator.Validation_Status(j)(t).WarningText = sCalstr
                        End If

                        'validates the cartridge group is the same type for the SPE tasks
                        If (task.InputObjectType = "SPE_MX" Or task.InputObjectType = "SPEED") AndAlso task.InputGroupIndex > -1 Then
                            Dim selected_spe_group_index As Object = Tuple.Create(Convert.ToInt32(task.InputGroupIndex), task.InputObjectType.ToString)
                            For Each group_index As Tuple(Of Integer, String) In SPE_group_index
                                If group_index.Item1 = selected_spe_group_index.Item1 Then
                                    If group_index.Item2 <> selected_spe_group_index.Item2 Then
                                        wfValidator.Validation_Status(j)(t).ErrorText = "<point> The selected cartridge group is also selected for a different type of SPE task. Please select a different cartridge group or create a new one."
                                    End If
                                End If
                            Next
                            ' Tuples compare by value, so each (group index, SPE type) pair is
                            ' stored only once.
                            If Not SPE_group_index.Contains(selected_spe_group_index) Then
                                SPE_group_index.Add(Tuple.Create(task.InputGroupIndex, task.InputObjectType))
                            End If
                        End If

                        If IsStirrerTask(task) Then
                            ' Accepted stir speeds are 25 to 100 inclusive.
                            If task.Variables(EnumVarName.StirSpeed).IntegerValue < 25 Or task.Variables(EnumVarName.StirSpeed).IntegerValue > 100 Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> " & task.Variables(EnumVarName.StirSpeed).Label & " has incorrect value. Possible Values: 25, 50, 75 and 100"
                            End If
                        End If

                        'Adding validation for scheduler and Pause time in pause task
                        If IsSchedulerTask(task) Then
                            If Not task.IsFirstTaskInWorkflow Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> Scheduler Task must be the first task in the workflow."
                            End If
                            ' The values "00:00" and "0" mean the schedule was never set.
                            ' This Pause names no schedule days or repeat (only its START_TIME): those
                            ' checks apply where the task has them.
                            If task.Variables.Contains(EnumVarName.Schedule_CustomDaysOfWeek) AndAlso task.Variables(EnumVarName.Schedule_CustomDaysOfWeek).Value = "00:00" Or _
                               task.Variables.Contains(EnumVarName.Schedule_CustomDaysOfWeek) AndAlso task.Variables(EnumVarName.Schedule_CustomDaysOfWeek).Value = "0" Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> " & task.Variables(EnumVarName.Schedule_CustomDaysOfWeek).Label & " must be set."
                            End If
                            If task.Variables.Contains(EnumVarName.RepeatDays) AndAlso task.Variables(EnumVarName.RepeatDays).Value = "" Or _
                               task.Variables.Contains(EnumVarName.RepeatDays) AndAlso task.Variables(EnumVarName.RepeatDays).Value = "*" Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> " & task.Variables(EnumVarName.RepeatDays).Label & " is missing."
                            End If
                        End If

                        If IsPauseTask(task) Then
                            If task.Variables(EnumVarName.PAUSE_TIME).Value = "0" Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> " & task.Variables(EnumVarName.PAUSE_TIME).Label & " must be set."
                            End If
                            If task.Variables.Contains(EnumVarName.ResumeDateTime) AndAlso (task.Variables(EnumVarName.ResumeDateTime).Value = "" Or _
                               task.Variables(EnumVarName.ResumeDateTime).Value = "*") Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> " & task.Variables(EnumVarName.ResumeDateTime).Label & " is missing."
                            End If
                        End If

                        If IsVortexTask(task) Then
                            If Not IsNothing(task.OutputDeckGroup) Then
                                Dim recommendedRpm As Integer = Convert.ToInt32(SysData.UofW.RackClasses.GetSingle(task.OutputDeckGroup.RackClassID).RecommendedRpm)
                                Dim recommendedRpm7506 As Integer = Convert.ToInt32(SysData.UofW.RackClasses.GetSingle(task.OutputDeckGroup.RackClassID).RecommendedRpm_7506)
                                ' A rack class with both recommended RPMs at 0 cannot be used with
                                ' either mixer. Otherwise the mechanical maximum for the selected
                                ' pin type is checked.
                                If recommendedRpm = 0 And recommendedRpm7506 = 0 Then
                                    ' Deck positions are shown to the user 1-based.
                                    deckGroupPosition = (task.OutputDeckGroup.CurrentRack.Position + 1).ToString
                                    wfValidator.Validation_Status(j)(t).ErrorText = "<point> The rack at deck position " & deckGroupPosition & " is not compatible with Vortex Mixers. Please choose another rack."
                                Else
                                    If task.Variables(EnumVarName.MIX_TYPE).Value = "2 Pin" Then
                                        If task.OutputDeckGroup.CurrentRack.RackClass.MechanicalMaxRpm = 0 Then
                                            deckGroupPosition = (task.OutputDeckGroup.CurrentRack.Position + 1).ToString
                                            wfValidator.Validation_Status(j)(t).ErrorText = "<point> The rack at deck position " & deckGroupPosition & " cannot be Vortex Mixed by a 2-Pin Vortex Mixer. Please choose another rack."
                                        End If
                                    ElseIf task.Variables(EnumVarName.MIX_TYPE).Value = "4 Pin" Then
                                        If task.OutputDeckGroup.CurrentRack.RackClass.MechanicalMaxRpm_7506 = 0 Then
                                            deckGroupPosition = (task.OutputDeckGroup.CurrentRack.Position + 1).ToString
                                            wfValidator.Validation_Status(j)(t).ErrorText = "<point> The rack at deck position " & deckGroupPosition & " cannot be Vortex Mixed by a 4-Pin Vortex Mixer. Please choose another rack."
                                        End If
                                    End If
                                End If
                                ' The 0-based rack position indexes VortexList directly, so it
                                ' must lie between 0 and 15.
                                VortexList(task.OutputDeckGroup.CurrentRack.Position) = 1
                            End If

                            ' WF-1878 - Vortex Mixer Mix After cannot be set to Each Dispense for 4-Pin Vortex Mixer
                            Dim mixAfterVortexErrorMessage As String = ""
                            If task.Variables.Contains(EnumVarName.MIX_TYPE) Then
                                If task.Variables(EnumVarName.MIX_TYPE).Value = "4 Pin" Then
                                    If task.Variables.Contains(EnumVarName.MIX_SETTINGS_MOMENT_TYPE) Then
                                        If task.Variables(EnumVarName.MIX_SETTINGS_MOMENT_TYPE).Value = "Each Dispense" Then
                                            mixAfterVortexErrorMessage = "<point> 4-Pin Vortex Mixers cannot have 'Mix after' set to 'Each Dispense'. Must be 'End of Task'."
                                            ' The Contains test stops the same text from being
                                            ' added twice. HasErrors is set directly as well.
                                            If Not wfValidator.Validation_Status(j)(t).ErrorText.Contains(mixAfterVortexErrorMessage) Then
                                                wfValidator.Validation_Status(j)(t).ErrorText = mixAfterVortexErrorMessage
                                            End If
                                            wfValidator.Validation_Status(j)(t).HasErrors = True
                                        End If
                                    End If
                                    If task.Variables.Contains(EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING) Then
                                        If task.Variables(EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING).Value = "No" Then
                                            mixAfterVortexErrorMessage = "<point> 4-Pin Vortex Mixers must Wait For Completion. Set 'WaitForCompletion' to 'Yes'."
                                            If Not wfValidator.Validation_Status(j)(t).ErrorText.Contains(mixAfterVortexErrorMessage) Then
                                                wfValidator.Validation_Status(j)(t).ErrorText = mixAfterVortexErrorMessage
                                            End If
                                            wfValidator.Validation_Status(j)(t).HasErrors = True
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If IsSerialDiluteTask(task) = True Then
                            wfValidator.Validation_Status(j)(t).WarningText = "<point>A series of vials should be preloaded with a solvent/solution in a separate task group, using Add Diluent, before the Serial Dilution task group. Also, a vial mix (syringe or vortex) should be included after each dispense to ensure vial homogeneity before the next dilution."
                        End If

                        Dim deckpos As Integer = -1
                        If task.BaseName.Contains("Vortex Mix") AndAlso task.OutputGroupIndex > -1 Then
                            ' Only applies when the group has more than one task. The vortex
                            ' output group must also be used as an input, aux or output group by
                            ' another non-vortex task in the same task group.
                            If EditWorkFlow.TaskGroups(j).Tasks.Count > 1 Then
                                'WF-2387
                                Dim IsGroupExist As Boolean = False
                                For preTaskCount As Integer = 0 To EditWorkFlow.TaskGroups(j).Tasks.Count - 1
                                    If Not IsNothing(EditWorkFlow.TaskGroups(j).Tasks(preTaskCount)) Then
                                        Dim preTask As wfTaskBase = EditWorkFlow.TaskGroups(j).Tasks(preTaskCount)
                                        If Not preTask.BaseName.Contains("Vortex Mix") Then
                                            If preTask.InputGroupIndex > -1 And task.OutputGroupIndex = preTask.InputGroupIndex Then
                                                'Selected Input DeckGroup for the Vortex Mix exist in the Taskgroup earlier Selctions
                                                IsGroupExist = True
                                                Exit For
                                            ElseIf preTask.AuxGroupIndex > -1 AndAlso task.OutputGroupIndex = preTask.AuxGroupIndex Then
                                                'Selected Aux DeckGroup for the Vortex Mix exist in the Taskgroup earlier Selctions
                                                IsGroupExist = True
                                                Exit For
                                            ElseIf preTask.OutputGroupIndex > -1 AndAlso task.OutputGroupIndex = preTask.OutputGroupIndex Then
                                                'Selected Output DeckGroup for the Vortex Mix exist in the Taskgroup earlier Selctions
                                                IsGroupExist = True
                                                Exit For
                                            Else
                                                'Selected DeckGroup from the taskgroup is not exist in the Taskgroup earlier Selctions
                                                IsGroupExist = False
                                            End If
                                        End If
                                    End If
                                Next
                                If Not IsGroupExist Then
                                    wfValidator.Validation_Status(j)(t).ErrorText = "<point> Invalid group selected for Vortex Mixer. Please select a group within the task group." 'WF-2387
                                End If

                            End If
                        End If

                        ' CHECK FOR WASH TASKGROUP WASTE DECK GROUP BEING AN OUTPUT PORT
                        If task.AuxGroupIndex > -1 Then
                            ' An aux (source) group that starts on an output port is a waste port
                            ' and cannot be used as a source.
                            If task.AuxDeckGroup.CurrentRack.IsType(SMPORT.GetOutputPorts, task.AuxDeckGroup.StartPos, True) Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> The deck-group selected for the Task Source/Input is not allowed since it is a Waste Port."
                            End If
                        End If
                        'Check for waste ports being used as sources. 
                        If task.BaseName.Contains("Extra Tool Wash") AndAlso task.AuxGroupIndex > -1 Then
                            ' WF Ports are allowed in case of Extra Tool Wash Tasks
                            If Not task.AuxDeckGroup.CurrentRack.IsType(SMPORT.GetAllInputPorts, -1, True) Then
                                If wfValidator.Instance.WF_DeckGroups.Contains(task.AuxGroupIndex) Then
                                    wfValidator.Validation_Status(j)(t).ErrorText = "<point> The deck-group selected for the Wash Source is not allowed since it is also selected as a task deck-group in at least one task."
                                End If
                            End If
                        End If

                        ' VALIDATE WASTE PORT NOT ALSO USED AS WASH WASTE
                        If task.Variables.Contains(EnumVarName.WashMethod) Then
                            If Not task.Variables(EnumVarName.WashMethod).Value.ToUpper.Contains("NEVER") Then
                                If task.Variables.Contains(EnumVarName.TubeGroupSource) Then
                                    If task.Variables(EnumVarName.TubeGroupSource).Value.Contains(":") Then
                                        ' Field 1 of the "name:number" value is the deck group
                                        ' number. Convert.ToInt16 throws if that field is not
                                        ' numeric.
                                        deckpos = Convert.ToInt16(MyString.GetSplit(1, task.Variables(EnumVarName.TubeGroupSource).Value, ":"))
                                        If wfValidator.Instance.WF_DeckGroups.Contains(deckpos) Then
                                            If Not task.DeckGroups(deckpos).CurrentRack.IsType(SMPORT.GetAllPorts, -1, True) Then
                                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> The deck-group selected for the Wash Source is not allowed since it is also selected as a task deck-group in at least one task."
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If task.BaseName.Contains("Extra Tool Wash") Then
                            If task.OutputGroupIndex > -1 Then
                                'WF Ports are allowed in case of Extra Tool Wash Tasks
                                If Not task.OutputDeckGroup.CurrentRack.IsType(SMPORT.GetAllPorts, -1, True) Then
                                    If wfValidator.Instance.WF_DeckGroups.Contains(task.OutputGroupIndex) Then
                                        wfValidator.Validation_Status(j)(t).ErrorText = "<point> The deck-group selected for the Wash Waste is not allowed since it is also selected as a task deck-group in at least one task."
                                    End If
                                End If
                            End If
                        End If

                        If task.Variables.Contains(EnumVarName.WashMethod) Then
                            If Not task.Variables(EnumVarName.WashMethod).Value.ToUpper.Contains("NEVER") Then
                                If task.Variables.Contains(EnumVarName.TubeGroupWasteVolume) Then
                                    If task.Variables(EnumVarName.TubeGroupWasteVolume).Value.Contains(":") Then
                                        deckpos = Convert.ToInt16(MyString.GetSplit(1, task.Variables(EnumVarName.TubeGroupWasteVolume).Value, ":"))
                                        If wfValidator.Instance.WF_DeckGroups.Contains(deckpos) Then
                                            If Not task.DeckGroups(deckpos).CurrentRack.IsType(SMPORT.GetAllPorts, -1, True) Then
                                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> The deck-group selected for the Wash Waste is not allowed since it is also selected as a task deck-group in at least one task."
                                            End If
                                        End If
                                    End If
                                End If

                                ' VALIDATE WASTE PORT NOT ALSO USED AS PRIME WASTE
                                If task.Variables.Contains(EnumVarName.TubeGroupPrimeWaste) Then
                                    If task.Variables(EnumVarName.TubeGroupPrimeWaste).Value.Contains(":") Then
                                        deckpos = Convert.ToInt16(MyString.GetSplit(1, task.Variables(EnumVarName.TubeGroupPrimeWaste).Value, ":"))
                                        If wfValidator.Instance.WF_DeckGroups.Contains(deckpos) Then
                                            If Not task.DeckGroups(deckpos).CurrentRack.IsType(SMPORT.GetAllPorts, -1, True) Then
                                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> The deck-group selected for the Prime Waste is not allowed since it is also selected as a task deck-group in at least one task."
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' VALIDATE WASTE PORT NOT ALSO USED FOR DISCARD VOLUME
                        If task.BaseClass = "Base_SPE_Elute" Then
                            If task.Variables.Contains(EnumVarName.TubeGroupDiscardVolume) Then
                                If task.Variables(EnumVarName.TubeGroupDiscardVolume).Value.Contains(":") Then
                                    deckpos = Convert.ToInt16(MyString.GetSplit(1, task.Variables(EnumVarName.TubeGroupDiscardVolume).Value, ":"))
                                    If wfValidator.Instance.WF_DeckGroups.Contains(deckpos) Then
                                        wfValidator.Validation_Status(j)(t).ErrorText = "<point> The deck-group selected for the Discard Volume in uSPEed Elute is not allowed since it is also selected as a task deck-group in at least one task."
                                    End If
                                End If
                            End If
                        End If


                        'Check for same group for input and output 
                        If Not IsNothing(task.InputDeckGroup) And Not IsNothing(task.OutputDeckGroup) Then
                            ' A group whose type list starts with Input followed by Output is used
                            ' as both, which means the task's input and output are the same group.
                            If task.InputDeckGroup.GroupTypesAre.Count > 1 And task.OutputDeckGroup.GroupTypesAre.Count > 1 Then
                                If task.InputDeckGroup.GroupTypesAre(0).GroupType = EnumGroupType.Input And task.InputDeckGroup.GroupTypesAre(1).GroupType = EnumGroupType.Output And
                                    task.OutputDeckGroup.GroupTypesAre(0).GroupType = EnumGroupType.Input And task.OutputDeckGroup.GroupTypesAre(1).GroupType = EnumGroupType.Output Then
                                    wfValidator.Validation_Status(j)(t).ErrorText = "<point> Input and Output group is the same group. Create another group for Input or Output. Cannot have Input and Output as one group."
                                End If
                            End If
                        End If

                        'Check for same group for source and output 
                        If task.AuxGroupIndex > -1 And task.OutputGroupIndex > -1 Then
                            If task.AuxGroupIndex = task.OutputGroupIndex Then
                                wfValidator.Validation_Status(j)(t).ErrorText = "<point> Source and Output group are the same group. Create another group for Source or Output."
                            End If
                        End If


                        ' CHECK DECK GROUPS FOR INPUT/SOURCE AND NO DUPLICATES
                        If task.InputIsType <> EnumGroupIs.Object AndAlso task.InputGroupIndex > -1 Then

                            ' WF_SampleDeckGroups lists one-to-one sample groups. Using one of
                            ' them as a task's input or source produces the shared-group error.
                            For k As Integer = 0 To wfValidator.Instance.WF_SampleDeckGroups.Count - 1
                                If wfValidator.Instance.WF_SampleDeckGroups(k).index = task.InputGroupIndex Then
                                    AddSharedSampleError(k, j, t, task)
                                End If
                            Next
                        End If

                        If task.AuxIsType <> EnumGroupIs.Object AndAlso task.AuxGroupIndex > -1 Then
                            For k As Integer = 0 To wfValidator.Instance.WF_SampleDeckGroups.Count - 1
                                If wfValidator.Instance.WF_SampleDeckGroups(k).index = task.AuxGroupIndex Then
                                    AddSharedSampleError(k, j, t, task)
                                End If
                            Next
                        End If

                        Dim inputVialVolumeWarning = "<point> For this Task, the input volume(s) are not validated by the software." _
                    + "It assumes sufficient volume to complete all Task processes including washing and priming." _
                    + "PLEASE ENSURE TOTAL INPUT VIAL VOLUME WILL ALLOW THE TASK TO BE COMPLETED."
                        ' The warning is raised when any tube in an object-type group has no
                        ' starting volume set. One such tube is enough.
                        If task.InputIsType = EnumGroupIs.Object AndAlso task.InputGroupIndex > -1 Then

                            Dim inputSampleTubeCount = task.InputDeckGroup.DeckObjects.Count() - 1
                            For i As Integer = 0 To inputSampleTubeCount
                                If task.InputDeckGroup.DeckObjects(i).SetTubeVolume = 0 Then
                                    wfValidator.Validation_Status(j)(t).WarningText = inputVialVolumeWarning
                                    Exit For
                                End If
                            Next
                        End If

                        If task.AuxIsType = EnumGroupIs.Object AndAlso task.AuxGroupIndex > -1 Then

                            Dim auxSampleTubeCount = task.AuxDeckGroup.DeckObjects.Count() - 1
                            For i As Integer = 0 To auxSampleTubeCount
                                If task.AuxDeckGroup.DeckObjects(i).SetTubeVolume = 0 Then
                                    wfValidator.Validation_Status(j)(t).WarningText = inputVialVolumeWarning
                                    Exit For
                                End If
                            Next
                        End If

                        'IMPLEMENT WF-2800 AUTOMATIC FILTER LENGTH PREPOPULATION
                        If AppGlobals.IsSPSPETask(task.BaseName) Then
                            If Not IsNothing(task.InputDeckGroup) Then
                                If task.InputDeckGroup.CurrentDeckObj.CartridgeTypeId < 0 Then
                                    wfValidator.Validation_Status(j)(t).ErrorText = "<point> The Input Group for this task requires a Cartridge Type to be selected in the Tube Editor."
                                End If
                            End If
                        End If

                        If task.Variables.Contains(EnumVarName.REQUIRE_SERIAL_NO_TOOL) Then
                            If task.Variables(EnumVarName.REQUIRE_SERIAL_NO_TOOL).Value = "Yes" Then
                                If Not IsNothing(sToolSerial) AndAlso sToolSerial.isGeneric Then
                                    Dim maxToolVolume As Int32 = Database.UofW.UofWork.ToolClasses.GetSingle(task.ToolClassID).MaxVolume
                                    wfValidator.Validation_Status(j)(t).ErrorText = "<point> " & String.Format(AppGlobals.REGISTERED_TOOL_REQUIRED, maxToolVolume, "Requires Serial No. Tool")
                                End If
                            End If
                        End If


                        CheckNeedleBaseOffsetByDeckGroup(task.AuxGroupIndex, task.AuxDeckGroup, j, t)
                        CheckNeedleBaseOffsetByDeckGroup(task.OutputGroupIndex, task.OutputDeckGroup, j, t)
                        CheckNeedleBaseOffsetByDeckGroup(task.InputGroupIndex, task.InputDeckGroup, j, t)


                        ' WF - 3158
                        If task.Variables.Contains(EnumVarName.EnableAntiDrip) Then
                            If Not task.Variables(EnumVarName.EnableAntiDrip).BoolValue Then
                                wfValidator.Validation_Status(j)(t).WarningText = "<point> The Anti-Drip Procedure for the Probe Dispenser is disabled in the Task Advanced Settings. This may cause the formation of droplets on top of the vial caps after dispensing into them."
                            End If
                        End If


                        ' Per-task flags are rolled up into the module-wide result flags.
                        If wfValidator.Validation_Status(j)(t).HasErrors Then Errorsfound = True
                        If wfValidator.Validation_Status(j)(t).HasWarnings Then Warningsfound = True
                        If wfValidator.Validation_Status(j)(t).HasInfo Then Infofound = True
                    End If
                Next
            Next


            ' Finally, after checking entire WF,  check Rack Interference from RunCommands
            Dim deckList As List(Of DbRack) = EditWorkFlow.Convert_WfRacks_To_DBRacks(EditWorkFlow.WFRacks, False)
            Dim dbRacksForInterference As New List(Of String)
            dbRacksForInterference = RunCommands.RackInterferences(-1, deckList, True)
            If Not IsNothing(dbRacksForInterference) Then
                If dbRacksForInterference.Count > 0 Then
                    Dim vsLocal = New wfValidator.ValidationStatus
                    ' Each entry has the form "a:b" with a trailing comma and holds 0-based deck
                    ' positions. Only the first pair is reported. For example, "3:4," becomes deck
                    ' numbers 4 and 5.
                    Dim firstRack As Integer = Convert.ToInt16(dbRacksForInterference(0).Trim(",").Split(":")(0)) + 1
                    Dim secondRack As Integer = Convert.ToInt16(dbRacksForInterference(0).Trim(",").Split(":")(1)) + 1
                    vsLocal.ErrorText = "<point> A gap must be left between the racks at deck numbers " & firstRack & " and " & secondRack & "."
                    wfValidator.GeneralError_Validation_Status.Add(vsLocal)
                    Errorsfound = True
                    vsLocal = Nothing
                End If
            End If

            'clean deckList
            deckList = Nothing

            'WF-2826 If the workflow contains a vortex mixer, redefine the rack positionsID at the bay
            'that correspond to a Vortex Mixer rack, so they can be use by LifeCycleCounter to track usage
            AppGlobals.VortexMixer.SetDeckPositions(VortexList)

            'WF-3038 validation:The system cannot handle vortex mixers overlaping.
            Dim VortexMixerRackCheck As String = ValidateVortexMixerInstallations(dbRacksForInterference, False)
            ' Any non-empty result sets Errorsfound, but only text that carries the "<point>"
            ' marker is added as a general error.
            If VortexMixerRackCheck.Length > 0 Then
                Dim vsLocal = New wfValidator.ValidationStatus

                If VortexMixerRackCheck.Contains("<point>") Then 'WF-4873
                    vsLocal.ErrorText = VortexMixerRackCheck
                    wfValidator.GeneralError_Validation_Status.Add(vsLocal)
                End If
                Errorsfound = True
                vsLocal = Nothing
            End If

            Dim vmd_start_error_src_this_task = False
            Dim iErr_src_this_task As Integer = -1
            Dim iErr_src_affected_task As Integer = -1

            Dim vmd_start_error_Dst_this_task = False
            Dim iErr_Dst_this_task As Integer = -1
            Dim iErr_Dst_affected_task As Integer = -1

            ' Each Val_Vol_Data holds the error markers for one deck group, in task order.
            ' Consecutive real errors form a run. The first marker in a run gets the formatted
            ' text and becomes the owner. Each later marker is only flagged and is listed on the
            ' owner as "group:task". For example, markers for 0:1, 0:2 and 1:0 with no break give
            ' task 0:1 the text, and its AffectedTasks_Source gets "0:2" and "1:0".
            For Each vv As Val_Vol_Data In VolData.VolValData

                If vv.SourceErrMarker.Count > 0 Then
                    ' The run state is reset for each deck group, so an owner never collects
                    ' affected tasks from another group's markers.
                    vmd_start_error_src_this_task = False
                    For Each errCat As Group_ErrData In vv.SourceErrMarker
                        If errCat.ErrCode = eVolErr_Codes.NOERROR Then
                            Continue For
                        ElseIf errCat.ErrCode = eVolErr_Codes.INVALID Or errCat.GroupType = eGroupType.UnK Then
                            vmd_start_error_src_this_task = False : iErr_src_this_task = -1 : iErr_src_affected_task = -1
                        Else

                            If vmd_start_error_src_this_task = False Then
                                vmd_start_error_src_this_task = True
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).TasksUsingGroup = vv.TasksUsingGroup

                                Dim task_x As wfTaskBase = EditWorkFlow.TaskGroups(errCat.ErrTaskGroupIndex).Tasks(errCat.ErrTaskIndex)
                                Dim errTExt As String = FormatErrorMsg(task_x, vv, errCat)
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).HasSourceErrors = True
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).SourceErrorText = errTExt
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).ErrSourceGroupMarker = errCat

                                iErr_src_this_task = errCat.ErrTaskGroupIndex
                                iErr_src_affected_task = errCat.ErrTaskIndex
                                Errorsfound = True

                            Else
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).HasSourceErrors = True
                                If iErr_src_this_task > -1 And iErr_src_affected_task > -1 Then
                                    wfValidator.Validation_Status(iErr_src_this_task)(iErr_src_affected_task).AffectedTasks_Source.Add(String.Format("{0}:{1}", errCat.ErrTaskGroupIndex, errCat.ErrTaskIndex))
                                End If

                            End If
                        End If
                    Next
                End If

                If vv.OutputErrMarker.Count > 0 Then
                    vmd_start_error_Dst_this_task = False
                    For Each errCat As Group_ErrData In vv.OutputErrMarker
                        If errCat.ErrCode = eVolErr_Codes.NOERROR Then
                            Continue For
                        ElseIf errCat.ErrCode = eVolErr_Codes.INVALID Or errCat.GroupType = eGroupType.UnK Then
                            vmd_start_error_Dst_this_task = False : iErr_Dst_this_task = -1 : iErr_Dst_affected_task = -1
                        Else

                            If vmd_start_error_Dst_this_task = False Then
                                vmd_start_error_Dst_this_task = True
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).TasksUsingGroup = vv.TasksUsingGroup

                                Dim task_x As wfTaskBase = EditWorkFlow.TaskGroups(errCat.ErrTaskGroupIndex).Tasks(errCat.ErrTaskIndex)
                                Dim errTExt As String = FormatErrorMsg(task_x, vv, errCat)
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).HasOutputErrors = True
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).OutputErrorText = errTExt
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).ErrOutputGroupMarker = errCat

                                iErr_Dst_this_task = errCat.ErrTaskGroupIndex
                                iErr_Dst_affected_task = errCat.ErrTaskIndex
                                Errorsfound = True

                            Else
                                wfValidator.Validation_Status(errCat.ErrTaskGroupIndex)(errCat.ErrTaskIndex).HasOutputErrors = True
                                If iErr_Dst_this_task > -1 And iErr_Dst_affected_task > -1 Then
                                    wfValidator.Validation_Status(iErr_Dst_this_task)(iErr_Dst_affected_task).AffectedTasks_Output.Add(String.Format("{0}:{1}", errCat.ErrTaskGroupIndex, errCat.ErrTaskIndex))
                                End If
                            End If
                        End If
                    Next
                End If

            Next

            'WF-4081 Mismatch tube volume
            CheckTubeVolumeMisMatchInMultiRackDeckGroups()

            'COMBINED - ADD rack interference check from the  preparations - need to work out mismatched tubes
            RackInterferenceCheck()

            If SavedRelationships.Instance.HasData() Then
                ' Any open sample-group editor is closed first. A fresh one is created only to run
                ' the relationship check, and it is disposed again afterwards.
                If Not IsNothing(GlobalForms.esg) Then GlobalForms.esg.Close() : GlobalForms.esg.Dispose() : GlobalForms.esg = Nothing

                GlobalForms.esg = New Editor_SampleGroups
                GlobalForms.esg.Loadform(Form.ActiveForm)

                '## if there is relationship data then need to check the current 'table assignments' for validity
                Dim errSt As String : errSt = ""
                If Not GlobalForms.esg.ValidateSampleTableRelationships(False, False, False, errSt, True, False, False) Then
                    Dim val As New wfValidator.ValidationStatus
                    val.ErrorText = "<point> [Sample~Table] " & errSt
                    wfValidator.GeneralError_Validation_Status.Add(val)
                    Errorsfound = True
                    val = Nothing
                End If
                GlobalForms.esg.Close() : GlobalForms.esg.Dispose() : GlobalForms.esg = Nothing
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so callers receive whatever status was recorded
            ' before the failure.
            DebugHelper.WriteDebugError(ex)
        Finally
            ' Volume validation data is cleared on every exit, so the next run starts empty.
            ClearThedata()
        End Try

        ' The handler is detached once validation ends, but the repository is kept so
        ' ValidationMessages can still return this run's messages. The Catch above swallows every
        ' exception, so this line runs on every path.
        RemoveHandler wfMessageRouter.Messages, AddressOf wfMessageRouter_Messages


        Return wfValidator.Validation_Status


    End Function

    ''' <summary>
    ''' Validates the Installations of the Vortex mixers whether space is available for the mixers
    ''' </summary>
    Public Function ValidateVortexMixerInstallations(ByRef interferences As List(Of String), Optional ByVal addInterferences As Boolean = False) As String

        Dim RackPositonArray() As String = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
        Dim firstGroup As Integer = 0
        Dim lastGroup As Integer = (EditWorkFlow.TaskGroups.Count - 1)
        Dim firstTask As Integer = 0
        Dim lastTask As Integer = -1
        Dim vortexMatSpan As String = ""
        Dim result As String = ""
        Dim dpNo As Integer = -1
        Dim hasVortex As Boolean = False
        Dim field_separator As String = "║"
        Dim stdVortexPosMatSpans() As String
        Dim stdVortexPosDescription() As String
        Dim vortexPosition As Integer = -1

        ' WF-1489 Always make sure global VORTEX arrays are upto date
        For count As Integer = 0 To RackPositonArray.Length - 1
            ' Positions whose class ID is "0000" are skipped and stay as empty strings in the
            ' array.
            If DeckData.gWFRacks(count).ClassID = "0000" Then
                Continue For
            Else
                ' Field order is class ID, position, rack class name, description and mat span,
                ' separated by "║".
                RackPositonArray(count) = DeckData.gWFRacks(count).ClassID & field_separator & DeckData.gWFRacks(count).Position & field_separator & DeckData.gWFRacks(count).RackClass.Name & field_separator & DeckData.gWFRacks(count).RackClass.Description & field_separator & DeckData.gWFRacks(count).RackClass.MatSpan
            End If
        Next
        stdVortexPosMatSpans = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
        stdVortexPosDescription = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
        ' The mixer types and standard racks must be filled in before ValidatePositions is called
        ' below.
        PopulateVortexValidationArrays(firstGroup, lastGroup)

        For groupNo As Integer = firstGroup To lastGroup

            If IsNothing(EditWorkFlow.TaskGroups(groupNo)) Then Continue For

            Dim taskNo As Integer = firstTask - 1
            Do

                taskNo += 1

                Dim tclass_x = EditWorkFlow.TaskGroups(groupNo).Tasks(taskNo)
                Dim taskName = tclass_x.Name
                hasVortex = (tclass_x.BaseName = "Vortex Mix")
                If hasVortex = False And tclass_x.Variables.Count > 0 Then ' catch serial dils
                    hasVortex = tclass_x.Variables.Contains(EnumVarName.ExtendedTaskFunction) AndAlso tclass_x.Variables(EnumVarName.ExtendedTaskFunction).Value = "Vortex Mix"
                End If

                If hasVortex Then
                    vortexMatSpan = tclass_x.Variables.GetSingle(EnumVarName.MIX_TYPE.ToString).Value
                    Dim errorInRack As String = ""
                    vortexPosition = -1
                    If Not IsNothing(tclass_x.OutputDeckGroup) Then
                        vortexPosition = tclass_x.OutputDeckGroup.CurrentRack.Position
                        ' The first task at a position records its mixer type there. A later task
                        ' with a different type makes the function return the error at once, and
                        ' positions after it are not checked.
                        If stdVortexPosMatSpans(vortexPosition) <> "" Then
                            If stdVortexPosMatSpans(vortexPosition) <> vortexMatSpan Then
                                Dim errorString As String = "<point>Task '" & taskName & "' uses a " & vortexMatSpan & " Vortex Mixer at deck position " & vortexPosition & "."
                                Return stdVortexPosDescription(vortexPosition) & errorString & "The system cannot have two different Vortex Mixers at the same deck position."
                            End If
                        Else
                            stdVortexPosMatSpans(vortexPosition) = vortexMatSpan
                        End If
                        'WF-4018/WF-4754- Assign the error description for individual error strings for the vortex positions
                        stdVortexPosDescription(vortexPosition) = "<point>Task '" & taskName & "' uses a " & vortexMatSpan & " Vortex Mixer at deck position " & vortexPosition & "."
                    End If
                    If Mode.IsDemo And vortexPosition > -1 Then
                        ' The first word of the Vortex Mixer Type (MIX_TYPE) is the pin count. For example, "4 Pin" gives
                        ' 4.
                        Dim vortexClass As String = AppGlobals.VortexMixer.GetVortexClassByMatSpan(Convert.ToInt16(vortexMatSpan.Split(" "c)(0)))
                        AppGlobals.VortexMixer.AddVortexClass(vortexClass, vortexPosition)
                    End If
                    ' Each call overwrites result, so after the loops the outcome of the last
                    ' vortex task is returned, unless an early return happened first.
                    result = AppGlobals.VortexMixer.ValidatePositions(RackPositonArray, errorInRack, dpNo, 0)
                    ' Interference text is added to the caller's list only when addInterferences
                    ' is True, and never twice.
                    If addInterferences Then
                        If errorInRack.Length > 0 Then
                            If Not interferences.Contains(errorInRack) Then interferences.Add(errorInRack)
                        End If
                    End If
                End If
            Loop While taskNo < lastTask
        Next
        Return result
    End Function

    Private Sub PopulateVortexValidationArrays(ByVal startTaskGroup As Integer, ByVal endTaskGroup As Integer)
        Dim task As wfTaskBase = Nothing
        ' Both mixer tables are cleared first so racks and types from an earlier run do not
        ' remain.
        AppGlobals.VortexMixer.ResetTypes()
        AppGlobals.VortexMixer.ResetStdRacks()
        For Group As Integer = startTaskGroup To endTaskGroup
            If IsNothing(EditWorkFlow.TaskGroups(Group)) Then Continue For
            Dim Batch As Integer = -1
            Do
                Batch += 1
                task = EditWorkFlow.TaskGroups(Group).Tasks(Batch)
                If TaskUsesVortex(task) Then
                    Dim vortexMatSpan As String = task.Variables.GetSingle(EnumVarName.MIX_TYPE.ToString).Value
                    Dim vortexPosition As Integer = -1
                    If Not IsNothing(task.OutputDeckGroup) Then
                        vortexPosition = task.OutputDeckGroup.CurrentRack.Position
                        ' Only deck positions 0 to 15 are recorded.
                        If vortexPosition >= 0 AndAlso vortexPosition <= 15 Then
                            AppGlobals.VortexMixer.AddType(vortexPosition, AppGlobals.VortexMixer.GetVortexMatSpanByType(vortexMatSpan))
                        End If
                    End If
                End If
            Loop While Batch < EditWorkFlow.TaskGroups(Group).Tasks.Count - 1
        Next
        ' Racks from every task's output, input and aux groups are recorded, whether or not the
        ' task uses a vortex mixer.
        For Group As Integer = startTaskGroup To endTaskGroup
            If IsNothing(EditWorkFlow.TaskGroups(Group)) Then Continue For
            For Batch As Integer = 0 To EditWorkFlow.TaskGroups(Group).Tasks.Count - 1
                task = EditWorkFlow.TaskGroups(Group).Tasks(Batch)
                'WF-2775 Runtime sampler error due to deck position of the deckgroup is higher than chunk_10 size.
                AddRackToVortexMixerStdRacksArray(task.OutputDeckGroup)
                AddRackToVortexMixerStdRacksArray(task.InputDeckGroup)
                AddRackToVortexMixerStdRacksArray(task.AuxDeckGroup)
            Next
        Next
    End Sub

    Private Sub AddRackToVortexMixerStdRacksArray(ByRef dg As wfDeckGroup)
        ' A task without this group passes Nothing, which is ignored.
        If Not IsNothing(dg) Then
            Dim matSpan As Integer = Database.UofW.UofWork.RackClasses.GetSingle(dg.CurrentRack.ClassID).MatSpan
            AppGlobals.VortexMixer.AddStdRack(dg.CurrentRack.Position, matSpan)
        End If
    End Sub

    ''' <summary>
    ''' Covers Vortex Mix tasks and other tasks, such as serial dilutions, whose
    ''' ExtendedTaskFunction is "Vortex Mix".
    ''' </summary>
    Private Function TaskUsesVortex(ByRef task As wfTaskBase) As Boolean
        Dim hasVortex As Boolean = (task.BaseName = "Vortex Mix")
        If hasVortex = False And task.Variables.Count > 0 Then ' catch serial dils
            hasVortex = task.Variables.Contains(EnumVarName.ExtendedTaskFunction) AndAlso task.Variables(EnumVarName.ExtendedTaskFunction).Value = "Vortex Mix"
        End If
        If hasVortex = True Then
            Return True
        End If
        Return False
    End Function


    Private Sub CheckFilterLengthForFilterTasks(ByVal task As wfTaskBase, ByVal g As Integer, ByVal t As Integer)

        Dim FilterTaskCheck As Boolean = False

        'BUG 4766 REMOVED FILTER LENGTH VALIDATION
    End Sub
    ''' <summary>
    ''' Finds input groups shared by more than one Filter Samples task that has an aux group. The
    ''' group must hold at least the total aux object count of all tasks reading it.
    ''' </summary>
    Private Sub ValidateSharedFilterGroupTasks(ByVal startGroup As Integer, ByVal endGroup As Integer, ByVal task As wfTaskBase)
        Dim inputGroupIndex As New List(Of String)
        Dim auxGroupIndex As New List(Of Integer)
        Dim outputGroupIndex As New List(Of Integer)
        Dim filter_Tasks As New List(Of String)

        For groupNo As Integer = startGroup To endGroup
            For taskNo As Integer = 0 To EditWorkFlow.TaskGroups(groupNo).Tasks.Count - 1
                If Not IsNothing(EditWorkFlow.TaskGroups(groupNo).Tasks(taskNo)) Then
                    task = EditWorkFlow.TaskGroups(groupNo).Tasks(taskNo)
                    If task.BaseName = "Filter Samples" Then
                        If Not IsNothing(task.AuxDeckGroup) Then
                            Dim str As String = String.Format("{0}", task.InputGroupIndex)
                            If task.InputGroupIndex > -1 Then
                                ' An input index seen a second time is added once to
                                ' auxGroupIndex, which here holds the shared input groups.
                                If inputGroupIndex.Contains(str) Then
                                    If Not auxGroupIndex.Contains(CInt(str)) Then
                                        auxGroupIndex.Add(CInt(str))
                                    End If
                                Else
                                    inputGroupIndex.Add(str)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        If auxGroupIndex.Count <> 0 Then
            For i As Integer = 0 To auxGroupIndex.Count - 1
                Dim groupNo As Integer = auxGroupIndex(i)
                Dim requiredCount As Integer = 0
                Dim first_Task As Integer = -1
                Dim first_Group As Integer = -1
                For group As Integer = startGroup To endGroup
                    For Batch As Integer = 0 To EditWorkFlow.TaskGroups(group).Tasks.Count - 1
                        If Not IsNothing(EditWorkFlow.TaskGroups(group).Tasks(Batch)) Then
                            task = EditWorkFlow.TaskGroups(group).Tasks(Batch)
                            If Not IsNothing(task.InputDeckGroup) Then
                                If Not IsNothing(task.InputDeckGroup) And task.InputDeckGroup.GroupIndex = groupNo Then
                                    If Not IsNothing(task.AuxDeckGroup) Then
                                        ' For example, two tasks with 8 aux objects each that read
                                        ' input group 3 need 16. If group 3 holds 12 objects, the
                                        ' error asks for 16.
                                        requiredCount += task.AuxDeckGroup.ObjectCount
                                        If first_Task = -1 Then first_Task = Batch
                                        If first_Group = -1 Then first_Group = group
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                ' The record has the form "group:required:firstGroup:firstTask". The error is
                ' shown on the first task that uses the group.
                filter_Tasks.Add(String.Format("{0}:{1}:{2}:{3}", groupNo, requiredCount, first_Group, first_Task))
            Next
        End If
        Dim gNo As Integer = 0
        Dim required As Integer = 0
        Dim failedFirstGroup As Integer = 0
        Dim failedFirstTask As Integer = 0
        For i As Integer = 0 To filter_Tasks.Count - 1
            gNo = CInt(filter_Tasks(i).Split(":")(0))
            required = CInt(filter_Tasks(i).Split(":")(1))
            failedFirstGroup = CInt(filter_Tasks(i).Split(":")(2))
            failedFirstTask = CInt(filter_Tasks(i).Split(":")(3))
            If EditWorkFlow.TaskGroups(failedFirstGroup).Tasks(failedFirstTask).DeckGroups(gNo).ObjectCount < required Then
                wfValidator.Validation_Status(failedFirstGroup)(failedFirstTask).ErrorText = String.Format("<point> Insufficient {0}S for Group {1}. Increase To {2}.", task.DeckGroups(gNo).GroupObjType.ToUpper, gNo, required)
            End If
        Next
    End Sub

    ''' <summary>
    ''' WF-4081 Tube type selection is allowed to span multirack deck groups, So in this case we need
    ''' to validate mismatch of tubes on pre-run validation
    ''' </summary>
    Private Sub CheckTubeVolumeMisMatchInMultiRackDeckGroups()

        For i As Integer = 0 To EditWorkFlow.DeckGroups.Count - 1

            Dim delta_dg As wfDeckGroup = EditWorkFlow.DeckGroups(i)
            If delta_dg Is Nothing Then Continue For

            ' Every rack in the deck group must share the maximum tube volume of the start rack.
            ' Only the first mismatch in each group is reported.
            Dim first_rack_A1_Max_Tube_Vol = DeckData.gWFRacks(delta_dg.StartRack).MaxTubeVolume
            'Cross check the max volume of each tube in deck group without considering its racks order
            For tube_rack As Integer = delta_dg.StartRack To delta_dg.EndRack
                'group start rack maxvolume tube is compared with all multi deck group rack.
                If DeckDisplay.RackExists(tube_rack, DeckData.gWFRacks) Then
                    If DeckData.gWFRacks(tube_rack).MaxTubeVolume <> first_rack_A1_Max_Tube_Vol Then
                        Dim vsLocal = New wfValidator.ValidationStatus
                        vsLocal.ErrorText = String.Format("<point>Tube Types Mismatch Error: {0}The tube type in 'Group {1}' is NOT consistent in all its racks. Please review and re-select the tube types of all the deck groups on '{2}' at position {3} in Deck Display-> Edit Tubes and Volumes.", vbCrLf, i, DeckData.gWFRacks(tube_rack).RackClass.Name, DeckData.gWFRacks(tube_rack).Position)
                        wfValidator.GeneralError_Validation_Status.Add(vsLocal)
                        Errorsfound = True
                        Exit For
                    End If
                End If
            Next
        Next

    End Sub


    Private Sub CheckNeedleBaseOffsetByDeckGroup(ByVal deckGroupIndex As Integer, ByVal deckGroup As wfDeckGroup, ByVal g As Integer, ByVal t As Integer)
        If deckGroupIndex > -1 Then
            ' Only tube groups are checked, and only when the group index is set (above -1).
            If deckGroup.IsType("TUBE", -1, True) Then
                If deckGroup.CheckIfNeedleToBaseOffsetIsBelowDefaultValue(-1.0F) Then
                    wfValidator.Validation_Status(g)(t).WarningText = "<point> " & deckGroup.GetNeedleToBaseOffsetWarningMessage() + " Please check it is suitable for your workflow. The " & deckGroup.GetNeedleBaseOffsetText() & " can be changed in the Tube Editor."
                End If
            End If
        End If
    End Sub

    Private Function IsSerialDiluteTask(ByRef task As wfTaskBase) As Boolean
        Dim returnVal As Boolean = False
        If task.BaseName = "Serial Dilution" Then returnVal = True
        Return returnVal
    End Function

    Public Function IsVortexTask(ByRef task As wfTaskBase) As Boolean
        Dim returnVal As Boolean = False
        If task.BaseName = "Vortex Mix" Then
            returnVal = True
        ElseIf task.Variables.Contains(EnumVarName.ExtendedTask) Then
            If task.Variables(EnumVarName.ExtendedTaskFunction).Value = "Vortex Mix" Then
                returnVal = True
            End If
        End If
        Return returnVal
    End Function

    ''' <summary>
    ''' Checks whether  the current task is scheduler task or not
    ''' </summary>
    ''' <param name="task">Reference of task to check</param>
    ''' <returns>true/false</returns>
    Private Function IsSchedulerTask(ByRef task As wfTaskBase) As Boolean
        ' Check for task type as PAUSE variable (Select Pause Type) while adding a pause task
        Dim returnVal As Boolean = False
        ' Scheduler and Pause Time are both "Pause" tasks. They differ only by that variable.
        If task.BaseName = "Pause" Then
            If task.Variables(EnumVarName.PAUSE).Value = "Scheduler" Then
                returnVal = True
            End If
        End If
        Return returnVal
    End Function

    Private Function IsPauseTask(ByRef task As wfTaskBase) As Boolean
        Dim returnVal As Boolean = False
        If task.BaseName = "Pause" Then
            If task.Variables(EnumVarName.PAUSE).Value = "Pause Time" Then
                returnVal = True
            End If
        End If
        Return returnVal
    End Function

    Private Function IsStirrerTask(ByRef task As wfTaskBase) As Boolean
        Dim returnVal As Boolean = False
        If task.BaseName = "Magnetic Stirrer" Then
            returnVal = True
        End If
        Return returnVal
    End Function

    ''' <summary>
    ''' Searches the error text of every task, so a given shared-group message appears on only one
    ''' task in the whole workflow.
    ''' </summary>
    Private Function ErrorExists(ByVal errMessage As String) As Boolean

        For i As Integer = 0 To wfValidator.Validation_Status.Count - 1
            For j As Integer = 0 To wfValidator.Validation_Status(i).Count - 1
                If wfValidator.Validation_Status(i)(j).ErrorText.Contains(errMessage) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    Private Sub AddSharedSampleError(ByVal k As Integer, ByVal g As Integer, ByVal t As Integer, ByVal task As wfTaskBase)
        ' Task numbers are shown 1-based. Sequential groups get a task letter appended, so group
        ' index 2 shows as "3" followed by its letter.
        Dim StrPrvTaskNum As String = Convert.ToString(wfValidator.Instance.WF_SampleDeckGroups(k).taskIndex + 1)
        Dim StrPrvTaskName As String = wfValidator.Instance.WF_SampleDeckGroups(k).taskName
        Dim StrPrvGroupID As Integer = wfValidator.Instance.WF_SampleDeckGroups(k).index
        Dim StrCrntTaskNum As String = Convert.ToString(task.GroupNo + 1)
        Dim StrCrntTaskName As String = task.Name

        'determine if it's sequential
        If wfValidator.Instance.WF_SampleDeckGroups(k).isSequential Then
            StrPrvTaskNum = StrPrvTaskNum & Helpers.GetSequentialTaskLetter(wfValidator.Instance.WF_SampleDeckGroups(k).taskGroupIndex)
        End If
        If EditWorkFlow.TaskGroups(g).TaskType = EnumTaskType.Sequential Then
            StrCrntTaskNum = StrCrntTaskNum & Helpers.GetSequentialTaskLetter(task.TaskNo)
        End If

        Dim errstr As String = "<point>Task " & StrCrntTaskNum & " " + Chr(34) & StrCrntTaskName & Chr(34) & " and task " & StrPrvTaskNum & " " & Chr(34) & StrPrvTaskName & Chr(34) & " cannot share group " & StrPrvGroupID & ". One-to-one sample groups (including aliquot sample, filtering, SPE, uSPEed and others) cannot be used as one-to-many sources (add reagent, internal standard, etc)."

        ' The same pair of tasks would otherwise be reported on each task that uses the group.
        If Not ErrorExists(errstr) Then
            wfValidator.Validation_Status(g)(t).ErrorText = errstr
        End If
    End Sub

    ' *************************************************************************************************
    ' RackInterferenceCheck - Checks each Rack for Clashes and they return messages that must be displayed
    '                 Add rack interference check from the preparations 
    ' *************************************************************************************************
    Public Sub RackInterferenceCheck()
        ' If an interference is reported and a vortex-placement error is already present, nothing
        ' is added. The vortex error already covers the clash.
        Dim intf As List(Of String) = My.Forms.Deck_Scan.RackInterferenceCheck()

        For Each msg As String In intf
            If msg.Contains(AppGlobals.RACK_INTERFERENCE) Then
                For Each v As wfValidator.ValidationStatus In wfValidator.GeneralError_Validation_Status
                    If v.ErrorText.Contains("<point>A deck position must be left between a vortex mixer and a rack. Either move the Rack at deck position ") Or
                       v.ErrorText.Contains(" overlap. (Vortex Mixers are overlapped at position {0})".Split("{"c)(0)) Or
                       v.ErrorText.Contains(" cannot be installed next to each other. Must be at least 1 deck position between them.") Then
                        Return
                    End If
                Next
            End If
        Next

        ' Each interference message becomes its own general error.
        For Each msg As String In intf
            Dim vsLocal = New wfValidator.ValidationStatus
            vsLocal.ErrorText = String.Format("<point>Rack Interference Error: {0}{1}", vbCrLf, msg)
            wfValidator.GeneralError_Validation_Status.Add(vsLocal)
            Errorsfound = True
            vsLocal = Nothing
        Next

    End Sub

    ''' <summary>
    ''' ChrW(2) together with &lt;indentvol&gt; marks the start of an indented line in the message.
    ''' CURRENT_VOL_INSUFFICENT deliberately returns an empty string.
    ''' </summary>
    Private Function FormatErrorMsg(ByVal task As wfTaskBase, ByVal vv As Val_Vol_Data, ByVal gm As Group_ErrData)

        Dim msg As String = ""
        Select Case gm.ErrCode
            Case eVolErr_Codes.SOURCE_INSUFFICENT_ERROR
                msg = String.Format("<point>Insufficient usable volume in the 'Tube Group {0}' to complete the task(s).", GetGroupID(vv.DeckGroupIndex)).Trim
                msg &= String.Format("{0}<indentvol>[Due to the needle position the unusable tube volume is: {1} µL].", ChrW(2), gm.TubeDeadVolume)
                msg += FormatRequiredVolume(task, vv, "ASP")

            Case eVolErr_Codes.CURRENT_VOL_INSUFFICENT
                'No Warning to be rendered. WF-4771 Can't add Extra Volume to any single tubegroup based on value from another tubegroup

            Case eVolErr_Codes.SOURCE_INSUFFICENT_AND_RES_INSUF_ERROR
                msg = String.Format("<point>Insufficient usable volume in the 'Tube Group {0}' to complete the task(s). Aspirated volumes are affected by the selected residual volume", GetGroupID(vv.DeckGroupIndex)).Trim
                msg &= String.Format("{0}<indentvol>[Due to the needle position the unusable tube volume is: {1} µL].", ChrW(2), gm.TubeDeadVolume)
                msg += FormatRequiredVolume(task, vv, "ASP")

            Case eVolErr_Codes.SOURCE_INSUFFICENT_WITH_BATCHPRIME_ERROR
                msg = String.Format("<point>Insufficient usable volume in the 'Tube Group {0}' to complete the task(s). Aspirated volumes are affected by the Prime volume and settings", GetGroupID(vv.DeckGroupIndex)).Trim
                msg &= String.Format("{0}<indentvol>[Due to the needle position the unusable tube volume is: {1} µL].", ChrW(2), gm.TubeDeadVolume)
                msg += FormatRequiredVolume(task, vv, "ASP")

            Case eVolErr_Codes.SOURCE_INSUFFICENT_RES_BATCHPRIME_ERROR
                msg = String.Format("<point>Insufficient usable volume in the 'Tube Group {0}' to complete the task(s). Aspirated volumes are affected by the Prime volume and settings and the selected residual volume", GetGroupID(vv.DeckGroupIndex)).Trim
                msg &= String.Format("{0}<indentvol>[Due to the needle position the unusable tube volume is: {1} µL].", ChrW(2), gm.TubeDeadVolume)
                msg += FormatRequiredVolume(task, vv, "ASP")

            Case eVolErr_Codes.WASHTUBE_INSUFFICIENT_ERROR
                msg = String.Format("<point>Insufficient usable wash in the 'Tube Group {0}' to complete the task(s). ", GetGroupID(vv.DeckGroupIndex)).Trim
                msg &= String.Format("{0}<indentvol>[Due to the needle position the unusable tube volume is: {1} µL].", ChrW(2), gm.TubeDeadVolume)
                msg += FormatRequiredVolume(task, vv, "ASP")

            Case eVolErr_Codes.PRIME_DISP_VOL_ERROR
                msg = String.Format("<point>Volume added to at least one Prime Waste tube in 'Tube Group {0}' exceeds the maximum tube fill volume of {1} µL.", GetGroupID(vv.DeckGroupIndex), EditWorkFlow.DeckGroups(vv.DeckGroupIndex).MaxFillVolume(-1.0F)).Trim
                msg += FormatRequiredVolume(task, vv, "DISP")

            Case eVolErr_Codes.WASH_DISP_VOL_ERROR
                msg = String.Format("<point>Volume added to at least one Wash Waste tube in 'Tube Group {0}' exceeds the maximum tube fill volume of {1} µL.", GetGroupID(vv.DeckGroupIndex), EditWorkFlow.DeckGroups(vv.DeckGroupIndex).MaxFillVolume(-1.0F)).Trim
                msg += FormatRequiredVolume(task, vv, "DISP")

            Case eVolErr_Codes.DEST_VOL_WARNING
                msg = String.Format("<point>Volume added to at least one tube in 'Tube Group {0}' exceeds the maximum tube fill volume of {1} µL.", GetGroupID(vv.DeckGroupIndex), EditWorkFlow.DeckGroups(vv.DeckGroupIndex).MaxFillVolume(-1.0F)).Trim
                msg += FormatRequiredVolume(task, vv, "DISP")
                'WF-3016: To display the starting tube volume for a tube after max fill validation error on pre-run
                Dim minTubeVolume As Single = 1000000
                Dim maxTubeVolume As Single = 0
                For index As Integer = 0 To EditWorkFlow.DeckGroups(vv.DeckGroupIndex).DeckObjects.Count - 1
                    If EditWorkFlow.DeckGroups(vv.DeckGroupIndex).DeckObjects(index).SetTubeVolume > maxTubeVolume Then
                        maxTubeVolume = EditWorkFlow.DeckGroups(vv.DeckGroupIndex).DeckObjects(index).SetTubeVolume
                    End If
                    If EditWorkFlow.DeckGroups(vv.DeckGroupIndex).DeckObjects(index).SetTubeVolume < minTubeVolume Then
                        minTubeVolume = EditWorkFlow.DeckGroups(vv.DeckGroupIndex).DeckObjects(index).SetTubeVolume
                    End If
                Next

                ' The starting volumes are shown only when at least one is set. Equal volumes give
                ' one value. For example, 100 and 300 give "from 100 µL to 300 µL".
                If maxTubeVolume > 0 Then
                    If maxTubeVolume = minTubeVolume Then
                        msg += String.Format("{0}<indentvol>The starting volume of the tubes was set to {1} µL.", ChrW(2), maxTubeVolume)
                    Else
                        msg += String.Format("{0}<indentvol>The starting volume of the tubes was set to a range of volumes from {1} µL to {2} µL.", ChrW(2), minTubeVolume, maxTubeVolume)
                    End If
                End If

            Case eVolErr_Codes.WASH_VOL_ERR
                msg = String.Format("<point>The {0} µL maximum volume of the tubes in 'Tube Group {1}' is too small to hold the aspiration volume {2}", EditWorkFlow.DeckGroups(vv.DeckGroupIndex).CurrentRack.MaxTubeVolume, GetGroupID(vv.DeckGroupIndex), gm.ExtraInfo).Trim
                msg += FormatRequiredVolume(task, vv, "DISP")

            Case eVolErr_Codes.VARIABLE_VOL_PARTIAL_DISPENSE_WARNING ' Implementation of WF-1401
                msg = String.Format("<point>The variable volume dispensing to 'Tube Group {0}' will stop from tube {1} due to incorrect volume settings.", GetGroupID(vv.DeckGroupIndex), gm.CurrentTubeIndex).Trim
                msg += FormatRequiredVolume(task, vv, "DISP")

            Case eVolErr_Codes.NOERROR
            Case eVolErr_Codes.INVALID
        End Select

        Return msg
    End Function

    'WF-4140 - Corrected error text for group with the same group that selected input and output, now error shows up with the correct task group no and name.
    Private Function GetGroupID(ByVal index As Integer) As String
        Dim str As String = String.Format("{0}", index)
        ' Any non-empty name is appended. For example, index 4 named "Waste" becomes "4 [Waste]".
        If EditWorkFlow.DeckGroups(index).Name > String.Empty Then
            str &= String.Format(" [{0}]", EditWorkFlow.DeckGroups(index).Name)
        End If
        Return str
    End Function

    Private Function FormatRequiredVolume(ByVal task As wfTaskBase, ByVal vvd As Val_Vol_Data, ByVal which As String)
        Dim vol As String = ""

        Dim DeckGroup_x As wfDeckGroup = EditWorkFlow.DeckGroups(vvd.DeckGroupIndex)

        ' "ASP" messages suggest volume changes to source tubes. "DISP" messages only suggest
        ' adding empty output tubes.
        If which.StartsWith("ASP") Then
            ' Extra source tubes are offered only when the task may use more than one source tube.
            If task.SingleSource = False Then
                vol &= CreateVolIncMsg(task, vvd)
                If vvd.ExtraSource_Tubes = 1 Then
                    ' Extra tubes follow the real ones in TubeData, so index ObjCount is the first
                    ' extra tube. For example, with 8 real tubes the extra tube is TubeData(8).
                    Dim vol_x As Single = vvd.TubeData(vvd.ObjCount).InTubeVolume
                    vol &= String.Format("{1}<indentvol>- Add a further tube containing {0} µL to this deck group", vol_x, ChrW(2))

                ElseIf vvd.ExtraSource_Tubes > 1 Then
                    vol &= CreateAdditionalVolMsg(task, vvd)
                End If
                vol &= CheckMinVol(task, DeckGroup_x, vvd)

            Else
                ' no additional volume offered
                vol &= CreateVolIncMsg(task, vvd)
                vol &= CheckMinVol(task, DeckGroup_x, vvd)
            End If

        ElseIf which.StartsWith("DISP") Then
            If vvd.ExtraOutput_Tubes > 0 Then
                vol = String.Format(ChrW(2) & "{1}<indentvol>- Add a further {0} empty tube(s) to this deck group", vvd.ExtraOutput_Tubes, ChrW(2))
            End If
        End If
        Return vol.Trim
    End Function

    Private Function CreateVolIncMsg(ByVal task As wfTaskBase, ByVal vvd As Val_Vol_Data, Optional ByVal forced As Boolean = False) As String
        Dim str As String = ""
        Dim str2 As String = ""
        Dim str3 As String = ""
        Dim str4 As String = ""
        Dim volToAdd As Single = 0
        Dim foundInUse As Boolean = False
        Dim skipped As Integer = 0
        Dim EndCount As Integer = vvd.TubeData.Count - 1
        ' Matches entries in TasksUsingGroup of the form "group:task:SOURCE".
        Dim taskFilter As String = String.Format("{0:0}:{1:0}:{2}", task.GroupNo, task.TaskNo, eGroupType.Source.ToString.ToUpper)

        Dim diTask As Int16 = vvd.TasksUsingGroup.IndexOf(taskFilter)

        ' Walks back from this task's entry looking for an earlier DESTINATION use of the group.
        ' If this task is not found, IndexOf returns -1 and the loop does not run.
        For m As Integer = diTask - 1 To 0 Step -1
            If vvd.TasksUsingGroup(m).Contains(eGroupType.Destination.ToString.ToUpper) Then
                foundInUse = True

                ' this warning only applies if the tubes have NOT yet been used. If they 'have' been used then a lesser volume could 
                'be used to complete the correct 'remaining' volume of each tube
                ' 0 = used. > 0 not used.

                ' THIS CODE DOES NOT WORK AS IT ASSUMES ALL TUBES HAVE THE SAME VOLUME ?????
                For m2 As Integer = 0 To EndCount
                    If vvd.TubeData(m2).SetTubeVolume = 0 Then skipped = 1
                Next

                If Not skipped = EndCount Then
                    'some of the tubes might have already dispensed into in destination tubes (back in time) and just need a volume top up for this task. 
                    'The others could have 0 & could still be used to dispense into
                    str3 &= String.Format("{0}<indentvol>- Some of the tube volumes in this tube group were dispensed in an earlier task{0}", ChrW(2))
                Else
                    str3 &= String.Format("{0}<indentvol>- The tube volumes in this tube group were dispensed in an earlier task{0}", ChrW(2))
                End If
                Exit For

            End If
        Next

        For i As Integer = 0 To EndCount
            ' The suggested volume is the used volume plus the aspirate dead volume. For example,
            ' 150 used with a dead volume of 50 gives "Tube 1: 200 µL".
            volToAdd = vvd.TubeData(i).UsedTubeVolume
            If volToAdd > 0 Then
                volToAdd += task.AspDeadVolume
                If str2 = "" Then
                    str2 = String.Format("{0}<indentvol>- Adjust tube volumes as follows: Tube {1}: {2} µL", ChrW(2), i + 1, volToAdd)
                Else
                    str2 &= String.Format(", {0}: {1} µL", i + 1, volToAdd)
                End If

            ElseIf vvd.TubeData(i).UsedTubeVolume = 0 Then
                If str4 = "" Then
                    str4 = String.Format("{0}<indentvol>- The following tubes are not required: {1}", ChrW(2), i + 1)
                Else
                    str4 &= String.Format(", {0}", i + 1)
                End If

            End If
        Next
        str = String.Format("{0}{1}{2}", str2, str3, str4)

        Return str
    End Function

    Private Function CreateAdditionalVolMsg(ByVal task As wfTaskBase, ByVal vvd As Val_Vol_Data) As String
        Dim str As String = ""
        Dim add As Single = 0, sum As Single = 0, add2 As Single = 0
        Dim v1 As Integer = vvd.ObjCount ' 'v1' is the index postion of where 'additional' 'extra' tubes start
        Dim add3 As Single = 0
        If vvd.TubeData.Count > vvd.ObjCount Then

            For i As Integer = vvd.ObjCount To vvd.TubeData.Count - 1
                add3 = vvd.TubeData(i).UsedTubeVolume

                ' To count the volume of an EXTRA tube you cannot use the 'set volume' as this is less the Asp_dead_vol so does not give
                'the required 'usable volume'. Instead use the 'usedtubevolume'
                If add3 > 0 Then
                    add3 += task.AspDeadVolume
                    If str = "" Then
                        str = String.Format("{0}<indentvol>- Add {1} tubes containing the following volumes to this deck group: {2}: {3} µL", ChrW(2), vvd.ExtraSource_Tubes, v1 + i, add3)
                    Else
                        str &= String.Format(", {0}: {1} µL", v1 + i + 1, add3)
                    End If
                End If
            Next

        End If
        Return str
    End Function

    'For Batch and sequential tasks 'add' the tubes needed VOLUME to the 'add tube XX volume' 
    'in the message but otherwise use exactly the same message for both tasks
    Private Function CheckMinVol(ByVal task As wfTaskBase, ByVal dg As wfDeckGroup, ByVal vvd As Val_Vol_Data) As String
        Dim cnt As Integer = 0
        Dim minVol As Single = task.AspDeadVolume
        ' No task has this setting (it reads as Nothing): the Auto Low note below is given then.
        Dim NeedlePos As Object = If(task.Variables(EnumVarName.NeedlePosition)?.Value, "").ToUpper
        Dim str As String = ""
        'skip by setting from a varible in Volume Validate routine 
        For i As Integer = 0 To dg.ValidationCount - 1
            If vvd.TubeData(i).SetTubeVolume <= minVol Then
                cnt += 1
                If cnt > 1 Then Exit For
            End If
        Next
        If cnt = 1 Then
            If dg.ValidationCount = 1 Then
                str = String.Format("{1}<indentvol>- The starting volume set for the source tube is less than the {0} µL min volume required *", minVol, ChrW(2))
            Else
                str = String.Format("{1}<indentvol>- The starting volume set for one of the source tubes is less than the {0} µL min volume required *", minVol, ChrW(2))
            End If
        ElseIf cnt > 1 Then
            str = String.Format("{1}<indentvol>- The starting volume set for several source tube is less than the {0} µL min volume required *", minVol, ChrW(2))
        End If
        ' The Auto Low note is added whenever the needle position is not "AUTO LOW", even if no
        ' tube falls short.
        If NeedlePos <> "AUTO LOW" Then
            str &= String.Format("{0}<indentvol>  Note: Setting the needle aspirate position to 'Auto Low' in tasks using this tube group will reduce the min volume required", ChrW(2))
        End If
        Return str
    End Function

    ''' <summary>
    ''' ByRef lets the caller's list be replaced by a new, empty one.
    ''' </summary>
    Private Sub ClearDataList(ByRef vd As List(Of Val_Vol_Data))
        If Not IsNothing(vd) Then
            vd.Clear()
            vd = Nothing
        End If
        vd = New List(Of Val_Vol_Data)
    End Sub

    ''' <summary>
    ''' Batch groups give "3.  Name". Sequential groups add the task letter after the number. Other
    ''' group types add nothing.
    ''' </summary>
    Private Function GetTaskName(ByVal groupIndex As Integer, ByVal startTask As Integer, Optional ByVal endTask As Integer = -1) As String

        If endTask = -1 Then endTask = startTask
        Dim str As String = ""
        For i As Integer = startTask To endTask
            If SysGroupData(groupIndex).TaskGroupType = EnumTaskType.Batch Then
                str &= (groupIndex + 1).ToString & ".  " & EditWorkFlow.TaskGroups(groupIndex).Tasks(i).Name
            ElseIf SysGroupData(groupIndex).TaskGroupType = EnumTaskType.Sequential Then
                str &= (groupIndex + 1).ToString & Helpers.GetSequentialTaskLetter(i) & ".  " & EditWorkFlow.TaskGroups(groupIndex).Tasks(i).Name
            End If
        Next
        Return str
    End Function

    ''' <summary>
    ''' Only the number for the last task in the range is kept.
    ''' </summary>
    Private Function GetTaskNo(ByVal groupindex As Integer, ByVal Starttask As Integer, Optional ByVal endtask As Integer = -1) As String
        If endtask = -1 Then endtask = Starttask
        Dim Str As String = ""
        For i As Integer = Starttask To endtask
            If SysGroupData(groupindex).TaskGroupType = EnumTaskType.Batch Then
                Str = (groupindex + 1).ToString
            ElseIf SysGroupData(groupindex).TaskGroupType = EnumTaskType.Sequential Then
                Str = (groupindex + 1).ToString & Helpers.GetSequentialTaskLetter(i)
            End If
        Next
        Return Str
    End Function

    ' *************************************************************************************************
    ' ValidateTask_InGroup - Validates the workflow for various tasks
    '                        in and around different task groups.
    ' *************************************************************************************************
    Private Function ValidateTask_InGroup(ByVal groupNo As Integer, ByVal startTask As Integer, Optional ByVal endTask As Integer = -1, Optional ByVal withWFMessages As Boolean = False) As Boolean
        Dim ValidationFailed As Boolean = False
        Try
            Dim bThisIsaRangeOfTasks As Boolean = False
            Dim message As String = ""

            'Get the tasks that needs to be validated.
            If endTask = -1 Then endTask = startTask

            If Not endTask = startTask Then bThisIsaRangeOfTasks = True

            Dim Current_Task As wfTaskBase = Nothing
            For i As Integer = startTask To endTask

                Dim taskId As String = EditWorkFlow.TaskGroups(groupNo).Tasks(i).TaskID
                Dim Task_Name As String = EditWorkFlow.TaskGroups(groupNo).Tasks(i).Name
                Dim ToolSerialNo As String = EditWorkFlow.TaskGroups(groupNo).Tasks(i).ToolSerialNo
                Current_Task = EditWorkFlow.TaskGroups(groupNo).Tasks(i)
                ' The group's output quantity tracking starts over at its first task.
                If Current_Task.IsFirstTaskInGroup Then
                    output_Qty.Clear()
                    maxQty = 0
                End If

                ' TaskEnabled is set again on every run and is turned off only by the structural
                ' mismatches below.
                Current_Task.TaskEnabled = True


                If Current_Task.isBatchTask AndAlso Current_Task.EditTaskType = EnumTaskType.Sequential Then
                    wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> This task can not be used in a Batch Task Group. " & vbCrLf & "Remove this task and use it only in a Sequential Task Group (i.e a task group with more than one task)"
                    Current_Task.TaskEnabled = False
                    ValidationFailed = True
                ElseIf Current_Task.isSequentialTask AndAlso Current_Task.EditTaskType = EnumTaskType.Batch Then
                    wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> This task can not be used in a Sequential Task Group. " & vbCrLf & "Remove this task and use it only in a Batch Task Group (i.e a task group with a single task)"
                    Current_Task.TaskEnabled = False
                    ValidationFailed = True
                ElseIf i > 0 AndAlso Current_Task.EditTaskType = EnumTaskType.Batch Then
                    wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> This task can not be used in a Sequential Task Group. " & vbCrLf & "Remove this task and use it only in a Batch Task Group (i.e a task group with a single task)"
                    Current_Task.TaskEnabled = False
                    ValidationFailed = True
                Else

                    ' Check for Task structure errors unique to the EditTaskType
                    If (Current_Task.BaseName.Contains("Extra Tool Wash - Pre Task") AndAlso (i = EditWorkFlow.TaskGroups(groupNo).Tasks.Count - 1)) Then
                        wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & "The Extra Tool Wash - Pre Task needs to be followed by a task in the taskgroup. It cannot be the last task in the taskgroup. Please add a task after the Extra Tool Wash - Pre Task."
                    End If
                    If Current_Task.BaseName.Contains("Extra Tool Wash - Post Task") AndAlso (i = 0) Then
                        wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & "The Extra Tool Wash - Post Task needs to have a task before it in the taskgroup. It cannot be the first task in the taskgroup. Please add a task before the Extra Tool Wash - Post Task."
                    End If

                    'It can happen due to recreate the uncreated taskgroups. So Handling those here.
                    If Current_Task.BaseName.Contains("Extra Tool Wash - Pre Task") AndAlso EditWorkFlow.TaskGroups(groupNo).Tasks(i + 1).BaseName.Contains("Extra Tool Wash - Post Task") Then
                        wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & "The Extra Tool Wash - Pre Task cannot be followed by a Extra Tool Wash - Post Task. Please add a liquid handling task after the Extra Tool Wash - Pre Task."
                    End If

                    ' WF-3746 QC122 Checks that are unique for the EditTaskType ____The initial intent WF-3635 has side effects for Tasks that are implemented as the long form __Tool followed by a __Tool Wash.
                    If Current_Task.BaseName.Contains("Extra Tool Wash - Pre Task") AndAlso EditWorkFlow.TaskGroups(groupNo).Tasks(i + 1).CommonTool = True Then _
                        wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format("The {0} cannot be followed by a {1} task as it also uses a common tool in sequential mode. Please add a liquid handling task after the {0}.", "Extra Tool Wash - Pre Task", EditWorkFlow.TaskGroups(groupNo).Tasks(i + 1).BaseName)
                    If Current_Task.BaseName.Contains("Extra Tool Wash - Post Task") AndAlso EditWorkFlow.TaskGroups(groupNo).Tasks(i - 1).CommonTool = True Then _
                        wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format("The {0} cannot be preceded by a {1} task as it also uses a common tool in sequential mode. Please add a liquid handling task before the {0}.", "Extra Tool Wash - Post Task", EditWorkFlow.TaskGroups(groupNo).Tasks(i - 1).BaseName)

                    'Input DeckGroup validation
                    If Editor.DeckGroupRequired(EnumGroupType.Input, groupNo, i, False) Then
                        ValidationFailed = Not wfValidator.Instance.CheckGroup(EditWorkFlow, groupNo, i, EnumGroupType.Input)
                    End If

                    'Source DeckGroup validation (the middle column; an optional one the task names none for, as Aliquot Sample's, is not checked)
                    If Editor.DeckGroupRequired(EnumGroupType.Auxillary, groupNo, i, False) AndAlso Current_Task.AuxGroupID <> String.Empty Then
                        ValidationFailed = Not wfValidator.Instance.CheckGroup(EditWorkFlow, groupNo, i, EnumGroupType.Auxillary)
                    End If

                    'Output DeckGroup validation
                    If Editor.DeckGroupRequired(EnumGroupType.Output, groupNo, i, False) Then
                        Try
                            If wfValidator.Instance.CheckGroup(EditWorkFlow, groupNo, i, EnumGroupType.Output) Then
                                ' Fewer tubes were used than the group holds. For example,
                                ' ValidationCount 6 and ObjectCount 10 give "only 6 of the 10".
                                If EditWorkFlow.TaskGroups(groupNo).Tasks(i).OutputDeckGroup.ObjectCount > EditWorkFlow.TaskGroups(groupNo).Tasks(i).OutputDeckGroup.ValidationCount Then
                                    If Current_Task.TaskFunction = TaskData.LHFunction.Aliquot Then
                                        'WF-318
                                        wfValidator.Validation_Status(groupNo)(i).InfoText &= String.Format("<point>Only {0} sample(s) are being aliquoted in the '{1}' task so only {0} of the {2} output tubes will be dispensed.", EditWorkFlow.TaskGroups(groupNo).Tasks(i).OutputDeckGroup.ValidationCount, EditWorkFlow.TaskGroups(groupNo).Tasks(i).Name, EditWorkFlow.TaskGroups(groupNo).Tasks(i).OutputDeckGroup.ObjectCount)
                                    Else
                                        wfValidator.Validation_Status(groupNo)(i).InfoText &= String.Format("<point>Only {0} output tubes in the '{1}' task were previously used so only these tubes will be dispened by this task.", EditWorkFlow.TaskGroups(groupNo).Tasks(i).OutputDeckGroup.ValidationCount, EditWorkFlow.TaskGroups(groupNo).Tasks(i).Name)
                                    End If
                                End If
                                If Current_Task.BaseName <> "Batch Many To Many" Then
                                    If (Current_Task.BaseName.Contains("Extra Tool Wash")) Then
                                        Dim outputObjCount_x = EditWorkFlow.TaskGroups(groupNo).Tasks(i).OutputDeckGroup.ObjectCount
                                        output_Qty.Add(outputObjCount_x)
                                        If outputObjCount_x > maxQty Then maxQty = outputObjCount_x
                                        If EditWorkFlow.TaskGroups(groupNo).Tasks(i).IsLastTaskInGroup Then
                                            If output_Qty.Count > 1 Then
                                                ' The index of each output_Qty entry is used as the
                                                ' task number. That holds only when every task from
                                                ' 0 onward added an entry.
                                                For qty As Integer = 0 To output_Qty.Count - 1
                                                    If output_Qty(qty) < maxQty Then
                                                        wfValidator.Validation_Status(groupNo)(qty).InfoText &= "<point>When creating a task group with multiple tasks it is best to include only tasks that have the same ouput group.  [<[ More information ]>]"
                                                        Infofound = True
                                                        wfValidator.Validation_Status(groupNo)(qty).WarningText &= "<point>The quantity of output tubes specified for this task is lower than the quantiy specified in at least one other task in the task group.\line The specified number of output tubes will be completed but will result in a error messsage when the workflow is completed stating there were insufficient output tubes to complete the task.  [<[ More information ]>]"
                                                        Warningsfound = True
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' no action defined
                            DebugHelper.WriteDebugError(ex)
                        End Try
                    End If

                    Dim Commontool = ""

                    If Current_Task.Variables.Contains(EnumVarName.WashMethod) Then
                        Commontool = Current_Task.Variables(EnumVarName.WashMethod).Value.ToUpper
                    End If
                    ' Validate Wash Group is selected and Required Settings are made
                    If Current_Task.Variables.Contains(EnumVarName.WashMethod) AndAlso Commontool.Contains("NEVER") = False AndAlso Commontool.Contains("OFF") = False Then

                        ' Check for the wash source
                        If Current_Task.Variables.Contains(EnumVarName.TubeGroupSource) Then
                            ' An empty value means no wash source was chosen. "*" means the chosen
                            ' group was deleted.
                            If Current_Task.Variables(EnumVarName.TubeGroupSource).Value = "" Then
                                wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format("A wash source for the wash ({0}) has not been set. Either change the Tool Wash Method or select a wash source", Current_Task.Variables(EnumVarName.TubeGroupSource).Label)

                            ElseIf Current_Task.Variables(EnumVarName.TubeGroupSource).Value = "*" Then
                                wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format("The deck group previously selected for the wash ({0}) has been deleted and needs to be re-entered", Current_Task.Variables(EnumVarName.TubeGroupSource).Label)
                            Else
                                ' Check if Wash Volume is required or not
                                If wfValidator.Instance.CheckWashVolumeRequired(EditWorkFlow, Current_Task) Then
                                    Dim deckGroupNo As Integer = Convert.ToInt16(
                                    MyString.GetSplit(1, Current_Task.Variables(EnumVarName.TubeGroupSource).Value, ":"))
                                    wfValidator.Validation_Status(groupNo)(i).ErrorText = String.Format("<point>{0} is used as wash source and the volume(s) need to be set for this group", EditWorkFlow.DeckGroups(deckGroupNo).StrGroupIndex)
                                End If
                            End If
                        End If

                        ' Check if Waste Group is selected or not for Validation
                        If Current_Task.Variables.Contains(EnumVarName.TubeGroupWasteVolume) Then
                            If Current_Task.Variables(EnumVarName.TubeGroupWasteVolume).IsHidden = False AndAlso Current_Task.Variables(EnumVarName.TubeGroupWasteVolume).Value = "*" Then
                                'If this error is thrown then the selected group was deleted
                                wfValidator.Validation_Status(groupNo)(i).ErrorText = GetErrorTextForUnselectedWasteGroups(Current_Task.Variables(EnumVarName.TubeGroupWasteVolume).Label, "wash source")
                            End If
                        End If
                    End If

                    ' Check if the Prime Waste group is selected or not
                    If Current_Task.Variables.Contains(EnumVarName.PrimeGroup) AndAlso Current_Task.Variables.Contains(EnumVarName.TubeGroupPrimeWaste) AndAlso Current_Task.Variables(EnumVarName.TubeGroupPrimeWaste).IsHidden = False AndAlso Current_Task.Variables(EnumVarName.TubeGroupPrimeWaste).Value = "*" Then
                        'If this error is thrown then the selected group was deleted
                        wfValidator.Validation_Status(groupNo)(i).ErrorText = GetErrorTextForUnselectedWasteGroups(Current_Task.Variables(EnumVarName.TubeGroupPrimeWaste).Label, "task source")
                    End If

                    ' Check discard options in SPE Extract/Elute uSPEed task
                    If Current_Task.BaseClass = "Base_SPE_Elute" Then
                        Dim valueNotVar As String = ""
                        ' Check if DiscardVolume is selected or not for Validation
                        If Current_Task.Variables.Contains(EnumVarName.TubeGroupDiscardVolume) Then
                            If Current_Task.Variables(EnumVarName.TubeGroupDiscardVolume).IsHidden = False AndAlso (Current_Task.Variables(EnumVarName.TubeGroupDiscardVolume).Value = "*" Or Current_Task.Variables(EnumVarName.TubeGroupDiscardVolume).Value = "NONE") Then
                                ' HeaderIndex of Aspirate_Volume points to the settings header,
                                ' whose label is shown in the message.
                                Dim IndexOfDiscardToGroup As Integer = Current_Task.Variables(EnumVarName.Aspirate_Volume).HeaderIndex

                                'If this error is thrown then the selected group was deleted
                                wfValidator.Validation_Status(groupNo)(i).ErrorText = String.Format("<point> Set the 'Discard To:' setting in [{1}] to select the tube group to discard unused eluent.", Current_Task.Variables(EnumVarName.Aspirate_Volume).Value, Current_Task.Variables(IndexOfDiscardToGroup).Label)
                                ' Check if discarded volume is more than 0 and the elution volume is below the minimum aspirate volume

                                If Current_Task.Variables(EnumVarName.DiscardVolumeValue).SingleValue > 0 Then
                                    valueNotVar = "/info/Note: Required because a Discarded Volume has been set"
                                End If

                                ' 100 µL is the minimum aspirate volume used for this note.
                                If Current_Task.Variables(EnumVarName.Aspirate_Volume).SingleValue < 100 Then
                                    If valueNotVar = "" Then
                                        valueNotVar = "/info/Note: Required because the {0} µL elution volume has been set to less than the 100 µL minimum aspirate volume"
                                    Else
                                        valueNotVar &= " and also because the {0} µL elution volume has been set to less than the 100 µL minimum aspirate volume"
                                    End If
                                End If
                                If valueNotVar <> "" Then
                                    wfValidator.Validation_Status(groupNo)(i).ErrorText = valueNotVar
                                End If
                            End If
                        End If
                    End If

                    ' Validate Tool Type (Is set?)
                    If Current_Task.ToolType = ToolData.EnumToolType.Pipette_Tip Then
                        If Current_Task.BaseName.Contains("Vortex Mix") Then
                            If Current_Task.OutputGroupIndex > 0 Then CheckShaker(Current_Task.OutputDeckGroup, groupNo, i)
                        End If
                    Else
                        If Current_Task.ToolSerialNo = "" Then

                            ' Gripper tasks may run without a tool serial number.
                            If Current_Task.ToolType <> ToolData.EnumToolType.Gripper Then
                                wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point>" & Current_Task.ToolType.ToString & " tool not selected."
                                ValidationFailed = True
                            End If
                        Else

                            ' Validate Tool Volume Settings
                            Dim MaxToolVolume As Integer = SysData.UofW.Tools.GetSingle(EditWorkFlow.TaskGroups(groupNo).Tasks(i).ToolSerialNo).ToolClass.MaxVolume : Dim ToolVolume As String

                            Try
                                If EditWorkFlow.TaskGroups(groupNo).Tasks(i).Variables.Contains(EnumVarName.Aspirate_Volume) Then

                                    If Not EditWorkFlow.TaskGroups(groupNo).Tasks(i).BaseName.Contains("Set Sample Volume") Then

                                        ToolVolume = String.Empty
                                        ' Only tool types whose name starts with "LH_" or "XT_"
                                        ' have their aspirate volume checked.
                                        If SysTools.GetSplit(0, EditWorkFlow.TaskGroups(groupNo).Tasks(i).ToolType.ToString, "_", True) = "LH" _
                                            Or SysTools.GetSplit(0, EditWorkFlow.TaskGroups(groupNo).Tasks(i).ToolType.ToString, "_", True) = "XT" Then

                                            ToolVolume = EditWorkFlow.TaskGroups(groupNo).Tasks(i).Variables(EnumVarName.Aspirate_Volume).Value

                                            If ToolVolume <> String.Empty Or ToolVolume > MaxToolVolume Then
                                                If CSng(ToolVolume) <= 0 Then
                                                    ValidationFailed = True
                                                    wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format("A valid volume has not been set for this task (Current volume set = {0} µL)", ToolVolume)

                                                End If
                                            End If

                                        End If

                                        If EditWorkFlow.TaskGroups(groupNo).Tasks(i).Variables.Contains("OverAspirateVolume") Then
                                            Dim OverAspirateVol As String = EditWorkFlow.TaskGroups(groupNo).Tasks(i).Variables("OverAspirateVolume").Value

                                            ' For example, 900 µL aspirate plus 150 µL
                                            ' over-aspirate with a 1000 µL tool raises the error.
                                            If CSng(ToolVolume) + CSng(OverAspirateVol) > MaxToolVolume Then
                                                wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format("The aspirated volume ({0} µL) and over aspirate volume ({1} µL) exceed the {2} µL maximum volume of the tool)", ToolVolume, OverAspirateVol, MaxToolVolume)
                                            End If
                                        End If


                                    End If

                                ElseIf EditWorkFlow.TaskGroups(groupNo).Tasks(i).Variables.Contains("Variable Volumes") Then

                                    ' Variable volume dispense task validation
                                    Dim isApplied As Boolean = False : Dim k As Integer = 1


                                    ' Variable volumes are numbered from 1 without gaps. The scan
                                    ' stops at the first missing number, and at least one value
                                    ' must be non-zero.
                                    Do While EditWorkFlow.TaskGroups(groupNo).Tasks(i).Variables.Contains("VariableVolume_" & k) And isApplied = False

                                        If EditWorkFlow.TaskGroups(groupNo).Tasks(i).Variables("VariableVolume_" & k).Value <> 0 Then
                                            isApplied = True
                                        End If

                                        k += 1

                                    Loop

                                    If isApplied = False Then
                                        wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format("At least one valid volume must be set for the Variable Dispense task")

                                    End If
                                End If
                            Catch ex As Exception


                                wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & String.Format(String.Format("Unexpected Error: {0}", ex.Message))
                            End Try

                            ' Alert the user if the probe dispenser has been disabled for 4pin tasks
                            If Current_Task.Variables.Contains(EnumVarName.PiercerMode) Then
                                ' Any number of Piercer Mode options other than four raises the
                                ' note.
                                If Not Current_Task.Variables(EnumVarName.PiercerMode).Data.Count = 4 Then
                                    wfValidator.Validation_Status(groupNo)(i).InfoText = "<point> " & String.Format("The Piercer Mode setting for this task may have been automatically adjusted due to the selection of the Input and/or Output rack type.")
                                End If
                            End If

                            If Current_Task.Variables.Contains(EnumVarName.MultiDispensing) Then
                                If Current_Task.Variables(EnumVarName.MultiDispensing).IsHidden = True Then
                                    wfValidator.Validation_Status(groupNo)(i).InfoText = "<point> " & String.Format("Multi dispense mode has been disabled due to the syringe mix function. " & _
                                                                                                                                                                        "To enable multi dispense mode turn off syringe mix from inside this task and either add a separate syringe mix task or use an alternative mixing mode (vortex mix for example).")
                                End If
                            End If

                            ' Check flowrate, which cannot be configured from workflow this stage, though the user is warned in case of any issues
                            If Current_Task.Variables.Contains(EnumVarName.DispenseSpeed) Then
                                Dim rackCalss As wfDeckGroup = Current_Task.DeckGroupIsType(EnumGroupIs.Rack)
                                If Not IsNothing(rackCalss) Then
                                    Dim rc As DbRackClass = SysData.UofW.RackClasses.GetSingle(rackCalss.RackClassID)
                                    ' A RackSafe_Flowrate of -1 means the rack has no flow limit.
                                    ' For example, 500 µL/sec against a limit of 300 raises the
                                    ' warning.
                                    If rc.RackSafe_Flowrate <> -1 And Current_Task.Variables(EnumVarName.DispenseSpeed).SingleValue > rc.RackSafe_Flowrate Then
                                        wfValidator.Validation_Status(groupNo)(i).WarningText = "<point> " & String.Format("The {0} µL/sec dispense flowrate may be too high for the selected rack type{2}   (recommended maximum dispense flowrate for the selected rack is {1} µL/sec)", Current_Task.Variables(EnumVarName.DispenseSpeed).SingleValue, rc.RackSafe_Flowrate, Environment.NewLine)

                                    End If
                                End If
                            End If


                            ' Check the mix function of the task
                            If Current_Task.Variables.Contains(EnumVarName.ExtendedTaskFunction) Then
                                If Current_Task.Variables(EnumVarName.ExtendedTaskFunction).Value.ToUpper = "SYRINGE MIX" _
                                            OrElse Current_Task.Variables(EnumVarName.ExtendedTaskFunction).Value.ToUpper = "ON" Then

                                    ' Alert the user with the right information based on whether it is a Serial Dilution task or not.
                                    If Current_Task.BaseClass = "Serial Dilution" And mixMessage_Serial = False Then
                                        mixMessage_Serial = True
                                        wfValidator.Validation_Status(groupNo)(i).InfoText = "<point> " & "When using the Syringe Mix option consideration must be given to the contribution the needle volume has on the final concentration of the mixture." & "\line " & "A better option may be to use the daltaRa on-deck vortex mixer to mix. [<[ More Information ]>]"
                                    ElseIf mixMessage_General = False Then
                                        mixMessage_General = True
                                        wfValidator.Validation_Status(groupNo)(i).InfoText = "<point> " & "When using the Syringe Mix option consideration must be given to the contribution the needle volume has on the final concentration of the mixture." & "\line " & "A better option may be to use the daltaRa on-deck vortex mixer or to use an off-deck laboratory mixer. [<[ More Information ]>]"
                                    End If

                                    ' Check if Residual Volume is active and the Tube group needed to discard it is selected or not
                                    If Current_Task.Variables.Contains(EnumVarName.ResidualVolume) Then
                                        ' If residual volume is set, neither prime nor wash sends
                                        ' it to waste, and no discard group is chosen, the
                                        ' residual has nowhere to go.
                                        If Current_Task.Variables(EnumVarName.ResidualVolume).SingleValue > 0.0F And (Current_Task.Variables(EnumVarName.PrimeGroup).Value = "NEVER" Or Current_Task.Variables(EnumVarName.PrimeWaste).Value = "TO TUBE" Or Current_Task.Variables(EnumVarName.TubeGroupPrimeWaste).Value = String.Empty) And Current_Task.Variables(EnumVarName.WashMethod).Value = "NEVER" Then
                                            If Current_Task.Variables(EnumVarName.TubeGroupMixResidual).Value = String.Empty Then
                                                wfValidator.Validation_Status(groupNo)(i).ErrorText = "<point> " & "Since residual volume is active and the wash and prime functions do not specify how to manage waste, the setting 'Discard residual volume to:' in the Mix Settings needs to be completed."
                                            End If
                                        End If
                                    End If
                                ElseIf Current_Task.Variables(EnumVarName.ExtendedTaskFunction).Value = "Vortex Mix" Then
                                    If Current_Task.OutputGroupIndex > 0 Then CheckShaker(Current_Task.OutputDeckGroup, groupNo, i)
                                End If
                            End If
                        End If
                    End If


                    ValidateTaskSettings(Current_Task)

                    CheckForNonDeckGroupdBasedAcessories(Current_Task, True)

                    wfValidator.Instance.CheckNeedlePositions(EditWorkFlow, groupNo, i)

                    Dim assignedTaskNo As Integer = i
                    ' Router messages raised for this task while it was checked are merged into
                    ' its status, sorted by prefix the same way as in DoValidation.
                    Dim messages As List(Of wfMessageEventArgs) = m_messageRepository.FindAll(Function(p) p.MessageID = EnumMessageID.no_validator AndAlso p.GroupNo = groupNo AndAlso p.TaskNo = assignedTaskNo)

                    For Each msg As wfMessageEventArgs In messages
                        If msg.Message <> "" Then
                            If msg.Message.ToUpper.StartsWith("WARN:") Then
                                wfValidator.Validation_Status(msg.GroupNo)(msg.TaskNo).WarningText = Replace(msg.Message, "WARN:", "") & Chr(13) & Chr(10)
                            ElseIf msg.Message.ToUpper.StartsWith("INFO:") Then
                                wfValidator.Validation_Status(msg.GroupNo)(msg.TaskNo).InfoText = Replace(msg.Message, "INFO:", "") & Chr(13) & Chr(10)
                            Else
                                wfValidator.Validation_Status(msg.GroupNo)(msg.TaskNo).ErrorText = Replace(msg.Message, "ERROR:", "") & Chr(13) & Chr(10)
                            End If
                        End If
                    Next

                End If

            Next
            Return ValidationFailed
        Catch ex As Exception
            ' No action defined
            DebugHelper.WriteDebugError(ex)
        End Try

        ' If an exception occurs, it is logged and the flag value reached so far is returned.
        Return ValidationFailed

    End Function

    Private Function GetErrorTextForUnselectedWasteGroups(ByVal label As String, Optional ByVal sourceName As String = "task source") As String
        Return "<point> Please select a compatible port/tube group in the '" & label & "' setting. IF you selected a Solvent Manifold port as the '" & sourceName & "' please create an OUTPUT/WASTE PORT deck group and select it in the '" & label & "' setting."
    End Function

    ''' <summary>
    ''' To Validate the Workflow and certain task based on accessories
    ''' </summary>
    ''' <param name="task"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckForNonDeckGroupdBasedAcessories(ByVal task As wfTaskBase, ByVal addToWFRacks As Boolean) As Boolean

        Dim g As Integer = task.GroupNo
        Dim t As Integer = task.TaskNo
        Dim accClassID As String = ""
        Dim accPosition As Integer = -1
        Dim accSN As String = ""
        Dim WasChanged As Boolean = False

        If task.BaseName = "spSPE Load" Then
            If Rack_Info.AccNeedleStation = String.Empty Then
                Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION")
                If Rack_Info.AccNeedleStation = String.Empty Then
                    wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point>The Aspiration Needle Station accessory required by this task is not installed")
                    Return False
                Else
                    If addToWFRacks Then WasChanged = AddWfRack(accPosition, accSN)
                End If
            End If


            Dim checkAllTubes As Boolean = True
            accClassID = Commands.Accessories.Instance.Get_ClassID_Where_Touch_Off_Probe_Is_Installed()
            If accClassID = String.Empty Then
                wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point>The Needle Touch Off accessory required by this task is not installed")
                Return False
            Else
                If addToWFRacks Then WasChanged = AddWfRack(accPosition, accSN)
            End If
        ElseIf task.BaseName = "Filter Samples" Then
            If Rack_Info.AccNeedleStation = String.Empty Then
                Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION")
                If Rack_Info.AccNeedleStation = String.Empty Then
                    wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point>The Aspiration Needle Station accessory required by this task is not installed")
                    Return False
                Else
                    If addToWFRacks Then WasChanged = AddWfRack(accPosition, accSN)
                End If
            End If

            If Rack_Info.AccBin = String.Empty Then
                Rack_Info.AccBin = Commands.Accessories.Instance.GetInstalledAcc_ByType("BIN")
                If Rack_Info.AccBin = String.Empty Then
                    wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point>The Disposal Bin Station accessory required by this task is not installed")
                    Return False
                Else
                    If addToWFRacks Then WasChanged = AddWfRack(accPosition, accSN)
                End If
            End If

            Dim checkAllTubes As Boolean = True
            accClassID = Commands.Accessories.Instance.Get_ClassID_Where_Touch_Off_Probe_Is_Installed()
            ' For Filter Samples a missing touch-off accessory is recorded as an error without
            ' returning False.
            If accClassID = String.Empty Then

                wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point>The Needle Touch Off accessory required by this task is not installed")
            Else

                If addToWFRacks Then WasChanged = AddWfRack(accPosition, accSN)
            End If
        Else
            If task.ToolSerialNo <> String.Empty Then
                Dim dbTool As DbTool = SysData.UofW.Tools.GetSingle(task.ToolSerialNo)
                ' Groups of these types need the needle station and touch-off accessories when the
                ' tool is a Z_LH tool.
                Dim lhGroups As String = _STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "", "", "", "", "", "", "", "", "", "", "")
                If dbTool.ToolClass.ToolType = ToolData.EnumToolType.Z_LH Then
                    If (task.InputGroupIndex > 0 AndAlso task.InputDeckGroup.IsType(lhGroups, task.InputDeckGroup.StartPos, True)) Or
                        (task.AuxGroupIndex > 0 AndAlso task.AuxDeckGroup.IsType(lhGroups, task.AuxDeckGroup.StartPos, True)) Or
                        (task.OutputGroupIndex > 0 AndAlso task.OutputDeckGroup.IsType(lhGroups, task.OutputDeckGroup.StartPos, True)) Then

                        If Rack_Info.AccNeedleStation = String.Empty Then
                            Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION")
                            If Rack_Info.AccNeedleStation = String.Empty Then
                                wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point>The Aspiration Needle Station accessory required by this task is not installed")
                                Return False
                            End If
                        Else

                            If addToWFRacks Then WasChanged = AddWfRack(accPosition, accSN)
                        End If

                        Dim checkAllTubes As Boolean = True
                        accClassID = Commands.Accessories.Instance.Get_ClassID_Where_Touch_Off_Probe_Is_Installed()
                        If accClassID = String.Empty Then
                            wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point>The Needle Touch Off accessory required by this task is not installed")
                            Return False
                        Else
                            If addToWFRacks Then WasChanged = AddWfRack(accPosition, accSN)
                        End If
                    End If
                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Both arguments are replaced by the class ID and position parsed from
    ''' Rack_Info.AccNeedleStation, which has the form "classId:position". The rack is added only
    ''' into an empty slot (Position -1) whose class differs, and True is returned when it is added.
    ''' </summary>
    Private Function AddWfRack(ByVal pos As Integer, ByVal classId As String) As Boolean
        classId = SysTools.GetSplit(0, Rack_Info.AccNeedleStation, ":", False)
        pos = CInt(SysTools.GetSplit(1, Rack_Info.AccNeedleStation, ":", False))

        If DeckData.gWFRacks(pos).ClassID <> classId Then
            If DeckData.gWFRacks(pos).Position = -1 Then
                DeckData.gWFRacks(pos).Position = pos
                DeckData.gWFRacks(pos).ClassID = classId
                DeckData.gWFRacks(pos).IsInstalled = True
                DeckData.gWFRacks(pos).IsUsedByWorkflow = True
                Scanner.SetRackClass(classId, DeckData.gWFRacks(pos))
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Values "?" and "*" mark unresolved settings. Once a TubeGroup setting has been seen, every
    ''' later unresolved setting is reported under that group's label.
    ''' </summary>
    Private Sub ValidateTaskSettings(ByVal task As wfTaskBase)
        Dim g As Integer = task.GroupNo
        Dim t As Integer = task.TaskNo
        Dim tgsrc As String = ""
        For i As Integer = 0 To task.Variables.Count - 1

            ' keep buffering the tube group setting varaible name until the group is set
            If task.Variables(i).DataType = EnumDataType.TubeGroup Then tgsrc = task.Variables(i).Label

            'If setting value is unknown then error 
            If task.Variables(i).IsHidden = False AndAlso (task.Variables(i).Value = "?" Or task.Variables(i).Value = "*") Then
                If tgsrc = "" Then
                    wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point> The '{0}' setting needs a valid entry.", task.Variables(i).Label)
                Else
                    wfValidator.Validation_Status(g)(t).ErrorText = String.Format("<point> The '{0}' setting in '{1}' needs a valid entry.", task.Variables(i).Label, tgsrc)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' The position comes from the group's first rack, or from the current rack if the group has
    ''' none. The error is raised when a mixer installed at that bay holds a different rack class.
    ''' The position is shown 1-based.
    ''' </summary>
    Private Sub CheckShaker(ByVal tg As wfDeckGroup, ByVal groupNo As Integer, ByVal thistask As Integer)

        If Not IsNothing(tg) Then
            Dim pos As Integer = -1 : Dim cid As String = ""
            If Not IsNothing(tg.Racks) And tg.Racks.Count > 0 Then
                pos = tg.Racks(0).Position
                cid = tg.Racks(0).ClassID
            ElseIf Not IsNothing(tg.CurrentRack) Then
                pos = tg.CurrentRack.Position
                cid = tg.CurrentRack.ClassID
            End If
            AppGlobals.VortexMixer.AddEntry(pos, cid)
            If AppGlobals.VortexMixer.IsInstalledAtBay(pos) And AppGlobals.VortexMixer.GetOverRackClassID(pos) <> cid Then
                Dim Rackname As Object = String.Format("<point> Vortex Mixer has the wrong rack on top. Place correct rack at deck position {0}. [<[ More Information ]>]", pos + 1)
                wfValidator.Validation_Status(groupNo)(thistask).ErrorText = Rackname
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every routed message is stored while DoValidation keeps this handler attached.
    ''' </summary>
    Private Sub wfMessageRouter_Messages(sender As Object, e As wfMessageEventArgs)
        m_messageRepository.Add(e)
    End Sub

    ''' <summary>
    ''' Returns the repository from the last validation run, or Nothing if validation has not run
    ''' yet.
    ''' </summary>
    Public Function ValidationMessages() As wfMessageRepository
        Return m_messageRepository
    End Function

    Private Sub ClearThedata()

        ClearDataList(VolData.VolValData)

    End Sub

End Module
