using System.Collections.Generic;
using daltaRa.ApplicationLayer.User;
using daltaRa.Database;
using daltaRa.BusinessLayer.User;

namespace daltaRa.PresentationLayer.Models
{
    /// <summary>
    /// Static pass-through to one shared user controller; every account and permission rule lives
    /// in the controller.
    /// </summary>
    public class UserModel
    {
        #region Private Members

        /// <summary>
        /// A single controller is created once and reused by every static call.
        /// </summary>
        private static readonly UserController _userController = new UserController(new UserService());


        #endregion Private Members
        
        /// <summary>
        /// Method Creates A New User
        /// </summary>
        /// <returns></returns>
        public static DbUser NewAccount()
        {
            return _userController.NewAccount();
        }

        /// <summary>
        /// Create Super Admin User Account
        /// </summary>
        public static void CreateSuperAdminUser()
        {
            _userController.CreateSuperAdminUser();
        }

        /// <summary>
        /// Create Default User Account
        /// </summary>
        public static void CreateDefaultUser()
        {
            _userController.CreateDefaultUser();
        }

        /// <summary>
        /// Create Adminstrator User
        /// </summary>
        public static void CreateAdminUser()
        {
            _userController.CreateAdminUser();
        }

        /// <summary>
        /// Is Admin
        /// </summary>
        /// <param name="accessLevelID"></param>
        /// <returns></returns>
        public static bool IsAdmin(int accessLevelID)
        {
            // Delegates the admin check for an access level ID to the controller.
            return _userController.IsAdmin(accessLevelID);
        }

        /// <summary>
        /// Return Permission Level
        /// </summary>
        /// <param name="accessLevelTitle"></param>
        /// <returns></returns>
        public static int ReturnPermissionLevel(string accessLevelTitle)
        {
            // Maps an access level title to its numeric permission level through the controller.
            return _userController.ReturnPermissionLevel(accessLevelTitle);
        }

        /// <summary>
        /// Get User List
        /// </summary>
        /// <returns></returns>
        public static List<DbUser> GetUserList()
        {
            return _userController.GetUserList();
        }
       
        /// <summary>
        /// Delegates setting the default user's status to the controller.
        /// </summary>
        public static void SetDefaultUserStatus()
        {
            _userController.SetDefaultUserStatus();
        }
    }
}
