Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32
Imports daltaRa.Common
Imports daltaRa.Tasks.Common
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' What the start (My.MyApplication) and the main menu need beside the databases.
''' </summary>
Public Module AppStartup

    ''' <summary>
    ''' The settings import keeps the user's values of settings whose version rises, unless they
    ''' are out of the new limits; True would force the new values.
    ''' </summary>
    Public Const CUTOFF_ENABLED As Boolean = False

    ''' <summary>
    ''' The installation's data (the ProgramData folder beside the program) is copied into the
    ''' program data folder where a file is missing there, as the installer lays it out; files
    ''' already there are kept.
    ''' </summary>
    Public Sub CopyInstalledProgramData()
        Dim source As String = IO.Path.Combine(daltaRaSpecialFolders.BaseDirectory, "ProgramData")
        If Not IO.Directory.Exists(source) Then Return
        For Each file As String In IO.Directory.GetFiles(source, "*", IO.SearchOption.AllDirectories)
            Dim target As String = IO.Path.Combine(daltaRaSpecialFolders.ProgramDataFolder, file.Substring(source.Length).TrimStart(IO.Path.DirectorySeparatorChar))
            If IO.File.Exists(target) Then Continue For
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
    End Sub

    ''' <summary>
    ''' A message box above every other window (the splash is topmost), for errors at start.
    ''' </summary>
    Public Function ShowMessage_ForceTopmost(ByVal title As String, ByVal message As String,
                                             ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon) As DialogResult
        Using owner As New Form
            owner.TopMost = True
            owner.ShowInTaskbar = False
            owner.StartPosition = FormStartPosition.CenterScreen
            owner.Size = New Size(1, 1)
            Return MessageBox.Show(owner, message, title, buttons, icon)
        End Using
    End Function

    ''' <summary>
    ''' The Tasks table from the task libraries beside the program (daltaRa.Tasks.*.dll): new and
    ''' changed tasks are written, tasks whose library is gone are removed.
    ''' </summary>
    Public Sub RefreshTasksTableData()
        Using taskManager As New wfTaskManager()
            taskManager.Import()
            taskManager.RemoveUnwantedTasks()
        End Using
    End Sub

    ''' <summary>
    ''' Creates the Windows Update policy key the main menu writes, and gives the users of this PC
    ''' full control of it. False when that fails too.
    ''' </summary>
    Public Function FixAutomaticUpdatesRegistrySettingsAndPermissions() As Boolean
        Try
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Policies\Microsoft\Windows\WindowsUpdate\AU", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Dim security As RegistrySecurity = key.GetAccessControl()
                Dim users As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
                security.AddAccessRule(New RegistryAccessRule(users, RegistryRights.FullControl, InheritanceFlags.ContainerInherit, PropagationFlags.None, AccessControlType.Allow))
                key.SetAccessControl(security)
            End Using
            Return True
        Catch ex As Exception
            DebugHelper.WriteDebugError("Automatic Updates registry key could not be set up: " & ex.Message)
            Return False
        End Try
    End Function

End Module
