using System.Windows.Forms;

namespace daltaRa.BusinessLayer.Backup
{
    /// <summary>
    /// Backup creation and restore of the application databases.
    /// </summary>
    public interface IBackupService
    {
        /// <summary>
        ///     Creates a zip archive of important database files and puts it on the user desktop with a specific name.
        ///     Existing zip file with the exported name will be replaced if it already existed on the desktop
        /// </summary>
        /// <param name="databaseArchiveInfo">
        ///     The user can provide their own data that will appear on the archive that will be created.
        ///     This method generates a unique database id that will be put at the end of the name of the exported file.
        /// </param>
        /// <param name="showErrors">Shows error message on the GUI.</param>
        /// <param name="skipShowExplorerWithBackupData">Auto-open the zip directory of backup data</param>
        /// <returns>Location of the file that was created on the desktop.</returns>
        string CreateBackup(string databaseArchiveInfo = "", bool showErrors = true, bool skipShowExplorerWithBackupData = false);

        /// <summary>
        /// Returns a short token describing the last backup error, for display.
        /// </summary>
        string GetErrorToken();

        /// <summary>
        /// Restores the database from the database restore struct
        /// </summary>
        /// <param name="progressLabel"></param>
        /// <param name="progressBar"></param>
        /// <param name="runningFromVisualStudio"></param>
        void RestoreBackup(ref Label progressLabel, ref ProgressBar progressBar, bool runningFromVisualStudio);
    }
}
