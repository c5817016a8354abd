/*
 * Builds a borderless pop-up form that can show a message with reply buttons, a fixed-position
 * message over a parent form, a small corner notice (ShowCommsMsg) or a wait display
 * (ShowWaitMessage). Each mode creates or reuses a skinned panel and sizes the form from measured
 * text. Reply buttons come from a '|'-separated key string and are laid out from the right edge
 * leftwards. A plain button stores the answer in Msg.dialogReply, reports AuditMsg to the audit
 * trail and closes the form, while a button marked with '*' or '[*]' raises SendEvent and leaves
 * the form open. Timer1 and the Deactivate handler close the message, and deactivation does so
 * only while the closeable flag is set.
 */
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Common;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

namespace daltaRa.CSPopup
{
    /// <summary>
    /// Every constructor calls Setup first, so the border is removed before a display method sizes
    /// and positions the window.
    /// </summary>
    public class FrmDialog : Form
    {
        /// <summary>
        /// Leaves the form without a panel; its content comes from a later call to one of the
        /// display methods.
        /// </summary>
        public FrmDialog()
        {
            Setup();
        }

        public FrmDialog(string msg, string buttons)
        {
            Setup();
            // Uses the defaults of DisplayMessage, so there is no parent, no timers and no data
            // table.
            DisplayMessage(msg, buttons);
        }

        public FrmDialog(string msg, string buttons, double offsetYPercentage)
        {
            Setup();
            DisplayMessage_Offset(msg, buttons, offsetYPercentage);
        }

        /// <summary>
        /// Unlike DisplayMessage_Offset, this overload treats an offset of zero or less as 0.5 and
        /// subtracts half the panel height, so the default result centres the panel vertically.
        /// </summary>
        public FrmDialog(string msg, string buttons, Form parent = null, string auxMsg = "", int displayTime = -1, int beepTimer = -1, bool hideWaitDisplay = true, bool manageLockScreen = true, double offsetYPercentage = 0, DataTable dataTable = null, string footerMsg = "")
        {
            Setup();
            DisplayMessage(msg, buttons, parent, auxMsg, displayTime, beepTimer, hideWaitDisplay, manageLockScreen, dataTable, footerMsg);

            // Manual start position keeps the Top and Left computed below from being replaced when
            // the form is shown.
            StartPosition = FormStartPosition.Manual;
            var screenBounds = Screen.PrimaryScreen.Bounds;
            var offset = offsetYPercentage > 0 ? offsetYPercentage : 0.50;
            // Example: Top 0, screen height 1080, offset 0.5 and panel height 300 give 0 + 540 -
            // 150 = 390. The result is added to the Top left by DisplayMessage rather than
            // replacing it.
            Top = (int)Math.Round(Top + screenBounds.Height * offset - (Dialog.Height * 0.5));
            // Centres horizontally on the primary screen; for example, a width of 1920 and a form
            // width of 600 give (1920 - 600) * 0.5 = 660.
            Left = (int)Math.Round((screenBounds.Width - Width) * 0.5);
        }

        private void Setup()
        {
            // With no border, only the skinned panels placed on the form give it its visible
            // frame.
            FormBorderStyle = FormBorderStyle.None;
        }

        /// <summary>
        /// Holds the text written to the audit trail: the message with line breaks turned into '~',
        /// the offered options and, after a click, the chosen button. ReplyBut_Click clears it
        /// after reporting, so the Disposed handler reports only messages that were never answered.
        /// </summary>
        private string AuditMsg;

        /// <summary>
        /// Main message panel. DisplayMessage and DisplayFixedMsg pass it to SafeDispose and
        /// rebuild it when it comes back null. CloseMessage drops the reference, and ShowCommsMsg
        /// builds a new panel only when this is null.
        /// </summary>
        public pnl_SimplePanel Dialog;
        /// <summary>
        /// Panel used only by ShowWaitMessage; it is created on the first call and reused after
        /// that.
        /// </summary>
        private pnl_SimplePanel WaitDialog;

        /// <summary>
        /// Secondary text panel placed under the message. It is created the first time an AuxMsg is
        /// given, and later calls only move it and grow the form around it.
        /// </summary>
        private pnl_SimplePanel AuxDialog;
        /// <summary>
        /// Buttons in right-to-left order: index 0 holds the last key and sits at the right edge,
        /// and each Tag holds the button's index.
        /// </summary>
        public but_SimpleButton[] Replybut;

        /// <summary>
        /// Form that ReplyBut_Click re-enables when it finds it disabled.
        /// </summary>
        private Form MY_Parent;

        /// <summary>
        /// When it ticks, Timer1_Tick closes the message and stops the timer, so it acts as a
        /// one-shot display timeout.
        /// </summary>
        public Timer Timer1;
        public Timer Timer_Beep;

        /// <summary>
        /// Static, so every dialog instance reports through the same audit service.
        /// </summary>
        public static AuditTrailsService auditTrailService = new AuditTrailsService();

        public delegate void SendEventEventHandler(object sender);
        /// <summary>
        /// Raised by SendEvent_Click with the clicked button as sender; the dialog stays open and
        /// Msg.dialogReply is left as it was.
        /// </summary>
        public event SendEventEventHandler SendEvent;

        /// <summary>
        /// Set by ShowWaitMessage; it makes CloseMessage also dispose SysTools.frmNotes.
        /// </summary>
        private bool isWaitDisp;

        /// <summary>
        /// When true, the Deactivate handler closes the message. Timed displays and ShowCommsMsg
        /// set it, while the other display modes clear it.
        /// </summary>
        private bool closeable;

