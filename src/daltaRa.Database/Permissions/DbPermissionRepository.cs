/*
 * Looks up permission rows by ID in a LINQ to SQL table and judges presence by that lookup.
 */
using System;
using System.Data.Linq;
using daltaRa.Common;
using TelroLix.Core;
using System.Linq;

namespace daltaRa.Database.Permissions
{
    public class DbPermissionRepository : RepositoryBase<DbPermission>
    {
        public DbPermissionRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        public override bool Contains(DbPermission dbPermission)
        {
            // Presence depends on PermissionID alone, so a row with the same ID counts even if its
            // other fields differ.
            return GetPermission(dbPermission.PermissionID) != null;
        }

        public DbPermission GetPermission(string permissionID)
        {
            try
            {
                // SingleOrDefault throws when several rows share this ID. That error, like any
                // query failure, is logged below and returned as null, so callers treat duplicates
                // as absent.
                DbPermission dbPermission = Table.SingleOrDefault(x => x.PermissionID == permissionID);
                if (dbPermission != null)
                    return dbPermission;
                return null;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugError("Error while trying to get the " + permissionID +
                                         " permission from the database.\n Exception: " + ex.ToString());
                return null;
            }
        }      
    }
}
