Option Explicit On

Imports daltaRa.Common
Imports daltaRa.Database
Imports daltaRa.SysDataMod
Imports daltaRa.Data
Imports daltaRa.Sampler
Imports daltaRa.Workflow
Imports daltaRa.Tasks.Common
Imports daltaRa.Commands
Imports TelroLix.Core


Public Module Editor

#Region " Seq Buttons Task Data "

    ''' <summary>
    ''' VB array bounds are inclusive, so these hold five entries, 0 to 4.
    ''' </summary>
    Public ButLeftPos(4) As Integer
    Public ButWidth(4) As Integer
    Public butPadding As Object = sn(5)
#End Region

#Region " Editor Declarations "

    Public Editor_Group_Loaded As Boolean = False
    Public Enum Vars
        [Tag]
        [Priority]
        [Label]
        [EntryType]
        [Range]  '' For Analog and Option Lists.
        [Units]
        [Value]
    End Enum
    Public Enum TaskVars
        [GroupIndex]
        TaskIndex
        TaskType
        TaskName
        ToolType
        SameToolFlag
        ToolSno
        VarsList
        InGroupindex
        OutGroupIndex
        AuxGroupIndex
        VarDisp
    End Enum


#End Region

#Region " Deck and Objs "

    ''' <summary>
    ''' Clears IsUsed on the deck groups, then marks every group referenced by a task's input, aux
    ''' or output index. It also marks groups named in the VarsList, InGroupIndex, VarDisp and
    ''' OutGroupIndex variables when their value holds a colon. Returns True only when one of the
    ''' three index fields marks a group; variable references mark groups but do not change the
    ''' result. Defaults to the edited workflow's deck groups.
    ''' </summary>
    Public Function ResetDeckGroup_isUsed(Optional ByVal deckGroups As daltaRa.Sampler.wfDeckGroups = Nothing) As Boolean
        '' Make sure we are always checking the right copy.
        ResetDeckGroup_isUsed = False
        '' Reset the DeckGroups.IsUsedByWorkflow to false for all racks.
        Dim j As Integer

        Dim used As Integer
        Dim task As wfTaskBase = Nothing
        Dim startj As Integer
        Dim endj As Integer

        If IsNothing(deckGroups) Then
            deckGroups = EditWorkFlow.DeckGroups
        End If
        If IsEmptyList(deckGroups) Then Exit Function
        Try
            ' Starts at 1, so the entry at index 0 is never cleared here.
            For i As Integer = 1 To deckGroups.Count - 1
                If Not IsNothing(deckGroups.Item(i)) Then
                    deckGroups.Item(i).IsUsed = False
                End If
            Next i


            ''
            '' Reset the IsUsedByWorkflow.
            ''
            For i As Integer = 0 To SysGroupData.Count - 1

                ' Task groups are scanned in order and scanning stops at the first General group,
                ' so groups listed after it are not examined.
                If SysGroupData(i).TaskGroupType = EnumTaskType.General Then Exit For
                startj = 0
                endj = SysGroupData(i).MaxTasks
                ' MaxTasks is an inclusive upper bound, so each group is scanned for MaxTasks + 1
                ' tasks.
                For j = startj To endj

                    task = EditWorkFlow.TaskGroups.Item(i).Tasks.Item(j)
                    '' I don't think it is ever checking anything here but ok
                    used = task.InputGroupIndex
                    If used > -1 Then
                        deckGroups.Item(used).IsUsed = True
                        ResetDeckGroup_isUsed = True
                    End If
                    used = task.AuxGroupIndex
                    If used > -1 Then
                        deckGroups.Item(used).IsUsed = True
                        ResetDeckGroup_isUsed = True
                    End If
                    used = task.OutputGroupIndex
                    If used > -1 Then
                        deckGroups.Item(used).IsUsed = True
                        ResetDeckGroup_isUsed = True
                    End If

                    If task.Variables.Contains(EnumVarName.VarsList) Then
                        If task.Variables.Item(EnumVarName.VarsList).Value.Contains(":") Then
                            ' The deck group index is the numeric field that GetSplit returns at
                            ' position 1 of the colon-separated value. A non-numeric field throws
                            ' here, and the catch below ends the whole scan.
                            used = Convert.ToInt16(MyString.GetSplit(1, task.Variables.Item(EnumVarName.VarsList).Value, ":"))
                            deckGroups.Item(used).IsUsed = True
                        End If
                    End If
                    If task.Variables.Contains(EnumVarName.InGroupIndex) Then
                        If task.Variables.Item(EnumVarName.InGroupIndex).Value.Contains(":") Then
                            used = Convert.ToInt16(MyString.GetSplit(1, task.Variables.Item(EnumVarName.InGroupIndex).Value, ":"))
                            deckGroups.Item(used).IsUsed = True
                        End If
                    End If
                    If task.Variables.Contains(EnumVarName.VarDisp) Then
                        If task.Variables.Item(EnumVarName.VarDisp).Value.Contains(":") Then
                            used = Convert.ToInt16(MyString.GetSplit(1, task.Variables.Item(EnumVarName.VarDisp).Value, ":"))
                            deckGroups.Item(used).IsUsed = True
                        End If
                    End If
                    If task.Variables.Contains(EnumVarName.OutGroupIndex) Then
                        If task.Variables.Item(EnumVarName.OutGroupIndex).Value.Contains(":") Then
                            used = Convert.ToInt16(MyString.GetSplit(1, task.Variables.Item(EnumVarName.OutGroupIndex).Value, ":"))
                            deckGroups.Item(used).IsUsed = True
                        End If
                    End If
                Next j
            Next i
        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try
    End Function

    Public Function SetGroupData(ByVal groupIndex As Integer, ByVal taskIndex As Integer, ByVal groupType As EnumGroupType) As Deck_Data
        Return New Deck_Data() With {.GroupIndex = groupIndex, .TaskIndex = taskIndex, .GroupType = groupType}
    End Function

    Public Function GetGroupID(ByVal type As EnumGroupType, ByVal data As wfTaskBase) As String
        Select Case type
            Case EnumGroupType.Input : Return data.InputGroupID
            Case EnumGroupType.Output : Return data.OutputGroupID
            Case EnumGroupType.[Auxillary] : Return data.AuxGroupID
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' tag is expected to hold a Deck_Data, such as one built by SetGroupData.
    ''' </summary>
    Public Function GetGroupIndex(ByRef tag As Object) As Integer
        Dim Temp As Deck_Data = tag
        Return Temp.GroupIndex
    End Function

    Public Function GetTaskIndex(ByRef tag As Object) As Integer
        Dim Temp As Deck_Data = tag
        Return Temp.TaskIndex
    End Function

    ''' <summary>
    ''' Returns True when the selected deck group's rack or position range differs from
    ''' DeckGroupCopy. An index of -1 means SelectedGroup, and -2 always returns False. Index 0 and
    ''' other non-positive indexes are never compared and return False. Errors are logged and also
    ''' return False.
    ''' </summary>
    Public Function CheckForChanges(Optional ByVal wf As wfWorkflow = Nothing, Optional ByVal index As Integer = -1) As Boolean
        Try

            If IsNothing(wf) Then wf = EditWorkFlow
            If index = -1 Then index = SelectedGroup
            If index = -2 Then Return False '' Means its accessing the main builder tabcontrol.
            If index > 0 Then
                Dim DeckGroup As daltaRa.Sampler.wfDeckGroup
                DeckGroup = wf.DeckGroups.Item(index)
                If Not DeckGroup.StartRack = DeckGroupCopy.StartRack _
                    Or Not DeckGroup.StartPos = DeckGroupCopy.StartPos _
                    Or Not DeckGroup.EndRack = DeckGroupCopy.EndRack _
                    Or Not DeckGroup.EndPos = DeckGroupCopy.EndPos Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try
        Return False
    End Function

    Public Property NeedToDoValidation() As Boolean
        Get
            Return m_needToDoValidation
        End Get
        Set(ByVal value As Boolean)
            m_needToDoValidation = value
        End Set
    End Property
    Private m_needToDoValidation As Boolean = False

    ''' <summary>
    ''' Types other than input, output and auxiliary return None.
    ''' </summary>
    Public Function GetGroupObjTypeAsEnum(ByVal groupindex As Integer, ByVal taskIndex As Integer, ByVal groupType As EnumGroupType) As EnumGroupType

        Dim type As EnumGroupType = Common.EnumGroupType.None
        Dim TypeInt As Integer = -1
        Select Case groupType
            Case EnumGroupType.Input
                TypeInt = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).InputObjectType
                type = TypeInt
            Case EnumGroupType.Output
                TypeInt = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).OutputObjectType
                type = TypeInt
            Case EnumGroupType.[Auxillary]
                TypeInt = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).AuxObjectType
                type = TypeInt
        End Select
        Return type
    End Function

    Public Function GetGroupRackTypeAsString(ByVal groupindex As Integer, ByVal taskIndex As Integer, ByVal groupType As EnumGroupType) As String

        Dim type As String = String.Empty
        Select Case groupType
            Case EnumGroupType.Input
                type = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).InputObjectType
            Case EnumGroupType.Output
                type = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).OutputObjectType
            Case EnumGroupType.[Auxillary]
                type = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).AuxObjectType
        End Select
        Return type
    End Function

    Public Function GetGroupAccTypeAsString(ByVal groupindex As Integer, ByVal taskIndex As Integer, ByVal groupType As EnumGroupType) As String

        Dim type As String = String.Empty
        Select Case groupType
            Case EnumGroupType.Input
                type = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).InputAccessories
            Case EnumGroupType.Output
                type = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).OutputAccessories
            Case EnumGroupType.[Auxillary]
                type = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).AuxAccessories
        End Select
        Return type
    End Function

    Public Function GetGroupID_ByType(ByVal groupindex As Integer, ByVal taskIndex As Integer, ByVal groupType As EnumGroupType) As String

        Dim groupID As String = String.Empty
        Select Case groupType
            Case EnumGroupType.Input
                groupID = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).InputGroupID
            Case EnumGroupType.Output
                groupID = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).OutputGroupID
            Case EnumGroupType.[Auxillary]
                groupID = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).AuxGroupID
        End Select
        Return groupID
    End Function


    Public Function GetGroupTypeIs(ByVal groupindex As Integer, ByVal taskIndex As Integer, ByVal groupType As EnumGroupType) As EnumGroupIs

        Dim type As EnumGroupIs = Common.EnumGroupIs.None
        Dim groupTypeAs As Integer = -1
        Select Case groupType
            Case EnumGroupType.Input
                groupTypeAs = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).InputIsType
                type = groupTypeAs
            Case EnumGroupType.Output
                groupTypeAs = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).OutputIsType
                type = groupTypeAs
            Case EnumGroupType.[Auxillary]
                groupTypeAs = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).AuxIsType
                type = groupTypeAs
        End Select
        Return type
    End Function

    Public Function GetAccessoriesID(ByVal groupindex As Integer, ByVal taskIndex As Integer, ByVal groupType As EnumGroupType) As String

        Dim groupID As String = String.Empty
        Select Case groupType
            Case EnumGroupType.Input
                groupID = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).InputAccessories
            Case EnumGroupType.Output
                groupID = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).OutputAccessories
            Case EnumGroupType.[Auxillary]
                groupID = EditWorkFlow.TaskGroups(groupindex).Tasks(taskIndex).AuxAccessories
        End Select
        Return groupID
    End Function

    ''' <summary>
    ''' ObjType is a comma-separated list, and a match with any entry counts, compared after Unify
    ''' on both sides.
    ''' </summary>
    Public Function DeckGroupObjType(ByVal ObjType As String, ByVal match As String) As Boolean

        Dim Types() As String = Split(ObjType, ",")
        For n As Integer = 0 To Types.Count - 1
            If Unify(Types(n)) = Unify(match) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True only when the list holds exactly one entry and that entry matches.
    ''' </summary>
    Public Function DeckGroup_IsOnlyObjType(ByVal ObjType As String, ByVal match As String) As Boolean

        Dim Types() As String = Split(ObjType, ",")
        If Types.Count > 1 Then Return False
        If Unify(Types(0)) = Unify(match) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds both used flags from scratch: racks in gWFRacks and deck groups are cleared, then
    ''' set again from every task's input, aux and output index and from its DeckGroupList
    ''' variables. A group marks every rack from its StartRack through its EndRack. Nothing happens
    ''' while gWFRacks is Nothing.
    ''' </summary>
    Public Sub ReSetDeckGroupUsed()

        If Not IsNothing(DeckData.gWFRacks) Then
            For i As Integer = 0 To DeckData.gWFRacks.Count - 1
                If DeckDisplay.RackExists(i) Then DeckData.gWFRacks(i).IsUsedByWorkflow = False
            Next i
            For i As Integer = 0 To EditWorkFlow.DeckGroups.Count - 1
                If Not IsNothing(EditWorkFlow.DeckGroups.Item(i)) Then EditWorkFlow.DeckGroups.Item(i).IsUsed = False
            Next i

            ' TaskGroup_Max and MaxTasks are both inclusive bounds.
            For i As Integer = 0 To SystemSettings.TaskGroup_Max
                For j As Integer = 0 To SysGroupData(i).MaxTasks
                    If EditWorkFlow.TaskGroups(i).Tasks(j).InputGroupIndex > -1 Then
                        EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).InputGroupIndex).IsUsed = True
                        For k As Integer = EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).InputGroupIndex).StartRack To EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).InputGroupIndex).EndRack
                            If DeckDisplay.RackExists(k) Then DeckData.gWFRacks(k).IsUsedByWorkflow = True
                        Next
                    End If
                    If EditWorkFlow.TaskGroups(i).Tasks(j).AuxGroupIndex > -1 Then
                        EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).AuxGroupIndex).IsUsed = True
                        For k As Integer = EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).AuxGroupIndex).StartRack To EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).AuxGroupIndex).EndRack
                            If DeckDisplay.RackExists(k) Then DeckData.gWFRacks(k).IsUsedByWorkflow = True
                        Next
                    End If
                    If EditWorkFlow.TaskGroups(i).Tasks(j).OutputGroupIndex > -1 Then
                        EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).OutputGroupIndex).IsUsed = True
                        For k As Integer = EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).OutputGroupIndex).StartRack To EditWorkFlow.DeckGroups(EditWorkFlow.TaskGroups(i).Tasks(j).OutputGroupIndex).EndRack
                            If DeckDisplay.RackExists(k) Then DeckData.gWFRacks(k).IsUsedByWorkflow = True
                        Next
                    End If
                    ' DeckGroupList variables store a colon-separated reference. While marking
                    ' usage, this loop also rewrites each value to the group's short string, or to
                    ' "*" when the referenced group no longer exists, so running this sub changes
                    ' task data.
                    For k As Integer = 0 To EditWorkFlow.TaskGroups(i).Tasks(j).Variables.Count - 1
                        If EditWorkFlow.TaskGroups(i).Tasks(j).Variables.Item(k).DataType = EnumDataType.DeckGroupList Then
                            If EditWorkFlow.TaskGroups(i).Tasks(j).Variables.Item(k).Value.Contains(":") Then
                                Dim tempIndex As Integer = GetSplit(1, EditWorkFlow.TaskGroups(i).Tasks(j).Variables.Item(k).Value, ":", False)
                                If Not IsNothing(EditWorkFlow.DeckGroups.Item(tempIndex)) Then
                                    EditWorkFlow.TaskGroups(i).Tasks(j).Variables.Item(k).Value = EditWorkFlow.DeckGroups.Item(tempIndex).ToShortString()
                                    EditWorkFlow.DeckGroups.Item(tempIndex).IsUsed = True
                                    For n As Integer = EditWorkFlow.DeckGroups.Item(tempIndex).StartRack To EditWorkFlow.DeckGroups.Item(tempIndex).EndRack
                                        If DeckDisplay.RackExists(n) Then DeckData.gWFRacks(n).IsUsedByWorkflow = True
                                    Next
                                Else
                                    EditWorkFlow.TaskGroups(i).Tasks(j).Variables.Item(k).Value = "*"
                                End If
                            End If
                        End If
                    Next k
                Next j
            Next i
        End If
    End Sub


#End Region

#Region " Tube Grid Functions "

    Public Function GetTubeGroupNameByIndex(ByVal GroupIndex As Integer) As String
        ' Names are only produced while editing. In Run mode this always returns an empty string.
        If Commands.CommandBase.ProcessMode = EnumProcessMode.Run Then
            Return ""
        End If

        Dim DeckGroups As daltaRa.Sampler.wfDeckGroups = Declarations.EditWorkFlow.DeckGroups

        ' Skipped groups are encoded below -100, so they have no deck group to name.
        If GroupIndex < -100 Then
            Return "Not Dispensed"
        ElseIf IsNumeric(GroupIndex) Then
            Return Trim(DeckGroups(GroupIndex).StrGroupIndex)
        Else
            Return ""
        End If

    End Function


#End Region

    ''' <summary>
    ''' Replaces each {name} placeholder with the task's value. Names are compared after Unify
    ''' against the upper-case keys below, so several spellings map to the same field. Replace swaps
    ''' every copy of the same placeholder at once, and the loop runs until no "{" is left.
    ''' </summary>
    Public Function InsertVariableData(ByVal text As String, ByVal GroupNo As Integer, ByVal taskNo As Integer) As String

        Dim PBeg As Integer
        Dim PEnd As Integer
        Dim VarName As String = ""
        Dim VarRef As String = ""
        Dim VarValue As String = ""
        Do
            PBeg = InStr(text, "{")
            If PBeg > 0 Then
                PEnd = InStr(text, "}")
            Else : Exit Do
            End If
            If PBeg > 0 And PEnd > 0 Then
                VarRef = Mid(text, PBeg, PEnd - PBeg + 1)
                VarName = Mid(text, PBeg + 1, PEnd - PBeg - 1)

                With SysDataMod.DescData(GroupNo)(taskNo)
                    Select Case Unify(VarName)
                        Case "INPUTGROUP", "INGROUP" : VarValue = EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).InputGroupDesc
                        Case "OUTPUTGROUP", "OUTGROUP" : VarValue = EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).OutputGroupDesc
                        Case "AUXGROUP", "REAGENTGROUP" : VarValue = EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).AuxGroupDesc
                        ' ID placeholders drop "()" from the group ID and add a plural "s".
                        Case "INPUTID", "INID", "INPUTGROUPID", "INGROUPID" : VarValue = Replace(EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).InputGroupID, "()", "") & "s"
                        Case "OUTPUTID", "OUTID", "OUTPUTGROUPID", "OUTGROUPID" : VarValue = Replace(EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).OutputGroupID, "()", "") & "s"
                        Case "AUXID", "AUXGROUPID" : VarValue = Replace(EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).AuxGroupID, "()", "") & "s"
                        ' Index placeholders render as "Group n" with the raw index, so a skipped
                        ' group shows its encoded value, such as "Group -105".
                        Case "INPUTINDEX", "ININDEX", "INPUTGROUPINDEX", "INGROUPINDEX" : VarValue = String.Format("Group {0}", Declarations.EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).InputGroupIndex)
                        Case "OUTPUTINDEX", "OUTINDEX", "OUTPUTGROUPINDEX", "OUTGROUPINDEX" : VarValue = String.Format("Group {0}", Declarations.EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).OutputGroupIndex)
                        Case "AUXINDEX", "AUXGROUPINDEX" : VarValue = String.Format("Group {0}", Declarations.EditWorkFlow.TaskGroups(GroupNo).Tasks(taskNo).AuxGroupIndex)
                        Case Else
                            ' Any other name is looked up among the task's description variables.
                            ' An empty or missing value leaves VarValue as it was.
                            Dim tempVal As String = .Variables.Item(.IndexOfVariable(VarName, True)).Value
                            If Not IsNothing(tempVal) AndAlso (tempVal <> String.Empty) Then VarValue = tempVal
                    End Select
                End With
                text = Replace(text, VarRef, VarValue)
            Else
                Exit Do
            End If
        Loop
        Return text
    End Function

    ''' <summary>
    ''' Types other than input, output and auxiliary return -1, the same value as no group.
    ''' </summary>
    Public Function GetGroupFromType(ByVal Group As Integer, ByVal task As Integer, ByVal GroupType As EnumGroupType) As Integer
        Select Case GroupType
            Case EnumGroupType.Output : Return EditWorkFlow.TaskGroups(Group).Tasks.Item(task).OutputGroupIndex
            Case EnumGroupType.Input : Return EditWorkFlow.TaskGroups(Group).Tasks.Item(task).InputGroupIndex
            Case EnumGroupType.[Auxillary] : Return EditWorkFlow.TaskGroups(Group).Tasks.Item(task).AuxGroupIndex
            Case Else
                Return -1
        End Select
        Return -1
    End Function

    Public Function Can_SkipGroups(ByVal Group As Integer, ByVal task As Integer, ByVal GroupType As EnumGroupType) As Boolean

        Select Case GroupType
            ' A group that is already skipped (index below -100) always counts as skippable,
            ' whatever the task's CanSkip flag says. Only input and output groups can be skipped.
            ' Auxiliary groups always return False.
            Case EnumGroupType.Input : If EditWorkFlow.TaskGroups(Group).Tasks.Item(task).InputGroupIndex < -100 Then Return True
                Return EditWorkFlow.TaskGroups(Group).Tasks.Item(task).InGroupCanSkip
            Case EnumGroupType.Output : If EditWorkFlow.TaskGroups(Group).Tasks.Item(task).OutputGroupIndex < -100 Then Return True
                Return EditWorkFlow.TaskGroups(Group).Tasks.Item(task).OutGroupCanSkip
            Case Else
                Return False
        End Select
        Return False
    End Function

    Public Function Group_IsSkipped(ByVal Group As Integer, ByVal task As Integer, ByVal GroupType As EnumGroupType) As Boolean
        Group_IsSkipped = False
        Select Case GroupType
            Case EnumGroupType.Input
                ' A group counts as skipped only by its encoded index (below -100), not by the
                ' task's CanSkip flag.
                If EditWorkFlow.TaskGroups(Group).Tasks.Item(task).InputGroupIndex < -100 Then Group_IsSkipped = True
            Case EnumGroupType.Output
                If EditWorkFlow.TaskGroups(Group).Tasks.Item(task).OutputGroupIndex < -100 Then Group_IsSkipped = True
        End Select
    End Function

    Public Function ToolIsRegstered(ByVal SNo As String) As Boolean
        Dim myReposotory = Data.SysData.uofw.Tools
        If myReposotory.ContainsRegisteredSerialNo(SNo) Then Return True
        '' Just a thought, but should it look at tool classes as well.
        Return False
    End Function

    ''' <summary>
    ''' A blank serial number returns the tool type's name with underscores shown as spaces, so
    ''' "A_B" becomes "A B". An unknown serial falls back to its first three characters as a tool
    ''' class ID. This gives "&lt;class&gt; is not registered", or an empty string if the class is
    ''' unknown as well.
    ''' </summary>
    Public Function GetToolNameFromSNo(ByVal Sno As String, Optional ByVal ToolType As ToolData.EnumToolType = ToolData.EnumToolType.General) As String
        If Unify(Sno) = "" Then
            Return Replace(Trim(ToolType.ToString), "_", " ")
        End If

        Dim myRepository As DbToolRepository = Data.SysData.UofW.Tools
        Dim myTool As DbTool

        If myRepository.ContainsSerialNo(Sno) Then
            myTool = myRepository.GetSingle(Sno)
            Return myTool.Name
        Else
            Dim myClassRepository As DbToolClassRepository = Data.SysData.UofW.ToolClasses
            Dim [myClass] As DbToolClass
            Dim ClassId As String = Mid(Sno, 1, 3)

            If myClassRepository.Contains(ClassId) Then
                [myClass] = myClassRepository.GetSingle(ClassId)
                Return String.Format("{0} is not registered", [myClass].Description)
            Else
                Return String.Empty
            End If
        End If

    End Function

    Public Function GetToolFromParkPos(ByVal Parkpos As Integer) As DbTool

        ' Park positions start at 1, so zero and negative values never match. Nothing entries in
        ' WF_Tools are skipped.
        If Parkpos < 1 Then Return Nothing

        For n = 0 To WF_Tools.Count - 1
            If IsNothing(WF_Tools.Item(n)) Then Continue For
            If WF_Tools.Item(n).ParkPosition = Parkpos Then
                Return WF_Tools.Item(n)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the last task in the range decides the result. Sequential groups give the one-based
    ''' group number, for example group index 2 gives "3". Parallel groups add the task's letter to
    ''' that number. Any other group type returns an empty string.
    ''' </summary>
    Public Function GetTaskNo(ByVal groupindex As Integer, ByVal Starttask As Integer, Optional ByVal endtask As Integer = -1) As String
        If endtask = -1 Then endtask = Starttask
        Dim TaskNo As String = ""

        For i = Starttask To endtask
            If SysGroupData(groupindex).TaskGroupType = EnumTaskType.Sequential Then
                TaskNo = (groupindex + 1).ToString
            ElseIf SysGroupData(groupindex).TaskGroupType = EnumTaskType.Parallel Then
                TaskNo = (groupindex + 1).ToString & GetSequentialTaskLetter(i)
            End If
        Next
        Return TaskNo
    End Function


    ''' <summary>
    ''' Finds the run of tasks that share one tool. Walking back from the task, StartTask is the
    ''' nearest task with no common tool and no output group (output below -100). Walking forward
    ''' from there, EndTask is the first common-tool task that has an output group. Both stay -1
    ''' when the task neither has a common tool nor a skipped output.
    ''' </summary>
    Public Function ReturnCombinedGroups(ByVal Group As Integer, ByVal task As Integer) As Combined_Task

        ReturnCombinedGroups.StartTask = -1
        ReturnCombinedGroups.EndTask = -1

        If EditWorkFlow.TaskGroups(Group).Tasks(task).CommonTool Or EditWorkFlow.TaskGroups(Group).Tasks.Item(task).OutputGroupIndex < -100 Then

            For i = task To 0 Step -1
                '' Use both in this case, some tasks does not have output but they don't move tools into
                '' racks and therfor must not be processed together.
                ''
                If Not EditWorkFlow.TaskGroups(Group).Tasks(i).CommonTool And (EditWorkFlow.TaskGroups(Group).Tasks.Item(i).OutputGroupIndex < -100) Then
                    ReturnCombinedGroups.StartTask = i
                    Exit For
                End If
            Next

            ' MaxTasks is inclusive, so the last task of the group is included in the search.
            For i = System.Math.Max(ReturnCombinedGroups.StartTask, 0) To SysGroupData(Group).MaxTasks
                If EditWorkFlow.TaskGroups(Group).Tasks(i).CommonTool And EditWorkFlow.TaskGroups(Group).Tasks.Item(i).OutputGroupIndex > -1 Then
                    ReturnCombinedGroups.EndTask = i
                    Exit For
                End If
            Next

        End If

    End Function


    ''' <summary>
    ''' Leaves a Nothing slot in the task list rather than removing it, so task indexes of the later
    ''' tasks do not shift.
    ''' </summary>
    Public Sub ClearTaskData(ByVal g As Integer, ByVal t As Integer)

        EditWorkFlow.TaskGroups.Item(g).Tasks.Item(t) = Nothing

    End Sub


    ''' <summary>
    ''' IDs longer than two characters are matched as serial numbers, and shorter ones are read as
    ''' park positions, so they must be numeric or CInt throws. An empty ID or no match returns 0,
    ''' which is the same as the first tool's index.
    ''' </summary>
    Public Function GetRegIndex(ByVal ID As String) As Integer

        If ID = "" Then Return 0
        If Len(ID) > 2 Then
            For n = 0 To WF_Tools.Count - 1
                If WF_Tools.Item(n).SerialNo = ID Then
                    Return n
                End If
            Next
        Else
            For n = 0 To WF_Tools.Count - 1
                If WF_Tools.Item(n).ParkPosition = CInt(ID) Then
                    Return n
                End If
            Next
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Tags are compared with =, and -1 means no variable has that tag.
    ''' </summary>
    Public Function findVarIndexFor(ByVal groupIndex As Integer, ByVal taskindex As Integer, ByVal name As String) As Integer
        For j As Integer = 0 To EditWorkFlow.TaskGroups.Item(groupIndex).Tasks.Item(taskindex).Variables.Count - 1
            If EditWorkFlow.TaskGroups.Item(groupIndex).Tasks.Item(taskindex).Variables.Item(j).Tag = name Then
                Return j
            End If
        Next j
        Return -1
    End Function

