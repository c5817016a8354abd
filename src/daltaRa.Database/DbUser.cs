/*
 * Maps one row of the User table: identity, dates as tick counts of UTC values, password data,
 * status, and per-user help and logoff settings. It links to DbUserAccessLevel through
 * AccessLevelID. Mapped setters bracket each write with changing and changed notifications.
 * Hashing and matching go through PasswordManager.Instance, with the username passed as the salt.
 * Password fields and the access level carry JsonIgnore, which keeps them out of Newtonsoft.Json
 * output.
 */
using System;
using System.Data.Linq.Mapping;
using System.Data.Linq;
using System.Xml.Serialization;
using TelroLix.Security;
using daltaRa.Common;
using Newtonsoft.Json;
using EnumUserStatus = daltaRa.Database.DbUser.EnumStatus;

namespace daltaRa.Database
{
    [Table(Name = "User")]
    public class DbUser : DbEntityBase
    {
        #region Public Constants

        /// <summary>
        /// Matches the Username property name, and the Username setter raises its notifications
        /// under this name.
        /// </summary>
        public const string PK_USER_NAME = "Username";

        /// <summary>
        /// Values of Status; a new account starts as Created.
        /// </summary>
        public enum EnumStatus
        {
            /// <summary>
            /// These numbers are what the Status column stores, so renumbering a member changes how
            /// existing rows read.
            /// </summary>
            Active = 1,
            Expired = 2,
            Created = 3,
            PasswordReset = 4,
            Suspended = 5,
            Deactivated = 6,
            Creating = 7
        }

        #endregion

        #region Private Member Variables

        /// <summary>
        /// Static, so one flag is shared by every DbUser in the process.
        /// </summary>
        private static bool m_isEncryptedPassword = true;

        /// <summary>
        /// Each date holds DateTime.Ticks of a UTC value, which matches the bigint column type.
        /// </summary>
        private long m_createdDate;
        private long m_expiryDate;
        private long m_lastLoginDate;
        private long m_modifiedDate;
        private string m_password;
        private string m_temporaryPassword;
        private string m_username;
        private string m_imagePath;
        private string m_fullName;
        private int m_accessLevelID;
        private EntityRef<DbUserAccessLevel> m_accessLevel;

        /// <summary>
        /// Plain text waiting to be hashed; while it is non-empty, every read of Password hashes it
        /// again into m_password.
        /// </summary>
        [JsonIgnore]
        public string NewPassword = string.Empty;
        /// <summary>
        /// Public backing fields for the PW_1 to PW_5 columns; writing a field directly skips the
        /// notifications the properties raise.
        /// </summary>
        [JsonIgnore]
        public string m_pW_1 = string.Empty;
        [JsonIgnore]
        public string m_pW_2 = string.Empty;
        [JsonIgnore]
        public string m_pW_3 = string.Empty;
        [JsonIgnore]
        public string m_pW_4 = string.Empty;
        [JsonIgnore]
        public string m_pW_5 = string.Empty;

        /// <summary>
        /// Has no column, so the count lives only in memory for this instance.
        /// </summary>
        private int m_loginAttempts = 0;
        private int m_status = 3;
        private int m_autoLogOffPeriod = 20;
        private bool m_autoPageHelp = false;        // Launch help window automatically
        private int m_helpZoom = 1;          // 1 = 150%
        private int m_helpSize = 2;          // 2 = Normal i.e. 100%
        private bool m_canList = true;       // Whether to show the user in the list or not
        #endregion

        #region Constructors

