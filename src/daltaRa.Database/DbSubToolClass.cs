using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Linq;
using Newtonsoft.Json;
using TelroLix.Core;
using daltaRa.Common;

namespace daltaRa.Database
{
    /// <summary>
    /// Repository of the sub-tool classes (tips, needles, filters a tool picks up), keyed by
    /// SubToolClassID; the classes are imported from SubToolClasses.csv.
    /// </summary>
    public class DbSubToolClassRepository : RepositoryBase<DbSubToolClass>
    {
        public DbSubToolClassRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        public override bool Contains(string subToolClassID)
        {
            return Count(c => c.SubToolClassID == subToolClassID) > 0;
        }

        public override bool Contains(DbSubToolClass item)
        {
            return Contains(item.SubToolClassID);
        }

        public override DbSubToolClass GetSingle(string subToolClassID)
        {
            return GetSingle(subToolClassID, false);
        }

        public override DbSubToolClass GetSingle(string subToolClassID, bool throwException)
        {
            if (Contains(subToolClassID))
                return base.GetSingle(c => c.SubToolClassID == subToolClassID);

            if (throwException)
                throw new DbException(string.Format("SubToolClassID '{0}' not found", subToolClassID));

            return null;
        }

        /// <summary>
        /// The descriptions of the sub-tool classes of one type, e.g. the type a rack class names
        /// in its volume range as "&lt;SPERACK&gt;", for the user to pick from.
        /// </summary>
        public List<string> DescritpionList(string type)
        {
            return SelectBy(c => c.IsType(type)).Select(c => c.Description).ToList();
        }

        /// <summary>
        /// The sub-tool class picked from DescritpionList by its description, or null.
        /// </summary>
        public DbSubToolClass SubToolClasses_byDescription(string description)
        {
            return SelectByExp(c => c.Description == description).FirstOrDefault();
        }
    }

    /// <summary>
    /// One sub-tool class in the SubToolClasses table: its lengths, volume and wash type. Its
    /// parameters are linked by SubToolClassID.
    /// </summary>
    [Table(Name = "SubToolClasses")]
    public class DbSubToolClass : DbEntityBase
    {
        public const string PK_SUB_TOOL_CLASS_ID = "SubToolClassID";