        /// <summary>
        /// Places the form at an offset (Lft, tp) from myParent's top-left corner with the given
        /// size; hgt = -1 makes the height follow the text and the button row. Key pieces may carry
        /// "[*]" (raise SendEvent on mouse up) and "[L]" (list highlight style), and both markers
        /// are removed from the label.
        /// </summary>
        public void DisplayFixedMsg(Form myParent, int Lft, int tp, int wdt, int hgt, string msg, string keys, ContentAlignment txtAlign = ContentAlignment.MiddleLeft, bool DisableParent = false, string AuxMsg = "", Font thisfont = null, bool autoscaleFont = false)
        {
            // Keeps deactivation from closing a fixed message.
            closeable = false;

            // The parent is disabled here and stored in MY_Parent, so ReplyBut_Click re-enables
            // it.
            if (DisableParent)
            {
                MY_Parent = myParent;
                myParent.Enabled = false;
            }

            StartPosition = FormStartPosition.CenterParent;

            Left = myParent.Left + Lft;
            Top = myParent.Top + tp;
            Width = wdt;
            Height = hgt;
            BackColor = Color.Lime;
            // Lime is used as the transparency key, so any part of the form that the panel does
            // not paint is see-through.
            TransparencyKey = BackColor;

            object oldDialog = Dialog;
            // SafeDispose takes an object by reference, so the panel goes through a local and is
            // cast back; if it comes back null, the block below builds a fresh panel.
            Helpers.SafeDispose(ref oldDialog);
            Dialog = (pnl_SimplePanel)oldDialog;

            if (Dialog == null)
            {
                Dialog = new pnl_SimplePanel();

                Dialog.Parent = this;
                Skin_1.Set_DialogMessage_New(Dialog);
                Dialog.Dock = DockStyle.Fill;
            }

            // Keys are read from last to first below, so "Yes|No" puts "No" in Replybut[0] at the
            // right and "Yes" to its left.
            var Ky = Strings.Split(keys, "|");

            if (thisfont != null)
            {
                Dialog.Font = thisfont;
            }

            Dialog.TextAlign = txtAlign;
            Dialog.Text = msg;


            if (autoscaleFont)
            {
                // Keeps the font's name and style but uses the size returned by
                // SysTools.FontSize_ToFit_Auto for the current dialog text.
                Dialog.Font = new Font(Dialog.Font.Name, (float)SysTools.FontSize_ToFit_Auto(Dialog, Dialog.Text, 4, SysTools.sn(14)), Dialog.Font.Style);
            }


            // The array is rebuilt from nothing on each call, and Array.Resize grows it by one
            // slot for each key.
            Replybut = null;
            var k = -1;

            for (int i = Information.UBound(Ky, 1); i >= 0; i--)
            {
                k++;
                Array.Resize(ref Replybut, k + 1);
                Replybut[k] = new but_SimpleButton();
                var ov = false;

                Replybut[k].Parent = Dialog;

                Replybut[k].Tag = k;
                Replybut[k].Height = SysTools.sn(30);

                Skin_1.Set_DialogButton_New(Replybut[k]);

                // Markers are checked and stripped one after the other, so "Save[*][L]" and
                // "Save[L][*]" end up with the same label and behaviour.
                if (Ky[i].Contains("[*]"))
                {
                    Replybut[k].ButMouseUp += SendEvent_Click;
                    Ky[i] = Strings.Replace(Ky[i], "[*]", "");
                }
                else
                {
                    Replybut[k].ButCLick += ReplyBut_Click;
                }

                if (Ky[i].Contains("[L]"))
                {
                    Replybut[k].HLStyle = but_SimpleButton.eHLStyle.List;
                    Ky[i] = Strings.Replace(Ky[i], "[L]", "");
                }

                Replybut[k].Text = Ky[i];

                if (hgt == -1)
                {
                    // In auto-height mode the button row goes under the measured message text, and
                    // the form height is then fitted to it after the loop.
                    Replybut[k].Top = Replybut[k].TextMargin.Top + SysTools.GetTextHeight(Dialog.Text, Dialog, Dialog.Font) + SysTools.sn(20);
                }
                else
                {
                    // Puts the button 15 scaled units above the bottom. If that is above the
                    // vertical centre, the button is centred instead: with Height 40, button
                    // height 30 and a scale of 1, Top -5 becomes 5 and ov is set.
                    Replybut[k].Top = Height - Replybut[k].Height - SysTools.sn(15);

                    if (Replybut[k].Top < (Height - Replybut[k].Height) / 2d)
                    {
                        Replybut[k].Top = (int)Math.Round((Height - Replybut[k].Height) / 2d);
                        ov = true;
                    }
                }

                // Button width is the text width plus 20, but at least 100 scaled units.
                var newWidth = SysTools.GetTextWidth(Replybut[k].Text, Replybut[k], Replybut[k].Font) + SysTools.sn(20);

                if (newWidth < SysTools.sn(100))
                {
                    Replybut[k].Width = SysTools.sn(100);
                }
                else
                {
                    Replybut[k].Width = newWidth;
                }


                if (k == 0)
                {
                    // The first button is placed 20 units from the right edge. When it was centred
                    // in a very short form, its right margin is set equal to its top margin
                    // instead.
                    Replybut[k].Left = Width - Replybut[k].Width - SysTools.sn(20);

                    if (ov && Replybut[k].Top < SysTools.sn(20))
                    {
                        Replybut[k].Left = Width - Replybut[k].Width - Replybut[k].Top;
                    }
                }
                else
                {
                    // Each further button goes to the left of the previous one with a 10-unit gap.
                    Replybut[k].Left = Replybut[k - 1].Left - Replybut[k].Width - SysTools.sn(10);
                }

                // A blank or whitespace-only key still takes its place in the row, but the button
                // is hidden.
                if (!string.IsNullOrEmpty(Strings.Trim(Ky[i])))
                {
                    Replybut[k].Visible = true;
                }
                else
                {
                    Replybut[k].Visible = false;
                }
            }

            if (hgt == -1)
            {
                // All buttons share one Top here, so the form ends 10 units below the row measured
                // on Replybut[0].
                Height = Replybut[0].Top + Replybut[0].Height + SysTools.sn(10);
            }

            // The aux text gets a small gold label at the left edge and a panel starting at the
            // old panel height (aL); the form and the panel then grow by the aux height plus the
            // border width plus 10.
            if (!string.IsNullOrEmpty(AuxMsg))
            {
                var aL = Dialog.Height;

                var lbl = new Label();
                lbl.Parent = Dialog;
                lbl.Font = eFont.Font("Webdings", SysTools.sn(14), FontStyle.Regular);
                lbl.Text = "i";
                lbl.ForeColor = Color.Gold;
                lbl.Width = SysTools.sn(20);
                lbl.Height = SysTools.GetTextHeight(lbl.Text, lbl, lbl.Font);
                lbl.Left = Skin_1.Skin.Panels.PanelBorderWidth + SysTools.sn(3);
                lbl.Top = Dialog.Bottom;

                if (AuxDialog == null)
                {
                    AuxDialog = new pnl_SimplePanel();

                    AuxDialog.Parent = Dialog;
                    Skin_1.Set_SimplePanel_New(AuxDialog);
                    AuxDialog.TextAlign = ContentAlignment.MiddleLeft;
                    AuxDialog.Font = eFont.Font("Calibri", SysTools.sn(12));
                    AuxDialog.ForeColor = Skin_1.Skin.LightGray;

                    AuxDialog.Left = lbl.Left + lbl.Width + SysTools.sn(5);
                    // Narrower than the dialog by twice the sum of the skin's border width and
                    // corner radius.
                    AuxDialog.Width = Dialog.Width - 2 * (Skin_1.Skin.Panels.PanelBorderWidth + Skin_1.Skin.Panels.PanelCornerRadius);

                    AuxDialog.Height = SysTools.GetTextHeight(AuxMsg, AuxDialog, eFont.Font("Calibri", SysTools.sn(12)));
                    AuxDialog.BackColor = Color.Transparent;

                    AuxDialog.Text = AuxMsg;
                }
                Height = Height + AuxDialog.Height + Skin_1.Skin.Panels.PanelBorderWidth + SysTools.sn(10);

                Dialog.Height = Height;
                AuxDialog.Top = aL;
            }

            // Example: "Delete?\r\n\r\nCannot undo" with keys "Yes|No" gives "Delete?~Cannot
            // undo~[Options: Yes, No]". Three line breaks in a row collapse only to two, leaving
            // "~~".
            AuditMsg = Strings.Replace(msg, "\r\n\r\n", "\r\n");
            AuditMsg = Strings.Replace(AuditMsg, "\r\n", "~");
            AuditMsg += string.Format("~[Options: {0}]", Strings.Replace(keys, "|", ", "));
        }

