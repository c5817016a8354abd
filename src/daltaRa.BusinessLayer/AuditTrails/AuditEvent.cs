using daltaRa.Common;
using System;

namespace daltaRa.BusinessLayer.AuditTrails
{
    /// <summary>
    /// A standalone audit record filled from the same session and global values that
    /// AddAuditEventToDB uses.
    /// </summary>
    [Serializable]
    public class AuditEvent
    {
        /// <summary>
        /// UTC Ticks
        /// </summary>
        public long TimeStamp { get; set; }

        /// <summary>
        /// Operator Name
        /// </summary>
        public string Username { get; set; }

        /// <summary>
        /// Sofware Version
        /// </summary>
        public string SoftwareVersion { get; set; }

        /// <summary>
        /// Firmware version
        /// </summary>
        public string SystemInfo { get; set; }

        /// <summary>
        /// Current page that audit was created
        /// </summary>
        public string Area { get; set; }

        /// <summary>
        /// Saved File Name
        /// </summary>
        public string ElectronicRecord { get; set; }

        /// <summary>
        /// Event Action - Predefined values
        /// </summary>
        public string Action { get; set; }

        /// <summary>
        /// Actual Message
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Only one AuditEvent should be created at any time, otherwise anomalies may appear in the data stored in the static values in the Audit Event
        /// </summary>
        private object lockObject = new object();



        /// <summary>
        /// Every field except the three parameters is read from globals when the event is built, so
        /// it reflects whoever and whatever is active at that moment.
        /// </summary>
        public AuditEvent(string electronicRecord, string action, string description)
        {
            // lockObject is a per-instance field, so the lock only guards this instance's own
            // construction.
            lock (lockObject)
            {
                // UTC ticks, the same form AddAuditEventToDB stores.
                this.TimeStamp = DateTime.Now.ToUniversalTime().Ticks;
                this.Username = ActiveSession.User.Username;
                this.SoftwareVersion = AppGlobals.softwareVersionSemanticFormat;
                this.SystemInfo = "Firmware version:[" + AppGlobals.firmwareVersion + "] Serial Number:[" + AppGlobals.serialNumber + "]";
                this.Area = AppGlobals.ActiveForm?.Name ?? string.Empty; 
                this.ElectronicRecord = electronicRecord;
                this.Action = action;
                this.Description = description;
            }
        }
    }
}
