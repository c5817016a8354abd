/*
 * Resolves the program's data, workflow, log and update paths, building each with Path.Combine
 * from a few roots, and makes sure the main folders exist. Most paths hang off ProgramDataFolder;
 * the Data-based paths use RootFolder instead, and BaseRootFolder is computed on its own. The
 * static constructor runs CheckSpecialFoldersExist on first use of the class, and setting
 * RootFolderOverride runs it again under the new root. Reading RootFolder writes
 * ProgramDataFolder's current value into the same field that RootFolderOverride returns, so after
 * that read ProgramDataFolder keeps returning the stored path. Every path is recomputed on each
 * get; that field is the only cached state.
 */
using System;
using System.IO;
using TelroLix.Extensions;
using TelroLix.Helpers;

namespace daltaRa.Common
{
    public class daltaRaSpecialFolders
    {
        private static string m_rootFolderOverride = string.Empty;

        /// <summary>
        /// Runs once, before any static member is first used. Any exception thrown while checking
        /// the folders surfaces as a TypeInitializationException, and every later use of the class
        /// in that process throws as well.
        /// </summary>
        static daltaRaSpecialFolders()
        {
            CheckSpecialFoldersExist();
        }

        /// <summary>
        /// Only these ten folders are checked here; paths such as LogFolder or ToolsFolder are not
        /// created. The DataFolder check reads RootFolder, which also fills the override field.
        /// </summary>
        private static void CheckSpecialFoldersExist()
        {
            CheckFolderExists(ProgramDataFolder);
            CheckFolderExists(DebugFolder);
            CheckFolderExists(AuditFolder);
            CheckFolderExists(DatabaseFolder);
            CheckFolderExists(WorkflowsFolder);
            CheckFolderExists(OutputFolder);
            CheckFolderExists(DataFolder);
            CheckFolderExists(CalibDataFolder);
            CheckFolderExists(wfReportsFolder);
            CheckFolderExists(ConfigFolder);

        }

        /// <summary>
        /// Returns whatever the CheckDirectoryExists extension reports, passing andCreate through.
        /// With andClear, and only when that result is true, it deletes every file and then every
        /// subdirectory with all its contents, and leaves the folder itself in place. Nothing is
        /// caught, so a file that cannot be deleted throws and leaves the folder partly cleared.
        /// </summary>
        public static bool CheckFolderExists(string folder, bool andCreate = true, bool andClear = false)
        {
            var di = new DirectoryInfo(folder);
            var result = di.CheckDirectoryExists(andCreate);

            if (result && andClear)
            {
                foreach(var fi in di.GetFiles())
                {
                    fi.Delete();
                }

                foreach(var dirInfo in di.GetDirectories())
                {
                    dirInfo.Delete(true);
                }
            }

            return result;
        }

        public static string BaseDirectory
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        public static string DataFolder
		{
			// Uses RootFolder rather than ProgramDataFolder. So do DataBackupFolder,
			// DataArchiveFolder and every path built on DataFolder.
			get { return System.IO.Path.Combine(RootFolder, "Data");}
		}

        public static string DataBackupFolder
		{
			get { return System.IO.Path.Combine(daltaRaSpecialFolders.RootFolder, "Data", "BackUp");}
		}

        public static string DataArchiveFolder
		{
			get { return System.IO.Path.Combine(daltaRaSpecialFolders.RootFolder, "Data", "Archive");}
		}

        public static string ProgramDataFolder
        {
            get {

                // A non-empty override wins. A null or empty one falls back to the helper's
                // program-data folder for the name daltaRa.
                if (!string.IsNullOrEmpty(RootFolderOverride))
                {
                    return RootFolderOverride;
                }

                return SpecialFolderHelper.GetProgramDataFolder("daltaRa"); 
            }
        }

        public static string AuditFolder
        {
            get { return Path.Combine(ProgramDataFolder, "Audit"); }
        }

        public static string DatabaseFolder
        {
            get { return Path.Combine(ProgramDataFolder, "Database"); }
        }

	    public static string HelpDatabaseFolder
	    {
            get { return Path.Combine(ProgramDataFolder, "Help"); }
	    }

        public static string AuditTrailsDatabaseFolder
        {
            get { return Path.Combine(ProgramDataFolder, "AuditTrails"); }
        }

		public static string DescriptionsFolder
		{
			get { return Path.Combine(ProgramDataFolder, "Descriptions"); }
		}

        public static string CalibDataFolder
        {
			get { return Path.Combine(ProgramDataFolder, "CalibrationData"); }
        }

