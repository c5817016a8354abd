using System.Collections.Generic;

namespace daltaRa.Common
{
    /// <summary>
    /// The predefined users and access levels.
    /// </summary>
    public static class DefaultUsersConstants
    {
        /// <summary>
        /// The default user (no log-in needed) is enabled; UserService sets it from the settings.
        /// </summary>
        public static bool DefaultUserActive = false;

        /// <summary>
        /// Access levels the program defines itself (operator, administrator, super administrator
        /// and default user), which the permissions editor never deletes.
        /// </summary>
        public static readonly List<int> PredefinedLevelIDsNotToDelete = new List<int> { 1, 2, 3, 4 };
    }
}
