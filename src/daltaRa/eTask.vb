''' <summary>
''' The permissions the deck drawings give their tube buttons (AuthTask): changing a deck group,
''' and viewing a run's tubes, which every user may.
''' </summary>
Public Enum eTask
    ModifyGroup = EnumPermission.Edit_WFGroup
    ViewModRun = EnumPermission.General
End Enum