        /// <summary>
        /// Unlike the offset constructor, a zero offset is not defaulted and half the height is not
        /// subtracted. The form is moved down by offsetYPercentage of the primary screen height
        /// from where DisplayMessage left it (0.2 on 1080 gives +216) and centred horizontally.
        /// </summary>
        public void DisplayMessage_Offset(string Msg, string Keys, double offsetYPercentage = 0)
        {
            DisplayMessage(Msg, Keys);

            StartPosition = FormStartPosition.Manual;
            var screenBounds = Screen.PrimaryScreen.Bounds;

            Top = (int)Math.Round(Top + screenBounds.Height * offsetYPercentage);
            Left = (int)Math.Round((screenBounds.Width - Width) * 0.5);
        }

        /// <summary>
        /// Same as DisplayMessage, but takes the keys before the message.
        /// </summary>
        public void DisplayMessage_Run(string Keys, string Msg)
        {
            DisplayMessage(Msg, Keys);
        }

        public void ManageLockScreen()
        {
            // If the current session user is locked, the LockScreen command is sent through the
            // graphic router before the dialog is built.
            if (ActiveSession.User.IsLocked)
            {
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.LockScreen, "");
            }
        }

        /// <summary>
        /// Main message builder. It sizes the form from the message, adds an optional read-only
        /// grid for dataTable_ with an optional footer, adds one button per non-empty key, adds
        /// optional aux text and starts the optional close and beep timers.
        /// </summary>
        public void DisplayMessage(string Msg, string Keys, Form myparent = null, string AuxMsg = "", int DispTime = -1, int beepTimer = -1, bool hideWaitDisp = true, bool manage_LockScreen = true, DataTable dataTable_ = null, string footerMsg = "")
        {

            // Tables with fewer rows than this are sized to fit their rows; larger ones are capped
            // at nine rows of height and scroll.
            var displayThreshold = 10;

            if (manage_LockScreen)
            {
                ManageLockScreen();
            }

            if (hideWaitDisp)
            {
                // Runs before the message is built; a caller that wants the wait display kept
                // passes hideWaitDisp as false.
                SysTools.WaitDisplay(null, false);
            }


            // Overwritten even with null, so ReplyBut_Click re-enables only a parent passed to the
            // latest call. This method does not disable the parent itself.
            MY_Parent = myparent;

            closeable = false;

            StartPosition = FormStartPosition.CenterParent;

            object oldDialog = Dialog;
            Helpers.SafeDispose(ref oldDialog);
            Dialog = (pnl_SimplePanel)oldDialog;

            if (Dialog == null)
            {
                Dialog = new pnl_SimplePanel();
                // The light gray back colour doubles as the transparency key, so form pixels not
                // painted by the panel are see-through.
                BackColor = Color.FromArgb(230, 231, 232);
                TransparencyKey = BackColor;
                Dialog.Parent = this;
                Skin_1.Set_DialogMessage_New(Dialog);
                Dialog.TextAlign = ContentAlignment.TopCenter;
                Dialog.TextMargin = new Padding(15, 15, 15, 15);
                Dialog.Font = eFont.Font("Calibri", SysTools.sn(14));
                Dialog.ForeColor = Color.White;
                Dialog.Dock = DockStyle.None;
                Dialog.Top = 0;
                Dialog.Left = 0;
            }

            // Counts every piece including empty ones, and stays 0 when Keys is null or empty; it
            // sets the minimum width below.
            var ky = 0;

            if (!string.IsNullOrEmpty(Keys))
            {
                var temp = Keys.Split('|');
                ky = temp.Length;
            }

            SizeF dialogSize;
            // Picks the longer of the footer and the message by character count, not by measured
            // width.
            using (var g = Dialog.CreateGraphics()) dialogSize = g.MeasureString(footerMsg.Length > Msg.Length ? footerMsg : Msg, Dialog.Font);

            // The width is the larger of the text width plus 40 and 120 per key, at least 500, and
            // pulled back to the page width minus 40 when it exceeds the page width. Example at a
            // scale of 1: text 300 wide with 3 keys gives max(340, 360) = 360, which is raised to
            // 500.
            if (dialogSize.Width + SysTools.sn(40) > ky * SysTools.sn(120))
            {
                Width = (int)Math.Round(dialogSize.Width + SysTools.sn(40d));
            }
            else
            {
                Width = ky * SysTools.sn(120);
            }

            if (Width < SysTools.sn(500))
            {
                Width = SysTools.sn(500);
            }

            if (Width > AppGlobals.DISPLAY.frmPageWidth)
            {
                Width = AppGlobals.DISPLAY.frmPageWidth - SysTools.sn(40);
            }

            Dialog.Width = Width;

            var txtHeight = SysTools.GetTextHeight(Msg, Dialog, Dialog.Font);
            // The 80 extra units leave room for the button row that is placed at the bottom later.
            Height = txtHeight + SysTools.sn(80);
            Dialog.Height = Height;
            Dialog.Text = Msg;

            #region ShowDataTable
            if (dataTable_ != null)
            {
                // Starting size and position scaled from the form; the width acts as the upper
                // limit, and both are replaced once the bound columns and rows are known.
                int dataTableWidth = (int)(Width * 0.925f), dataTableHeight = (int)(Height * 0.7f), topSpaceForMsg = (int)(Height * 0.14f), dataTableLeftPos = (int)(Width * 0.038f);

                var dataTable = new DataGridView();

                dataTable.Parent = Dialog;
                dataTable.AutoGenerateColumns = true;
                dataTable.DataSource = dataTable_;
                dataTable.Location = new Point(dataTableLeftPos, topSpaceForMsg);
                dataTable.Size = new Size(dataTableWidth, dataTableHeight);
                dataTable.Font = eFont.Font("Calibri", SysTools.sn(12));
                dataTable.ForeColor = Skin_1.Skin.Black;
                dataTable.BackgroundColor = Color.White;
                dataTable.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
                dataTable.EnableHeadersVisualStyles = false;
                dataTable.ColumnHeadersDefaultCellStyle.BackColor = Color.Orange;
                dataTable.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                dataTable.ColumnHeadersHeight = SysTools.sn(25);
                dataTable.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells;
                dataTable.RowHeadersVisible = false;
                dataTable.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells;
                dataTable.AllowUserToAddRows = false;
                dataTable.ScrollBars = ScrollBars.Both;
                dataTable.ReadOnly = true;

                // A table narrower than the limit is shrunk to its columns plus 3. From ten rows
                // upward, room for the vertical scroll bar is added: 16 units on pages under 1920
                // wide, otherwise 12.
                var dataTableColsVisibleWidth = dataTable.Columns.GetColumnsWidth(DataGridViewElementStates.Visible);
                if (dataTableColsVisibleWidth < dataTableWidth)
                {
                    dataTableWidth = dataTableColsVisibleWidth + SysTools.sn(3);
                    if (dataTable.RowCount >= displayThreshold)
                    {
                        dataTableWidth += AppGlobals.DISPLAY.frmPageWidth < 1920 ? SysTools.sn(16) : SysTools.sn(12);
                    }
                }

                var textHeight = SysTools.sn(36);
                var dataTableRowHeight = 25;
                var lineSpace = SysTools.sn(dataTable.RowCount / 3);

                if (dataTable.RowCount < displayThreshold)
                {
                    // Example at a scale of 1: 4 rows give 4*25 + 36 - 4/3, that is 100 + 36 - 1 =
                    // 135. Twelve rows hit the cap: 9*25 + 36 - 12/3 = 257.
                    dataTableHeight = SysTools.sn(dataTable.RowCount * dataTableRowHeight) + textHeight - lineSpace;
                }
                else
                {
                    dataTableHeight = SysTools.sn((displayThreshold - 1) * dataTableRowHeight) + textHeight - lineSpace;
                }

                dataTable.Size = new Size(dataTableWidth, dataTableHeight);

                // The form and the panel grow by the table height, and the table is then centred
                // horizontally under the message text.
                Height = (Convert.ToInt32(Dialog.Height + dataTable.Size.Height));
                Dialog.Height = Height;

                dataTable.Location = new Point(Convert.ToInt32((float)(Dialog.Width * 0.5f) - (float)(dataTable.Size.Width * 0.5f)), Convert.ToInt32(txtHeight) + SysTools.sn(15));
                // Selection colours match the normal cell colours, so clicking a cell shows no
                // highlight in this read-only grid.
                dataTable.DefaultCellStyle.SelectionBackColor = dataTable.DefaultCellStyle.BackColor;
                dataTable.DefaultCellStyle.SelectionForeColor = dataTable.DefaultCellStyle.ForeColor;
                dataTable.Visible = true;

                // The table covers the panel's text area, so the footer is appended to the panel
                // text after enough blank lines to push it below the grid. The count is RowCount +
                // 2 for 0–4 rows and for exactly 10, RowCount + 3 for 5–9 rows (6 rows give 9
                // lines), and RowCount above 10.
                if (footerMsg.Length > 0)
                {
                    var footerHeight = SysTools.GetTextHeight(footerMsg, Dialog, Dialog.Font);

                    Height += footerHeight;
                    Dialog.Height = Height;

                    var numberOfLines = dataTable.RowCount + 2;
                    if (dataTable.RowCount > 4 && dataTable.RowCount < displayThreshold)
                    {
                        numberOfLines = dataTable.RowCount + 3;
                    }
                    else if (dataTable.RowCount > displayThreshold)
                    {
                        numberOfLines = dataTable.RowCount;
                    }

                    for (int i = 0; i != numberOfLines; i++)
                    {
                        Dialog.Text += Environment.NewLine;
                    }

                    Dialog.Text += footerMsg;
                }
            }
            #endregion

            #region SetDialogButtons
            // Here empty pieces get no button and no slot, so "|OK" yields a single OK button at
            // the right edge.
            if (ky > 0)
            {
                var Ky = Keys.Split('|');

                Replybut = null;

                int k = -1;

                for (int i = Information.UBound(Ky, 1); i >= 0; i--)
                {
                    if (!string.IsNullOrEmpty(Ky[i]))
                    {
                        k++;
                        Array.Resize(ref Replybut, k + 1);
                        Replybut[k] = new but_SimpleButton();


                        Replybut[k].Parent = Dialog;
                        Replybut[k].Tag = k;
                        Replybut[k].Height = SysTools.sn(30);

                        Skin_1.Set_DialogButton_New(Replybut[k]);

                        // The width is measured before any '*' is stripped, so the marker counts
                        // toward it.
                        Replybut[k].Width = SysTools.sn(100);
                        if (SysTools.GetTextWidth(Ky[i], Replybut[k], Replybut[k].Font) > Replybut[k].Width)
                        {
                            Replybut[k].Width = SysTools.GetTextWidth(Ky[i], Replybut[k], Replybut[k].Font) + SysTools.sn(20);
                        }
                        Replybut[k].CanLock = false;
                        if (k == 0)
                        {
                            Replybut[k].Left = Width - Replybut[k].Width - SysTools.sn(20);
                        }
                        else
                        {
                            Replybut[k].Left = Replybut[k - 1].Left - Replybut[k].Width - SysTools.sn(10);
                        }

                        // Height already includes the table and footer growth, so the row sits at
                        // the bottom of that area; aux text added later goes below the buttons.
                        Replybut[k].Top = Height - Replybut[k].Height - SysTools.sn(15);

                        // A leading '*' makes the button raise SendEvent on click instead of
                        // closing. The Replace call starts at character 1 with count -1, so every
                        // '*' in the label is removed.
                        if (Ky[i].StartsWith("*"))
                        {
                            Replybut[k].ButCLick += SendEvent_Click;
                            Ky[i] = Strings.Replace(Ky[i], "*", "", 1, -1, CompareMethod.Binary);
                        }
                        else
                        {
                            Replybut[k].ButCLick += ReplyBut_Click;
                        }

                        // Whitespace-only labels produce a hidden button that still takes its
                        // place in the row.
                        if (!string.IsNullOrEmpty(Strings.Trim(Ky[i])))
                        {
                            Replybut[k].Visible = true;
                        }
                        else
                        {
                            Replybut[k].Visible = false;
                        }
                        Replybut[k].Text = Ky[i];
                    }
                }
                ky = Information.UBound(Ky, 1) + 1;
            }
            #endregion

            // Uses the same audit format as DisplayFixedMsg: blank lines collapsed, line breaks
            // turned into '~', options appended.
            AuditMsg = Strings.Replace(Msg, "\r\n\r\n", "\r\n");
            AuditMsg = Strings.Replace(AuditMsg, "\r\n", "~");
            AuditMsg += string.Format("~[Options: {0}]", Strings.Replace(Keys, "|", ", "));

            // Same aux layout as DisplayFixedMsg, after which the form is centred in the skin's
            // background frame and kept on top. For example, frame left 0, frame width 1920 and
            // form width 600 give Left 660.
            if (!string.IsNullOrEmpty(AuxMsg))
            {
                var aL = Dialog.Height;

                var lbl = new Label();
                lbl.Parent = Dialog;
                lbl.Font = eFont.Font("Webdings", SysTools.sn(14), FontStyle.Regular);
                lbl.Text = "i";
                lbl.ForeColor = Color.Gold;
                lbl.Width = SysTools.sn(20);
                lbl.Height = SysTools.GetTextHeight(lbl.Text, lbl, lbl.Font);
                lbl.Left = Skin_1.Skin.Panels.PanelBorderWidth + SysTools.sn(3);
                lbl.Top = Dialog.Bottom;

                if (AuxDialog == null)
                {
                    AuxDialog = new pnl_SimplePanel();

                    AuxDialog.Parent = Dialog;
                    Skin_1.Set_SimplePanel_New(AuxDialog);
                    AuxDialog.TextAlign = ContentAlignment.MiddleLeft;
                    AuxDialog.Font = eFont.Font("Calibri", SysTools.sn(12));
                    AuxDialog.ForeColor = Skin_1.Skin.LightGray;

                    AuxDialog.Left = lbl.Left + lbl.Width + SysTools.sn(5);
                    AuxDialog.Width = Dialog.Width - 2 * (Skin_1.Skin.Panels.PanelBorderWidth + Skin_1.Skin.Panels.PanelCornerRadius);

                    AuxDialog.Height = SysTools.GetTextHeight(AuxMsg, AuxDialog, eFont.Font("Calibri", SysTools.sn(12)));
                    AuxDialog.BackColor = Color.Transparent;

                    AuxDialog.Text = AuxMsg;
                }
                Height = Height + AuxDialog.Height + Skin_1.Skin.Panels.PanelBorderWidth + SysTools.sn(10);

                Dialog.Height = Height;
                AuxDialog.Top = aL;

                Left = (int)Math.Round(Skin_1.Skin.Background.FramePos_left + Skin_1.Skin.Background.FrameSize_Width / 2d - Width / 2d);
                Top = (int)Math.Round(Skin_1.Skin.Background.FramePos_top + Skin_1.Skin.Background.FrameSize_Height / 2d - Height / 2d);

                TopMost = true;
            }

            // A positive DispTime closes the message after that many milliseconds, and closeable
            // also lets deactivation close it earlier.
            if (DispTime > 0)
            {
                Timer1.Enabled = true;
                Timer1.Interval = DispTime;
                closeable = true;
                Timer1.Start();
            }

            if (beepTimer > 0)
            {
                // The value 1071 is not used as an interval: the beep timer runs every 1000 ms,
                // and the method returns early. Any other positive value is used directly as the
                // interval.
                if (beepTimer == 1071)
                {
                    Timer_Beep.Enabled = true;
                    Timer_Beep.Interval = 1000;
                    Timer_Beep.Start();
                    return;
                }
                else
                {
                    Timer_Beep.Enabled = true;
                    Timer_Beep.Interval = beepTimer;
                    Timer_Beep.Start();
                }
            }
        }

