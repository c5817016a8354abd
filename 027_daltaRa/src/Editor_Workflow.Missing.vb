Imports daltaRa.Tasks.Common

''' <summary>
''' Members of the workflow editor that its other files call and none of them holds: the drawing
''' of the editor, the page menu's dispatcher and Back, and the updates of task groups, tasks and
''' variables. They belong to the workflow editor's own work (Workflow New and Open); until it is
''' written, each says so when called.
''' </summary>
Partial Public Class Editor_Workflow

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As EventArgs) Implements iFormDisplay_New.PageMenu_Click_New
        Throw New NotImplementedException("Editor_Workflow.PageMenu_Click_New")
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements iFormDisplay_New.Back_Click
        Throw New NotImplementedException("Editor_Workflow.Back_Click")
    End Sub

    Private Sub DrawWorkFlowEditor()
        Throw New NotImplementedException("Editor_Workflow.DrawWorkFlowEditor")
    End Sub

    Private Sub DrawSkipMessage()
        Throw New NotImplementedException("Editor_Workflow.DrawSkipMessage")
    End Sub

    Public Sub DisableForm(Optional ByVal type As DisableType = DisableType.All)
        Throw New NotImplementedException("Editor_Workflow.DisableForm")
    End Sub

    Public Sub DisplayEditorArrows(ByVal show As Boolean)
        Throw New NotImplementedException("Editor_Workflow.DisplayEditorArrows")
    End Sub

    Private Sub butGroup_Click(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)
        Throw New NotImplementedException("Editor_Workflow.butGroup_Click")
    End Sub

    Private Sub UpdateTaskGroup(ByVal groupIndex As Integer, ByVal redraw As Boolean, ByVal selectTask As Boolean, Optional ByVal toolChanged As Boolean = False)
        Throw New NotImplementedException("Editor_Workflow.UpdateTaskGroup")
    End Sub

    Private Sub UpdateTaskBut(ByVal groupIndex As Integer, ByVal taskIndex As Integer, ByVal selected As Integer)
        Throw New NotImplementedException("Editor_Workflow.UpdateTaskBut")
    End Sub

    Private Function SetTaskName(ByVal groupIndex As Integer, ByVal taskIndex As Integer) As String
        Throw New NotImplementedException("Editor_Workflow.SetTaskName")
    End Function

    Private Sub SetGroupDescriptions(ByVal groupIndex As Integer, ByVal taskIndex As Integer)
        Throw New NotImplementedException("Editor_Workflow.SetGroupDescriptions")
    End Sub

    Private Function GetTaskDisplayVariableValue(ByVal groupIndex As Integer, ByVal taskIndex As Integer) As String
        Throw New NotImplementedException("Editor_Workflow.GetTaskDisplayVariableValue")
    End Function

    Private Function FormatTaskToolType(ByVal task As wfTaskBase) As String
        Throw New NotImplementedException("Editor_Workflow.FormatTaskToolType")
    End Function

    Private Sub ButToolLock_Enabled(ByVal enabled As Boolean)
        Throw New NotImplementedException("Editor_Workflow.ButToolLock_Enabled")
    End Sub

    Private Sub UpdateErrButton()
        Throw New NotImplementedException("Editor_Workflow.UpdateErrButton")
    End Sub

    Private Sub CreateVariables(ByVal sender As Object)
        Throw New NotImplementedException("Editor_Workflow.CreateVariables")
    End Sub

    Private Sub RemoveAllVariableButtons()
        Throw New NotImplementedException("Editor_Workflow.RemoveAllVariableButtons")
    End Sub

    Private Sub UpdateTaskVars()
        Throw New NotImplementedException("Editor_Workflow.UpdateTaskVars")
    End Sub

    Private Sub UpdateVarsValues(ByVal sender As Object, ByVal value As String)
        Throw New NotImplementedException("Editor_Workflow.UpdateVarsValues")
    End Sub

    Private Sub UpdateVarsDisplay(ByVal value As String)
        Throw New NotImplementedException("Editor_Workflow.UpdateVarsDisplay")
    End Sub

    Private Sub FormatVariables(ByVal functionGroup As Integer, ByVal withLogic As Boolean)
        Throw New NotImplementedException("Editor_Workflow.FormatVariables")
    End Sub

    Private Sub Reset_EditGroup_Vars(ByVal task As wfTaskBase)
        Throw New NotImplementedException("Editor_Workflow.Reset_EditGroup_Vars")
    End Sub

    Private Function ValidateMagneticStirrerPulseTime() As Boolean
        Throw New NotImplementedException("Editor_Workflow.ValidateMagneticStirrerPulseTime")
    End Function

    Private Sub SaveAndValidateWorkflow(ByVal sender As Object)
        Throw New NotImplementedException("Editor_Workflow.SaveAndValidateWorkflow")
    End Sub

    Public Sub ShowDeckDisplayFromSampleGroups(ByVal sender As Object, ByVal e As EventArgs, ByVal title As String)
        Throw New NotImplementedException("Editor_Workflow.ShowDeckDisplayFromSampleGroups")
    End Sub

    Private Sub DisplayVars(ByVal disabledState As Boolean)
        Throw New NotImplementedException("Editor_Workflow.DisplayVars")
    End Sub

    Private Function ManageRogueDeckGroups(ByVal operation As String) As Object
        Throw New NotImplementedException("Editor_Workflow.ManageRogueDeckGroups")
    End Function

End Class
