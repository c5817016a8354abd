/*
 * Lets the user pick an update file and install it, first taking a full system backup, inside a
 * form hosted as a child of another control. After a file is chosen, the update click runs the
 * backup and then the targeted update, each on its own background thread. Meanwhile the UI thread
 * animates the shared progress bar through updateProgress and then sleeps until the worker sets
 * its finished flag. The captured locals threadFinished, logText and backupRetVal are the only
 * channel between workers and UI. m_updateButtonProcessing blocks a second run while
 * Application.DoEvents keeps input flowing. Any failure shows an error through ShowError and
 * offers to delete the backup; success exits the process.
 */
using daltaRa.ApplicationLayer;
using daltaRa.BusinessLayer.Backup;
using daltaRa.CSPopup;
using static daltaRa.CSPopup.Skin_1;
using daltaRa.Common;
using daltaRa.Export;
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using daltaRa.PresentationLayer.Models;

namespace daltaRa.PresentationLayer.Views
{
    public class UpdatesForm : Form
    {
        /// <summary>
        /// GDI's rounded rectangle region, as a handle Region.FromHrgn takes; made through GDI+, since
        /// Gdi32.dll is Windows' own and Mono has none.
        /// </summary>
        private static IntPtr CreateRoundRectRgn(int nLeftRect, int nTopRect, int nRightRect, int nBottomRect, int nWidthEllipse, int nHeightEllipse)
        {
            // The arcs are added clockwise from the top-left corner, each sweeping 90 degrees.
            // Each arc's ellipse is nWidthEllipse by nHeightEllipse, so the visible corner radius
            // is half of each.
            var path = new System.Drawing.Drawing2D.GraphicsPath();
            path.AddArc(nLeftRect, nTopRect, nWidthEllipse, nHeightEllipse, 180, 90);
            path.AddArc(nRightRect - nWidthEllipse, nTopRect, nWidthEllipse, nHeightEllipse, 270, 90);
            path.AddArc(nRightRect - nWidthEllipse, nBottomRect - nHeightEllipse, nWidthEllipse, nHeightEllipse, 0, 90);
            path.AddArc(nLeftRect, nBottomRect - nHeightEllipse, nWidthEllipse, nHeightEllipse, 90, 90);
            path.CloseFigure();
            // GetHrgn needs a Graphics for its coordinate space, and a 1x1 bitmap supplies one
            // without drawing to any window.
            using (var image = new Bitmap(1, 1))
            using (var graphics = Graphics.FromImage(image))
            using (var region = new Region(path))
                return region.GetHrgn(graphics);
        }

        /// <summary>
        /// True only while UpdateButton_Click runs. Because updateProgress pumps messages, clicks
        /// can arrive mid-run, and both click handlers check this flag to ignore them.
        /// </summary>
        public bool m_updateButtonProcessing;

        /// <summary>
        /// Created in InitializeComponent and released in Dispose.
        /// </summary>
        private IContainer components;

        ///<summary>Represents the label for the File Textbox</summary>
        public Label updateFileLabel = new Label();
        ///<summary>Show the selected File for the custom update</summary>
        public TextBox updateFileTextbox = new TextBox();
        ///<summary>Button for browsing files</summary>
        public RoundButton selectFileButton = new RoundButton();
        ///<summary>Button to start updating process</summary>
        public RoundButton updateButton = new RoundButton();

        ///<summary>Represents the label for Update Log Textbox</summary>
        public Label updateLogLabel = new Label();
        ///<summary>Shows the log information for updating process</summary>
        public TextBox updateLogTextbox = new TextBox();

        ///<summary>Animated progress bar when updating the daltara system</summary>
        public ProgressBar progressBar = new ProgressBar();
        ///<summary>Animated label displaying the percentage of the update process</summary>
        public Label percentageLabel = new Label();

        /// <summary>
        /// TopLevel must be false before Parent is set, because WinForms rejects a top-level form
        /// as a child control. DrawElements reads Parent's size, so a parent control is needed in
        /// practice.
        /// </summary>
        public UpdatesForm(object parent = null)
        {
            TopLevel = false;
            Parent = (Control)parent;
            // InitializeComponent sets an 800x450 client size, which DrawElements then replaces
            // with sizes derived from the parent.
            InitializeComponent();
            DrawElements();
        }

