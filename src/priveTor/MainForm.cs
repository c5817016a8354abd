/*
 * Replaces the installed daltaRa program and its ProgramData folder with a snapshot that has been
 * unpacked to a folder named on the command line, after copying the current ones into a
 * timestamped backup folder under DRIVE\daltaRa. The constructor checks the arguments and the
 * snapshot's layout, and the form's Shown event then runs the restore steps in order on the UI
 * thread. Each heavy step runs on a worker thread while UpdateProgress animates the bar and pumps
 * messages until that step's finished flag is set. Steps report failure as a returned message, and
 * once the current installation has been removed a failure leads to Rollback, which reinstalls
 * from the kept installer and the backed-up data. Installs, uninstalls and permission changes go
 * through batch files that are written out and started elevated, and the run ends the process with
 * Environment.Exit rather than returning to the form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;
using System.Threading;
using System.Drawing;

namespace priveTor
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// Set only after DeleteCurrentePrepInstallation reports no error, meaning the current
        /// installation is gone. Rollback does nothing until this is true, so a failure in the
        /// backup or delete step just logs and exits.
        /// </summary>
        private bool m_pastThePointOfNoReturn = false;
        /// <summary>
        /// Parsed from the last command-line argument. It decides whether the debug warning is
        /// shown and whether the git helpers act at all.
        /// </summary>
        private bool m_debug = false;
        /// <summary>
        /// Pixels the bar grows per percent: the border's width divided by 100 with integer
        /// division, so the 800-pixel border from the designer gives 8.
        /// </summary>
        private int  m_progressBarIncrement = 0;

        /// <summary>
        /// The program's drive (C:\ on Windows), which holds the daltaRa folder and Program Files (x86).
        /// </summary>
        private static readonly String DRIVE = Path.GetPathRoot(AppDomain.CurrentDomain.BaseDirectory);
        /// <summary>
        /// Live data folder under the common application data folder. It is copied into the
        /// backup's DATA subfolder, deleted, and then refilled from the snapshot or, on rollback,
        /// from the backup.
        /// </summary>
        private readonly String DATA_DIR = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "daltaRa");
        /// <summary>
        /// Installed program folder. Its presence decides whether an uninstall is needed, and
        /// Restarting looks for daltaRaApp.exe here.
        /// </summary>
        private readonly String DALTARA_DIR = Path.Combine(DRIVE, "Program Files (x86)", "daltaRa");
        /// <summary>
        /// Same path as DALTARA_DIR, and used only to read the version that is currently installed.
        /// </summary>
        private readonly String MANIFEST_LOCATION_CURRENT = Path.Combine(DRIVE, "Program Files (x86)", "daltaRa");
        private const String MANIFEST_FILENAME = "daltaRaApp.exe.manifest";
        /// <summary>
        /// Snapshot folder rebuilt from the command line. It must hold DALTARA (with the manifest),
        /// DATA and INSTALLER (with setup.exe and Setup.msi), and CleanUp deletes it once the
        /// restore has gone through.
        /// </summary>
        private String m_unzippedRestoreFilesLocation = "";
        /// <summary>
        /// Prefix of the backup folder's name; GetBackupFolderNameAndPath appends the date and time
        /// to it.
        /// </summary>
        private const String BACKUP_RESTORE_TOKEN = "daltaRa-RESTORE-BACKUP-";
        /// <summary>
        /// Receives one line per run: the time and then m_log_file. An empty message after the time
        /// means the run succeeded.
        /// </summary>
        private readonly String LOG_FILE = Path.Combine(DRIVE, "daltaRa", "Current", "DaltaRa_RESTORE_LOG.txt");
        private readonly String RESTORE_RESULTS_FILE = Path.Combine(DRIVE, "daltaRa", "Current", "RestoreStatus.txt");
        /// <summary>
        /// Written with the restored version only after the restored installers have been promoted
        /// to the current ones.
        /// </summary>
        private readonly String MSI_VERSION_FILE = Path.Combine(DRIVE, "daltaRa", "Current", "MsiVersion.txt");
        /// <summary>
        /// Installer of the version that is installed now. DeleteCurrentInstallation refuses to
        /// uninstall without it, because RestoreBackup reinstalls from this file.
        /// </summary>
        private readonly string DALTARA_CURRENT_INSTALLER_MSI = Path.Combine(DRIVE, "daltaRa", "Current", "Setup.msi");
        private readonly string DALTARA_CURRENT_INSTALLER_EXE = Path.Combine(DRIVE, "daltaRa", "Current", "setup.exe");
        /// <summary>
        /// Temporary copies of the snapshot's installers. They replace setup.exe and Setup.msi only
        /// once the restored application has started, so a rollback before then still finds the old
        /// installer.
        /// </summary>
        private readonly string DALTARA_RESTORED_INSTALLER_EXE = Path.Combine(DRIVE, "daltaRa", "Current", "setup_temp.exe");
        private readonly string DALTARA_RESTORED_INSTALLER_MSI = Path.Combine(DRIVE, "daltaRa", "Current", "Setup_temp.msi");
        /// <summary>
        /// Collected error text. Empty means every step so far succeeded; Run and Rollback write it
        /// to LOG_FILE.
        /// </summary>
        private String m_log_file = "";
        private String m_backupFile = "";
        private String m_backupPath = Path.Combine(DRIVE, "daltaRa");
        /// <summary>
        /// Cache for the backup folder's path, filled on first use so that every step resolves the
        /// same timestamped folder.
        /// </summary>
        private String m_backupFileAndPath = "";
        /// <summary>
        /// Window style for the generated batch files, so their console windows stay hidden.
        /// </summary>
        private ProcessWindowStyle m_windowStyle = ProcessWindowStyle.Hidden;
        /// <summary>
        /// Index 0 is empty so that DateTime.Month (1 to 12) indexes the abbreviation directly.
        /// </summary>
        private string[] months = new string[13] { "", "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
        private string m_versionToRestore = "";

        public MainForm(string[] args)
        {
            // The controls must exist before the progress bar is sized at the end, and before any
            // error dialog is shown over the form.
            InitializeComponent();

            // The expected form is a path, which may be split across several arguments, followed
            // by a boolean flag.
            int requiredArguments = 2;
            if (args.Length < requiredArguments)
            {
                HandleError("The application is expecting two arguments. Arguments received: " + String.Join(" ", args));
                // Exits with code 0 even on error. The form has not been shown yet, so
                // Application.Run is never reached.
                Environment.Exit(0);
            }

            // Only the last argument is the flag. Boolean.TryParse accepts "true" or "false" in
            // any letter case, with surrounding whitespace allowed.
            string isDebug = args[args.Length - 1];
            if (!Boolean.TryParse(isDebug, out m_debug))
            {
                HandleError("The last argument must be a boolean. Argument received: " + isDebug);
                Environment.Exit(0);
            }

            // In debug mode the user confirms that the data folder's git files have been moved
            // aside. Cancel ends the program before anything is changed.
            if (m_debug)
            {
                if (MessageBox.Show(
                         "DEBUG MODE:\n" +
                         "\nThe last argument indicates the Restore App is running in Debug Mode." +
                         "\n\nArguments: " + String.Join(" ", args) +
                         "\n\nPlease contact Tech Support if you are getting this message." +
                         "\n\nEnsure you copy/backup the .git folder and .gitignore from the DATA folder before continuing." +
                         "\nOnce the Restore App has finished, copy your git folder and file back to the DATA folder." +
                         "\n\nThe Restore App will fail if you keep the GIT files/folders in place." +
                         "\n\nClick 'OK' to continue or 'Cancel' to exit."
                         , "DEBUG MODE WARNING"
                         , MessageBoxButtons.OKCancel
                         , MessageBoxIcon.Exclamation) == DialogResult.Cancel
                    )
                {
                    Environment.Exit(0);
                }
            }

            // Rejoins every argument except the flag with single spaces, so a path with spaces
            // that the shell split apart is restored. For example, {"C:/tmp/My", "Restore",
            // "false"} becomes "C:\tmp\My Restore" with debug off.
            string all_args = String.Join(" ", args.Take(args.Length - 1));
            m_unzippedRestoreFilesLocation = all_args.Replace('/', Path.DirectorySeparatorChar);
            // Each check below shows its own message through DirectoryExists or FileExists and
            // then exits. The installer files are checked here, so a missing installer stops the
            // run before the backup step starts.
            if(!DirectoryExists(m_unzippedRestoreFilesLocation)) 
            { 
                Environment.Exit(0); 
            }

            if(!DirectoryExists(Path.Combine(m_unzippedRestoreFilesLocation, "DALTARA"))) 
            { 
                Environment.Exit(0); 
            }

            if (!FileExists(Path.Combine(m_unzippedRestoreFilesLocation, "DALTARA", MANIFEST_FILENAME))) 
            { 
                Environment.Exit(0); 
            }

            if (!DirectoryExists(Path.Combine(m_unzippedRestoreFilesLocation, "DATA"))) 
            { 
                Environment.Exit(0); 
            }

            if (!DirectoryExists(Path.Combine(m_unzippedRestoreFilesLocation, "INSTALLER"))) 
            { 
                Environment.Exit(0); 
            }

            if (!FileExists(Path.Combine(m_unzippedRestoreFilesLocation, "INSTALLER", "setup.exe"))) 
            {
                Environment.Exit(0);
            }

            if (!FileExists(Path.Combine(m_unzippedRestoreFilesLocation, "INSTALLER", "Setup.msi"))) 
            {
                Environment.Exit(0);
            }

            // The bar starts empty and sits in front of its border panel. The percentages passed
            // to the five UpdateProgress calls add up to 100 (15+30+25+15+15), which fills the
            // border exactly.
            progressBar.BringToFront();
            progressBar.Width = 0;
            m_progressBarIncrement = progressBarBorder.Width / 100;
        }

        /// <summary>
        /// Returns false and shows which folder is missing when the folder is absent. If the check
        /// itself throws, it returns false with no message.
        /// </summary>
        private bool DirectoryExists(String folderPath)
        {
            bool returnResult = true;
            try
            {
                if (!Directory.Exists(folderPath))
                {
                    HandleError("The following folder is required to restore the backup, it does not exist or could not be found:\n\n" + folderPath);
                    returnResult = false;
                }
            }
            catch
            {
                returnResult = false;
            }

            return returnResult;
        }
        /// <summary>
        /// Same pattern as DirectoryExists, but for files: a message names the missing file, and an
        /// exception gives a silent false.
        /// </summary>
        private bool FileExists(String filePath)
        {
            bool returnResult = true;
            try
            {
                if (!File.Exists(filePath))
                {
                    HandleError("The following file is required to restore the backup, it does not exist or could not be found:\n\n" + filePath);
                    returnResult = false;
                }
            }
            catch
            {
                returnResult = false;
            }

            return returnResult;
        }

        /// <summary>
        /// Run blocks the UI thread, so the labels and title are painted now with explicit Update
        /// calls. From then on the window is redrawn only through the Update and DoEvents calls in
        /// UpdateProgress.
        /// </summary>
        private void MainForm_Shown(object sender, EventArgs e)
        {
            this.infoLabel.Text = "Restoring daltaRa Software Version:";
            this.infoLabel.Update();
            this.progressLabel.Text = "";
            this.progressLabel.Update();
            this.Text = "daltaRa Restore v0.9";
            this.Update();
            Run();
        }
        /// <summary>
        /// A thrown exception is rolled back directly. A returned error is rolled back in the if
        /// block below, which is reached only when Rollback did not exit the process. When
        /// everything succeeds, RunDaltaraAndExit inside RunRestore ends the process first.
        /// </summary>
        public void Run()
        {
            try
            {
                m_log_file = RunRestore();
            }
            catch (Exception ex)
            {
                m_log_file = ex.Message + "\n";
                Rollback(ex.Message);
            }
            // The steps return their errors instead of throwing them: one past the point of no
            // return is rolled back in the same way.
            if (m_log_file.Length > 0)
            {
                Rollback(m_log_file);
            }
            // Reached only after a failure before the point of no return (Rollback returns without
            // acting), or when the final launch fails. The backup is discarded because the live
            // files are still the original ones or the restored ones.
            DeleteBackupFolder();
            File.WriteAllText(LOG_FILE, GetDateAndTime() + "  -  " + m_log_file);
            Environment.Exit(0);
        }
        /// <summary>
        /// Builds a 24-hour time with an AM/PM marker added. For example, at 14:07:09 on day 5 of
        /// month 3 it gives "05-Mar-&lt;year&gt;-14-07-09-PM". The 00 format does not pad the
        /// month, because the month is already a string.
        /// </summary>
        private String GetDateAndTime()
        {
            DateTime now = DateTime.Now;
            String timePrefix = now.Hour > 11 ? "PM":"AM";
            return String.Format("{0:00}-{1:00}-{2}-{3:00}-{4:00}-{5:00}-{6}", now.Day, GetMonthAsString(now.Month), now.Year, now.Hour, now.Minute, now.Second, timePrefix);
        }
        private string GetMonthAsString(int month)
        {
            switch (month)
            {
                case 1: return "Jan";
                case 2: return "Feb";
                case 3: return "Mar";
                case 4: return "Apr";
                case 5: return "May";
                case 6: return "Jun";
                case 7: return "Jul";
                case 8: return "Aug";
                case 9: return "Sep";
                case 10: return "Oct";
                case 11: return "Nov";
                case 12: return "Dec";
                default: return "";
            }
        }
        /// <summary>
        /// Resolves the cached backup path, or a new timestamped one if no step has asked for it
        /// yet, and removes it recursively if it exists.
        /// </summary>
        private void DeleteBackupFolder()
        {
            string backupFolderWithPath = GetBackupFolderNameAndPath();
            if (Directory.Exists(backupFolderWithPath))
            {
                Directory.Delete(backupFolderWithPath, true);
            }
        }
        /// <summary>
        /// Acts only past the point of no return. It turns the labels red, resets the bar, restores
        /// the backup, and relaunches the application. Each failure is added to m_log_file and
        /// shown, and the process always ends here, either inside RunDaltaraAndExit or at the Exit
        /// below.
        /// </summary>
        private void Rollback(String info)
        {
            if (m_pastThePointOfNoReturn == true)
            {
                this.infoLabel.Text = "Reverting Restore Due To Error! - Rolling back to Existing Software...";
                this.infoLabel.ForeColor = Color.Red;
                this.progressLabel.Text = "Error: " + info;
                this.progressLabel.ForeColor = Color.Red;
                this.progressBar.Width = 0;
                String restoreOutcome = "";
                
                if ((restoreOutcome=RestoreBackup()).Length > 0)
                {
                    HandleError(m_log_file = m_log_file + "Critical Error: " + restoreOutcome + "\n" + "\n" + "Contact daltaRa Support.");
                }
                
                // Passing true keeps the restored installers from being promoted, so the installer
                // of the version that was just reinstalled stays current.
                if ((restoreOutcome=RunDaltaraAndExit(true)).Length > 0)
                {
                    HandleError(m_log_file = m_log_file + "priveTor Shutdown Error: " + restoreOutcome + "\n" + "\n" + "You will need to manually open the daltaRa Software.\nClick ok to shut this app down and proceed to opening the daltaRa Software...");             
                }

                File.WriteAllText(LOG_FILE, GetDateAndTime() + "  -  " + m_log_file);
                Environment.Exit(0);
            }
        }
        /// <summary>
        /// Runs the steps in a fixed order: read both versions, clear the old status and log files,
        /// back up, remove the current installation, set the point of no return, install the
        /// snapshot, clean up, and launch. The first step that returns a message stops the
        /// sequence, and that message becomes m_log_file.
        /// </summary>
        private String RunRestore()
        {
            // Reads the version from the snapshot's own manifest. GetVersionFromManifest throws on
            // a malformed manifest, and that exception reaches the catch in Run.
            string versionToRestore = GetVersionFromManifest(Path.Combine(m_unzippedRestoreFilesLocation, "DALTARA"), MANIFEST_FILENAME);
            string returnResults = "";

            this.infoLabel.Text = "Restoring daltaRa Software Version: " + versionToRestore + "...";
            this.infoLabel.Update();

            m_versionToRestore = versionToRestore;

            String currentVersion = GetVersionFromManifest(MANIFEST_LOCATION_CURRENT, MANIFEST_FILENAME);

            if (File.Exists(RESTORE_RESULTS_FILE))
            {
                File.Delete(RESTORE_RESULTS_FILE);
            }

            if (File.Exists(LOG_FILE))
            {
                File.Delete(LOG_FILE);
            }

            if ((returnResults = CreateSystemBackup(ref this.progressLabel, ref this.progressBar)).Length > 0)
            {
                HandleError(returnResults);
                return returnResults;
            }

            if ((returnResults = DeleteCurrentePrepInstallation(ref this.progressLabel, ref this.progressBar, currentVersion)).Length > 0)
            {
                HandleError(returnResults);
                return returnResults;
            }
            // From here the original installation no longer exists, so any later failure must be
            // undone by Rollback.
            m_pastThePointOfNoReturn = true;

            if ((returnResults = Restore_daltaRaSnapshot(ref this.progressLabel, ref this.progressBar, versionToRestore)).Length > 0)
            {
                HandleError(returnResults);
                return returnResults;
            }

            if ((returnResults = CleanUp(ref this.progressLabel, ref this.progressBar, currentVersion, versionToRestore)).Length > 0)
            {
                HandleError(returnResults);
                return returnResults;
            }

            if ((returnResults = RunDaltaraAndExit()).Length > 0)
            {
                HandleError(returnResults);
                return returnResults;
            }

            return "";
        }
        /// <summary>
        /// Directory.Delete with recursion fails on read-only files, so every file under the tree
        /// is reset to Normal first, working depth-first through the subfolders.
        /// </summary>
        private void SetAttributesToNormal(DirectoryInfo dir)
        {
            foreach (DirectoryInfo subDir in dir.GetDirectories())
            {
                SetAttributesToNormal(subDir);
            }
            foreach (FileInfo file in dir.GetFiles())
            {
                file.Attributes = FileAttributes.Normal;
            }
        }
        /// <summary>
        /// Applies one attribute set to every file in the tree, the way SetAttributesToNormal does.
        /// </summary>
        private void SetAttributesToGitAttributes(DirectoryInfo dir, FileAttributes fa)
        {
            foreach (DirectoryInfo subDir in dir.GetDirectories())
            {
                SetAttributesToGitAttributes(subDir, fa);
            }
            foreach (FileInfo file in dir.GetFiles())
            {
                file.Attributes = fa;
            }
        }
        /// <summary>
        /// Debug mode only. It moves the data folder's .gitignore and .git to
        /// C:\daltaRa\_gitignore_ and _git_, and returns the attributes of the first file listed
        /// directly in .git. The result is Normal when there is no .git folder or debug mode is
        /// off.
        /// </summary>
        private FileAttributes MoveGitDataOutOfTheWay()
        {
            FileAttributes git_fa = FileAttributes.Normal;
            if (m_debug)
            {
                // Earlier parked copies are removed first, because File.Copy and DirectoryCopy
                // here do not overwrite existing files.
                if (File.Exists("C:\\daltaRa\\_gitignore_"))
                {
                    File.Delete("C:\\daltaRa\\_gitignore_");
                }
                if (Directory.Exists("C:\\daltaRa\\_git_"))
                {
                    DirectoryInfo _dir = new DirectoryInfo("C:\\daltaRa\\_git_");
                    if (_dir != null)
                    {
                        this.SetAttributesToNormal(_dir);
                        _dir.Delete(true);
                    }
                }
                if (File.Exists("C:\\ProgramData\\daltaRa\\Data\\.gitignore"))
                {
                    File.Copy("C:\\ProgramData\\daltaRa\\Data\\.gitignore", "C:\\daltaRa\\_gitignore_");
                    File.Delete("C:\\ProgramData\\daltaRa\\Data\\.gitignore");
                }
                if (Directory.Exists("C:\\ProgramData\\daltaRa\\Data\\.git"))
                {
                    DirectoryCopy("C:\\ProgramData\\daltaRa\\Data\\.git", "C:\\daltaRa\\_git_", true);
                    DirectoryInfo dir = new DirectoryInfo("C:\\ProgramData\\daltaRa\\Data\\.git");
                    // Read before the tree is made normal and deleted, so that the original
                    // attributes can be applied again later.
                    git_fa = dir.GetFiles()[0].Attributes;
                    if (dir != null)
                    {
                        this.SetAttributesToNormal(dir);
                        dir.Delete(true);
                    }
                }
            }
            return git_fa;
        }
        /// <summary>
        /// Reverses MoveGitDataOutOfTheWay. It copies the parked files back, stamps every restored
        /// .git file with the recorded attributes, and then deletes the parked copies.
        /// </summary>
        private void MoveGitDataBackToDataFolder(FileAttributes git_fa)
        {
            if (m_debug)
            {
                if (File.Exists("C:\\daltaRa\\_gitignore_"))
                {
                    File.Copy("C:\\daltaRa\\_gitignore_", "C:\\ProgramData\\daltaRa\\Data\\.gitignore");
                    File.Delete("C:\\daltaRa\\_gitignore_");
                }
                if (Directory.Exists("C:\\daltaRa\\_git_"))
                {
                    DirectoryCopy("C:\\daltaRa\\_git_", "C:\\ProgramData\\daltaRa\\Data\\.git", true);
                    DirectoryInfo new_dir = new DirectoryInfo("C:\\ProgramData\\daltaRa\\Data\\.git");
                    if (new_dir != null)
                    {
                        this.SetAttributesToGitAttributes(new_dir, git_fa);
                    }
                    DirectoryInfo _dir = new DirectoryInfo("C:\\daltaRa\\_git_");
                    if (_dir != null)
                    {
                        this.SetAttributesToNormal(_dir);
                        _dir.Delete(true);
                    }
                }
            }
        }
        /// <summary>
        /// Modal, so the calling thread waits until the user clicks OK.
        /// </summary>
        private void HandleError(String error)
        {
            MessageBox.Show("Error: " + error, "daltaRa Backup", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        /// <summary>
        /// The worker stages the snapshot's installers as setup_temp.exe and Setup_temp.msi,
        /// deletes the unpacked snapshot, and writes the success line to RestoreStatus.txt. The
        /// finally block always sets permissions and raises the flag. errors is read only after
        /// UpdateProgress has waited for the flag.
        /// </summary>
        private String CleanUp(ref Label progressLabel, ref PictureBox progressBar, String currentVersion, String snapshotVersion)
        {
            bool threadFinished = false;
            String errors = "";
            Thread thread = new Thread(() =>
            {
                try
                {
                    // Leftover temporary copies are removed first, because File.Copy without
                    // overwrite throws when the target exists.
                    if (File.Exists(DALTARA_RESTORED_INSTALLER_EXE))
                    {
                        File.Delete(DALTARA_RESTORED_INSTALLER_EXE);
                    }
                    if (File.Exists(DALTARA_RESTORED_INSTALLER_MSI))
                    {
                        File.Delete(DALTARA_RESTORED_INSTALLER_MSI);
                    }
                    
                    File.Copy(Path.Combine(m_unzippedRestoreFilesLocation, "INSTALLER", "setup.exe"), DALTARA_RESTORED_INSTALLER_EXE);
                    File.Copy(Path.Combine(m_unzippedRestoreFilesLocation, "INSTALLER", "Setup.msi"), DALTARA_RESTORED_INSTALLER_MSI);

                    if (Directory.Exists(m_unzippedRestoreFilesLocation))
                    {
                        Directory.Delete(m_unzippedRestoreFilesLocation, true);
                    }                    
                    File.WriteAllText(RESTORE_RESULTS_FILE, GetDateAndTime() + "  - Full System Restore of Version: [" + snapshotVersion + "] Over: [" + currentVersion + "] - Completed Successfully.");
                }
                catch (Exception ex)
                {
                    errors = ex.Message;
                }
                finally
                {
                    SetPermissions();
                    threadFinished = true;
                }
            });
            thread.SetApartmentState(ApartmentState.MTA);
            thread.IsBackground = false;
            thread.Start();
            // The first call waits for the worker. By the second call the flag is already true, so
            // it grows the bar one step and then jumps straight to its 15 percent target.
            UpdateProgress(ref threadFinished, 15, "Cleaning up...", 5);
            UpdateProgress(ref threadFinished, 15, "Restarting daltaRa Software...", 5);
            return errors;
        }
        /// <summary>
        /// Same threading pattern as CreateSystemBackup. The worker copies the snapshot's DATA
        /// folder and installs its MSI, and the UI adds 25 percent.
        /// </summary>
        private String Restore_daltaRaSnapshot(ref Label progressLabel, ref PictureBox progressBar, String snapshotVersion)
        {
            bool threadFinished = false;
            String errors = "";
            Thread thread = new Thread(() => {
                errors = RestoreSnapshot(Path.Combine(m_unzippedRestoreFilesLocation, "DATA"));
                threadFinished = true;
            });
            thread.SetApartmentState(ApartmentState.MTA);
            thread.IsBackground = false;
            thread.Start();
            UpdateProgress(ref threadFinished, 25, "Restoring Snapshot " + snapshotVersion + "...");
            return errors;
        }
        /// <summary>
        /// The worker removes the current program and data, and the UI adds 30 percent. Run moves
        /// to the point of no return only when this returns an empty string.
        /// </summary>
        private String DeleteCurrentePrepInstallation(ref Label progressLabel, ref PictureBox progressBar, String currentVersion)
        {
            bool threadFinished = false;
            String errors = "";
            Thread thread = new Thread(() => {
                errors = DeleteCurrentInstallation();
                threadFinished = true;
            });
            thread.SetApartmentState(ApartmentState.MTA);
            thread.IsBackground = false;
            thread.Start();
            UpdateProgress(ref threadFinished, 30, "Removing Current daltaRa Installation " + currentVersion + "...");
            return errors;
        }
        /// <summary>
        /// The captured flag is passed by ref into UpdateProgress. Because the lambda captures the
        /// local, both threads share the same storage, so the UI loop sees when the worker sets it.
        /// </summary>
        private String CreateSystemBackup(ref Label progressLabel, ref PictureBox progressBar)
        {
            bool threadFinished = false;
            String errors = "";
            Thread thread = new Thread(() => {
                errors = CreateBackup();
                threadFinished = true;
            });
            thread.SetApartmentState(ApartmentState.MTA);
            thread.IsBackground = false;
            thread.Start();
            UpdateProgress(ref threadFinished, 15, "Backing Up Important Files...");
            return errors;
        }
        /// <summary>
        /// Repeats until no process with a window title remains apart from this form and Task
        /// Manager. OK checks again. Cancel launches daltaRaApp and exits if it starts; otherwise
        /// the prompt comes back.
        /// </summary>
        private String CheckForRunningProcesses()
        {
            String returnResult = "";
            try
            {
                while (true)
                {
                    Process[] processlist = Process.GetProcesses();
                    string info = "";
                    foreach (Process process in processlist)
                    {
                        if (process.MainWindowTitle.Length > 0 && !process.MainWindowTitle.Contains("daltaRa Restore") && !process.MainWindowTitle.Contains("Task Manager"))
                        {
                            info = info + "   [" + process.Id + "] " + process.ProcessName + "\n";
                        }
                    }
                    if (info == "")
                    {
                        break;
                    }
                    string msg = String.Format("All Running Processes need to be closed before we continue.{0}Save any changes then close the following applications:{0}{0}{1}{0}Once all Processes are closed, click 'OK' to continue.{0}Or click 'Cancel' to back out of restore and return to daltaRa Software.", Environment.NewLine, info);
                    DialogResult result = MessageBox.Show(this, msg, "Running Processes...", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);
                    if (result.ToString() == "Cancel")
                    {
                        RunDaltaraAndExit();
                    }
                }
            }
            catch (Exception ex)
            {
                returnResult = ex.Message;
            }
            return returnResult;
        }
        #region Process Backup & Restore Functions
        /// <summary>
        /// Creates the timestamped backup folder and copies the live data and program folders into
        /// its DATA and DALTARA subfolders. A live folder that does not exist is skipped, and any
        /// exception becomes the returned message.
        /// </summary>
        private String CreateBackup()
        {
            try
            {
                String folderName = this.GetBackupFolderNameAndPath();
                if (Directory.CreateDirectory(folderName) == null)
                {
                    throw new Exception("Error Creating Folder: " + folderName);
                }
                if (Directory.Exists(DATA_DIR))
                {
                    DirectoryCopy(DATA_DIR, Path.Combine(folderName, "DATA"), true);
                }
                if (Directory.Exists(DALTARA_DIR))
                {
                    DirectoryCopy(DALTARA_DIR, Path.Combine(folderName, "DALTARA"), true);
                }
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
            return "";
        }
        /// <summary>
        /// Refuses to start without the backed-up data and the current installer. It then
        /// uninstalls whatever is installed, replaces the data folder with the backup, reinstalls
        /// from DALTARA_CURRENT_INSTALLER_MSI, and deletes the backup. The DALTARA copy is not read
        /// here, because the program folder comes back through the installer.
        /// </summary>
        private String RestoreBackup()
        {
            try
            {
                if (!Directory.Exists(Path.Combine(GetBackupFolderNameAndPath(), "DATA")))
                {
                    return "Rollback Error - The data folder to rollback (revert the restore operation) does not exist or could not be found at: \n" + Path.Combine(GetBackupFolderNameAndPath(), "DATA");
                }
                if (!File.Exists(DALTARA_CURRENT_INSTALLER_MSI))
                {
                    return "Rollback Error - The daltaRa Installer to rollback (revert the restore operation) does not exist or could not be found at: \n" + DALTARA_CURRENT_INSTALLER_MSI;
                }
                if (Directory.Exists(DALTARA_DIR))
                {
                    this.Uninstall();
                }
                if (Directory.Exists(DATA_DIR))
                {
                    Directory.Delete(DATA_DIR, true);
                }

                DirectoryCopy(Path.Combine(GetBackupFolderNameAndPath(), "DATA"), DATA_DIR, true);
                this.Install(DALTARA_CURRENT_INSTALLER_MSI);
                this.DeleteBackupFolder();
            }
            catch (Exception ex)
            {
                return "RestoreBackup() Error: " + ex.Message + "\n";
            }
            return "";
        }
        /// <summary>
        /// Builds the name once and caches it. The hour is shown on a 12-hour clock with a leading
        /// zero, and noon stays 12 while midnight stays 00. For example, 14:07:09 on day 5 of month
        /// 3 gives "daltaRa-RESTORE-BACKUP-5-Mar-&lt;year&gt;-02-07-09-PM" under DRIVE\daltaRa.
        /// </summary>
        private String GetBackupFolderNameAndPath()
        {
            if (m_backupFileAndPath.Length > 0)
            {
                return m_backupFileAndPath;
            }
            DateTime now = DateTime.Now;
            int minusTwelveHours = (now.Hour > 12) ? 12 : 0;
            string hourLeadingZero = (now.Hour - minusTwelveHours) < 10 ? "0" : "";
            string minsLeadingZero = now.Minute < 10 ? "0" : "";
            string secsLeadingZero = now.Second < 10 ? "0" : "";
            string prefix = hourLeadingZero + (now.Hour - minusTwelveHours) + "-" + minsLeadingZero + now.Minute + "-" + secsLeadingZero + now.Second + "-" + (now.Hour > 11 ? "PM" : "AM");
            string suffix = now.Day + "-" + months[now.Month] + "-" + now.Year;
            m_backupFile = BACKUP_RESTORE_TOKEN + suffix + "-" + prefix;

            m_backupFileAndPath = Path.Combine(m_backupPath, m_backupFile);
            return m_backupFileAndPath;
        }
        /// <summary>
        /// Each live folder is removed only if its backup exists. The program is uninstalled only
        /// if the current installer is also present for a rollback. When a live folder is missing,
        /// nothing is required for it.
        /// </summary>
        private String DeleteCurrentInstallation()
        {
            try
            {
                if (Directory.Exists(DALTARA_DIR))
                {
                    if (!File.Exists(DALTARA_CURRENT_INSTALLER_MSI))
                    {
                        return "Error - Current daltaRa Installer Missing: " + DALTARA_CURRENT_INSTALLER_MSI + "This is required in case a rollback is needed.";
                    }
                    if (!Directory.Exists(Path.Combine(GetBackupFolderNameAndPath(), "DALTARA")))
                    {
                        return "Error - Backup Missing: " + Path.Combine(GetBackupFolderNameAndPath(), "DALTARA");
                    }
                    this.Uninstall();
                }
                if (Directory.Exists(DATA_DIR))
                {
                    if (Directory.Exists(Path.Combine(GetBackupFolderNameAndPath(), "DATA")))
                    {
                        Directory.Delete(DATA_DIR, true);
                    }
                    else
                    {
                        return "Error - Backup Missing: " + Path.Combine(GetBackupFolderNameAndPath(), "DATA");
                    }
                }
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
        /// <summary>
        /// DATA_DIR was deleted earlier or never existed, so the non-overwriting copy does not meet
        /// existing files. The Updates folder is removed after the install so that no leftover
        /// update content remains in the program folder.
        /// </summary>
        private String RestoreSnapshot(String sourceLocation_DATA)
        {
            try
            {
                String msiFile = Path.Combine(m_unzippedRestoreFilesLocation, "INSTALLER", "Setup.msi");
                if (!File.Exists(msiFile))
                {
                    return "Error - The daltaRa Installer required does not exist or could not be found: \n" + msiFile;
                }
                DirectoryCopy(sourceLocation_DATA, DATA_DIR, true);
                this.Install(Path.Combine(m_unzippedRestoreFilesLocation, "INSTALLER", "Setup.msi"));
                String updatesFolder = Path.Combine(DALTARA_DIR, "Updates");
                if(Directory.Exists(updatesFolder))
                {
                    Directory.Delete(updatesFolder, true);
                }
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
        /// <summary>
        /// Creates the destination if needed and copies files without overwriting, so an existing
        /// file of the same name throws. It then recurses into subfolders when copySubDirs is true.
        /// Errors during copying are rethrown as plain Exceptions carrying only the message, which
        /// is all that callers use.
        /// </summary>
        private void DirectoryCopy(String sourceDirName, String destDirName, Boolean copySubDirs)
        {
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);
            if (!dir.Exists)
            {
                throw new DirectoryNotFoundException("Source directory does not exist or could not be found: " + sourceDirName);
            }

            DirectoryInfo[] dirs = dir.GetDirectories();

            if (!Directory.Exists(destDirName))
            {
                if (Directory.CreateDirectory(destDirName) == null)
                {
                    throw new Exception("Error Creating Directory: " + destDirName);
                }
            }

            try
            {
                FileInfo[] files = dir.GetFiles();
                foreach (FileInfo file in files)
                {
                    string temppath = Path.Combine(destDirName, file.Name);
                    file.CopyTo(temppath, false);
                }
                if (copySubDirs)
                {
                    foreach (DirectoryInfo subdir in dirs)
                    {
                        string temppath = Path.Combine(destDirName, subdir.Name);
                        DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        private String GetVersionFromManifest(String manifestLocation, String manifestName)
        {
            String returnResult = "";
            char quot = '"';
            char equalsSign = '=';
            char space = ' ';
            try
            {
                if (Directory.Exists(manifestLocation) && File.Exists(Path.Combine(manifestLocation, manifestName)))
                {
                    string[] manifestLines = System.IO.File.ReadAllLines(Path.Combine(manifestLocation, manifestName));
                    for (int i = 0; i < manifestLines.Length; i++)
                    {
                        if (manifestLines[i].Contains("<entryPoint>"))
                        {
                            // Only spaces are trimmed and split on, so the third token must be the
                            // version attribute. A short line, or <entryPoint> on the last line,
                            // throws, and the catch turns that into the rethrown message.
                            returnResult = manifestLines[i + 1].Trim(space).Split(space)[2].Split(equalsSign)[1].Trim(quot);
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("GetLastRunVersionFromManifest() failed..." + ex.Message);
            }
            return returnResult;
        }
        /// <summary>
        /// Writes ui.bat in the working directory and runs it through the shell with the runas
        /// verb, so it asks for elevation and hides its window. It waits for the batch to finish
        /// before deleting it, and the PING adds a pause of about a second before the window
        /// closes.
        /// </summary>
        private void Uninstall()
        {
            try
            {
                string scriptContentUninstall = "@echo on\n" +
                    "wmic product where name=\"daltaRa\" call uninstall\n" +
                    "@echo off\n" +
                    "ECHO UNINSTALL COMPLETE\n" +
                    "PING localhost -n 2 > NUL\n" +
                    "exit\n";
                string scriptFileNameUninstall = "ui.bat";
                StreamWriter sw1 = new StreamWriter(scriptFileNameUninstall);
                sw1.Write(scriptContentUninstall);
                sw1.Flush();
                sw1.Close();
                //Execute script
                ProcessStartInfo startInfoUninstallMsi = new ProcessStartInfo(scriptFileNameUninstall);
                startInfoUninstallMsi.WindowStyle = m_windowStyle;
                startInfoUninstallMsi.UseShellExecute = true;
                startInfoUninstallMsi.Verb = "runas";
                Process procUninstallMsi = null;
                try
                {
                    procUninstallMsi = Process.Start(startInfoUninstallMsi);
                }
                catch (Exception ex)
                {
                    throw new Exception("Error Uninstalling Current daltaRa Software: " + ex.Message);
                }
                // With UseShellExecute, Process.Start can return null when no new process handle
                // is available, and in that case there is nothing to wait on.
                if (procUninstallMsi != null)
                {
                    procUninstallMsi.WaitForExit();
                }
                procUninstallMsi = null;
                File.Delete(scriptFileNameUninstall);
            }
            catch (Exception ex)
            {
                throw new Exception("Error Uninstalling Current daltaRa Software: " + ex.Message);
            }
        }
        /// <summary>
        /// Same script mechanism as Uninstall, and it reuses the name ui.bat. The two never
        /// overlap, because each waits for its batch and deletes it before returning.
        /// </summary>
        private void Install(String msiPathAndFileName)
        {
            try
            {
                // Quotes are removed so they cannot end the quoted argument, and % is doubled so
                // that cmd does not expand it as a variable inside the batch file.
                string safeMsiPath = msiPathAndFileName.Replace("/", "\\").Replace("\"", "").Replace("%", "%%");
                string scriptContentInstall = "@echo on\n" +
                    "wmic product call install true, \"\", \"" + safeMsiPath + "\"\n" +
                    "@echo off\n" +
                    "ECHO INSTALL COMPLETE\n" +
                    "PING localhost -n 2 > NUL\n" +
                    "exit\n";

                string scriptFileNameInstall = "ui.bat";
                StreamWriter sw2 = new StreamWriter(scriptFileNameInstall);
                sw2.Write(scriptContentInstall);
                sw2.Flush();
                sw2.Close();

                //Execute script
                ProcessStartInfo startInfoInstallMsi = new ProcessStartInfo(scriptFileNameInstall);
                startInfoInstallMsi.WindowStyle = m_windowStyle;
                startInfoInstallMsi.UseShellExecute = true;
                startInfoInstallMsi.Verb = "runas";
                Process procInstallMsi = null;
                try
                {
                    procInstallMsi = Process.Start(startInfoInstallMsi);
                }
                catch (Exception ex)
                {
                    throw new Exception("Error Installing Snapshot daltaRa Software: " + ex.Message);
                }
                if (procInstallMsi != null)
                {
                    procInstallMsi.WaitForExit();
                }
                procInstallMsi = null;
                File.Delete(scriptFileNameInstall);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        /// <summary>
        /// Runs subinacl from C:\daltaRa through an elevated, hidden perm.bat. It grants the Users
        /// group access on the ProgramData daltaRa tree and on the installed Updates folder.
        /// </summary>
        private void SetPermissions()
        {
            try
            {
                string scriptContentPermissions = "@echo on\n" +
                    "C:\\daltaRa\\subinacl.exe /subdirectories C:\\ProgramData\\daltaRa\\* /grant=Users=C >NUL\n" +
                    "C:\\daltaRa\\subinacl.exe /subdirectories \"C:\\Program Files (x86)\\daltaRa\\Updates\\*\" /grant=Users=RX >NUL\n" +
                    "@echo off\n" +
                    "ECHO SET PERMISSIONS COMPLETE\n" +
                    "PING localhost -n 2 > NUL\n" +
                    "exit\n";
                string scriptFileNamePermissions = "perm.bat";
                StreamWriter sw3 = new StreamWriter(scriptFileNamePermissions);
                sw3.Write(scriptContentPermissions);
                sw3.Flush();
                sw3.Close();
                //Execute script
                ProcessStartInfo startInfoPermissions = new ProcessStartInfo(scriptFileNamePermissions);
                startInfoPermissions.WindowStyle = m_windowStyle;
                startInfoPermissions.UseShellExecute = true;
                startInfoPermissions.Verb = "runas";
                Process procPermissions = null;
                try
                {
                    procPermissions = Process.Start(startInfoPermissions);
                }
                catch (Exception ex)
                {
                    throw new Exception("Error setting Permissions on c:/ProgramData/daltaRa/* OR C:/Program Files (x86)/daltaRa/Updates/*: " + ex.Message);
                }
                if (procPermissions != null)
                {
                    procPermissions.WaitForExit();
                }
                procPermissions = null;
                File.Delete(scriptFileNamePermissions);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        /// <summary>
        /// Starts the installed application, then checks for a process named daltaRaApp up to 20
        /// times, 50 ms apart, which is about one second. When it is found, the method writes any
        /// pending log, promotes or drops the staged installers, and ends this process; otherwise
        /// it returns a message.
        /// </summary>
        private String RunDaltaraAndExit(bool rollingBack = false)
        {
            String daltaraExePath = Path.Combine(DALTARA_DIR, "daltaRaApp.exe");
            try
            {
                Process.Start(daltaraExePath);
            }
            catch
            {
                return "Could not start: daltaRaApp.exe";
            }
            int countDown = 20;
            while (countDown > 0)
            {
                Thread.Sleep(50);
                if (Process.GetProcessesByName("daltaRaApp").Length > 0)
                {
                    // A non-empty log means a rollback is in progress, so the log is written here
                    // because Exit stops Run from doing it.
                    if (m_log_file.Length > 0)
                    {
                        DeleteBackupFolder();
                        File.WriteAllText(LOG_FILE, GetDateAndTime() + "  -  " + m_log_file);
                    }
                    Copy_MSI_To_Current(rollingBack);
                    Environment.Exit(0);
                }
                countDown--;
            }
            return "Could not start: daltaRaApp.exe";
        }
        /// <summary>
        /// On success, the restored installers replace the current ones and the restored version is
        /// recorded, so the next rollback reinstalls this version. In either case the temporary
        /// copies are deleted.
        /// </summary>
        private void Copy_MSI_To_Current(bool rollingBack)
        {
            if (!rollingBack)
            {
                if (File.Exists(DALTARA_RESTORED_INSTALLER_EXE))
                {
                    if (File.Exists(DALTARA_CURRENT_INSTALLER_EXE))
                        File.Delete(DALTARA_CURRENT_INSTALLER_EXE);
                    File.Copy(DALTARA_RESTORED_INSTALLER_EXE, DALTARA_CURRENT_INSTALLER_EXE);
                }
                if (File.Exists(DALTARA_RESTORED_INSTALLER_MSI))
                {
                    if (File.Exists(DALTARA_CURRENT_INSTALLER_MSI))
                        File.Delete(DALTARA_CURRENT_INSTALLER_MSI);
                    File.Copy(DALTARA_RESTORED_INSTALLER_MSI, DALTARA_CURRENT_INSTALLER_MSI);
                }
                File.WriteAllText(MSI_VERSION_FILE, m_versionToRestore);
            }

            if (File.Exists(DALTARA_RESTORED_INSTALLER_EXE))
            {
                File.Delete(DALTARA_RESTORED_INSTALLER_EXE);
            }
            if (File.Exists(DALTARA_RESTORED_INSTALLER_MSI))
            {
                File.Delete(DALTARA_RESTORED_INSTALLER_MSI);
            }
        }
        #endregion
        #region Process Bar
        /// <summary>
        /// Grows the bar by one increment per iteration, up to percentageToAdd times, with
        /// updateSpeed ms and a DoEvents call between steps. It ends early when the bar is full or
        /// when the worker has finished, in which case the bar jumps to the step's target.
        /// Otherwise it keeps pumping messages after the loop until the flag is set.
        /// </summary>
        public void UpdateProgress(ref bool threadFinished, int percentageToAdd, String info = "", int updateSpeed = 10)
        {
            // The end point for this step. For example, with the bar at 120 px, an increment of 8
            // and 30 percent to add, the target is 360.
            int percentage = this.progressBar.Width + percentageToAdd * m_progressBarIncrement;  // This is where we are going to be after 0-->->forward-->updateSpeed miliseconds
            for (int i = 1; i <= percentageToAdd; i++)
            {
                this.progressBar.Width = this.progressBar.Width + this.progressBarBorder.Width / 100;
                this.progressBar.Update();
                this.progressBar.Refresh();
                if (this.progressBar.Width >= this.progressBarBorder.Width)
                {
                    this.progressBar.Width = this.progressBarBorder.Width;
                    this.progressBar.Update();
                    this.progressBar.Refresh();
                    this.progressLabel.Text = "100% Complete... [Finished]";
                    this.progressLabel.Update();
                    this.progressLabel.Refresh();
                    this.Update();

                    return; // <-- Finished
                }
                else
                {
                    // Computed from the actual widths, so 120 of 800 px is shown as 15%.
                    float progressPercentage = ((float)this.progressBar.Width) / ((float)this.progressBarBorder.Width) * 100.0F;
                    this.progressLabel.Text = ((int)progressPercentage) + "% Complete... [" + info + "]";
                    this.progressLabel.Update();
                    this.progressLabel.Refresh();
                    this.Update();
                }
                if (threadFinished && this.progressBar.Width < percentage)
                {
                    // if the thread was quick...update the progress bar to where it should be when it started
                    this.progressBar.Width = percentage;
                    this.progressBar.Update();
                    this.progressBar.Refresh();
                    float progressPercentage = ((float)this.progressBar.Width) / ((float)this.progressBarBorder.Width) * 100.0F;
                    this.progressLabel.Text = ((int)progressPercentage) + "% Complete... [" + info + "]";
                    this.progressLabel.Update();
                    this.progressLabel.Refresh();
                    this.Update();

                    return; // <-- Thread was faster than main...Finished
                }
                this.Update();
                Thread.Sleep(updateSpeed);
                Application.DoEvents();
            }
            // If the animation has run out before the worker finishes, the form keeps handling
            // messages and waits here.
            do
            {
                this.Update();
                Thread.Sleep(updateSpeed);
                Application.DoEvents();
            } while (!threadFinished); // <-- main was faster than thread...let the thread finish
        }
        #endregion
    }
}
