/*
 * Contract for writing and reading audit trail rows, implemented by AuditTrailsService. Both write
 * methods look up a stored description template by code and catch lookup errors, recording an
 * error description instead. Reads filter stored rows by UTC tick ranges.
 */
using daltaRa.Database;
using System;
using System.Collections.Generic;

namespace daltaRa.BusinessLayer.AuditTrails
{
    public interface IAuditTrailsService
    {
        void ReportAction(string auditActionType, string reportName, string auditDescriptionCode,
            params object[] arguments);

        /// <summary>
        /// Unlike ReportAction, the action is taken from the stored description record rather than
        /// passed in.
        /// </summary>
        void AddAuditEvent(string electronicRecordName, string auditDescriptionID, params object[] arguments);

        List<DbAuditTrails> GetFilteredAuditsByDateTickRange(long startDate, long endDate);
        List<DbAuditTrails> GetFilteredAudits(long startDate, long endDate);
        List<DbAuditTrails> GetFilteredAuditsBySearchPhrase(long selectedStartDateTicks, long selectedEndDateTicks,
            string searchPhrase);
        List<DbAuditTrails> GetRunAndInitDataFromAuditTrail();

        IEnumerable<AuditEventReportObject> Map(IEnumerable<DbAuditTrails> auditEvents);

        /// <summary>
        /// Returns false rather than throwing when the table can't be read; the caught exception
        /// sits in a static field that GetLastException returns.
        /// </summary>
        bool AuditTrailsTableIntegrity();


        Exception GetLastException();

        bool AuditTrailDescriptionsTableIntegrity();
    }
}
