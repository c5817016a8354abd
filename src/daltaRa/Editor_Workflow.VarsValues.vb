Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    Private Sub EditVarsValues(Sender As but_ListButton)
        Dim VarDesc As String = ""
        Dim VarSelection As String = ""
        Dim VarDef As String = ""
        Dim VarRange As String = ""
        Dim VarUnits As String = ""

        Dim VarDecimal As Integer = -1
        ' The button's Tag holds this variable's index in TaskVariables.
        Dim iTaskIndex As Integer = Sender.Tag

        Dim TaskFuncGroup As Integer = TaskVariables(iTaskIndex).FunctionGroup

        Dim eSel As String = String.Empty
        Dim sSel As String = String.Empty
        Dim airGap As Single = FindAirGap()

        Select Case TaskVariables(iTaskIndex).DataType
            Case Common.EnumDataType.Numeric, Common.EnumDataType.Numeric_Parms, Common.EnumDataType.NumericUnits, Common.EnumDataType.DoubleNumeric, Common.EnumDataType.Numeric_Integer, Common.EnumDataType.Numeric_Integer_Neg, Common.EnumDataType.Numeric_Single_Neg
                ' Line breaks in the label are replaced with spaces so the tag checks below see a
                ' single line. The other data types use the label as it is.
                VarDesc = Replace(TaskVariables(iTaskIndex).Label, vbCrLf, " ")
                '************************************************
                '** Fix to hide the location range of a ToolClass
                '**   if the the name does not contain '[clear | loadTip]'
                '**   if the tool does not hold sample ex. NO-Tips
                '************************************************

                '** get the current tool serial number
                Dim d As Database.DbTool = Data.SysData.UofW.Tools.GetSingle(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolSerialNo)

                Dim isTipTool As Boolean = (EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).CommonToolStatus = Common.ToolData.EnumCommonToolStatus.No_Tip)
                Dim isSampleContainer As Boolean = (EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).ToolType = Common.ToolData.EnumToolType.Sample_Container)


                '******************** added for release 1.40 ********************************
                '** Requirement
                '** "Add Set Sample Volume to Workflow
                '**    Add message prompting user to perform volume measurement validation"
                '** In the "Set Sample Volume" workflow, if the desired vol value function index = 0 then 
                '** change the range value to "xx-xx"
                '*****************************************************************************
                If (Convert.ToDouble(TaskVariables(iTaskIndex).FunctionIndex) = 0 And (isTipTool Or isSampleContainer)) _
                                Or TaskVariables(iTaskIndex).Range = "0 - 0" Then
                    ' This branch is reached when the function index is 0 with a No_Tip or
                    ' Sample_Container tool, or when the stored range is "0 - 0". Without a tool
                    ' record, the stored range is shown unchanged.
                    If IsNothing(d) Then
                        VarRange = TaskVariables(iTaskIndex).Range
                    Else
                        '** show range for the measured volume of the "Set Sample Volume" task
                        Dim taskName As String = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName
                        Dim varName As String = TaskVariables(iTaskIndex).Name
                        If taskName.Contains("Set Sample Volume") AndAlso varName = Common.EnumVarName.VOLUME.ToString Then
                            '** get the desired volume
                            Dim desiredVolumeValue As Single
                            Dim vIndex As Integer = TaskVariables.Count
                            For i As Integer = 0 To vIndex - 1
                                If TaskVariables(i).Name = Common.EnumVarName.DESIRED_SAMPLE_VOLUME.ToString Then
                                    ' An empty or non-numeric desired volume is read as 0.
                                    Single.TryParse(TaskVariables(i).Value, desiredVolumeValue)
                                    Exit For
                                End If
                            Next
                            ' The deviation factor is applied on both sides of the desired volume.
                            ' For example, a desired 100 with a factor of 0.1 gives the range "90
                            ' - 110". If no DESIRED_SAMPLE_VOLUME variable exists, the desired
                            ' value stays 0 and the range becomes "0 - 0".
                            Dim maxRange As Single = (desiredVolumeValue * Common.AppGlobals.SET_SAMPLE_VOLUME_MEASURED_VALUE_DEVIATION)
                            Dim minRange As Single = maxRange
                            VarRange = String.Format("{0} - {1}", (desiredVolumeValue - minRange).ToString, (desiredVolumeValue + maxRange).ToString)
                        Else
                            ' Other variables show the tool class maximum volume together with the
                            ' first part of the stored range.
                            VarRange = (String.Format("ToolVol={0}, {1}", d.ToolClass.MaxVolume, SysTools.GetSplit(0, TaskVariables(iTaskIndex).Range, "-", False)))
                        End If
                    End If
                Else
                    VarRange = TaskVariables(iTaskIndex).Range
                End If
                ''
                '' can be either '<xxx>' or '<AUTO>'
                ''   expecting only 'a' or '<b>' but not '<a>+<b>'
                ''  all 3 variables now ar of type <EnumVarName>
                ''        FLUSH_VOLUME, VESSEL_VOLUME, AIRGAP
                ''
                If VarDesc.ToUpper.Contains("[CLEAR = AUTO") Then
                    ' This is checked before the generic "<AUTO" and "<...>" forms, so labels
                    ' carrying "[CLEAR = AUTO" get the "AUTO/" prefix without any truncation of
                    ' the label.
                    VarRange = String.Format("AUTO/{0}", VarRange)
                    '********************************
                ElseIf VarDesc.ToUpper.Contains("<AUTO") Then
                    ' The tag is read from the full label before VarDesc is cut at "<" on the next
                    ' line. Swapping these two lines would lose the tag.
                    VarRange = String.Format("{0}/{1}", SysTools.GetSplit(1, VarDesc, "<", False).Replace(">", ""), VarRange)
                    VarDesc = SysTools.GetSplit(0, VarDesc, "<", False)
                ElseIf VarDesc.ToUpper.Contains("<") And VarDesc.ToUpper.Contains(">") Then
                    VarRange = String.Format("{0}/{1}", SysTools.GetSplit(1, VarDesc, "<", False).Replace(">", ""), VarRange)
                    VarDesc = SysTools.GetSplit(0, VarDesc, "<", False)
                    '********************************
                End If
                VarUnits = TaskVariables(iTaskIndex).Units
                VarSelection = TaskVariables(iTaskIndex).Value
                VarDef = TaskVariables(iTaskIndex).DefaultValue
                Dim VarRecommendedValue As String = VarSelection
                ' Any non-empty recommended value is appended after "~" to the current value.
                If TaskVariables(iTaskIndex).RecommendedValue > "" Then
                    VarRecommendedValue = String.Format("{0}~{1}", VarSelection, TaskVariables(iTaskIndex).RecommendedValue)
                End If
                eSel = VarSelection
                VarDecimal = -1
                VarDecimal = -1
                ' Microlitre values ignore the variable's Decimals setting and keep -1.
                If Not VarUnits = "µL" Then
                    If Not TaskVariables(iTaskIndex).Decimals = -1 Then
                        VarDecimal = TaskVariables(iTaskIndex).Decimals
                    End If
                End If

                ' In a Set Sample Volume task with no AuxDeckGroup, these three variables cannot
                ' be edited until a sample source is chosen. The button highlight is cleared
                ' before leaving.
                If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName = "Set Sample Volume" AndAlso
                        IsNothing(EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).AuxDeckGroup) Then
                    If TaskVariables(iTaskIndex).Name = Common.EnumVarName.DESIRED_SAMPLE_VOLUME.ToString _
                            Or TaskVariables(iTaskIndex).Name = Common.EnumVarName.VOLUME.ToString _
                            Or TaskVariables(iTaskIndex).Name = Common.EnumVarName.SAMPLE_TUBE_LOCATION.ToString Then
                        Dim dialogMsg As String = $"Please select the Sample Source before setting the {TaskVariables(iTaskIndex).Label}."
                        Dim btnMsg As String = "OK"
                        Messages.ShowMsg(dialogMsg, btnMsg, Me, "", False, DateTime.MinValue, "")
                        EditorVariables.HighLightVarsButton(Sender, False)
                        Exit Sub
                    End If
                End If

                ' EditGroup -1 means the variable is edited alone. Any other value opens the
                ' grouped keypad over the variables between the group's start and end.
                If TaskVariables(iTaskIndex).EditGroup = -1 Then
                    ' The mix mode is cleared first so a Magnetic Stirrer mode set for an earlier
                    ' variable does not carry over.
                    KB_Numeric.SetCurrentMixMode("")
                    Dim bMixTypeFound As Boolean = False
                    For i As Integer = 0 To TaskVariables.Count - 1
                        If TaskVariables(i).Name = "MixType" Then
                            bMixTypeFound = True
                            Exit For
                        End If
                    Next
                    If bMixTypeFound Then
                        ' Find cannot return Nothing here, because the loop above confirmed that a
                        ' MixType variable exists.
                        If TaskVariables.Find(Function(f) f.Name = "MixType").Value = "Magnetic Stirrer" Then
                            If TaskVariables(iTaskIndex).Name = "StirRPM" Or
                                  TaskVariables(iTaskIndex).Name = "StirPulseRPM" Then
                                KB_Numeric.SetCurrentMixMode("Magnetic Stirrer")
                            End If
                        End If
                    End If
                    If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName = "Magnetic Stirrer" Then
                        KB_Numeric.SetCurrentMixMode("Magnetic Stirrer")
                    End If
                    If Not IsNothing(d) Then
                        KB_Numeric.Display(Me, Sender, True, VarDesc, VarRecommendedValue, VarRange, VarUnits, TaskVariables(iTaskIndex).DataType,
                            eEntryMode.FromBottom, False, VarDef, "", VarDecimal, d, False, EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask))
                    Else
                        KB_Numeric.Display(Me, Sender, True, VarDesc, VarRecommendedValue, VarRange, VarUnits, TaskVariables(iTaskIndex).DataType,
                        eEntryMode.FromBottom, False, VarDef, "", VarDecimal, Nothing, False, EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask))
                    End If
                    KB_Numeric.ShowDialog(Me)

                    ' If the software became locked while the keypad was open, the entry is
                    ' dropped and nothing is stored.
                    If Helpers.SoftwareLocked(True) Then
                        EditorVariables.HighLightVarsButton(Sender, False)
                        Exit Sub
                    End If
                    '************************************************************************
                    '** Requirement
                    '** "Add Set Sample Volume to Workflow
                    '**    Add message prompting user to perform volume measurement validation"
                    ''** get measured volume here
                    '************************************************************************
                    Dim taskName As String = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName
                    Dim varName As String = TaskVariables(iTaskIndex).Name
                    'If it is a "Measured Volume" variable
                    If taskName.Contains("Set Sample Volume") AndAlso varName = Common.EnumVarName.VOLUME.ToString Then
                        '** get the desired sample volume
                        '  if missing use zero
                        Dim desiredVolumeValue As String = 0
                        Dim taskVars As daltaRa.Tasks.Common.wfTaskVariables = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Variables
                        If taskVars.Contains(taskVars(Common.EnumVarName.DESIRED_SAMPLE_VOLUME)) Then
                            desiredVolumeValue = taskVars(Common.EnumVarName.DESIRED_SAMPLE_VOLUME).Value
                        End If
                        Dim VolumeValue As Single
                        Try
                            ' Common.Msg.dialogMessage holds what the keypad returned. Text that
                            ' cannot be parsed becomes 0, which lets the deviation check pass.
                            VolumeValue = Single.Parse(Common.Msg.dialogMessage)
                        Catch ex As Exception
                            VolumeValue = 0
                        End Try
                        ' desiredVolumeValue is a String, so VB converts it to a number for this
                        ' comparison.
                        If Not String.IsNullOrEmpty(desiredVolumeValue) AndAlso desiredVolumeValue > 0 Then
                            ' VarRange is split on "-" and both parts are parsed. This only works
                            ' while VarRange still has the "low - high" form built above.
                            Dim desiredVolumeMaxValue As Single = Single.Parse(VarRange.Split(CChar("-"))(0))
                            Dim desiredVolumeMinValue As Single = Single.Parse(VarRange.Split(CChar("-"))(1))
                            ' A positive entry is rejected when it is above the second number of
                            ' VarRange or below the first. A zero or unparsable entry skips this
                            ' check.
                            If VolumeValue > 0 And (VolumeValue > desiredVolumeMinValue Or VolumeValue < desiredVolumeMaxValue) Then
                                FrmDialog.DisplayMessage($"The Measured value {VolumeValue}{VarUnits} is outside the {Common.AppGlobals.SET_SAMPLE_VOLUME_MEASURED_VALUE_DEVIATION * 100}% deviation from the desired volume and cannot be supported.{vbCrLf}If this is the measured volume, there is a serious error. Please contact tech support.{vbCrLf}Otherwise please enter a value within {Common.AppGlobals.SET_SAMPLE_VOLUME_MEASURED_VALUE_DEVIATION * 100}% deviation from the desired sample volume ({desiredVolumeMaxValue}{VarUnits} to {desiredVolumeMinValue}{VarUnits}).",
                                    "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                                FrmDialog.StartPosition = FormStartPosition.CenterScreen
                                FrmDialog.Show(Me)
                                ' The method exits before UpdateVarsValues, so the rejected entry
                                ' is not stored and the button text is reset to "0". The message
                                ' is shown non-modally.
                                Sender.AuxText = "0"
                                Exit Sub
                            End If
                        Else
                            FrmDialog.DisplayMessage("Please enter a valid Desired Sample Volume before entering the Sample Measured Volume.",
                                "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                            FrmDialog.StartPosition = FormStartPosition.CenterScreen
                            FrmDialog.Show(Me)
                            Sender.AuxText = "0"
                            Exit Sub
                        End If
                    End If
                    UpdateVarsValues(Sender, Common.Msg.dialogMessage)
                Else
                    Dim iStartVar As Integer = Find_EditGroup_Start(TaskVariables, iTaskIndex)
                    Dim iEndVar As Integer = Find_EditGroup_End(TaskVariables, iTaskIndex)
                    VarUnits = EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).Construct("UNITS", Nothing)
                    KB_Numeric.Display_Grouped(Me, EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask), butVars,
                        True, iTaskIndex, iStartVar, iEndVar, VarUnits, TaskVariables(iTaskIndex).DataType, False, "", VarDecimal, d)
                    KB_Numeric.ShowDialog(Me)
                    KB_Numeric.ClearVariableDispenseTool()
                    ' lastIndex must be a valid butVars index at this point. It is reset to -1
                    ' once the grouped result is applied.
                    UpdateVarsValues(butVars.Item(lastIndex), Common.Msg.dialogMessage)
                    lastIndex = -1
                End If
            Case Common.EnumDataType.DateTime
                VarDesc = TaskVariables(iTaskIndex).Label
                VarSelection = TaskVariables(iTaskIndex).Value
                If String.IsNullOrEmpty(VarSelection) Then
                    ' An empty time defaults to six hours from now, in short time format.
                    VarSelection = DateTime.Now.AddHours(6).ToShortTimeString()
                End If
                KB_Numeric.DisplayTime(Me, EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask),
                        Sender, True, VarDesc, VarSelection, Common.AppGlobals.SCHEDULER_TIME_ENTRY_RANGE, VarUnits,
                        TaskVariables(iTaskIndex).DataType, eEntryMode.FromBottom, False, "", "")
                KB_Numeric.ShowDialog(Me)
                UpdateVarsValues(Sender, Common.Msg.dialogMessage)

            Case Common.EnumDataType.Alpha_Numeric
                VarDesc = TaskVariables(iTaskIndex).Label
                VarSelection = TaskVariables(iTaskIndex).Value
                eSel = VarSelection
                TaskFuncGroup = TaskVariables(iTaskIndex).FunctionGroup
                KB_Alpha.Display(Me, Sender, True, VarDesc, VarSelection, KB_Enter.AlphaEntry, "Enter", Nothing, 0, False, False,
                        ScrollBars.None, 14, 3)
                KB_Alpha.ShowDialog(Me)
                UpdateVarsValues(Sender, Common.Msg.dialogMessage)
            Case Common.EnumDataType.Prompt
                VarDesc = TaskVariables(iTaskIndex).Label
                VarSelection = TaskVariables(iTaskIndex).Value
                eSel = VarSelection
                TaskFuncGroup = TaskVariables(iTaskIndex).FunctionGroup
                ' Prompt text is limited to 500 characters.
                KB_Alpha.Display(Me, Sender, True, "Max Chars [" & 500.ToString & "]", VarSelection, KB_Enter.Prompt,
                        "Enter", New Size(SysTools.sn(200), SysTools.sn(24)), 500, False, False,
                        ScrollBars.Vertical, SysTools.sn(10), SysTools.sn(10))
                KB_Alpha.ShowDialog(Me)
                UpdateVarsValues(Sender, Common.Msg.dialogMessage)
            Case Common.EnumDataType.Text_Data
                ' Text_Data opens no editor and passes an empty value.
                UpdateVarsValues(Sender, "")
            Case Common.EnumDataType.Dropdown, Common.EnumDataType.Boolean
                Try
                    VarDesc = TaskVariables(iTaskIndex).Label
                    VarSelection = TaskVariables(iTaskIndex).Value
                    eSel = VarSelection
                    Dim dList As New DropDownList
                    With dList
                        .ListItems = TaskVariables(iTaskIndex).Data
                        .Selection = VarSelection
                        .VisibleButtons = 4
                        .HeaderText = String.Empty
                        .ExitButtons = "Exit"
                        .FuncButWidthPercent = 40
                        .ExitButtonsPos = ButtonDirection.Right
                        .ExitButtonsTopGutter = SysTools.sn(10)
                        .ButtonBorderColor = Sender.HLColorClickSolid
                        .SelectType = DropDownList.SelectionType.SelectAndExit
                        .LoadForm(Me, (Sender.Width * 0.7), Sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, TaskVariables(iTaskIndex).DefaultValue, False)
                        ' This is cleared before the list opens, so leaving with Exit and no
                        ' choice passes an empty string to UpdateVarsValues.
                        Common.Msg.dialogMessage = String.Empty
                        .ShowDialog(Me)
                        .Close()
                        .Dispose()
                    End With
                    UpdateVarsValues(Sender, Common.Msg.dialogMessage)
                Catch ex As Exception

                End Try

            Case Common.EnumDataType.Dropdown_Select
                Try
                    VarDesc = TaskVariables(iTaskIndex).Label
                    VarSelection = TaskVariables(iTaskIndex).Value
                    eSel = VarSelection
                    Dim autoselectfirst = False
                    ' The first list item is auto-selected only in µSPEed Elute, when the current
                    ' or default value is "NONE" or "*".
                    If VarSelection = "NONE" Or VarSelection = "*" Or TaskVariables(iTaskIndex).DefaultValue = "NONE" Or TaskVariables(iTaskIndex).DefaultValue = "*" Then
                        If EditWorkFlow.TaskGroups(SystemSettings.ActiveEditGroup).Tasks(SystemSettings.ActiveEditTask).BaseName = "µSPEed Elute" Then
                            autoselectfirst = True
                        End If
                    End If
                    Dim dList As New DropDownList
                    With dList
                        .ListItems = TaskVariables(iTaskIndex).Data
                        .Selection = VarSelection
                        .DataType = Common.EnumDataType.Dropdown_Select
                        .VisibleButtons = 7
                        .HeaderText = String.Empty
                        .ExitButtons = "Exit"
                        .FuncButWidthPercent = 40
                        .ExitButtonsPos = ButtonDirection.Right
                        .ExitButtonsTopGutter = SysTools.sn(10)
                        .ButtonBorderColor = Sender.HLColorClickSolid
                        .SelectType = DropDownList.SelectionType.SelectAndExit
                        .LoadForm(Me, (Sender.Width * 0.7), Sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, TaskVariables(iTaskIndex).DefaultValue, autoselectfirst)
                        Common.Msg.dialogMessage = String.Empty
                        ' The list is shown in group-select mode. Afterwards the mode is set to
                        ' VarsEdit, not back to whatever mode was active before.
                        Edit_Mode = EditMode.VarsGroupSelect
                        .ShowDialog(Me)
                        .Close()
                        .Dispose()
                    End With
                    Edit_Mode = EditMode.VarsEdit
                    UpdateVarsValues(Sender, Common.Msg.dialogMessage)
                Catch ex As Exception

                End Try

            ' Keypad variables open no editor and store nothing.
            Case Common.EnumDataType.Keypad

            Case Else
                PresentationLayer.Debug.DebugHelper.WriteDebug($"Unknown type for Variable '{TaskVariables(iTaskIndex).Label}'")
        End Select
    End Sub

    ''' <summary>
    ''' This sets menu button 1 to either the Validate prompt in blue or the Validated state in
    ''' green with the estimated run time. but_Menu must have at least two entries.
    ''' </summary>
    Private Sub SetValidationBtn(IsNeedValidation As Boolean)
        Dim newColor As Color

        If IsNeedValidation Then
            newColor = Color.Blue
            but_Menu(1).Text = "Validate"
        Else
            newColor = Color.Green
            ' remainTime is rounded to whole seconds by CInt before it is formatted.
            but_Menu(1).Text = $"Validated{Environment.NewLine}Est Run Time {Common.WF_RUN_TIME.TASK_DATA.GetTotalTimeAsHrsMinsSecs(CInt(Common.WF_RUN_TIME.remainTime), False)}"
        End If

        but_Menu(1).ForeColor = newColor
        but_Menu(1).BorderColor = newColor
    End Sub

End Class
