Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Workflow

Module SimulationData

    ''' <summary>
    ''' Clears all park positions, then gives each distinct ToolSerialNo a park position from 1 in
    ''' task order. Tasks without a serial are skipped; repeats keep their first slot. Example: A,
    ''' B, A, C gives A=1, B=2, C=3.
    ''' </summary>
    Public Sub AddSimulationTools(workflow As wfWorkflow)
        UninstallAllTools()

        Dim taskList = workflow.GetTaskList()
        Dim toolNo As Integer = 0
        Dim alreadyAdded As Boolean = False
        Dim lstAddedSerialNo As New List(Of String)
        For Each task In taskList
            If String.IsNullOrEmpty(task.ToolSerialNo) Then
                Continue For
            End If
            alreadyAdded = False
            For A As Integer = 0 To lstAddedSerialNo.Count - 1
                If task.ToolSerialNo = lstAddedSerialNo(A) Then
                    alreadyAdded = True
                    Exit For
                End If
            Next

            If Not alreadyAdded Then
                lstAddedSerialNo.Add(task.ToolSerialNo)
                toolNo += 1
                InstallTool(task.ToolSerialNo, toolNo)
            End If
        Next
    End Sub

    Public Sub InstallTool(ByVal serialNo As String, ByVal parkPosition As Integer)
        Dim repo As DbToolRepository = SysData.UofW.Tools
        Dim tool As DbTool = repo.GetSingle(serialNo, True)

        tool.ParkPosition = parkPosition

        ' Saved once per installed tool.
        repo.SaveChanges()
    End Sub

    ''' <summary>
    ''' Every tool gets -1, which never collides with the positions from 1 upward assigned
    ''' afterwards.
    ''' </summary>
    Public Sub UninstallAllTools()
        Dim repo As DbToolRepository = SysData.UofW.Tools
        Dim toolList = repo.GetAll()

        For Each tool In toolList
            tool.ParkPosition = -1
        Next

        repo.SaveChanges()
    End Sub

End Module
