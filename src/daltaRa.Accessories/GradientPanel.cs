/*
 * Panel whose background is a vertical gradient from white to light grey, filled over the whole
 * client area after the base panel paints.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace daltaRa.Accessories
{
    public class GradientPanel : Panel
    {
        private Color startColor = Color.FromArgb(255, 255, 255, 255); 
        private Color endColor = Color.FromArgb(255, 200, 200, 200); 
        private LinearGradientMode gradientMode = LinearGradientMode.Vertical;

        public GradientPanel()
        {
            // Double buffering stops the full-area gradient fill from flickering on repaint.
            this.DoubleBuffered = true; 
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            using (LinearGradientBrush brush = new LinearGradientBrush(this.ClientRectangle, startColor, endColor, gradientMode))
            {
                e.Graphics.FillRectangle(brush, this.ClientRectangle);
            }
        }
    }
}
