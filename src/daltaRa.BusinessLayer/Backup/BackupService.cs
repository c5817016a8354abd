/*
 * Creates and restores full-system backups of the application. A backup stages an EXPORT of all
 * data, copies of the data and installation folders, the installer files and a log in one folder,
 * compresses that folder into a single .ebackup file and then deletes the folder. A restore unzips
 * such a file next to itself, checks the expected folders, files and manifest version, forces a
 * fresh backup, then starts an external restore tool and exits the application. Silent mode skips
 * every form control. The static ShowMessage delegate must be set before any path that shows a
 * message.
 */
using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Common;
using daltaRa.Database;
using System.Windows.Forms;

namespace daltaRa.BusinessLayer.Backup;

public class BackupService : IBackupService
{
	/// <summary>
	/// Prefix of the default backup name offered in the save dialog.
	/// </summary>
	public const string BACKUP_FILENAME_TOKEN = "daltaRa-BACKUP-";
	/// <summary>
	/// Extension of the compressed backup. The staging folder name is the backup file name with
	/// this extension removed.
	/// </summary>
	public const string EXTENSION = ".ebackup";

	/// <summary>
	/// Prefixes of the messages ValidateUrl returns; the missing path is appended after the two
	/// line breaks.
	/// </summary>
	const string PATH_ERR_MSG = $"The following folder is required to restore the backup, " +
		$"it does not exist or could not be found:\n\n";

	const string FILE_ERR_MSG = $"The following file is required to restore the backup, " +
		$"it does not exist or could not be found:\n\n";

	/// <summary>
	/// Set once in the constructor. When true, every UI update is skipped and the form controls are
	/// never looked up, so they stay null.
	/// </summary>
	private bool m_silentBackup;

	/// <summary>
	/// Folder used for silent backups and as the starting folder of both file dialogs.
	/// </summary>
	public string m_packagedContentsPath = daltaRaSpecialFolders.BaseRootFolder;

	static string DATA_DIR => daltaRaSpecialFolders.ProgramDataFolder;
	static string DALTARA_DIR => daltaRaSpecialFolders.BaseDirectory;
	const string BACKUP_LOG_NAME = "BACKUP_LOG.txt";
	const string MANIFEST_FILENAME = "daltaRaApp.exe.manifest";
	/// <summary>
	/// Holds the installer version. CreateBackup refuses to run unless its trimmed text equals the
	/// running software version.
	/// </summary>
	static string MSI_VERSION_FILE => System.IO.Path.Combine(daltaRaSpecialFolders.BaseRootFolder, "Current", "MsiVersion.txt");
	/// <summary>
	/// Log text built up during a backup and written to BACKUP_LOG.txt inside the staging folder.
	/// ShowError clears it, and so does the end of an interactive backup.
	/// </summary>
	public string m_log_file = "";
	/// <summary>
	/// Backup path without the extension, using '/' separators. CreateBackup sets it and returns it
	/// when an interactive backup succeeds.
	/// </summary>
	public string m_destinationFolder = "";
	/// <summary>
	/// V1.40.15 was the last push before the daltaRa Restore was added to the C:/daltaRa/Current folder location.
	/// </summary>
	private System.Version m_cutoffVersion = new System.Version(1, 40, 15, 0);

	System.Windows.Forms.TextBox m_consoleTextBox;
	System.Windows.Forms.ProgressBar m_progressBar;
	System.Windows.Forms.Label m_progressLabel;
	System.Windows.Forms.Form m_parentForm;
	/// <summary>
	/// Shows a message whose buttons are given as '|'-separated labels such as "Yes|No" and returns
	/// the label chosen. Callers compare the result with "Yes", "Cancel" or, upper-cased,
	/// "CONTINUE".
	/// </summary>
	public delegate string MethodPointer(string msg, string buttons);
	/// <summary>
	/// Static, so one handler is shared by every instance. It must be assigned before any message
	/// is shown, or invoking it throws NullReferenceException.
	/// </summary>
	public static MethodPointer ShowMessage;

	readonly AuditTrailsService _auditTrailsService;

	/// <summary>
	/// Prefix of every error text CreateBackup returns; callers detect failure by searching for it.
	/// </summary>
	public string m_errStartMsg = "A Backup cannot be created";


	public BackupService(System.Windows.Forms.Form parentForm, bool isSilentBackup = false)
	{
		m_parentForm = parentForm;
		m_silentBackup = isSilentBackup;

		_auditTrailsService = new AuditTrailsService();

		if (m_silentBackup)
		{ return; }

		// Find with true searches nested controls for the text box, while the bar and the label
		// must be direct children of the form. A missing control makes [0] throw
		// IndexOutOfRangeException.
		m_consoleTextBox = (System.Windows.Forms.TextBox)m_parentForm.Controls.Find("backupAndRestoreTextBox", true)[0];
		m_progressBar = (System.Windows.Forms.ProgressBar)m_parentForm.Controls.Find("progressBar", false)[0];
		m_progressLabel = (System.Windows.Forms.Label)m_parentForm.Controls.Find("progressLabel", false)[0];
	}

