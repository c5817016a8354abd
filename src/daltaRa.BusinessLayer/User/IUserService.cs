/*
 * Contract for user accounts: creating the built-in accounts, checking access levels and listing
 * users.
 */
using daltaRa.Database;
using System.Collections.Generic;

namespace daltaRa.BusinessLayer.User
{
    public interface IUserService
    {
        DbUser NewAccount();

        void CreateSuperAdminUser();
        void CreateDefaultUser();
        void CreateAdminUser();

        bool IsAdmin(int accessLevelID);

        /// <summary>
        /// Maps an access level title to its numeric permission level.
        /// </summary>
        int ReturnPermissionLevel(string accessLevelTitle);

        List<DbUser> GetUserList();
        void SetDefaultUserStatus();
    }
}
