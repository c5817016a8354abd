using System.Collections.Generic;
using daltaRa.BusinessLayer.User;

namespace daltaRa.Common
{
    /// <summary>
    /// State of the built-in users shared by the user service and the login screens.
    /// </summary>
    public static class DefaultUsersConstants
    {
        /// <summary>
        /// True while the default user may log in (access levels switched off); set by
        /// UserService.SetDefaultUserStatus.
        /// </summary>
        public static bool DefaultUserActive;

        /// <summary>
        /// Access levels the default users hold, which the permissions editor never deletes.
        /// </summary>
        public static readonly List<int> PredefinedLevelIDsNotToDelete = new List<int>
        {
            UserAccessLevelConstants.AccessLevel_Operator,
            UserAccessLevelConstants.AccessLevel_Admin,
            UserAccessLevelConstants.AccessLevel_SuperAdmin,
            UserAccessLevelConstants.AccessLevel_Default
        };
    }
}
