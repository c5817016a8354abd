namespace daltaRa.PresentationLayer.Views
{
    partial class BackupForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.progressLabel = new System.Windows.Forms.Label();
            this.backupAndRestoreTextBox = new System.Windows.Forms.TextBox();
            this.backupAndRestorePanel = new System.Windows.Forms.Panel();
            this.backupAndRestoreLabel = new System.Windows.Forms.Label();
            this.backupBtn = new daltaRa.Export.RoundButton();
            this.restoreBtn = new daltaRa.Export.RoundButton();
            this.archivePanel = new System.Windows.Forms.Panel();
            this.datePromptLabel = new System.Windows.Forms.Label();
            this.removalStatusLabel2 = new System.Windows.Forms.Label();
            this.removalStatusLabel1 = new System.Windows.Forms.Label();
            this.databaseSelectGroupBox = new System.Windows.Forms.GroupBox();
            this.daltaRaDynamicRadioButton = new DynamicRadioButton();
            this.WFReportsDynamicRadioButton = new DynamicRadioButton();
            this.AudtiTrailsDynamicRadioButton = new DynamicRadioButton();
            this.archiveDateTimePicker = new System.Windows.Forms.DateTimePicker();
            this.archiveTextBox = new System.Windows.Forms.TextBox();
            this.archiveBtn = new daltaRa.Export.RoundButton();
            this.dateRangeLabel = new System.Windows.Forms.Label();
            this.archiveLabel = new System.Windows.Forms.Label();
            this.backupAndRestorePanel.SuspendLayout();
            this.archivePanel.SuspendLayout();
            this.databaseSelectGroupBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // progressBar
            // 
            this.progressBar.Location = new System.Drawing.Point(37, 538);
            this.progressBar.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.progressBar.MarqueeAnimationSpeed = 10;
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(888, 26);
            this.progressBar.Step = 1;
            this.progressBar.TabIndex = 2;
            // 
            // progressLabel
            // 
            this.progressLabel.AutoSize = true;
            this.progressLabel.Location = new System.Drawing.Point(458, 514);
            this.progressLabel.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.progressLabel.Name = "progressLabel";
            this.progressLabel.Size = new System.Drawing.Size(50, 20);
            this.progressLabel.TabIndex = 3;
            this.progressLabel.Text = "100%";
            // 
            // backupAndRestoreTextBox
            // 
            this.backupAndRestoreTextBox.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(26)))), ((int)(((byte)(40)))), ((int)(((byte)(87)))));
            this.backupAndRestoreTextBox.Font = new System.Drawing.Font("Arial Narrow", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.backupAndRestoreTextBox.ForeColor = System.Drawing.Color.Orange;
            this.backupAndRestoreTextBox.Location = new System.Drawing.Point(16, 35);
            this.backupAndRestoreTextBox.Multiline = true;
            this.backupAndRestoreTextBox.Name = "backupAndRestoreTextBox";
            this.backupAndRestoreTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.backupAndRestoreTextBox.Size = new System.Drawing.Size(418, 394);
            this.backupAndRestoreTextBox.TabIndex = 4;
            this.backupAndRestoreTextBox.Text = "Console Ready...";
            // 
            // backupAndRestorePanel
            // 
            this.backupAndRestorePanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.backupAndRestorePanel.Controls.Add(this.backupAndRestoreTextBox);
            this.backupAndRestorePanel.Controls.Add(this.backupAndRestoreLabel);
            this.backupAndRestorePanel.Controls.Add(this.backupBtn);
            this.backupAndRestorePanel.Controls.Add(this.restoreBtn);
            this.backupAndRestorePanel.Location = new System.Drawing.Point(17, 12);
            this.backupAndRestorePanel.Name = "backupAndRestorePanel";
            this.backupAndRestorePanel.Size = new System.Drawing.Size(455, 498);
            this.backupAndRestorePanel.TabIndex = 6;
            // 
            // backupAndRestoreLabel
            // 
            this.backupAndRestoreLabel.AutoSize = true;
            this.backupAndRestoreLabel.Location = new System.Drawing.Point(18, 5);
            this.backupAndRestoreLabel.Name = "backupAndRestoreLabel";
            this.backupAndRestoreLabel.Size = new System.Drawing.Size(157, 20);
            this.backupAndRestoreLabel.TabIndex = 5;
            this.backupAndRestoreLabel.Text = "Backup And Restore";
            // 
            // backupBtn
            // 
            this.backupBtn.AuthTask = default(daltaRa.Common.EnumPermission);
            this.backupBtn.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(80)))), ((int)(((byte)(80)))), ((int)(((byte)(80)))));
            this.backupBtn.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.backupBtn.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(250)))), ((int)(((byte)(250)))), ((int)(((byte)(250)))));
            this.backupBtn.Location = new System.Drawing.Point(16, 437);
            this.backupBtn.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.backupBtn.Name = "backupBtn";
            this.backupBtn.Size = new System.Drawing.Size(204, 48);
            this.backupBtn.TabIndex = 0;
            this.backupBtn.Text = "Backup";
            this.backupBtn.UseVisualStyleBackColor = false;
            this.backupBtn.Click += new System.EventHandler(this.backupBtn_Click);
            // 
            // restoreBtn
            // 
            this.restoreBtn.AuthTask = default(daltaRa.Common.EnumPermission);
            this.restoreBtn.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(80)))), ((int)(((byte)(80)))), ((int)(((byte)(80)))));
            this.restoreBtn.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.restoreBtn.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(250)))), ((int)(((byte)(250)))), ((int)(((byte)(250)))));
            this.restoreBtn.Location = new System.Drawing.Point(230, 437);
            this.restoreBtn.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.restoreBtn.Name = "restoreBtn";
            this.restoreBtn.Size = new System.Drawing.Size(204, 48);
            this.restoreBtn.TabIndex = 1;
            this.restoreBtn.Text = "Restore";
            this.restoreBtn.UseVisualStyleBackColor = false;
            this.restoreBtn.Click += new System.EventHandler(this.restoreBtn_Click);
            // 
            // archivePanel
            // 
            this.archivePanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.archivePanel.Controls.Add(this.datePromptLabel);
            this.archivePanel.Controls.Add(this.removalStatusLabel2);
            this.archivePanel.Controls.Add(this.removalStatusLabel1);
            this.archivePanel.Controls.Add(this.databaseSelectGroupBox);
            this.archivePanel.Controls.Add(this.archiveDateTimePicker);
            this.archivePanel.Controls.Add(this.archiveTextBox);
            this.archivePanel.Controls.Add(this.archiveBtn);
            this.archivePanel.Controls.Add(this.dateRangeLabel);
            this.archivePanel.Controls.Add(this.archiveLabel);
            this.archivePanel.Location = new System.Drawing.Point(488, 12);
            this.archivePanel.Name = "archivePanel";
            this.archivePanel.Size = new System.Drawing.Size(455, 498);
            this.archivePanel.TabIndex = 7;
            // 
            // datePromptLabel
            // 
            this.datePromptLabel.AutoSize = true;
            this.datePromptLabel.Location = new System.Drawing.Point(225, 80);
            this.datePromptLabel.Name = "datePromptLabel";
            this.datePromptLabel.Size = new System.Drawing.Size(51, 20);
            this.datePromptLabel.TabIndex = 14;
            this.datePromptLabel.Text = "label1";
            // 
            // removalStatusLabel2
            // 
            this.removalStatusLabel2.AutoSize = true;
            this.removalStatusLabel2.Location = new System.Drawing.Point(18, 215);
            this.removalStatusLabel2.Name = "removalStatusLabel2";
            this.removalStatusLabel2.Size = new System.Drawing.Size(220, 20);
            this.removalStatusLabel2.TabIndex = 13;
            this.removalStatusLabel2.Text = "* 50% of data will be removed.";
            // 
            // removalStatusLabel1
            // 
            this.removalStatusLabel1.AutoSize = true;
            this.removalStatusLabel1.Location = new System.Drawing.Point(18, 190);
            this.removalStatusLabel1.Name = "removalStatusLabel1";
            this.removalStatusLabel1.Size = new System.Drawing.Size(210, 20);
            this.removalStatusLabel1.TabIndex = 12;
            this.removalStatusLabel1.Text = "Remove Data between * to *";
            // 
            // databaseSelectGroupBox
            // 
            this.databaseSelectGroupBox.Controls.Add(this.daltaRaDynamicRadioButton);
            this.databaseSelectGroupBox.Controls.Add(this.WFReportsDynamicRadioButton);
            this.databaseSelectGroupBox.Controls.Add(this.AudtiTrailsDynamicRadioButton);
            this.databaseSelectGroupBox.Location = new System.Drawing.Point(16, 69);
            this.databaseSelectGroupBox.Name = "databaseSelectGroupBox";
            this.databaseSelectGroupBox.Size = new System.Drawing.Size(195, 114);
            this.databaseSelectGroupBox.TabIndex = 11;
            this.databaseSelectGroupBox.TabStop = false;
            this.databaseSelectGroupBox.Text = "Database";
            // 
            // daltaRaDynamicRadioButton
            // 
            this.daltaRaDynamicRadioButton.AutoSize = true;
            this.daltaRaDynamicRadioButton.Location = new System.Drawing.Point(13, 81);
            this.daltaRaDynamicRadioButton.Name = "daltaRaDynamicRadioButton";
            this.daltaRaDynamicRadioButton.Size = new System.Drawing.Size(69, 24);
            this.daltaRaDynamicRadioButton.TabIndex = 2;
            this.daltaRaDynamicRadioButton.TabStop = true;
            this.daltaRaDynamicRadioButton.Text = "daltaRa";
            this.daltaRaDynamicRadioButton.UseVisualStyleBackColor = true;
            this.daltaRaDynamicRadioButton.CheckedChanged += new System.EventHandler(this.daltaRaDynamicRadioButton_CheckedChanged);
            // 
            // WFReportsDynamicRadioButton
            // 
            this.WFReportsDynamicRadioButton.AutoSize = true;
            this.WFReportsDynamicRadioButton.Location = new System.Drawing.Point(13, 51);
            this.WFReportsDynamicRadioButton.Name = "WFReportsDynamicRadioButton";
            this.WFReportsDynamicRadioButton.Size = new System.Drawing.Size(153, 24);
            this.WFReportsDynamicRadioButton.TabIndex = 1;
            this.WFReportsDynamicRadioButton.TabStop = true;
            this.WFReportsDynamicRadioButton.Text = "Workflow Reports";
            this.WFReportsDynamicRadioButton.UseVisualStyleBackColor = true;
            this.WFReportsDynamicRadioButton.CheckedChanged += new System.EventHandler(this.WFReportsDynamicRadioButton_CheckedChanged);
            // 
            // AudtiTrailsDynamicRadioButton
            // 
            this.AudtiTrailsDynamicRadioButton.AutoSize = true;
            this.AudtiTrailsDynamicRadioButton.Location = new System.Drawing.Point(13, 21);
            this.AudtiTrailsDynamicRadioButton.Name = "AudtiTrailsDynamicRadioButton";
            this.AudtiTrailsDynamicRadioButton.Size = new System.Drawing.Size(109, 24);
            this.AudtiTrailsDynamicRadioButton.TabIndex = 0;
            this.AudtiTrailsDynamicRadioButton.TabStop = true;
            this.AudtiTrailsDynamicRadioButton.Text = " Audit Trails";
            this.AudtiTrailsDynamicRadioButton.UseVisualStyleBackColor = true;
            this.AudtiTrailsDynamicRadioButton.CheckedChanged += new System.EventHandler(this.AudtiTrailsDynamicRadioButton_CheckedChanged);
            // 
            // archiveDateTimePicker
            // 
            this.archiveDateTimePicker.Location = new System.Drawing.Point(228, 102);
            this.archiveDateTimePicker.Name = "archiveDateTimePicker";
            this.archiveDateTimePicker.Size = new System.Drawing.Size(210, 26);
            this.archiveDateTimePicker.TabIndex = 9;
            this.archiveDateTimePicker.ValueChanged += new System.EventHandler(this.archiveDateTimePicker_ValueChanged);
            // 
            // archiveTextBox
            // 
            this.archiveTextBox.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(26)))), ((int)(((byte)(40)))), ((int)(((byte)(87)))));
            this.archiveTextBox.Font = new System.Drawing.Font("Arial Narrow", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.archiveTextBox.ForeColor = System.Drawing.Color.Orange;
            this.archiveTextBox.Location = new System.Drawing.Point(16, 241);
            this.archiveTextBox.Multiline = true;
            this.archiveTextBox.Name = "archiveTextBox";
            this.archiveTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.archiveTextBox.Size = new System.Drawing.Size(422, 188);
            this.archiveTextBox.TabIndex = 8;
            this.archiveTextBox.Text = "Console Ready...";
            // 
            // archiveBtn
            // 
            this.archiveBtn.AuthTask = default(daltaRa.Common.EnumPermission);
            this.archiveBtn.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(80)))), ((int)(((byte)(80)))), ((int)(((byte)(80)))));
            this.archiveBtn.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.archiveBtn.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(250)))), ((int)(((byte)(250)))), ((int)(((byte)(250)))));
            this.archiveBtn.Location = new System.Drawing.Point(232, 437);
            this.archiveBtn.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.archiveBtn.Name = "archiveBtn";
            this.archiveBtn.Size = new System.Drawing.Size(204, 48);
            this.archiveBtn.TabIndex = 0;
            this.archiveBtn.Text = "Archive";
            this.archiveBtn.UseVisualStyleBackColor = false;
            this.archiveBtn.Click += new System.EventHandler(this.archiveBtn_Click);
            // 
            // dateRangeLabel
            // 
            this.dateRangeLabel.AutoSize = true;
            this.dateRangeLabel.Location = new System.Drawing.Point(33, 38);
            this.dateRangeLabel.Name = "dateRangeLabel";
            this.dateRangeLabel.Size = new System.Drawing.Size(377, 20);
            this.dateRangeLabel.TabIndex = 7;
            this.dateRangeLabel.Text = "Pick a date between 12-Aug-2023 and 28-Aug-2023";
            // 
            // archiveLabel
            // 
            this.archiveLabel.AutoSize = true;
            this.archiveLabel.Location = new System.Drawing.Point(20, 5);
            this.archiveLabel.Name = "archiveLabel";
            this.archiveLabel.Size = new System.Drawing.Size(211, 20);
            this.archiveLabel.TabIndex = 6;
            this.archiveLabel.Text = "Database Archive";
            // 
            // BackupForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 20F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(961, 588);
            this.Controls.Add(this.archivePanel);
            this.Controls.Add(this.backupAndRestorePanel);
            this.Controls.Add(this.progressLabel);
            this.Controls.Add(this.progressBar);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.Name = "BackupForm";
            this.Text = "BackupForm";
            this.backupAndRestorePanel.ResumeLayout(false);
            this.backupAndRestorePanel.PerformLayout();
            this.archivePanel.ResumeLayout(false);
            this.archivePanel.PerformLayout();
            this.databaseSelectGroupBox.ResumeLayout(false);
            this.databaseSelectGroupBox.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private daltaRa.Export.RoundButton backupBtn;
        private daltaRa.Export.RoundButton restoreBtn;
        private System.Windows.Forms.ProgressBar progressBar;
        private System.Windows.Forms.Label progressLabel;
        private System.Windows.Forms.TextBox backupAndRestoreTextBox;
        private daltaRa.Export.RoundButton archiveBtn;
        private System.Windows.Forms.Panel backupAndRestorePanel;
        private System.Windows.Forms.Panel archivePanel;
        private System.Windows.Forms.Label backupAndRestoreLabel;
        private System.Windows.Forms.Label archiveLabel;
        private System.Windows.Forms.TextBox archiveTextBox;
        private System.Windows.Forms.Label dateRangeLabel;
        private System.Windows.Forms.GroupBox databaseSelectGroupBox;
        private System.Windows.Forms.DateTimePicker archiveDateTimePicker;
        private DynamicRadioButton WFReportsDynamicRadioButton;
        private DynamicRadioButton AudtiTrailsDynamicRadioButton;
        private DynamicRadioButton daltaRaDynamicRadioButton;
        private System.Windows.Forms.Label removalStatusLabel1;
        private System.Windows.Forms.Label removalStatusLabel2;
        private System.Windows.Forms.Label datePromptLabel;
    }
}