        /// <summary>
        /// Hides the form and drops the panel reference without disposing it, so a later
        /// ShowCommsMsg builds a new panel. After a wait display, SysTools.frmNotes also goes
        /// through SafeDispose. Any exception only plays the exception sound and is not rethrown.
        /// </summary>
        public void CloseMessage()
        {
            try
            {
                Hide();
                Dialog = null;
                if (isWaitDisp)
                {
                    object notes = SysTools.frmNotes;
                    Helpers.SafeDispose(ref notes);
                    SysTools.frmNotes = (FrmDialog)notes;
                }
            }
#pragma warning disable CS0168 // Variable is declared but never used
            catch (Exception e)
#pragma warning restore CS0168 // Variable is declared but never used
            {
                Sound.Exception();
            }
        }

        /// <summary>
        /// Shows a small orange notice at the top right of the page. An existing panel is reused,
        /// and only its text, size and position are refreshed. With no panel and an empty message,
        /// the form closes at once.
        /// </summary>
        public void ShowCommsMsg(string msg, int displayTime = 5000)
        {
            if (Dialog == null)
            {
                if (string.IsNullOrEmpty(msg))
                {
                    Timer1.Enabled = false;
                    Close();
                    return;
                }

                Dialog = new pnl_SimplePanel();

                BackColor = Color.FromArgb(230, 231, 232);
                TransparencyKey = BackColor;
                StartPosition = FormStartPosition.Manual;
                closeable = true;

                Dialog.Parent = this;
                Skin_1.Set_SimplePanel_New(Dialog);

                Dialog.Corners = new CornersProperty(SysTools.sn(6));
                Dialog.BorderWidth = 1;
                Dialog.BorderShow = true;
                Dialog.BorderFillBlend = Skin_1.Skin.Panels.PanelBorderBlendLight;
                Dialog.ColorFillSolid = Color.Orange;
                Dialog.TextAlign = ContentAlignment.TopCenter;
                Dialog.TextMargin = new Padding(SysTools.sn(4), SysTools.sn(4), SysTools.sn(4), SysTools.sn(4));
                Dialog.Font = eFont.Font("Calibri", SysTools.sn(10));
                Dialog.ForeColor = Color.Black;
                Dialog.Dock = DockStyle.Fill;
                Dialog.Text = msg;
            }

            SizeF dialogSize;
            using (var g = Dialog.CreateGraphics()) dialogSize = g.MeasureString(msg, Dialog.Font);

            // Width is the text width plus 40, at least 100, and pulled back to the page width
            // minus 40 when it exceeds the page width; height is the text height plus 10.
            Width = (int)Math.Round(dialogSize.Width + SysTools.sn(40d));

            if (Width < SysTools.sn(100))
            {
                Width = SysTools.sn(100);
            }

            if (Width > AppGlobals.DISPLAY.frmPageWidth)
            {
                Width = AppGlobals.DISPLAY.frmPageWidth - SysTools.sn(40);
            }

            Height = (int)Math.Round(dialogSize.Height) + SysTools.sn(10);

            Refresh();

            // Right-aligned 5 units from the page edge. Top is 67 scaled units on the main menu
            // and 42 elsewhere, which keeps the notice below the top bar.
            Left = (AppGlobals.DISPLAY.frmPageWidth) - Width - SysTools.sn(5);

            if (AppGlobals.MyActiveForm == "MainMenu")
            {
                Top = SysTools.sn(5) + SysTools.sn(60) + SysTools.sn(2);
            }
            else
            {
                Top = SysTools.sn(5) + SysTools.sn(35) + SysTools.sn(2);
            }

            TopMost = true;
            Dialog.Text = msg;

            // For the WinForms timer, setting Enabled starts it, so a positive displayTime closes
            // the notice on the next tick. Zero or less disables the timer, and the notice then
            // closes on deactivation.
            if (displayTime > 0)
            {
                Timer1.Enabled = true;
                Timer1.Interval = displayTime;
            }
            else
            {
                Timer1.Enabled = false;
            }

            Refresh();
        }

