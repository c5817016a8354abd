/*
 * Gathers files the user picks into seven static path lists, one per category, shows them in a
 * list view and packs them into one update archive. Picking files adds the dialog's paths to the
 * list for the combo box category and then rebuilds the list view from every list. Delete removes
 * the selected paths from whichever lists hold them. Create Update empties the staging folder,
 * copies each non-empty list into a subfolder named for its category, zips the staging folder to a
 * file beside it and moves that zip back into the staging folder with the eupdate extension.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.IO.Compression;
using System.Windows.Forms;
using System.Drawing;

namespace obnoTor
{
    public class Form1 : Form
    {
        /// <summary>
        /// These static lists hold full source paths and feed both the list view and the staging
        /// copy, so they are shared by every instance of the form. Adding the same file twice
        /// stores it twice.
        /// </summary>
        public static List<string> UPDATE_RACK_CLASS_FILES = new List<string>();
        public static List<string> UPDATE_TOOL_CLASS_FILES = new List<string>();
        public static List<string> UPDATE_SUBTOOL_CLASS_FILES = new List<string>();
        public static List<string> UPDATE_SETTINGS_FILES = new List<string>();
        public static List<string> UPDATE_DEFAULT_WORKFLOW_FILES = new List<string>();
        public static List<string> UPDATE_USER_ACCESS_LEVEL_FILES = new List<string>();
        public static List<string> UPDATE_HELP_FILES = new List<string>();
        /// <summary>
        /// Staging folder at the root of the drive holding the executable, e.g.
        /// C:\daltaRa\daltaRaUpdates when the program runs from drive C.
        /// </summary>
        public static string updateFolderLocation = Path.Combine(Path.GetPathRoot(AppDomain.CurrentDomain.BaseDirectory), "daltaRa", "daltaRaUpdates");
        /// <summary>
        /// Final update path without extension; it lies inside the staging folder, which is why the
        /// create handler deletes old .eupdate files before zipping.
        /// </summary>
        public static string updateFilePath = Path.Combine(updateFolderLocation, "daltaRaUpdate");
        /// <summary>
        /// The temporary zip goes in the parent folder, so the archive being written is not inside
        /// the directory being compressed.
        /// </summary>
        public static string updateFileDestination = Path.Combine(Path.GetPathRoot(AppDomain.CurrentDomain.BaseDirectory), "daltaRa", "daltaRaUpdate");
        public static string compressedUpdateFileExtension = "zip";
        public static string updateFileExtension = "eupdate";

        public Button selectFileButton = new Button();
        public Label selectedFileLabel = new Label();
        public Button createUpdateButton = new Button();

        public Form1()
        {
            InitializeComponent();
            // if the folder "daltaRaUpdates" doesn't exist, it creates it
            // otherwise, creates the folder, after deleting it so that it can acquire a fresh state
            if (!Directory.Exists(updateFolderLocation))
            {
                Directory.CreateDirectory(updateFolderLocation);
            }
            else
            {
                // A recursive delete then recreate clears staged subfolders and any update file
                // left by an earlier run, so each session starts empty.
                Directory.Delete(updateFolderLocation, true);
                Directory.CreateDirectory(updateFolderLocation);
            }
            // DrawForm must run after InitializeComponent because it configures controls created
            // there.
            DrawForm();
            this.Text = "daltaRa Update Creator v0.1";
            
        }

        public void DrawForm()
        {
            this.BackColor = Color.AliceBlue;
            // The string matches one of the combo box items, so Rack Classes is the category
            // chosen by default.
            comboBoxFileCategories.SelectedItem = "RackClasses";
            listViewUpdateFiles.View = View.Details;
            // Column order must match the subitem order in AddItemsToListView; DeleteSelectedItems
            // reads the path from column index 2, Location.
            listViewUpdateFiles.Columns.Add("Category", 150);
            listViewUpdateFiles.Columns.Add("File Name", 150);
            listViewUpdateFiles.Columns.Add("Location", 650);
            listViewUpdateFiles.LabelWrap = true;
            listViewUpdateFiles.FullRowSelect = true;
            listViewUpdateFiles.SelectedIndexChanged += ListViewUpdateFiles_SelectedIndexChanged;
            // Stays disabled until a row is selected; the SelectedIndexChanged handler wired above
            // toggles it.
            buttonDelete.Enabled = false;
        }

        private void ListViewUpdateFiles_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Enable the delete button if there are selected items, disable otherwise
            buttonDelete.Enabled = listViewUpdateFiles.SelectedItems.Count > 0;
        }

        /// <summary>
        /// Rebuilds the whole list view from all seven lists after the dialog, so earlier picks
        /// stay listed even when the dialog is cancelled.
        /// </summary>
        private void buttonFilseSelect_Click(object sender, EventArgs e)
        {
            listViewUpdateFiles.Items.Clear();
            OpenFileDialog fileDialog = new OpenFileDialog();
            fileDialog.InitialDirectory = @"c:\";
            switch (comboBoxFileCategories.SelectedItem as string)
            {
                case "ToolClasses":
                    fileDialog.Filter = "Tool Class Files (*.tcls)|*.tcls";
                    break;
                case "RackClasses":
                    fileDialog.Filter = "Rack Class Files (*.rcls)|*.rcls";
                    break;
                case "Settings":
                    fileDialog.Filter = "Settings File (*.csv)|*.csv";
                    break;
                case "DefaultWorkflows":
                    fileDialog.Filter = "Default Workflows (*.xml)|*.xml";
                    break;
                case "SubToolClasses":
                    fileDialog.Filter = "SubTool Class Files (*.csv)|*.csv";
                    break;
                case "Help":
                    fileDialog.Filter = "Help Files (*.rtf)|*.rtf";
                    break;
                case "UserAccessLevels":
                    fileDialog.Filter = "User Access Level Files (*.csv)|*.csv";
                    break;
                // An unknown category leaves the dialog without a filter.
                default:
                    break;
            }
            fileDialog.FilterIndex = 2;
            fileDialog.RestoreDirectory = true;
            fileDialog.Multiselect = true;
            // On cancel nothing is added, but the list view below is still refilled from the
            // existing lists.
            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                foreach(string filePath in fileDialog.FileNames)
                {
                    // These strings must match the combo box items exactly; a path under any other
                    // value is dropped silently.
                    switch (comboBoxFileCategories.SelectedItem as string)
                    {
                        case "ToolClasses":
                            UPDATE_TOOL_CLASS_FILES.Add(filePath);
                            break;
                        case "RackClasses":
                            UPDATE_RACK_CLASS_FILES.Add(filePath);
                            break;
                        case "Settings":
                            UPDATE_SETTINGS_FILES.Add(filePath);
                            break;
                        case "DefaultWorkflows":
                            UPDATE_DEFAULT_WORKFLOW_FILES.Add(filePath);
                            break;
                        case "SubToolClasses":
                            UPDATE_SUBTOOL_CLASS_FILES.Add(filePath);
                            break;
                        case "UserAccessLevels": 
                            UPDATE_USER_ACCESS_LEVEL_FILES.Add(filePath);
                            break;
                        case "Help":
                            UPDATE_HELP_FILES.Add(filePath);
                            break;
                        default:
                            break;
                    }
                }
            }
            // List update files on the screen.
            if (UPDATE_TOOL_CLASS_FILES.Count > 0)
            {
                // These labels are singular display names; staging uses the plural folder names in
                // the create handler.
                AddItemsToListView(UPDATE_TOOL_CLASS_FILES, "ToolClass");
            }
            if (UPDATE_RACK_CLASS_FILES.Count > 0)
            {
                AddItemsToListView(UPDATE_RACK_CLASS_FILES, "RackClass");
            }
            if (UPDATE_SETTINGS_FILES.Count > 0)
            {
                AddItemsToListView(UPDATE_SETTINGS_FILES, "Settings");
            }
            if (UPDATE_DEFAULT_WORKFLOW_FILES.Count > 0) {
                AddItemsToListView(UPDATE_DEFAULT_WORKFLOW_FILES, "DefaultWorkflow");
            }
            if (UPDATE_SUBTOOL_CLASS_FILES.Count > 0)
            {
                AddItemsToListView(UPDATE_SUBTOOL_CLASS_FILES, "SubToolClass");
            }
            if (UPDATE_USER_ACCESS_LEVEL_FILES.Count > 0)
            {
                AddItemsToListView(UPDATE_USER_ACCESS_LEVEL_FILES, "UserAccessLevel");
            }
            if(UPDATE_HELP_FILES.Count > 0)
            {
                AddItemsToListView(UPDATE_HELP_FILES, "Help");
            }
        }

        /// <summary>
        /// Each row holds the category label, the bare file name and the full path, in the column
        /// order set in DrawForm.
        /// </summary>
        private void AddItemsToListView(List<string> files, string category)
        {
            // Iterate through each file in the provided list and add them to the UI for preview purposes
            foreach (string file in files)
            {
                ListViewItem item = new ListViewItem(category); // Category name
                item.SubItems.Add(Path.GetFileName(file));      // File name
                item.SubItems.Add(file);                        // File path
                listViewUpdateFiles.Items.Add(item);            // Add update file to the list
            }
        }

        /// <summary>
        /// Copies with overwrite enabled, so two same-named files from different folders in one
        /// category leave only the last one copied in the package.
        /// </summary>
        private void CopyFilesToBeZipped(List<string> fileList, string category)
        {
            // Example: category "Settings" stages to C:\daltaRa\daltaRaUpdates\Settings.
            string categoryPath = Path.Combine(updateFolderLocation, category);
            if (!Directory.Exists(categoryPath))
            {
                Directory.CreateDirectory(categoryPath);
            }
            foreach(string file in fileList)
            {
                File.Copy(file, Path.Combine(categoryPath, Path.GetFileName(file)), true);
            }
        }

        /// <summary>
        /// Order matters: old output and staged folders are cleared first, then files are staged,
        /// then zipped, then moved into place.
        /// </summary>
        private void buttonCreateUpdate_Click(object sender, EventArgs e)
        {
            // delete existing update files
            if (Directory.Exists(updateFolderLocation))
            {
                // Only update files at the top of the staging folder are removed here; the loop
                // below removes the staged category folders.
                string[] updateFiles = Directory.GetFiles(updateFolderLocation, "*.eupdate");
                if (updateFiles.Length > 0)
                {
                    foreach(string file in updateFiles)
                    {
                        File.Delete(file);
                    }
                }
                // clear previously staged files so that removed entries are not packed again
                foreach (string stagedFolder in Directory.GetDirectories(updateFolderLocation))
                {
                    Directory.Delete(stagedFolder, true);
                }
            }

            // The folder names passed here become the top-level folders in the archive, because
            // CreateFromDirectory is called with includeBaseDirectory false.
            if(UPDATE_TOOL_CLASS_FILES.Count > 0)
                CopyFilesToBeZipped(UPDATE_TOOL_CLASS_FILES, "ToolClasses");

            if (UPDATE_RACK_CLASS_FILES.Count > 0)
                CopyFilesToBeZipped(UPDATE_RACK_CLASS_FILES, "RackClasses");

            if (UPDATE_SETTINGS_FILES.Count > 0)
                CopyFilesToBeZipped(UPDATE_SETTINGS_FILES, "Settings");

            if (UPDATE_DEFAULT_WORKFLOW_FILES.Count > 0)
                CopyFilesToBeZipped(UPDATE_DEFAULT_WORKFLOW_FILES, "DefaultWorkflows");

            if(UPDATE_SUBTOOL_CLASS_FILES.Count > 0)
                CopyFilesToBeZipped(UPDATE_SUBTOOL_CLASS_FILES, "SubToolClasses");

            if (UPDATE_USER_ACCESS_LEVEL_FILES.Count > 0)
                CopyFilesToBeZipped(UPDATE_USER_ACCESS_LEVEL_FILES, "UserAccessLevels");

            if(UPDATE_HELP_FILES.Count > 0)
                CopyFilesToBeZipped(UPDATE_HELP_FILES, "Help");

            // Wait 3 seconds before zipping the files
            Thread.Sleep(3000);

            // The whole staging folder is compressed, including every category subfolder created
            // above.
            string sourceDirectory = updateFolderLocation;
            // Example: C:\daltaRa\daltaRaUpdate.zip, later moved to
            // C:\daltaRa\daltaRaUpdates\daltaRaUpdate.eupdate.
            string compressedFileDestination = updateFileDestination + "." + compressedUpdateFileExtension;

            // Only IOException is caught, such as when a zip already sits at the temporary path;
            // other exception types leave the click handler uncaught.
            try
            {
                // Create eUpdate zip file
                ZipFile.CreateFromDirectory(sourceDirectory, compressedFileDestination, CompressionLevel.Optimal, false);
                
                // convert zip file to eUpdate file
                File.Move(compressedFileDestination, updateFilePath + "." + updateFileExtension);
            }
            catch (IOException ex)
            {
                // Returning here skips the success message; files already staged remain in the
                // staging folder.
                MessageBox.Show("An error occurred while creating the update file: " + ex.Message);
                return;
            }
            // The path shown is the staging folder file, e.g.
            // C:\daltaRa\daltaRaUpdates\daltaRaUpdate.eupdate.
            MessageBox.Show("Compression completed. \nYou can find the update file (daltaRaUpdate.eupdate) in '" + updateFilePath + "." + updateFileExtension + "'");
        }

        private void buttonDelete_Click(object sender, EventArgs e)
        {
            DeleteSelectedItems();
        }

        private void DeleteSelectedItems()
        {
            // Runs backwards because removing a row also removes it from SelectedItems; with three
            // selected, i = 2 removes the last one and indices 0 and 1 still point at the same
            // rows.
            for (int i = listViewUpdateFiles.SelectedItems.Count - 1; i >= 0; i--)
            {
                // Column 2 holds the full path, the same string stored in the category lists.
                string filePath = listViewUpdateFiles.SelectedItems[i].SubItems[2].Text;

                // Remove the file from the update files list
                if (UPDATE_TOOL_CLASS_FILES.Contains(filePath))
                {
                    UPDATE_TOOL_CLASS_FILES.Remove(filePath);
                }
                if (UPDATE_RACK_CLASS_FILES.Contains(filePath))
                {
                    UPDATE_RACK_CLASS_FILES.Remove(filePath);
                }
                if (UPDATE_SETTINGS_FILES.Contains(filePath))
                {
                    UPDATE_SETTINGS_FILES.Remove(filePath);
                }
                if (UPDATE_DEFAULT_WORKFLOW_FILES.Contains(filePath)) {
                    UPDATE_DEFAULT_WORKFLOW_FILES.Remove(filePath);
                }
                if (UPDATE_SUBTOOL_CLASS_FILES.Contains(filePath))
                {
                    UPDATE_SUBTOOL_CLASS_FILES.Remove(filePath);
                }
                if (UPDATE_USER_ACCESS_LEVEL_FILES.Contains(filePath))
                {
                    UPDATE_USER_ACCESS_LEVEL_FILES.Remove(filePath);
                }
                if (UPDATE_HELP_FILES.Contains(filePath))
                {
                    UPDATE_HELP_FILES.Remove(filePath);
                }

                // Remove the item from the ListView
                listViewUpdateFiles.Items.Remove(listViewUpdateFiles.SelectedItems[i]);
            }
        }

        ///////////////////////////////////////////////////////////////////
        /////////////////////// AUTO GEN CODE /////////////////////////////
        /////////////////////////////////////////////////////////////////
        protected override void Dispose(bool disposing)
        {
            // Disposes designer components only when called from Dispose rather than a finalizer,
            // then lets the base form release its own resources.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private System.ComponentModel.IContainer components;
        private TabPage tabPageSeedFiles;
        private Button buttonCreateUpdate;
        private Button buttonDelete;
        private ListView listViewUpdateFiles;
        private Button buttonFilseSelect;
        private ComboBox comboBoxFileCategories;
        private Label labelFileCategory;
        private TabControl tabControlUpdates;

        /// <summary>
        /// Builds the one-tab layout and wires the three button click handlers; the list view
        /// selection handler is wired later in DrawForm.
        /// </summary>
        private void InitializeComponent()
        {
            tabPageSeedFiles = new TabPage();
            labelFileCategory = new Label();
            comboBoxFileCategories = new ComboBox();
            buttonFilseSelect = new Button();
            listViewUpdateFiles = new ListView();
            buttonDelete = new Button();
            buttonCreateUpdate = new Button();
            tabControlUpdates = new TabControl();
            tabPageSeedFiles.SuspendLayout();
            tabControlUpdates.SuspendLayout();
            this.SuspendLayout();
            tabPageSeedFiles.BackColor = Color.DimGray;
            tabPageSeedFiles.BorderStyle = BorderStyle.FixedSingle;
            tabPageSeedFiles.Controls.Add(buttonCreateUpdate);
            tabPageSeedFiles.Controls.Add(buttonDelete);
            tabPageSeedFiles.Controls.Add(listViewUpdateFiles);
            tabPageSeedFiles.Controls.Add(buttonFilseSelect);
            tabPageSeedFiles.Controls.Add(comboBoxFileCategories);
            tabPageSeedFiles.Controls.Add(labelFileCategory);
            tabPageSeedFiles.Location = new Point(4, 25);
            tabPageSeedFiles.Name = "tabPageSeedFiles";
            tabPageSeedFiles.Padding = new Padding(3);
            tabPageSeedFiles.Size = new Size(752, 508);
            tabPageSeedFiles.TabIndex = 0;
            tabPageSeedFiles.Text = "Seed Files";
            labelFileCategory.AutoSize = true;
            labelFileCategory.ForeColor = Color.White;
            labelFileCategory.Location = new Point(27, 25);
            labelFileCategory.Name = "labelFileCategory";
            labelFileCategory.Size = new Size(91, 17);
            labelFileCategory.TabIndex = 0;
            labelFileCategory.Text = "File Category";
            comboBoxFileCategories.DropDownStyle = ComboBoxStyle.DropDownList;
            comboBoxFileCategories.FormattingEnabled = true;
            comboBoxFileCategories.Items.AddRange(new object[] { "ToolClasses", "RackClasses", "SubToolClasses", "Settings", "DefaultWorkflows", "UserAccessLevels", "Help" });
            comboBoxFileCategories.Location = new Point(140, 25);
            comboBoxFileCategories.Name = "comboBoxFileCategories";
            comboBoxFileCategories.Size = new Size(200, 24);
            comboBoxFileCategories.TabIndex = 1;
            buttonFilseSelect.Location = new Point(362, 24);
            buttonFilseSelect.Name = "buttonFilseSelect";
            buttonFilseSelect.Size = new Size(110, 24);
            buttonFilseSelect.TabIndex = 2;
            buttonFilseSelect.Text = "Select Files";
            buttonFilseSelect.UseVisualStyleBackColor = true;
            buttonFilseSelect.Click += buttonFilseSelect_Click;
            listViewUpdateFiles.HideSelection = false;
            listViewUpdateFiles.Location = new Point(30, 71);
            listViewUpdateFiles.Name = "listViewUpdateFiles";
            listViewUpdateFiles.Size = new Size(700, 412);
            listViewUpdateFiles.TabIndex = 3;
            listViewUpdateFiles.UseCompatibleStateImageBehavior = false;
            buttonDelete.Location = new Point(478, 25);
            buttonDelete.Name = "buttonDelete";
            buttonDelete.Size = new Size(110, 24);
            buttonDelete.TabIndex = 4;
            buttonDelete.Text = "Delete";
            buttonDelete.UseVisualStyleBackColor = true;
            buttonDelete.Click += buttonDelete_Click;
            buttonCreateUpdate.Location = new Point(594, 25);
            buttonCreateUpdate.Name = "buttonCreateUpdate";
            buttonCreateUpdate.Size = new Size(136, 24);
            buttonCreateUpdate.TabIndex = 5;
            buttonCreateUpdate.Text = "Create Update";
            buttonCreateUpdate.UseVisualStyleBackColor = true;
            buttonCreateUpdate.Click += buttonCreateUpdate_Click;
            tabControlUpdates.Controls.Add(tabPageSeedFiles);
            tabControlUpdates.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular, GraphicsUnit.Point, 0);
            tabControlUpdates.Location = new Point(12, 12);
            tabControlUpdates.Name = "tabControlUpdates";
            tabControlUpdates.SelectedIndex = 0;
            tabControlUpdates.Size = new Size(760, 537);
            tabControlUpdates.TabIndex = 0;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(784, 561);
            this.Controls.Add(tabControlUpdates);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.Name = "Form1";
            this.Text = "Form1";
            tabPageSeedFiles.ResumeLayout(false);
            tabPageSeedFiles.PerformLayout();
            tabControlUpdates.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
