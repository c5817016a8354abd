using daltaRa.Common;
using daltaRa.Database;
using System.Collections.Generic;

namespace daltaRa.Data
{
    /// <summary>
    /// Per-process permission state for the selected account; it is not thread-safe because the
    /// cache is a plain Dictionary.
    /// </summary>
    public static class Authority
    {
        // DbUserAccessLevel of Selected Account...
        private static DbUserAccessLevel _DbUserAccessLevel = null;
        static readonly Dictionary<string, bool> _permissionCache = new Dictionary<string, bool>();

        /// <summary>
        /// Load the Authorities the user is entitled to, based upon their access level
        /// </summary>
        /// <param name="accessLevel">The User's Access Level</param>
        public static void LoadPermissions(int accessLevel)
        {
            // The cache is only cleared when the access level changes; reloading the same level
            // keeps cached values even if the database rows have changed.
            if (_DbUserAccessLevel?.AccessLevelID != accessLevel) _permissionCache.Clear();
            // Can set null if the ID is not found, and IsAuthorised then denies everything.
            _DbUserAccessLevel = SysData.UofW.UserAccessLevels.GetSingleByID(accessLevel, false);
        }
     
        /// <summary>
        /// Checks to see if the current selected account has permission / authority 
        /// to perform the action specified.
        /// </summary>
        /// <param name="permission">EnumPermission value</param>
        /// <returns>true or false</returns>
        public static bool IsAuthorised(EnumPermission permission)
        {
            // Unknown permissions are always allowed, checked before the logged-in state.
            if (permission == EnumPermission.Unknown) return true;
            // Denies when no level is loaded, or when the user has never logged in; a null user
            // with a loaded level is still checked.
            if (_DbUserAccessLevel == null || ActiveSession.User != null && ActiveSession.User.NeverLoggedIn())
                return false;
            // The key joins level ID and enum name, e.g. level 3 with permission Edit gives
            // "3:Edit".
            string cacheKey = string.Format("{0}:{1}", _DbUserAccessLevel.AccessLevelID, permission);
            if (_permissionCache.TryGetValue(cacheKey, out bool result))
                return result;

            // Otherwise, look up the permission in the database and cache it.
            bool value = SysData.UofW.UserAccessLevelPermissions.GetUserAccessLevelPermissionValue(
                _DbUserAccessLevel.AccessLevelID, permission.ToString());
            // Both true and false results are cached, so a denial is not looked up again.
            _permissionCache[cacheKey] = value;
            return value;
        }

        public static string GetNotAuthorisedMessage(string permissionTo) =>
            "PERMISSION DENIED\n Your current User Access Level does not allow you to "
            + permissionTo + ".\n Please contact a user with a higher Access Level or an Administrator.";
    }
}
