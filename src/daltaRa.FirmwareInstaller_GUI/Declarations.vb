Imports System.Drawing

Public Module Declarations

    ''' <summary>
    ''' If these share a unit, a state change allows 20 polls at K_RESPONSE_POLL_TIME, and
    ''' completion allows 1200.
    ''' </summary>
    Public Const K_WAIT_FOR_STATE_CHANGE_TIMEOUT As Integer = 1000
    Public Const K_WAIT_FOR_COMPLETION_TIMEOUT As Integer = 60000
    Public Const K_RESPONSE_POLL_TIME As Integer = 50

#Region "Update Classes"

    ''' <summary>
    ''' ListofUpdateClasses returns these member names in declaration order, so renaming or
    ''' reordering a member changes those strings.
    ''' </summary>
    Enum UpdateClasses
        RackClasses
        AccessoryClasses
        ToolClasses
        SubToolClasses
        Tasks
        Software
        Firmware
        Workflows
    End Enum

#End Region

#Region "Log Status"
    Public Log_Enabled As Boolean = True
#End Region


#Region "Run Mode"
    Public run_Mode As RunMode = RunMode.Download
    Enum RunMode
        Download
        Install
        LoadFirmware
    End Enum

#End Region

#Region "Update Data"
    Public Update_Data As New List(Of List(Of UpdateData))

    ''' <summary>
    ''' One dictionary per file category. They do not map one-to-one to UpdateClasses: help and
    ''' instructions have no matching member.
    ''' </summary>
    Public Files_Data_racks As New Dictionary(Of String, Boolean)
    Public Files_Data_accessories As New Dictionary(Of String, Boolean)
    Public Files_Data_tools As New Dictionary(Of String, Boolean)
    Public Files_Data_subtools As New Dictionary(Of String, Boolean)
    Public Files_Data_tasks As New Dictionary(Of String, Boolean)
    Public Files_Data_software As New Dictionary(Of String, Boolean)
    Public Files_Data_firmware As New Dictionary(Of String, Boolean)
    Public Files_Data_help As New Dictionary(Of String, Boolean)
    Public Files_Data_instructions As New Dictionary(Of String, Boolean)
    Public Files_Data_workflow As New Dictionary(Of String, Boolean)

#End Region

    ''' <summary>
    ''' The first member has the value 0, so a variable that was never assigned reads as None rather
    ''' than isFalse.
    ''' </summary>
    Enum BootloaderFound
        None
        isFalse
        isTrue
        isFault
    End Enum


#Region "Data Base"
    Enum MeasureType
        Absolute
        Percentage
    End Enum

    Enum EntryReplyType
        ToText
        ToAuxText
        ToDialog
    End Enum

    Enum EnumDataType
        None
        Numeric_Integer
        Numeric_Integer_Neg
        Numeric_Single
        Numeric_Single_Neg
        _String
        Descritption
        List
        _Boolean
        ValidDate
        Minutes
        Header
        Logic
        Notes
        ShortNotes
        Test
    End Enum

    Enum KB_Enter
        None
        AlphaEntry
        Search
        Save
        PWord
        ValidDate
        Confirm
        WF_Description
        DG_Description
        Notes
    End Enum


    ''' <summary>
    ''' On any failure while enumerating, the list returned is empty instead of the exception being
    ''' raised.
    ''' </summary>
    Function ListofUpdateClasses() As List(Of String)
        Dim returnlist As New List(Of String)
        Try
            For Each UpdateItem As UpdateClasses In [Enum].GetValues(GetType(UpdateClasses))
                returnlist.Add(UpdateItem.ToString)
            Next
        Catch ex As Exception
            'empty list returned
        End Try
        Return returnlist
    End Function

#End Region

#Region "PictureBox Buttons Bar"

    Enum ButtonDirection
        None
        Up
        Down
        Left
        Right
        Center
    End Enum

    Enum StripButPos
        Horizontal_Left
        Horizontal_Mid
        Horizontal_Right

        Vertical_Top
        Vertical_Mid
        Vertical_Bottom

        SingleHorizontalBut
        SingleVerticalBut

    End Enum

    Enum eEntryMode
        FromTop
        FromBottom
        FromLeft
        FromRight
        Manual
    End Enum

#End Region

#Region "Reports Page Size"

    Public Enum LEDColors
        None
        Blue
        White
        Pink
        Green
        Orange
        Red
        Same
    End Enum

    ''' <summary>
    ''' Colors with Transparency applied.
    ''' </summary>
    ''' <remarks>
    ''' These can be used for the solids used in controls and background areas
    ''' so that images can be more easily seen underneath
    ''' </remarks>
    Public rackColorTransparent As Color = Color.FromArgb(255, 255, 230)

    ''' <summary>
    ''' These start at 0, so any division by them before they are set gives infinity.
    ''' </summary>
    Public DotsPer_CM_X As Single = 0
    Public DotsPer_CM_Y As Single = 0

    ''' <summary>
    ''' This is evaluated once, when the module is first used, and does not follow later changes.
    ''' </summary>
    Public ArrowSize As Integer = SysTools.sn(20)
#End Region

    Public PageMenu As String = ""
    Public LoadPath As String = String.Empty


    Public ManufactruringVersion As Boolean = True
End Module
