/*
 * Two Button subclasses that take over painting only when disabled. An enabled button paints
 * through the base class. A disabled one fills its client area with a solid back colour and draws
 * centred text in a fixed fore colour, in place of the usual greyed look. The two classes differ
 * only in those colours: CustomButton uses black text, and CustomButtonListElements uses dark grey
 * text on light grey.
 */
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace daltaRa.Accessories
{
    public class CustomButton : Button
    {
        private Color disabledForeColor = Color.Black;
        private Color disabledBackColor = Color.FromArgb(255, 133, 214, 47);

        public CustomButton()
            : base()
        {
            // UserPaint makes OnPaint responsible for drawing the control, so the override below
            // decides the look in both states.
            SetStyle(ControlStyles.UserPaint | ControlStyles.StandardClick, true);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (this.Enabled)
            {
                base.OnPaint(e);
            }
            else
            {
                Rectangle clientRect = this.ClientRectangle;

                using (Brush backBrush = new SolidBrush(disabledBackColor))
                {
                    e.Graphics.FillRectangle(backBrush, clientRect);
                }
                // The fill colour is also passed as the text background, so glyph edges blend with
                // the rectangle just painted.
                TextRenderer.DrawText(e.Graphics, this.Text, this.Font,
                    clientRect, disabledForeColor, disabledBackColor,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
            }
        }
    }

    public class CustomButtonListElements : Button
    {
        private Color disabledForeColor = Color.FromArgb(255, 50, 50, 50); 
        private Color disabledBackColor = Color.FromArgb(255, 200, 200, 200);

        public CustomButtonListElements()
            : base()
        {
            SetStyle(ControlStyles.UserPaint | ControlStyles.StandardClick, true);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (this.Enabled)
            {
                base.OnPaint(e);
            }
            else
            {
                Rectangle clientRect = this.ClientRectangle;

                // Custom drawing for disabled state
                using (Brush backBrush = new SolidBrush(disabledBackColor))
                {
                    e.Graphics.FillRectangle(backBrush, clientRect);
                }
                TextRenderer.DrawText(e.Graphics, this.Text, this.Font,
                    clientRect, disabledForeColor, disabledBackColor,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
            }
        }
    }
}
