/*
 * CsvHelper map that binds the Label, Description, record, action, sub-action, Arguments and
 * Version columns to DbAuditTrailDescription properties by matching header names.
 */
using CsvHelper.Configuration;
using daltaRa.Database;

namespace daltaRa.BusinessLayer.Import
{
    public class DbAuditTrailDescriptionMap : ClassMap<DbAuditTrailDescription>
    {
        public DbAuditTrailDescriptionMap()
        {
            Map(m => m.Label);
            Map(m => m.Description);
            Map(m => m.ElectronicRecord);
            Map(m => m.AuditAction);
            Map(m => m.AuditSubAction);
            Map(m => m.Arguments);
            Map(m => m.Version);
        }
    }
}
