/*
 * Shows a borderless, rounded dialog where the user picks a single day or a date range and a CSV
 * or PDF format, then exports the matching audit trail records. The constructor builds every
 * control in code through DrawMainWindow. DrawMainWindow scales each size with ScreenScaleFactor
 * and clips the shapes to regions from CreateRoundRectRgn. Export_Click runs CheckForErrors, which
 * reloads m_audit_events and rejects bad input. It then gets a destination from
 * GetUserPathAndFile, calls ExportModel, and waits in ShowExportCompletionMessage for the user's
 * reply. The singleDaySelected field is shared by the mode buttons, the start picker handler and
 * the export path. It decides whether the end date follows the start date and whether a save
 * dialog or a folder browser is shown.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using daltaRa.BusinessLayer;
using EnumAuditEventLabel = daltaRa.BusinessLayer.AuditTrails.EnumAuditEventLabel;
using daltaRa.CSPopup;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.PresentationLayer.Models;

namespace daltaRa.PresentationLayer.Views
{
    public partial class AuditTrailsExporterForm : Form
    {
        /// <summary>
        /// GDI's rounded rectangle region, as a handle Region.FromHrgn takes; made through GDI+, since
        /// Gdi32.dll is Windows' own and Mono has none.
        /// </summary>
        private static IntPtr CreateRoundRectRgn(int nLeftRect, int nTopRect, int nRightRect, int nBottomRect, int nWidthEllipse, int nHeightEllipse)
        {
            // Builds the outline from four quarter-ellipse arcs, going clockwise from the top-left
            // corner. AddArc joins each arc to the one before it with a straight edge, and
            // CloseFigure adds the last edge back to the start. With 0,0,750,370 and 40,40, the
            // arc boxes sit at (0,0), (710,0), (710,330) and (0,330), each 40 by 40.
            var path = new GraphicsPath();
            path.AddArc(nLeftRect, nTopRect, nWidthEllipse, nHeightEllipse, 180, 90);
            path.AddArc(nRightRect - nWidthEllipse, nTopRect, nWidthEllipse, nHeightEllipse, 270, 90);
            path.AddArc(nRightRect - nWidthEllipse, nBottomRect - nHeightEllipse, nWidthEllipse, nHeightEllipse, 0, 90);
            path.AddArc(nLeftRect, nBottomRect - nHeightEllipse, nWidthEllipse, nHeightEllipse, 90, 90);
            path.CloseFigure();
            // The 1x1 bitmap exists only to supply the Graphics that GetHrgn needs. The bitmap,
            // graphics and region are disposed on return, while the returned handle is passed by
            // each caller straight to Region.FromHrgn.
            using (var image = new Bitmap(1, 1))
            using (var graphics = Graphics.FromImage(image))
            using (var region = new Region(path))
                return region.GetHrgn(graphics);
        }

        
        /// <summary>
        /// Day-first text form used for the filter strings passed to
        /// AuditTrailsModel.GetFilteredAudits; the same pattern appears literally in the export
        /// audit record.
        /// </summary>
        private static string DATE_FORMAT = "dd/MM/yyyy";
        public DataGridView m_data_grid = new DataGridView();
        /// <summary>
        /// CheckForErrors clears and reloads this list on each export attempt, and its count
        /// decides whether the export goes ahead.
        /// </summary>
        public List<AuditEventReportObject> m_audit_events = new List<AuditEventReportObject>();

        private static Color FormTransparencyKey = Color.FromArgb(251, 250, 249);
        private static Color Orange = Color.FromArgb(255, 163, 0);
        private static Color DarkOrange = Color.DarkOrange;
        private static Color DarkestOrange = Color.FromArgb(200, 100, 0);
        private static Color DarkBlue = Color.FromArgb(26, 40, 87);
        private static Color Red = Color.Red;
        private static Color Green = Color.FromArgb(139, 197, 63);
        private static Color LightGray = Color.FromArgb(208, 210, 211);
        private static Color FeintGray = Color.FromArgb(215, 215, 215);
        private static Color FeintestGray = Color.FromArgb(235, 235, 235);
        private static Color Gray = Color.FromArgb(146, 148, 151);
        private static Color MidGray = Color.FromArgb(128, 129, 132);
        private static Color DarkGray = Color.FromArgb(98, 99, 102);
        private static Color MenuPanelGray = Color.FromArgb(115, 115, 120);
        private static Color FuncGray = Color.FromArgb(80, 80, 80);
        private static Color DarkestGray = Color.FromArgb(60, 60, 60);
        private static Color PullDownGray = Color.FromArgb(50, 50, 50);
        private static Color LightBlack = Color.FromArgb(35, 31, 32);
        private static Color Black = Color.FromArgb(10, 10, 11);
        private static Color LightestWhite = Color.FromArgb(250, 250, 250);
        private static Color LightWhite = Color.FromArgb(220, 220, 220);
        private static Color DisabledColor = Color.FromArgb(208, 210, 211);
        private static Color LightOrange = Color.FromArgb(155, 63, 0);

        /// <summary>
        /// Per-instance colour choices. The two select handlers swap the mode buttons between the
        /// selected and unselected pairs. The Export and Close buttons start from
        /// exportButtonColour, which is the same DarkestGray their MouseUp handlers restore.
        /// </summary>
        private Color backgroundColour = MenuPanelGray;
        /// <summary>
        /// Used as the outer colour of the three field rows, so their one-unit ring shows the
        /// background behind it; the button rows use Orange instead.
        /// </summary>
        private Color borderColour = Color.Transparent;
        private Color unselectedButtonColour = DarkestGray;
        private Color unselectedButtonTextColour = Color.White;
        private Color selectedButtonColour = Color.Lime;
        private Color selectedButtonTextColour = Black;
        private Color exportButtonColour = DarkestGray;

        /// <summary>
        /// Starts true, which matches the initial button colours and the disabled end picker. It is
        /// read by the start picker handler, CheckForErrors' message, Export_Click and, through its
        /// parameter, GetUserPathAndFile.
        /// </summary>
        private bool singleDaySelected = true;

        private Panel backgroundPanel = new Panel();
        private Panel closeButtonPanel = new Panel();
        private Button closeButton = new Button();

        private Panel selectButtonBackgroundPanel = new Panel();
        private Button selectSingleDay = new Button();
        private Button selectMultipleDays = new Button();
        /// <summary>
        /// Each field row is an outer panel holding an inner panel inset by borderSiz, both clipped
        /// to rounded regions, so the outer colour shows as a thin ring around the inner one.
        /// </summary>
        private Panel startDateBackgroundPanel = new Panel();
        private Panel startDatePanel = new Panel();
        private Label startDateLabel = new Label();
        private DateTimePicker startDatePicker = new DateTimePicker();
        private Panel endDateBackgroundPanel = new Panel();
        private Panel endDatePanel = new Panel();
        private Label endDateLabel = new Label();
        private DateTimePicker endDatePicker = new DateTimePicker();
        private Panel totalNumberOfRecordsBackgroundPanel = new Panel();
        private Panel totalNumberOfRecordsPanel = new Panel();
        private Label totalNumberOfRecordsLabel = new Label();
        private Label totalNumberOfRecordsValue = new Label();
        private Panel exportFormatBackgroundPanel = new Panel();
        private Panel exportFormatPanel = new Panel();
        private Label exportFormatLabel = new Label();
        private System.Windows.Forms.ComboBox exportFormatComboBox = new System.Windows.Forms.ComboBox();
        private Button exportButton = new Button();
        private Panel exportButtonPanel = new Panel();

        /// <summary>
        /// selectedDate seeds both pickers after their MaxDate is set to today, so a later date
        /// lies outside the pickers' range. InitializeComponent only creates the designer container
        /// and base size; all visible layout comes from DrawMainWindow.
        /// </summary>
        public AuditTrailsExporterForm(DateTime selectedDate)
        {
            InitializeComponent();
            DrawMainWindow(selectedDate);
        }

        /// <summary>
        /// Multiplies a layout value by the page width in pixels divided by the pixel count of 36
        /// cm at DotsPer_CM_X. With 40 dots per cm, a 1440-pixel page gives 1440 / 1440 = 1.0, so
        /// 750 stays 750; a 2880-pixel page gives 2.0 and 750 becomes 1500. Convert.ToInt32 rounds
        /// to the nearest integer, with halves going to the even one. A zero DotsPer_CM_X makes the
        /// factor infinite or NaN, and the conversion then throws.
        /// </summary>
        public int ScreenScaleFactor(int value)
        {
            float formScaleFactor = ((float)AppGlobals.DISPLAY.frmPageWidth / (36f * (float)AppGlobals.DISPLAY.DotsPer_CM_X));
            return Convert.ToInt32((float)value * formScaleFactor);
        }

        /// <summary>
        /// Builds the window from top to bottom: form shape, background, mode toggle, start row,
        /// end row, format row, then Export and Close. Each Region is computed after its control's
        /// Size, because CreateRoundRectRgn reads the current Width and Height. Moving a Region
        /// line above its Size line would clip the control to its old size.
        /// </summary>
        private void DrawMainWindow(DateTime selectedDate)
        {
            // screen scale factor 
            int roundingFactor = ScreenScaleFactor(40);
            // roundingFactor shapes the form and background, roundingFactor2 the toggle and the
            // two buttons, and roundingFactor3 the taller field rows. Each is an ellipse diameter
            // in pixels after scaling.
            int roundingFactor2 = ScreenScaleFactor(40);
            int roundingFactor3 = ScreenScaleFactor(50);

            // Unscaled ring width. Inner controls sit at (borderSiz, borderSiz) and are shrunk by
            // a multiple of it, so the parent's colour shows around them.
            int borderSiz = 1;
            // Font sizes are in points but pass through the same pixel factor, so text grows and
            // shrinks with the layout.
            var fontSize = new Font("Calibri", ScreenScaleFactor(16));
            var fontSize2 = new Font("Calibri", ScreenScaleFactor(16), FontStyle.Bold);

            // main window
            this.FormBorderStyle = FormBorderStyle.None;
            this.BackColor = LightestWhite;
            this.Size = new Size(ScreenScaleFactor(750), ScreenScaleFactor(370));
            this.StartPosition = FormStartPosition.CenterParent;
            // With no border style, this region alone gives the form its rounded corners. At scale
            // 1.0 it is a 750 by 370 shape with 40-pixel corner ellipses.
            this.Region = System.Drawing.Region.FromHrgn(CreateRoundRectRgn(0, 0, this.Width, this.Height, roundingFactor, roundingFactor));

            // background panel for main window
            this.backgroundPanel.Location = new Point(ScreenScaleFactor(borderSiz), ScreenScaleFactor(borderSiz));
            this.backgroundPanel.Size = new Size(ScreenScaleFactor(750 - borderSiz * 2), ScreenScaleFactor(450 - borderSiz * 2));
            this.backgroundPanel.BackColor = backgroundColour;
            this.Controls.Add(this.backgroundPanel);
            this.backgroundPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.backgroundPanel.Width, this.backgroundPanel.Height, roundingFactor, roundingFactor));



            // panel containing select buttons
            this.selectButtonBackgroundPanel.Location = new Point(ScreenScaleFactor(175), ScreenScaleFactor(50));
            // Orange strip behind the two mode buttons. Each button is 198 units wide and the
            // second starts at x=200, so a one-unit orange line shows between them and around
            // their edges.
            this.selectButtonBackgroundPanel.Size = new Size(ScreenScaleFactor(400), ScreenScaleFactor(40));
            this.selectButtonBackgroundPanel.BackColor = Orange;
            this.backgroundPanel.Controls.Add(this.selectButtonBackgroundPanel);
            this.selectButtonBackgroundPanel.Region = System.Drawing.Region.FromHrgn(CreateRoundRectRgn(0, 0, this.selectButtonBackgroundPanel.Width, this.selectButtonBackgroundPanel.Height, roundingFactor2, roundingFactor2));

            // single day select button
            this.selectSingleDay.Location = new Point(ScreenScaleFactor(borderSiz), ScreenScaleFactor(borderSiz));
            this.selectSingleDay.Size = new Size(ScreenScaleFactor(200 - borderSiz * 2), ScreenScaleFactor(40 - borderSiz * 2));
            this.selectSingleDay.FlatAppearance.BorderSize = 0;
            this.selectSingleDay.FlatStyle = FlatStyle.Flat;
            this.selectSingleDay.Text = "Single Day";
            this.selectSingleDay.TextAlign = ContentAlignment.MiddleCenter;
            this.selectSingleDay.Font = fontSize2;
            this.selectSingleDay.ForeColor = selectedButtonTextColour;
            this.selectSingleDay.BackColor = selectedButtonColour;
            this.selectSingleDay.Click += new EventHandler(this.SelectSingleDay_Click);
            this.selectButtonBackgroundPanel.Controls.Add(this.selectSingleDay);
            // Rounding a rectangle twice the button's width puts the right-hand arcs beyond the
            // button, so only the left corners are rounded. At scale 1.0 the button is 198 wide,
            // the shape spans 0 to 396, and its right arcs start at 356, out of view.
            this.selectSingleDay.Region = System.Drawing.Region.FromHrgn(CreateRoundRectRgn(0, 0, Convert.ToInt32(this.selectSingleDay.Width * 2), this.selectSingleDay.Height, roundingFactor2, roundingFactor2));


            // multiple days select button
            this.selectMultipleDays.Location = new Point(ScreenScaleFactor(200), ScreenScaleFactor(borderSiz));
            this.selectMultipleDays.Size = new Size(ScreenScaleFactor(200 - borderSiz * 2), ScreenScaleFactor(40 - borderSiz * 2));
            this.selectMultipleDays.FlatAppearance.BorderSize = 0;
            this.selectMultipleDays.FlatStyle = FlatStyle.Flat;
            this.selectMultipleDays.Text = "Multiple Days";
            this.selectMultipleDays.TextAlign = ContentAlignment.MiddleCenter;
            this.selectMultipleDays.Font = fontSize2;
            this.selectMultipleDays.ForeColor = unselectedButtonTextColour;
            this.selectMultipleDays.BackColor = unselectedButtonColour;
            this.selectMultipleDays.Click += new EventHandler(this.SelectMultipleDays_Click);
            this.selectButtonBackgroundPanel.Controls.Add(this.selectMultipleDays);
            // The mirror case: the shape starts at minus the button width, so its left arcs fall
            // outside and only the right corners round. Together with the single-day button this
            // forms one pill split down the middle.
            this.selectMultipleDays.Region = System.Drawing.Region.FromHrgn(CreateRoundRectRgn(-selectMultipleDays.Width, 0, this.selectMultipleDays.Width, this.selectMultipleDays.Height, roundingFactor2, roundingFactor2));


            // panel containing start date
            this.startDateBackgroundPanel.Location = new Point(ScreenScaleFactor(75), ScreenScaleFactor(100));
            this.startDateBackgroundPanel.Size = new Size(ScreenScaleFactor(600), ScreenScaleFactor(50));
            this.startDateBackgroundPanel.BackColor = borderColour;
            this.backgroundPanel.Controls.Add(this.startDateBackgroundPanel);
            this.startDateBackgroundPanel.Region = System.Drawing.Region.FromHrgn(CreateRoundRectRgn(0, 0, this.startDateBackgroundPanel.Width, this.startDateBackgroundPanel.Height, roundingFactor3, roundingFactor3));


            // Start Date selection panel
            this.startDatePanel.Location = new Point(ScreenScaleFactor(borderSiz), ScreenScaleFactor(borderSiz));
            this.startDatePanel.Size = new Size(ScreenScaleFactor(600 - borderSiz * 4), ScreenScaleFactor(50 - borderSiz * 2));
            this.startDatePanel.BackColor = DarkestGray;
            this.startDateBackgroundPanel.Controls.Add(this.startDatePanel);
            this.startDatePanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.startDatePanel.Width, this.startDatePanel.Height, roundingFactor3, roundingFactor3));

            // Start Date label
            this.startDateLabel.Location = new Point(ScreenScaleFactor(20), ScreenScaleFactor(8));
            this.startDateLabel.Size = new Size(ScreenScaleFactor(200), ScreenScaleFactor(50));
            this.startDateLabel.Text = ("Start Date");
            this.startDateLabel.Font = fontSize;
            this.startDateLabel.ForeColor = LightestWhite;
            this.startDateLabel.BackColor = Color.Transparent;
            this.startDatePanel.Controls.Add(this.startDateLabel);

            // Start Date Picker
            this.startDatePicker.Location = new Point(ScreenScaleFactor(250), ScreenScaleFactor(8));
            this.startDatePicker.Size = new Size(ScreenScaleFactor(320), ScreenScaleFactor(50));
            this.startDatePicker.Font = fontSize;
            // The latest day the user can choose is today at midnight; it is set before Value, so
            // the initial selection is held to this range.
            this.startDatePicker.MaxDate = DateTime.Now.Date;
            this.startDatePicker.Enabled = true;
            // Value is assigned before the handlers are attached, so this first assignment does
            // not run StartDatePicker_CloseUp; the end picker is given selectedDate directly
            // below.
            this.startDatePicker.Value = selectedDate;
            // Where both CloseUp and ValueChanged are raised, one pick runs the handler twice,
            // which only copies the same start value again.
            this.startDatePicker.CloseUp += new EventHandler(this.StartDatePicker_CloseUp);
            // Mono's picker raises no CloseUp: a date picked is followed on ValueChanged too.
            this.startDatePicker.ValueChanged += new EventHandler(this.StartDatePicker_CloseUp);
            this.startDatePanel.Controls.Add(this.startDatePicker);



            // panel containing end date
            this.endDateBackgroundPanel.Location = new Point(ScreenScaleFactor(75), ScreenScaleFactor(160));
            this.endDateBackgroundPanel.Size = new Size(ScreenScaleFactor(600), ScreenScaleFactor(50));
            this.endDateBackgroundPanel.BackColor = borderColour;
            this.backgroundPanel.Controls.Add(this.endDateBackgroundPanel);
            this.endDateBackgroundPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.endDateBackgroundPanel.Width, this.endDateBackgroundPanel.Height, roundingFactor3, roundingFactor3));


            // End Date selection panel
            this.endDatePanel.Location = new Point(ScreenScaleFactor(borderSiz), ScreenScaleFactor(borderSiz));
            this.endDatePanel.Size = new Size(ScreenScaleFactor(600 - borderSiz * 3), ScreenScaleFactor(50 - borderSiz * 2));
            this.endDatePanel.BackColor = DarkestGray;
            this.endDateBackgroundPanel.Controls.Add(this.endDatePanel);
            this.endDatePanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.endDatePanel.Width, this.endDatePanel.Height, roundingFactor3, roundingFactor3));

            // End Date label
            this.endDateLabel.Location = new Point(ScreenScaleFactor(20), ScreenScaleFactor(8));
            this.endDateLabel.Size = new Size(ScreenScaleFactor(200), ScreenScaleFactor(50));
            this.endDateLabel.Text = ("End Date");
            this.endDateLabel.Font = fontSize;
            // Gray marks the end row as inactive in single-day mode; the two mode handlers switch
            // this label between Gray and White.
            this.endDateLabel.ForeColor = Color.Gray;
            this.endDateLabel.BackColor = Color.Transparent;
            this.endDatePanel.Controls.Add(this.endDateLabel);

            // End Date Picker
            this.endDatePicker.Location = new Point(ScreenScaleFactor(250), ScreenScaleFactor(8));
            this.endDatePicker.Size = new Size(ScreenScaleFactor(320), ScreenScaleFactor(50));
            this.endDatePicker.Font = fontSize;
            this.endDatePicker.MaxDate = DateTime.Now.Date;
            // Disabled at start because singleDaySelected begins true; SelectMultipleDays_Click
            // enables it and SelectSingleDay_Click disables it again.
            this.endDatePicker.Enabled = false;
            this.endDatePicker.Value = selectedDate;
            this.endDatePicker.CloseUp += new EventHandler(this.EndDatePicker_CloseUp);
            this.endDatePanel.Controls.Add(this.endDatePicker);



            // panel containing export selection dropdown
            this.exportFormatBackgroundPanel.Location = new Point(ScreenScaleFactor(75), ScreenScaleFactor(220));
            this.exportFormatBackgroundPanel.Size = new Size(ScreenScaleFactor(600), ScreenScaleFactor(50));
            this.exportFormatBackgroundPanel.BackColor = borderColour;
            this.backgroundPanel.Controls.Add(this.exportFormatBackgroundPanel);
            this.exportFormatBackgroundPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.exportFormatBackgroundPanel.Width, this.exportFormatBackgroundPanel.Height, roundingFactor3, roundingFactor3));

            // Export format selection panel
            this.exportFormatPanel.Location = new Point(ScreenScaleFactor(borderSiz), ScreenScaleFactor(borderSiz));
            this.exportFormatPanel.Size = new Size(ScreenScaleFactor(600 - borderSiz * 2), ScreenScaleFactor(50 - borderSiz * 2));
            this.exportFormatPanel.BackColor = DarkestGray;
            this.exportFormatBackgroundPanel.Controls.Add(this.exportFormatPanel);
            this.exportFormatPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.exportFormatPanel.Width, this.exportFormatPanel.Height, roundingFactor3, roundingFactor3));

            // Export Format label
            this.exportFormatLabel.Location = new Point(ScreenScaleFactor(20), ScreenScaleFactor(8));
            this.exportFormatLabel.Size = new Size(ScreenScaleFactor(200), ScreenScaleFactor(50));
            this.exportFormatLabel.Text = ("Export Format");
            this.exportFormatLabel.Font = fontSize;
            this.exportFormatLabel.ForeColor = LightestWhite;
            this.exportFormatLabel.BackColor = Color.Transparent;
            this.exportFormatPanel.Controls.Add(this.exportFormatLabel);

            // export format combo box
            this.exportFormatComboBox.Location = new Point(ScreenScaleFactor(490), ScreenScaleFactor(8));
            this.exportFormatComboBox.Size = new Size(ScreenScaleFactor(80), ScreenScaleFactor(50));
            this.exportFormatComboBox.Font = fontSize;
            // Items follow the order of GetAllExportFormats, so index 0, CSV, becomes the default.
            // Export_Click matches the selected text against CSV and PDF regardless of case.
            foreach (string format in GetAllExportFormats())
            {
                this.exportFormatComboBox.Items.Add(format);
            }
            this.exportFormatComboBox.SelectedItem = this.exportFormatComboBox.Items[0].ToString() ;
            this.exportFormatPanel.Controls.Add(this.exportFormatComboBox);



            // panel containing export button
            this.exportButtonPanel.Location = new Point(ScreenScaleFactor(350), ScreenScaleFactor(280));
            this.exportButtonPanel.Size = new Size(ScreenScaleFactor(150), ScreenScaleFactor(42));
            // The orange outer panel around the dark button gives it a one-unit ring, the same
            // nesting pattern the field rows use.
            this.exportButtonPanel.BackColor = Orange;
            this.backgroundPanel.Controls.Add(this.exportButtonPanel);
            this.exportButtonPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.exportButtonPanel.Width, this.exportButtonPanel.Height, roundingFactor2, roundingFactor2));

            // Export Button
            this.exportButton.Location = new Point(ScreenScaleFactor(borderSiz), ScreenScaleFactor(borderSiz));
            this.exportButton.Size = new Size(ScreenScaleFactor(150 - borderSiz * 2), ScreenScaleFactor(42 - borderSiz * 2));
            this.exportButton.FlatAppearance.BorderSize = 0;
            this.exportButton.FlatStyle = FlatStyle.Flat;
            this.exportButton.Text = "Export";
            this.exportButton.TextAlign = ContentAlignment.MiddleCenter;
            this.exportButton.Font = fontSize2;
            this.exportButton.ForeColor = LightestWhite;
            this.exportButton.BackColor = exportButtonColour;
            // MouseDown and MouseUp only recolour the button as press feedback; the export itself
            // runs from the Click handler.
            this.exportButton.MouseDown += new MouseEventHandler(this.ExportButton_MouseDown);
            this.exportButton.MouseUp += new MouseEventHandler(this.ExportButton_MouseUp);
            this.exportButton.Click += new EventHandler(this.Export_Click);
            this.exportButtonPanel.Controls.Add(this.exportButton);
            this.exportButton.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.exportButton.Width, this.exportButton.Height, roundingFactor2, roundingFactor2));



            // panel containing close button
            this.closeButtonPanel.Location = new Point(ScreenScaleFactor(525), ScreenScaleFactor(280));
            this.closeButtonPanel.Size = new Size(ScreenScaleFactor(150), ScreenScaleFactor(42));
            this.closeButtonPanel.BackColor = Orange;
            this.backgroundPanel.Controls.Add(this.closeButtonPanel);
            this.closeButtonPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.closeButtonPanel.Width, this.closeButtonPanel.Height, roundingFactor2, roundingFactor2));

            // Close Button
            this.closeButton.Location = new Point(ScreenScaleFactor(borderSiz), ScreenScaleFactor(borderSiz));
            this.closeButton.Size = new Size(ScreenScaleFactor(150 - borderSiz * 2), ScreenScaleFactor(42 - borderSiz * 2));
            // Uses the export colour so both buttons look alike; its press handlers restore the
            // same DarkestGray on release.
            this.closeButton.BackColor = exportButtonColour;
            this.closeButton.Text = "Close";
            this.closeButton.ForeColor = LightestWhite;
            this.closeButton.Font = fontSize2;
            this.closeButton.TextAlign = ContentAlignment.MiddleCenter;
            this.closeButton.FlatStyle = FlatStyle.Flat;
            this.closeButton.FlatAppearance.BorderSize = 0;
            this.closeButton.MouseDown += new MouseEventHandler(this.CloseButton_MouseDown);
            this.closeButton.MouseUp += new MouseEventHandler(this.CloseButton_MouseUp);
            this.closeButton.Click += new EventHandler(this.CloseButton_Click);
            this.closeButtonPanel.Controls.Add(this.closeButton);
            this.closeButton.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.closeButton.Width, this.closeButton.Height, roundingFactor2, roundingFactor2));




        }

        private bool SaveDataToDataGridView()
        {
            bool result = true;
            DateTime tmpStart;
            DateTime tmpEnd;
            Font csvFont = new Font("Arial Narrow", ScreenScaleFactor(10), FontStyle.Regular);

            tmpStart = startDatePicker.Value.Date;
            tmpEnd = endDatePicker.Value.Date.AddDays(1);

            if (DateTime.Compare(tmpStart, tmpEnd) <= 0)
            {
                this.m_data_grid.Dock = DockStyle.Fill;
                this.m_data_grid.AutoGenerateColumns = false;
                this.m_data_grid.AutoSize = true;
                this.m_data_grid.ReadOnly = true;
                
                BindingSource my_bindingSource = new BindingSource();
                foreach (AuditEventReportObject row in AuditTrailsModel.GetFilteredAudits(tmpStart.ToString(DATE_FORMAT), tmpEnd.ToString(DATE_FORMAT)))
                {
                    my_bindingSource.Add(row);
                    m_audit_events.Add(row);
                }
                this.m_data_grid.AutoGenerateColumns = false;
                this.m_data_grid.DataSource = my_bindingSource;
                foreach (AuditTrailColumnHeader column in AuditTrailsModel.GetColumnHeaders())
                {
                    DataGridViewTextBoxColumn my_Column = new DataGridViewTextBoxColumn();
                    my_Column.Name = column.Name;
                    my_Column.DataPropertyName = column.DataPropertyName;
                    this.m_data_grid.Columns.Add(my_Column);
                }
                this.m_data_grid.Font = csvFont;
                this.m_data_grid.AutoResizeColumns();
                this.m_data_grid.AutoResizeColumnHeadersHeight();
                this.m_data_grid.AutoResizeRows();
            }
            else
            {
                CSPopup.Helpers.ShowPopup("No valid records to export within the given dates. Please select valid dates.", "OK");
                result = false;
            }

            return result;
        }

        private void EndDatePicker_CloseUp(object sender, EventArgs e)
        {
        }

        private void StartDatePicker_CloseUp(object sender, EventArgs e)
        {
            // In single-day mode the end date follows the start date. This runs whenever the start
            // value changes.
            if (singleDaySelected)
            {
                // Copies the full value, time of day included, whereas SelectSingleDay_Click
                // copies only the date part. The query strings use .Date, but the tick comparison
                // in CheckForErrors and the ticks passed to the exporters see the time.
                endDatePicker.Value = startDatePicker.Value;
            }
        }

        /// <summary>
        /// Builds the query bounds, lets CheckForErrors reject a reversed range or an empty result,
        /// asks for a destination, then runs the CSV or PDF export. Cancelling a dialog returns
        /// without exporting.
        /// </summary>
        void Export_Click(object sender, EventArgs e)
        {
            string tmpStart;
            string tmpEnd;
            string fileFormat;


            tmpStart = startDatePicker.Value.Date.ToString(DATE_FORMAT);
            // The end string is one day past the chosen end date, so for a single day D the filter
            // receives D and D+1.
            tmpEnd = endDatePicker.Value.Date.AddDays(1).ToString(DATE_FORMAT);
            fileFormat = exportFormatComboBox.SelectedItem.ToString();

            // if there are errors then exit otherwise continue
            if (CheckForErrors(tmpStart, tmpEnd, fileFormat))
            {
                // CheckForErrors has already shown its own popup before returning true, so nothing
                // more is reported here.
                return;
            }

            // get user specified path and file
            string userPath = "";
            string userFile = "";
            
            // ToUpper makes the match case-insensitive. Text matching neither branch ends the
            // method after validation without exporting.
            if (fileFormat.ToUpper() == "CSV")
            {
                if (GetUserPathAndFile(ref userPath, ref userFile, ".csv", singleDaySelected))
                {
                    // The exporter takes raw ticks rather than the date strings. Its last argument
                    // is true in multi-day mode, which is also the mode where userFile was built
                    // by GetUserPathAndFile rather than picked in a save dialog.
                    if (ExportModel.ExportCurrentDataToFile(userPath, userFile, startDatePicker.Value.Ticks, endDatePicker.Value.Ticks, !singleDaySelected))
                    {
                        ShowExportCompletionMessage(userPath);
                        // In this file, only a successful CSV export is recorded under
                        // EXPORT_AUDIT_TRAILS. Its arguments are the chosen start and end dates,
                        // without the extra day added for the query.
                        AuditTrailsModel.ReportAction("Navigate", "",EnumAuditEventLabel.EXPORT_AUDIT_TRAILS.ToString(),
                            new object[] { startDatePicker.Value.Date.ToString("dd/MM/yyyy"),  endDatePicker.Value.Date.ToString("dd/MM/yyyy") });
                    }
                    else
                    {
                        // The popup text comes from ExportService.m_exceptionDetails plus any path
                        // hints GetExtraInfoForPathErrors derives from it, and an ERROR_MESSAGE
                        // audit record is written with empty arguments.
                        string extraInfo = CommonMethods.GetExtraInfoForPathErrors(ExportService.m_exceptionDetails);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.PopupMessage, "Export Error\n\n" + ExportService.m_exceptionDetails + extraInfo);
                        AuditTrailsModel.ReportAction("Export Record", "", EnumAuditEventLabel.ERROR_MESSAGE.ToString(), new object[] { "", "" });
                    }
                }
            }
            else if (fileFormat.ToUpper() == "PDF")
            {
                // This branch runs inside try, so an exception from the dialog or from ExportToPDF
                // becomes an error popup and an ERROR_MESSAGE record carrying the exception text.
                try
                {
                    if (GetUserPathAndFile(ref userPath, ref userFile, ".pdf", singleDaySelected))
                    {
                        bool success = false;
                        DateTime endDay;
                        // endDay is the start value in single-day mode and the end value
                        // otherwise; ExportToPDF still receives the end picker's ticks as a
                        // separate argument.
                        if (singleDaySelected) { endDay = startDatePicker.Value; }
                        else { endDay = endDatePicker.Value; }

                        // ExportToPDF reports the outcome through success and returns the path
                        // shown in the completion message. When success stays false, nothing is
                        // shown here.
                        string path = ExportModel.ExportToPDF(ExportService.Enum_Repo.AuditTrailPDF, userPath, userFile, startDatePicker.Value.Ticks, endDay.Ticks, endDatePicker.Value.Ticks, ref success);
                        if (success) { ShowExportCompletionMessage(path); }
                    }
                }
                catch (Exception ex)
                {
                    string extraInfo = CommonMethods.GetExtraInfoForPathErrors(ex.Message);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.PopupMessage, "Export Error\n\n" + ex.Message + "\n" + extraInfo);
                    AuditTrailsModel.ReportAction("Export Record", "", EnumAuditEventLabel.ERROR_MESSAGE.ToString(), new object[] { ex.Message, "" });
                }


            }

            


        }

        /// <summary>
        /// Returns true when the export must stop, after showing a popup; false means at least one
        /// record matched. As a side effect, m_audit_events is emptied and then reloaded. After a
        /// false result it therefore holds the records for the given strings.
        /// </summary>
        private bool CheckForErrors(string startDate, string endDate, string fileFormat)
        {
            this.m_audit_events.Clear();


            // Compares full tick values, so the time of day counts as well as the date.
            if (startDatePicker.Value.Ticks > endDatePicker.Value.Ticks)
            {
                string msg = "Date Selection Error \n\n'Start Date' must be before 'End Date'!";
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.PopupMessage, msg);
                return true;
            }

            // startDate and endDate are the formatted strings from Export_Click, the end already
            // one day past the chosen end date.
            foreach (AuditEventReportObject row in AuditTrailsModel.GetFilteredAudits(startDate, endDate))
            {
                this.m_audit_events.Add(row);
            }
            if (this.m_audit_events.Count() < 1)
            {
                string msg = "Export To " + fileFormat.ToUpper() + "\n\nNo entries exist for dat" + (singleDaySelected ? "e:" + startDate :("es:" + startDate + " TO " + endDate));
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.PopupMessage, msg);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Fills the two ref strings and returns true when the user confirms; on cancel it returns
        /// false and leaves them as the caller passed them. In single-day mode the user picks a
        /// file in a save dialog. In multi-day mode only a folder is chosen, and the file name is
        /// built from the start date. The parameter shadows the field of the same name, and
        /// Export_Click passes the field's value.
        /// </summary>
        private bool GetUserPathAndFile(ref string selectedFilePath, ref string selectedFile, string type, bool singleDaySelected)
        {
            SaveFileDialog fileSaveDialog = new SaveFileDialog();
            FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
            DialogResult result = DialogResult.Cancel;
            // The separator from ExportModel is used in both the date pattern and the file name.
            // With "_", the pattern becomes dd_MMM_yyyy and the name starts AuditTrail_ followed
            // by the formatted start date.
            string separator = ExportModel.GetFileNameSeperator();
            string fileNameDateFormat = "dd" + separator + "MMM" + separator + "yyyy";
            // type arrives with its dot. For ".pdf" the filter becomes "pdf Files
            // (*.pdf)|*.pdf|All Files (*.*)|*.*".
            string typeNoDot = type.Replace(".", "");

            if (singleDaySelected)
            {
                fileSaveDialog.InitialDirectory = daltaRaSpecialFolders.BaseRootFolder;
                // FilterIndex is 1-based, so 1 selects the export type's pair rather than All
                // Files.
                fileSaveDialog.FilterIndex = 1;
                fileSaveDialog.Filter = typeNoDot + " Files (*"+ type + ")|*" + type + "|All Files (*.*)|*.*";
                // MMM gives the current culture's abbreviated month name, so the suggested file
                // name varies with locale.
                fileSaveDialog.FileName = "AuditTrail" + separator + this.startDatePicker.Value.ToString(fileNameDateFormat) + type;

                result = fileSaveDialog.ShowDialog();
            }
            else
            {
                folderBrowserDialog.Description = "Select Path...";
                folderBrowserDialog.ShowNewFolderButton = false;
                folderBrowserDialog.RootFolder = Environment.SpecialFolder.Desktop;
                // Browsing starts from the Desktop root with the application's base folder
                // preselected; the dialog offers no new-folder button.
                folderBrowserDialog.SelectedPath = daltaRaSpecialFolders.BaseRootFolder;

                result = folderBrowserDialog.ShowDialog();
            }

            if (result == DialogResult.OK)
            {
                if (singleDaySelected)
                {
                    // The chosen full name is split into folder and file by ExportModel helpers,
                    // so both modes hand the exporters the same folder-and-name pair.
                    selectedFilePath = ExportModel.GetPathFromURL(fileSaveDialog.FileName);
                    selectedFile = ExportModel.GetFileNameFromURL(fileSaveDialog.FileName);
                }
                else
                {
                    selectedFilePath = folderBrowserDialog.SelectedPath;
                    // Uses the same name pattern as the save dialog's default, keyed to the start
                    // date only.
                    selectedFile = "AuditTrail" + separator + this.startDatePicker.Value.ToString(fileNameDateFormat) + type;
                }
                
                return true;
            }

            return false;
        }

        /// <summary>
        /// Shows the completion popup and then blocks in a polling loop until the user answers. Msg
        /// is shared state: dialogReply is reset first so an earlier answer is not taken for this
        /// one, and dialogMessage is cleared afterwards. For CSV the path passed in is the chosen
        /// folder; for PDF it is the path ExportToPDF returned.
        /// </summary>
        void ShowExportCompletionMessage(string exportPathAndFile)
        {
            // show message on screen telling user export is complete and give them option to display folder on screen
            try
            {
                // The text carries the message and both reply labels that the loop below tests
                // for.
                string msg = "Export Completed Successfully!,Open Containing Folder|OK";
                string path = exportPathAndFile;

                Msg.dialogReply = DialogResult.None;

                wfGraphicRouter.FireCommand(EnumGraphicCommandID.PopupMessage, msg);

                // Checks every 20 ms and ends only when either field reports OK or the open-folder
                // choice; there is no time limit. dialogMessage is tested against the upper-case
                // label and GetStringReply against the label as written.
                while (true)
                {
                    System.Threading.Thread.Sleep(20);

                    if (Msg.dialogMessage == "OK") { break; }

                    if (Msg.GetStringReply() == "OK") { break; }
                    else if (Msg.dialogMessage.Contains("Open Containing Folder".ToUpper()) || Msg.GetStringReply() == "Open Containing Folder")
                    {
                        // Process.Start hands the path to the shell; if it throws, the handler
                        // below shows the error with any path hints.
                        System.Diagnostics.Process.Start(path);
                        break;
                    }
                }

                Msg.dialogMessage = "";
            }
            catch (Exception exception)
            {
                string nl = System.Environment.NewLine;

                string extraInfo = CommonMethods.GetExtraInfoForPathErrors(exception.Message);

                // Extra path hints are appended only when GetExtraInfoForPathErrors returns a
                // non-empty string.
                CSPopup.Helpers.ShowPopup("Export Audit Trail Problem Encountered." + nl + nl + "Error: " + exception.Message + nl +  (extraInfo.Length > 0 ? extraInfo : ""), "OK", true);
            }
        }

        private void CloseButton_MouseUp(object sender, MouseEventArgs e)
        {
            this.closeButton.BackColor = DarkestGray;
            this.closeButton.ForeColor = LightestWhite;
        }

        /// <summary>
        /// Press feedback: green with dark text while the button is held, restored to the export
        /// colours by CloseButton_MouseUp.
        /// </summary>
        private void CloseButton_MouseDown(object sender, MouseEventArgs e)
        {
            this.closeButton.BackColor = Color.Green;
            this.closeButton.ForeColor = Black;
        }

        private void ExportButton_MouseUp(object sender, MouseEventArgs e)
        {
            this.exportButton.BackColor = DarkestGray;
            this.exportButton.ForeColor = LightestWhite;
        }

        /// <summary>
        /// Same press feedback as the Close button; ExportButton_MouseUp restores DarkestGray and
        /// LightestWhite.
        /// </summary>
        private void ExportButton_MouseDown(object sender, MouseEventArgs e)
        {
            this.exportButton.BackColor = Color.Green;
            this.exportButton.ForeColor = Black;
        }

        /// <summary>
        /// Order matters: the first entry becomes the combo's default in DrawMainWindow, and
        /// Export_Click handles only these two texts.
        /// </summary>
        private List<string> GetAllExportFormats()
        {
            return new List<string>() { "CSV", "PDF" };
        }

        /// <summary>
        /// Switches to range mode. The end picker becomes editable and keeps its current value,
        /// which until now followed the start date; later start changes no longer move it.
        /// </summary>
        private void SelectMultipleDays_Click(object sender, EventArgs e)
        {
            singleDaySelected = false;

            selectSingleDay.BackColor = unselectedButtonColour;
            selectSingleDay.ForeColor = unselectedButtonTextColour;
            selectMultipleDays.BackColor = selectedButtonColour;
            selectMultipleDays.ForeColor = selectedButtonTextColour;
            endDatePicker.Enabled = true;
            endDateLabel.ForeColor = Color.White;

        }

        /// <summary>
        /// Returns to single-day mode. The end picker is locked and reset to the start's date part,
        /// so both export branches and CheckForErrors work on one day. Setting endDatePicker.Value
        /// does not run StartDatePicker_CloseUp, which is attached only to the start picker.
        /// </summary>
        private void SelectSingleDay_Click(object sender, EventArgs e)
        {
            singleDaySelected = true;

            selectSingleDay.BackColor = selectedButtonColour;
            selectSingleDay.ForeColor = selectedButtonTextColour;
            selectMultipleDays.BackColor = unselectedButtonColour;
            selectMultipleDays.ForeColor = unselectedButtonTextColour;
            endDatePicker.Enabled = false;
            endDateLabel.ForeColor = Color.Gray;

            endDatePicker.Value = startDatePicker.Value.Date; 
            
        }

        private void CloseButton_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
