/*
 * Looks up the permission row for one pair of access level and permission ID. Contains and
 * GetUserAccessLevelPermissionValue both go through GetUserAccessLevelPermission, so they handle
 * errors the same way.
 */
using System;
using System.Linq;
using TelroLix.Core;
using System.Data.Linq;
using daltaRa.Common;
using daltaRa.Database.Permissions;

namespace daltaRa.Database
{
    public class DbUserAccessLevelPermissionRepository : RepositoryBase<DbUserAccessLevelPermission>, IRepository<DbUserAccessLevelPermission>
    {
        public DbUserAccessLevelPermissionRepository(DataContext dataContext)
            : base(dataContext, "")
        {
        }

        public override bool Contains(DbUserAccessLevelPermission dbUserAccessLevelPermission)
        {
            return GetUserAccessLevelPermission(dbUserAccessLevelPermission.AccessLevelID, dbUserAccessLevelPermission.PermissionID) != null; 
        }

        public DbUserAccessLevelPermission GetUserAccessLevelPermission(int userAccessLevelID, string permissionID)
        {
            try
            {
                // SingleOrDefault throws if more than one row matches the pair. That throw, like
                // any query failure, is logged and then returned as null.
                DbUserAccessLevelPermission userAccessLevelPermission = base.Table.SingleOrDefault(x => x.AccessLevelID == userAccessLevelID && x.PermissionID == permissionID);
                if (userAccessLevelPermission != null)
                    return userAccessLevelPermission;

                return null;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugError("Error while trying to get the " + permissionID + " permission value of the Access Level ID " + userAccessLevelID + " from the database." + 
											"\n Exception: " + ex);

                return null; 
            }
        }

        public bool GetUserAccessLevelPermissionValue(int userAccessLevelID, string permissionID)
        {
            DbUserAccessLevelPermission userAccessLevelPermission = GetUserAccessLevelPermission(userAccessLevelID, permissionID);

            // A missing row, duplicate rows or a failed query all give false, so the permission
            // reads as not granted.
            return userAccessLevelPermission != null && userAccessLevelPermission.Value;
        }
    }
}