	/// <summary>
	/// Exposes the data folder that backups copy into their DATA subfolder.
	/// </summary>
	static public string GetePrepDataDirectory()
	{
		return DATA_DIR;
	}


	public string GetErrorToken()
	{
		return m_errStartMsg;
	}

	/// <summary>
	/// Creates the backup file: in {m_packagedContentsPath} for a silent backup, otherwise where the user chooses
	/// </summary>
	/// <param name="databaseArchiveInfo">Written to the backup log when not empty</param>
	/// <param name="showErrors">Displays errors, if any</param>
	/// <param name="skipShowExplorerWithBackupData">Hides explorer (automatically pops-up on successful backup if found)</param>
	/// <returns>Backup location  OR  error string starting with   "A Backup cannot be created" </returns>
	public string CreateBackup(string databaseArchiveInfo, bool showErrors = true,
		bool skipShowExplorerWithBackupData = false)
	{
		// The installer version is read first. A missing file and any other read failure each
		// produce a message starting with the error token. That message is shown only when
		// showErrors is set: through ShowMessage when silent, since no controls exist, and through
		// ShowError otherwise.
		string msiVersion = "";
		string token = GetErrorToken();
		try
		{
			msiVersion = System.IO.File.ReadAllText(MSI_VERSION_FILE).Trim();
		}
		catch (System.IO.FileNotFoundException)
		{
			string msg = $"{token} as the current software installer version could not be found.\r\n{((showErrors) ? "Please contact Tech Support." : "")}";
			if (showErrors)
			{
				if (m_silentBackup)
				{
					ShowMessage($"Backup\r\n\r\n{msg}", "OK");
				}
				else
				{ ShowError(msg, "Backup", false); }
			}
			return msg;
		}
		catch (System.Exception e)
		{
			string msg = $"{token} due to a data error:\r\n{e.Message}\r\n\r\n{((showErrors) ? "Please contact Tech Support." : "")}";
			if (showErrors)
			{
				if (m_silentBackup)
				{
					ShowMessage("Backup\r\n\r\n" + msg, "OK");
				}
				else
				{ ShowError(msg, "Backup", false); }
			}
			return msg;
		}

		try
		{
			if (msiVersion != AppGlobals.softwareVersionNumber)
			{
				string msg = $"{token} due to Version Mis-Match.\r\nInstalled version does not match Installer version.\r\n" +
					$"    Installed: {AppGlobals.softwareVersionNumber}\r\n" +
					$"    Installer: {((msiVersion == "") ? "?" : msiVersion)}\r\n" +
					$"{((showErrors) ? "Please contact Tech Support." : "")}";
				if (showErrors)
				{
					if (m_silentBackup)
					{
						ShowMessage("Backup\r\n\r\n" + msg, "OK");
					}
					else
					{ ShowError(msg, "Backup", false); }
				}
				return msg;
			}

			string typeVersion = "v" + msiVersion + "-";
			m_log_file += LOG.MakeEntry("Backing Up Software Version: " + msiVersion);
			if (m_silentBackup)
			{
				string backupPath = System.IO.Path.GetFullPath(m_packagedContentsPath);
				// The silent backup name is "<full packaged
				// path>\daltaRa-BACKUP-v<version>-<date>.ebackup", with '/', ' ' and ':' in the date
				// replaced by '-' so the name is a valid file name.
				string selectedFilename = $"{backupPath}/daltaRa-BACKUP-{typeVersion}{new daltaRaDateTime().GetDateString(true).Replace("/", "-").Replace(" ", "-").Replace(":", "-")}{EXTENSION}";

				// Drops the extension and turns '\' into '/', so "X:\Backups\name.ebackup" becomes
				// "X:/Backups/name". That is the staging folder later zipped to name.ebackup.
				m_destinationFolder = selectedFilename.Substring(0, selectedFilename.Length - EXTENSION.Length).Replace('\\', '/');

				string silentResult = CreateFullSystemBackup(m_destinationFolder, databaseArchiveInfo, msiVersion);
				// A successful silent backup returns the .ebackup file name, whereas the
				// interactive path returns the folder name without the extension.
				if (silentResult.Length > 0)
				{ return $"{token}.\r\n{silentResult}"; }
				return selectedFilename;
			}

			// An empty result means the user cancelled. Only the bare token is returned, with no
			// dialog shown.
			string backupFilenameAndLocation = GetBackupFileNameAndPathFromUser(typeVersion);
			if (backupFilenameAndLocation == null || backupFilenameAndLocation.Length == 0)
			{
				m_consoleTextBox.Text = "Console Ready...";
				m_consoleTextBox.Update();
				return GetErrorToken();
			}
			m_consoleTextBox.Text = "Backing Up Software Version: " + msiVersion + "\n";
			// The text box needs CRLF line breaks to show each entry on its own line.
			m_consoleTextBox.Text = m_consoleTextBox.Text.Replace("\n", "\r\n");
			m_consoleTextBox.Update();
			m_destinationFolder = backupFilenameAndLocation.Substring(0, backupFilenameAndLocation.Length - EXTENSION.Length).Replace('\\', '/');

			// Interactive backups pass no archive information, so their log gets no archive
			// section.
			string result = CreateFullSystemBackup(m_destinationFolder, "", msiVersion);
			// Errors are recognised only by the text "Exception" or "Error" in the result. The
			// returned text then starts with the error token.
			if (result.Contains("Exception") || result.Contains("Error"))
			{
				ShowError(result, "Backup");
				return $"{token}.\r\n{result}";
			}

			if (!skipShowExplorerWithBackupData)
			{
				string backupPerformed = "Backup Completed Successfully!";
				backupPerformed += "\n\nWould you like to open explorer to view the backup file?";
				if (ShowMessage("daltaRa Backup\n\n" + backupPerformed, "Yes|No") == "Yes")
				{
					// Rebuilds the parent folder by joining every segment but the last with '/':
					// "X:/Backups/name" gives "X:/Backups/".
					string[] folders = m_destinationFolder.Split('/');
					string backupFolder = "";
					for (int i = 0; i < folders.Length - 1; i++)
					{
						backupFolder += (folders[i] + '/');
					}

					System.Diagnostics.Process.Start(backupFolder);
				}
			}
			m_consoleTextBox.Text = "Console Ready...";
			m_consoleTextBox.Update();
			// Clearing the log here stops the next backup from this instance starting with this
			// one's entries. Silent backups keep their log.
			m_log_file = "";

			return m_destinationFolder;
		}
		catch (System.Exception e)
		{
			string nl = System.Environment.NewLine;
			string exInfo = CommonMethods.GetExtraInfoForPathErrors(e.Message);
			string msg = $"{token}.{nl}{e.Message}{nl}{exInfo}{((showErrors) ? nl + "If this is a recurring problem, please contact Tech Support." : "")}";
			// Silent mode reports through ShowMessage because the controls ShowError uses were
			// never looked up. In the interactive case, an exception whose message contains
			// "Length cannot be less than zero" is returned without any dialog.
			if (showErrors)
			{
				if (m_silentBackup)
				{
					ShowMessage("Backup\r\n\r\n" + msg, "OK");
				}
				else if (!e.Message.Contains("Length cannot be less than zero"))
				{
					ShowError($"{token}.{nl}ERROR:{nl}{e.Message}{nl}{exInfo}{nl}If this is a recurring problem, please contact Tech Support.", "Backup");
				}
			}
			return msg;
		}
	}

