Imports System.Reflection

Imports daltaRa.Common

Imports daltaRa.Sampler

Imports daltaRa.Tasks.Common
Imports daltaRa.Workflow
Imports daltaRa.Database

Public Module Declarations

    <System.ComponentModel.Browsable(False)>
    Public Property CheckForIllegalCrossThreadCalls As Boolean = False
    Public DotsPer_CM_X As Single = 0
    Public DotsPer_CM_Y As Single = 0
    Public Log_Enabled As Boolean = True

    ''' <summary>
    ''' Stays Nothing until assigned, so readers must check it before indexing.
    ''' </summary>
    Public gDeckAcc As DbRack() = Nothing
    Public gAvailAcc As DbRack() = Nothing
    Public gAccessorClasses As New List(Of DbRackClass)
    Public gRackClasses As New List(Of DbRackClass)
    Public DeckGroupCopy As wfDeckGroup
    ''' <summary>
    ''' One-element array (index 0); it must be ReDim'd to hold more groups.
    ''' </summary>
    Public Run_DeckGroups(0) As wfDeckGroup
    Public PageMenu As String = ""
    Public gToolStationsSize As Integer = 12
    Public gResourceStationsSize As Integer = 6
    Public ActiveWorkFlow As wfWorkflow = Nothing
    Public EditWorkFlow As wfWorkflow = Nothing
    ''' <summary>
    ''' VB sizes arrays by upper bound, so this holds 13 entries (0 to 12), fixed at module start;
    ''' changing gToolStationsSize later does not resize it.
    ''' </summary>
    Public ToolDeckData(gToolStationsSize) As DeckPos_Data
    ''' <summary>
    ''' Upper bound 2 gives three entries.
    ''' </summary>
    Public AuxDeckData(2) As DeckPos_Data
    Public WF_Tools As New List(Of DbTool)
    Public RegSubToolClasses As DbSubToolClass()
    Public selectedGroupType As EnumGroupType
    Public selectedTaskBaseName As String = ""
    Public selectedGroupIsType As EnumGroupIs
    Public compatibleObjectType As String = String.Empty
    Public compatibleAccessories As String = String.Empty
    Public compatibleRackFunc As String
    Public selectedGroupID As String
    Public groupSpan As Integer

    Public GraphicFrontViewObj(0) As RC_Simple_Button

    ''' <summary>
    ''' Evaluated once when the module is first used; it is not recomputed afterwards.
    ''' </summary>
    Public ArrowSize As Integer = sn(20)
    ''for active workflow
    Public gActiveWorkFlowName As String
    Public ActiveTaskdata As New wfTaskBase
    ''' <summary>
    ''' -1 marks "nothing active" for each of these indexes.
    ''' </summary>
    Public ActiveToolIndex As Integer = -1
    Public ActiveSubToolIndex As Integer = -1
    Public ActiveRackIndex As Integer = -1
    Public ActiveInGroupIndex As Integer = -1
    Public ActiveOutGroupIndex As Integer = -1
    Public ActiveAuxGroupIndex As Integer = -1
    Public ActiveGroupColor As Color
    ''' <summary>
    ''' Resets the active indexes to -1 and empties SysGroupData. ActiveSubToolIndex is left as it
    ''' is.
    ''' </summary>
    Public Sub InitializeGlobalData()
        ActiveToolIndex = -1
        ActiveRackIndex = -1
        ActiveInGroupIndex = -1
        ActiveOutGroupIndex = -1
        ActiveAuxGroupIndex = -1
        SysGroupData.Clear()
    End Sub

    Public SelectedGroup As Integer = -1
    Public SelectedGroupIsPort As Boolean = False
    Public PrevSelectedGroup As Integer = -1
    ''for dbRack
    Public rack As DbRack
    Public rackClass As DbRackClass

    Public ObjNumbering As Obj_Numbering
    Public PrevObjNumbering As Obj_Numbering
    ''for valid flow

    Public ValidGroup As Integer
    Public ValidTask As Integer
    Public ValidTaskName As String
    Public ValidToolIndex As Integer = -1
    Public ValidRackIndex As Integer = -1
    Public ValidInGroupIndex As Integer = -1
    Public ValidOutGroupIndex As Integer = -1
    Public ValidAuxGroupIndex As Integer = -1
    Enum eEntryMode
        FromTop
        FromBottom
        FromLeft
        FromRight
        Manual
    End Enum
    Enum eTaskData
        TaskIndex
        TotalTasks
        TaskType
    End Enum
    Enum eDispMode
        None
        Move
        Asp
        Disp
        HideAll
        ShowAll
    End Enum

    Enum eTaskExit
        None
        Ok
        Err
        Cont

    End Enum


    Public Class Group_Data


        Public GroupIndex As Integer
        Public MaxTasks As Integer
        Public UndoList As List(Of TaskUndo)
        ''' <summary>
        ''' -1 gives Variable, 0 gives Repeat, and any positive count gives Fixed; values below -1
        ''' return Nothing, which is the enum's zero value rather than an error.
        ''' </summary>
        Public ReadOnly Property TaskGroupType As EnumTaskType
            Get
                If MaxTasks = -1 Then
                    Return EnumTaskType.Variable
                ElseIf MaxTasks = 0 Then
                    Return EnumTaskType.Repeat
                ElseIf MaxTasks > 0 Then
                    Return EnumTaskType.Fixed
                Else
                    Return Nothing
                End If
            End Get

        End Property
        ''' <summary>
        ''' Copies from the argument into this instance. UndoList is shared by reference, so undo
        ''' entries added to either group appear in both.
        ''' </summary>
        Public Sub Clone(ByVal GroupData As Group_Data)
            GroupIndex = GroupData.GroupIndex
            MaxTasks = GroupData.MaxTasks
            UndoList = GroupData.UndoList

        End Sub
        Public Overrides Function ToString() As String

            ' For example "GroupIndex=2 MaxTasks=0 TaskType=Repeat".
            Return String.Format("GroupIndex={0} MaxTasks={1} TaskType={2}", GroupIndex, MaxTasks, TaskGroupType)
        End Function
    End Class
    Public SysGroupData As New List(Of Group_Data)
    Public Class Button_Collection
        Public text As String
        Public Auxtext As String
    End Class

    Public HelpInfo_Active As Boolean = False
    Public ActiveHelpBut_New As but_IndentedRound
   
    Public ActiveHelpBut_Old As Help_Button
    Private m_help_ButMode As Boolean = False
    Public Property Help_ButMode As Boolean
        Get
            Return m_help_ButMode
        End Get
        Set(value As Boolean)
            m_help_ButMode = value
            ' Only switching help mode off clears and repaints the help button's edge highlight;
            ' setting True leaves the button as it is.
            If Help_ButMode = False Then
                BaseForm.but_help_new.HL_EdgeState = False
                BaseForm.but_help_new.Refresh()
            End If
        End Set
    End Property
    Public UserLocked As Boolean = False
    Public gUserLoginAttempts As Integer = 0
    ''' <summary>
    ''' Dim fields in a Structure are Public.
    ''' </summary>
    Public Structure ObjectData
        Dim ObjPos As String
        Dim ObjNo As String
        Dim objTag As String
        Dim GroupIndex As Integer
    End Structure
    Public RunDisplay_Style As RunDisp_Style
    Public VolumeUnit As EnumVolUnit = EnumVolUnit.mL
    Public Enum DescriptionType
        TaskGroup
        Workflow
        Process
    End Enum
    Public Class Capacity
        Public availableObjects As Integer
        Public tubeVolumes As List(Of Double)
    End Class

    Public Structure But_Data
        Public NoOfButtons As Integer
        Public ButText As String
        Public TextArea_X As Integer
        Public TextArea_Y As Integer
        Public Width As Integer
        Public Height As Integer
        Public Font As String
        Public GroupIndex As Integer
        Public TaskIndex As Integer
        Public VarType As VarsType
        Public VarIndex As Integer
        Public ReplaceVar As String
        Public VariableName As String
    End Structure

    Public Structure Combined_Task
        Public StartTask As Integer
        Public EndTask As Integer
    End Structure

    ''' <summary>
    ''' DeckPos_Data is a value type, so update array entries through the index; changing a local
    ''' copy leaves the array unchanged.
    ''' </summary>
    Public Structure DeckPos_Data
        Public ID As String
        Public PositionX As Single
        Public PositionY As Single
        Public PositionZ As Single
        Public ZSafe As Single
    End Structure

    Public Structure Deck_Data
        Public GroupIndex As Integer
        Public TaskIndex As Integer
        Public GroupType As EnumGroupType
        Public GroupObjType As String
        Public GroupIsType As EnumGroupIs
        Public GroupID As String
    End Structure

    Public Structure MultiRack_Group
        Public StartRack As Integer
        Public StartPos As Integer
        Public EndRack As Integer
        Public EndPos As Integer
        Public GroupPos As enumGroupPos
    End Structure

    Public Structure RackInfo
        Public name As String
        Public index As Integer
        Public Pos As Integer
        Public matSpan As Integer
    End Structure

    ''' <summary>
    ''' UndoPos and UndoType describe where and how to reapply UndoTaskData; all four fields are
    ''' copied together on assignment because this is a value type.
    ''' </summary>
    Public Structure TaskUndo
        Public UndoType As String
        Public UndoPos As Integer
        Public Undotask As String
        Public UndoTaskData As wfTaskBase
    End Structure

    Public Delegate Sub wfGraphicEventDelegate(args As wfGraphicEventArgs)
    Public Delegate Sub wfMessageEventDelegate(args As wfMessageEventArgs)
    Public Delegate Sub wfRunStateDelegate()

