/*
 * Owner-drawn, non-editable combo box. Selected or hovered items get a LawnGreen fill, item text
 * is drawn 5 pixels in from the left, and the drop-down list is widened to fit the longest item
 * each time it opens.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Linq;

namespace daltaRa.Accessories
{
    public class CustomComboBox : ComboBox
    {
        private Color highlightColor = Color.LawnGreen;

        public CustomComboBox()
        {
            this.DrawMode = DrawMode.OwnerDrawFixed;
            // DropDownList disables typing, so only entries in Items can be chosen.
            this.DropDownStyle = ComboBoxStyle.DropDownList;
            this.BackColor = Color.White;
            this.ForeColor = Color.Black;
        }

        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            base.OnDrawItem(e);

            // Index is -1 when there is no item to draw, for example with an empty list, so
            // nothing is drawn for it.
            if (e.Index >= 0)
            {
                e.DrawBackground();

                // Selected and HotLight items get the same fill, painted over the default
                // background from DrawBackground.
                if ((e.State & DrawItemState.Selected) == DrawItemState.Selected)
                {
                    using (SolidBrush selectedBrush = new SolidBrush(highlightColor))
                    {
                        e.Graphics.FillRectangle(selectedBrush, e.Bounds);
                    }
                }
                else if ((e.State & DrawItemState.HotLight) == DrawItemState.HotLight)
                {
                    using (SolidBrush hotBrush = new SolidBrush(highlightColor))
                    {
                        e.Graphics.FillRectangle(hotBrush, e.Bounds);
                    }
                }

                string itemText = Items[e.Index].ToString();

                // The width shrinks by the same 5 pixels as the indent, so the text rectangle
                // still ends at the item's right edge.
                Rectangle textRect = new Rectangle(
                    e.Bounds.X + 5, 
                    e.Bounds.Y, 
                    e.Bounds.Width - 5, 
                    e.Bounds.Height);

                using (SolidBrush textBrush = new SolidBrush(this.ForeColor))
                {
                    e.Graphics.DrawString(itemText, this.Font, textBrush, textRect);
                }

                e.DrawFocusRectangle();
            }
        }
        protected override void OnDropDown(EventArgs e)
        {
            base.OnDropDown(e);

            // The width is recomputed on every opening, so items added since the last open are
            // measured too.
            DropDownWidth = CalculateDropDownWidth();
        }

        private int CalculateDropDownWidth()
        {
            // Starting from the control's own width means the list is never narrower than the box.
            // For example, Width 120 and a widest item measuring 150.3 gives Math.Ceiling 151, so
            // DropDownWidth becomes 151.
            int maxDrawingWidth = Width;

            using (Graphics g = this.CreateGraphics())
            {
                foreach (var item in Items)
                {
                    string itemText = item.ToString();
                    SizeF itemSize = g.MeasureString(itemText, this.Font);
                    var drawingWidth = (int)Math.Ceiling(itemSize.Width);
                    maxDrawingWidth = Math.Max(maxDrawingWidth, drawingWidth);
                }
            }

            return maxDrawingWidth;
        }
    }
}