	/// <summary>
	/// Turns the console red on black and the bar red while the message is shown, then restores the
	/// saved colours and resets the console, bar and label. It needs the form controls, so it
	/// cannot be used in silent mode. It also discards the accumulated log.
	/// </summary>
	private void ShowError(string errorInfo, string operationDesc, bool showExtraInfoOnPathErrors = false)
	{
		System.Drawing.Color asvBackColor = m_consoleTextBox.BackColor;
		System.Drawing.Color asvForeColor = m_consoleTextBox.ForeColor;
		m_consoleTextBox.ForeColor = System.Drawing.Color.FromArgb(255, 255, 0, 0);
		m_consoleTextBox.BackColor = System.Drawing.Color.Black;
		m_consoleTextBox.Text = errorInfo;
		m_consoleTextBox.Update();

		System.Drawing.Color bCC = m_progressBar.BackColor;
		System.Drawing.Color pCC = m_progressBar.ForeColor;
		m_progressBar.ForeColor = System.Drawing.Color.Red;
		m_progressBar.BackColor = System.Drawing.Color.Black;
		m_progressBar.Update();

		m_log_file = "";

		string extraInfo = "";

		if (showExtraInfoOnPathErrors)
			extraInfo = CommonMethods.GetExtraInfoForPathErrors(errorInfo);

		ShowMessage($"{operationDesc} Failed.\n\n{errorInfo}\n{extraInfo}", "OK");

		m_consoleTextBox.ForeColor = asvForeColor;
		m_consoleTextBox.BackColor = asvBackColor;
		m_consoleTextBox.Text = "Console Ready...";
		m_consoleTextBox.Update();
		m_progressBar.Value = 0;
		m_progressBar.Text = "";
		m_progressBar.ForeColor = pCC;
		m_progressBar.BackColor = bCC;
		m_progressBar.Update();
		m_progressLabel.Text = "";
		m_progressBar.Update();
	}