        /// <summary>
        /// Provides layout for the UpdatesForm object.
        /// </summary>
        public void DrawElements()
        {
            //Initialize some reused objects for styling form objects
            Color funcGray = (Color)Skin.FuncGray;
            Color messagePanelColor = (Color)Skin.Dialog.DialogMessagePanel;

            //Define Fonts for each form Objects
            Font titleFont = new Font("Calibri", (float)SysTools.sn(15));
            Font normalFont = new Font("Calibri", (float)SysTools.sn(15));
            Font logFont = new Font("Calibri", (float)SysTools.sn(13));
            Font buttonFont = new Font("Calibri", (float)SysTools.sn(15), FontStyle.Regular);

            //Define Gray Button Selected border
            int borderSize = SysTools.sn(1);

            ///----------------------------------------------------------

            int radius = SysTools.sn(30);
            // The size is a fraction of the parent and truncated by the cast. For example, a
            // 1000x800 parent gives 900x629, since 0.787 × 800 is 629.6.
            Width = (int)(Parent.Width * 0.9);
            Height = (int)(Parent.Height * 0.787);
            // The 0.495 and 0.44 factors place the form slightly right of and below true centre.
            // For example, a page width of 1000 and a Width of 900 give x = 500 − 445.5 = 54.5,
            // truncated to 54.
            Location = new Point((int)(AppGlobals.DISPLAY.frmPageWidth * 0.5 - Width * 0.495), (int)(AppGlobals.DISPLAY.frmPageHeight * 0.5 - Height * 0.44));
            FormBorderStyle = FormBorderStyle.None;
            BackColor = (Color)messagePanelColor;
            // The region clips the borderless form to rounded corners, using radius as the ellipse
            // size of each corner arc.
            Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, Width, Height, radius, radius));

            //Update File Label
            //------------------
            updateFileLabel.Location = new Point((int)(Width * 0.001), (int)(Height * 0.042));
            updateFileLabel.Size = new Size((int)(Width * 0.115), (int)(Height * 0.08));
            updateFileLabel.Font = titleFont;
            updateFileLabel.Text = "Update File:";
            updateFileLabel.ForeColor = (Color)Skin.LightestWhite;
            updateFileLabel.TextAlign = ContentAlignment.MiddleRight;
            Controls.Add(updateFileLabel);

            //Update File Textbox
            //------------------------
            updateFileTextbox.Location = new Point((int)(Width * 0.122), (int)(Height * 0.056));
            updateFileTextbox.Size = new Size((int)(Width * 0.710), (int)(Height * 0.025));
            updateFileTextbox.Font = normalFont;
            updateFileTextbox.Text = "";
            // The text box is read-only, so the path can only be set through
            // SelectFileButton_Click.
            updateFileTextbox.ReadOnly = true;
            updateFileTextbox.ScrollBars = ScrollBars.Horizontal;
            updateFileTextbox.ForeColor = (Color)Skin.Orange;
            updateFileTextbox.BackColor = (Color)Skin.DarkestGray;
            Controls.Add(updateFileTextbox);