        /// <summary>
        /// First sets all four dates from the default date string. It then overwrites the creation
        /// date with GetStandardDateString and the expiry date with CreateFutureDate_Days, so only
        /// the last-login and modified dates keep the default. Each string goes through
        /// DateTime.Parse, which follows the current culture, and ToUniversalTime, which treats the
        /// parsed time as local. At UTC+2, a parsed 12:00 is therefore stored as the ticks of 10:00
        /// UTC.
        /// </summary>
        public DbUser()
        {
            DateTime date = System.DateTime.Parse(daltaRaDateTime.DEFAULT_DATE_TIME);
            date = date.ToUniversalTime();
            m_createdDate = date.Ticks;

            date = System.DateTime.Parse(daltaRaDateTime.DEFAULT_DATE_TIME);
            date = date.ToUniversalTime();
            m_expiryDate = date.Ticks;

            date = System.DateTime.Parse(daltaRaDateTime.DEFAULT_DATE_TIME);
            date = date.ToUniversalTime();
            m_lastLoginDate = date.Ticks;

            date = System.DateTime.Parse(daltaRaDateTime.DEFAULT_DATE_TIME);
            date = date.ToUniversalTime();
            m_modifiedDate = date.Ticks;

            m_password = string.Empty;
            m_temporaryPassword = string.Empty;
            m_username = string.Empty;
            m_imagePath = string.Empty;
            m_fullName = string.Empty;
            

            daltaRaDateTime edate = new daltaRaDateTime();
            date = System.DateTime.Parse(edate.GetStandardDateString(false));
            date = date.ToUniversalTime();
            m_createdDate = date.Ticks;

            date = System.DateTime.Parse(edate.CreateFutureDate_Days(7)); // Expiry defaults to seven days ahead.
            date = date.ToUniversalTime();
            m_expiryDate = date.Ticks;

            date = System.DateTime.Parse(daltaRaDateTime.DEFAULT_DATE_TIME);
            date = date.ToUniversalTime();
            m_lastLoginDate = date.Ticks;

            date = System.DateTime.Parse(daltaRaDateTime.DEFAULT_DATE_TIME);
            date = date.ToUniversalTime();
            m_modifiedDate = date.Ticks;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Besides being the primary key, the current username is passed as the salt when a
        /// password hash is made and again to IsPasswordMatch.
        /// </summary>
        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = K_DBTYPE_USER_NAME)]
        public string Username
        {
            get
            {
                return this.m_username;
            }
            set
            {
                this.OnPropertyChanging(PK_USER_NAME);
                this.m_username = value;
                this.RaisePropertyChanged(PK_USER_NAME);
            }
        }

        /// <summary>
        /// Stored as nvarchar(50) through K_DBTYPE_STRING_KEY, which is narrower than the
        /// nvarchar(100) Username.
        /// </summary>
        [Column(DbType = K_DBTYPE_STRING_KEY)]
        public string FullName
        {
            get
            {
                return this.m_fullName;
            }
            set
            {
                this.OnPropertyChanging("FullName");
                this.m_fullName = value;
                this.RaisePropertyChanged("FullName");
            }
        }

        [Column(DbType = K_DALTARA_DATE_TICKS)]
        public long CreatedDate
        {
            get
            {
                return this.m_createdDate;
            }
            set
            {
                this.OnPropertyChanging("CreatedDate");
                this.m_createdDate = value;
                this.RaisePropertyChanged("CreatedDate");
            }
        }

        [Column(DbType = K_DALTARA_DATE_TICKS)]
        public long ExpiryDate
        {
            get
            {
                return this.m_expiryDate;
            }
            set
            {
                this.OnPropertyChanging("ExpiryDate");
                this.m_expiryDate = value;
                this.RaisePropertyChanged("ExpiryDate");
            }
        }

        [Column(DbType = K_DALTARA_DATE_TICKS)]
        public long LastLoginDate
        {
            get
            {
                return this.m_lastLoginDate;
            }
            set
            {
                this.OnPropertyChanging("LastLoginDate");
                this.m_lastLoginDate = value;
                this.RaisePropertyChanged("LastLoginDate");
            }
        }

        [Column(DbType = K_DALTARA_DATE_TICKS)]
        public long ModifiedDate
        {
            get
            {
                return this.m_modifiedDate;
            }
            set
            {
                this.OnPropertyChanging("ModifiedDate");
                this.m_modifiedDate = value;
                this.RaisePropertyChanged("ModifiedDate");
            }
        }

        /// <summary>
        /// Foreign-key value that the AccessLevel association below reads through ThisKey.
        /// </summary>
        [Column(Name = "AccessLevelID")]
        public int AccessLevelID
        {
            get
            {
                return this.m_accessLevelID;
            }
            set
            {
                this.OnPropertyChanging("AccessLevelID");
                this.m_accessLevelID = value;
                this.RaisePropertyChanged("AccessLevelID");
            }
        }

