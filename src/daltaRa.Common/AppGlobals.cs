using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace daltaRa.Common
{
    /// <summary>
    /// Program-wide state shared by the screens, the run thread, the tasks and the commands, with
    /// the small helpers that go with it. The main program imports it as daltaRa.Common.AppGlobals.
    /// </summary>
    public static partial class AppGlobals
    {
        #region Messages

        public const string ASPIRATION_NEEDLE_NOTFOUND = "The aspiration needle was not found.";
        public const string BUMPER_WHILE_WAIT_FOR_DONE = "[BUMPER:]The bumper was hit while waiting for the instrument.";
        public const string COMMS_INTERRUPTED_MSG = "Communication with the instrument was interrupted.";
        public const string INSUFFICIENT_REAGENT_FOR_ALIQUOTS = "Insufficient reagent for the aliquots.";
        public const string MOVE_TIMEOUT = "Move timed out";
        public const string RACK_INTERFERENCE = "Rack interference";
        public const string OFFLINE_MODE_UNAVAILABLE = "This function is not available in Offline Mode.";
        public const string REGISTERED_TOOL_REQUIRED = "A registered tool of up to {0}uL is required ({1}).";
        public const string MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL = "Unidirectional";
        public const string MICRO_SPE_FLOW_MODE_BIDIRECTIONAL = "Bidirectional";

        public static readonly string MANUAL_TOOL_RELEASE_GUIDE = "Manual Tool Release" + Environment.NewLine + Environment.NewLine
            + "Hold the tool, press the tool release and lift the tool off the mount.";
        public static readonly string MANUAL_TOOL_RELEASE_GUIDE_PARTIALLY_ENGADED = "The tool is only partially engaged." + Environment.NewLine + Environment.NewLine
            + MANUAL_TOOL_RELEASE_GUIDE;

        /// <summary>
        /// [0] is the text that marks the barcode question in a recovery message, [1] the error
        /// raised when it cannot be settled.
        /// </summary>
        public static readonly string[] BARCODE_DILEMA_MSG = { "Barcode", "The barcode of the rack could not be settled." };

        /// <summary>
        /// Double quotes that open and close a quoted value in a message.
        /// </summary>
        public const string O_DQ = "\u201C";
        public const string C_DQ = "\u201D";

        /// <summary>
        /// Exit code asking the launcher to start the program again after a display change.
        /// </summary>
        public const int ENV_EXIT_CODE___DISPLAY_SETTINGS_CHANGE_REQUIRED_RESTART = 3;

        #endregion

        #region Versions and instrument

        public static string softwareVersionNumber = string.Empty;
        public static string softwareVersionSemanticFormat = string.Empty;
        public static string softwareVersionCustomString = string.Empty;

        /// <summary>
        /// The version of the previous run (the LastRunSoftwareVersion setting); empty on a first
        /// run. SystemInfo compares it with softwareVersionNumber.
        /// </summary>
        public static string lastRunSoftwareVersionNumber = string.Empty;

        public static string firmwareVersion = string.Empty;
        public static string serialNumber = string.Empty;
        public static string SurfaceSerialNo = string.Empty;

        /// <summary>
        /// Main and sub board firmware versions of the connected instrument, as integers.
        /// </summary>
        public static int CURRENT_MAIN_FIRMWARE_VERSION = 0;
        public static int CURRENT_SUB_FIRMWARE_VERSION = 0;

        /// <summary>
        /// Workflows saved before this version hold SPEmx rack positions that are shifted on load.
        /// </summary>
        public static readonly Version SPEMX_RACKPOSITION_CUTOFF_VERSION = new Version(1, 0, 0, 0);

        public static readonly float SET_SAMPLE_VOLUME_MEASURED_VALUE_DEVIATION = 0.1f;

        /// <summary>
        /// The times of day a scheduled start can take, as the keypad shows them.
        /// </summary>
        public const string SCHEDULER_TIME_ENTRY_RANGE = "00:00 - 23:59";

        public static string commsFault = string.Empty;
        public static int maxReconnectAttempts = 3;

        /// <summary>
        /// Reads the main and sub numbers of a firmware version text such as "1-57", "1.57", "V1.57" or
        /// "1-57:2-01" (main board first). Parts that are not numbers leave the values as they are.
        /// </summary>
        public static void GetMainFirmwareVersionsAsIntegers(string version, ref int mainVersion, ref int subVersion)
        {
            if (string.IsNullOrEmpty(version)) return;
            string main = version.Split(':')[0].Trim();
            int start = 0;
            while (start < main.Length && !char.IsDigit(main[start])) start++;
            string[] parts = main.Substring(start).Split('.', '-');
            int value;
            if (parts.Length > 0 && int.TryParse(parts[0], out value)) mainVersion = value;
            if (parts.Length > 1 && int.TryParse(new string(parts[1].TakeWhile(char.IsDigit).ToArray()), out value)) subVersion = value;
        }

        /// <summary>
        /// "Version 1.2.3" from the assembly's version (with the custom text after it), or the bare
        /// number without withPrefix.
        /// </summary>
        public static string GetSoftwareVersion(Assembly assembly, string customString, bool withPrefix)
        {
            Version v = assembly.GetName().Version;
            string text = string.Format("{0}.{1}.{2}", v.Major, v.Minor, v.Build);
            if (!string.IsNullOrEmpty(customString)) text += " " + customString;
            return withPrefix ? "Version " + text : text;
        }

        #endregion

        #region Company

        /// <summary>
        /// Names the program shows, taken from the program's assembly by SetCompanyInfo.
        /// </summary>
        public class CompanyDetails
        {
            public string ApplicationName = "daltaRa";
            public string CompanyName = "daltaRa Pty Ltd";
        }

        public static CompanyDetails CompanyInfo = new CompanyDetails();

        public static void SetCompanyInfo()
        {
            Assembly assembly = Assembly.GetEntryAssembly();
            if (assembly == null) return;
            var product = (AssemblyProductAttribute)Attribute.GetCustomAttribute(assembly, typeof(AssemblyProductAttribute));
            var company = (AssemblyCompanyAttribute)Attribute.GetCustomAttribute(assembly, typeof(AssemblyCompanyAttribute));
            if (product != null && product.Product.Trim() != string.Empty) CompanyInfo.ApplicationName = product.Product;
            if (company != null && company.Company.Trim() != string.Empty) CompanyInfo.CompanyName = company.Company;
        }

        /// <summary>
        /// The logo in the Images data folder (AppLogo.png), or null to use the built-in one.
        /// </summary>
        public static Image GetAppLogo
        {
            get
            {
                string file = Path.Combine(daltaRaSpecialFolders.ImagesFolder, "AppLogo.png");
                return File.Exists(file) ? Image.FromFile(file) : null;
            }
        }

        #endregion

        #region Screens

        public static Form ActiveForm;
        public static Form BaseForm;
        public static object ActiveForm_AsObject
        {
            get { return ActiveForm; }
        }

        public static string MyActiveForm = string.Empty;
        public static string MyActiveTask = string.Empty;
        public static string MyActiveCommand = string.Empty;
        public static Cursor CursorType
        {
            get { return Cursors.Default; }
        }

        public static bool splashScreenShowing = false;
        public static bool fullScreenNotAvailable = false;
        public static bool userMenuRestricted = false;
        public static bool fromInstructionsViewer = false;

        /// <summary>
        /// Size and scale of the program's page on this screen.
        /// </summary>
        public static class DISPLAY
        {
            public static int frmPageWidth;
            public static int frmPageHeight;
            public static bool MaxSize;
            public static string AspectRatio = string.Empty;
            public static float ScreenSizePercent = 100;
            public static float DotsPer_CM_X;
            public static float scaleFactor = 1;
            public static float pageFactor = 1;
            public static bool isFullScreen;

            public static void SetData(int pageWidth, int pageHeight, bool maxSize, string aspectRatio, float screenSizePercent,
                float dotsPerCmX, float scalefactor, float pagefactor, bool fullScreen)
            {
                frmPageWidth = pageWidth;
                frmPageHeight = pageHeight;
                MaxSize = maxSize;
                AspectRatio = aspectRatio;
                ScreenSizePercent = screenSizePercent;
                DotsPer_CM_X = dotsPerCmX;
                scaleFactor = scalefactor;
                pageFactor = pagefactor;
                isFullScreen = fullScreen;
            }

            /// <summary>
            /// Scales a form drawn at the design size by scaleFactor and centres it on its screen.
            /// </summary>
            public static void ScaleFormToScreen(Form form)
            {
                if (scaleFactor > 0 && scaleFactor != 1)
                    form.Scale(new SizeF(scaleFactor, scaleFactor));
                Rectangle screen = Screen.FromControl(form).WorkingArea;
                form.Location = new Point(screen.Left + Math.Max(0, (screen.Width - form.Width) / 2), screen.Top + Math.Max(0, (screen.Height - form.Height) / 2));
            }
        }

        /// <summary>
        /// Extra scale for high-density screens: the screen's DPI over the 96 DPI the screens are
        /// drawn for.
        /// </summary>
        public static class SCALE_MANAGER
        {
            private static float m_hdScale = 1;

            public static void SetHDScaleMode()
            {
                try
                {
                    using (Graphics g = Graphics.FromHwnd(IntPtr.Zero))
                        m_hdScale = g.DpiX > 0 ? g.DpiX / 96f : 1;
                }
                catch (Exception)
                {
                    m_hdScale = 1;
                }
            }

            public static float GetHDScaleMode(string formName)
            {
                return m_hdScale;
            }
        }

        /// <summary>
        /// Shows a warning meant for the developers of the program (a changed class, a file that
        /// cannot be opened).
        /// </summary>
        public static void ShowDeveloperWarningPopup(string message, bool showAlways = true)
        {
            SysDebug.WriteException(message);
            if (showAlways || runningFromVisualStudio)
                MessageBox.Show(message, "Developer Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        #endregion

        #region Run state

        public static bool runningFromVisualStudio = false;
        public static bool runWorkFlowWithoutSaving = false;
        public static bool ENABLE_WORKFLOW_RESTORE_FEATURE = true;
        public static string RECOVERY_WF_RUN_ID = string.Empty;
        public static bool RAN_FROM_RECOVERY = false;

        /// <summary>
        /// The run-time record of the workflow being run: WF_RUN_TIME.WorkflowRunTimeData under
        /// the name the tasks use.
        /// </summary>
        public static WF_RUN_TIME.RunTimeData WorkflowRunTimeData
        {
            get { return WF_RUN_TIME.WorkflowRunTimeData; }
        }

        /// <summary>
        /// While set, graphic commands are not sent (wfGraphicRouter): the workflow is only being
        /// checked.
        /// </summary>
        public static bool validateVolumes = false;
        public static bool validateMoves = false;

        public static bool WaitingForDone = false;
        public static bool WaitingForState = false;
        public static bool recursiveCallForSendCommand = false;
        public static bool ignoreInvalidState = false;
        public static bool pauseWorkflowAndWaitForUserResponse = false;
        public static bool stoppedFromScan = false;
        public static bool shakeOutputIncorrect = false;
        public static bool touchOffProbeConnected = false;
        public static bool touchSensorUsed = false;
        public static bool useNeedleTipTouchSensor = true;
        public static bool useManualFilterEntry = false;
        public static bool UseManualSPECartridgeEntry = false;
        public static bool loadedWorkflowHasSampleTableRelationships = false;

        /// <summary>
        /// The auto-adjust flow rate setting last sent to the instrument; -1 before any.
        /// </summary>
        public static int lastSet_AutoAdjustFlowrate = -1;
        public static int maxCartridgeTouchOffCount = 0;

        /// <summary>
        /// Deck position of the vacuum manifold of the loaded workflow, -1 for none.
        /// </summary>
        public static int vacManifoldDeckPosition = -1;
        public static string m_piercerWashWas = string.Empty;

        public static List<string> missingRegisteredTools = new List<string>();
        public static List<string> tasksWithRequiredRegisteredToolSetToYes = new List<string>();
        public static List<string> UPDATED_ACCESSORIES = new List<string>();

        /// <summary>
        /// The sample table of the workflow being edited: its rows are exported to a CSV file in
        /// the output folder, named after the workflow, and read back from there. A row is
        /// "Index,Workflow Name,Sample Name,Sample Type,Input Group,Input Position,Output Group,
        /// Output Position" (after a run: "Index,Workflow Name,Sample Name,Sample Type,Group,
        /// Position"); rows are numbered from 1.
        /// </summary>
        public class SampleTable
        {
            public static List<string> m_groupsWithMissingTubes = new List<string>();

            private static SampleTable m_instance;
            public static SampleTable Instance
            {
                get { return m_instance ?? (m_instance = new SampleTable()); }
            }

            private const string HEADER = "Index,Workflow Name,Sample Name,Sample Type,Input Group,Input Position,Output Group,Output Position";
            private const string RUN_HEADER = "Index,Workflow Name,Sample Name,Sample Type,Group,Position";
            private List<string> m_exportRows = new List<string>();
            private List<string[]> m_importRows = new List<string[]>();

            public static string CsvFilePath(string workflowName)
            {
                return Path.Combine(daltaRaSpecialFolders.OutputFolder, workflowName + " Sample Table.csv");
            }

            /// <summary>
            /// The workflow's present rows, kept while a table is imported over them.
            /// </summary>
            public void SetExportRows(List<string> rows)
            {
                m_exportRows = rows ?? new List<string>();
            }

            public bool ExportToCSV(ref string err, List<string> rows, string workflowName, bool fromRun)
            {
                try
                {
                    string path = CsvFilePath(workflowName);
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                    var lines = new List<string> { fromRun ? RUN_HEADER : HEADER };
                    lines.AddRange(rows);
                    File.WriteAllLines(path, lines);
                    err = "The sample table was exported to" + Environment.NewLine + path;
                    return true;
                }
                catch (Exception ex)
                {
                    err = "EXPORT ERROR" + Environment.NewLine + Environment.NewLine + ex.Message;
                    return false;
                }
            }

            public bool ImportFromCSV(ref string err, string workflowName)
            {
                string path = CsvFilePath(workflowName);
                m_importRows = new List<string[]>();
                if (!File.Exists(path))
                {
                    err = "IMPORT ERROR" + Environment.NewLine + Environment.NewLine + "No sample table to import:" + Environment.NewLine + path;
                    return false;
                }
                foreach (string line in File.ReadAllLines(path).Skip(1))
                {
                    if (line.Trim() == string.Empty) continue;
                    string[] fields = line.Split(',');
                    if (fields.Length < 8)
                    {
                        err = "IMPORT ERROR" + Environment.NewLine + Environment.NewLine + "A sample table row lacks its input and output groups:" + Environment.NewLine + line;
                        m_importRows.Clear();
                        return false;
                    }
                    m_importRows.Add(fields);
                }
                err = "The sample table was imported from" + Environment.NewLine + path;
                return true;
            }

            public int GetImportRowsCount() { return m_importRows.Count; }
            public string GetSampleName(int row) { return m_importRows[row - 1][2]; }
            public string GetType(int row) { return m_importRows[row - 1][3]; }
            public string GetInputGroupName(int row) { return m_importRows[row - 1][4]; }
            public int GetInputVialPosition(int row) { return int.Parse(m_importRows[row - 1][5]); }
            public string GetOutputGroupName(int row) { return m_importRows[row - 1][6]; }
            public int GetOutputVialPosition(int row) { return int.Parse(m_importRows[row - 1][7]); }

            /// <summary>
            /// Each input group and output group pair of the imported rows is one relationship.
            /// </summary>
            public int GetNumberOfRelationships()
            {
                return m_importRows.Select(r => r[4] + "\n" + r[6]).Distinct().Count();
            }
        }

        /// <summary>
        /// What the program was doing when the bumper was hit.
        /// </summary>
        public static class BumperVars
        {
            public static bool manuallyReleasingTool = false;
            public static bool testingZPoint = false;
            public static bool checkingProbeInCalibration = false;
            public static EnumRunState g_RunState = EnumRunState.None;
        }

        /// <summary>
        /// The foot initialisation offset (F_INIT) of the calibration, in micrometres.
        /// </summary>
        public static class F_INIT
        {
            /// <summary>
            /// Raises a Z target (mm, larger is lower) by the foot initialisation offset. Returns
            /// false, leaving the target as it is, when the calibration has no offset.
            /// </summary>
            public static bool Z_Adjust_2(float fInit_um, ref float targetPos)
            {
                if (fInit_um <= 0) return false;
                targetPos -= fInit_um / 1000f;
                return true;
            }
        }

        /// <summary>
        /// Warnings found while loading a workflow, shown before it runs.
        /// </summary>
        public static class WF_WARNING
        {
            public static class RACK
            {
                public enum WarningType
                {
                    Rack,
                    Parameter,
                    Height,
                    IncompatibleTools
                }

                /// <summary>
                /// Entries start with '█': racks whose class needs a parameter the workflow lacks,
                /// and racks whose object height differs from their class.
                /// </summary>
                public static string msg___parameter_missing = string.Empty;
                public static string msg___default_obj_height_incorrect = string.Empty;

                /// <summary>
                /// Tools the workflow needs that do not fit its racks; a workflow with these does
                /// not run.
                /// </summary>
                public static string msg___incompatible_tools = string.Empty;

                /// <summary>
                /// Where the workflow is being started from; it chooses the advice in the message.
                /// </summary>
                public static string runState = string.Empty;

                public static bool HasWarning(WarningType type)
                {
                    switch (type)
                    {
                        case WarningType.Parameter: return msg___parameter_missing != string.Empty;
                        case WarningType.Height: return msg___default_obj_height_incorrect != string.Empty;
                        case WarningType.IncompatibleTools: return msg___incompatible_tools != string.Empty;
                        default: return HasWarning(WarningType.Parameter) || HasWarning(WarningType.Height);
                    }
                }

                public static void Reset(WarningType type)
                {
                    if (type == WarningType.Rack || type == WarningType.Parameter) msg___parameter_missing = string.Empty;
                    if (type == WarningType.Rack || type == WarningType.Height) msg___default_obj_height_incorrect = string.Empty;
                    if (type == WarningType.IncompatibleTools) msg___incompatible_tools = string.Empty;
                }

                public static string MakeMessage(WarningType type)
                {
                    string nl = Environment.NewLine;
                    string msg = string.Empty;
                    if ((type == WarningType.Rack || type == WarningType.Parameter) && HasWarning(WarningType.Parameter))
                        msg += "The following racks need a parameter that this workflow does not set:" + nl
                            + string.Join(nl, msg___parameter_missing.Split(new[] { '█' }, StringSplitOptions.RemoveEmptyEntries)) + nl + nl;
                    if ((type == WarningType.Rack || type == WarningType.Height) && HasWarning(WarningType.Height))
                        msg += "The object height of the following racks did not match their rack class and was corrected:" + nl
                            + string.Join(nl, msg___default_obj_height_incorrect.Split(new[] { '█' }, StringSplitOptions.RemoveEmptyEntries)) + nl + nl;
                    if (type == WarningType.IncompatibleTools && HasWarning(WarningType.IncompatibleTools))
                        msg += "The following tools do not fit the racks of this workflow:" + nl
                            + string.Join(nl, msg___incompatible_tools.Split(new[] { '█' }, StringSplitOptions.RemoveEmptyEntries)) + nl + nl;
                    if (msg != string.Empty && runState != string.Empty)
                        msg += "Open the workflow in the editor and check these racks before running it.";
                    return msg;
                }

                /// <summary>
                /// Shows the collected warnings, if any, and clears them.
                /// </summary>
                public static void ManageWarningPopup()
                {
                    if (!HasWarning(WarningType.Rack)) return;
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.PopupMessage, MakeMessage(WarningType.Rack));
                    Reset(WarningType.Rack);
                }
            }
        }

        #endregion

        #region Helpers

        public static bool IsNumeric(string text)
        {
            double value;
            return !string.IsNullOrEmpty(text) && double.TryParse(text.Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out value);
        }

        public static bool IsAlpha(string text)
        {
            return !string.IsNullOrEmpty(text) && text.All(char.IsLetter);
        }

        /// <summary>
        /// True when the text mixes letters and digits, as in "12a".
        /// </summary>
        public static bool IsAlphaNumeric(string text)
        {
            return !string.IsNullOrEmpty(text) && text.Any(char.IsLetter) && text.Any(char.IsDigit);
        }

        public static bool IsSPSPETask(string baseName)
        {
            return !string.IsNullOrEmpty(baseName) && baseName.Replace("-", "").Replace("_", "").ToUpper().StartsWith("SPSPE");
        }

        public static string GetCallStack()
        {
            return new StackTrace(1, true).ToString();
        }

        /// <summary>
        /// The message of the exception that was really thrown, without the wrappers that
        /// reflection and tasks add around it.
        /// </summary>
        public static string RemoveUnexpectedExceptionMessage(Exception ex)
        {
            while ((ex is TargetInvocationException || ex is AggregateException || ex is TypeInitializationException) && ex.InnerException != null)
                ex = ex.InnerException;
            return ex.Message;
        }

        public static void ThrowInsufficientFiltersException(string rackType, string groupIndex)
        {
            throw new Exception(string.Format("[OPERATOR:]There are not enough {0} objects in group {1} for this workflow.", rackType, groupIndex));
        }

        /// <summary>
        /// The description of a subtool class, from the names of the SubToolIds codes.
        /// </summary>
        public static string GetSubToolDescription(string subToolClassID)
        {
            foreach (FieldInfo f in typeof(SubToolIds).GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                if ((string)f.GetValue(null) == subToolClassID)
                    return f.Name.Replace('_', ' ');
            }
            return string.Format("Subtool {0}", subToolClassID);
        }

        /// <summary>
        /// The object types (IsType codes) a tool can reach: luer tools the luer ports, SPEed tools
        /// the SPEed ports, needle tools the tubes and needle ports.
        /// </summary>
        public static string GetToolCompatibleObjectTypes(ToolData.EnumToolType toolType, float needleLength)
        {
            string type = toolType.ToString().ToUpper();
            if (type.Contains("SPEED") || type.Contains("SPE_MX"))
                return _STR.Cat("TUBE", SMPORT.GetSPEedPorts());
            if (type.Contains("LUER"))
                return _STR.Cat("LTUBE", SMPORT.GetLuerPorts(), "DLI_PORT");
            return _STR.Cat("TUBE", SMPORT.GetNeedlePorts(), "DNI_PORT");
        }

        /// <summary>
        /// Object types of the deck objects that can be placed in a deck group.
        /// </summary>
        public static List<string> DeckObjectTypes()
        {
            return new List<string> { "TUBE", "LTUBE", OBJTYPE.SPE_RACK, OBJTYPE.SPE_MX, OBJTYPE.SPEED, OBJTYPE.FILTER, "LCAP", OBJTYPE.STIRRER };
        }

        /// <summary>
        /// Configuration of output port n (0 to 3) that the instrument's EEPROM should hold.
        /// </summary>
        public static int GetOutPortSetting(int port)
        {
            return OutPortSettings != null && port >= 0 && port < OutPortSettings.Length ? OutPortSettings[port] : 0;
        }

        public static int[] OutPortSettings = new int[4];

        /// <summary>
        /// Delay of the backup progress animation, in milliseconds per step, growing with the size
        /// of the program data folder.
        /// </summary>
        public static int GetProgressBarAnimationDelayForSystemBackup()
        {
            return DelayForBytes(FolderSize(daltaRaSpecialFolders.ProgramDataFolder));
        }

        public static int GetProgressBarAnimationDelayForTargetedUpdate(string updateFile, bool isFolder)
        {
            return DelayForBytes(isFolder ? FolderSize(updateFile) : new FileInfo(updateFile).Length);
        }

        private static int DelayForBytes(long bytes)
        {
            // About one step per 2 MB, between 5 and 500 ms.
            return (int)Math.Max(5f, Math.Min(500f, bytes / 2097152f));
        }

        private static long FolderSize(string folder)
        {
            if (!Directory.Exists(folder)) return 0;
            return new DirectoryInfo(folder).EnumerateFiles("*", SearchOption.AllDirectories).Sum(f => f.Length);
        }

        /// <summary>
        /// Files whose name starts with the prefix and ends with the extension, in the folder (and
        /// its subfolders with includeSubfolders), are deleted when older than
        /// DeleteFilesOlderThanDays.
        /// </summary>
        public static void DeleteOldFiles(string folder, string prefix, string extension, bool includeSubfolders)
        {
            if (!Directory.Exists(folder)) return;
            DateTime cutoff = DateTime.Now.AddDays(-DeleteFilesOlderThanDays);
            foreach (string file in Directory.GetFiles(folder, prefix + "*." + extension, includeSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
            {
                try
                {
                    if (File.GetLastWriteTime(file) < cutoff) File.Delete(file);
                }
                catch (Exception ex)
                {
                    SysDebug.WriteException(ex.Message);
                }
            }
        }

        public static int DeleteFilesOlderThanDays = 30;

        /// <summary>
        /// Makes every file and folder below the folder normal (not read-only, hidden or system).
        /// Returns the errors met, one a line, or "".
        /// </summary>
        public static string SetAttributesForAllFilesAndFolders(string folder)
        {
            var errors = new System.Text.StringBuilder();
            if (!Directory.Exists(folder)) return string.Empty;
            foreach (string entry in Directory.GetFileSystemEntries(folder, "*", SearchOption.AllDirectories))
            {
                try
                {
                    if (Directory.Exists(entry)) new DirectoryInfo(entry).Attributes = FileAttributes.Directory;
                    else File.SetAttributes(entry, FileAttributes.Normal);
                }
                catch (Exception ex)
                {
                    errors.AppendLine(entry + ": " + ex.Message);
                }
            }
            return errors.ToString();
        }

        #endregion
    }
}
