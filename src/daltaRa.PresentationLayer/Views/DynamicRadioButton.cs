/*
 * Radio button that, after the standard painting, draws its own round glyph sized from the
 * control's height at the left edge.
 */
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace daltaRa.PresentationLayer.Views
{
    public class DynamicRadioButton : RadioButton
    {
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // At a height of 40 the circle is 26 pixels across, running from y = 8 to y = 34.
            var circleSize = (int) (this.Bounds.Height*0.65f);
            var circleBounds = new Rectangle(new Point(0, (int) (this.Bounds.Height*0.2f)), new Size(circleSize, circleSize));
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
            ControlPaint.DrawRadioButton(e.Graphics, circleBounds, Checked ? ButtonState.Checked : 0);
        }

    }
}
