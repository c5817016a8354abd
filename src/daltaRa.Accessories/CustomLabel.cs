/*
 * Label that draws its text in white from the client area's top-left when disabled; when enabled
 * it paints through the base class.
 */
using System.Windows.Forms;
using System.Drawing;

namespace daltaRa.Accessories
{
    public class CustomLabel : Label
    {
        protected override void OnPaint(PaintEventArgs e)
        {
            if (!this.Enabled)
            {
                e.Graphics.DrawString(this.Text, this.Font, Brushes.White, ClientRectangle);
            }
            else
            {
                base.OnPaint(e);
            }
        }
    }
}
