/*
 * Forwards backup creation, restore and error-token lookup to an injected IBackupService, passing
 * WinForms progress controls through so the service can work on them during a restore.
 */
using System.Windows.Forms;
using daltaRa.BusinessLayer.Backup;

namespace daltaRa.ApplicationLayer
{
    public class BackupController
    {
        private readonly IBackupService _backupService;

        public BackupController(IBackupService backupService)
        {
            _backupService = backupService;
        }

        public string GetErrorToken()
        {
            return _backupService.GetErrorToken();
        }

        public string CreateBackup(string databaseArchiveInfo = "", bool showErrors = true)
        {
            // Always passes false as the service's third argument, so callers of this wrapper
            // cannot set it.
            return _backupService.CreateBackup(databaseArchiveInfo, showErrors, false);
        }

        /// <summary>
        /// The label and progress bar are passed by ref, so the service may replace the caller's
        /// references as well as update the controls.
        /// </summary>
        public void RestoreBackup(ref Label progressLabel, ref ProgressBar progressBar, bool runningFromVisualStudio)
        {
            _backupService.RestoreBackup(ref progressLabel, ref progressBar, runningFromVisualStudio);
        }
    }
}
