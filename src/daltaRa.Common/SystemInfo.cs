using System;
using System.IO;

namespace daltaRa.Common
{
    /// <summary>
    /// What happened to the installation before this start: a software update (the version last
    /// run differs from this one) or a restore by the restore tool.
    /// </summary>
    public class SystemInfo
    {
        /// <summary>
        /// The restore tool's result file, in the Current folder of the program root.
        /// </summary>
        public static string RestoreResultsFile
        {
            get { return Path.Combine(daltaRaSpecialFolders.BaseRootFolder, "Current", "RestoreStatus.txt"); }
        }

        /// <summary>
        /// This start follows a clean install (no version run before) or an update.
        /// </summary>
        public static bool CLEAN_INSTALL_OR_UPDATE_PERFORMED
        {
            get { return AppGlobals.lastRunSoftwareVersionNumber != AppGlobals.softwareVersionNumber; }
        }

        /// <summary>
        /// This start follows an update over an earlier version.
        /// </summary>
        public static bool UPDATE_PERFORMED_NOT_CLEAN_INSTALL
        {
            get { return AppGlobals.lastRunSoftwareVersionNumber != string.Empty && CLEAN_INSTALL_OR_UPDATE_PERFORMED; }
        }

        /// <summary>
        /// The restore tool's report of a restore done since the last start, or "" when there was
        /// none. The report is taken once: its file is removed.
        /// </summary>
        public static string RestoreWasJustPerformed()
        {
            try
            {
                if (!File.Exists(RestoreResultsFile)) return string.Empty;
                string text = File.ReadAllText(RestoreResultsFile).Trim();
                File.Delete(RestoreResultsFile);
                return text;
            }
            catch (Exception ex)
            {
                return "Restore status could not be read: " + ex.Message;
            }
        }
    }
}