        /// <summary>
        /// Hides, closes and disposes the form; its signature matches the button click events.
        /// </summary>
        private void CloseForm(but_SimpleButton sender, EventArgs e)
        {
            Hide();
            Close();
            Dispose();
        }

        /// <summary>
        /// Does not close the form, set Msg.dialogReply or write an audit entry; the subscriber
        /// decides what happens next.
        /// </summary>
        private void SendEvent_Click(but_SimpleButton sender, EventArgs e)
        {
            if (SendEvent != null)
            {
                SendEvent(sender);
            }
        }

        /// <summary>
        /// Maps the button text, normalised by SysTools.Unify, to a DialogResult in
        /// Msg.dialogReply. Help-type words and any other text give None and store the normalised
        /// text in Msg.dialogMessage, so a caller can tell which custom button was pressed.
        /// </summary>
        private void ReplyBut_Click(but_SimpleButton sender, EventArgs e)
        {
            switch (SysTools.Unify(sender.Text) ?? "")
            {
                case "YES":
                    {
                        Msg.dialogReply = DialogResult.Yes;
                        break;
                    }

                case "NO":
                    {
                        Msg.dialogReply = DialogResult.No;
                        break;
                    }

                case "OK":
                    {
                        Msg.dialogReply = DialogResult.OK;
                        break;
                    }

                case "ABORT":
                    {
                        Msg.dialogReply = DialogResult.Abort;
                        break;
                    }

                case "CANCEL":
                    {
                        Msg.dialogReply = DialogResult.Cancel;
                        break;
                    }

                case "IGNORE":
                    {
                        Msg.dialogReply = DialogResult.Ignore;
                        break;
                    }

                case "NONE":
                    {
                        Msg.dialogReply = DialogResult.None;
                        break;
                    }

                case "RETRY":
                    {
                        Msg.dialogReply = DialogResult.Retry;
                        break;
                    }

                case "MORE":
                case "HELP":
                case "INFO":
                case "MORE INFO":
                case "MORE DebugInformationMessage":
                    {
                        Msg.dialogReply = DialogResult.None;
                        Msg.dialogMessage = SysTools.Unify(sender.Text);
                        break;
                    }

                default:
                    {
                        Msg.dialogReply = DialogResult.None;
                        Msg.dialogMessage = SysTools.Unify(sender.Text);
                        break;
                    }
            }

            // Example: "...~[Options: Yes, No] Yes selected" is reported under the DialogBox
            // label. Clearing AuditMsg afterwards keeps the Disposed handler from reporting it
            // again.
            AuditMsg += string.Format(" {0} selected", sender.Text);
            auditTrailService.ReportAction("Answer Message", "", EnumAuditEventLabel.DialogBox.ToString(), AuditMsg);

            AuditMsg = string.Empty;

            Hide();

            // Undoes the disabling done by DisplayFixedMsg or by the caller before the dialog
            // closes.
            if (MY_Parent != null && !MY_Parent.Enabled)
            {
                MY_Parent.Enabled = true;
            }

            Close();
            Dispose();
        }

