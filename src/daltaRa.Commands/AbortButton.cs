using System;
using System.Drawing;
using System.Windows.Forms;
using daltaRa.Common;

//This class is here to stop the scanning processes before the error pop-up
//would normally appear.
namespace daltaRa.Commands
{
	public class AbortButton : Form
	{
		#region fields
		private object parent;
		#endregion

		public AbortButton(object parent, int x, int y, int width, int height, double alpha = .01f)
		{
			//Set parent
			this.parent = parent;

			//Size and position form
			this.SetBounds(x, y, width, height);
			//Create form as transparent as possible but still able to receive mouse down event
			this.BackColor = Color.White;
			this.FormBorderStyle = FormBorderStyle.None;
			// With no border, the client size equals the bounds set above.
			this.ClientSize = new Size(width, height);
			this.Opacity = alpha;
			// Manual start position is needed for Location to be honoured instead of the Windows
			// default placement.
			this.StartPosition = FormStartPosition.Manual;
			this.Location = new Point(x, y);

			//Make form a button
			this.MouseDown += AbortButton_MouseDown;
		}

		protected override void OnShown(EventArgs e)
		{
			this.BringToFront();
			// Set once the form is shown, so it stays above windows opened later.
			this.TopMost = true;
			base.OnShown(e);
		}

		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);
		}

		/// <summary>
		/// Matches the exact runtime type, so a subclass of either command sets only the global
		/// stop flag, as does any other parent.
		/// </summary>
		public void AbortButton_MouseDown(object sender, MouseEventArgs e)
		{
			//Stop any tasks we're currently doing
			AppGlobals.stoppedFromScan = true;

			//Event flow is: Scan*Command aborted -> Pop-up button clicked -> Pop-up form_Closing event
			//fired -> Scan*Command re-scan pop-up shown
			if (this.parent.GetType() == typeof(ScanToolsCommands))
			{
				ScanToolsCommands.abortedByUser = true;
			}
			else if (this.parent.GetType() == typeof(ScanRacksCommands))
			{
				ScanRacksCommands.abortedByUser = true;
			}
		}
	}
}
