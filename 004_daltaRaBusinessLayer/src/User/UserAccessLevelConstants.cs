namespace daltaRa.BusinessLayer.User
{
    /// <summary>
    /// IDs of the access levels the program creates its default users with (UserAccessLevel.csv).
    /// </summary>
    public static class UserAccessLevelConstants
    {
        public const int AccessLevel_Operator = 1;
        public const int AccessLevel_Admin = 3;
        public const int AccessLevel_SuperAdmin = 4;
        public const int AccessLevel_Default = 5;
    }

    /// <summary>
    /// The user states UserService sets, by the EnumUserStatus value the login screen reads.
    /// </summary>
    public enum EnumUserState
    {
        STATE_ACTIVE = (int)daltaRa.Common.EnumUserStatus.ActiveUser,
        STATE_PASSWORD_EXPIRED = (int)daltaRa.Common.EnumUserStatus.NewUserNoTmpPassword,
        STATE_TERMINATED = (int)daltaRa.Common.EnumUserStatus.Archived
    }
}
