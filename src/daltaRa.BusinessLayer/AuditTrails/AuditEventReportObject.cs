/*
 * Display form of a stored audit row, filled by AuditTrailsService.Map: TimeStamp becomes a local
 * "dd/MM/yyyy hh:mm:ss tt" string, and the other fields are copied unchanged.
 */
namespace daltaRa.BusinessLayer.AuditTrails
{
    public class AuditEventReportObject
    {
        public AuditEventReportObject() { }

        public string TimeStamp { get; set; }

        public string UserName { get; set; }

        public string SoftwareVersion { get; set; }

        public string SystemInfo { get; set; }

        public string Area { get; set; }

        public string ElectronicRecord { get; set; }

        public string Action { get; set; }

        public string Description { get; set; }
    }
}