	/// <summary>
	/// Create The Whole System Backup (Backup Process)
	/// </summary>
	/// <returns>Error string if there's an error</returns>
	public string CreateFullSystemBackup(string destinationFolder, string databaseArchiveInfo = "", string version = "")
	{
		// Stages everything under destinationFolder: EXPORT, DATA, DALTARA, INSTALLER and
		// BACKUP_LOG.txt. This is the same layout PrepareForRestore checks after unzipping.
		// errorMessage is never assigned, so success returns empty text; failures return the
		// compression error or throw.
		string errorMessage = "";
		_auditTrailsService.AddAuditEvent("Backup And Restore Log", EnumAuditEventLabel.START_BACKUP_OR_RESTORE.ToString(),
			new[] { "Full System Backup", version });

		// A path still containing '\' is treated as still carrying the extension: its last
		// EXTENSION.Length characters are cut and its separators become '/'. Both CreateBackup
		// paths already pass a stripped path with '/' separators.
		if (destinationFolder.Contains("\\"))
			destinationFolder = destinationFolder.Substring(0, destinationFolder.Length - EXTENSION.Length).Replace('\\', '/');
		if (System.IO.Directory.CreateDirectory(destinationFolder) == null)
		{
			return "Error creating backup folder!\r\n" + destinationFolder;
		}

		UpdateConsole("Exporting all data...");
		// Progress steps are in tenths of a percent. The steps 50+200+300+200+200+50 add up to
		// 1000, which the label shows as 100%.
		UpdatePercentageLabel(50, "", 2, 5);
		// PerformSilentExport either returns empty text or throws, so this adds nothing to the
		// log.
		m_log_file += PerformSilentExport(destinationFolder + "/EXPORT");

		UpdateConsole("Backing up daltaRa Data files...");
		UpdatePercentageLabel(200, "", 2, 5);
		_auditTrailsService.AddAuditEvent("Backup And Restore Log", EnumAuditEventLabel.REPORT_BACKUP_POINT.ToString(), new object[] { version });
		// The data copy passes ".git" and ".gitignore" as its two extra arguments, where the
		// installation copy passes empty strings.
		m_log_file += LOG.MakeEntry(ExportService.DirectoryCopy(DATA_DIR, destinationFolder + "/DATA", true, ".git", ".gitignore"));


		UpdateConsole("Backing up daltaRa Installation files...");
		UpdatePercentageLabel(300, "", 2, 5);
		m_log_file += LOG.MakeEntry(ExportService.DirectoryCopy(DALTARA_DIR, destinationFolder + "/DALTARA", true, "", ""));

		UpdateConsole("Compressing Backup...");
		UpdatePercentageLabel(200, "", 3, 5);
		// A failure to copy the installer files is only warned about and logged, and the backup
		// still completes. PrepareForRestore will later reject such a backup because INSTALLER
		// files are missing.
		m_log_file += CopyInstallerFiles(destinationFolder);

		// The archive section is written only when the caller passes archive info, which the
		// interactive path never does.
		if (databaseArchiveInfo.Length > 0)
		{
			m_log_file += "\n\n=============================Database Archive Information==========================================\n";
			m_log_file += databaseArchiveInfo + "\n";
			m_log_file += "daltaRa System backed up to: " + destinationFolder + ".zip\n";
			m_log_file += "=================================================================================================\n";
		}
		// The log is written before compressing so that it ends up inside the .ebackup.
		System.IO.File.WriteAllText(destinationFolder + "/BACKUP_LOG.txt", m_log_file);

		string compressDir = ExportService.CompressFiles(destinationFolder, destinationFolder + EXTENSION);
		// A compression failure is recognised only by "Exception" in the returned text. The
		// staging folder is then deleted, with ReadOnly cleared on the folder itself, and that
		// text is returned.
		if (compressDir.Contains("Exception"))
		{
			System.IO.DirectoryInfo deleter = new System.IO.DirectoryInfo(destinationFolder);
			if (deleter != null)
			{
				deleter.Attributes &= ~System.IO.FileAttributes.ReadOnly;
				deleter.Delete(true);
			}
			return compressDir;
		}

		UpdateConsole("Cleaning up...");
		UpdatePercentageLabel(200, "", 2, 5);
		// Kill The Unzipped Folder
		System.IO.DirectoryInfo deleter2 = new System.IO.DirectoryInfo(destinationFolder);
		// On success the staging folder is deleted too, leaving only destinationFolder +
		// EXTENSION.
		if (deleter2 != null)
		{
			deleter2.Attributes &= ~System.IO.FileAttributes.ReadOnly;
			deleter2.Delete(true);
		}
		UpdatePercentageLabel(50, "", 2, 5);
		UpdateConsole("Finished");
		_auditTrailsService.AddAuditEvent("Backup And Restore Log", EnumAuditEventLabel.BACKUP_OR_RESTORE_COMPLETED.ToString(),
			new[] { $"Full System Backup of Version: [{version}]" });

		if (!m_silentBackup)
		{
			// Holds the full bar on screen for a second before resetting it.
			System.Threading.Thread.Sleep(1000);
			m_progressLabel.Text = "";
			m_progressBar.Value = 0;
		}

		return errorMessage;
	}



	// Track Progress of CreateFullSystemBackup
	public void pollForConsoleInfo(object sender, System.EventArgs e)
	{
		// Takes the event-handler shape. It appends the whole log whenever the console does not
		// already contain it. An empty log is always contained, so nothing is added then.
		if (!m_consoleTextBox.Text.Contains(m_log_file))
		{
			m_consoleTextBox.Text += m_log_file + "\n";
			m_consoleTextBox.Update();
		}
	}

