using daltaRa.Database;

namespace daltaRa.BusinessLayer.User
{
    /// <summary>
    /// IDs of the access levels the program creates its default users with (UserAccessLevel.csv),
    /// the levels DefaultUsersConstants.PredefinedLevelIDsNotToDelete keeps.
    /// </summary>
    public static class UserAccessLevelConstants
    {
        public const int AccessLevel_Operator = 1;
        public const int AccessLevel_Admin = 2;
        public const int AccessLevel_SuperAdmin = 3;
        public const int AccessLevel_Default = 4;
    }

    /// <summary>
    /// The user states UserService sets, by their DbUser.EnumStatus value: a new account waits for
    /// its first password (Created).
    /// </summary>
    public enum EnumUserState
    {
        STATE_ACTIVE = (int)DbUser.EnumStatus.Active,
        STATE_PASSWORD_EXPIRED = (int)DbUser.EnumStatus.Created,
        STATE_TERMINATED = (int)DbUser.EnumStatus.Deactivated
    }
}
