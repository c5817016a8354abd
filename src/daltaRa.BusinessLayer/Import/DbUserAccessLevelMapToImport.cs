/*
 * CsvHelper map for user access levels: AccessLevelID, AccessLevelTitle, AccessLevelDescription,
 * CreatedDate and Visible bind to CSV columns, while HasChanges is excluded with Ignore.
 */
using CsvHelper.Configuration;
using daltaRa.Database;

namespace daltaRa.BusinessLayer.Import
{
    public class DbUserAccessLevelMapToImport : ClassMap<DbUserAccessLevel>
    {
        public DbUserAccessLevelMapToImport()
        {
            Map(m => m.AccessLevelID);
            Map(m => m.AccessLevelTitle);
            Map(m => m.AccessLevelDescription);
            Map(m => m.CreatedDate);
            Map(m => m.Visible);
            Map(m => m.HasChanges).Ignore();
        }
    }
}
