/*
 * Maps the UserAccessLevel table for LINQ to SQL. Each mapped setter signals the change before and
 * after assigning its field, and an association exposes the level's permission rows linked by
 * AccessLevelID. CreatedDate fills itself with the current UTC tick count on first read when it
 * holds zero.
 */
namespace daltaRa.Database
{
    using System.Data.Linq.Mapping;
    using System.Data.Linq;
    using System;
    using System.Data.Linq.SqlClient;
    using Newtonsoft.Json;


    [global::System.Data.Linq.Mapping.TableAttribute(Name="UserAccessLevel")]
    public class DbUserAccessLevel : DbEntityBase
    {
        /// <summary>
        /// Has no Column attribute, so it is neither read from nor written to the table.
        /// </summary>
        public bool isUsed;
        private int m_accessLevelID;
        private string m_accessLevelTitle;
        private string m_accessLevelDescription;
        private long m_createdDate;
        private bool m_visible = true;
        private EntitySet<DbUserAccessLevelPermission> _userAccessLevelPermission = new EntitySet<DbUserAccessLevelPermission>();

        #region Constructor
        public DbUserAccessLevel()
        {

        }
        #endregion
        #region propperty
        /// <summary>
        /// Primary key supplied by the caller, not generated by the database, so a unique
        /// AccessLevelID must be set before insert. OnPropertyChanging runs before the field
        /// changes and RaisePropertyChanged runs after it.
        /// </summary>
        [global::System.Data.Linq.Mapping.ColumnAttribute(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false)]
        public int AccessLevelID
        {
            get
            {
                return this.m_accessLevelID;
            }
            set
            {
                this.OnPropertyChanging(PK_ACCESS_LEVEL_ID);
                this.m_accessLevelID = value;
                base.RaisePropertyChanged(PK_ACCESS_LEVEL_ID);
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public string AccessLevelTitle
        {
            get
            {
                return this.m_accessLevelTitle;
            }
            set
            {
                this.OnPropertyChanging("AccessLevelTitle");
                this.m_accessLevelTitle = value;
                base.RaisePropertyChanged("AccessLevelTitle");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public string AccessLevelDescription
        {
            get
            {
                return this.m_accessLevelDescription;
            }
            set
            {
                this.OnPropertyChanging("AccessLevelDescription");
                this.m_accessLevelDescription = value;
                base.RaisePropertyChanged("AccessLevelDescription");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public long CreatedDate
        {
            get
            {
                // A zero, whether never set or read from a row, is replaced on the first get by
                // DateTime.UtcNow.Ticks, counted in 100-nanosecond units (one second is
                // 10,000,000). This assignment bypasses the setter's change notifications.
                if (m_createdDate == 0)
                {
                    m_createdDate = DateTime.UtcNow.Ticks;
                }
                return this.m_createdDate;
            }
            set
            {
                this.OnPropertyChanging("CreatedDate");
                this.m_createdDate = value;
                base.RaisePropertyChanged("CreatedDate");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public bool Visible
        {
            get
            {
                return this.m_visible;
            }
            set
            {
                this.OnPropertyChanging("Visible");
                this.m_visible = value;
                base.RaisePropertyChanged("Visible");
            }
        }

        /// <summary>
        /// Holds the DbUserAccessLevelPermission rows whose AccessLevelID matches this level's.
        /// JsonIgnore keeps them out of Newtonsoft.Json output.
        /// </summary>
        [global::System.Data.Linq.Mapping.AssociationAttribute(Name = "FK_UserAccessLevelPermission_AccessLevel", Storage = "_userAccessLevelPermission", DeleteRule = "Cascade", ThisKey = "AccessLevelID", OtherKey = "AccessLevelID")]
        [JsonIgnore]
        public EntitySet<DbUserAccessLevelPermission> UserAccessLevelPermission
        {
            get
            {
                return this._userAccessLevelPermission;
            }
            set
            {
                // Assign replaces the contents of the existing EntitySet instead of swapping the
                // reference.
                this._userAccessLevelPermission.Assign(value);
            }
        }
        #endregion
        public const string K_VERSION_ID = "VersionID";
 
        /// <summary>
        /// Holds the AccessLevelID property name that the AccessLevelID setter passes in both
        /// change notifications.
        /// </summary>
        public const string PK_ACCESS_LEVEL_ID = "AccessLevelID";
    }
}
