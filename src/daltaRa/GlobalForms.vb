Imports System.ComponentModel
Imports daltaRa.BaseForms
Imports daltaRa.Common
Imports daltaRa.Commands
Imports daltaRa.Configuration

''' <summary>
''' Shared references to open screens. Each field is Nothing until assigned, so check before use.
''' </summary>
Module GlobalForms

    Public we As Editor_Workflow
    Public ge As Editor_Groups
    Public te As Editor_Tubes
    Public esg As Editor_SampleGroups
    Public wfr As Viewer_WorkflowReports
    ''' <summary>
    ''' wf_Run and wr have the same type but are separate fields, so they can hold different
    ''' instances.
    ''' </summary>
    Public wf_Run As Workflow_Run_2
    Public wrb As BaseDeckForm
    Public nt As Note
    Public wr As Workflow_Run_2
    Public cd As Deck_Calibrate
    Public desc As Description
    Public dv As Deck_Racks
    Public err As ErrorDesc
    Public dt As Deck_Tools
    Public da As Deck_Accessories
    Public fs As Selector_Workflow
    Public dscan As Deck_Scan
    Public dc As Deck_Confirm
    Public cmd_Tools As ScanToolsCommands
    Public cmd_Racks As ScanRacksCommands
    Public cm As FrmDialog
    Public bf As BaseForm
    Public ed As Editor_Settings
    Public mss As Menu_Settings_Sub
    Public qualificationCheck As Editor_QualificationCheck
    Public screen_lock As ScreenLock
    Public guiLock As GUILock

End Module
