Module RunCommands

#Region "Variables"
    Public X_Pos As Single
    Public Y_Pos As Single
    Public Z_Pos As Single
    Public P_Pos As Single
    Public F_Pos As Single
    Public G_Pos As Single
    Public G_Offset As Single
    Public R_Pos As Single
    Public ss_XCHANGE_ON As Boolean = False
    Public ss_PiercerInsert As Single
    Public ss_NeedleInsert As Single
    Public graphicFootOffset As Single
    Public tubeIndex As Integer = 0
    Public writeRackIndex As Integer = 0
    Public Disp As Boolean = False

    ''' <summary>
    ''' Starts as None.
    ''' </summary>
    Public SystemInitialised As enumInit = enumInit.None
    Public CalibFileName As String = ""

#End Region
#Region "Enumerations"
    Enum enumInit
        None
        Demo
        System
    End Enum
    Public Enum CommsStatus
        Current
        NoComms
        Comms
        Running
        Paused
        Ended
        Err
    End Enum
#End Region
#Region "Initialise Class"
    ''' <summary>
    ''' Module state is shared app-wide, so the last Initialise call decides Disp.
    ''' </summary>
    Sub Initialise(Owner As Form)
        ' Only a form named exactly "Workflow_Run" turns Disp on; any other form turns it off.
        If Owner.Name = "Workflow_Run" Then
            Disp = True
        Else
            Disp = False
        End If
    End Sub
    Private Function IfDisp() As Boolean
        Return Disp
    End Function
#End Region
End Module
