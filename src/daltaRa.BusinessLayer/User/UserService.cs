/*
 * Manages user accounts through a DbUnitOfWork and reports account creation to the audit trail.
 * NewAccount builds an operator template with an expired-password state, a seven-day expiry and an
 * auto-logoff period of 20. The three Create methods start from that template to seed built-in
 * accounts, and only when an account with that full name is absent. GetUserList hides those
 * built-in accounts and terminated users, and SetDefaultUserStatus turns the default account on or
 * off from a setting. The service owns the unit of work and releases it on Dispose.
 */
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Common;
using daltaRa.Database;
using System;
using System.Linq;
using System.Collections.Generic;
namespace daltaRa.BusinessLayer.User
{

    public class UserService : IUserService, IDisposable
    {
        private DbUnitOfWork _unitOfWork;
        private readonly AuditTrailsService _auditTrailsService;

        public UserService()
        {
            _unitOfWork = new DbUnitOfWork();
            _auditTrailsService = new AuditTrailsService();
        }

        public DbUser NewAccount()
        {
            DbUser user = new DbUser();
            daltaRaDateTime dt = new daltaRaDateTime();

            user.Username = "";
            user.FullName = "";
            user.AccessLevelID = UserAccessLevelConstants.AccessLevel_Operator;
            user.Status = (int)EnumUserState.STATE_PASSWORD_EXPIRED;
            // CreateFutureDate_Days returns text that is parsed back, converted to UTC and stored
            // as ticks, the same form the Create methods use for ExpiryDate.
            user.ExpiryDate = DateTime.Parse(dt.CreateFutureDate_Days(7)).ToUniversalTime().Ticks;
            user.AutoLogOffPeriod = 20;
            user.TemporaryPassword = "";
            return user;
        }
        public void CreateAdminUser()
        {
            // The check uses the full name, not the username, so an existing account whose full
            // name is no longer "Admin" lets a second account be created.
            if (!_unitOfWork.UserRepository.ContainsUserFullName("Admin"))   // check if user already exists
            {
                DbUser user1 = NewAccount();
                user1.Username = "Admin";
                user1.ExpiryDate = DateTime.Parse("1/Jun/5001 11:15:30 AM").ToUniversalTime().Ticks;
                user1.FullName = "Admin";
                user1.AccessLevelID = UserAccessLevelConstants.AccessLevel_Admin;
                // The first admin's temporary password comes from the
                // First_Admin_Temporary_Password setting. The account stays in the
                // expired-password state, with a fixed expiry far in the future.
                user1.TemporaryPassword = _unitOfWork.Settings.GetSingle("First_Admin_Temporary_Password").Value;
                user1.NewPassword = "";
                user1.AutoLogOffPeriod = 10;
                user1.Status = (int)EnumUserState.STATE_PASSWORD_EXPIRED;
                _unitOfWork.UserRepository.Add(user1);
                _unitOfWork.UserRepository.SaveChanges();
                string[] files = { "New Default User: 'Admin' created." };
                _auditTrailsService.ReportAction("Import Record", "Users", EnumAuditEventLabel.AUDIT_MESSAGE_MESSAGES.ToString(), files);
            }
        }

        /// <summary>
        /// Unlike the admin account, this one starts active rather than expired, has a preset
        /// NewPassword and is created with CanList set to false.
        /// </summary>
        public void CreateSuperAdminUser()
        {
            if (!_unitOfWork.UserRepository.ContainsUserFullName("daltaRa Support"))   // check if user already exists
            {
                DbUser user1 = NewAccount();
                user1.Username = "daltaRaSupport";
                user1.ExpiryDate = DateTime.Parse("1/Jun/5001 11:15:30 AM").ToUniversalTime().Ticks;
                user1.FullName = "daltaRa Support";
                user1.AccessLevelID = UserAccessLevelConstants.AccessLevel_SuperAdmin;
                user1.TemporaryPassword = "";
                user1.NewPassword = "SUPPORT_PASSWORD_PLACEHOLDER";
                user1.AutoLogOffPeriod = 10;
                user1.Status = (int)EnumUserState.STATE_ACTIVE;
                user1.CanList = false;
                _unitOfWork.UserRepository.Add(user1);
                _unitOfWork.UserRepository.SaveChanges();
                string[] files = { "New Default User: 'daltaRa Support' created." };
                _auditTrailsService.ReportAction("Import Record", "Users", EnumAuditEventLabel.AUDIT_MESSAGE_MESSAGES.ToString(), files);
            }
        }


