/*
 * LINQ to SQL entity for the AccessoryClasses table, keyed by ClassID and holding free-text
 * Description, CommsType and Config columns. It is tied by ClassID to one DbRackClass and to the
 * set of DbAccessory rows that share the same ClassID. Setters raise change notifications around
 * each assignment.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;
using daltaRa.Common;
using System.ComponentModel;
using Newtonsoft.Json;

namespace daltaRa.Database
{
    [Table(Name = "AccessoryClasses")]
    public class DbAccessoryClass : DbEntityBase
    {
        public DbAccessoryClass()
        {
        }
      
        /// <summary>
        /// Returns a blank instance whose strings are all string.Empty. ClassID is not
        /// database-generated, so it must be set before insert.
        /// </summary>
        public static DbAccessoryClass Create()
        { 

            return new DbAccessoryClass() 
            {
            };
        }

        string m_ClassID = string.Empty;
        public const string PK_ACCESSORY_CLASS_ID = "ClassID";

        [Column(Name="ClassID", IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
        public string ClassID
        {
            get { return m_ClassID; }
            set
            {
                OnPropertyChanging(PK_ACCESSORY_CLASS_ID);
                m_ClassID = value;
                RaisePropertyChanged(PK_ACCESSORY_CLASS_ID);
            }
        }

        string m_description = string.Empty;
        [Column(DbType = "nvarchar(200)")]
        public string Description
        {
            get { return m_description; }
            set
            {
                OnPropertyChanging("Description");
                m_description = value;
                RaisePropertyChanged("Description");
            }
        }
      
        string m_commsType = string.Empty;
        [Column(DbType = "nvarchar(200)")]
        public string CommsType
        {
            get { return m_commsType; }
            set
            {
                OnPropertyChanging("CommsType");
                m_commsType = value;
                RaisePropertyChanged("CommsType");
            }
        }
        string m_config = string.Empty;
        [Column(DbType = "nvarchar(200)")]
        public string Config
        {
            get { return m_config; }
            set
            {
                OnPropertyChanging("Config");
                m_config = value;
                RaisePropertyChanged("Config");
            }
        }

        /// <summary>
        /// Both sides join on a column named ClassID, so a rack class is found only when its
        /// ClassID equals this one.
        /// </summary>
        EntityRef<DbRackClass> m_rackClass;
        [JsonIgnore]
        [Association(Name = "FK_AccessoryClass_RackClass", Storage = "m_rackClass", IsForeignKey = true, DeleteRule = "Cascade", ThisKey = "ClassID", OtherKey = "ClassID")]
        public DbRackClass RackClass
        {
            get
            {
                return this.m_rackClass.Entity;
            }
            set
            {
                OnPropertyChanging("RackClass");
                m_rackClass.Entity = value;
                RaisePropertyChanged("RackClass");
            }
        }

        /// <summary>
        /// The reverse side of DbAccessory.AccessoryClass. It holds every accessory whose ClassID
        /// equals this class's ClassID.
        /// </summary>
        EntitySet<DbAccessory> m_accessories = new EntitySet<DbAccessory>();
        [Association(Name = "FK_RackClass_Racks", Storage = "m_accessories", ThisKey = "ClassID", DeleteRule = "Cascade", OtherKey = "ClassID")]
        [JsonIgnore]
        public EntitySet<DbAccessory> Accessory
        {
            get
            {
                return m_accessories;
            }
            set
            {
                // Assign copies the given items into the existing EntitySet, so the field keeps
                // the same tracked collection object.
                m_accessories.Assign(value);
            }
        }


    }
}
