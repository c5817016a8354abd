namespace zenneLor
{
    partial class MainForm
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
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.dateTimePicker1 = new System.Windows.Forms.DateTimePicker();
            this.chooseDateLabel = new System.Windows.Forms.Label();
            this.GetAllDebugDataButton = new System.Windows.Forms.Button();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.percentageLabel = new System.Windows.Forms.Label();
            this.settingsGroupBox = new System.Windows.Forms.GroupBox();
            this.getWorkflowsCheckBox = new System.Windows.Forms.CheckBox();
            this.settingsGroupBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // dateTimePicker1
            // 
            this.dateTimePicker1.Location = new System.Drawing.Point(116, 13);
            this.dateTimePicker1.Name = "dateTimePicker1";
            this.dateTimePicker1.Size = new System.Drawing.Size(225, 20);
            this.dateTimePicker1.TabIndex = 0;
            this.dateTimePicker1.CloseUp += new System.EventHandler(this.dateTimePicker1_CloseUp);
            this.dateTimePicker1.ValueChanged += new System.EventHandler(this.dateTimePicker1_ValueChanged);
            // 
            // chooseDateLabel
            // 
            this.chooseDateLabel.AutoSize = true;
            this.chooseDateLabel.Location = new System.Drawing.Point(14, 16);
            this.chooseDateLabel.Name = "chooseDateLabel";
            this.chooseDateLabel.Size = new System.Drawing.Size(95, 13);
            this.chooseDateLabel.TabIndex = 1;
            this.chooseDateLabel.Text = "Date To Package:";
            // 
            // GetAllDebugDataButton
            // 
            this.GetAllDebugDataButton.BackColor = System.Drawing.SystemColors.Control;
            this.GetAllDebugDataButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Silver;
            this.GetAllDebugDataButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Gainsboro;
            this.GetAllDebugDataButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.GetAllDebugDataButton.ForeColor = System.Drawing.Color.Black;
            this.GetAllDebugDataButton.Location = new System.Drawing.Point(17, 45);
            this.GetAllDebugDataButton.Name = "GetAllDebugDataButton";
            this.GetAllDebugDataButton.Size = new System.Drawing.Size(324, 44);
            this.GetAllDebugDataButton.TabIndex = 2;
            this.GetAllDebugDataButton.UseVisualStyleBackColor = false;
            this.GetAllDebugDataButton.Click += new System.EventHandler(this.GetAllDebugDataButton_Click);
            // 
            // progressBar
            // 
            this.progressBar.Location = new System.Drawing.Point(13, 104);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(424, 23);
            this.progressBar.Step = 1;
            this.progressBar.TabIndex = 3;
            // 
            // percentageLabel
            // 
            this.percentageLabel.AutoSize = true;
            this.percentageLabel.BackColor = System.Drawing.Color.Transparent;
            this.percentageLabel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.percentageLabel.ForeColor = System.Drawing.Color.Black;
            this.percentageLabel.Location = new System.Drawing.Point(138, 88);
            this.percentageLabel.Name = "percentageLabel";
            this.percentageLabel.Size = new System.Drawing.Size(21, 13);
            this.percentageLabel.TabIndex = 4;
            this.percentageLabel.Text = "0%";
            // 
            // settingsGroupBox
            // 
            this.settingsGroupBox.Controls.Add(this.getWorkflowsCheckBox);
            this.settingsGroupBox.Location = new System.Drawing.Point(350, 9);
            this.settingsGroupBox.Name = "settingsGroupBox";
            this.settingsGroupBox.Size = new System.Drawing.Size(142, 81);
            this.settingsGroupBox.TabIndex = 5;
            this.settingsGroupBox.TabStop = false;
            this.settingsGroupBox.Text = "Settings";
            // 
            // getWorkflowsCheckBox
            // 
            this.getWorkflowsCheckBox.AutoSize = true;
            this.getWorkflowsCheckBox.Checked = true;
            this.getWorkflowsCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
            this.getWorkflowsCheckBox.Location = new System.Drawing.Point(9, 20);
            this.getWorkflowsCheckBox.Name = "getWorkflowsCheckBox";
            this.getWorkflowsCheckBox.Size = new System.Drawing.Size(114, 17);
            this.getWorkflowsCheckBox.TabIndex = 0;
            this.getWorkflowsCheckBox.Text = "Include Workflows";
            this.getWorkflowsCheckBox.UseVisualStyleBackColor = true;
            this.getWorkflowsCheckBox.CheckedChanged += new System.EventHandler(this.getWorkflowsCheckBox_CheckedChanged);
            // 
            // MainForm
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.ClientSize = new System.Drawing.Size(504, 139);
            this.Controls.Add(this.settingsGroupBox);
            this.Controls.Add(this.percentageLabel);
            this.Controls.Add(this.progressBar);
            this.Controls.Add(this.GetAllDebugDataButton);
            this.Controls.Add(this.chooseDateLabel);
            this.Controls.Add(this.dateTimePicker1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(530, 210);
            this.Name = "MainForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "daltaRa Debug Packager";
            this.TopMost = true;
            this.settingsGroupBox.ResumeLayout(false);
            this.settingsGroupBox.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.DateTimePicker dateTimePicker1;
        private System.Windows.Forms.Label chooseDateLabel;
        private System.Windows.Forms.Button GetAllDebugDataButton;
        private System.Windows.Forms.ProgressBar progressBar;
        private System.Windows.Forms.Label percentageLabel;
        private System.Windows.Forms.GroupBox settingsGroupBox;
        private System.Windows.Forms.CheckBox getWorkflowsCheckBox;
    }
}
