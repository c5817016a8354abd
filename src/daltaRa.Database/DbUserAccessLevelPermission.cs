/*
 * Maps one UserAccessLevelPermission row, which ties an access level to a permission and holds a
 * granted Value and a Locked flag. Each setter calls OnPropertyChanging before the assignment and
 * RaisePropertyChanged after it. Both foreign key columns, AccessLevelID and PermissionID, are
 * paired with an EntityRef-backed navigation property, and JSON serialization skips those
 * properties.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;
using Newtonsoft.Json;
using daltaRa.Common;
using daltaRa.Database.Permissions;

namespace daltaRa.Database
{
    [Table(Name = "UserAccessLevelPermission")] // warning. Removing Table attribute will lead to mapping issues with ORM
    public class DbUserAccessLevelPermission : DbEntityBase
    {
        private int _userAccessLevelPermissionID;
        private int _accessLevelID;
        /// <summary>
        /// Named as Storage in the association, so LINQ to SQL reads and writes this field directly
        /// and does not go through the AccessLevel setter.
        /// </summary>
        private EntityRef<DbUserAccessLevel> _accessLevel;
        private string _permissionID;
        private EntityRef<DbPermission> _permission;
        private bool _value;
        private bool _locked;

        #region DataContext Implementations

        /// <summary>
        /// The database generates the key, and LINQ to SQL reads the new value back after an insert
        /// is submitted.
        /// </summary>
        [Column(IsPrimaryKey = true, IsDbGenerated = true)]
        public int UserAccessLevelPermissionID
        {
            get { return _userAccessLevelPermissionID; }
            set
            {
                OnPropertyChanging("UserAccessLevelPermissionID");
                _userAccessLevelPermissionID = value; 
                RaisePropertyChanged("UserAccessLevelPermissionID"); 
            }
        }

        /// <summary>
        /// Must match the AccessLevelID of the related DbUserAccessLevel, because the association
        /// joins on this column.
        /// </summary>
        [Column(Name = "AccessLevelID")]
        public int AccessLevelID
        {
            get { return _accessLevelID; }
            set { OnPropertyChanging("AccessLevelID"); _accessLevelID = value; RaisePropertyChanged("AccessLevelID"); }
        }

        /// <summary>
        /// Keeps the related access level out of JSON output, so only AccessLevelID is serialized.
        /// The association declares a cascading delete from the access level.
        /// </summary>
        [JsonIgnore]
        [Association(Name = "FK_UserAccessLevelPermission_AccessLevel", Storage = "_accessLevel", IsForeignKey = true, DeleteRule = "Cascade", ThisKey = "AccessLevelID", OtherKey = "AccessLevelID" )]
        public DbUserAccessLevel AccessLevel
        {
            get{ return _accessLevel.Entity; }
            set{ OnPropertyChanging("AccessLevel"); _accessLevel.Entity = value; RaisePropertyChanged("AccessLevel"); }
        }

        [Column]
        public string PermissionID
        {
            get { return _permissionID; }
            set { OnPropertyChanging("PermissionID"); _permissionID = value; RaisePropertyChanged("PermissionID"); }
        }

        /// <summary>
        /// Joins PermissionID to DbPermission.PermissionID, and JSON output carries only the ID
        /// string.
        /// </summary>
        [JsonIgnore]
        [Association(Name="FK_UserAccessLevelPermission_Permission", Storage = "_permission", IsForeignKey = true, DeleteRule = "Cascade", ThisKey = "PermissionID", OtherKey = "PermissionID")]
        // warning. EntityRef is needed by ORM.
        public DbPermission Permission
        {
            get { return _permission.Entity; }
            set{ OnPropertyChanging("Permission"); _permission.Entity = value; RaisePropertyChanged("Permission"); }
        }

        /// <summary>
        /// The grant flag that GetUserAccessLevelPermissionValue returns when a row is found.
        /// </summary>
        [Column]
        public bool Value
        {
            get { return _value; }
            set { OnPropertyChanging("Value"); _value = value; RaisePropertyChanged("Value"); }
        }

        [Column]
        public bool Locked
        {
            get { return _locked; }
            set { OnPropertyChanging("Locked"); _locked = value; RaisePropertyChanged("Locked"); }
        }

        #endregion

    }
}
