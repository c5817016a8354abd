Imports System.IO
Imports daltaRa.FirmwareInstaller_GUI.Permissions


Public Module Interfaces_VB

#Region "Interfaces for FirmwareInstaller_GUI"

    Public Interface iPageCtrls

        Sub Show_Connect(reconnect As Boolean)
        Sub Show_ConnectMsg(msg As String, Optional withTimer As Boolean = False)
        Sub Show_Locked(status As Boolean)
        Sub BackBut(sender As Object, e As EventArgs)
        Sub RefreshButtons()

    End Interface

    Public Interface iFormDisplay_New
        Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs)
        Sub Back_Click(sender As but_IndentedRound, e As EventArgs)
    End Interface

    Public Interface iKBText
        Property Text As String
    End Interface

#End Region


End Module

Friend Module DirectoryInformation
    Public Class FileInfoExtensions
        Public Sub CheckDirectoryExists(fileInfo As FileInfo)
            Dim DirInfo As DirectoryInfo = fileInfo.Directory

            ' Create also builds any missing parent folders of the file's directory.
            If (Not DirInfo.Exists) Then
                DirInfo.Create()
            End If
        End Sub

        Public Function FileNameWithoutExtension(fileInfo As FileInfo) As String
            ' The directory prefix, including its trailing separator, is the full path minus
            ' the file name.
            Dim nameStart As Integer = fileInfo.FullName.Length - fileInfo.Name.Length
            ' Everything after the first dot is dropped, not just the last extension. For
            ' example, "C:\lab\fw.v2.bin" gives nameStart 16 - 9 = 7, so the result is
            ' "C:\lab\" & "fw".
            Return fileInfo.FullName.Substring(0, nameStart) & fileInfo.Name.Split("."c)(0)
        End Function
    End Class

    Public Class DirectoryInfoExtensions
        Public Sub CheckDirectoryExists(info As DirectoryInfo)
            If (Not info.Exists) Then
                info.Create()
            End If
        End Sub
    End Class
End Module



Public Module Permissions
    ''' <summary>
    ''' Members after General are numbered implicitly in declaration order. Inserting or
    ''' reordering a member shifts the value of every member after it.
    ''' </summary>
    Public Enum EnumPermission As Integer

        ' General
        General = 0

        ' Machine 
        Edit_Settings
        Register_Resources
        Calibrate

        ' Workflow

        Create_Workflow
        Edit_WFTasks
        Edit_WFTool
        Edit_WFVars
        Edit_WFGroup
        Edit_WfTube

        Save_WF
        Run_WF

        ' Audit
        Review_Reports
        Export_Reports
        View_AuditFiles

        ' User
        Create_UserAccounts
        Edit_UserAccounts
        Edit_Permissions

        ' Other
        Service
        Updates
        Override

    End Enum


End Module
