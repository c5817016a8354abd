using System;
using System.Drawing;
using System.Windows.Forms;
using daltaRa.Common;
using daltaRa.CSPopup;
using daltaRa.Data;
using daltaRa.FirmwareInstaller_GUI;

namespace daltaRa.Export
{
    /// <summary>
    /// A flat button with rounded corners whose Click is raised only when the logged-in user holds
    /// AuthTask, as the program's own buttons check their AuthTask.
    /// </summary>
    public class RoundButton : Button
    {
        public EnumPermission AuthTask { get; set; }

        protected override void OnClick(EventArgs e)
        {
            if (!Authority.IsAuthorised(AuthTask)) return;
            base.OnClick(e);
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            if (Width > 0 && Height > 0)
            {
                // Closed, or Mono makes an empty region of it and the button is not drawn.
                var outline = Helpers.GetRoundedRectPath(new RectangleF(0, 0, Width, Height), new CornersProperty(SysTools.sn(10)));
                outline.CloseFigure();
                Region = new Region(outline);
            }
        }
    }
}