#Region " Works by group, not deck group, for Groups data View.  Move eventually "

    ''' <summary>
    ''' Builds a 16-slot, comma-separated map of deck positions 0 to 15. Each slot holds a rack's
    ''' class ID at its Position, "#" for the extra positions a wide rack covers, or "null". For
    ''' example, a rack at position 2 with MatSpan 3 fills slot 2 with its class ID and slots 3 and
    ''' 4 with "#".
    ''' </summary>
    Public Function CreateRackString(ByVal Racks As List(Of DbRack)) As String

        '' Returns list of racks and thier Rack Class ids used in the group.
        '' Example: "001,000,null,#,null,null..etc." where '#' is supposed to be the end a class extendion.

        If IsNothing(Racks) Then Return String.Empty

        Dim RackGroup(15) As String
        Dim GroupString As String

        For num As Integer = 0 To 15
            RackGroup(num) = "null"
        Next

        For n = 0 To 15
            If DeckDisplay.RackExists(n) Then
                ' Racks are read by list index n but written at their deck Position, so the list
                ' order does not have to match deck order.
                RackGroup(Racks(n).Position) = Racks(n).ClassID
                For k = 1 To Racks(n).RackClass.MatSpan - 1
                    RackGroup(Racks(n).Position + k) = "#"
                Next
            End If
        Next

        GroupString = RackGroup(0)
        For num As Integer = 1 To 15
            GroupString = GroupString & "," & RackGroup(num)
        Next

        Return GroupString
    End Function

    ''' <summary>
    ''' The first and last comma fields are taken as the start and end rack numbers. Deck groups
    ''' whose whole rack range falls inside them are marked Found, and entry 0 is skipped.
    ''' </summary>
    Private Sub SetGroupstatus(ByVal RackGroup As String)

        Dim Racks() As String = Split(RackGroup, ",")
        Dim sRack As Integer = Racks(0)
        Dim eRack As Integer = Racks(UBound(Racks))

        For n = 1 To EditWorkFlow.DeckGroups.Count - 1
            If Not EditWorkFlow.DeckGroups.Item(n) Is Nothing Then
                If EditWorkFlow.DeckGroups.Item(n).StartRack >= sRack And _
                    EditWorkFlow.DeckGroups.Item(n).EndRack <= eRack Then
                    EditWorkFlow.DeckGroups.Item(n).Found = True
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds each deck group's GroupTypesAre list from scratch, then adds one entry for every
    ''' task that uses the group as input, auxiliary or output. Only indexes above 0 are recorded,
    ''' so group 0, unused (-1) and skipped (below -100) references add nothing.
    ''' </summary>
    Public Sub SetGroupTypesAre()
        ''
        ''  Set a reference to the group type where the deck group
        ''  is used.  This should prevent any interference on editing
        ''  the Builder.


        Dim GroupTypeCheck As GroupTypeList

        For Each D As wfDeckGroup In EditWorkFlow.DeckGroups
            If Not IsNothing(D) Then
                If Not IsNothing(D.GroupTypesAre) Then
                    D.GroupTypesAre.Clear()
                    D.GroupTypesAre = Nothing
                End If
                D.GroupTypesAre = New List(Of GroupTypeList)
            End If
        Next

        For Each Group As wfTaskGroup In EditWorkFlow.TaskGroups
            For Each Task As wfTaskBase In Group.Tasks

                ''InputGroup
                If Task.InputGroupIndex > 0 Then
                    ' create a list of groups where this deckgroup is used
                    GroupTypeCheck = New GroupTypeList
                    GroupTypeCheck.groupIndex = Group.GroupNo
                    GroupTypeCheck.taskIndex = Task.TaskNo
                    GroupTypeCheck.GroupType = EnumGroupType.Input
                    GroupTypeCheck.GroupTypeIs = Task.InputIsType

                    EditWorkFlow.DeckGroups.Item(Task.InputGroupIndex).GroupTypesAre.Add(GroupTypeCheck)
                    GroupTypeCheck = Nothing
                End If
                ''Auxillary Group
                If Task.AuxGroupIndex > 0 Then
                    GroupTypeCheck = New GroupTypeList
                    GroupTypeCheck.groupIndex = Group.GroupNo
                    GroupTypeCheck.taskIndex = Task.TaskNo
                    GroupTypeCheck.GroupType = EnumGroupType.Auxillary

                    GroupTypeCheck.GroupTypeIs = Task.AuxIsType
                    EditWorkFlow.DeckGroups.Item(Task.AuxGroupIndex).GroupTypesAre.Add(GroupTypeCheck)
                    GroupTypeCheck = Nothing
                End If
                ''Output Group
                If Task.OutputGroupIndex > 0 Then
                    GroupTypeCheck = New GroupTypeList
                    GroupTypeCheck.groupIndex = Group.GroupNo
                    GroupTypeCheck.taskIndex = Task.TaskNo
                    GroupTypeCheck.GroupType = EnumGroupType.Output

                    GroupTypeCheck.GroupTypeIs = Task.OutputIsType
                    EditWorkFlow.DeckGroups.Item(Task.OutputGroupIndex).GroupTypesAre.Add(GroupTypeCheck)
                    GroupTypeCheck = Nothing
                End If
                GroupTypeCheck = Nothing
            Next
        Next
    End Sub

    Public Function DeckGroupRequired(ByVal DeckGroupType As EnumGroupType, ByVal GroupNo As Integer, ByVal TaskNo As Integer, Optional ByVal forceCheck As Boolean = False) As Boolean

        Dim HasGroup As EnumHasGroup
        Dim task As wfTaskBase = EditWorkFlow.TaskGroups.Item(GroupNo).Tasks.Item(TaskNo)

        Select Case DeckGroupType

            Case EnumGroupType.Input
                ' Indexes from -3 down to -100 always make the group not required unless
                ' forceCheck is set. Indexes above -3 and skipped indexes below -100 are checked
                ' against the task's HasGroup rule.
                If task.InputGroupIndex > -3 Or task.InputGroupIndex < -100 Or forceCheck Then
                    HasGroup = task.HasInputGroup
                Else
                    Return False
                End If
            Case EnumGroupType.Auxillary
                If task.AuxGroupIndex > -3 Or task.AuxGroupIndex < -100 Or forceCheck Then
                    HasGroup = task.HasAuxGroup
                Else
                    Return False
                End If
            Case EnumGroupType.Output
                If task.OutputGroupIndex > -3 Or task.OutputGroupIndex < -100 Or forceCheck Then
                    HasGroup = task.HasOutputGroup
                Else
                    Return False
                End If
        End Select

        Dim Checkit As Boolean = False

        ' IfOutputAlso is treated like never here, so it never makes the group required. Any
        ' HasGroup value not matched below leaves Checkit False.
        If HasGroup = EnumHasGroup.always Then
            Checkit = True
        ElseIf HasGroup = EnumHasGroup.never Or HasGroup = EnumHasGroup.IfOutputAlso Then
            Checkit = False
        ElseIf HasGroup = EnumHasGroup.ParallelTasks AndAlso task.TaskType = EnumTaskType.Parallel Then
            Checkit = True
        ElseIf HasGroup = EnumHasGroup.SequentialTasks AndAlso task.TaskType = EnumTaskType.Sequential Then
            Checkit = True
        ElseIf (HasGroup = EnumHasGroup.FirstTask Or HasGroup = EnumHasGroup.FirstAndLastTask) AndAlso TaskNo = 0 Then
            Checkit = True
        ElseIf (HasGroup = EnumHasGroup.LastTask Or HasGroup = EnumHasGroup.FirstAndLastTask) AndAlso TaskNo = SysGroupData(GroupNo).MaxTasks Then
            Checkit = True
        ElseIf HasGroup = EnumHasGroup.SequentialTaskGroupOnly AndAlso (task.CommonToolStatus = ToolData.EnumCommonToolStatus.CanInput Or TaskNo = 0 Or task.CommonToolStatus = ToolData.EnumCommonToolStatus.InputOrOutput) Then
            Checkit = True
        ElseIf HasGroup = EnumHasGroup.SequentialTaskGroupOnly AndAlso task.CommonToolStatus = ToolData.EnumCommonToolStatus.CanOutput Then
            Checkit = True
        ElseIf HasGroup = EnumHasGroup.LastSequentialTaskGroupOnly AndAlso task.CommonTool AndAlso (task.CommonToolStatus = ToolData.EnumCommonToolStatus.CanInput Or TaskNo = SysGroupData(GroupNo).MaxTasks) Then
            Checkit = True
        ElseIf HasGroup = EnumHasGroup.ParrallelTaskGroupOnly AndAlso task.CommonToolStatus = ToolData.EnumCommonToolStatus.CanOutput Then
            Checkit = True
        End If

        Return Checkit

    End Function


    ''' <summary>
    ''' Deck group indexes carry a skip flag in their sign: -1 means no group, a positive index is
    ''' an active group, and anything below -100 is a skipped group stored as -(index + 100). For
    ''' example, group 5 skipped becomes -105, and -105 restored becomes Abs(-105 + 100) = 5. Values
    ''' that are already in the requested form, and -1, are returned unchanged.
    ''' </summary>
    Public Function AdjustedDeckGroupIndex(ByVal groupIndex As Integer, ByVal taskIndex As Integer, ByVal groupIsType As EnumGroupIs, ByVal skipped As Boolean) As Integer
        Dim deckIndex As Integer = -1
        Select Case groupIsType
            Case EnumGroupIs.Input : deckIndex = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).InputGroupIndex
            Case EnumGroupIs.Auxillary : deckIndex = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).AuxGroupIndex
            Case EnumGroupIs.Output : deckIndex = EditWorkFlow.TaskGroups(groupIndex).Tasks(taskIndex).OutputGroupIndex
        End Select

        If deckIndex <> -1 Then
            If skipped Then
                If deckIndex > 0 Then
                    ' Encodes a skip, so 5 becomes -105. Every check elsewhere for "< -100"
                    ' depends on this offset.
                    Return (-1 * (deckIndex + 100))
                ElseIf deckIndex < -100 Then
                    Return deckIndex
                Else
                    Return deckIndex
                End If
            ElseIf Not skipped Then
                If deckIndex > 0 Then
                    Return deckIndex
                ElseIf deckIndex < -100 Then
                    ' Decodes a skip, so -105 becomes 5.
                    Return System.Math.Abs(deckIndex + 100)
                Else
                    Return deckIndex
                End If
            End If
        End If
        Return deckIndex

    End Function


    ''' <summary>
    ''' Fills each DeckObject in the group with its rack, position and deck coordinates, walking
    ''' from StartPos on StartRack to EndPos on EndRack. Positions restart at 0 in each following
    ''' rack, as GetNextRackIndex gives it. DeckObjects must already hold an entry for every
    ''' position, which MaxObjects ensures.
    ''' </summary>
    Public Sub SetDeckObjInfo(ByRef deckGroup As wfDeckGroup, Optional ByVal racks As List(Of DbRack) = Nothing)
        Dim cnt As Integer = -1
        Dim rNum As Integer = 0
        Dim pNum As Integer = deckGroup.StartPos - 1

        Dim rx As Single = 0
        Dim ry As Single = 0
        Dim x As Single = 0
        Dim y As Single = 0
        Dim rOffx As Double = 0
        Dim rOffy As Double = 0

        If IsNothing(racks) Then
            racks = DeckData.gWFRacks
        End If

        Try
            rNum = deckGroup.StartRack
            rx = SystemSettings.RackDatum_X(racks(rNum).Position)
            ry = SystemSettings.RackDatum_Y(racks(rNum).Position)
            rOffx = racks(rNum).RackClass.OffsetX
            rOffy = racks(rNum).RackClass.OffsetY

            Do
                pNum += 1
                ' MaxObjects is the highest valid position in a rack, so moving past it continues
                ' on the next rack. A return of -1 means there are no more racks and ends the walk
                ' early.
                If pNum > racks(rNum).MaxObjects Then
                    rNum = DeckDisplay.GetNextRackIndex(rNum)
                    If rNum = -1 Then Exit Do
                    pNum = 0
                    rx = SystemSettings.RackDatum_X(racks(rNum).Position)
                    ry = SystemSettings.RackDatum_Y(racks(rNum).Position)
                    rOffx = racks(rNum).RackClass.OffsetX
                    rOffy = racks(rNum).RackClass.OffsetY
                End If
                cnt += 1

                ' Deck coordinates are the sum of the rack datum for its deck position, the rack
                ' class offset and the object's own offset within the rack.
                x = rx + rOffx + racks(rNum).Objects(pNum).X
                y = ry + rOffy + racks(rNum).Objects(pNum).Y

                With deckGroup.DeckObjects(cnt)
                    .ObjIndex = cnt
                    .RackIndex = rNum
                    .ObjPos = pNum
                    .Obj_X = x
                    .Obj_Y = y
                End With
            Loop Until rNum >= deckGroup.EndRack And pNum >= deckGroup.EndPos
        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the zero-based index of the group's last object, that is, the count minus 1. For
    ''' example, StartPos 3 to EndPos 5 on one rack gives 2. Although it is a property getter, it
    ''' also resizes DeckObjects: missing or Nothing entries up to that index get a new wfObj, and
    ''' entries past it are set to Nothing. Returns -1 on any error.
    ''' </summary>
    Public ReadOnly Property MaxObjects(ByVal deckGroup As wfDeckGroup, Optional ByVal rack As List(Of DbRack) = Nothing) As Integer
        Get
            '' GetNextIndex, left 'EndObj' outside of this loop, just set num equal to it.
            '' Now this @function works correctly.
            Try
                If IsNothing(rack) Then rack = DeckData.gWFRacks

                Dim rNum As Integer = deckGroup.StartRack
                Dim pNum As Integer
                Dim num As Integer = -1
                pNum = deckGroup.StartPos - 1
                Do
                    pNum += 1
                    If pNum > rack(rNum).MaxObjects Then
                        rNum = DeckDisplay.GetNextRackIndex(rNum)
                        If rNum = -1 Then Exit Do
                        pNum = 0
                    End If
                    num += 1
                Loop Until rNum = deckGroup.EndRack And pNum = deckGroup.EndPos


                For i = 0 To num
                    If i > deckGroup.DeckObjects.Count - 1 Then
                        deckGroup.DeckObjects.Insert(i, New wfObj)
                    ElseIf IsNothing(deckGroup.DeckObjects(i)) Then
                        deckGroup.DeckObjects(i) = New wfObj
                    End If
                Next
                Try
                    For i = num + 1 To deckGroup.DeckObjects.Count - 1
                        If Not IsNothing(deckGroup.DeckObjects(i)) Then deckGroup.DeckObjects(i) = Nothing
                    Next
                Catch
                    ' probably ok.
                End Try
                Return num

            Catch ex As Exception
            End Try
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Same walk as MaxObjects, but returns the number of objects (StartPos 3 to EndPos 5 gives 3)
    ''' and leaves DeckObjects untouched. Returns -1 on any error.
    ''' </summary>
    Public ReadOnly Property ObjectCount(ByVal deckGroup As wfDeckGroup, Optional ByVal rack As List(Of DbRack) = Nothing) As Integer
        Get
            '' GetNextIndex, left 'EndObj' outside of this loop, just set num equal to it.
            '' Now this @function works correctly.
            Try
                If IsNothing(rack) Then rack = DeckData.gWFRacks

                Dim rNum As Integer = deckGroup.StartRack
                Dim pNum As Integer
                Dim num = 0
                pNum = deckGroup.StartPos - 1
                Do
                    pNum += 1
                    If pNum > rack(rNum).MaxObjects Then
                        rNum = DeckDisplay.GetNextRackIndex(rNum)
                        If rNum = -1 Then Exit Do
                        pNum = 0
                    End If
                    num += 1
                Loop Until rNum = deckGroup.EndRack And pNum = deckGroup.EndPos
                Return num
            Catch
            End Try
            Return -1
        End Get
    End Property

#End Region

#Region " View Data Features " 

    ''' <summary>
    ''' Scanned means a tool has a park position other than -1, and Workflow means its IsUsed flag
    ''' is set.
    ''' </summary>
    Public Function ToolsExist(ByVal toolType As Tool_List) As Boolean
        Select Case toolType
            Case daltaRa.Tool_List.Registered
                If Not IsNothing(WF_Tools) AndAlso WF_Tools.Count > 0 Then
                    Return True
                End If
            Case daltaRa.Tool_List.Scanned
                If Not IsNothing(WF_Tools) AndAlso WF_Tools.Count > 0 Then
                    For i As Integer = 0 To WF_Tools.Count - 1
                        If WF_Tools.Item(i).ParkPosition <> -1 Then
                            Return True
                        End If
                    Next
                End If
            Case daltaRa.Tool_List.Workflow
                If Not IsNothing(WF_Tools) AndAlso WF_Tools.Count > 0 Then
                    For i As Integer = 0 To WF_Tools.Count - 1
                        If WF_Tools.Item(i).IsUsed Then
                            Return True
                        End If
                    Next
                End If
        End Select
        Return False
    End Function

    Public Function ToolsExistfromDB(ByVal toolType As Tool_List) As Boolean
        Dim toolList As List(Of DbTool) = CreateToolList(toolType)
        Dim rvalue As Boolean = Not IsNothing(toolList) AndAlso toolList.Count > 0
        If Not IsNothing(toolList) Then toolList.Clear()
        Return rvalue
    End Function

    Public Function CreateRackClassListFromDb() As List(Of DbRackClass)
        Dim repository As DbRackClassRepository = Data.SysData.uofw.RackClasses
        Dim racks As List(Of DbRackClass) = Nothing
        racks = repository.SelectAll.ToList()
        Return racks
    End Function

    Public Function CreateToolClassListFromDb() As List(Of DbToolClass)
        Dim repository As DbToolClassRepository = Data.SysData.uofw.ToolClasses
        Dim classes As List(Of DbToolClass) = Nothing
        classes = repository.SelectAll.ToList()
        Return classes
    End Function

    ''' <summary>
    ''' Registered selects registered tools and Scanned selects installed tools. Any other type, or
    ''' a failure, returns Nothing, and failures are logged.
    ''' </summary>
    Public Function CreateToolList(ByVal tooltype As Tool_List) As List(Of DbTool)
        Dim tools As List(Of DbTool) = Nothing
        Try
            Select Case tooltype
                Case Tool_List.Registered
                    tools = SysData.UofW.Tools.SelectRegisteredTools.ToList()
                Case Tool_List.Scanned
                    tools = SysData.UofW.Tools.SelectInstalledTools.ToList()

            End Select
            Return tools
        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try
        Return tools
    End Function

    ''' <summary>
    ''' Expects racks to have entries at indexes 0 to 15. Unlike ReSetDeckGroupUsed, every existing
    ''' deck group marks its racks here, whether or not a task uses it. Racks above 15 and Nothing
    ''' entries are skipped.
    ''' </summary>
    Public Sub SetRacksUsed(ByVal wf As wfWorkflow, ByVal racks As List(Of DbRack))
        For i As Integer = 0 To 15
            If Not IsNothing(racks(i)) Then racks(i).IsUsedByWorkflow = False
        Next

        For i As Integer = 0 To wf.DeckGroups.Count - 1
            If Not IsNothing(wf.DeckGroups(i)) Then
                For key As Integer = wf.DeckGroups(i).StartRack To wf.DeckGroups(i).EndRack
                    If key > 15 Then Continue For
                    If IsNothing(racks(key)) Then
                        Continue For
                    End If
                    racks(key).IsUsedByWorkflow = True
                Next
            End If
        Next
    End Sub


    ''' <summary>
    ''' For each task group that has any task set to Designate or Inherit, clears completeNext on
    ''' those tasks and then spreads the designated tool through the group.
    ''' </summary>
    Public Sub SetToolInheritanceInfo(ByVal wf As wfWorkflow)
        Dim foundTaskWithTool As Boolean = False
        For i As Integer = 0 To wf.TaskGroups.Count - 1
            '' Get the ones with the Inherit flag set
            '' start with those.  If they exist proceed then.

            For k As Integer = 0 To wf.TaskGroups(i).Tasks.Count - 1
                If wf.TaskGroups(i).Tasks(k).InheritTool = ToolData.EnumInheritToolData.Designate Or
                    wf.TaskGroups(i).Tasks(k).InheritTool = ToolData.EnumInheritToolData.Inherit Then
                    '' task will inherit from this common tool back 4eva
                    wf.TaskGroups(i).Tasks(k).InheritedToolInfo.completeNext = False
                    foundTaskWithTool = True  ''could refine it to true only if the safter it goes back to something.
                End If
            Next
            If foundTaskWithTool Then
                SetTaskInheritedTool(i, wf)
                foundTaskWithTool = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' A non-common-tool task set to Designate supplies the tool. It is copied back to the unbroken
    ''' run of Inherit tasks just before it, and forward to every later Inherit task until another
    ''' Designate takes over. Inherit tasks before any Designate first get an empty serial and index
    ''' -1, and are overwritten only if a Designate follows right after their run.
    ''' </summary>
    Public Sub SetTaskInheritedTool(ByVal groupIndex As Integer, ByVal wf As wfWorkflow)
        Dim serialNo As String = String.Empty
        Dim toolName As String = String.Empty
        Dim indexG As Integer = -1
        Dim indexT As Integer = -1

        For k As Integer = 0 To wf.TaskGroups(groupIndex).Tasks.Count - 1
            ' find the tasks with the common tool flag and get the serial no.
            If Not wf.TaskGroups(groupIndex).Tasks.Item(k).CommonTool Then
                If wf.TaskGroups(groupIndex).Tasks.Item(k).InheritTool = ToolData.EnumInheritToolData.Designate Then
                    serialNo = wf.TaskGroups(groupIndex).Tasks.Item(k).toolSerialNo
                    toolName = wf.TaskGroups(groupIndex).Tasks.Item(k).toolName
                    indexG = groupIndex
                    indexT = k

                    '' This goes back assigning tool to all task that was Inherit to this Common tool task.
                    For d As Integer = k - 1 To 0 Step -1
                        Dim task As wfTaskBase = wf.TaskGroups(groupIndex).Tasks.Item(d)
                        If task.InheritTool = ToolData.EnumInheritToolData.Inherit Then
                            ' task fits
                            task.toolSerialNo = serialNo
                            task.toolName = toolName
                            task.InheritedToolInfo.inheritTool_GroupIndex = indexG
                            task.InheritedToolInfo.inheritTool_TaskIndex = indexT
                        Else
                            Exit For
                        End If
                    Next
                End If
            End If
            '' now set the designate task and all tasks going forward.
            If wf.TaskGroups(groupIndex).Tasks.Item(k).InheritTool = ToolData.EnumInheritToolData.Inherit Then
                '' stops at the task with the inherit flag set
                '' sets it and any after it.
                wf.TaskGroups(groupIndex).Tasks.Item(k).toolSerialNo = serialNo
                wf.TaskGroups(groupIndex).Tasks.Item(k).toolName = toolName
                wf.TaskGroups(groupIndex).Tasks.Item(k).InheritedToolInfo.inheritTool_GroupIndex = indexG
                wf.TaskGroups(groupIndex).Tasks.Item(k).InheritedToolInfo.inheritTool_TaskIndex = indexT
            End If

        Next
    End Sub

#End Region

End Module