        /// <summary>
        /// Shows a centred wait panel with the main text and optional aux text. A value of -1 for
        /// position or size means it is computed from the text and the skin's background frame, and
        /// a positive dispTime closes it with Timer1.
        /// </summary>
        public void ShowWaitMessage(Form myParent, string txt, string AuxTxt = "", ContentAlignment txtAlign = ContentAlignment.MiddleLeft, int Lft = -1, int tp = -1, int wdt = -1, int hgt = -1, Font myFont = null, int dispTime = -1)
        {
            isWaitDisp = true;

            try
            {
                closeable = false;
                Opacity = 100;
                if (WaitDialog == null)
                {
                    WaitDialog = new pnl_SimplePanel();
                }
                BackColor = Color.Lime;
                TransparencyKey = Color.Lime;
                StartPosition = FormStartPosition.Manual;

                WaitDialog.Parent = this;
                Skin_1.Set_WaitDisplay_New(WaitDialog);
                if (myFont != null)
                {
                    WaitDialog.Font = myFont;
                    WaitDialog.AuxFont = myFont;
                    WaitDialog.TextMargin = new Padding(SysTools.sn(0), SysTools.sn(0), SysTools.sn(0), SysTools.sn(0));
                }

                // Whichever of txt and AuxTxt has more characters is measured in its own font to
                // derive the auto width.
                var g = WaitDialog.CreateGraphics();
                SizeF res;

                if (txt.Length > AuxTxt.Length)
                {
                    res = g.MeasureString(txt, WaitDialog.Font);
                }
                else
                {
                    res = g.MeasureString(AuxTxt, WaitDialog.AuxFont);
                }

                if (wdt == -1)
                {
                    wdt = (int)Math.Round(res.Width + SysTools.sn(40d));
                }

                // The 500-unit minimum also applies to an explicit wdt, and the width is capped at
                // the background frame width minus 40.
                if (wdt < SysTools.sn(500))
                {
                    wdt = SysTools.sn(500);
                }

                if (wdt > Skin_1.Skin.Background.FrameSize_Width)
                {
                    wdt = Skin_1.Skin.Background.FrameSize_Width - SysTools.sn(40);
                }

                Width = wdt;

                WaitDialog.Left = 0;
                WaitDialog.Top = 0;
                WaitDialog.Width = Width;

                // Without a caller font, the main text gets a bold Calibri sized by
                // SysTools.FontSize_ToFit to fit the panel.
                if (myFont == null)
                {
                    var szFnt = 6;

                    szFnt = SysTools.FontSize_ToFit(WaitDialog, WaitDialog.TextMargin, txt, 4, SysTools.sn(16));
                    WaitDialog.Font = eFont.Font("Calibri", szFnt, FontStyle.Bold);
                }

                WaitDialog.AuxSpacePercent = 0;
                WaitDialog.Text = txt;

                if (!string.IsNullOrEmpty(AuxTxt))
                {
                    if (myFont == null)
                    {
                        var szFnt = 6;
                        szFnt = SysTools.FontSize_ToFit(WaitDialog, WaitDialog.TextMargin, AuxTxt, 4, SysTools.sn(16));
                        // AuxSpacePercent becomes 50 only when a fitted aux font is used; with a
                        // caller font it stays 0.
                        WaitDialog.AuxSpacePercent = 50;
                        WaitDialog.AuxFont = eFont.Font("Calibri", szFnt, FontStyle.Bold);
                    }
                    else
                    {
                        WaitDialog.AuxFont = myFont;
                    }

                    WaitDialog.AuxText = AuxTxt;
                }

                var mode = false;
                // Auto height is the two text heights plus 40, with a 100-unit minimum only in
                // this mode. Any height, explicit or not, is capped at the background frame height
                // minus 40.
                if (hgt == -1)
                {
                    hgt = (int)Math.Round(g.MeasureString(txt, WaitDialog.Font).Height + g.MeasureString(AuxTxt, WaitDialog.AuxFont).Height + SysTools.sn(40));
                    mode = true;
                }
                g.Dispose();

                if (mode && hgt < SysTools.sn(100))
                {
                    hgt = SysTools.sn(100);
                }

                if (hgt > Skin_1.Skin.Background.FrameSize_Height)
                {
                    hgt = Skin_1.Skin.Background.FrameSize_Height - SysTools.sn(40);
                }

                Height = hgt;

                if (hgt < 30)
                {
                    // Short panels get a corner radius of about half their height: hgt 25 gives
                    // Math.Round(12.0) = 12. Taller ones use 30 scaled units.
                    WaitDialog.Corners.All = (int)Math.Round(hgt / 2d - 0.5);
                }
                else
                {
                    WaitDialog.Corners = new CornersProperty(SysTools.sn(30));
                }

                // If either coordinate is -1, both are recomputed to centre the form in the
                // background frame.
                if (Lft == -1 | tp == -1)
                {
                    Lft = (int)Math.Round(Skin_1.Skin.Background.FramePos_left + Skin_1.Skin.Background.FrameSize_Width / 2d - Width / 2d);
                    tp = (int)Math.Round(Skin_1.Skin.Background.FramePos_top + Skin_1.Skin.Background.FrameSize_Height / 2d - Height / 2d);
                }

                Left = Lft;
                Top = tp;
                WaitDialog.Height = Height;

                if (dispTime > 0)
                {
                    Timer1.Enabled = true;
                    Timer1.Interval = dispTime;
                    closeable = true;
                    Timer1.Start();
                }
            }
#pragma warning disable CS0168 // Variable is declared but never used
            catch (Exception ex)
#pragma warning restore CS0168 // Variable is declared but never used
            {
                // Any exception during setup only plays the exception sound and is not rethrown.
                Sound.Exception();
            }
        }

        private void FrmDialog_Activated(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Only timed displays and corner notices close when the form loses activation.
        /// CloseMessage hides the form rather than closing it, and the timer is then switched off.
        /// </summary>
        private void FrmDialog_Deactivate(object sender, EventArgs e)
        {
            if (closeable)
            {
                CloseMessage();
                Timer1.Enabled = false;
            }
        }

        /// <summary>
        /// Reports messages that were never answered, such as timed-out ones, under the UIDialog
        /// label, because ReplyBut_Click leaves AuditMsg empty after its own report.
        /// </summary>
        private void FrmDialog_Disposed(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(AuditMsg))
            {
                auditTrailService.ReportAction("Answer Message", "", EnumAuditEventLabel.UIDialog.ToString(), AuditMsg);
            }
            AuditMsg = string.Empty;
            Dispose();
        }

        /// <summary>
        /// Stopping after CloseMessage makes the timeout fire once per display call.
        /// </summary>
        private void Timer1_Tick(object sender, EventArgs e)
        {
            CloseMessage();
            Timer1.Stop();
            Timer1.Enabled = false;
        }

        private void FrmDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
        }
    }
}