        /// <summary>
        /// Backed by the EntityRef field named in Storage. The getter returns whatever entity the
        /// reference holds; this setter assigns the entity but does not itself write AccessLevelID.
        /// </summary>
        [JsonIgnore]
        [Association(Name = FK_USER_ACCESSLEVEL, Storage = "m_accessLevel", IsForeignKey = true, ThisKey = "AccessLevelID")]
        public DbUserAccessLevel AccessLevel
        {
            get
            {
                return this.m_accessLevel.Entity;
            }
            set
            {
                this.OnPropertyChanging("AccessLevel");
                this.m_accessLevel.Entity = value;
                this.RaisePropertyChanged("AccessLevel");
            }
        }

        /// <summary>
        /// While NewPassword is non-empty, each read hashes it with the current username and stores
        /// the result in m_password without raising notifications; otherwise it returns the stored
        /// value. With NewPassword "abc" and Username "u1", every read returns
        /// GeneratePasswordHash("abc", "u1"), so Username must be set before Password is read.
        /// </summary>
        [Column(DbType = K_DBTYPE_PASSWORD)]
        [JsonIgnore]
        public string Password
        {
            get
            {
                if (NewPassword != string.Empty)
                    m_password = GeneratePasswordHash(NewPassword, m_username);

                return this.m_password;
            }
            set
            {
                this.OnPropertyChanging("Password");
                this.m_password = value;
                this.RaisePropertyChanged("Password");
            }
        }

        /// <summary>
        /// Static pass-through to PasswordManager.Instance, so callers can hash without a DbUser
        /// instance.
        /// </summary>
        public static string GeneratePasswordHash(string PlainTextPassword, string salt)
        {
            return PasswordManager.Instance.GeneratePasswordHash(PlainTextPassword, salt);
        }

        [Column(DbType = K_DBTYPE_PASSWORD)]
        [JsonIgnore]
        public string PW_1
        {
            get
            {
                return this.m_pW_1;
            }
            set
            {
                this.OnPropertyChanging("PW_1");
                this.m_pW_1 = value;
                this.RaisePropertyChanged("PW_1");
            }
        }

        [Column(DbType = K_DBTYPE_PASSWORD)]
        [JsonIgnore]
        public string PW_2
        {
            get
            {
                return this.m_pW_2;
            }
            set
            {
                this.OnPropertyChanging("PW_2");
                this.m_pW_2 = value;
                this.RaisePropertyChanged("PW_2");
            }
        }

        [Column(DbType = K_DBTYPE_PASSWORD)]
        [JsonIgnore]
        public string PW_3
        {
            get
            {
                return this.m_pW_3;
            }
            set
            {
                this.OnPropertyChanging("PW_3");
                this.m_pW_3 = value;
                this.RaisePropertyChanged("PW_3");
            }
        }

        [Column(DbType = K_DBTYPE_PASSWORD)]
        [JsonIgnore]
        public string PW_4
        {
            get
            {
                return this.m_pW_4;
            }
            set
            {
                this.OnPropertyChanging("PW_4");
                this.m_pW_4 = value;
                this.RaisePropertyChanged("PW_4");
            }
        }

        [Column(DbType = K_DBTYPE_PASSWORD)]
        [JsonIgnore]
        public string PW_5
        {
            get
            {
                return this.m_pW_5;
            }
            set
            {
                this.OnPropertyChanging("PW_5");
                this.m_pW_5 = value;
                this.RaisePropertyChanged("PW_5");
            }
        }

        /// <summary>
        /// Has JsonIgnore and no Column, so it is neither serialised nor saved, and its setter
        /// raises no notifications.
        /// </summary>
        [JsonIgnore]
        public int LoginAttempts
        {
            get
            {
                return this.m_loginAttempts;
            }
            set
            {
                this.m_loginAttempts = value;
            }
        }

