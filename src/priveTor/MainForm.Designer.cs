namespace priveTor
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.daltaRaPictureBox = new System.Windows.Forms.PictureBox();
            this.progressLabel = new System.Windows.Forms.Label();
            this.infoLabel = new System.Windows.Forms.Label();
            this.progressBarBorder = new System.Windows.Forms.Panel();
            this.progressBar = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.daltaRaPictureBox)).BeginInit();
            this.progressBarBorder.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.progressBar)).BeginInit();
            this.SuspendLayout();
            // 
            // daltaRaPictureBox
            // 
            this.daltaRaPictureBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.daltaRaPictureBox.BackColor = System.Drawing.Color.Transparent;
            this.daltaRaPictureBox.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("daltaRaPictureBox.BackgroundImage")));
            this.daltaRaPictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.daltaRaPictureBox.Location = new System.Drawing.Point(-4, 6);
            this.daltaRaPictureBox.Name = "daltaRaPictureBox";
            this.daltaRaPictureBox.Size = new System.Drawing.Size(837, 157);
            this.daltaRaPictureBox.TabIndex = 0;
            this.daltaRaPictureBox.TabStop = false;
            // 
            // progressLabel
            // 
            this.progressLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.progressLabel.AutoSize = true;
            this.progressLabel.Font = new System.Drawing.Font("Arial Narrow", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.progressLabel.Location = new System.Drawing.Point(16, 137);
            this.progressLabel.Name = "progressLabel";
            this.progressLabel.Size = new System.Drawing.Size(52, 23);
            this.progressLabel.TabIndex = 2;
            this.progressLabel.Text = "label1";
            // 
            // infoLabel
            // 
            this.infoLabel.AutoSize = true;
            this.infoLabel.Font = new System.Drawing.Font("Arial Narrow", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.infoLabel.Location = new System.Drawing.Point(16, 10);
            this.infoLabel.Name = "infoLabel";
            this.infoLabel.Size = new System.Drawing.Size(168, 23);
            this.infoLabel.TabIndex = 3;
            this.infoLabel.Text = "Restoring snapshot []...";
            // 
            // progressBarBorder
            // 
            this.progressBarBorder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.progressBarBorder.Controls.Add(this.progressBar);
            this.progressBarBorder.Location = new System.Drawing.Point(16, 174);
            this.progressBarBorder.Name = "progressBarBorder";
            this.progressBarBorder.Size = new System.Drawing.Size(800, 25);
            this.progressBarBorder.TabIndex = 5;
            // 
            // progressBar
            // 
            this.progressBar.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.progressBar.BackColor = System.Drawing.Color.DarkOrange;
            this.progressBar.Location = new System.Drawing.Point(0, 0);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(35, 25);
            this.progressBar.TabIndex = 0;
            this.progressBar.TabStop = false;
            // 
            // MainForm
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.ClientSize = new System.Drawing.Size(830, 215);
            this.ControlBox = false;
            this.Controls.Add(this.progressBarBorder);
            this.Controls.Add(this.infoLabel);
            this.Controls.Add(this.progressLabel);
            this.Controls.Add(this.daltaRaPictureBox);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "MainForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "daltaRa Restore";
            this.TopMost = true;
            this.Shown += new System.EventHandler(this.MainForm_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.daltaRaPictureBox)).EndInit();
            this.progressBarBorder.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.progressBar)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.PictureBox daltaRaPictureBox;
        private System.Windows.Forms.Label progressLabel;
        private System.Windows.Forms.Label infoLabel;
        private System.Windows.Forms.Panel progressBarBorder;
        private System.Windows.Forms.PictureBox progressBar;
    }
}
