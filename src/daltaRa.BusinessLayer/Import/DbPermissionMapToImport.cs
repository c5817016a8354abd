/*
 * CsvHelper map for importing permission rows: PermissionID, PermissionName, PermissionDescription
 * and Visible bind to CSV columns, and HasChanges is left out with Ignore.
 */
using CsvHelper.Configuration;
using daltaRa.Database.Permissions;

namespace daltaRa.BusinessLayer.Import
{
    public class DbPermissionMapToImport : ClassMap<DbPermission>
    {
        public DbPermissionMapToImport()
        {
            Map(m => m.PermissionID);
            Map(m => m.PermissionName);
            Map(m => m.PermissionDescription);
            Map(m => m.Visible);
            Map(m => m.HasChanges).Ignore();
        }
    }
}
