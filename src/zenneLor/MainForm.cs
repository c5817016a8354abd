using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using System.IO.Compression;
using System.IO;
using System.Timers;

namespace zenneLor
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// The program's data folder (C:/ProgramData/daltaRa on Windows), with '/' separators as
        /// the paths below are split on '/'.
        /// </summary>
        private static readonly string PROGRAM_DATA = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "daltaRa").Replace('\\', '/');
        /// <summary>
        /// The trailing space separates the prefix from the date part, which is appended later as
        /// "&lt;year&gt; Mon dd.txt".
        /// </summary>
        private static readonly string DEBUG_FILE = PROGRAM_DATA + "/Debug/Debug ";
        private static readonly string COMMAND_DEBUG_FILE = PROGRAM_DATA + "/Debug/Commands/DebugCommands ";
        private static readonly string COMMAND_DEBUG_RAW_FILE = PROGRAM_DATA + "/Debug/Commands/DebugCommandsRaw ";
        private static readonly string AUDIT_FILE = PROGRAM_DATA + "/Audit/Audit ";
        private static readonly string DATABASE_FILE = PROGRAM_DATA + "/Database/daltaRa.sdf";
        private static readonly string DATABASE_FILE_REPORTS = PROGRAM_DATA + "/Reports/WFRunDataBase.sdf";
        private static readonly string RUN_FILE = PROGRAM_DATA + "/Debug/RunData.txt";
        private static readonly string DB_ERRORS_FILE = PROGRAM_DATA + "/Debug/DatabaseErrorLog.txt";

        private static readonly string WORKFLOWS_DIR = PROGRAM_DATA + "/Workflows";
        private static readonly string CALIBRATION_DIR = PROGRAM_DATA + "/CalibrationData";
        private static readonly string ACCESSORIES_DIR = PROGRAM_DATA + "/Data/Accessories";
        private static readonly string INIT_DATA_FILE = PROGRAM_DATA + "/Debug/InitData.txt";
        private static readonly string SETTINGS_DIR = PROGRAM_DATA + "/Data/Settings";
        private static readonly string RACK_CLASSES_DIR = PROGRAM_DATA + "/Data/RackClasses";
        private static readonly string TOOL_CLASSES_DIR = PROGRAM_DATA + "/Data/ToolClasses";
        private static readonly string SUB_TOOL_CLASSES_DIR = PROGRAM_DATA + "/Data/SubToolClasses";
        /// <summary>
        /// Trailing space for the same reason; the day's output is named after the prefix plus the
        /// date part.
        /// </summary>
        private static readonly string OUTPUT_DIR = PROGRAM_DATA + "/Output/Workflow Output ";

        private const string DEBUG_DATA_ADDITION_TO_FOLDER_NAME = "-DEBUG-DALTARA";
        private const string LOG_ERROR_SEPERATOR = "\n";

        private bool inProgress = false;

        private string currentChosenDate = "";
        /// <summary>
        /// The package folder and zip are created here. The installer logs are also read from this
        /// directory.
        /// </summary>
        private string packagedContentsPath = (Path.GetPathRoot(AppDomain.CurrentDomain.BaseDirectory) + "daltaRa").Replace('\\', '/');
        private string version = "daltaRa Debug Packager v0.56";
        private bool includeWorkflows = true;

        private System.Windows.Forms.Timer timeStrUpdater;

        private string log_file = "";

        public MainForm()
        {
            InitializeComponent();
            Setup();
        }

        private void Setup()
        {
            // set title
            this.Text = version;
            // set chosen date
            UpdateChosenDate();
            
            // progress bar setup
            progressBar.SetBounds(10, this.Bounds.Height - 68, this.Bounds.Width - 36, 20);
            progressBar.ForeColor = System.Drawing.Color.Green;
            progressBar.BackColor = System.Drawing.Color.Snow;
            progressBar.Style = ProgressBarStyle.Continuous;
            progressBar.Visible = true;
            progressBar.Update();
            // label for percentage go in progress bar
            percentageLabel.Text = "";
            percentageLabel.BackColor = System.Drawing.Color.Transparent;
            percentageLabel.SetBounds(210, progressBar.Bounds.Y - 16, this.Bounds.Width / 2, 5);
            percentageLabel.Visible = true;

            StartUpdateTimeStringTimer();
        }

        private void StartUpdateTimeStringTimer()
        {
            if (timeStrUpdater != null)
            {
                timeStrUpdater = null;
            }
            timeStrUpdater = new System.Windows.Forms.Timer();
            timeStrUpdater.Tick += new EventHandler(UpdateTimeStringOnButton);
            timeStrUpdater.Interval = 1000;
            timeStrUpdater.Start();
        }

        private void StopUpdateTimeStringTimer()
        {
            if (timeStrUpdater != null)
            {
                timeStrUpdater.Stop();
                timeStrUpdater = null;
            }
        }

        private void UpdateTimeStringOnButton(object sender, EventArgs e)
        {
            UpdateChosenDate();
        }

        private void UpdateChosenDate()
        {
            // Refreshed every second by the timer so the shown name matches the folder a click
            // would create, down to the second.
            GetAllDebugDataButton.Text = "ZIP TO:\n" + packagedContentsPath + "/" + GetDate() + DEBUG_DATA_ADDITION_TO_FOLDER_NAME;
        }

        private string GetDate()
        {
            // dateTimePicker1.Value gives the date from the DateTimePicker
            DateTime chosenDate = dateTimePicker1.Value;
            DateTime currentTime = DateTime.Now;
            // Also stores the result in currentChosenDate, which the packaging step splits later.
            // The day comes from the picker and the time from the clock. For example, day 7 of
            // March at 14:05:09 gives "07-Mar-<year>-14-05-09-PM". The hour stays on a 24-hour
            // clock, and "{1:00}" has no effect on the month text.
            return currentChosenDate = String.Format("{0:00}-{1:00}-{2}-{3:00}-{4:00}-{5:00}-{6}", chosenDate.Day, GetMonthAsString(chosenDate.Month), chosenDate.Year, currentTime.Hour, currentTime.Minute, currentTime.Second, currentTime.Hour > 11 ? "PM" : "AM");
        }

        private string GetMonthAsString(int month)
        {
            switch (month)
            {
                case 1:
                    return "Jan";
                case 2:
                    return "Feb";
                case 3:
                    return "Mar";
                case 4:
                    return "Apr";
                case 5:
                    return "May";
                case 6:
                    return "Jun";
                case 7:
                    return "Jul";
                case 8:
                    return "Aug";
                case 9:
                    return "Sep";
                case 10:
                    return "Oct";
                case 11:
                    return "Nov";
                case 12:
                    return "Dec";
                default:
                    return "";
            }
        }

        private void dateTimePicker1_ValueChanged(object sender, EventArgs e)
        {
            // Mono's picker raises no CloseUp: a date picked is checked here.
            dateTimePicker1_CloseUp(sender, e);
        }

        // this is the function that is called when the calendar closes and the date is changed in anyway
        private void dateTimePicker1_CloseUp(object sender, EventArgs e)
        {
            DateTime chosenDate = dateTimePicker1.Value;
            DateTime currentTime = DateTime.Now;
            
            // catches if date is greater than the current date, future dates are not valid
            if (chosenDate > currentTime)
            {
                // show error for future date
                MessageBox.Show(this, "Selected date cannot be a future date!", "Date Selection Error", MessageBoxButtons.OK);
                // The button text catches up on the next timer tick.
                dateTimePicker1.Value = currentTime;
            }
            else
            {
                StopUpdateTimeStringTimer();
                UpdateChosenDate();
                StartUpdateTimeStringTimer();
            }
        }

        // primary function in program
        // this function takes the date from the date picker and retrives all the debug data from that day and copies it to a new folder
        private void GetAllDebugDataButton_Click(object sender, EventArgs e)
        {
            // only run the function if its not already in progress
            if (!inProgress)
            {
                inProgress = true;

                // Keeps a timer tick from rewriting currentChosenDate while the paths for this run
                // are built from it.
                StopUpdateTimeStringTimer();

                // The name includes the current time to the second, so each run gets its own
                // folder and zip.
                string folderName = packagedContentsPath + "/" + GetDate() + DEBUG_DATA_ADDITION_TO_FOLDER_NAME;
                // create folder names
                DirectoryInfo parentFolder = Directory.CreateDirectory(folderName);

                if (parentFolder == null)
                {
                    MessageBox.Show("Error creating folder:\n" + folderName);
                    StartUpdateTimeStringTimer();
                    return;
                }

                // turn on percentage and progress bar
                percentageLabel.Visible = true;
                progressBar.Visible = true;
                progressBar.Show();
                this.Text = "Please Wait...";

                // Depends on GetDate having just run at the start of this handler. It reorders the
                // fields as year, month, day: "07-Mar-<year>-..." becomes "<year> Mar 07.txt".
                // This matches the daily file names built from the path constants.
                string fileDate = currentChosenDate.Split('-')[2] + " " + currentChosenDate.Split('-')[1] + " " + currentChosenDate.Split('-')[0] + ".txt";

                string databaseFolderName = folderName + "/DB";

                // Keeps only the part after the last '/', so the day's file lands directly in the
                // package folder under its own name. This works only because the constants use
                // '/'.
                string debugFileName = folderName + "/" + (DEBUG_FILE + fileDate).Split('/')[(DEBUG_FILE + fileDate).Split('/').Length - 1];
                string commandDebugFileName = folderName + "/" + (COMMAND_DEBUG_FILE + fileDate).Split('/')[(COMMAND_DEBUG_FILE + fileDate).Split('/').Length - 1];
                string commandDebugRawFileName = folderName + "/" + (COMMAND_DEBUG_RAW_FILE + fileDate).Split('/')[(COMMAND_DEBUG_RAW_FILE + fileDate).Split('/').Length - 1];
                string auditFileName = folderName + "/" + (AUDIT_FILE + fileDate).Split('/')[(AUDIT_FILE + fileDate).Split('/').Length - 1];
                string databaseFileName = databaseFolderName + "/" + DATABASE_FILE.Split('/')[DATABASE_FILE.Split('/').Length - 1];
                string databaseReportsFileName = databaseFolderName + "/" + DATABASE_FILE_REPORTS.Split('/')[DATABASE_FILE_REPORTS.Split('/').Length - 1];
                string runFileName = folderName + "/" + RUN_FILE.Split('/')[RUN_FILE.Split('/').Length - 1];
                string dbErrorsFileName = folderName + "/" + DB_ERRORS_FILE.Split('/')[DB_ERRORS_FILE.Split('/').Length - 1];
                string outputFolder = folderName + "/" + OUTPUT_DIR.Split('/')[OUTPUT_DIR.Split('/').Length - 1] + fileDate;

                string initDataFileName = folderName + "/" + INIT_DATA_FILE.Split('/')[INIT_DATA_FILE.Split('/').Length - 1];

                string installerLogsFolderName = folderName + "/InstallerLogs";

                Copy(OUTPUT_DIR + fileDate, outputFolder);
                UpdatePercentageLabel(5);

                // copy the init data file last modified time file
                Copy(INIT_DATA_FILE, initDataFileName);
                UpdatePercentageLabel(10);
                
                // copy debug
                Copy(DEBUG_FILE + fileDate, debugFileName);
                UpdatePercentageLabel(10);
                
                // copy command debug
                Copy(COMMAND_DEBUG_FILE + fileDate, commandDebugFileName);
                Copy(COMMAND_DEBUG_RAW_FILE + fileDate, commandDebugRawFileName);
                UpdatePercentageLabel(5);
                
                // copy audit file
                Copy(AUDIT_FILE + fileDate, auditFileName);
                UpdatePercentageLabel(6);

                // create the database folder before copying inside of it
                System.IO.Directory.CreateDirectory(databaseFolderName);

                // copy database
                Copy(DATABASE_FILE, databaseFileName);
                UpdatePercentageLabel(4);

                Copy(DATABASE_FILE_REPORTS, databaseReportsFileName);
                UpdatePercentageLabel(8);

                // copy Run file that logs opening times for app
                Copy(RUN_FILE, runFileName);
                UpdatePercentageLabel(7);

                // copy file that logs database errors
                Copy(DB_ERRORS_FILE, dbErrorsFileName);

                // create folder for installer logs
                try
                {
                    System.IO.Directory.CreateDirectory(installerLogsFolderName);

                    // Process the list of files found in the directory.
                    string[] fileEntries = System.IO.Directory.GetFiles(packagedContentsPath);
                    for (int i = 0; i < fileEntries.Count(); i++)
                        if (fileEntries[i].Contains("InstallerLog_"))
                            Copy(fileEntries[i], installerLogsFolderName + "/" + Path.GetFileName(fileEntries[i]));
                }
                catch (Exception ex)
                {
                    // One exception here ends the loop, so the remaining installer logs are
                    // skipped and only the message is recorded.
                    log_file += ex.Message + LOG_ERROR_SEPERATOR;
                }
                UpdatePercentageLabel(10);


                if (includeWorkflows)
                {
                    // copySubDirs is false, so only top-level files are copied. An empty result
                    // means success.
                    string dir_copy_log_fine = DirectoryCopy(WORKFLOWS_DIR, folderName + "/Workflows", false);
                    log_file += dir_copy_log_fine.Length > 0 ? dir_copy_log_fine + LOG_ERROR_SEPERATOR : "";
                }
                UpdatePercentageLabel(5);
                // copy settings
                string dir_copy_log_fine2 = DirectoryCopy(SETTINGS_DIR, folderName + "/Settings", false);
                log_file += dir_copy_log_fine2.Length > 0 ? dir_copy_log_fine2 + LOG_ERROR_SEPERATOR : "";

                // copy accessories
                string dir_copy_log_fine3 = DirectoryCopy(ACCESSORIES_DIR, folderName + "/Accessories", false);
                log_file += dir_copy_log_fine3.Length > 0 ? dir_copy_log_fine3 + LOG_ERROR_SEPERATOR : "";

                // Checks the source folder, not the copy. Exactly one file passes even if it is
                // not AccData.accs.
                this.validateAccessoriesDirectory();

                UpdatePercentageLabel(5);

                // copy rack classes folder
                string dir_copy_log_fine4 = DirectoryCopy(RACK_CLASSES_DIR, folderName + "/RackClasses", false);
                log_file += dir_copy_log_fine4.Length > 0 ? dir_copy_log_fine4 + LOG_ERROR_SEPERATOR : "";

                UpdatePercentageLabel(5);

                // copy tool classes
                string dir_copy_log_fine5 = DirectoryCopy(TOOL_CLASSES_DIR, folderName + "/ToolClasses", false);
                log_file += dir_copy_log_fine5.Length > 0 ? dir_copy_log_fine5 + LOG_ERROR_SEPERATOR : "";
                // copy sub tool classes
                string dir_copy_log_fine5_1 = DirectoryCopy(SUB_TOOL_CLASSES_DIR, folderName + "/SubToolClasses", false);
                log_file += dir_copy_log_fine5_1.Length > 0 ? dir_copy_log_fine5_1 + LOG_ERROR_SEPERATOR : "";

                UpdatePercentageLabel(10);

                // copy calibration
                string log_fine = DirectoryCopy(CALIBRATION_DIR, folderName + "/Calibration", false);
                log_file += log_fine.Length > 0 ? log_fine + LOG_ERROR_SEPERATOR : "";

                // write log file
                System.IO.File.WriteAllText(@folderName + "/LOG.txt", log_file);
                log_file = "";

                // Compress all files from that day
                CompressFiles(folderName, folderName + ".zip");
                bool zipCreated = File.Exists(folderName + ".zip");
                UpdatePercentageLabel(5);

                // delete all files from the parent folder, keep only the .zip package
                if (zipCreated) foreach (FileInfo file in parentFolder.GetFiles()) file.Delete();

                // Delete the file that was seperatly stored in the workflows folder
                if (zipCreated && includeWorkflows && System.IO.Directory.Exists(folderName + "/Workflows"))
                {
                    string[] entries = System.IO.Directory.GetFiles(folderName + "/Workflows");
                    for (int i = 0; i < entries.Count(); i++) System.IO.File.Delete(entries[i]);
                }

                // clean up file handles
                parentFolder = null;

                // recursivly delete files that were left behind
                DirectoryInfo oldDirectory = new DirectoryInfo(folderName);
                // The ReadOnly attribute is cleared before the recursive delete of whatever
                // remains.
                if (zipCreated && oldDirectory != null) { oldDirectory.Attributes = oldDirectory.Attributes & ~FileAttributes.ReadOnly; oldDirectory.Delete(true); }
                UpdatePercentageLabel(5);

                // delay thread for 200ms then reset the progress bar
                Thread.Sleep(200);
                progressBar.Value = 0;
                percentageLabel.Text = "";
                this.Text = version;

                // open file explorer to the location of the file
                System.Diagnostics.Process.Start(packagedContentsPath);

                StartUpdateTimeStringTimer();

                // Cleared only at the end, so clicks during a run are ignored.
                inProgress = false;
            }
        }

        // function to update the progress bar with a % and change the label text
        private void UpdatePercentageLabel(int percentageToAdd) {
            // The increments in the click handler add up to exactly 100, the bar's default
            // Maximum. Setting Value past Maximum throws, so adding or changing a step means
            // rebalancing the others.
            progressBar.Value += percentageToAdd;
            percentageLabel.Text = Convert.ToString(progressBar.Value) + "% Complete...";
            // The whole package is built on the UI thread without pumping messages. Update forces
            // a repaint, and the short sleep keeps each step visible.
            percentageLabel.Update();
            Thread.Sleep(50);
        }


        // function to compress file
        // @param foldersPath: string; tells what file to read from
        // @param compressedFileName: string; tells what to compress the foldersPath to
        private void CompressFiles(string foldersPath, string compressedFileName)
        {
            try
            {
                // if the compressed file already exist delete it
                if (File.Exists(compressedFileName))
                {
                    // CreateFromDirectory throws if the destination already exists, so an old zip
                    // is removed first.
                    File.Delete(compressedFileName);
                }

                ZipFile.CreateFromDirectory(foldersPath, compressedFileName);
            }
            catch (Exception e)
            {
                // No separator is appended after this message.
                log_file += e.Message;
                MessageBox.Show("Error creating zip:\n" + e.Message);
                Delete(compressedFileName);
            }
        }

        // function to decompress file
        // @param compressedFileName: string; tells what file to decompress from, ex "C:/Chosen_File.zip"
        // @param outFileName: string; tells what file to decompress to, can be a direcotry, ex "C:/ProgramData/daltaRa"
        private void ExtractFiles(string compressedFileName, string outFileName)
        {
            ZipFile.ExtractToDirectory(compressedFileName, outFileName);
        }

        // function to copy one file and place it into another
        // @param source: string; the file to copy and place
        // @param destination: string; the path with the file name for which to place the file to
        private void Copy(string source, string destination) {
            try {
                // Overwrite is off, so an existing destination throws. A missing source, such as a
                // day with no log, is recorded and the run continues.
                File.Copy(source, destination);
            }
            catch (Exception e) {
                log_file += e.Message + LOG_ERROR_SEPERATOR;
            }
        }

        // function to delete one file at a time
        // @param file: string; the file to delete with its path
        private void Delete(string file) {
            try {
                File.Delete(file);
            }
            catch (Exception e) {
                log_file += e.Message;
            }
        }

        private void validateAccessoriesDirectory()
        {
            DirectoryInfo d = new DirectoryInfo(ACCESSORIES_DIR);
            FileInfo[] files = d.Exists ? d.GetFiles() : new FileInfo[0];

            if (files.Length == 0)
            {
                // Logged when the folder is missing or empty.
                log_file += ACCESSORIES_DIR + "/AccData.accs file is missing!" + LOG_ERROR_SEPERATOR;
                return;
            }
            else if (files.Length > 1)
            {
                string msg = "Multiple files were found in Accessories folder!" + LOG_ERROR_SEPERATOR;
                bool foundAccData = false;

                foreach (FileInfo file in files)
                {
                    msg += "  " + file.Name + LOG_ERROR_SEPERATOR;
                    if (file.Name == "AccData.accs")
                    {
                        foundAccData = true;
                    }
                }
                // Blank line after the file list.
                msg += "\n";

                if (!foundAccData)
                {
                    msg += "AccData.accs file is missing!" + LOG_ERROR_SEPERATOR;
                }

                log_file += msg;
            }
        }

        /// <summary>
        /// Returns an empty string on success, or the first error message. A failure stops the copy
        /// of any remaining files. Existing destination files are not overwritten, so they count as
        /// errors.
        /// </summary>
        private static string DirectoryCopy(string sourceDirName, string destDirName, bool copySubDirs)
        {
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);

            // A missing source is reported as text rather than thrown, so the caller can append it
            // to the log.
            if (!dir.Exists)
            {
                return "Source directory does not exist or could not be found: " + sourceDirName;
            }
            try
            {
                DirectoryInfo[] dirs = dir.GetDirectories();

                // If the destination directory doesn't exist, create it. 
                if (!Directory.Exists(destDirName))
                {
                    Directory.CreateDirectory(destDirName);
                }

                // Get the files in the directory and copy them to the new location.
                FileInfo[] files = dir.GetFiles();
                foreach (FileInfo file in files)
                {
                    string temppath = Path.Combine(destDirName, file.Name);
                    file.CopyTo(temppath, false);
                }

                // If copying subdirectories, copy them and their contents to new location. 
                if (copySubDirs)
                {
                    foreach (DirectoryInfo subdir in dirs)
                    {
                        string temppath = Path.Combine(destDirName, subdir.Name);
                        DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                    }
                }
            }
            catch (Exception e)
            {
                return e.Message;
            }

            return "";
        }

        private void getWorkflowsCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // Flips the flag instead of reading Checked. It starts true to match the box, which
            // the designer sets to checked.
            includeWorkflows = !includeWorkflows;
        }
    }
}
