Imports daltaRa.Common

''' <summary>
''' Members of the run screen that its other files call and none of them holds: the drawing of
''' the run controls, footer and warnings, the tablet power handlers, the run's messages and the
''' position readouts. They belong to the workflow run's own work; until it is written, each says
''' so when called.
''' </summary>
Partial Public Class Workflow_Run_2

    Private Sub DrawPageFooter(ByVal show As Boolean)
        Throw New NotImplementedException("Workflow_Run_2.DrawPageFooter")
    End Sub

    Private Sub DrawDeck()
        Throw New NotImplementedException("Workflow_Run_2.DrawDeck")
    End Sub

    Private Sub DrawRunControlPanel_2()
        Throw New NotImplementedException("Workflow_Run_2.DrawRunControlPanel_2")
    End Sub

    Private Sub DrawWarningMsg()
        Throw New NotImplementedException("Workflow_Run_2.DrawWarningMsg")
    End Sub

    Private Sub DrawAcc(ByVal index As Integer)
        Throw New NotImplementedException("Workflow_Run_2.DrawAcc")
    End Sub

    Private Sub XCHANGE_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Throw New NotImplementedException("Workflow_Run_2.XCHANGE_Timer_Tick")
    End Sub

    Public Sub TabletIsBatteryPowered(ByVal sender As Object, ByVal status As Boolean)
        Throw New NotImplementedException("Workflow_Run_2.TabletIsBatteryPowered")
    End Sub

    Public Sub TabletPowerWarning(ByVal sender As Object)
        Throw New NotImplementedException("Workflow_Run_2.TabletPowerWarning")
    End Sub

    Private Sub CheckBatteryPowered()
        Throw New NotImplementedException("Workflow_Run_2.CheckBatteryPowered")
    End Sub

    Public Sub Update_WF_times(ByVal reset As Boolean)
        Throw New NotImplementedException("Workflow_Run_2.Update_WF_times")
    End Sub

    Private Sub DoWorkflowMessage(ByVal args As wfMessageEventArgs)
        Throw New NotImplementedException("Workflow_Run_2.DoWorkflowMessage")
    End Sub

    Public Sub RefreshButtons(Optional ByVal state As EnumRunState = EnumRunState.Initializing)
        Throw New NotImplementedException("Workflow_Run_2.RefreshButtons")
    End Sub

    Private Sub RecordPos(ByVal sender As pnl_SimplePanel, ByVal newValue As String)
        Throw New NotImplementedException("Workflow_Run_2.RecordPos")
    End Sub

    Private Sub RefreshPos(ByVal sender As Object, ByVal e As MouseEventArgs)
        Throw New NotImplementedException("Workflow_Run_2.RefreshPos")
    End Sub

    Private Sub RefreshStatus()
        Throw New NotImplementedException("Workflow_Run_2.RefreshStatus")
    End Sub

    ''' <summary>
    ''' Seconds as "h:mm:ss".
    ''' </summary>
    Private Function SecToTimeStr(ByVal seconds As Integer) As String
        Dim t As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, seconds))
        Return String.Format("{0}:{1:00}:{2:00}", CInt(Math.Floor(t.TotalHours)), t.Minutes, t.Seconds)
    End Function

End Class