#Region "Enums"
    Public Enum Tool_List
        Workflow
        Scanned
        ScannededList
        Registered

    End Enum

    Public Enum EntryReplyType
        ToText
        ToAuxText
        ToDialog
    End Enum

    Public Enum ButtonDirection
        None
        Up
        Down
        Left
        Right
        Center
    End Enum


    Public Enum SelectType
        Selected
        UnSelected
        ReSelect
        Restore
        UnSelect
    End Enum



    Public Enum VarsType
        None
        GroupIndex
        TaskIndex
        TaskType
        TaskName
        ToolSNoRef
        SameToolFlag
        ToolSno
        NewToolRef
        ToolRef
        ToolIndex
        VarsList
        TaskData
        InputGroupIndex
        InputGroupname
        OutputGroupIndex
        OutputGroupName
        AuxGroupIndex
        AuxGroupName
        VarsByIndex
        VarsVariables
        ToolName
    End Enum

    Public Enum VariableSortType
        Groups
        Priority
        Name
        None
    End Enum
    Public Enum Obj_Numbering
        ObjPos
        ObjNo
        ObjSelect
        None
        UseDefault
    End Enum

    Public Enum ColorPosition
        TopLeft
        TopRight
        BottomRight
        BottomLeft
        left
        right
        top
        bottom
        none
        all
    End Enum
    Public Enum RegType
        Test
        Racks
        Tools
        ToolsAndRacks
        Accessories
        None
    End Enum
    Public Enum VarData
        Tag
        Priority
        Note
        Type
        Range
        Units
    End Enum

    Public Enum ErrDescType
        ''' <summary>
        ''' Explicit 0 keeps Normal as the default value of an unset field.
        ''' </summary>
        Normal = 0
        VarsErr

    End Enum

    Public Enum ValType
        Numeric = 0
        Alpha
        List
    End Enum
    Public Enum Op_Mode
        None
        WorkFlow
    End Enum

    Public opMode As Op_Mode

    Public Const K_MaxRacks As Integer = 15
    ''' <summary>
    ''' FromArgb with three arguments sets alpha to 255, so this colour is fully opaque.
    ''' </summary>
    Public rackColorTransparent As Color = Color.FromArgb(255, 255, 230)

    Public Enum My_Mode
        WFEdit
        WFRun
    End Enum

    Public Enum MeasureType
        Absolute
        Percentage

    End Enum

    Public Enum EnumVolUnit
        mL
        uL
    End Enum

    Public Enum Data_Display
        None
        Workflow
        Scanned
        Registered
        Unregister
        Confirm
    End Enum

    Public Enum EditType
        Add
        Insert
        Edit
    End Enum

    Public Enum KB_Enter
        None
        AlphaEntry
        Search
        Filter
        Save
        PWord
        ValidDate
        Confirm
        WF_Description
        DG_Description
        Notes
        Prompt
    End Enum

    Public Enum ListDisplay
        EditFile
        SaveFile
        OverWriteFile
        RunFile
        RunFromEditor
        RunFromEditor_Unsaved
        Export
    End Enum

    Public Enum ListType
        SelectTask
        EditTask
        EditTools
    End Enum

    Public Enum Mng_Tools
        Add
        Delete
        Refresh
        Confirm
    End Enum

    Public Enum RunDisp_Style
        Vertical
        Horizontal
        DeckOnly
    End Enum

    Public Enum StripButPos
        Horizontal_Left
        Horizontal_Mid
        Horizontal_Right
        Vertical_Top
        Vertical_Mid
        Vertical_Bottom
        SingleHorizontalBut
        SingleVerticalBut
    End Enum

    Public Enum TaskDataDir
        TaskDataIn
        TaskDataOut
    End Enum

    Public Enum TaskInfo
        Selector
        Task
        InGroup
        Aux
        OutGroup
    End Enum

    Public Enum enumControls
        ABORT
        CLEAR_FAULT
        COMMS
        INITIALISE
        MANUAL_MODE
        SCAN_TOOLS
        SCAN_RACKS
        EMPTY_TOOL
        BACK_TO_WORKFLOW
        PARK_TOOL
        UNLOCK_SYSTEM
        HOME_PLUNGER
    End Enum

    ''' <summary>
    ''' ABORT and CLEAR_FAULT have different numeric values here than in enumControls and
    ''' enumControls_2, so convert between these enums by name, not by casting.
    ''' </summary>
    Public Enum enumControls_1
        BACK_TO_CONTROLS
        ABORT
        CLEAR_FAULT
    End Enum

    Public Enum enumControls_2
        ABORT
        CLEAR_FAULT
        COMMS
        INITIALISE
        _STEP_
        START
        START_FROM
        PAUSE
        LOAD
        SAVE
    End Enum

    Public Enum enumGroupPos
        atStartAndEndRack
        atStartRack
        atEndRack
        atMiddleRack
    End Enum

    Public Enum enumHelpType
        Normal
        Page
        TaskList
        Vars
        Task
    End Enum
#End Region

End Module
