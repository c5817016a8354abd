/*
 * CsvHelper map for rows that pair an AccessLevelID with a PermissionID and carry Value and Locked
 * columns; HasChanges is kept out of the CSV with Ignore.
 */
using CsvHelper.Configuration;
using daltaRa.Common;
using daltaRa.Database;

namespace daltaRa.BusinessLayer.Import
{
    public class DbUserAccessLevelPermissionMapToImport : ClassMap<DbUserAccessLevelPermission>
    {
        public DbUserAccessLevelPermissionMapToImport()
        {
            Map(m => m.AccessLevelID);
            Map(m => m.PermissionID);
            Map(m => m.Value);
            Map(m => m.Locked);
            Map(m => m.HasChanges).Ignore();
        }
    }
}