	private void UpdateConsole(string info)
	{
		if (m_silentBackup)
		{ return; }

		// Adds CRLF only when the text does not already contain one.
		m_consoleTextBox.Text += info + ((info.Contains("\r\n")) ? "" : "\r\n");
		m_consoleTextBox.Update();
	}

	/// <summary>
	/// Uses Defaults: Export All Everything...
	/// </summary>
	private string PerformSilentExport(string destinationFolder)
	{
		// Export takes its controls by ref, so throwaway ones are created here and none is placed
		// on a form. Every export option is switched on, one per name in Enum_Options, and the
		// audit end picker is disabled.
		try
		{
			var progressBar = new System.Windows.Forms.ProgressBar();
			var progressLabel = new System.Windows.Forms.Label();
			var auditReportPath = new System.Windows.Forms.TextBox();
			var auditStartTime = new System.Windows.Forms.DateTimePicker { Enabled = true };
			var auditEndTime = new System.Windows.Forms.DateTimePicker { Enabled = false };

			var options = new bool[System.Enum.GetNames(typeof(ExportService.Enum_Options)).Length];
			for (int i = 0; i < options.Length; i++)
			{
				options[i] = true;
			}

			var exporter = new ExportService(true, destinationFolder);
			exporter.Export(options, ref progressLabel, ref progressBar, ref auditStartTime, ref auditEndTime, ref auditReportPath);
		}
		catch (System.Exception e)
		{
			// Rethrown as a plain Exception carrying only the message; CreateBackup's outer catch
			// turns it into the returned error.
			throw new System.Exception(e.Message);
		}

		return "";
	}
	/// <summary>
	///  Button 'Restore Everything'
	/// </summary>
	public void RestoreBackup(ref System.Windows.Forms.Label progressLabel,
			ref System.Windows.Forms.ProgressBar progressBar,
			bool runningFromVisualStudio)
	{
		// Restore runs in two stages. The first picks and unpacks the file and reads its version.
		// The second checks that version, asks twice for confirmation with a forced backup in
		// between, and hands off to the external tool. Exits after unzipping delete the _UNZIPPED
		// folder through Rollback, except after a stage-two exception recognised as a path error.
		string inBackupFolder = "";
		string unzippedBackupLocation = "";
		string errorMessage = "";
		System.Version version = null;
		try
		{

			System.Windows.Forms.OpenFileDialog openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
			openFileDialog1.Filter = EXTENSION.ToUpper() + "|*" + EXTENSION;
			openFileDialog1.Title = "Restore Backup from '" + EXTENSION.Substring(1) + "' File";
			openFileDialog1.InitialDirectory = null;
			openFileDialog1.InitialDirectory = System.IO.Path.GetFullPath(m_packagedContentsPath); ;
			openFileDialog1.RestoreDirectory = false;
			openFileDialog1.FileName = "";
			// Cancelling the picker records a completed-restore audit event and returns without
			// touching anything on disk.
			if (openFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.Cancel)
			{
				_auditTrailsService.AddAuditEvent("Backup And Restore Log", EnumAuditEventLabel.BACKUP_OR_RESTORE_COMPLETED.ToString(),
					new[] { "Full System Restore" });

				return;
			}
			// For "X:\B\name.ebackup" this gives "X:/B/name", and the unpacked copy goes to
			// "X:/B/name_UNZIPPED".
			inBackupFolder = openFileDialog1.FileName.Substring(0, openFileDialog1.FileName.Length - EXTENSION.Length).Replace('\\', '/');
			unzippedBackupLocation = inBackupFolder + "_UNZIPPED";
			errorMessage += PrepareForRestore(inBackupFolder, unzippedBackupLocation);
			if (errorMessage.Length > 0)
			{
				ShowError(errorMessage, "Restore", true);
				Rollback(unzippedBackupLocation);
				return;
			}

			// The version is read from the unpacked installation's manifest. The Version
			// constructor throws on text it cannot parse, which lands in the catch below.
			version = new System.Version(GetVersionFromManifest(unzippedBackupLocation + "/DALTARA", MANIFEST_FILENAME));
		}
		catch (System.Exception e)
		{
			ShowError(e.Message, "Restore", true);
			// A cleanup failure is reported separately, after the original error has already been
			// shown.
			try
			{ Rollback(unzippedBackupLocation); }
			catch (System.Exception cleanupUnzippedData)
			{
				bool wasFileOrPathError = false;
				ManageException("Cleanup Error - " + cleanupUnzippedData.Message, ref wasFileOrPathError);
			}
			return;
		}

		try
		{
			string unzipName = inBackupFolder + "_UNZIPPED";

			if (version.CompareTo(m_cutoffVersion) < 0)
			{
				string cv = m_cutoffVersion.ToString();
				string wrongAppVersionError =
					"The software version " + version.ToString() +
					" is not compatible with the current Restore functionality.\r\n" +
					"Must be greater than or equal to " + cv;
				ShowError(wrongAppVersionError, "Restore", false);
				Rollback(unzipName);
				return;
			}

			string ok = ShowPrologMessage(unzipName + "/DALTARA");
			if (ok == "Cancel")
			{
				Rollback(unzipName);
				return;
			}

			// If the safety backup is declined or fails, the result contains the error token and
			// the restore aborts.
			string info = CreateFullSystemBackupBeforeRestore();
			if (info.Contains(GetErrorToken()))
			{
				Rollback(unzipName);
				return;
			}

			var message = $"The daltaRa Software will now close to restore the backup: \n{inBackupFolder}.\n" +
				"\nOnce the restore operation is complete, the daltaRa Software will restart.\n This process may take a few minutes.\n" +
				"\nClick 'Ok' to close the daltaRa Software and restore the backup or click 'Cancel'.";
			string response = ShowMessage(message, "OK|Cancel");
			if (response == "Cancel")
			{
				Rollback(unzipName);
				return;
			}

			_auditTrailsService.AddAuditEvent("Backup And Restore Log", EnumAuditEventLabel.START_BACKUP_OR_RESTORE.ToString(),
				new object[] { "Full System Restore", version });

			// RunRestore ends the whole process once the tool is running; it returns only when the
			// tool could not be started or seen.
			errorMessage = RunRestore(unzipName, runningFromVisualStudio);
			// if we got there - rollback...
			Rollback(unzipName);
			ShowMessage("Restore Failed!\n\n" + errorMessage + "\n\nContact Tech Support.", "OK");
		}
		catch (System.Exception e)
		{
			// A path or file error, meaning one that has extra help text, skips the cleanup
			// attempt.
			bool wasFileOrPathError = false;
			ManageException(e.Message, ref wasFileOrPathError);
			if (!wasFileOrPathError)
			{
				try
				{ Rollback(inBackupFolder + "_UNZIPPED"); }
				catch (System.Exception cleanupUnzippedData)
				{ ManageException("Cleanup Error - " + cleanupUnzippedData.Message, ref wasFileOrPathError); }
			}

		}
		// The caller's label and bar are reset on every path that reaches here; the early returns
		// above leave them as they are.
		progressLabel.Text = "";
		progressBar.Value = 0;
	}