        /// <summary>
        /// Unlike Password, nothing in this class hashes this value; IsTempPasswordMatch compares
        /// it exactly as stored.
        /// </summary>
        [Column(DbType = K_DBTYPE_PASSWORD)]
        [JsonIgnore]
        public string TemporaryPassword
        {
            get
            {
                return this.m_temporaryPassword;
            }
            set
            {
                this.OnPropertyChanging("TemporaryPassword");
                this.m_temporaryPassword = value;
                this.RaisePropertyChanged("TemporaryPassword");
            }
        }

        /// <summary>
        /// Passes the plain password, this user's username and the stored hash to PasswordManager.
        /// It reads m_password directly, so a pending NewPassword is not applied first.
        /// </summary>
        public bool IsPasswordMatch(string password)
        {
            return PasswordManager.Instance.IsPasswordMatch(password, m_username, m_password);
        }

        public bool IsTempPasswordMatch(string tempPassword)
        {
            return (tempPassword == this.m_temporaryPassword);
        }

        [JsonIgnore]
        public static bool IsEncryptedPassword
        {
            get
            {
                return (m_isEncryptedPassword);
            }
            set
            {
                m_isEncryptedPassword = value;
            }
        }

        /// <summary>
        /// Casts the stored int to EnumStatus and returns its name. A value outside 1 to 7 prints
        /// as its digits, so 2 gives "Expired" and 9 gives "9".
        /// </summary>
        [JsonIgnore]
        public string StatusToString
        {
            get
            {
                return ((EnumUserStatus)m_status).ToString();
            }
        }

        /// <summary>
        /// Stored as a plain int with no range check, so any integer can be saved.
        /// </summary>
        [Column]
        public int Status
        {
            get
            {
                return (m_status);
            }
            set
            {
                this.OnPropertyChanging("Status");
                m_status = value;
                this.RaisePropertyChanged("Status");
            }
        }

        [Column]
        public int AutoLogOffPeriod
        {
            get
            {
                return (this.m_autoLogOffPeriod);
            }
            set
            {
                this.OnPropertyChanging("AutoLogOffPeriod");
                this.m_autoLogOffPeriod = value;
                this.RaisePropertyChanged("AutoLogOffPeriod");
            }
        }

        [Column]
        public bool AutoPageHelp
        {
            get
            {
                return (this.m_autoPageHelp);
            }
            set
            {
                this.OnPropertyChanging("AutoPageHelp");
                this.m_autoPageHelp = value;
                this.RaisePropertyChanged("AutoPageHelp");
            }
        }

        [Column]
        public int HelpZoom
        {
            get
            {
                return (this.m_helpZoom);
            }
            set
            {
                this.OnPropertyChanging("HelpZoom");
                this.m_helpZoom = value;
                this.RaisePropertyChanged("HelpZoom");
            }
        }

        [Column]
        public int HelpSize
        {
            get
            {
                return (this.m_helpSize);
            }
            set
            {
                this.OnPropertyChanging("HelpSize");
                this.m_helpSize = value;
                this.RaisePropertyChanged("HelpSize");
            }
        }

        [Column]
        public bool CanList
        {
            get
            {
                return (this.m_canList);
            }
            set
            {
                this.OnPropertyChanging("CanList");
                this.m_canList = value;
                this.RaisePropertyChanged("CanList");
            }
        }

        [Column]
        public string ImagePath
        {
            get
            {
                return this.m_imagePath;
            }
            set
            {
                this.OnPropertyChanging("ImagePath");
                this.m_imagePath = value;
                this.RaisePropertyChanged("ImagePath");
            }
        }


        #endregion

        #region Public Functions

        /// <summary>
        /// Plain string equality with the stored field, unlike IsPasswordMatch, which goes through
        /// PasswordManager; a pending NewPassword is not applied.
        /// </summary>
        public bool CheckPassword(string value)
        {
            return (m_password == value);
        }

        /// <summary>
        /// Returns the field directly, skipping the hashing the Password getter can perform.
        /// </summary>
        public string GetPassword()
        {
            return m_password;
        }

        /// <summary>
        /// Leaves out every password field; HasChanges is an inherited member.
        /// </summary>
        public override string ToString()
        {
            return string.Format("Username={0}, FullName={1}, HasChanges={2}", this.m_username, this.m_fullName, this.HasChanges);
        }

        #endregion

    }
}