        private string m_subToolClassID;
        private bool m_canAspirate;
        private string m_description = string.Empty;
        private string m_icon = string.Empty;
        private float m_subToolLength;
        private float m_subToolConnectorLength;
        private float m_needleLength;
        private float m_needleID;
        private float m_plungerLength;
        private float m_plungerCoefficient = -1;
        private int m_maxVolume;
        private string m_reOrder = string.Empty;
        private int m_pickupZ = -1;
        private string m_type = string.Empty;
        private float m_installedHeight;
        private float m_diameter;
        private EnumWashType m_washType;
        private string m_version = "0";
        private string m_signature = string.Empty;
        private EntitySet<DbSubToolParameter> m_parameters = new EntitySet<DbSubToolParameter>();

        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = K_DBTYPE_STRING_KEY)]
        public string SubToolClassID
        {
            get { return m_subToolClassID; }
            set
            {
                OnPropertyChanging(PK_SUB_TOOL_CLASS_ID);
                m_subToolClassID = value;
                RaisePropertyChanged(PK_SUB_TOOL_CLASS_ID);
            }
        }

        [Column]
        public bool CanAspirate
        {
            get { return m_canAspirate; }
            set
            {
                OnPropertyChanging("CanAspirate");
                m_canAspirate = value;
                RaisePropertyChanged("CanAspirate");
            }
        }

        [Column(DbType = K_DBTYPE_STRING)]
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

        [Column(DbType = K_DBTYPE_ICON)]
        public string Icon
        {
            get { return m_icon; }
            set
            {
                OnPropertyChanging("Icon");
                m_icon = value;
                RaisePropertyChanged("Icon");
            }
        }

        [JsonIgnore]
        public string IconFullPath
        {
            get { return string.IsNullOrEmpty(m_icon) ? string.Empty : System.IO.Path.Combine(daltaRaSpecialFolders.SubToolImagesFolder, m_icon); }
        }

        [Column]
        public float SubToolLength
        {
            get { return m_subToolLength; }
            set
            {
                OnPropertyChanging("SubToolLength");
                m_subToolLength = value;
                RaisePropertyChanged("SubToolLength");
            }
        }

        /// <summary>
        /// The length in use while the sub-tool is the active one; CommandBase sets it from
        /// SubToolLength. Not stored.
        /// </summary>
        [JsonIgnore]
        public float Length { get; set; }

        [Column]
        public float SubToolConnectorLength
        {
            get { return m_subToolConnectorLength; }
            set
            {
                OnPropertyChanging("SubToolConnectorLength");
                m_subToolConnectorLength = value;
                RaisePropertyChanged("SubToolConnectorLength");
            }
        }

        [JsonIgnore]
        public float AdjustedConnectorLength { get; set; }

        /// <summary>
        /// What the sub-tool adds to the length of the tool it is on: its length below the
        /// connector, with or without its needle.
        /// </summary>
        public float AdjustedSubToolLength(bool withNeedle)
        {
            float length = SubToolLength - SubToolConnectorLength;
            return withNeedle ? length : length - NeedleLength;
        }

        [Column]
        public float NeedleLength
        {
            get { return m_needleLength; }
            set
            {
                OnPropertyChanging("NeedleLength");
                m_needleLength = value;
                RaisePropertyChanged("NeedleLength");
            }
        }

        [Column]
        public float NeedleID
        {
            get { return m_needleID; }
            set
            {
                OnPropertyChanging("NeedleID");
                m_needleID = value;
                RaisePropertyChanged("NeedleID");
            }
        }

        [Column]
        public float PlungerLength
        {
            get { return m_plungerLength; }
            set
            {
                OnPropertyChanging("PlungerLength");
                m_plungerLength = value;
                RaisePropertyChanged("PlungerLength");
            }
        }

        [Column]
        public float PlungerCoefficient
        {
            get { return m_plungerCoefficient; }
            set
            {
                OnPropertyChanging("PlungerCoefficient");
                m_plungerCoefficient = value;
                RaisePropertyChanged("PlungerCoefficient");
            }
        }

        [Column]
        public int MaxVolume
        {
            get { return m_maxVolume; }
            set
            {
                OnPropertyChanging("MaxVolume");
                m_maxVolume = value;
                RaisePropertyChanged("MaxVolume");
            }
        }

        [Column(DbType = K_DBTYPE_DESC)]
        public string ReOrder
        {
            get { return m_reOrder; }
            set
            {
                OnPropertyChanging("ReOrder");
                m_reOrder = value;
                RaisePropertyChanged("ReOrder");
            }
        }

        [Column]
        public int PickupZ
        {
            get { return m_pickupZ; }
            set
            {
                OnPropertyChanging("PickupZ");
                m_pickupZ = value;
                RaisePropertyChanged("PickupZ");
            }
        }

        /// <summary>
        /// The kind of rack the sub-tool sits in, as rack classes name it, e.g. "SPERACK".
        /// </summary>
        [Column(DbType = K_DBTYPE_STRING_KEY)]
        public string Type
        {
            get { return m_type; }
            set
            {
                OnPropertyChanging("Type");
                m_type = value;
                RaisePropertyChanged("Type");
            }
        }

        /// <summary>
        /// How far the sub-tool stands above its rack; added to the rack height for the object
        /// height.
        /// </summary>
        /// <summary>
        /// True when Type, a comma list, names the given type; case is ignored.
        /// </summary>
        public bool IsType(string type)
        {
            return m_type.Split(',').Any(t => string.Equals(t.Trim(), type.Trim(), StringComparison.OrdinalIgnoreCase));
        }

        [Column]
        public float InstalledHeight
        {
            get { return m_installedHeight; }
            set
            {
                OnPropertyChanging("InstalledHeight");
                m_installedHeight = value;
                RaisePropertyChanged("InstalledHeight");
            }
        }

        [Column]
        public float Diameter
        {
            get { return m_diameter; }
            set
            {
                OnPropertyChanging("Diameter");
                m_diameter = value;
                RaisePropertyChanged("Diameter");
            }
        }

        [Column]
        public EnumWashType WashType
        {
            get { return m_washType; }
            set
            {
                OnPropertyChanging("WashType");
                m_washType = value;
                RaisePropertyChanged("WashType");
            }
        }

        [Column(DbType = K_DBTYPE_VERSION)]
        public string Version
        {
            get { return m_version; }
            set
            {
                OnPropertyChanging("Version");
                m_version = value;
                RaisePropertyChanged("Version");
            }
        }

        public string Signature
        {
            get { return m_signature; }
            set
            {
                OnPropertyChanging("Signature");
                m_signature = value;
                RaisePropertyChanged("Signature");
            }
        }

        [JsonIgnore]
        [Association(Name = FK_SUBTOOL_CLASS_PARAMETERS, Storage = "m_parameters", DeleteRule = "Cascade", ThisKey = "SubToolClassID", OtherKey = "SubToolClassID")]
        public EntitySet<DbSubToolParameter> Parameters
        {
            get { return m_parameters; }
            set { m_parameters.Assign(value); }
        }

        public override string ToString()
        {
            return string.Format("SubToolClassID={0}, Description={1}", m_subToolClassID, m_description);
        }
    }

    public class DbSubToolParameterRepository : RepositoryBase<DbSubToolParameter>
    {
        public DbSubToolParameterRepository(DataContext dataContext) : base(dataContext, "")
        {
        }
    }

    /// <summary>
    /// One named value of a sub-tool class, in the SubToolParameters table.
    /// </summary>
    [Table(Name = "SubToolParameters")]
    public class DbSubToolParameter : DbEntityBase
    {
        public const string PK_SUB_TOOL_PARAMETER_ID = "SubToolParameterID";

        private string m_subToolParameterID;
        private string m_subToolClassID;
        private string m_name = string.Empty;
        private string m_value = string.Empty;

        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = K_DBTYPE_STRING_KEY)]
        public string SubToolParameterID
        {
            get { return m_subToolParameterID; }
            set
            {
                OnPropertyChanging(PK_SUB_TOOL_PARAMETER_ID);
                m_subToolParameterID = value;
                RaisePropertyChanged(PK_SUB_TOOL_PARAMETER_ID);
            }
        }

        [Column(DbType = K_DBTYPE_STRING_KEY, CanBeNull = true)]
        public string SubToolClassID
        {
            get { return m_subToolClassID; }
            set
            {
                OnPropertyChanging("SubToolClassID");
                m_subToolClassID = value;
                RaisePropertyChanged("SubToolClassID");
            }
        }

        [Column(DbType = K_DBTYPE_STRING)]
        public string Name
        {
            get { return m_name; }
            set
            {
                OnPropertyChanging("Name");
                m_name = value;
                RaisePropertyChanged("Name");
            }
        }

        [Column(DbType = K_DBTYPE_STRING)]
        public string Value
        {
            get { return m_value; }
            set
            {
                OnPropertyChanging("Value");
                m_value = value;
                RaisePropertyChanged("Value");
            }
        }

        public override string ToString()
        {
            return string.Format("Name={0}, Value={1}", m_name, m_value);
        }
    }
}