	/// <summary>
	/// Shows the message as a Restore error. wasFileOrPathError reports whether
	/// GetExtraInfoForPathErrors found any extra text for the message.
	/// </summary>
	private void ManageException(string ex_msg, ref bool wasFileOrPathError, bool showExtraInfoOnPathErrors = true)
	{
		string nl = System.Environment.NewLine;
		string errorMessage = "ERROR:" + nl + ex_msg + nl;
		ShowError(errorMessage, "Restore", showExtraInfoOnPathErrors);
		wasFileOrPathError = CommonMethods.GetExtraInfoForPathErrors(ex_msg).Length > 0;
	}

	private string PrepareForRestore(string backupFolderNamePath, string unzippedBackupFolderPath)
	{
		// Unzipping and checking run on a worker thread while this thread animates the bar by 1000
		// and then polls threadFinished. The lambda and the ref argument refer to the same
		// captured variable, so the wait sees the worker's flag. Each return in the lambda sets
		// the flag first.
		bool threadFinished = false;
		string errors = "";
		var thread = new System.Threading.Thread(() =>
		{
			string selectedFile = backupFolderNamePath + EXTENSION;

			if ((errors = ValidateUrl(selectedFile)).Length > 0)
			{ threadFinished = true; return; }

			if (System.IO.Directory.Exists(unzippedBackupFolderPath))
			{ CleanupUnzippedData(unzippedBackupFolderPath); }

			errors = ExportService.ExtractFiles(selectedFile, unzippedBackupFolderPath);

			var urls = new string[] {
				unzippedBackupFolderPath,
				unzippedBackupFolderPath + "/DALTARA",
				unzippedBackupFolderPath + "/DALTARA/daltaRaApp.exe.manifest",
				unzippedBackupFolderPath + "/DATA",
				unzippedBackupFolderPath + "/INSTALLER",
				unzippedBackupFolderPath + "/INSTALLER/setup.exe",
				unzippedBackupFolderPath + "/INSTALLER/Setup.msi"
			};
			// The first missing path stops the check and its message is returned. The list mirrors
			// the layout CreateFullSystemBackup writes.
			for (int i = 0; i < urls.Length; i++)
			{ if ((errors = ValidateUrl(urls[i])).Length > 0) { threadFinished = true; return; } }
			threadFinished = true;
		});
		thread.SetApartmentState(System.Threading.ApartmentState.MTA);
		thread.IsBackground = true;
		thread.Start();
		UpdatePercentageLabel(1000, "Preparing For Restore...", 2, 5);
		WaitForThreadToFinish(ref threadFinished);
		return errors;
	}

