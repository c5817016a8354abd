''' <summary>
''' Registration of tools and the tool data panel (Deck_Register), and whether a task's tool can
''' be locked to it. It belongs to the resources' work; until that is written each says so when
''' called.
''' </summary>
Public Module ToolEditor

    Public Function RegisterTool(ByVal serialNo As String, ByVal toolName As String, ByVal classID As String, ByVal position As Integer) As Boolean
        Throw New NotImplementedException("ToolEditor.RegisterTool")
    End Function

    Public Sub RegisterGenericTool(ByVal classID As String, ByVal position As String)
        Throw New NotImplementedException("ToolEditor.RegisterGenericTool")
    End Sub

    Public Sub DrawEditor(ByVal owner As Form, ByVal tool As Object)
        Throw New NotImplementedException("ToolEditor.DrawEditor")
    End Sub

    Public Sub DrawToolDataPanel(ByVal owner As Form, ByVal show As Boolean)
        Throw New NotImplementedException("ToolEditor.DrawToolDataPanel")
    End Sub

    Public Function CheckToolCanLock(ByVal tool As Object, ByVal workflowID As String, ByVal groupIndex As Integer, ByVal taskIndex As Integer) As Boolean
        Throw New NotImplementedException("ToolEditor.CheckToolCanLock")
    End Function

    Public Sub DisplayToolInfoPanel(ByVal owner As Form)
        Throw New NotImplementedException("ToolEditor.DisplayToolInfoPanel")
    End Sub

    Public Sub DisplayToolInfo(ByVal owner As Form, ByVal editable As Boolean)
        Throw New NotImplementedException("ToolEditor.DisplayToolInfo")
    End Sub

    Public Sub DisplayToolPicture(ByVal tool As Object, ByVal owner As Form)
        Throw New NotImplementedException("ToolEditor.DisplayToolPicture")
    End Sub

End Module
