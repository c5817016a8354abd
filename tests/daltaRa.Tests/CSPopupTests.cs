using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using daltaRa.Common;
using daltaRa.CSPopup;
using daltaRa.Data;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The popup the C# parts show (Helpers.ShowPopup on 007's FrmDialog, built from the controls
    /// library's pnl_SimplePanel and but_SimpleButton), under xvfb, with the audit trail database
    /// the answer is written to.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class CSPopupTests : IDisposable
    {
        public CSPopupTests()
        {
            DebugAudits.Unhook();
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            // As the program opens them at start: the audit trail and workflow run databases.
            AuditTrailsData.OpenAuditTrailsDatabase();
            WFData.OpenDatabase("WFRunDataBase");
            // As the main form sets it at start: a 1024x768 page at scale 1.
            AppGlobals.DISPLAY.SetData(1024, 768, false, "4:3", 100, 38, 1, 1, false);
        }

        public void Dispose()
        {
            DebugAudits.Unhook();
            AuditTrailsData.CleanUpAfterTesting();
            WFData.CleanUpAfterTesting();
            // The data folder stays: the popup's audit trail service (FrmDialog.auditTrailService)
            // and Helpers' services are made once per process and keep writing to it.
        }

        [Fact]
        public void PopupShowsItsMessageAndButtonsAndReturnsTheButtonPressed()
        {
            string shownText = null;
            string[] shownButtons = null;
            // Once the popup is on screen: note what it shows, then press "No" as the mouse does.
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                var dialog = Application.OpenForms.OfType<FrmDialog>().FirstOrDefault(f => f.Visible);
                if (dialog == null) return;
                timer.Stop();
                shownText = dialog.Dialog.Text;
                shownButtons = dialog.Replybut.Select(b => b.Text).Reverse().ToArray();
                typeof(Control).GetMethod("OnMouseDown", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(dialog.Replybut.Single(b => b.Text == "No"), new object[] { new MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0) });
            };
            timer.Start();

            var reply = Helpers.ShowPopup("Delete the rack?", "Yes|No");
            timer.Dispose();

            Assert.Equal("Delete the rack?", shownText);
            Assert.Equal(new[] { "Yes", "No" }, shownButtons);
            Assert.Equal("No", reply);
            Assert.Equal(DialogResult.No, Msg.dialogReply);
        }
    }
}
