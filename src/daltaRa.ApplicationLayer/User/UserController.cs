/*
 * Forwards user account work to an injected IUserService: building a new account object, creating
 * super-admin, admin and default users, checking admin rights, mapping access-level titles to
 * permission numbers, listing users and setting the default user status.
 */
using System.Collections.Generic;
using daltaRa.Database;
using daltaRa.BusinessLayer.User;

namespace daltaRa.ApplicationLayer.User
{
    public class UserController
    {
        private readonly IUserService _userService;

        /// <summary>
        /// The parameter name differs from the field, but this is the single service every method
        /// uses.
        /// </summary>
        public UserController(IUserService defaultUsersService)
        {
            _userService = defaultUsersService;
        }

        public DbUser NewAccount()
        {
            return _userService.NewAccount();
        }

        public void CreateSuperAdminUser()
        {
            _userService.CreateSuperAdminUser();
        }

        public void CreateDefaultUser()
        {
            _userService.CreateDefaultUser();
        }

        public void CreateAdminUser()
        {
            _userService.CreateAdminUser();
        }

        /// <summary>
        /// Works from a numeric access-level ID, while ReturnPermissionLevel goes from a title to a
        /// number; both answers come from the service.
        /// </summary>
        public bool IsAdmin(int accessLevelID)
        {
            return _userService.IsAdmin(accessLevelID);
        }

        public int ReturnPermissionLevel(string accessLevelTitle)
        {
            return _userService.ReturnPermissionLevel(accessLevelTitle);
        }

        public List<DbUser> GetUserList()
        {
            return _userService.GetUserList();
        }

        public void SetDefaultUserStatus()
        {
            _userService.SetDefaultUserStatus();
        }
    }
}