        /// <summary>
        /// Gets access level Default and an AutoLogOffPeriod of 0. Whether it stays active is
        /// decided later by SetDefaultUserStatus.
        /// </summary>
        public void CreateDefaultUser()
        {
            if (!_unitOfWork.UserRepository.ContainsUserFullName("Default User"))   // check if user already exists
            {
                DbUser user1 = NewAccount();
                user1.Username = "DefaultUser";
                user1.ExpiryDate = DateTime.Parse("1/Jun/5001 11:15:30 AM").ToUniversalTime().Ticks;
                user1.FullName = "Default User";
                user1.AccessLevelID = UserAccessLevelConstants.AccessLevel_Default;
                user1.TemporaryPassword = "";
                user1.NewPassword = "";
                user1.AutoLogOffPeriod = 0;
                user1.Status = (int)EnumUserState.STATE_ACTIVE;
                _unitOfWork.UserRepository.Add(user1);
                _unitOfWork.UserRepository.SaveChanges();
                string[] files = { "New Default User: 'Default User' created." };
                _auditTrailsService.ReportAction("Import Record", "Users", EnumAuditEventLabel.AUDIT_MESSAGE_MESSAGES.ToString(), files);
            }
        }

        public bool IsAdmin(int accessLevelID)
        {
            // SuperAdmin counts as an administrator as well.
            return (accessLevelID == UserAccessLevelConstants.AccessLevel_Admin || accessLevelID == UserAccessLevelConstants.AccessLevel_SuperAdmin);
        }

        /// <summary>
        /// Titles are compared after trimming both sides, but case-sensitively. No match throws
        /// instead of returning a sentinel value, and a null accessLevelTitle throws on Trim.
        /// </summary>
        public int ReturnPermissionLevel(string accessLevelTitle)
        {
            foreach (var accessLevel in _unitOfWork.UserAccessLevels.GetAll().ToList())
            {
                if (accessLevel.AccessLevelTitle.Trim() == accessLevelTitle.Trim()) return accessLevel.AccessLevelID;
            }
            throw new Exception("Access Level doesn't exist.");
        }

        public List<DbUser> GetUserList()
        {
            List<DbUser> users = new List<DbUser>();

            foreach (var user in _unitOfWork.UserRepository.GetAll())
            {
                // Compared against Username: the support account's username is "daltaRaSupport"
                // and "daltaRa Support" is its full name, so both spellings are excluded.
                const string daltaRaSupport = "daltaRaSupport";
                const string daltaRaSupport2 = "daltaRa Support";
                const string admin = "Admin";

                if (user.Username != daltaRaSupport && user.Username != daltaRaSupport2 && user.Username != admin && user.Username != "DefaultUser" && user.Status != (int)EnumUserState.STATE_TERMINATED)
                {
                    users.Add(user);
                }
            }

            return users;
        }

        public void SetDefaultUserStatus()
        {

            // defaultUser is used without a null check, so the DefaultUser account is expected to
            // exist, as CreateDefaultUser ensures.
            DbUser defaultUser = _unitOfWork.UserRepository.GetSingle("DefaultUser");

            // When the User_Accounts_Access_Levels setting is on, the default account is
            // terminated and the static DefaultUserActive flag is cleared; otherwise both are
            // turned back on. The flag changes before SaveChanges, so it is set even if the save
            // throws.
            if (_unitOfWork.Settings.GetSingle("User_Accounts_Access_Levels").BoolValue)
            {
                defaultUser.Status = (int)EnumUserState.STATE_TERMINATED;
                DefaultUsersConstants.DefaultUserActive = false;
            }
            else
            {
                defaultUser.Status = (int)EnumUserState.STATE_ACTIVE;
                DefaultUsersConstants.DefaultUserActive = true;
            }

            _unitOfWork.UserRepository.SaveChanges();
        }


        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// A second call does nothing because _unitOfWork is set to null after it is disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && _unitOfWork != null)
            {
                _unitOfWork.Dispose();

                _unitOfWork = null;

            }
        }

        #endregion
    }
}
