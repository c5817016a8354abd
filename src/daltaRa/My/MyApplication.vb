Option Explicit On

Imports System.Threading
Imports Microsoft.Win32
Imports TelroLix.Core.SoftwareUpdateHandler
Imports daltaRa.BusinessLayer.Import
Imports daltaRa.Common
Imports daltaRa.DBMigration.DBMigration
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Data
Imports System.DateTime
Imports daltaRa.Common.CommandLogs
Imports daltaRa.Upgrade
Imports daltaRa.PresentationLayer

Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' One instance is shared by Shutdown and the exception handlers, so all of them write to
        ''' the same command log.
        ''' </summary>
        Private _commandLogsService As New CommandLogsService

        Private Sub MyApplication_NetworkAvailabilityChanged(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged
        End Sub

        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shutdown
            DebugHelper.WriteDebugInfo("Shutdown")
            DebugHelper.WriteDebugInfo("")

            ' This writes the command log CSV on a normal shutdown. Paths that end with
            ' Environment.Exit never reach this handler.
            _commandLogsService.WriteToCommandLogsCSVFile(False)
        End Sub

        ''' <summary>
        ''' The tables are created only when the open reports that they were missing. The integrity
        ''' check and the description import run every time.
        ''' </summary>
        Private Sub DoAuditTrailsSetup()
            ' Open Audit Trails database
            If Not daltaRa.Data.AuditTrailsData.OpenAuditTrailsDatabase Then
                ' If the AuditTrailsDescriptions table and AuditTrails table weren't in the database
                ' when we tried to open it, we need to create them now
                CreateAuditTrailsDescriptionsTableIfNotExist()
                UpdateDBWithAuditTrailsTable()
            End If

            ' Do integrity check
            DoAuditTrailsDatabaseIntegrityCheck()

            ' Import audit trail descriptions
            Dim importAuditTrailsService As New ImportServiceAuditTrails()
            importAuditTrailsService.ImportAuditTrailDescriptions()
        End Sub

        Private Sub DoDaltaraDatabaseMigration()
            Dim status As MigrationStatus = DoDatabaseMigration()

            ' Any status other than Success or NoUpgradeRequired is fatal. The failure is written
            ' to the audit trail, which DoAuditTrailsSetup has already opened, and then the
            ' process exits.
            If status <> MigrationStatus.Success And status <> MigrationStatus.NoUpgradeRequired Then
                Dim msg As String = "The database migration failed with error: " & status.ToString & ". Please contact support."
                AuditTrailsModel.ReportAction("Database Update", "Database", daltaRa.BusinessLayer.AuditTrails.EnumAuditEventLabel.DatabaseMigrationFailed.ToString, msg)
                MessageBox.Show(Nothing, msg, "Database Migration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Environment.Exit ends the process at once with code 0, even on this failure. The
                ' Shutdown handler, and its command log write, does not run.
                Environment.Exit(0)
            End If
        End Sub


        Private Sub SetupDaltaraDatabase()
            ' Delete the debug, CommandLogs and CSV files that are older than the configured days
            AppGlobals.DeleteOldFiles(daltaRaSpecialFolders.DebugFolder, "Debug", "txt", True)
            AppGlobals.DeleteOldFiles(daltaRaSpecialFolders.DebugFolder, "CommandLogs", "csv", False)
            AppGlobals.DeleteOldFiles(daltaRaSpecialFolders.DatabaseChangesFolder, "daltaRaDatabaseLogs", "csv", False)
            AppGlobals.DeleteOldFiles(daltaRaSpecialFolders.DebugCommandsFolder, "DebugCommands", "txt", True)
            AppGlobals.DeleteOldFiles(daltaRaSpecialFolders.OutputFolder, "Workflow Output", "txt", False)

            ' This runs between deleting old CSV logs and deleting old zip files. CSV logs removed
            ' above are not zipped, and the zip cleanup below also sees the archives made here.
            CompressCommandLogCsvFiles("Compressing Command Log Files")
            ' Delete the old zip files
            AppGlobals.DeleteOldFiles(daltaRaSpecialFolders.DebugFolder, "CommandLogs", "zip", False)

            ' Open the daltara database from daltaRaSpecialFolders.DatabaseFolder
            Dim databaseWasOpened As Boolean = daltaRa.Data.SysData.OpenDatabase()

            ' Compact the database if it could not be opened
            If Not databaseWasOpened Then
                ' Both the main database and the workflow run database are compacted, with the
                ' same key, whenever the main one fails to open. The result of the retry below is
                ' not read.
                daltaRa.Database.daltaRaDatabase.CompactDB(IO.Path.Combine(daltaRaSpecialFolders.DatabaseFolder, "daltaRa.sdf"), CommonSettings.DBKey)
                daltaRa.Database.daltaRaWFRunDatabase.CompactDB(IO.Path.Combine(daltaRaSpecialFolders.wfReportsFolder, "WFRunDataBase.sdf"), CommonSettings.DBKey)
                ' ...and try to open it again
                daltaRa.Data.SysData.OpenDatabase()
            End If

            ' Assign the UnitOfWork created by the data layer open so that the databasePlugin can use it
            daltaRa.Database.UofW.UofWork = daltaRa.Data.SysData.UofW

            ' Initialize the database Singleton to create any required indexes, etc. 
            daltaRa.Data.SysData.CreateDatabase()
        End Sub

        Private Sub CompressCommandLogCsvFiles(ByVal processDescription As String)
            ' Zips up the Command Logs from previous days that were not compressed during
            ' the time the software wasn't used

            ' Update the process description of the splash screen label
            SplashScreen1.ProcessDescription.Text = processDescription
            ' The first label text is painted before the worker starts, because nothing else
            ' repaints the splash screen at this point.
            SplashScreen1.Refresh()

            ' This is a slow process, so invoke it in separate thread and update the 
            ' SplashScreen ProcessDescription label with progress dots;
            '    Eg. "", ".", "..", "..."
            Dim compressThread As Thread = CommonMethods.CreateThread(AddressOf CommandLogsService.ZipUpOldCommandLogFiles, "CompressCommandLogs", True, ThreadPriority.Normal, True)
            compressThread.Start()
            ' Show progress in description label of the splash screen until the thread finishes
            Do While compressThread.IsAlive
                SplashScreen1.Invoke(New Action(Sub()
                                                    SplashScreen1.ProcessDescription.Text = String.Format("{0}", processDescription)
                                                    ' No message loop is running yet during Startup, so
                                                    ' the label is repainted by explicit Refresh calls.
                                                    SplashScreen1.ProcessDescription.Refresh()
                                                End Sub))
                Thread.Sleep(500)
                SplashScreen1.Invoke(New Action(Sub()
                                                    SplashScreen1.ProcessDescription.Text = String.Format("{0}.", processDescription)
                                                    SplashScreen1.ProcessDescription.Refresh()
                                                End Sub))
                Thread.Sleep(500)
                SplashScreen1.Invoke(New Action(Sub()
                                                    SplashScreen1.ProcessDescription.Text = String.Format("{0}..", processDescription)
                                                    SplashScreen1.ProcessDescription.Refresh()
                                                End Sub))
                Thread.Sleep(500)
                SplashScreen1.Invoke(New Action(Sub()
                                                    SplashScreen1.ProcessDescription.Text = String.Format("{0}...", processDescription)
                                                    SplashScreen1.ProcessDescription.Refresh()
                                                End Sub))
                Thread.Sleep(500)
            Loop
            ' Clear the splash screen text
            SplashScreen1.ProcessDescription.ForeColor = System.Drawing.Color.Black
            SplashScreen1.ProcessDescription.Text = ""
            SplashScreen1.Refresh()
        End Sub

        Public Function GetWindowsEdition() As String
            ' Registry path for Windows version info
            Dim keyPath As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"

            ' Open the registry key
            Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath)
                If regKey IsNot Nothing Then
                    ' Retrieve the ProductName value (e.g., "Windows 10 Pro")
                    Dim productName As String = regKey.GetValue("ProductName").ToString()
                    Return productName
                End If
            End Using

            ' This is returned only when the registry key cannot be opened.
            Return "Unknown"
        End Function

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                ' These handlers are registered first, so exceptions on any thread during the
                ' later startup steps are already logged.
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException   ' Handle exceptions in non-UI threads.
                AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException   ' Handle exceptions in UI threads.

                AppGlobals.SCALE_MANAGER.SetHDScaleMode()

                ' Handle audit trails regarding a computer system restore
                ManageSystemRestoreForAuditTrail()

                ' This sets the licensing name from the application resource
                ' file, and is required by Infragistics
                AppGlobals.SetCompanyInfo()

                '-------------------------
                ' SHOW SPLASH
                '-------------------------
                SplashScreen1.Show()
                ' The splash is painted now; nothing pumps its messages until the main form runs.
                Application.DoEvents()

                ' Set main thread name for debugging
                Thread.CurrentThread.Name = "Main"

                ' This statement ensures the date and time of the database is not converted to other
                ' formats. Without this, it might be set to the client OS setting of mm/dd/yyyy, 
                ' which is the default LocalAndServer setting for the database. However, the 
                ' field editor control is built to add this if it's not included in a manually
                ' entered date. If you enter 1/2/2013, it stores it as 1/2/2013 00:00:00, and if you
                ' then read it back, it comes back as yyyy-mm-dd, and thus the database time is 
                ' set to 2013-01-02 00:00:00
                Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

                ' The data the imports read (descriptions, settings, classes, workflows, help)
                CopyInstalledProgramData()

                ' Setup the AuditTrails database
                DoAuditTrailsSetup()

                ' Write the startup information and system OS details to the debug log.
                Dim pcInfo As String = String.Format("'Pc Device Name : {0}, User Name : {1}, OS Version : {2}, Pc Device ID : {3}'",
                                                     Environment.MachineName,
                                                     Environment.UserName,
                                                     GetWindowsEdition(),
                                                     Helpers.GetDeviceID())
                DebugHelper.WriteDebugInfo(pcInfo)

                ' Setup Daltara database. When we open it, we do a compact and repair
                ' if we get an error indicating the database needs to be fixed
                SetupDaltaraDatabase()

                ' Migration runs after the main database is opened. It comes before the integrity
                ' check and the data import, so both of them work on the migrated schema.
                DoDaltaraDatabaseMigration()

                DoDaltaraDatabaseIntegrityCheck()

                ImportAllDataToDaltaraDatabase(CUTOFF_ENABLED)

                ' The Updates Manager (036) starts the program with "Install:<folder>" once it has
                ' moved the updates it installs into that folder.
                InstallUpdates(e.CommandLine)

                ' Setup Help database
                SetupHelpDatabase()

                ' Record in the Audit Trails if the software was updated since the last run
                RecordUpdate()

                ' Keep this after RecordUpdate, which reads the LastRunSoftwareVersion setting as
                ' the version of the previous run.
                UpdateLastRunVersion()

                ' Set up the UnitOfWork for the daltara login, etc.
                daltaRa.Data.SysData.SetUnitOfWork()

                ' Assign the UnitOfWork created by the data layer open so that the databasePlugin can use it
                daltaRa.Database.UofW.UofWork = daltaRa.Data.SysData.UofW

                ' Set single global variables from settings table
                SetAppGlobalsVariables()

                ' Run cartridge type importer if settings indicate an import is required
                CartridgeTypeImporter.Import()

                ' Setup Reports database
                SetupReportsDatabase()
            Catch ex As UnauthorizedAccessException
                ' This Catch must stay before the general one, because VB uses the first matching
                ' Catch. Folder permission failures get their own message.
                ManageUnauthorizedAccessException(ex)
            Catch ex As Exception
                ManageStartupException(ex)
            End Try
        End Sub

        Private Sub Set_File_And_Folder_Attributes_For_Entire_daltaRa_System()
            '=================================================
            ' DATA BACKUP FOLDER
            '=================================================
            ' All Subfolders and files off the  C:\ProgramData\daltaRa folder
            ' Set File Attrubutes = Normal and Security Rights to all Users for Full Control.
            Dim strErrMsgs As String = AppGlobals.SetAttributesForAllFilesAndFolders(daltaRaSpecialFolders.ProgramDataFolder)
            If strErrMsgs.Length > 0 Then
                ManageFileAndFolderAttributesError(strErrMsgs)
            End If

            '=================================================
            ' CONFIDENTIAL BASE FOLDER - "C:\daltaRa"
            '=================================================
            ' All Subfolders and files off the  C:\daltaRa folder
            ' Set File Attrubutes = Normal and Security Rights to all Users for Full Control.
            strErrMsgs = AppGlobals.SetAttributesForAllFilesAndFolders(daltaRaSpecialFolders.BaseRootFolder)
            If strErrMsgs.Length > 0 Then
                ManageFileAndFolderAttributesError(strErrMsgs)
            End If
        End Sub

        Private Sub ManageFileAndFolderAttributesError(ByRef errorText As String)
            ' Show an error message
            ShowMessage_ForceTopmost("daltaRa System Attributes Error",
                                     $"ERROR:{Environment.NewLine}{errorText}{Environment.NewLine}{Environment.NewLine}Contact Tech Support{Environment.NewLine}Click Ok to close Software.",
                                     MessageBoxButtons.OK,
                                     MessageBoxIcon.Error)
            ' Close the application
            Environment.Exit(0)
        End Sub

        ''' <summary>
        ''' Checks if a system restore was performed recently to create an audititrail
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ManageSystemRestoreForAuditTrail()
            Dim errorText As String = SystemInfo.RestoreWasJustPerformed()
            ' An empty string means no restore was detected. Any other text that is not a full
            ' system restore only goes to the debug log.
            If errorText.Length > 0 Then
                If errorText.Contains("Full System Restore of Version:") Then
                    ' Get rid of space / string " other ... "
                    errorText = errorText.Split("-"c)(7).Trim
                    AuditTrailsModel.AddAuditEvent("Backup And Restore Log", EnumAuditEventLabel.FullSystemRestore.ToString, errorText)

                Else
                    DebugHelper.WriteDebugInfo(errorText)
                End If
            End If
        End Sub

        Private Sub SetupReportsDatabase()
            ' The order is old-run maintenance, then open, then migrate, then the integrity probe
            ' on the migrated schema.
            DoOldWFRunDatabaseMaintenance()
            WFData.OpenDatabase("WFRunDataBase")
            DoReportsDatabaseMigration()
            ' Do database integrity check
            DoReportsDatabaseIntegrityCheck()
        End Sub

        Private Sub DoReportsDatabaseIntegrityCheck()
            Try
                ' Reading one row from each table forces a query against it. Any exception is
                ' reported as an incompatible Workflow Reports database and ends the process.
                Dim i As daltaRa.Database.WorkflowReports.DbWorkflowReportEvent = daltaRa.Data.WFData.UofW.WorkflowReportEventsRepository.First
                Dim x As daltaRa.Database.DbWorkflowRun = daltaRa.Data.WFData.UofW.WfRun.First

            Catch ex As Exception
                ManageStartupException(ex, "Workflow Reports")
            End Try
        End Sub

        Private Sub RecordUpdate()
            Dim lastRunVersion As String
            Dim currentVersion As String
            If SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL Then
                ' Add audit trail event regarding the software update
                lastRunVersion = daltaRa.Database.UofW.UofWork.Settings.GetSingle("LastRunSoftwareVersion").Value.ToString
                currentVersion = GetCurrentVersionAsString()
                AuditTrailsModel.ReportAction("SoftwareUpdate", "Startup", EnumAuditEventLabel.SoftwareUpdated.ToString, lastRunVersion, currentVersion)
            End If

            If SystemInfo.CLEAN_INSTALL_OR_UPDATE_PERFORMED Then
                ' Go through the InstallLogs and figure out which log containes the last installer run
                ' The base folder (C:\daltaRa on the instrument) holds the installer logs; with no
                ' base folder (no installer ran) there are none.
                Dim logFiles As String() = If(IO.Directory.Exists(daltaRaSpecialFolders.BaseRootFolder), IO.Directory.GetFiles(daltaRaSpecialFolders.BaseRootFolder), New String() {})
                Dim logFiles_InstallerX = logFiles.Where(Function(file) IO.Path.GetFileName(file).Contains("InstallerLog_")).ToArray
                Dim maxDate As DateTime = DateTime.MinValue
                Dim logPath As String = ""
                If logFiles_InstallerX.Length > 0 Then
                    For Each installLogPath In logFiles_InstallerX
                        ' The file name must have the shape
                        ' "InstallerLog_dd-MMM-yyyy_hh-mm-ss_tt.ext". The text after
                        ' "InstallerLog_" is cut at its first dot, and underscores become spaces.
                        ' Splitting on spaces then gives the date, the time and AM/PM. A time of
                        ' "02-15-30" becomes "02:15:30", so ParseExact receives "dd-MMM-yyyy
                        ' 02:15:30 PM".
                        Dim installerLogStartDate = installLogPath.Split(New String() {"InstallerLog_"}, StringSplitOptions.None)(1).Split("."c)(0).Replace("_", " ").Split(" "c)
                        Dim Date_Part As String = installerLogStartDate(0)
                        Dim Time_Part As String = String.Format("{0} {1}", installerLogStartDate(1).Replace("-", ":"), installerLogStartDate(2))
                        Dim Date_And_Time As String = String.Format("{0} {1}", Date_Part, Time_Part)
                        Dim DateFormat As String = "dd-MMM-yyyy hh:mm:ss tt"

                        ' A name that does not fit the format makes ParseExact throw. That
                        ' exception leaves RecordUpdate, and startup ends through
                        ' ManageStartupException.
                        Dim installerDate As DateTime = DateTime.ParseExact(Date_And_Time, DateFormat, System.Globalization.CultureInfo.InvariantCulture)
                        ' The strict comparison keeps the first of several logs that have the same
                        ' time. Starting from DateTime.MinValue means any parsed log replaces the
                        ' empty path.
                        If DateTime.Compare(maxDate, installerDate) < 0 Then
                            maxDate = installerDate
                            logPath = installLogPath
                        End If
                    Next

                End If

                If logPath <> "" Then
                    Dim logFileLines As String() = IO.File.ReadAllLines(logPath)
                    Dim invokedWithFourComponentVersionNumber As Boolean = False
                    For Each lineInLogFile As String In logFileLines
                        If lineInLogFile.Contains("Working Directory:") Then
                            ' Get installer version number
                            Dim versionNumberComponents = lineInLogFile.Split(New String() {"Ver_"}, StringSplitOptions.None)(1).Split("-"c)(0)
                            Dim componentCount As Integer = versionNumberComponents.Split("."c).Count

                            ' this is the invoked version number of the installer (either 
                            ' invoked from the Updater.exe in System folder or from the 
                            ' "daltaRa_X.X.X" folder downloaded by the user from the web.
                            Dim invokedVersionNumber As Version = CType(Nothing, Version)
                            ' A version such as "a.b.c" becomes "a.b.c.0", so its ToString has
                            ' four parts like the current version string it is compared with.
                            If (componentCount < 4) Then
                                ' then we need to convert the 3 component version to a 4 component version number so we can
                                ' compare the version number with the current version number of the software
                                invokedVersionNumber = CType(System.Version.Parse(String.Format("{0}.0", versionNumberComponents)), Version)
                            Else
                                invokedVersionNumber = CType(System.Version.Parse(versionNumberComponents), Version)
                            End If

                            ' Only the first "Working Directory:" line that matches the running
                            ' version is needed. Any later lines are not examined.
                            If (invokedVersionNumber.ToString() = GetCurrentVersionAsString()) Then
                                ' Yes this log was opened to upgrade to the software version running.
                                invokedWithFourComponentVersionNumber = True
                                Exit For
                            End If
                        End If
                    Next
                    If invokedWithFourComponentVersionNumber Then
                        ' Then note the Installer activity in the daltaRa Audit Trails
                        For Each lineInLogFile As String In logFileLines
                            ' Every line of the chosen log becomes its own audit event, so a log
                            ' of N lines adds N entries.
                            AuditTrailsModel.ReportAction("SoftwareUpdate", "Startup", EnumAuditEventLabel.UpdaterStarted.ToString, lineInLogFile)
                        Next
                    End If
                End If
            End If
        End Sub

        Private Sub ImportAllDataToDaltaraDatabase(ByVal cutoffEnabled As Boolean)
            ' Import information from the database. This must happen AFTER the migration
            ' step, as a Tool could be imported that isn't present in the database, thus
            ' preventing a migration based on it from running
            ' Delay Importing older versions of tasks until after the Upgrade/Downgrade has happened
            'If done before an upgrade, an older version of daltara needs to look for an exe that will 
            'not be there after an upgrade, and if done after an downgrade more recently added newer versions
            'needed by an older version daltara will be missing and not needed.
            Dim importService As IImportService = New ImportService()
            Dim importController As New daltaRa.ApplicationLayer.Import.ImportController(importService)
            importController.ImportAll(cutoffEnabled)

        End Sub

        Private Sub SetupHelpDatabase()
            ' Force entire Help database to be imported at startup. This was originally implemented (Error #60142)
            ' as a fix for a number of views that were not showing up properly the way they were designed to.
            ' NOTE: If changes occur to the way the software works (i.e., the Workflow.xml file with regard to the 
            ' Help.xml file), then these XML files are meant to be the source of the required delta for migration
            Dim path As String = daltaRaSpecialFolders.HelpFolder
            Dim di As New IO.DirectoryInfo(path)
            If Not IO.File.Exists(path) Then IO.Directory.CreateDirectory(path)
            Dim fi() As IO.FileInfo
            fi = di.GetFiles("*.rtf")

            If fi.Length > 0 Then
                ' if there are any RTF files in the Temp Dir remove them
                RemoveRTFEntriesFromHelpDatabase(fi)
            End If

            ' The result only decides whether a debug line is written. The schema check below runs
            ' either way.
            If HelpData.OpenHelpDatabase(True) Then
                DebugHelper.WriteDebug($"Import Help data")
            End If

            ' Get the resource file that contains schema information
            ' and checked against existing database. 
            HelpData.CheckHelpDatabase(False)


            DoHelpDatabaseIntegrityCheck()

        End Sub

        Private Sub SetAppGlobalsVariables()
            Dim releaseOnCartridgetype As Boolean = False
            RefreshTasksTableData()

            AppGlobals.maxCartridgeTouchOffCount = daltaRa.Data.SysData.UofW.Settings.GetInt("MaxCartridgeTouchOffCount", 0)
        End Sub

        Private Sub DoHelpDatabaseIntegrityCheck()
            Try
                ' The same one-row probe is used for the Help table. A failure ends the process
                ' with a "Help" database error.
                Dim l As daltaRa.Database.DbHelp = daltaRa.Data.HelpData.UofW.Help.First
            Catch ex As Exception
                ManageStartupException(ex, "Help")
            End Try
        End Sub

        ''' <summary>
        ''' The audit trail model keeps the exception from its own check. A failure ends startup
        ''' with an "Audit Trails" database error.
        ''' </summary>
        Private Sub DoAuditTrailsDatabaseIntegrityCheck()
            ' Get AuditTrailsModel to do its checks
            If Not AuditTrailsModel.AuditTrailsDatabaseIntegrity() Then
                ' Integrity check failed, so get the exception from the model and pass it to the error manager
                ManageStartupException(AuditTrailsModel.GetLastException, "Audit Trails")
            End If
        End Sub

        Private Sub DoDaltaraDatabaseIntegrityCheck()
            Try

                ' Each main table is touched in turn. The first one that throws ends the process
                ' with a "Main" database error.
                Dim accessories = daltaRa.Database.UofW.UofWork.Accessories.First
                Dim accessoryClass = daltaRa.Database.UofW.UofWork.AccessoryClass.First
                Dim electronicSignatures = daltaRa.Database.UofW.UofWork.ElectronicSignatures.First
                Dim rackClass = daltaRa.Database.UofW.UofWork.RackClasses.First
                Dim racks = daltaRa.Database.UofW.UofWork.Racks.First
                Dim settings = daltaRa.Database.UofW.UofWork.Settings.First
                Dim subToolClasses = daltaRa.Database.UofW.UofWork.SubToolClasses.First
                Dim subToolParameters = daltaRa.Database.UofW.UofWork.SubToolParameters.First
                Dim tasks = daltaRa.Database.UofW.UofWork.Tasks.First
                Dim toolClasses = daltaRa.Database.UofW.UofWork.ToolClasses.First
                Dim toolParameters = daltaRa.Database.UofW.UofWork.ToolParameters.First
                Dim tools = daltaRa.Database.UofW.UofWork.Tools.First
                Dim permissions = daltaRa.Database.UofW.UofWork.Permissions.First
                Dim userAccessLevels = daltaRa.Database.UofW.UofWork.UserAccessLevels.First
                Dim userAccessLevelPermissions = daltaRa.Database.UofW.UofWork.UserAccessLevelPermissions.First
                Dim users = daltaRa.Database.UofW.UofWork.UserRepository.First
                Dim workflows = daltaRa.Database.UofW.UofWork.Workflows.First

            Catch ex As Exception
                ManageStartupException(ex, "Main")
            End Try
        End Sub

        ''' <summary>
        ''' This never returns, because both the normal path and the fallback end in
        ''' Environment.Exit. An empty databaseName gives the generic startup message, and any other
        ''' value gives the incompatible-database message.
        ''' </summary>
        Private Sub ManageStartupException(ByRef ex As Exception, Optional databaseName As String = "")
            Try
                SplashScreen1.Hide()

                WriteDatabaseError(ex, 0, "")
                Dim title As String
                Dim msg As String
                If databaseName = "" Then
                    title = "Startup Error"
                    ' Only one level of inner exception is shown, appended straight after the
                    ' outer message.
                    msg = $"An error has been detected during the software startup. Please contact Tech Support.{Environment.NewLine}{Environment.NewLine}Error: {ex.Message}{If(IsNothing(ex.InnerException), "", ex.InnerException.Message)}"
                Else
                    title = "Database Error"
                    msg = $"The {databaseName} Database is not compatible with the current version of the software. Please contact Tech Support.{Environment.NewLine}{Environment.NewLine}Error: {ex.Message}{If(IsNothing(ex.InnerException), "", ex.InnerException.Message)}"
                End If

                ShowMessage_ForceTopmost(title, msg, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Environment.Exit(0)
            Catch x As Exception
                ShowMessage_ForceTopmost("Unexpected Error", "ERROR: " & x.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Environment.Exit(0)
            End Try
        End Sub

        Private Sub ManageUnauthorizedAccessException(ByRef ex As Exception)
            Dim user As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent
            Dim title As String = AppGlobals.CompanyInfo.ApplicationName.Trim & " - Access Denied" & Environment.NewLine
            ' In this format string, {0} is a new line, {1} the exception text, {2} the Windows
            ' account and {3} the application name.
            Dim msg As String = String.Format("Unauthorized Access Error:{0} {1}{0}{0}The logged in Windows User '{2}' must have permissions to Read, Write and Modify the following folders and their contents to use the {3} Software:{0}{0}    C:\ProgramData\daltaRa{0}    C:\daltaRa{0}{0}Please contact a Windows Administrator for assistance to configure the permissions of those folders.{0}{0}Click OK to exit.",
                                              Environment.NewLine, ex.Message.Trim, user.Name, AppGlobals.CompanyInfo.ApplicationName.Trim)
            ' Close the Splash Form
            SplashScreen1.Hide()
            ShowMessage_ForceTopmost(title, msg, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(0)
        End Sub

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            InstallUpdates(e.CommandLine)
        End Sub

        Private Sub InstallUpdates(ByVal commandLine As IEnumerable(Of String))
            For Each argument As String In commandLine
                If argument.StartsWith("Install:", StringComparison.OrdinalIgnoreCase) Then ImportUpdates(argument.Substring("Install:".Length))
            Next
        End Sub

        ''' <summary>
        ''' Imports the tool, rack and sub-tool classes and the workflows of an updates folder (the
        ''' files themselves or in its class folders, as the Updates Manager leaves them), then
        ''' removes the files imported and the class folders left empty, so they are not found again
        ''' at the next start. Firmware and software stay for the Updates Manager.
        ''' </summary>
        Public Sub ImportUpdates(ByVal updatesPath As String)
            If Not IO.Directory.Exists(updatesPath) Then Return
            Dim importService As New ImportService()
            For Each folder As String In {updatesPath}.Concat(IO.Directory.GetDirectories(updatesPath))
                Dim folderInfo As New IO.DirectoryInfo(folder)
                importService.ImportToolClasses(folderInfo)
                importService.ImportRackClasses(folderInfo)
                If IO.File.Exists(IO.Path.Combine(folder, "SubToolClasses.csv")) Then importService.ImportSubToolClassesFromCSV(IO.Path.Combine(folder, "SubToolClasses.csv"))
                importService.ImportDefaultWorkflows(folderInfo)
            Next
            For Each pattern As String In {"*.tcls", "*.rcls", "SubToolClasses.csv", "*.xml"}
                For Each imported As String In IO.Directory.GetFiles(updatesPath, pattern, IO.SearchOption.AllDirectories)
                    IO.File.Delete(imported)
                Next
            Next
            For Each folder As String In IO.Directory.GetDirectories(updatesPath)
                If Not IO.Directory.EnumerateFileSystemEntries(folder).Any() Then IO.Directory.Delete(folder)
            Next
        End Sub

        ''' <summary>
        ''' The command log is also written here, so it is saved when an unhandled exception reaches
        ''' the application framework.
        ''' </summary>
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ' This handles exceptions on the main thread
            Call WriteDatabaseError(e.Exception, 0, "")
            DebugHelper.WriteDebugError($"UnhandledException: {e.Exception.Message}")
            DebugHelper.WriteDebugError(e.Exception)

            _commandLogsService.WriteToCommandLogsCSVFile(False)
        End Sub

        ''' <summary>
        ''' With this handler attached, Windows Forms keeps the application running after a
        ''' UI-thread exception once the message box is closed.
        ''' </summary>
        Private Sub Application_ThreadException(sender As Object, e As ThreadExceptionEventArgs)
            ' This handles exceptions on each UI thread
            HandleUnhandledException(e.Exception, Thread.CurrentThread.Name)
        End Sub

        ''' <summary>
        ''' The runtime still ends the process after this handler returns. The handler only gets a
        ''' chance to log the error and show the message.
        ''' </summary>
        Private Sub CurrentDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
            ' This handles exceptions on non-UI threads including thread startup exceptions (which are not caught by ThreadException)
            HandleUnhandledException(CType(e.ExceptionObject, Exception), Thread.CurrentThread.Name)
        End Sub

        ''' <summary>
        ''' The command log is written to CSV before the database error is recorded, so the event is
        ''' on disk even if the database write fails.
        ''' </summary>
        Public Sub HandleUnhandledException(ex As Exception, threadName As String)
            Try
                _commandLogsService.AddCommandLogEvent("UNHANDLED_EXCEPTION", "", ex.ToString, "")
                _commandLogsService.WriteToCommandLogsCSVFile(False)
                WriteDatabaseError(ex, 0, $"Unhandled {threadName}")
                SplashScreen1.Hide()
                MessageBox.Show("An unexpected error occurred:" & vbNewLine & vbNewLine & ex.Message & vbNewLine & vbNewLine & "The error has been logged. Please contact Tech Support if this persists.", "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch x As Exception
                ' Handle exception that may occur during the logging of the error
                MessageBox.Show("Error: " & x.Message, "Unexpected Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub


    End Class
End Namespace
