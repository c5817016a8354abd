using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using daltaRa.BusinessLayer.Import;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;

namespace daltaRa.Accessories
{
    /// <summary>
    /// The accessories page of the accessories deck: one row per installed accessory (the
    /// Accessories table) of the area its tab shows, the accessories area (positions 16 and up) or
    /// the deck (positions 0-15). It sits in the deck frame of the page that creates it.
    /// </summary>
    public class AccessoryInterface : Form
    {
        public const string K_ACCESSORIES_AREA = "AccessoriesArea";
        public const string K_DECK_AREA = "DeckArea";
        private const int K_FIRST_AREA_POSITION = 16;

        private readonly Panel listPanel = new CustomPanel();
        private string area = K_ACCESSORIES_AREA;

        /// <summary>
        /// A double-buffered panel the accessory rows are drawn on.
        /// </summary>
        public class CustomPanel : Panel
        {
            public CustomPanel()
            {
                DoubleBuffered = true;
            }
        }

        public AccessoryInterface(Control deckFrame)
        {
            TopLevel = false;
            FormBorderStyle = FormBorderStyle.None;
            // The deck frame it sits in is transparent.
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            BackColor = deckFrame.BackColor;
            Bounds = deckFrame.ClientRectangle;
            Dock = DockStyle.Fill;
            listPanel.Dock = DockStyle.Fill;
            listPanel.AutoScroll = true;
            Controls.Add(listPanel);
            deckFrame.Controls.Add(this);
            ShowAccessories();
        }

        /// <summary>
        /// Shows the area the tab names ("AccessoriesArea" or "DeckArea").
        /// </summary>
        public void TabButtonClicked(string tag)
        {
            area = tag;
            ShowAccessories();
        }

        /// <summary>
        /// Loads the accessory classes that an update left in the accessories data folder, keeps
        /// the files with the accessory classes, and shows the accessories again.
        /// </summary>
        public void UpdateAccessories()
        {
            string folder = daltaRaSpecialFolders.AccessoriesFolder;
            if (Directory.Exists(folder) && Directory.GetFiles(folder).Length > 0)
            {
                new ImportService().ImportRackClasses(new DirectoryInfo(folder));
                Directory.CreateDirectory(daltaRaSpecialFolders.AccessoryClassesFolder);
                foreach (string file in Directory.GetFiles(folder))
                {
                    string target = Path.Combine(daltaRaSpecialFolders.AccessoryClassesFolder, Path.GetFileName(file));
                    File.Copy(file, target, true);
                    File.Delete(file);
                }
            }
            ShowAccessories();
        }

        private void ShowAccessories()
        {
            listPanel.SuspendLayout();
            listPanel.Controls.Clear();

            bool deck = area == K_DECK_AREA;
            var accessories = SysData.UofW.Accessories.GetAll()
                .Where(a => deck ? a.Position >= 0 && a.Position < K_FIRST_AREA_POSITION : a.Position >= K_FIRST_AREA_POSITION)
                .OrderBy(a => a.Position).ToList();

            int rowHeight = Math.Max(24, Font.Height * 2);
            // Inside the deck frame's rounded border, a row's height in.
            int top = rowHeight;
            if (accessories.Count == 0)
            {
                listPanel.Controls.Add(Row(deck ? "No accessory on the deck" : "No accessory in the accessories area", top, rowHeight));
            }
            foreach (DbAccessory acc in accessories)
            {
                DbAccessoryClass accClass = SysData.UofW.AccessoryClass.GetSingle(acc.ClassID, false);
                string position = deck ? string.Format("Deck position {0}", acc.Position) : string.Format("Area position {0}", acc.Position - K_FIRST_AREA_POSITION + 1);
                string text = string.Format("{0}   {1}   {2}{3}   {4}", position, accClass == null ? acc.ClassID : accClass.Description, acc.AccessoryID,
                    string.IsNullOrEmpty(acc.Version) ? "" : "   v" + acc.Version, acc.Comms);
                listPanel.Controls.Add(Row(text, top, rowHeight));
                top += rowHeight;
            }
            listPanel.ResumeLayout();
        }

        private Control Row(string text, int top, int height)
        {
            return new Label
            {
                Text = text,
                Location = new Point(height, top),
                Size = new Size(listPanel.ClientSize.Width - 2 * height, height),
                ForeColor = Color.Black,
                Anchor = AnchorStyles.Left | AnchorStyles.Right | AnchorStyles.Top,
                TextAlign = ContentAlignment.MiddleLeft,
            };
        }
    }
}
