/*
 * Event data that carries a single message string, settable after construction, for
 * graphic-related task events.
 */
using System;
using TelroLix.Core;
using System.Windows.Forms;
using daltaRa.Data;
using daltaRa.Common;

using daltaRa.Tasks.Common;

namespace daltaRa.Tasks.Common
{
    public class wfTaskGraphicEventArgs : EventArgs
    {
        public wfTaskGraphicEventArgs(string message)
        {
            this.Message = message;
        }
        public string Message { get; set; }
    }
}
