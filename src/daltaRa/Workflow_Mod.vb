Friend Module Workflow_Mod
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'''''''''''''''''''MODULE STATEMENTS'''''''''''''''''''''''''''''''''
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Structure WorkflowRunDataStruct
        ''' <summary>
        ''' Every field starts at zero or False, so DeckInitialised reads False until something sets
        ''' it.
        ''' </summary>
        Dim CouplingHeight As Integer, DeckInitialised As Boolean, Deck_Top As Integer, Deck_XZero As Integer,
        ShowCaptionBar As Boolean, TopView_XZero As Integer, TopView_YZero As Integer, ZeroPosition_Z As Integer,
        axisHeight As Integer, footHeight As Integer, footWidth As Integer, pDrive_PosP As Single, pDrive_PosX As Single,
        pDrive_PosY As Single, pDrive_PosZ As Single, toolHeight As Integer, toolWidth As Integer, toolZero As Integer
    End Structure

    ''' <summary>
    ''' This is a value type, so edits made to a local copy of gRun never reach this shared record.
    ''' </summary>
    Public gRun As WorkflowRunDataStruct
End Module