        public static string DatabaseChangesFolder
        {
            get { return Path.Combine(ProgramDataFolder, "DatabaseChanges"); }
        }

        public static string DebugFolder
        {
            get { return Path.Combine(ProgramDataFolder, "Debug"); }
        }

        public static string DebugCommandsFolder
        {
            get { return Path.Combine(DebugFolder, "Commands"); }
        }
		
	    public static string OutputFolder
        {
            get { return Path.Combine(ProgramDataFolder, "Output"); }
        }

        public static string wfReportsFolder
        {
            get
            {
                // Only an empty string selects the default Reports folder under ProgramDataFolder.
                // Any other value, including null, is returned unchanged.
                String sOutFolder = CommonSettings.RunDataPath;
                if (sOutFolder == "") sOutFolder = Path.Combine(ProgramDataFolder, "Reports");
                return sOutFolder;
            }
        }

        public static string LogFolder
        {
            get { return Path.Combine(ProgramDataFolder, "Log"); }
        }

        public static string TimeLogFolder
        {
            get { return Path.Combine(ProgramDataFolder, "TimeLog"); }
        }

        public static string WorkflowsFolder
        {
            get { return Path.Combine(ProgramDataFolder, "Workflows"); }
        }

		public static string AccessoriesFolder
		{
			get { return Path.Combine(DataFolder, "Accessories"); }
		}

		public static string AccessoryClassesFolder
		{
			get { return Path.Combine(DataFolder, "AccessoryClasses"); }
		}

		public static string AuditTrailDescriptionsFolder
		{
			get { return Path.Combine(DataFolder, "AuditTrails"); }
		}

		public static string AccessoryImagesFolder
		{
			// Nested under RackClassesFolder, not under AccessoriesFolder.
			get { return Path.Combine(RackClassesFolder, "AccessoryImages"); }
		}

		public static string HelpFolder
		{
			get { return Path.Combine(DataFolder, "Help"); }
		}

		public static string ImagesFolder
		{
			get { return Path.Combine(DataFolder, "Images"); }
		}

		public static string GroupColorsFolder
		{
			get { return Path.Combine(DataFolder, "GroupColors"); }
		}

		public static string UserAccounts
		{
			get { return Path.Combine(DataFolder, "UserAccounts"); }
		}

		public static string PermissionsFolder
		{
			get { return Path.Combine(UserAccounts, "Permissions"); }
		}

		public static string RackClassesFolder
		{
			get { return Path.Combine(DataFolder, "RackClasses"); }
		}

		public static string RackImagesFolder
		{
			get { return Path.Combine(RackClassesFolder, "RackImages"); }
		}

		public static string SettingsFolder
		{
			get { return Path.Combine(DataFolder, "Settings"); }
		}

		public static string ScriptsFolder
		{
			get { return Path.Combine(DataFolder, "Scripts"); }
		}

		public static string ToolClassesFolder
		{
			get { return Path.Combine(DataFolder, "ToolClasses"); }
		}

		public static string ToolImagesFolder
		{
			get { return Path.Combine(ToolClassesFolder, "ToolImages"); }
		}

		public static string SubToolClassesFolder
		{
			get { return Path.Combine(DataFolder, "SubToolClasses"); }
		}

		public static string SubToolImagesFolder
		{
			get { return Path.Combine(SubToolClassesFolder, "SubToolImages"); }
		}

		public static string ToolsFolder
		{
			get { return Path.Combine(DataFolder, "Tools"); }
		}

		public static string InstructionsFolder
		{
			get { return Path.Combine(DataFolder, "Instructions"); }
		}

		public static string ConfigFolder
		{
			get { return Path.Combine(ProgramDataFolder, "Config"); }
		}

		/// <summary>
		/// driveletter should include the separator. For example, "D:\" gives
		/// D:\daltaRa\Updates\Installed.
		/// </summary>
		public static string UpdatesFolder_Installed(string driveletter)
        {
            // A drive given without the separator gives a drive-relative path: "D:" gives
            // D:daltaRa\Updates\Installed, because Path.Combine adds no separator after a colon.
            return Path.Combine(driveletter, "daltaRa", "Updates", "Installed");
        }

        public static string UpdatesFolder_Available(string driveLetter)
        {
            // Same layout as UpdatesFolder_Installed with Available as the last piece; for
            // example, E:\ gives E:\daltaRa\Updates\Available.
            return Path.Combine(driveLetter, "daltaRa", "Updates", "Available");
        }

        #region IO Files