            //Select File Button
            //---------------------
            selectFileButton.Location = new Point((int)(Width * 0.85), (int)(Height * 0.042));
            selectFileButton.Size = new Size((int)(Width * 0.13), (int)(Height * 0.08));
            selectFileButton.Font = buttonFont;
            selectFileButton.Text = "Select File";
            selectFileButton.ForeColor = (Color)Skin.LightestWhite;
            selectFileButton.BackColor = funcGray;
            selectFileButton.FlatStyle = FlatStyle.Flat;
            selectFileButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 70);
            selectFileButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(50, 50, 50);
            selectFileButton.FlatAppearance.BorderColor = (Color)Skin.Orange;
            selectFileButton.FlatAppearance.BorderSize = borderSize;
            selectFileButton.AuthTask = EnumPermission.FACE_SUBMIT;
            selectFileButton.Click += new System.EventHandler(SelectFileButton_Click);
            Controls.Add(selectFileButton);

            //Update Progress Bar
            //-------------------
            progressBar.Location = new Point(Convert.ToInt32(Parent.Width * 0.05), Convert.ToInt32(Parent.Height * 0.94));
            progressBar.Size = new Size(Convert.ToInt32(Parent.Width * 0.9), SysTools.sn(20));
            progressBar.Style = ProgressBarStyle.Continuous;
            progressBar.ForeColor = (Color)Skin.Orange;
            progressBar.BackColor = (Color)Skin.DarkestGray;
            // A maximum of 1000 gives tenth-of-a-percent resolution. The backup animation adds 860
            // steps and the update adds 140, so a full run ends exactly at 1000.
            progressBar.Maximum = 1000;
            progressBar.Value = 0;
            Parent.Controls.Add(progressBar);

            //Update Percentage Label
            //-----------------------
            percentageLabel.Text = "0% Complete";
            percentageLabel.BackColor = Color.Transparent;
            percentageLabel.ForeColor = Color.Black;
            // The label is placed 20 scaled pixels above the progress bar's top edge.
            percentageLabel.SetBounds((int)(Parent.Bounds.Width * 0.457), progressBar.Bounds.Y - SysTools.sn(20), Convert.ToInt32(Parent.Bounds.Width * 0.15), SysTools.sn(20));
            percentageLabel.Font = new Font("Arial", (float)SysTools.sn(12));
            percentageLabel.Visible = true;
            percentageLabel.BringToFront();
            Parent.Controls.Add(percentageLabel);

            //Update Log Label
            //-----------------
            updateLogLabel.Location = new Point((int)(Width * 0.001), (int)(Height * 0.142));
            updateLogLabel.Size = new Size((int)(Width * 0.115), (int)(Height * 0.08));
            updateLogLabel.Font = titleFont;
            updateLogLabel.Text = "Update Log:";
            updateLogLabel.ForeColor = (Color)Skin.LightestWhite;
            updateLogLabel.TextAlign = ContentAlignment.MiddleRight;
            Controls.Add(updateLogLabel);

            //Update Log Textbox
            //-------------------
            updateLogTextbox.Location = new Point((int)(Width * 0.026), (int)(Height * 0.220));
            updateLogTextbox.Size = new Size((int)(Width * 0.948), (int)(Height * 0.64));
            updateLogTextbox.Font = logFont;
            updateLogTextbox.Text = "Ready...";
            updateLogTextbox.ScrollBars = ScrollBars.Both;
            updateLogTextbox.ReadOnly = true;
            updateLogTextbox.Multiline = true;
            updateLogTextbox.ForeColor = (Color)Skin.Orange;
            updateLogTextbox.BackColor = (Color)Skin.DarkestGray;
            Controls.Add(updateLogTextbox);

            //Update Button
            //---------------
            updateButton.Location = new Point((int)(Width * 0.770), (int)(Height * 0.890));
            updateButton.Size = new Size((int)(Width * 0.21), (int)(Height * 0.08));
            updateButton.Font = buttonFont;
            updateButton.Text = "Update Software";
            updateButton.ForeColor = (Color)Skin.LightestWhite;
            updateButton.BackColor = funcGray;
            updateButton.FlatStyle = FlatStyle.Flat;
            updateButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 70);
            updateButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(50, 50, 50);
            updateButton.FlatAppearance.BorderColor = (Color)Skin.Orange;
            updateButton.FlatAppearance.BorderSize = borderSize;
            // The button stays disabled until SelectFileButton_Click gets a file from the dialog.
            updateButton.Enabled = false;
            updateButton.AuthTask = EnumPermission.FACE_SUBMIT;
            updateButton.Click += new System.EventHandler(UpdateButton_Click);
            Controls.Add(updateButton);
        }

        ///<summary>Check the selected Update after clicking on the UpdateButton</summary>
        ///<param name = "sender" > Button object</param>
        ///<param name = "e" ></ param >
        void UpdateButton_Click(object sender, EventArgs e)
		{
			// An empty path or a run already in progress makes the click a no-op. The finally
			// block clears the flag on every later return.
			if (m_updateButtonProcessing || updateFileTextbox.Text == "") return;
			m_updateButtonProcessing = true;
            try
            {
				// The lambdas below capture these locals, so the worker threads and updateProgress
				// read and write the same variables.
				bool threadFinished = false;
				bool wasError = false;
				string logText = "";
				int speed = 0;
				string backupRetVal = "";

				//Clear all data from form
				updateLogTextbox.Text = "";
				updateLogTextbox.Clear();
				updateLogTextbox.Refresh();

				//Ask user to create a system backup before updating the software
				string popupRst = Helpers.ShowPopup("A backup will be created before updating the software.", "OK|Cancel");
				// The popup result is upper-cased before comparing with "OK". Any other answer
				// takes the else branch and returns without a backup or an update.
				if (popupRst.ToUpper() == "OK")//backup system before allowing targeted update
				{
					progressBar.Value = 0;
					progressBar.Update();
					percentageLabel.Text = "0% Complete";
					percentageLabel.Update();

					logText = "Backing Up daltaRa System..." + Environment.NewLine;
					speed = AppGlobals.GetProgressBarAnimationDelayForSystemBackup();

					Thread backupThread = new Thread(() =>
					{
						//do the backup
						BackupController backupController = new BackupController(new BackupService(this, true));
						// backupRetVal holds CreateBackup's returned string. It is tested below
						// for the error token and is later passed to
						// ManageSystemBackupAfterBrokenTargetedUpdate as the backup's file path.
						backupRetVal = backupController.CreateBackup("", false);
						threadFinished = true;
					});
					backupThread.SetApartmentState(ApartmentState.MTA);
					backupThread.IsBackground = true;
					backupThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture;
					backupThread.Name = "System_Backup_Thread_From_Targeted_Updates__UpdateButton_Click";
					backupThread.Start();

					// The bar animates 860 steps while the backup runs, sleeping speed
					// milliseconds per step until threadFinished turns true. After that, the
					// remaining steps run without delay.
					updateProgress(860, ref threadFinished, ref logText, speed);

					// If the animation ends before the backup does, the UI thread waits here
					// without pumping messages.
					while (!threadFinished)
					{
						Thread.Sleep(20);
					}

					// Failure is detected only by the service's error token appearing in the
					// returned string. An empty result skips this check.
					if (backupRetVal.Length > 0 && backupRetVal.Contains(new BackupService(this, true).GetErrorToken()))
					{
						string errorInfo = string.Format("An error occured while updating:{0}{1}{0}Please contact Tech Support.", Environment.NewLine, backupRetVal);
						ShowError(errorInfo, "Backup");
						ManageSystemBackupAfterBrokenTargetedUpdate(backupRetVal);
						return;
					}
				}
				else
				{
					return;
				}
				
				Thread.Sleep(250);
				try
				{
					// The delay for the update animation is derived from the chosen file. An
					// exception here aborts before any update runs and offers to remove the backup
					// just made.
					speed = AppGlobals.GetProgressBarAnimationDelayForTargetedUpdate(updateFileTextbox.Text, false);
				}
				catch (Exception ex)
				{
					string nl = Environment.NewLine;
					string errorInfo = string.Format("ERROR:{0}{1}{0}", nl, ex.Message);
					ShowError(errorInfo, "Targeted Update");
					ManageSystemBackupAfterBrokenTargetedUpdate(backupRetVal);
					return;
				}

				// The flag is reset so that the same captured variable can signal the second
				// worker's completion.
				threadFinished = false;
				logText += string.Format("Executing targeted update..." + Environment.NewLine);
				updateLogTextbox.Text = logText;
				updateLogTextbox.Refresh();

				string targetedUpdateExceptionMsg = "";
				// The worker reads this captured string rather than the TextBox, since WinForms
				// controls are meant to be touched only from the UI thread.
				string updateFilePath = updateFileTextbox.Text;
				Thread thread = new Thread(() =>
				{
					try
					{
						// ExecuteTargetedUpdates appends to logText by ref. Because updateProgress
						// holds a ref to the same captured variable, it copies new text into the
						// log box while animating.
						if (!TargetedUpdatesModel.ExecuteTargetedUpdates ( updateFilePath, ref logText) )
							wasError = true;
					}
					catch (Exception exp)
                    {
						wasError = true;
						targetedUpdateExceptionMsg = exp.Message;
                    }
					threadFinished = true;
                });
				thread.SetApartmentState(ApartmentState.MTA);
				thread.IsBackground = true;
				thread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture;
				thread.Name = "Targeted_Updates_Thread__UpdateButton_Click";
				thread.Start();

				// Adding 140 steps to the 860 from the backup brings the bar to 1000, shown as
				// 100.0%.
				updateProgress(140, ref threadFinished, ref logText, speed);

				while (!threadFinished)
				{
					Thread.Sleep(20);
				}

				if(wasError)
				{
					// An exception message is shown as it stands. A false return without an
					// exception gets the generic incompatible-file text instead.
					if (targetedUpdateExceptionMsg.Length > 0)
					{
						ShowError(targetedUpdateExceptionMsg, "Targeted Update");
					}
                    else
                    {
						string errorInfo = string.Format("SYSTEM UPDATE{0}{0}An error occured while updating.{0}The update file is not compatible with this version of the software.{0}Please Contact Tech Support.", Environment.NewLine);
						ShowError(errorInfo, "Targeted Update");
					}
					ManageSystemBackupAfterBrokenTargetedUpdate(backupRetVal);
					return;
				}

				updateLogTextbox.AppendText("Targeted update installation successfully completed." + Environment.NewLine);
				Helpers.ShowPopup(string.Format("SYSTEM UPDATE{0}{0}Targeted update installation successfully completed.\nThe software must be restarted to apply these updates. Click OK to close the software.", Environment.NewLine), "OK");
				// The process exits only when Msg.dialogReply is OK. Otherwise the lines below
				// reset the form for another run.
				if (Msg.dialogReply == DialogResult.OK)
					Environment.Exit(0);

				//Clear all data from form
				progressBar.Value = 0;
				progressBar.Update();
				percentageLabel.Text = "0% Complete";
				percentageLabel.Update();
				updateFileTextbox.Text = "";
				updateFileTextbox.Refresh();
				updateLogTextbox.Text = "Ready...";
				updateLogTextbox.Refresh();
			}
			finally
            {
				// Runs on every path, including the early returns and the cancelled popup, so the
				// buttons work again afterwards.
				m_updateButtonProcessing = false;
            }
		}

		private void ManageSystemBackupAfterBrokenTargetedUpdate(string pathToBackup)
		{
			// File.Exists is false for an empty string or for error text, so without a real backup
			// file this method does nothing.
			if (File.Exists(pathToBackup))
			{
				string nl = Environment.NewLine;
				string popupRst = Helpers.ShowPopup("Targeted Update Information" + nl + nl +
													"Before the previous error was encountered, a Full System Backup was created at:" + nl +
													pathToBackup + nl + nl + 
													"Would you like to 'Keep' the backup or 'Delete' it?" + nl, "Keep|Delete");
				// Only an exact "DELETE" result removes the file; any other answer keeps it.
				if (popupRst == "DELETE")
				{
					try
					{
						// A failed delete is reported in a popup and not rethrown, so the caller's
						// return still happens.
						File.Delete(pathToBackup);
					}
					catch (Exception eee)
					{
						Helpers.ShowPopup("Error" + nl + nl + eee.Message + nl + "Could not delete: " + pathToBackup, "Ok");
					}
				}
			}
		}

		///<summary>Shows an error message in the log and in a popup</summary>
		///<param name="errorInfo">Message to show to user</param>
		///<param name="operationDesc">Operation that is being performed</param>
		///<param name="buttons">buttons for Helpers.ShowPopup()</param>
		private void ShowError(string errorInfo, string operationDesc, string buttons = "")
		{
			// The current colours are saved so they can be restored once the popup returns. Until
			// then, the log and bar stay red on black.
			Color logOldBackColor = this.updateLogTextbox.BackColor;
			Color logOldForeColor = this.updateLogTextbox.ForeColor;
			this.updateLogTextbox.ForeColor = Color.FromArgb(255, 255, 0, 0);
			this.updateLogTextbox.BackColor = Color.Black;
			this.updateLogTextbox.Text = errorInfo;
			this.updateLogTextbox.Update();

			Color progressOldBackColor = this.progressBar.BackColor;
			Color progressOldForeColor = this.progressBar.ForeColor;
			this.progressBar.ForeColor = Color.Red;
			this.progressBar.BackColor = Color.Black;
			this.progressBar.Update();

			// When buttons is empty, an "Ok" button is used.
			Helpers.ShowPopup(operationDesc + " Failed.\n\n" + errorInfo, buttons.Length > 0 ? buttons : "Ok");

			this.updateLogTextbox.ForeColor = logOldForeColor;
			this.updateLogTextbox.BackColor = logOldBackColor;
			this.updateLogTextbox.Text = "Ready...";
			this.updateLogTextbox.Update();

			// After the error, the bar returns to zero and the log to "Ready...", so the next run
			// starts from a clean state.
			this.progressBar.Value = 0;
			this.progressBar.Text = "";
			this.progressBar.ForeColor = progressOldForeColor;
			this.progressBar.BackColor = progressOldBackColor;
			this.progressBar.Update();
			this.percentageLabel.Text = "0% Complete";
			this.progressBar.Update();
		}

		///<summary>Close the daltaRa software</summary>
		private void CloseSoftware()
        {
            // Application.Exit closes the forms through the message loop, unlike the
            // Environment.Exit used after a successful update, which ends the process at once.
            Application.Exit();
        }

        ///<summary>Allows the user to select the target Update</summary>
        ///<param name="sender">Button object</param>
        ///<param name="e"></param>
        private void SelectFileButton_Click(object sender, EventArgs e)
        {
            // File selection is ignored while an update is running.
            if (!m_updateButtonProcessing)
            {
                string selectedFilePath = string.Empty;

                using (OpenFileDialog ofd = new OpenFileDialog())
                {
                    // The dialog opens at the root of the drive that holds
                    // daltaRaSpecialFolders.BaseRootFolder, for example "C:\".
                    ofd.InitialDirectory = Path.GetPathRoot(daltaRaSpecialFolders.BaseRootFolder);
                    ofd.Filter = "daltaRa Update File (*.eupdate)|*.eupdate";
                    ofd.FilterIndex = 2;
                    // RestoreDirectory puts the process's current directory back after the dialog
                    // closes.
                    ofd.RestoreDirectory = true;

                    if (ofd.ShowDialog() == DialogResult.OK)
                    {
                        selectedFilePath = ofd.FileName;
                        updateButton.Enabled = true;
                    }
                    else
                    {
                        // Cancelling disables the update button. selectedFilePath stays empty, so
                        // the earlier selection is also cleared from the text box.
                        updateButton.Enabled = false;
                    }
                }

                // The text box is the sole store of the chosen path that UpdateButton_Click reads.
                updateFileTextbox.Text = selectedFilePath;
            }
        }

        ///<summary>Animates the update process</summary>
        ///<param name="percentageToAdd">Number of progress steps to add</param>
        private void updateProgress(int percentageToAdd, ref bool operationFinished, ref string logText, int updateSpeed = 10)
        {
            // Each step adds 1 to Value, and the setter throws if Value would pass Maximum. The
            // callers' 860 + 140 totals exactly the maximum of 1000.
            for (int i = 1; i <= percentageToAdd; i++)
            {
                progressBar.Value += 1;
                // Value is in tenths of a percent. For example, after the backup phase Value is
                // 860 and the label reads "86.0% Complete...".
                percentageLabel.Text = string.Format("{0:0.0}% Complete...", progressBar.Value * 0.1);
                percentageLabel.Update();

				// The log box is rewritten only when the worker has changed logText, so unchanged
				// text causes no repaint.
				if (logText.Length > 1 && logText != updateLogTextbox.Text)
				{
					updateLogTextbox.Text = logText;
					updateLogTextbox.Update();
				}

				// While the worker is busy, each step is delayed by updateSpeed milliseconds. Once
				// it finishes, the steps only pump messages, so the bar quickly fills its
				// remaining share.
				if(!operationFinished)
				{
					Thread.Sleep(updateSpeed);
					Application.DoEvents();
				}
                else
                {
					Application.DoEvents();
				}
            }
		}

		#region <<<........Windows Form Designer Stuff.......>>>

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// The components container is disposed only on an explicit Dispose, not when
			// finalizing.
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			// The base Form releases its own handle and child controls in both cases.
			base.Dispose(disposing);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new Container();
			this.AutoScaleMode = AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(800, 450);
			this.Text = "UpdatesForm";
		}

		#endregion
	}



}
