''' <summary>
''' Provides access to the centralized storage of data and program files
''' </summary>
''' <remarks>
''' This class is expected to be deprecated once the data storage is centralized
''' and configured through the installer.
''' </remarks>
Module daltaRaSpecialFolders
    ''' <summary>
    ''' An empty string means no override. RootFolder also stores a result here, after which that
    ''' result is returned on every read.
    ''' </summary>
    Private m_rootFolderOverride As String = String.Empty
    ''' <summary>
    ''' Provides direct access to the folder in which the application is executed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BaseDirectory() As String
        Get
            ' NOTE: AppDomain classes work regardless of the folder in which the application executed... This is a system functionality, wholely independent of the installation or program execution.
            Return System.AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property
    ''' <summary>
    ''' Verifies that the folder exists, and - if necessary - creates that folder, and optionally clear existing files/folders
    ''' </summary>
    ''' <param name="folder">Fully qualified name of the folder to check/create</param>
    ''' <param name="andClear">If <c>true</c>, the folder will be cleared when called; default is <c>false</c></param>
    ''' <remarks></remarks>
    Public Sub CheckFolderExists(ByVal folder As String, Optional ByVal andClear As Boolean = False)
        ' DirectoryInfo.Create also creates any missing parent folders.
        Dim DI As New System.IO.DirectoryInfo(folder)
        If Not DI.Exists Then
            DI.Create()
        End If

        ' Files are removed before subfolders, and subfolders are removed recursively. A file that
        ' cannot be deleted throws and stops the loop, leaving the folder partly cleared.
        If andClear Then
            For Each FI As System.IO.FileInfo In DI.GetFiles()
                FI.Delete()
            Next

            For Each DI_sub As System.IO.DirectoryInfo In DI.GetDirectories()
                DI_sub.Delete(True)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Indicates the Data data (Tests, settings, patients, notes, rreports, etc) are stored.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataFolder() As String
        Get
            ' This is rebuilt from RootFolder on every read, so setting RootFolderOverride moves
            ' it.
            Return System.IO.Path.Combine(RootFolder, "Data")
        End Get
    End Property

    ''' <summary>
    ''' Indicates the common application data folder of the program.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ProgramDataFolder() As String
        Get
            ' Reading this property creates the folder if it is missing. The empty appName adds no
            ' subfolder.
            Return GetFolderPath(Environment.SpecialFolder.CommonApplicationData, "daltaRa", "")
        End Get
    End Property
    ''' <summary>
    ''' Provides direct access to the folder with the installed DLLs.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UpdatesFolder_Installed() As String
        Get
            ' The update folders hang off Drive and ignore RootFolderOverride. For example, a base
            ' of C:\Apps\ gives C:\daltaRa\Updates\Installed. These folders are not created here.
            Return System.IO.Path.Combine(Drive, "daltaRa", "Updates", "Installed")
        End Get
    End Property
    ''' <summary>
    ''' Provides direct access to the folder with the DLLs ready to be installed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UpdatesFolder_ManualLoad() As String
        Get
            Return System.IO.Path.Combine(Drive, "daltaRa", "Updates", "FirmwareLoad")
        End Get
    End Property
    ''' <summary>
    ''' Provides direct access to the folder with the available DLLs.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UpdatesFolder_Available() As String
        Get
            Return System.IO.Path.Combine(Drive, "daltaRa", "Updates", "Available")
        End Get
    End Property
    ''' <summary>
    ''' Provides direct access to the folder used to copy graphics and images.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UpdatesFolder_Graphics() As String
        Get
            Return System.IO.Path.Combine(Drive, "daltaRa", "Updates", "Graphics")
        End Get
    End Property
    ''' <summary>
    ''' Provides access to where the program was executed like a drive and removes program folder name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Drive() As String
        Get
            'C:\
            Dim splits() As String = System.AppDomain.CurrentDomain.BaseDirectory.Split(System.IO.Path.DirectorySeparatorChar)
            'doesnt seem this is ever hit. But just in case
            If splits.Count = 0 Then
                splits = System.AppDomain.CurrentDomain.BaseDirectory.Split(System.IO.Path.DirectorySeparatorChar)
            End If

            ' "C:\Apps\bin\" gives "C:\". A UNC base such as "\\server\share\" has an empty first
            ' part and gives "\".
            Return splits(0) & System.IO.Path.DirectorySeparatorChar
        End Get
    End Property
    ''' <summary>
    ''' Provides the special Environment folder with all the advanced folder options
    ''' </summary>
    ''' <param name="specialFolder">One of the <c>Environment.SpecialFolder</c> folders</param>
    ''' <param name="companyName">Adds sub folder for parameter if provided. Default is empty.</param>
    ''' <param name="appName">Adds sub folder for parameter if provided. Default is empty.</param>
    ''' <returns>String showing the requested folder</returns>
    ''' <remarks>This calls the <c>Environment.GetFolderPath</c> routines, but then it checks and creates the folders if necessary.</remarks>
    Public Function GetFolderPath(ByVal specialFolder As Environment.SpecialFolder, ByVal companyName As String, ByVal appName As String) As String
        ' Every call creates the folder if it is missing, so a read-only location throws here.
        Dim F As String = Environment.GetFolderPath(specialFolder)
        If Not String.IsNullOrEmpty(companyName) Then F = System.IO.Path.Combine(F, companyName)
        If Not String.IsNullOrEmpty(appName) Then F = System.IO.Path.Combine(F, appName)

        Dim DI As New System.IO.DirectoryInfo(F)
        If Not DI.Exists Then DI.Create()

        Return F
    End Function
    ''' <summary>
    ''' The <c>RootFolder</c> property provides access to the custom folder
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para><c>Root folders</c> are a unique concept using reverse-domain origin; this is demonstrated very well with Print Engine (i.e. <c>daltaRa\PrintEngine</c>).</para>
    ''' <para>Information within the root folder includes:</para>
    ''' <list type="bullet">
    ''' <item>Data folder where data is saved (e.g. Tests, patients, notes, ect.)</item>
    ''' <item>Internal programs, utilities, or shortcuts reside/reference in this folder</item>
    ''' </list>
    ''' </remarks>
    Public ReadOnly Property RootFolder() As String
        Get
            ' The override always wins, including a value cached by the branch below.
            If Not String.IsNullOrEmpty(m_rootFolderOverride) Then Return m_rootFolderOverride

            Dim F As String = Drive
            Dim terms() As String = System.AppDomain.CurrentDomain.BaseDirectory.Split("\")

            ' Wanted to use this for testing only, but in release version, it is not accessable by average user. Else, substitute with ProgramDataFolder
            If terms(1).StartsWith("Program Files (x86)") Then
                ' The result is cached in the override, so later reads skip the path walk.
                m_rootFolderOverride = ProgramDataFolder
                Return m_rootFolderOverride
            End If

            ' Walks down from the drive and stops after the first folder whose name starts with
            ' "daltaRa", matched case-sensitively. For example, C:\Tools\daltaRa.App\bin\ gives
            ' C:\Tools\daltaRa.App. With no match, the full base directory is returned.
            For i As Integer = 1 To terms.Length - 1
                F = System.IO.Path.Combine(F, terms(i))
                If terms(i).StartsWith("daltaRa") Then Exit For
            Next

            Return F
        End Get
    End Property

    ''' <summary>
    ''' Setting an empty string brings back the computed root. The value is not checked and affects
    ''' RootFolder and DataFolder only.
    ''' </summary>
    Public Property RootFolderOverride() As String
        Get
            Return m_rootFolderOverride
        End Get

        Set(ByVal value As String)
            m_rootFolderOverride = value
        End Set
    End Property
End Module