	/// <summary>
	/// Names ending in .exe, .msi, .manifest, .txt or the backup extension must be existing files;
	/// anything else must be an existing folder. Returns empty text when the path is present.
	/// </summary>
	private string ValidateUrl(string url)
	{
		if (url.EndsWith(".exe") || url.EndsWith(".msi") || url.EndsWith(".manifest")
			|| url.EndsWith(".txt") || url.EndsWith(EXTENSION))
		{
			if (!System.IO.File.Exists(url))
			{ return FILE_ERR_MSG + url; }
		}
		else
			if (!System.IO.Directory.Exists(url))
		{
			return PATH_ERR_MSG + url;
		}
		return "";
	}

	private string ShowPrologMessage(string fileToRestore)
	{
		// Returns the chosen button; the caller treats only "Cancel" as a reason to stop.
		string returnResult = "";
		string restoreVersion = "";
		try
		{
			restoreVersion = GetVersionFromManifest(fileToRestore, MANIFEST_FILENAME);
			string message = $"You are about to Restore daltaRa Version: {restoreVersion}{System.Environment.NewLine}{System.Environment.NewLine}" +
				$"WARNING{System.Environment.NewLine}Restoring a Backup may affect or lose:{System.Environment.NewLine}" +
				$"• 21 CFR Part 11{System.Environment.NewLine}• User Accounts{System.Environment.NewLine}• Workflows{System.Environment.NewLine}• Targeted Updates" +
				$"{System.Environment.NewLine}etc...{System.Environment.NewLine}{System.Environment.NewLine}" +
				$"Click 'Ok' to proceed or 'Cancel' to stop and exit.";

			returnResult = ShowMessage(message, "OK|Cancel");
		}
		catch (System.Exception e)
		{ throw e; }
		return returnResult;
	}

	/// <summary>
	/// Deletes the folder on a worker thread while the bar animates back to zero, then waits for
	/// the worker. A cleanup error is thrown rather than returned.
	/// </summary>
	private string Rollback(string fileToCleanup)
	{
		bool threadFinished = false;
		string errors = "";
		var thread = new System.Threading.Thread(() =>
		{ errors = CleanupUnzippedData(fileToCleanup); threadFinished = true; });
		thread.SetApartmentState(System.Threading.ApartmentState.MTA);
		thread.IsBackground = true;
		thread.Start();
		RollbackPercentageBar("Backing out of Restore...");
		WaitForThreadToFinish(ref threadFinished);
		if (errors.Length > 0)
		{ throw new System.Exception(errors); }
		return "";
	}

	/// <summary>
	/// Busy-waits in 20 ms sleeps and returns only once the flag is set, with no time limit.
	/// </summary>
	private void WaitForThreadToFinish(ref bool threadFinished)
	{
		do
		{ System.Threading.Thread.Sleep(20); }
		while (!threadFinished);
	}

	private string CleanupUnzippedData(string unzippedfolder)
	{
		try
		{
			// A missing folder counts as success. Other failures come back as the exception
			// message instead of being thrown.
			if (!System.IO.Directory.Exists(unzippedfolder))
			{ return ""; }

			var folder = new System.IO.DirectoryInfo(unzippedfolder);
			folder.Attributes &= ~System.IO.FileAttributes.ReadOnly;
			folder.Delete(true);
		}
		catch (System.Exception e)
		{ return e.Message; }
		return "";
	}

	private string GetVersionFromManifest(string manifestLocation, string manifestName)
	{
		string result = "";
		char cSpace = ' ';
		char cEquals = '=';
		char cQuote = '"';
		try
		{
			var lines = System.IO.File.ReadAllLines(System.IO.Path.Combine(manifestLocation, manifestName));
			for (int i = 0; i < lines.Length; i++)
			{
				if (lines[i].Contains("<entryPoint>"))
				{
					result = lines[i + 1].Trim(cSpace).Split(cSpace)[2].Split(cEquals)[1].Trim(cQuote);
					break;
				}
			}
		}
		catch (System.Exception e)
		{ throw new System.Exception(e.Message); }
		return result;
	}

	private string RunRestore(string unzippedRestoreFilesLocation, bool runningFromVisualStudio)
	{
		// Starts the restore tool from the Current folder with the unpacked path in quotes
		// followed by "true" or "false", for example "X:/B/name_UNZIPPED" false.
		string filename = System.IO.Path.Combine(daltaRaSpecialFolders.BaseRootFolder, "Current", "priveTor.exe");
		System.Diagnostics.ProcessStartInfo si = new System.Diagnostics.ProcessStartInfo();
		si.Arguments = '\"' + unzippedRestoreFilesLocation + '\"' + ((runningFromVisualStudio) ? " true" : " false");
		si.FileName = filename;
		System.Diagnostics.Process restoreTool;
		try
		{
			restoreTool = System.Diagnostics.Process.Start(si);
		}
		catch
		{
			return "Could not start: priveTor.exe";
		}

		// Polls 20 times at 50 ms, about one second in total, for a process named "priveTor", or
		// the one started still running (under Mono a program's process is named for the
		// runtime). As soon as one is found the whole application exits with code 0 so the tool
		// can replace its files.
		int limit = 20;
		do
		{
			System.Threading.Thread.Sleep(50);
			var p = System.Diagnostics.Process.GetProcessesByName("priveTor");
			if (p.Length > 0 || (restoreTool != null && !restoreTool.HasExited))
			{
				System.Environment.Exit(0);
			}
		} while (--limit > 0);
		return "Failed to start 'priveTor' application!";
	}

