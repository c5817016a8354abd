/*
 * Runs the backup, restore and archive screen. The Backup and Restore buttons each hand the work
 * to a BackupController built around a BackupService. On the archive side the user picks Audit
 * Trails or Workflow Reports; all entries of that store are loaded, and a date picker is limited
 * to the dates of its first and last entry. Each picked date recomputes what share of the entries
 * falls inside the range. Archiving then runs fixed steps on worker threads (full backup, removal,
 * CSV/PDF export, zip) while the UI thread moves the progress bar and waits on a shared completion
 * flag. The date bounds, cached lists and workflow run ids set during selection are read later by
 * the archive run.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Database;
using daltaRa.Database.WorkflowReports;
using daltaRa.BusinessLayer;
using System.Collections.Generic;
using System.IO;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Export;
using System.Security.Policy;
using System.Drawing;
using daltaRa.BusinessLayer.Backup;
using daltaRa.ApplicationLayer;

namespace daltaRa.PresentationLayer.Views
{
    /// <summary>
    /// Basic functionality for displaying a form.
    /// </summary>
    public partial class BackupForm : Form
    {
        /// <summary>
        /// Set when backupBtn_Click starts and cleared when it ends, so a click that arrives while
        /// it is set is ignored. The restore and archive flags below work the same way for their
        /// own buttons.
        /// </summary>
        public bool m_backupButtonProcessing = false;
        public bool m_restoreButtonProcessing = false;
        public bool m_archiveButtonProcessing = false;

        //Archive data members
        private bool m_archiveMode = false;
        /// <summary>
        /// Passed on to BackupController.RestoreBackup; the form itself never branches on it.
        /// </summary>
        private bool m_runningFromVisualStudio = false;
        /// <summary>
        /// Set while UpdateArchiveControls rewrites the picker's MinDate, MaxDate and Value,
        /// because each of these can raise ValueChanged; while it is true,
        /// UpdateRemovalDatesAndPercentage returns at once.
        /// </summary>
        private bool m_dontProcessPercentage = false;
        /// <summary>
        /// Whole-number percentage worked out by UpdateRemovalDatesAndPercentage; it appears in the
        /// confirmation popup, in the text stored with the backup and in the final summary.
        /// </summary>
        private int m_percentageToRemove = 0;
        /// <summary>
        /// m_fromDate and m_toDate start as the local times of the first and last entry of the
        /// selected store, and the picker then moves m_toDate; m_selectedDate only feeds the status
        /// label.
        /// </summary>
        private DateTime m_fromDate, m_toDate, m_selectedDate;

        private readonly AuditTrailsService m_auditService;
        /// <summary>
        /// Every audit entry, read by SetDatesForAudit. The picker handler and
        /// UpdateRemovalDatesAndPercentage index it, so it has to be loaded before a date is picked
        /// with Audit Trails checked.
        /// </summary>
        List<DbAuditTrails> m_AuditTrails = null;

        private WorkflowReportsService m_reportsService;
        /// <summary>
        /// Plays the same role as m_AuditTrails for workflow report events and is loaded by
        /// SetDatesForReports.
        /// </summary>
        List<DbWorkflowReportEvent> m_WFReportsEvents = null;
        /// <summary>
        /// Distinct WorkflowRunId values of the entries inside the chosen range.
        /// CreateRemovalStringForInclusionInBackupZip fills it, and the removal thread passes it to
        /// the batch delete of workflow runs.
        /// </summary>
        List<string> m_wfId = null;

        /// <summary>
        /// Number of entries in the chosen range, counted by
        /// CreateRemovalStringForInclusionInBackupZip and reported in the final progress line and
        /// summary.
        /// </summary>
        private long m_numOfRRecordsToArchive = 0;
        /// <summary>
        /// 86,400 seconds; adding DAY_IN_SECONDS - 1 (86,399) to a date's midnight gives 23:59:59
        /// of that same day.
        /// </summary>
        private const long DAY_IN_SECONDS = 24 * 60 * 60;

        //Archive backup information
        private String m_log = "";

        //------------------------------------------------------------------
        /// <summary>
        /// Constructor 
        /// </summary>
        public BackupForm(bool runningFromVisualStudio, bool archiveMode)
        {
            // Has to run first, because every later step, Setup included, works on the
            // designer-created controls.
            InitializeComponent();
            // With TopLevel false the form is not a top-level window, so it can be placed inside
            // another container like an ordinary control.
            TopLevel = false;
            m_archiveMode = archiveMode;
            m_runningFromVisualStudio = runningFromVisualStudio;

            m_auditService = new AuditTrailsService();
            m_reportsService = new WorkflowReportsService();
            m_wfId = new List<string>(); //for use when deleting all runs which have a WFReport entry in the current time-span.

            Setup();
        }

        //------------------------------------------------------------------
        /// <summary>
        /// We use this when creating a backup or restoring one.  If the user RESTOREs what they first backed up
        /// we will not need this as it will backup the current state of the system AFTER a restore.
        /// </summary>
        /// <param name="message"></param>
        /// <param name="buttons"></param>
        /// <returns></returns>
        public string ShowMessage(string message, string buttons)
        {
            // Returns whatever the popup returns for the clicked button. The buttons argument is a
            // pipe-separated list such as "OK|Cancel", as in the archive confirmation. The button
            // handlers subscribe this method to BackupService.ShowMessage.
            return CSPopup.Helpers.ShowPopup(message, buttons);
        }

        //------------------------------------------------------------------
        /// <summary>
        /// Report in AuditTrail
        /// </summary>
        /// <param name="info"></param>
        public void ReportAuditEvent(string info)
        {
            // Records a START_BACKUP_OR_RESTORE audit event under "System" and "Backup And
            // Restore", with the caller's text as the detail.
            PresentationLayer.Models.AuditTrailsModel.ReportAction(
                "System",
                "Backup And Restore",
                EnumAuditEventLabel.START_BACKUP_OR_RESTORE.ToString(),
                info);
        }

        //------------------------------------------------------------------
        /// <summary>
        /// Setup the ui form.
        /// </summary>
        private void Setup()
        {
            // Setting BackColor to Transparent on the next line needs this style first; without it
            // that assignment is rejected.
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            BackColor = Color.Transparent;
            Text = "";

            //Setup any form items from sytemConfig.
            AppGlobals.DISPLAY.ScaleFormToScreen(this);

            // The bar is sized in proportion to the scaled form: 8 scaled pixels from the left, at
            // 93% of the height, 98.1% of the width and 4.3% of the height tall. For a 961 x 588
            // form this gives y 546, width 942 and height 25.
            progressBar.SetBounds(
                        CSPopup.SysTools.sn(8), 
                        (int)(Bounds.Height * 0.93f),
                        (int)(Bounds.Width * 0.981f),
                        (int)(Bounds.Height * 0.043f));

            progressBar.ForeColor = CSPopup.Skin_1.Skin.Orange;
            progressBar.BackColor = CSPopup.Skin_1.Skin.DarkestGray;
            progressBar.Style = ProgressBarStyle.Continuous;
            // A maximum of 1000 lets updateProgress count in tenths of a percent; the label shows
            // Value * 0.1, so a Value of 455 reads "45.5% Complete...".
            progressBar.Maximum = 1000;
            progressBar.Visible = true;
            progressBar.Update();

            progressLabel.Text = "";
            progressLabel.BackColor = Color.Transparent;
            // Places the label 25 pixels above the bar, half the form width wide.
            progressLabel.SetBounds(progressBar.Bounds.X, progressBar.Bounds.Y - 25, Bounds.Width / 2, (int)(Bounds.Height * 0.01f));
            progressLabel.Visible = true;

            // Gives each button the shared skin and its AuthTask permission; the designer leaves
            // AuthTask at its default, so these calls supply the values actually used.
            SetupButtonAppearance(ref backupBtn, "Backup", EnumPermission.daltaRa_Backup_Function);
            SetupButtonAppearance(ref restoreBtn, "Restore", EnumPermission.daltaRa_Restore_Function);
            SetupButtonAppearance(ref archiveBtn, "Archive", EnumPermission.daltaRa_Archive_Function);

            backupAndRestoreTextBox.Width = (int)(Bounds.Width * 0.926f);
            backupAndRestoreTextBox.Font = CSPopup.eFont.Font("Calibri", CSPopup.SysTools.sn(12), FontStyle.Regular);
            backupAndRestoreTextBox.ForeColor = CSPopup.Skin_1.Skin.Orange;
            backupAndRestoreTextBox.BackColor = CSPopup.Skin_1.Skin.FuncGray;
            backupAndRestoreTextBox.ShortcutsEnabled = false;
            backupAndRestoreTextBox.ReadOnly = true;

            backupAndRestorePanel.Width = (int)(Bounds.Width * 0.96f);
            backupAndRestoreLabel.Location = new Point((int)(Bounds.Width * 0.398f), (int)(Bounds.Height * 0.011f));
            backupAndRestoreLabel.Font = new Font("Calibri", CSPopup.SysTools.sn(16f), FontStyle.Regular);

            //Set up archive mode
            archiveLabel.Visible = false;
            // The archive panel stays hidden unless the form was built in archive mode; in that
            // case RevealDatabaseArchivePanel narrows the backup panel to make room for it.
            archivePanel.Visible = false;

            archiveLabel.Font = new Font("Calibri", CSPopup.SysTools.sn(16f), FontStyle.Regular);

            // Seeds m_selectedDate from the picker's starting value so the status label has a date
            // before the user picks one.
            m_selectedDate = archiveDateTimePicker.Value;
            
            if (m_archiveMode)
            {
                RevealDatabaseArchivePanel();
            }
        }

        //------------------------------------------------------------------
        /// <summary>
        /// Update the look of the buttons.
        /// </summary>
        /// <param name="title"></param>
        /// <param name="permission"></param>
        private void SetupButtonAppearance(ref RoundButton button, string title, EnumPermission permission)
        {
            // Hover and pressed colours are set to the normal back colour, so the flat button
            // keeps one colour when hovered or clicked and only the orange border marks it.
            button.FlatStyle = FlatStyle.Flat;
            button.ForeColor = CSPopup.Skin_1.Skin.LightestWhite;
            button.BackColor = CSPopup.Skin_1.Skin.FuncGray;
            button.FlatAppearance.MouseOverBackColor = button.BackColor;
            button.FlatAppearance.MouseDownBackColor = button.BackColor;
            button.FlatAppearance.BorderColor = CSPopup.Skin_1.Skin.Orange;
            button.FlatAppearance.BorderSize = CSPopup.SysTools.sn(1);
            button.Font = CSPopup.eFont.Font("Calibri", CSPopup.SysTools.sn(15), FontStyle.Regular);
            button.Text = title;
            button.AuthTask = permission;
        }

        /// <summary>
        /// Splits the form in two: backup/restore on the left at about 47% of the width and the
        /// archive panel beside it. Every archive input starts disabled except the database radio
        /// buttons; UpdateArchiveControls enables them once a store that has data is chosen.
        /// </summary>
        private void RevealDatabaseArchivePanel()
        {
            //Show archive panel outline and enable use.
            backupAndRestoreTextBox.Width = (int)(Bounds.Width * 0.435f);// Keep the window small when operating in Archive mode.

            backupAndRestorePanel.Width = (int)(Bounds.Width * 0.47f);// Keep the window small when operating in Archive mode.
            backupAndRestoreLabel.Location = new Point((int)(Bounds.Width * 0.16f), (int)(Bounds.Height * 0.011f));
            archivePanel.Visible = true;
            archiveLabel.Visible = true;
            archiveLabel.Location = new Point((int)(Bounds.Width * 0.166f), (int)(Bounds.Height * 0.011f));

            databaseSelectGroupBox.Font = new Font("Calibri", CSPopup.SysTools.sn(13f), FontStyle.Regular);
            databaseSelectGroupBox.Text = "Database Selection";

            WFReportsDynamicRadioButton.Text = "  Workflow Reports";
            WFReportsDynamicRadioButton.Font = new Font("Calibri", CSPopup.SysTools.sn(13f), FontStyle.Regular);

            AudtiTrailsDynamicRadioButton.Text = "  Audit Trails";
            AudtiTrailsDynamicRadioButton.Font = new Font("Calibri", CSPopup.SysTools.sn(13f), FontStyle.Regular);

            daltaRaDynamicRadioButton.Text = "  daltaRa";
            daltaRaDynamicRadioButton.Font = new Font("Calibri", CSPopup.SysTools.sn(13f), FontStyle.Regular);
            // Only Audit Trails and Workflow Reports can be selected, and these are the only two
            // that archiveBtn_Click accepts.
            daltaRaDynamicRadioButton.Visible = false;

            dateRangeLabel.Location = new Point((int)(Bounds.Width * 0.014f), (int)(Bounds.Height * 0.065f));
            dateRangeLabel.Font = new Font("Calibri", CSPopup.SysTools.sn(13f), FontStyle.Regular);
            dateRangeLabel.UseMnemonic = false; // This will prevent the '&' character being converted to an underscore.
            dateRangeLabel.Text = "Select a date to archive between:";
            dateRangeLabel.Enabled = false;

            removalStatusLabel1.Location = new Point((int)(Bounds.Width * 0.014f), (int)(Bounds.Height * 0.326f));
            removalStatusLabel1.Text = "Archive Data between: ";
            removalStatusLabel1.Font = new Font("Calibri", CSPopup.SysTools.sn(13f), FontStyle.Regular);
            removalStatusLabel1.Enabled = false;

            removalStatusLabel2.Location = new Point((int)(Bounds.Width * 0.014f), (int)(Bounds.Height * 0.362f));
            removalStatusLabel2.Text = "";
            removalStatusLabel2.Font = new Font("Calibri", CSPopup.SysTools.sn(13f), FontStyle.Regular);
            removalStatusLabel2.Enabled = false;

            archiveDateTimePicker.Font = new Font("Calibri", CSPopup.SysTools.sn(12f), FontStyle.Regular);
            archiveDateTimePicker.Enabled = false;
            archiveDateTimePicker.Location = new Point((int)(Bounds.Width * 0.238f), (int)(Bounds.Height * 0.165f));

            datePromptLabel.Font = new Font("Calibri", CSPopup.SysTools.sn(12f), FontStyle.Regular);
            datePromptLabel.Text = "Select date to archive to:";
            datePromptLabel.Enabled = false;
            datePromptLabel.Visible = true;
            datePromptLabel.Location = new Point((int)(Bounds.Width * 0.235f), (int)(Bounds.Height * 0.128f));

            archiveTextBox.Font = new Font("Calibri", CSPopup.SysTools.sn(12f), FontStyle.Regular);
            archiveTextBox.Width = (int)(Bounds.Width * 0.44f);
            archiveTextBox.ForeColor = CSPopup.Skin_1.Skin.Orange;
            archiveTextBox.BackColor = CSPopup.Skin_1.Skin.FuncGray;
            archiveTextBox.ShortcutsEnabled = false;
            archiveTextBox.Enabled = false;
            archiveTextBox.ReadOnly = true;

            // Update repaints straight away instead of waiting for the next paint message.
            Update();
        }

        //------------------------------------------------------------------
        /// <summary>
        /// Hide archive panel and show the minimum window size so the button bar is centered.
        /// </summary>
        private void HideDatabaseArchivePanel()
        {
            // Puts back the full-width sizes and label position from Setup; the same ratios appear
            // in both places, so a change must be made in both.
            backupAndRestorePanel.Width = (int)(Bounds.Width * 0.96f);
            backupAndRestoreTextBox.Width = (int)(Bounds.Width * 0.926f);
            backupAndRestoreLabel.Location = new Point((int)(Bounds.Width * 0.398f), (int)(Bounds.Height * 0.011f));

            archivePanel.Visible = false;

            Update();
        }

        //------------------------------------------------------------------
        private void DisableArchivePanel()
        {
            // Locks the date and database inputs during an archive run, because the worker threads
            // read the radio buttons' Checked state; archiveTextBox stays enabled so it can keep
            // receiving progress text.
            dateRangeLabel.Enabled = false;
            removalStatusLabel1.Enabled = false;
            removalStatusLabel2.Enabled = false;
            archiveDateTimePicker.Enabled = false;
            datePromptLabel.Enabled = false;

            WFReportsDynamicRadioButton.Enabled = false;
            AudtiTrailsDynamicRadioButton.Enabled = false;
            daltaRaDynamicRadioButton.Enabled = false;
            databaseSelectGroupBox.Enabled = false;

            Update();
        }

        //------------------------------------------------------------------
        private void ResetArchivePanel()
        {
            // Returns the archive panel to its starting state after a finished run, a failed
            // backup or an empty store.
            WFReportsDynamicRadioButton.Enabled = true;
            AudtiTrailsDynamicRadioButton.Enabled = true;
            daltaRaDynamicRadioButton.Enabled = true;

            // Unchecking raises each CheckedChanged handler, but each of them returns at once when
            // its button is unchecked, so nothing is reloaded here.
            WFReportsDynamicRadioButton.Checked = false;
            AudtiTrailsDynamicRadioButton.Checked = false;
            daltaRaDynamicRadioButton.Checked = false;
            daltaRaDynamicRadioButton.Visible = false;

            dateRangeLabel.Text = "Select a date to archive between:";
            dateRangeLabel.Enabled = false;

            removalStatusLabel1.Text = "Remove Data between: ";
            removalStatusLabel1.Enabled = false;

            removalStatusLabel2.Text = "";
            removalStatusLabel2.Enabled = false;

            archiveDateTimePicker.Enabled = false;
            datePromptLabel.Enabled = false;

            archiveTextBox.Enabled = false;
            archiveTextBox.Text = "Console Ready...";

            databaseSelectGroupBox.Enabled = true;

            // updateProgress only ever adds to Value, so each run has to start again from 0;
            // without this reset a second run would push Value past the 1000 maximum.
            progressBar.Value = 0;
            progressLabel.Text = "";

            Update();
        }

        //------------------------------------------------------------------
        /// <summary>
        /// On backup
        /// </summary>
        private void backupBtn_Click(object sender, EventArgs e)
        {
            if (!m_backupButtonProcessing)
            {
                m_backupButtonProcessing = true;
                Models.AuditTrailsModel.ReportAction(
                            "Navigate",
                            "Backup And Restore Log",
                            EnumAuditEventLabel.BACKUP_AND_RESTORE_CLICK.ToString(),
                            "Backup");

                // ShowMessage is a static event on BackupService; adding the handler only when it
                // is null stops repeated clicks from subscribing it again.
                if(BackupService.ShowMessage == null)
                    BackupService.ShowMessage += ShowMessage;

                //Create a backup
                BackupController backupController = new BackupController(new BackupService(this, false));
                // Runs synchronously on the UI thread with an empty description, unlike the
                // archive run, which passes the removal summary.
                backupController.CreateBackup("", true); 

                m_backupButtonProcessing = false;
            }
        }

        //------------------------------------------------------------------
        /// <summary>
        /// On restore
        /// </summary>
        private void restoreBtn_Click(object sender, EventArgs e)
        {
            if (!m_restoreButtonProcessing)
            {
                m_restoreButtonProcessing = true;
                Models.AuditTrailsModel.ReportAction(
                            "Navigate",
                            "Backup And Restore Log",
                            EnumAuditEventLabel.BACKUP_AND_RESTORE_CLICK.ToString(),
                            "Restore");

                if (BackupService.ShowMessage == null)
                    BackupService.ShowMessage += ShowMessage;

                //Restore a backup
                BackupController backupController = new BackupController(new BackupService(this, false));
                // The label and the bar are passed by ref so the controller can drive this form's
                // progress display during the restore.
                backupController.RestoreBackup(ref progressLabel, ref progressBar, m_runningFromVisualStudio);

                m_restoreButtonProcessing = false;
            }
        }

        //------------------------------------------------------------------
        /// <summary>
        /// On archive
        /// </summary>
        private void archiveBtn_Click(object sender, EventArgs e)
        {
            if (!m_archiveButtonProcessing)
            {
                m_archiveButtonProcessing = true;

                Models.AuditTrailsModel.ReportAction(
                            "Navigate",
                            "Backup And Restore Log",
                            EnumAuditEventLabel.BACKUP_AND_RESTORE_CLICK.ToString(),
                            "Archive");

                // Only the two visible stores can be archived; if neither is checked, a popup
                // appears and nothing else runs.
                if (WFReportsDynamicRadioButton.Checked || AudtiTrailsDynamicRadioButton.Checked)
                {
                    // The returned bool is ignored here; either way the processing flag is cleared
                    // below.
                    DoDatabaseArchiveAndBackupByDate();
                }
                else
                {
                    CSPopup.Helpers.ShowPopup("Database Archive\r\n\r\nSelect a Database first.");
                }
            
                m_archiveButtonProcessing = false;
            }
        }
        //------------------------------------------------------------------
        private void DoDatabaseArchiveAndBackupByPercentage()
        {

        }

        //------------------------------------------------------------------
        private bool DoDatabaseArchiveAndBackupByDate()
        {
            // The trimmed radio text, such as "Workflow Reports", is used in every message and,
            // with its spaces removed, in the zip folder name.
            string dbName = GetSelectedDatabase();
            string dateFrom = m_fromDate.ToString("dd/MMM/yyyy");
            string dateTo = m_toDate.ToString("dd/MMM/yyyy");

            // Nothing is changed before the user answers; any answer other than OK goes straight
            // to the final return false.
            String popupCheck = CSPopup.Helpers.ShowPopup("We are about to:\n\n" + "\t• Backup System\n\t• Archive " + dbName
                                                            + " Data From: " + dateFrom
                                                            + "  To: " + dateTo
                                                            + "  [" + m_percentageToRemove.ToString() + "% of the data]\n\n" +
                                                            "Click OK to continue...", "OK|Cancel");

            if (popupCheck == "OK")
            {
                DisableArchivePanel();
                // Has to run before removal, because it counts the range, fills m_wfId for the run
                // deletion in the second thread and builds the text stored with the backup.
                String removedDataInfo = CreateRemovalStringForInclusionInBackupZip(dbName);
                String archiveSummary = "Operation Summary\n\n";

                string backupPath = "";
                bool operationCompleted = false;
                archiveTextBox.Text = "";

                //Start a thread to create a backup with this info....
                Thread thread1 = new Thread(delegate ()
                {
                    // backupPath receives either the backup file's path or a message containing
                    // the service's error token. The captured operationCompleted is the only
                    // signal the UI thread waits on.
                    backupPath = new BackupController(new BackupService(this, true)).CreateBackup(removedDataInfo, false);
                    operationCompleted = true;
                });
                thread1.SetApartmentState(ApartmentState.STA);
                // Background threads do not keep the process alive if the application exits
                // partway through a step.
                thread1.IsBackground = true;
                thread1.Start();

                //wait for backup to complete.
                float progressBarSysAnimationAdditionalDelay = AppGlobals.GetProgressBarAnimationDelayForSystemBackup();

                // Progress is budgeted in tenths of a percent across the run: 600 backup, 100
                // removal, 100 export, 170 compress, 20 finishing and 10 for the success line,
                // which makes 1000. The flag is passed by ref so updateProgress sees the value the
                // worker sets.
                updateProgress("Creating Full daltaRa Backup...", 600, ref operationCompleted, (int)(progressBarSysAnimationAdditionalDelay * 3.5f));
                // updateProgress can use up its budget before the worker finishes, so the UI
                // thread keeps waiting here in 30 ms sleeps.
                while (!operationCompleted) { Thread.Sleep(30); }

                //Check for error in backup...
                if (backupPath.Contains(new BackupService(this, true).GetErrorToken()))
                {
                    // This point is reached before any record is removed, so after a failed backup
                    // the store is left unchanged.
                    CSPopup.Helpers.ShowPopup("Archive Backup Error\r\n\r\n" + backupPath + "\r\nPlease Contact Tech Support.");
                    ResetArchivePanel();
                    return false;
                }


                // Every later step reuses the same flag, so it is cleared before the next thread
                // starts.
                operationCompleted = false;
                // The █ placeholder is replaced near the end with the zip path and backup file
                // name, which are not known yet at this point.
                archiveSummary += "Completed full daltaRa System Backup: █";

                //Get Range of Data requested...
                List<DbWorkflowReportEvent> WFReportsToArchive = new List<DbWorkflowReportEvent>();
                List<DbAuditTrails> AuditTrailsToArchive = new List<DbAuditTrails>();

                // The range ends at 23:59:59 local time on the chosen day, converted to UTC ticks
                // to match the stored timestamps; the start is the first entry's time, converted
                // the same way.
                long toDate_plusTicksToMidnight = m_toDate.Date.AddSeconds(DAY_IN_SECONDS - 1).ToUniversalTime().Ticks; //add a day so selected TO date gets removed too.
                long fromDateUTC_Ticks = m_fromDate.ToUniversalTime().Ticks;
                //Export archived report first...  because when we remove we lose the values.
                if (WFReportsDynamicRadioButton.Checked)
                {
                    WFReportsToArchive = m_reportsService.GetFilteredReportsByDateTickRange(fromDateUTC_Ticks, toDate_plusTicksToMidnight);
                }
                else if (AudtiTrailsDynamicRadioButton.Checked)
                {
                    AuditTrailsToArchive = m_auditService.GetFilteredAuditsByDateTickRange(fromDateUTC_Ticks, toDate_plusTicksToMidnight);
                }

                //Start a thread to remove the selected data
                Thread thread2 = new Thread(delegate ()
                {
                    if (WFReportsDynamicRadioButton.Checked)
                    {
                        // Removal uses the same UTC tick bounds as the fetch above, so the
                        // exported list matches what is deleted.
                        m_reportsService.RemoveFilteredReports(fromDateUTC_Ticks, toDate_plusTicksToMidnight);
                        m_reportsService.BatchDelete_DbWorkflowRunEntries_ByWorkflowIDList(ref m_wfId); //To keep the 'Completed Runs' counter accurate....
                    }
                    else if (AudtiTrailsDynamicRadioButton.Checked)
                    {
                        m_auditService.RemoveFilteredAudits(fromDateUTC_Ticks, toDate_plusTicksToMidnight);
                    }

                    operationCompleted = true;
                });
                thread2.SetApartmentState(ApartmentState.STA);
                thread2.IsBackground = true;
                thread2.Start();

                //Wait for removal to complete.
                updateProgress("Archiving entries from " + dateFrom + " to " + dateTo + "... [" + dbName + "]", 100, ref operationCompleted, (int)(progressBarSysAnimationAdditionalDelay * 120));
                archiveSummary += "Archived entries from " + dateFrom + " to " + dateTo + " from " + dbName + " database\n";
                while (!operationCompleted) { Thread.Sleep(30); }
                Thread.Sleep(1000);
                operationCompleted = false;

                
                // Exports are written to the base root folder, copied into the staging folder and
                // then deleted during cleanup.
                string path = daltaRaSpecialFolders.BaseRootFolder;
                string filename = "";

                //Start a thread to Create CSV and PDF of the removed data.
                Thread thread3 = new Thread(delegate ()
                {
                    if (WFReportsDynamicRadioButton.Checked)
                    {
                        // filename is assigned inside the argument list; the UI thread reads it
                        // for the copy steps only after this thread has set operationCompleted.
                        new ExportService(false, "").ExportArchiveWFReportsToPDFAndCSV(ref WFReportsToArchive, path, filename = "ArchivedWFReports");
                    }
                    else if (AudtiTrailsDynamicRadioButton.Checked)
                    {
                        new ExportService(false, "").ExportArchiveAuditTrailsToPDFAndCSV(ref AuditTrailsToArchive, path, filename = "ArchivedAuditTrails");
                    }

                    operationCompleted = true;
                });
                thread3.SetApartmentState(ApartmentState.STA);
                thread3.IsBackground = true;
                thread3.Start();

                //Wait for export to complete.
                updateProgress("Creating CSV and PDF Archive files of Archived Data...", 100, ref operationCompleted, (int)(progressBarSysAnimationAdditionalDelay * 150));
                while (!operationCompleted) { Thread.Sleep(30); }
                


                //***********************************************
                //Create Master Folder...  
                string zipNameMaster = "daltaRa-ARCHIVE-" + GetSelectedDatabase().Trim().Replace(" ", "") + "-" 
                    + DateTime.Now.ToString("dd-MMM-yyyy-HH-mm-ss");


                //Below we create the name of the archived backup...  which has daltaRa-ARCHIVE-Audittrails-10-AUG-2023-11-06-00 at the end of its filename...
                string[] backupNameParts = backupPath.Split('\\', '/');
                // Rebuilds the backup file's directory, with a trailing separator, by dropping the
                // last path part: C:\Backups\sys.zip splits into C:, Backups and sys.zip, giving
                // C:\Backups\.
                string bareBonesName_data = "";
                for(int i = 0; i < backupNameParts.Length - 1; i++)//ignore the last entry as that is the zip file name.
                {
                    bareBonesName_data += backupNameParts[i] + Path.DirectorySeparatorChar;
                }

                // The staging folder sits next to the backup file and is named daltaRa-ARCHIVE-,
                // then the database name without spaces (for example AuditTrails), then the
                // current time in dd-MMM-yyyy-HH-mm-ss form.
                if (File.Exists(bareBonesName_data + zipNameMaster)) File.Delete(bareBonesName_data + zipNameMaster);

                string masterFolderAndPath = bareBonesName_data + zipNameMaster;

                if (Directory.Exists(masterFolderAndPath)) File.Delete(masterFolderAndPath);
                // Everything copied into this folder ends up in the zip; the folder itself is
                // deleted during cleanup.
                Directory.CreateDirectory(masterFolderAndPath);
                //***********************************************



                //Now move everything to that Master folder for zipping...
                if (File.Exists(Path.Combine(path, filename + ".pdf")))
                    File.Copy(Path.Combine(path, filename + ".pdf"), Path.Combine(masterFolderAndPath, filename + ".pdf"));

                // Each copy is skipped when its source file is missing, so the zip holds whichever
                // exports exist.
                if (File.Exists(Path.Combine(path, filename + ".csv")))
                    File.Copy(Path.Combine(path, filename + ".csv"), Path.Combine(masterFolderAndPath, filename + ".csv"));

                // The backup is copied under its own file name; cleanup then deletes the original,
                // so only the final zip remains.
                if(File.Exists(backupPath))
                    File.Copy(backupPath, Path.Combine(masterFolderAndPath, backupNameParts[backupNameParts.Length - 1]));

                //Write Log files from this operation.
                operationCompleted = false;
                // Holds the messages updateProgress has gathered so far in this run, which cover
                // the backup, removal and export steps.
                File.WriteAllText(Path.Combine(masterFolderAndPath, "ARCHIVE_LOG.txt"), m_log);

                //Create the final ZIP File with everything in the folder in it...
                Thread thread4 = new Thread(delegate ()
                {
                    // The zip is written next to the staging folder, under the folder's path with
                    // ".zip" added.
                    ExportService.CompressFiles(masterFolderAndPath, masterFolderAndPath + ".zip");
                    operationCompleted = true;
                });
                thread4.SetApartmentState(ApartmentState.STA);
                thread4.IsBackground = true;
                thread4.Start();

                updateProgress("Compressing Backup and Archived data to: " + masterFolderAndPath + ".zip", 170, ref operationCompleted, (int)(progressBarSysAnimationAdditionalDelay * 2.5f));
                while (!operationCompleted) { Thread.Sleep(30); }


                // operationCompleted is still true from the compress thread, so this call and the
                // success call each take one step and then jump the rest: 1 + 19 here and 1 + 9
                // for the success line.
                updateProgress("Finishing Up...", 20, ref operationCompleted, (int)(progressBarSysAnimationAdditionalDelay));

                //Now cleanup when that is done...
                //Cleanup...
                if (Directory.Exists(masterFolderAndPath)) Directory.Delete(masterFolderAndPath, true);
                // Cleanup leaves only the final zip: the staging folder, the loose exports and the
                // original backup file are all removed.
                if (File.Exists(Path.Combine(path, filename + ".csv"))) File.Delete(Path.Combine(path, filename + ".csv"));
                if (File.Exists(Path.Combine(path, filename + ".pdf"))) File.Delete(Path.Combine(path, filename + ".pdf"));
                if (File.Exists(backupPath)) File.Delete(backupPath);

                // Fills the placeholder with the zip path followed by the name of the backup file
                // inside it.
                archiveSummary = archiveSummary.Replace("█", masterFolderAndPath + ".zip\\" + backupNameParts[backupNameParts.Length - 1] + "\n\n");//Fill in the true value.
                updateProgress(dbName + " Database Archive Completed Successfully. \r\nReduced contents by " 
                    + m_percentageToRemove.ToString() + "%  [" + Convert.ToString(m_numOfRRecordsToArchive) + " Entries Archived].", 
                    10, ref operationCompleted, (int)(progressBarSysAnimationAdditionalDelay));
                archiveSummary += "Reduced " + dbName + " contents by " + m_percentageToRemove.ToString() + "%.  [" + Convert.ToString(m_numOfRRecordsToArchive) + " Entries Archived].\n\n" ;

                //Final wait to let the user see success...
                Thread.Sleep(1000);
                // Cleared so the next run's log starts out empty.
                m_log = "";
                CSPopup.Helpers.ShowPopup(archiveSummary + "Database Archive Successfully Completed.");

                ResetArchivePanel();
                return true;
            }

            // Reached when the user does not answer OK.
            return false; //zero entires removed and/or operation cancelled....
        }

        //------------------------------------------------------------------
        private string CreateRemovalStringForInclusionInBackupZip(string dbName)
        {
            // Runs the same range query as the archive run, here on the UI thread. The list's
            // first and last elements are taken as the earliest and latest entries in the range.
            long firstEntryTimestamp = 0;
            long lastEntryTimeStamp = 0;

            //Make sure we add one day to the last date so we can get entries from the last day included too.
            long toDate_plusTicksToMidnight = m_toDate.Date.AddSeconds(DAY_IN_SECONDS - 1).ToUniversalTime().Ticks;
            long fromDateUTC_Ticks = m_fromDate.ToUniversalTime().Ticks;

            if (AudtiTrailsDynamicRadioButton.Checked)
            {
                List<DbAuditTrails> ats = m_auditService.GetFilteredAuditsByDateTickRange(fromDateUTC_Ticks, toDate_plusTicksToMidnight);                
                m_numOfRRecordsToArchive = ats.Count;
                firstEntryTimestamp = ats[0].TimeStamp;
                lastEntryTimeStamp = ats[ats.Count - 1].TimeStamp;
            }
            else if(WFReportsDynamicRadioButton.Checked)
            {
                List<DbWorkflowReportEvent> wfrpts = m_reportsService.GetFilteredReportsByDateTickRange(fromDateUTC_Ticks, toDate_plusTicksToMidnight);

                m_wfId.Clear();

                //Review the list and record unique entries...
                for (int i = 0; i < wfrpts.Count; i++)
                {
                    // Keeps each WorkflowRunId only once: events with run ids A, A and B give
                    // m_wfId = {A, B}.
                    if(!m_wfId.Contains(wfrpts[i].WorkflowRunId))
                        m_wfId.Add(wfrpts[i].WorkflowRunId);
                }

                m_numOfRRecordsToArchive = wfrpts.Count;
                firstEntryTimestamp = wfrpts[0].TimeStamp;
                lastEntryTimeStamp = wfrpts[wfrpts.Count - 1].TimeStamp;
            }

            // The first tick pair comes from the local DateTime ticks of the requested range; the
            // second pair is the stored timestamps of the first and last entries found.
            return "Database: " + dbName + "\n" +
                    "Contents Reduced By: " + m_percentageToRemove.ToString() + "%  [" + Convert.ToString(m_numOfRRecordsToArchive) + " records archived]" +
                    "\nRemoved entries from "
                    + m_fromDate.ToString("dd/MMM/yyyy") 
                    + " to "
                    + m_toDate.ToString("dd/MMM/yyyy")
                    + "\nFrom Ticks:{" + m_fromDate.Ticks.ToString() + "}  To Ticks:{" + m_toDate.Date.AddSeconds(DAY_IN_SECONDS - 1).Ticks.ToString() + "}"
                    + "\nFrom Ticks:{" + firstEntryTimestamp.ToString() + "}  To Ticks:{" + lastEntryTimeStamp.ToString() + "} ~ Actual Database FIRST and LAST timestamp entries.";
        }

        //------------------------------------------------------------------
        private void updateProgress(string msg, int percentageToAdd, ref bool operationFinished, int updateSpeed = 10)//Percentage goes from 0-1000
        {
            if(updateSpeed == 0) updateSpeed = 1;//0 crashes.  
            
            // The message goes into the console box straight away, but is added to m_log only
            // after the bar has moved.
            archiveTextBox.Text += msg + Environment.NewLine;
            archiveTextBox.Update();

            // Each step adds 1 (0.1%) and then sleeps for updateSpeed ms, so a budget of 100 at
            // speed 10 takes at least a second unless the flag is set first.
            for (int i = 1; i <= percentageToAdd; i++)
            {
                progressBar.Value += 1;
                progressLabel.Text = string.Format("{0:0.0}% Complete...", (progressBar.Value * 0.1f));
                progressLabel.Update();
   
                Thread.Sleep(updateSpeed);
    
                //If operation done early, jump to 100%... good for systems with beefy processors.
                if (operationFinished)
                {
                    // Jumps by the steps left in this call's budget: with 100 to add and the flag
                    // seen at i = 30, Value rises by 30 in the loop and by 70 here, 100 in all.
                    progressBar.Value += ((percentageToAdd - i));
                    progressLabel.Text = string.Format("{0:0.0}% Complete...", (progressBar.Value * 0.1f));
                    progressLabel.Update();
                    break;
                }
            }
            m_log += msg + Environment.NewLine;
        }

        //------------------------------------------------------------------
        /// <summary>
        /// Returns the name of the selected database.
        /// </summary>
        private string GetSelectedDatabase()
        {
            // Returns the checked button's text without its padding, so "  Audit Trails" gives
            // "Audit Trails"; the result is an empty string when none is checked.
            if (WFReportsDynamicRadioButton.Checked)
            {
                return WFReportsDynamicRadioButton.Text.Trim();
            }
            else if (AudtiTrailsDynamicRadioButton.Checked)
            {
                return AudtiTrailsDynamicRadioButton.Text.Trim();
            }
            else if(daltaRaDynamicRadioButton.Checked)
            {
                return daltaRaDynamicRadioButton.Text.Trim();
            }

            return "";
        }

        //------------------------------------------------------------------
        private void archiveDateTimePicker_ValueChanged(object sender, EventArgs e)
        {
            // Picking a date moves the end of the range; the start stays at the store's first
            // entry.
            m_toDate = m_selectedDate = archiveDateTimePicker.Value;

            // The cached list's full count is passed, so the percentage is measured over the whole
            // store.
            if (AudtiTrailsDynamicRadioButton.Checked)
            {
                UpdateRemovalDatesAndPercentage(m_AuditTrails.Count);
            }

            if (WFReportsDynamicRadioButton.Checked)
            {
                UpdateRemovalDatesAndPercentage(m_WFReportsEvents.Count);
            }
        }

        //------------------------------------------------------------------
        private void AudtiTrailsDynamicRadioButton_CheckedChanged(object sender, EventArgs e)
        {
            // CheckedChanged also fires for the button being unchecked; returning then means
            // UpdateArchiveControls runs once per selection.
            if (!AudtiTrailsDynamicRadioButton.Checked) return;

            UpdateArchiveControls();
        }

        //------------------------------------------------------------------
        private void WFReportsDynamicRadioButton_CheckedChanged(object sender, EventArgs e)
        {
            if (!WFReportsDynamicRadioButton.Checked) return;

            UpdateArchiveControls();
        }

        private void daltaRaDynamicRadioButton_CheckedChanged(object sender, EventArgs e)
        {
            if (!daltaRaDynamicRadioButton.Checked) return;
        }

        //------------------------------------------------------------------
        private void UpdateArchiveControls()
        {

            // Loads the chosen store, limits the picker to its first and last entry dates, picks
            // the last date by default and enables the archive inputs; for an empty store it
            // resets the panel and shows a popup instead.
            try
            {
                int numOfEntriesToArchive = 0;

                if (AudtiTrailsDynamicRadioButton.Checked)
                {
                    SetDatesForAudit(ref m_fromDate, ref m_toDate);

                    // The count is kept in numOfEntriesToArchive for the percentage step further
                    // down.
                    if ((numOfEntriesToArchive = m_AuditTrails.Count) == 0)
                    {
                        ResetArchivePanel();
                        CSPopup.Helpers.ShowPopup("Audit Trails database has no data to Archive!\nSelect another database.");
                        return;
                    }

                }
                else if (WFReportsDynamicRadioButton.Checked)
                {
                    SetDatesForReports(ref m_fromDate, ref m_toDate);

                    if ((numOfEntriesToArchive = m_WFReportsEvents.Count) == 0)
                    {
                        ResetArchivePanel();
                        CSPopup.Helpers.ShowPopup("Workflow Reports database has no data to Archive!\nSelect another database.");
                        return;
                    }
                }
                else if (daltaRaDynamicRadioButton.Checked)
                {
                    SetDatesForDaltaRa(ref m_fromDate, ref m_toDate);
                }

                //Set form controls appropriately to make any date in the saved time-frame selectable.
                dateRangeLabel.Text = "Select a date to archive between: "
                    + m_fromDate.ToString("dd-MMM-yyyy") + " & "
                    + m_toDate.ToString("dd-MMM-yyyy");

                dateRangeLabel.Enabled = true;

                m_dontProcessPercentage = true;

                // Copied first, because setting MinDate, MaxDate or Value can raise ValueChanged,
                // and that handler overwrites m_toDate with the picker's value.
                DateTime rangeEnd = m_toDate;
                // A DateTimePicker rejects a MinDate later than its MaxDate, so when the new range
                // lies wholly after the current maximum, MaxDate is raised first; otherwise
                // MinDate is set first.
                if (m_fromDate > archiveDateTimePicker.MaxDate)
                {
                    archiveDateTimePicker.MaxDate = new DateTime(rangeEnd.Ticks);
                    archiveDateTimePicker.MinDate = new DateTime(m_fromDate.Ticks);
                }
                else
                {
                    archiveDateTimePicker.MinDate = new DateTime(m_fromDate.Ticks);
                    archiveDateTimePicker.MaxDate = new DateTime(rangeEnd.Ticks);
                }

                // Defaults to the last entry's date, so the first proposal covers the whole store
                // at 100%.
                archiveDateTimePicker.Value = new DateTime(archiveDateTimePicker.MaxDate.Ticks);

                m_dontProcessPercentage = false;

                // The percentage is worked out only once here, after the picker has settled and
                // the suppress flag is cleared.
                UpdateRemovalDatesAndPercentage(numOfEntriesToArchive);

                // The inputs are enabled only after the checked store's list has been loaded, so a
                // date can be picked only once that list exists.
                archiveDateTimePicker.Enabled = true;
                removalStatusLabel1.Enabled = true;
                removalStatusLabel2.Enabled = true;
                archiveTextBox.Enabled = true;
                datePromptLabel.Enabled = true;

                Update();
            }
            catch
            {
                //Ignore... the user is changing the DB when a current archive is still in action
            }
        }

        //------------------------------------------------------------------
        private void SetDatesForAudit(ref DateTime from, ref DateTime to)
        {
            // The database read is wrapped in SetupAnimatedWaiter messages so a wait indicator
            // shows while every audit entry loads.
            CommandBase.Message(EnumGraphicCommandID.SetupAnimatedWaiter, new string[] { "1, Examining Audit Trail Entries\nPlease Wait..." });

            //Review Db for Audit Trails entries...
            m_AuditTrails = m_auditService.GetAllAudits();

            CommandBase.Message(EnumGraphicCommandID.SetupAnimatedWaiter, new string[] { "0" });

            //Set date range properly...
            if (m_AuditTrails.Count > 0)
            {
                // new DateTime(ticks) has an unspecified kind, which ToLocalTime treats as UTC.
                // The list's first and last elements are taken as the earliest and latest entries.
                m_fromDate = new DateTime(m_AuditTrails[0].TimeStamp).ToLocalTime();
                m_toDate = new DateTime(m_AuditTrails[m_AuditTrails.Count - 1].TimeStamp).ToLocalTime();
            }
        }

        //------------------------------------------------------------------
        private void SetDatesForReports(ref DateTime from, ref DateTime to)
        {
            CommandBase.Message(EnumGraphicCommandID.SetupAnimatedWaiter, new string[] { "1, Examining Workflow Report Entries\nPlease Wait..." });

            //Review database for Workflow report entries
            m_WFReportsEvents = m_reportsService.GetAllWorkflowReportEvents();

            CommandBase.Message(EnumGraphicCommandID.SetupAnimatedWaiter, new string[] { "0" });

            //Set date range properly...
            if (m_WFReportsEvents.Count > 0)
            {
                // Works the same way as the audit case: the stored UTC ticks of the first and last
                // events become local range bounds.
                m_fromDate =  new DateTime(m_WFReportsEvents[0].TimeStamp).ToLocalTime();
                m_toDate = new DateTime(m_WFReportsEvents[m_WFReportsEvents.Count - 1].TimeStamp).ToLocalTime();
            }
        }

        //------------------------------------------------------------------
        private void SetDatesForDaltaRa(ref DateTime from, ref DateTime to)
        {
        }

        //------------------------------------------------------------------
        private void UpdateRemovalDatesAndPercentage(int count = 0)
        {
            // Skipped while UpdateArchiveControls is still setting up the picker.
            if (m_dontProcessPercentage) return;

            int i = 0;
            int endIndexPercentage = 0;

            //Make sure we close a day on the toDate selected...
            long toDate_plusTicksToMidnight = m_toDate.Date.AddSeconds(DAY_IN_SECONDS - 1).ToUniversalTime().Ticks;
            long fromDateUTC_Ticks = m_fromDate.ToUniversalTime().Ticks;

            if (AudtiTrailsDynamicRadioButton.Checked)
            {
                // Scans the whole cached list and keeps the index of the last entry inside the
                // range.
                for (; i < count; i++)
                {
                    if (m_AuditTrails[i].TimeStamp >= fromDateUTC_Ticks && m_AuditTrails[i].TimeStamp < toDate_plusTicksToMidnight)
                    {
                        endIndexPercentage = i;
                    }
                }
            }
            else if (WFReportsDynamicRadioButton.Checked)
            {
                for (; i < count; i++)
                {
                    if (m_WFReportsEvents[i].TimeStamp >= fromDateUTC_Ticks && m_WFReportsEvents[i].TimeStamp < toDate_plusTicksToMidnight)
                    {
                        endIndexPercentage = i;
                    }
                }
            }

            //Set removal numbers...
            m_percentageToRemove = count == 1 ? 100 : (int)(((float)endIndexPercentage / (float)(count - 1)) * 100);
            // The label shows the start in local time and the picked date as the end of the
            // archived span.
            removalStatusLabel1.Text = "Data will be archived between: " + m_fromDate.ToLocalTime().ToString("dd-MMM-yyyy") + " and " + m_selectedDate.ToString("dd-MMM-yyyy");
            removalStatusLabel2.Text = $"{m_percentageToRemove}% of data will be archived from {GetSelectedDatabase()} database";
        }
    }
}