        // Serialized output of the restored worflow data
        public static string RunFileName
        {
            // Built from the reserved run workflow key plus an .xml extension. The four file paths
            // in this region all sit in WorkflowsFolder.
            get { return String.Format("{0}.xml", wfConstants.K_RUNWORKFLOWNAME); }
        }

        public static string RunFilePath
        {
            get { return Path.Combine(WorkflowsFolder, RunFileName); }
        }

        // Serialized output of the restored worflow data
        public static string RecoveryFileName
        {
            get { return String.Format("{0}.Xml", wfConstants.K_RECOVERYWORKFLOWNAME); }
        }

        public static string RecoveryFilePath
        {
            get { return Path.Combine(WorkflowsFolder, RecoveryFileName); }
        }

        // Backup of the restored workflow run
        public static string RestoredWorkflowDataFileName
        {
            get { return String.Format("{0}.Xml", wfConstants.K_RESTOREWORKFLOWDATA); }
        }

        public static string RestoredWorkflowDataFilePath
        {
            get { return Path.Combine(WorkflowsFolder, RestoredWorkflowDataFileName); }
        }

        // Backup of the restored workflow
        public static string DBRestoredWFFileName
        {
            get { return String.Format("{0}.Xml", wfConstants.K_DBRESTOREDWORKFLOW); }
        }

        public static string DBRestoredWFFilePath
        {
            get { return Path.Combine(WorkflowsFolder, DBRestoredWFFileName); }
        }
        #endregion

        /// <summary>
        /// Takes the first piece of the base directory. For example, C:\Apps\daltaRa\bin\ gives
        /// "C:\".
        /// </summary>
        public static string Drive
        {
            get
            {
                // Splits on backslash only. For a UNC base directory such as \\server\share\ the
                // first piece is empty, so the result is a single backslash.
                return (AppDomain.CurrentDomain.BaseDirectory.Split('\\'))[0] + "\\";
            }
        }

        public static string RootFolder
		{

            get
            {
                // Overwrites the override field with ProgramDataFolder on every read. Once that
                // field is non-empty ProgramDataFolder returns it, so the first non-empty value
                // stays until RootFolderOverride is set again.
                m_rootFolderOverride = ProgramDataFolder;
                if (!string.IsNullOrEmpty(m_rootFolderOverride)) return m_rootFolderOverride;

				// Reached only when ProgramDataFolder gave an empty or null path.
				string sFolder = daltaRaSpecialFolders.Drive;
                string[] arPieces = AppDomain.CurrentDomain.BaseDirectory.Split('\\');
                // arPieces[1] is the first folder under the drive. When that folder is Program
                // Files (x86), the loop is skipped and ProgramDataFolder is returned instead.
                if (arPieces[1].StartsWith("Program Files (x86)"))
                {
                    m_rootFolderOverride = ProgramDataFolder;
                    return m_rootFolderOverride;
                }

                // Builds the path up to the first piece starting with "daltaRa". For example,
                // C:\Apps\daltaRa7\bin\ gives C:\Apps\daltaRa7.
                for (int i = 1; i < arPieces.Length; i++)
                {
                    // StartsWith here is case-sensitive, so a piece such as DALTARA does not stop
                    // the loop. When no piece matches, the whole base directory is rebuilt:
                    // C:\Tools\bin\ gives C:\Tools\bin, because combining with the trailing empty
                    // piece adds nothing.
                    sFolder = Path.Combine(sFolder, arPieces[i]);
                    if (arPieces[i].StartsWith("daltaRa")) break;
                }
                return sFolder;
			}
		}

        public static string RootFolderOverride
        {
            get { return m_rootFolderOverride; }
            // Also passes the value to SpecialFolderHelper and re-runs the folder check, so the
            // ten main folders are created under the new root at once. A null or empty value sends
            // ProgramDataFolder back to the helper, and the check's read of RootFolder then stores
            // the helper's path in the field.
            set { m_rootFolderOverride = value; SpecialFolderHelper.ProgramDataFolderOverride = value; CheckSpecialFoldersExist(); }
        }
		
        /// <summary>
        /// Built only from the path root of the base directory, so it ignores both
        /// RootFolderOverride and ProgramDataFolder.
        /// </summary>
        public static string BaseRootFolder
		{
			// C:\daltaRa: the daltaRa folder at the root of the program's drive (as 030 builds it).
			get { return Path.Combine(Path.GetPathRoot(AppDomain.CurrentDomain.BaseDirectory), "daltaRa"); }
		}
    }
}