	private string CopyInstallerFiles(string destinationFolder)
	{
		// Both copies sit inside one try, so a failed first copy also skips the second. The
		// failure is warned about through ShowMessage and returned as log text, not thrown.
		if (System.IO.Directory.CreateDirectory(destinationFolder + "/INSTALLER") == null)
		{ return "Failed to Create Directory: " + destinationFolder + "/INSTALLER"; }
		try
		{
			System.IO.File.Copy(System.IO.Path.Combine(daltaRaSpecialFolders.BaseRootFolder, "Current", "Setup.msi"), destinationFolder + "/INSTALLER/Setup.msi");
			System.IO.File.Copy(System.IO.Path.Combine(daltaRaSpecialFolders.BaseRootFolder, "Current", "setup.exe"), destinationFolder + "/INSTALLER/setup.exe");
		}
		catch
		{
			ShowMessage("Restore Functionality Not Found Warning...\n\nProblem encountered while creating backup.\nYou may not be able to perform a Restore from this backup.\n\nClick OK to continue.",
				"OK");
			return "Failed to Copy Installer Files: C:/daltaRa/Current/*  -To-  " + destinationFolder + "/INSTALLER";
		}
		return "";
	}

	private string GetBackupFileNameAndPathFromUser(string softwareVersion)
	{
		System.Windows.Forms.SaveFileDialog saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
		saveFileDialog1.Filter = EXTENSION.ToUpper() + "|*" + EXTENSION;
		saveFileDialog1.Title = "Save Backup as '" + EXTENSION.Substring(1) + "' File";
		saveFileDialog1.InitialDirectory = null;
		saveFileDialog1.InitialDirectory = System.IO.Path.GetFullPath(m_packagedContentsPath);
		saveFileDialog1.RestoreDirectory = false;
		saveFileDialog1.FileName = $"{BACKUP_FILENAME_TOKEN}{softwareVersion}{new daltaRaDateTime().GetDateString(true).Replace("/", "-").Replace(" ", "-").Replace(":", "-")}{EXTENSION}";
		if (saveFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.Cancel)
		{
			return "";
		}
		return saveFileDialog1.FileName;
	}

	private string CreateFullSystemBackupBeforeRestore()
	{
		// Any reply other than "Continue", in any case, returns the bare error token so
		// RestoreBackup aborts.
		string reply = ShowMessage("Backup\r\n\r\n" +
			"A System Backup needs to be performed before Restoring.\r\n" +
			"This is done in case you wish to come back to this version.\r\n\r\n", "Cancel Restore and Backup|Continue");
		if (reply.ToUpper() != "CONTINUE")
		{
			return GetErrorToken();
		}
		// Resets the bar so the backup's own 1000 tenths start from zero instead of adding to the
		// 1000 shown while preparing. The backup shows its errors but skips the explorer prompt.
		m_progressLabel.Text = "";
		m_progressBar.Value = 0;
		return CreateBackup("", true, true);
	}

	/// <summary>
	/// Advances the bar in steps of overrideIncrement until at least percentageToAdd has been
	/// added, sleeping updateSpeed ms per step. For example, 50 in steps of 5 takes ten steps and
	/// about 20 ms, while 52 adds 55. Values are tenths of a percent, so the label shows Value /
	/// 10.
	/// </summary>
	public void UpdatePercentageLabel(int percentageToAdd, string info = "", int updateSpeed = 2, int overrideIncrement = 5)
	{
		if (m_silentBackup)
		{ return; }

		for (int i = 0; i < percentageToAdd; i += overrideIncrement)
		{
			m_progressBar.Value += overrideIncrement;
			m_progressLabel.Text = System.Convert.ToString(m_progressBar.Value / 10) + "% Complete... " + info;
			m_progressLabel.Update();
			System.Threading.Thread.Sleep(updateSpeed);
		}
	}

	/// <summary>
	/// Steps the bar down from its current value by overrideIncrement while i stays at or above
	/// zero. From 1000 that takes 201 steps and ends at 0, but from 7 it stops at 2. The label is
	/// cleared afterwards.
	/// </summary>
	public void RollbackPercentageBar(string info = "", int updateSpeed = 2, int overrideIncrement = 5)
	{
		if (m_silentBackup)
		{ return; }

		for (int i = m_progressBar.Value; i > -1; i -= overrideIncrement)
		{
			m_progressBar.Value = i;
			m_progressLabel.Text = System.Convert.ToString(m_progressBar.Value / 10) + "% Complete... " + info;
			m_progressLabel.Update();
			System.Threading.Thread.Sleep(updateSpeed);
		}
		m_progressLabel.Text = "";
		m_progressLabel.Update();
	}
}
