/*
 * Exposes audit-trail operations to the application layer by handing every call, unchanged, to an
 * injected IAuditTrailsService. Recording actions and events, filtering by date or phrase, table
 * integrity checks and last-error lookup all happen in that service. AuditEventReportObject is a
 * plain property bag for one audit entry's fields, with no behaviour of its own.
 */
using System.Collections.Generic;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Database;

namespace daltaRa.ApplicationLayer.AuditTrails
{
    public class AuditTrailsController 
    {
        /// <summary>
        /// Set once in the constructor and read by every method of this class.
        /// </summary>
        private readonly IAuditTrailsService _auditTrailsService;

        public AuditTrailsController(IAuditTrailsService auditTrailsService)
        {
            _auditTrailsService = auditTrailsService;
        }

        /// <summary>
        /// The params array is passed on as one array, so callers can either list format arguments
        /// inline or pass an existing object[].
        /// </summary>
        public void ReportAction(string auditActionType, string reportName, string auditDescriptionCode, params object[] arguments)
        {
            _auditTrailsService.ReportAction(auditActionType, reportName, auditDescriptionCode, arguments);
        }

        public void AddAuditEvent(string electronicRecordName, string auditDescriptionID, params object[] arguments)
        {
            _auditTrailsService.AddAuditEvent(electronicRecordName, auditDescriptionID, arguments);
        }

        /// <summary>
        /// Both dates are long values passed through untouched; nothing here converts them or
        /// checks that startDate comes before endDate.
        /// </summary>
        public List<DbAuditTrails> GetFilteredAudits(long startDate, long endDate)
        {
            return _auditTrailsService.GetFilteredAudits(startDate, endDate);
        }

        public bool AuditTrailDescriptionsTableIntegrity()
        {
            return _auditTrailsService.AuditTrailDescriptionsTableIntegrity();
        }

        public bool AuditTrailsTableIntegrity()
        {
            return _auditTrailsService.AuditTrailsTableIntegrity();
        }

        public System.Exception GetLastException()
        {
            return _auditTrailsService.GetLastException();
        }

        public List<DbAuditTrails> GetFilteredAuditsBySearchPhrase(long selectedStartDateTicks, long selectedEndDateTicks, string searchPhrase)
        {
            return _auditTrailsService.GetFilteredAuditsBySearchPhrase(selectedStartDateTicks, selectedEndDateTicks, searchPhrase);
        }
    }

    /// <summary>
    /// Holds one audit event for reporting; every property starts at its default (null strings,
    /// zero TimeStamp) until it is set.
    /// </summary>
    public class AuditEventReportObject
    {
        public AuditEventReportObject() { }

        public long TimeStamp { get; set; }
        public string UserName { get; set; }
        public string SoftwareVersion { get; set; }
        public string SystemInfo { get; set; }

        public string Area { get; set; }
        public string ElectronicRecord { get; set; }
        public string Action { get; set; }
        public string Description { get; set; }
    }
}
