/*
 * Borderless popup with rounded corners that shows where accessories sit after an update. The
 * accessory list is read once from SysData.UofW.Accessories. The constructor calls
 * InitializeComponent, then DrawDeck builds every control with bounds sized as fractions of the
 * form, then the form is clipped to a rounded region. The left "Accessories Area" shows six
 * numbered slots with top-view images of the accessories whose positions match those slots. The
 * right "Deck Area" lists by name the accessories with a negative position or the MS interface
 * class. The OK button closes the form.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using daltaRa.CSPopup;
using System.IO;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Database;
using daltaRa.Data;

namespace daltaRa.Accessories
{
    public class PopupAccessoryImages : Form
    {
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The returned region handle is passed to Region.FromHrgn to clip the form, panels and
        /// buttons to rounded corners. Every call here uses SysTools.sn(29) for the corner ellipse.
        /// </summary>
        [DllImport("Gdi32.dll", EntryPoint = "CreateRoundRectRgn")]
        private static extern IntPtr CreateRoundRectRgn
        (
            int nLeftRect, // x-coordinate of upper-left corner
            int nTopRect, // y-coordinate of upper-left corner
            int nRightRect, // x-coordinate of lower-right corner
            int nBottomRect, // y-coordinate of lower-right corner
            int nWidthEllipse, // width of ellipse
            int nHeightEllipse // height of ellipse
        );

        private Panel backgroundPanel = new Panel();
        private CustomButton accessoriesAreaHeading = new CustomButton();
        private Panel accessoriesAreaPanel = new Panel();
        private AccessoryInterface.CustomPanel accessoriesAreaDeckPanel = new AccessoryInterface.CustomPanel();
        /// <summary>
        /// These three lists are parallel, one entry per accessories-area slot, filled in index
        /// order by DrawAccessoriesInAccessoriesArea; index i in each refers to the same slot.
        /// </summary>
        List<Label> accessoryIndexes = new List<Label>();
        List<AccessoryInterface.CustomPanel> accessoryImagePanels = new List<AccessoryInterface.CustomPanel>();
        List<PictureBox> accessoryImages = new List<PictureBox>();
        private CustomButton deckAreaHeading = new CustomButton();
        private Panel deckAreaPanel = new Panel();
        /// <summary>
        /// Holds one disabled button per deck-area accessory, in the order the accessories were
        /// filtered from allUpdatedAccessories.
        /// </summary>
        List<CustomButtonListElements> accessoriesInDeckArea = new List<CustomButtonListElements>();
        private Label messageLabel = new Label();
        private Button okButton = new Button();

        private int MAX_ACCESSORIES_ON_DECK = 6; //Fixed number of accessories in the vertical rack
        /// <summary>
        /// Maximum number of accessories that can be updated via UpdateAccessories command.
        /// </summary>
        private int MAX_ACCESSORIES_NOT_ON_DECK = daltaRa.Commands.Accessories.MAX_ACCESSORIES_NOT_ON_DECK_TO_UPDATE;
        /// <summary>
        /// This value offsets the slot numbers: with 16, the six slots are labelled 17 to 22 and
        /// matched against positions 16 to 21.
        /// </summary>
        private int MAX_RACKS_ON_DECK = 16;  //Fixed number of accessories on the deck
        public Color accessoryPanelBackColour = Color.FromArgb(255, 50, 50, 50); //dark grey
        public Color accessoryAndDeckAreaPanelBackColour = Color.FromArgb(255, 70, 70, 70); //grey
        public Color backgroundPanelBackColour = Color.FromArgb(255, 120, 120, 120); //light grey

        /// <summary>
        /// The field initializer runs before the constructor body, so both areas are drawn from
        /// this single snapshot taken when the popup is created.
        /// </summary>
        List<DbAccessory> allUpdatedAccessories = SysData.UofW.Accessories.GetAll().ToList();
        /// <summary>
        /// An accessory with this ClassID goes to the deck area whatever its position.
        /// </summary>
        private static string MS_INTERFACE_CLASSID = "7712";

        public PopupAccessoryImages()
        {
            InitializeComponent();

            // DrawDeck sets the final Width and Height, replacing the 800x450 client size from
            // InitializeComponent. The form region below must be built after it, or the rounded
            // clip would match the old size.
            DrawDeck();

            this.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, this.Width, this.Height, SysTools.sn(29), SysTools.sn(29)));
        }

        private void DrawDeck()
        {
            Font defaultFont = new Font("Arial", SysTools.sn(11));
            // All child bounds below are fractions of this size, so it must be set before any
            // child is placed.
            Width = SysTools.sn(723);
            Height = SysTools.sn(506);
            BackColor = Color.Orange;
            StartPosition = FormStartPosition.CenterParent;

            // The background panel is inset by 0.5% on each side, leaving the form's orange
            // BackColor showing as a thin border. For example, Width 723 gives x = 3.615, rounded
            // by Convert.ToInt32 to 4, and a panel width of 715.77, rounded to 716.
            backgroundPanel.Location = new Point(System.Convert.ToInt32(this.Width * 0.005f), System.Convert.ToInt32(this.Height * 0.005));
            backgroundPanel.Size = new Size(System.Convert.ToInt32(this.Width * 0.99), System.Convert.ToInt32(this.Height * 0.99));
            backgroundPanel.BackColor = backgroundPanelBackColour;
            this.Controls.Add(backgroundPanel);

            backgroundPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, backgroundPanel.Width, backgroundPanel.Height, SysTools.sn(29), SysTools.sn(29)));

            accessoriesAreaHeading.Location = new Point(System.Convert.ToInt32(backgroundPanel.Width * 0.05f), System.Convert.ToInt32(backgroundPanel.Height * 0.025f));
            accessoriesAreaHeading.Size = new Size(System.Convert.ToInt32(backgroundPanel.Width * 0.45f), System.Convert.ToInt32(backgroundPanel.Height * 0.1f));
            accessoriesAreaHeading.Text = "Accessories Area";
            accessoriesAreaHeading.Font = defaultFont;
            accessoriesAreaHeading.FlatStyle = FlatStyle.Flat;
            accessoriesAreaHeading.FlatAppearance.BorderSize = 0;
            // Disabling the heading makes CustomButton paint it with its disabled colours, and the
            // heading cannot be clicked.
            accessoriesAreaHeading.Enabled = false;
            accessoriesAreaHeading.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, accessoriesAreaHeading.Width, accessoriesAreaHeading.Height, SysTools.sn(29), SysTools.sn(29)));
            backgroundPanel.Controls.Add(accessoriesAreaHeading);

            accessoriesAreaPanel.Location = new Point(System.Convert.ToInt32(backgroundPanel.Width * 0.05f), System.Convert.ToInt32(backgroundPanel.Height * 0.15f));
            accessoriesAreaPanel.Size = new Size(System.Convert.ToInt32(backgroundPanel.Width * 0.45f), System.Convert.ToInt32(backgroundPanel.Height * 0.72f));
            accessoriesAreaPanel.BackColor = accessoryAndDeckAreaPanelBackColour;
            // The region is sn(14) wider than the panel, which pushes its right-hand rounded
            // corners largely outside the panel's visible edge.
            accessoriesAreaPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, accessoriesAreaPanel.Width + SysTools.sn(14), accessoriesAreaPanel.Height, SysTools.sn(29), SysTools.sn(29)));
            backgroundPanel.Controls.Add(accessoriesAreaPanel);

            // This strip starts at 93% of the panel width and is 20% wide, so only its left part
            // lies inside accessoriesAreaPanel; the rest is clipped away.
            accessoriesAreaDeckPanel.Location = new Point(System.Convert.ToInt32(accessoriesAreaPanel.Width * 0.93f), System.Convert.ToInt32(accessoriesAreaPanel.Height * 0.045f));
            accessoriesAreaDeckPanel.Size = new Size(System.Convert.ToInt32(accessoriesAreaPanel.Width * 0.2f), System.Convert.ToInt32(accessoriesAreaPanel.Height * 0.915f));
            accessoriesAreaDeckPanel.BackColor = accessoryPanelBackColour;
            accessoriesAreaPanel.Controls.Add(accessoriesAreaDeckPanel);

            deckAreaHeading.Location = new Point(System.Convert.ToInt32(backgroundPanel.Width * 0.55f), System.Convert.ToInt32(backgroundPanel.Height * 0.025f));
            deckAreaHeading.Size = new Size(System.Convert.ToInt32(backgroundPanel.Width * 0.4f), System.Convert.ToInt32(backgroundPanel.Height * 0.1f));
            deckAreaHeading.Text = "Deck Area";
            deckAreaHeading.Font = defaultFont;
            deckAreaHeading.FlatStyle = FlatStyle.Flat;
            deckAreaHeading.FlatAppearance.BorderSize = 0;
            deckAreaHeading.Enabled = false;
            deckAreaHeading.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, deckAreaHeading.Width, deckAreaHeading.Height, SysTools.sn(29), SysTools.sn(29)));
            backgroundPanel.Controls.Add(deckAreaHeading);

            deckAreaPanel.Location = new Point(System.Convert.ToInt32(this.backgroundPanel.Width * 0.55f), System.Convert.ToInt32(this.backgroundPanel.Height * 0.15f));
            deckAreaPanel.Size = new Size(System.Convert.ToInt32(this.backgroundPanel.Width * 0.4f), System.Convert.ToInt32(this.backgroundPanel.Height * 0.72f));
            deckAreaPanel.BackColor = accessoryAndDeckAreaPanelBackColour;
            deckAreaPanel.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, deckAreaPanel.Width, deckAreaPanel.Height, SysTools.sn(29), SysTools.sn(29)));
            backgroundPanel.Controls.Add(deckAreaPanel);

            // The label's bounds come from the form's size, although its parent is
            // backgroundPanel, so it sits shifted by that panel's inset.
            messageLabel.Location = new Point(System.Convert.ToInt32(this.Width * 0.05f), System.Convert.ToInt32(this.Height * 0.9f));
            messageLabel.Size = new Size(System.Convert.ToInt32(this.Width * 0.7f), System.Convert.ToInt32(this.Height * 0.1f));
            // AutoSize together with MaximumSize lets the message grow up to 70% of the form width
            // and wrap inside that limit.
            messageLabel.AutoSize = true;
            messageLabel.MaximumSize = new Size(System.Convert.ToInt32(this.Width * 0.7f), System.Convert.ToInt32(this.Height * 0.1f));
            messageLabel.Text = "The Accessories have been updated successfully as shown above.";
            messageLabel.Font = defaultFont;
            messageLabel.TextAlign = ContentAlignment.MiddleLeft;
            messageLabel.BackColor = Color.Transparent;
            messageLabel.ForeColor = Color.White;
            backgroundPanel.Controls.Add(messageLabel);

            okButton.Location = new Point(System.Convert.ToInt32(this.Width * 0.82f), System.Convert.ToInt32(this.Height * 0.9f));
            okButton.Size = new Size(System.Convert.ToInt32(this.Width * 0.1f), System.Convert.ToInt32(this.Height * 0.065f));
            okButton.Text = "OK";
            okButton.Font = defaultFont;
            okButton.TextAlign = ContentAlignment.MiddleCenter;
            okButton.ForeColor = Color.White;
            okButton.BackColor = Color.Orange;
            okButton.FlatStyle = FlatStyle.Flat;
            okButton.FlatAppearance.BorderSize = 0;
            // The form has no border, so this button is its only on-screen way to close.
            okButton.Click += new EventHandler(OkButton_Click);
            backgroundPanel.Controls.Add(okButton);

            okButton.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, okButton.Width, okButton.Height, SysTools.sn(29), SysTools.sn(29)));

            // Both area drawers read the panel sizes set above, so they must run last.
            DrawAccessoriesInAccessoriesArea();
            DrawAccessoriesInDeckArea();
        }

        /// <summary>
        /// Builds one tuple per accessory: the ClassID as an int, the Position, and the path of its
        /// top image. The image base path is AccessoryImagesFolder\&lt;ClassID&gt;
        /// Images\&lt;ClassID&gt;_Top, so ClassID "12" gives ...\12 Images\12_Top with an extension
        /// added.
        /// </summary>
        private List<Tuple<int, int, string>> GetUpdatedAccessoriesInAccessoriesArea()
        {
            List<Tuple<int, int, string>> accessoriesTopImages = new List<Tuple<int, int, string>>();

            foreach (var item in allUpdatedAccessories)
            {
                string accessoryImage = daltaRaSpecialFolders.AccessoryImagesFolder + "\\" + item.ClassID + " Images\\" + item.ClassID + "_Top";
                List<string> imageFormats = new List<string>();
                imageFormats.Add(".PNG");
                imageFormats.Add(".png");
                imageFormats.Add(".bmp");
                imageFormats.Add(".BMP");
                string fileName = "";
                bool imageExists = false;
                // No break: every extension is tried, and when several files exist the last one in
                // the list wins, so ".BMP" overrides ".png".
                foreach (var format in imageFormats)
                {
                    if (File.Exists(accessoryImage + format))
                    {
                        imageExists = true;
                        fileName = accessoryImage + format;
                    }
                }

                // When no file exists, the tuple is still added with an empty path, which the slot
                // drawer treats as having no image.
                if (!imageExists || fileName != "")
                {
                    // Convert.ToInt32 throws FormatException when ClassID is not numeric.
                    Tuple<int, int, string> itemEntry = new Tuple<int, int, string>(Convert.ToInt32(item.ClassID), Convert.ToInt32(item.Position), fileName);
                    accessoriesTopImages.Add(itemEntry);
                }
                else
                {
                    Helpers.ShowPopup("Something went wrong with the accessory images. Please Contact Tech Support.", "OK", false, 0d);
                }
            }

            return accessoriesTopImages;
        }

        private void DrawAccessoriesInDeckArea()
        {
            Font defaultFont = new Font("Arial", SysTools.sn(11));
            List<DbAccessory> accessories = new List<DbAccessory>();

            //Get only the accessories in Deck Area
            foreach (var item in allUpdatedAccessories)
            {
                // An MS interface accessory with a non-negative position is listed here and can
                // also fill a slot in the accessories area.
                if (item.Position < 0 || item.ClassID == MS_INTERFACE_CLASSID)
                {
                    accessories.Add(item);
                }
            }

            // Both the vertical start and the step are taken from the panel's width, not its
            // height. Each button is 90% of the panel width and 10% of its height.
            int startX = Convert.ToInt32(this.deckAreaPanel.Width * 0.05f);
            int increment = Convert.ToInt32(this.deckAreaPanel.Width * 0.17f);
            int startY = Convert.ToInt32(this.deckAreaPanel.Width * 0.05f);

            for (int i = 0; i < accessories.Count(); i++)
            {
                accessoriesInDeckArea.Add(new CustomButtonListElements());
                accessoriesInDeckArea[i].Location = new Point(startX, increment * i + startY);
                accessoriesInDeckArea[i].Size = new Size(Convert.ToInt32(this.deckAreaPanel.Width * 0.9f), Convert.ToInt32(this.deckAreaPanel.Height * 0.1f));
                accessoriesInDeckArea[i].Text = accessories[i].AccessoryClass.RackClass.Name;
                accessoriesInDeckArea[i].Font = defaultFont;
                accessoriesInDeckArea[i].FlatStyle = FlatStyle.Flat;
                accessoriesInDeckArea[i].FlatAppearance.BorderSize = 0;
                // Disabling the button makes CustomButtonListElements paint it in its grey
                // disabled style, and it cannot be clicked.
                accessoriesInDeckArea[i].Enabled = false;
                this.deckAreaPanel.Controls.Add(accessoriesInDeckArea[i]);
                // The region is built after sizing, so the rounded clip matches the final button
                // bounds.
                accessoriesInDeckArea[i].Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, accessoriesInDeckArea[i].Width, accessoriesInDeckArea[i].Height, SysTools.sn(29), SysTools.sn(29)));
            }
        }

        /// <summary>
        /// Lays out the slots as stacked panels that touch one another. For example, a panel width
        /// of 300 gives startX 15, increment 51, maxWidth 249 and startY 15, so slot i sits at y =
        /// 51*i + 15 and is 249 by 51.
        /// </summary>
        private void DrawAccessoriesInAccessoriesArea()
        {
            int startX = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.05f);
            int increment = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.17f);
            int maxWidth = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.83f);
            int startY = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.05f);
            int indexPanelPadding = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.05f);
            int indexPanelTopPadding = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.05f);
            int indexPanelWidth = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.1f);
            int indexPanelHeight = Convert.ToInt32(this.accessoriesAreaPanel.Width * 0.1f);
            Font defaultFont = new Font("Arial", SysTools.sn(13));

            var accessoryImagesFiles = GetUpdatedAccessoriesInAccessoriesArea();

            for (int i = 0; i < MAX_ACCESSORIES_ON_DECK; i++)
            {
                accessoryImagePanels.Add(new AccessoryInterface.CustomPanel());
                accessoryImagePanels[i].Location = new Point(startX, increment * i + startY);
                accessoryImagePanels[i].Size = new Size(maxWidth, increment);
                accessoryImagePanels[i].BackColor = accessoryPanelBackColour;
                accessoryImagePanels[i].SendToBack();
                this.accessoriesAreaPanel.Controls.Add(accessoryImagePanels[i]);

                accessoryIndexes.Add(new Label());
                accessoryIndexes[i].Location = new Point(indexPanelPadding, indexPanelTopPadding);
                accessoryIndexes[i].Size = new Size(indexPanelWidth, indexPanelHeight);
                // Slot labels continue the numbering after the deck racks: i = 0 shows "17".
                accessoryIndexes[i].Text = String.Format("{0}", (i + 1 + MAX_RACKS_ON_DECK));
                accessoryIndexes[i].Font = defaultFont;
                accessoryIndexes[i].BackColor = Color.Transparent;
                accessoryIndexes[i].ForeColor = Color.White;
                accessoryImagePanels[i].Controls.Add(accessoryIndexes[i]);

                accessoryImages.Add(new PictureBox());
                string imageFile = "";
                string accClassID = "";
                foreach (var item in accessoryImagesFiles)
                {
                    // The slot labelled "17" takes the accessory at Position 16; break keeps the
                    // first matching tuple when two share a position.
                    if (item.Item2 == Convert.ToInt32(accessoryIndexes[i].Text) - 1)
                    {
                        imageFile = item.Item3;
                        accClassID = item.Item1.ToString();
                        break;
                    }
                }
                // The span stays 1 when no image was found, so an empty slot gets a single-height
                // picture box.
                int accessoryMatSpan = 1;


                if(imageFile != "" && accClassID != "")
                {
                    Image accessoryImage = Image.FromFile(imageFile);

                    accessoryImages[i].SizeMode = PictureBoxSizeMode.StretchImage;
                    accessoryImages[i].Image = accessoryImage;
                    // The span is looked up in RackClasses only when an image was found.
                    accessoryMatSpan = SysData.UofW.RackClasses.GetSingle(accClassID).MatSpan;
                }

                // The picture height grows by SysTools.sn(54) for each span unit.
                accessoryImages[i].Size = new Size(SysTools.sn(212), SysTools.sn(54) * accessoryMatSpan);

                // A multi-span image goes in its own panel, added to accessoriesAreaPanel at the
                // slot's offset and brought to front. This lets it extend down over the following
                // slots instead of being clipped by its own slot panel.
                if (accessoryMatSpan > 1)
                {
                    accessoryImages[i].Location = new Point(0, 0);
                    Panel panel = new Panel();
                    panel.Location = new Point(this.accessoryImagePanels[i].Left + SysTools.sn(54), this.accessoryImagePanels[i].Top + SysTools.sn(1));
                    panel.Size = new Size(accessoryImages[i].Width,accessoryImages[i].Height);
                    this.accessoriesAreaPanel.Controls.Add(panel);
                    panel.BringToFront();
                    panel.Controls.Add(accessoryImages[i]);
                   
                }
                else
                {
                    // A single-span image goes inside its slot panel, offset to the right of the
                    // index label.
                    accessoryImages[i].Location = new Point(SysTools.sn(54), SysTools.sn(1));
                    accessoryImagePanels[i].Controls.Add(accessoryImages[i]);
                }
            }
        }

        private void OkButton_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Disposes the components container when it exists and disposing is true, then lets the
        /// base Form dispose its child controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Makes the form borderless; the ClientSize set here is replaced by DrawDeck.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(800, 450);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "PopupAccessoryImages";
            this.Text = "Form1";
            this.ResumeLayout(false);
        }
    }
}
