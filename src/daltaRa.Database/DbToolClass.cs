/*
 * Maps tool classes to the ToolClasses table and provides a repository over DbTool rows, both
 * through LINQ to SQL. DbToolRepository answers existence, lookup and listing queries on tools by
 * ID, serial number, class and registration state. It often checks existence first, so a missing
 * match returns null or throws DbException. DbToolClass is the mapped class row: its setters raise
 * change notifications for the data context, and it owns a cascading set of DbToolParameter rows.
 * Several of its read-only properties derive tool kind and coefficients from the ToolType enum
 * name and the stored lengths and volume.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Drawing;
using System.Linq;
using Newtonsoft.Json;
using TelroLix.Core;
using daltaRa.Common;

namespace daltaRa.Database
{
    public class DbToolRepository : RepositoryBase<DbTool>
    {
        #region Construction

        public DbToolRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        #endregion Construction

        #region Public methods to add, remove, select

        public override Boolean Contains(String toolID)
        {
            try
            {
                // Count runs as a database query; if it throws, the catch scans every tool in
                // memory and compares ToolID there.
                return Count(c => c.ToolID == toolID) > 0;
            }
            catch
            {
                foreach (DbTool each in GetAll())
                {
                    if (each.ToolID == toolID)
                        return true;
                }
                return false;
            }
        }

        public override Boolean Contains(DbTool item)
        {
            // Only ToolID is compared, so any instance carrying the same key counts as contained.
            return Contains(item.ToolID);
        }

        public IQueryable<DbTool> SelectInstalledTools()
        {
            // Keeps only tools that are both installed and registered, ordered by ParkPosition;
            // the query stays deferred until enumerated.
            return SelectBy(c => c.IsInstalled && c.IsRegistered)
              .OrderBy(c => c.ParkPosition);
        }

        public IQueryable<DbTool> SelectRegisteredTools()
        {
            // The last OrderBy, on ToolClassID, sets the primary order of the result.
            return SelectBy(c => c.IsRegistered).OrderBy(c => c.Name).OrderBy(c => c.ToolClassID);
        }

        public override DbTool GetSingle(String toolID, Boolean throwException)
        {
            // A known ID goes to the predicate lookup; otherwise throwException chooses between a
            // DbException naming the ID and a null result.
            if (Contains(toolID))
                return GetSingle(c => c.ToolID == toolID);

            if (throwException)
                throw new DbException(String.Format("ToolID '{0}' not found", toolID));

            return null;
        }

        public override DbTool GetSingle(String toolID)
        {
            // This form passes false, so a missing ID returns null rather than throwing
            // DbException.
            return GetSingle(toolID, false);
        }

        /// <summary>
        /// These checks count matching rows in the database and report whether any exist; unlike
        /// Contains, they have no in-memory fallback if the query fails.
        /// </summary>
        public Boolean ContainsSerialNo(String serialNo)
        {
            return Count(c => c.SerialNo == serialNo) > 0;
        }

        public Boolean ContainsToolClass(String toolClass)
        {
            return Count(c => c.ToolClassID == toolClass) > 0;
        }

        public Boolean ContainsRegisteredSerialNo(String serialNo)
        {
            return Count(c => c.SerialNo == serialNo && c.IsRegistered == true) > 0;
        }

        public String ConvertToToolID(String serialNo)
        {
            // Returns the serial number itself as the tool ID when some tool has it, and an empty
            // string otherwise.
            if (!ContainsSerialNo(serialNo))
                return string.Empty;

            return serialNo;
        }

        public Boolean ContainsToolType(ToolData.EnumToolType toolType)
        {
            // Follows each tool's ToolClass association to compare its ToolType.
            return Count(c => c.ToolClass.ToolType == toolType) > 0;
        }

        public IEnumerable<DbTool> GetAllByWFIDAndPartialName(String toolClassID, String nameSubString)
        {
            // Filters straight on Table with no existence check; Name.Contains becomes a substring
            // match in the query, and nothing runs until the result is enumerated.
            return Table.Where(c => c.ToolClassID == toolClassID && c.Name.Contains(nameSubString));
        }

        public DbTool GetToolByToolClassIDAndSN(string toolClassID, string toolSN)
        {
            // Matches on both class and serial number, leaving the behaviour for no match or
            // several matches to the inherited GetSingle.
            return GetSingle(c => c.ToolClassID == toolClassID && c.SerialNo == toolSN);
        }

        #endregion Public methods to add, delete, select

        #region Public methods to search

        /// <summary>
        /// Tries to locate a tool using its serial number. 
        /// </summary>
        /// <param name="serialNo"></param>
        /// <returns>Returns null if unable to locate the tool.</returns>
        public IQueryable<DbTool> SelectBySerialNo(String serialNo, Boolean throwException)
        {
            // Returns null rather than an empty query when no tool has the serial number; a found
            // serial gives a deferred query.
            if (ContainsSerialNo(serialNo))
                return SelectByExp(c => c.SerialNo == serialNo);

            return null;
        }

        public List<DbTool> SelectByToolClass(String toolClass, Boolean throwException)
        {
            // Returns null, not an empty list, when no tool has the class; otherwise the matches
            // are loaded into a list at once.
            if (ContainsToolClass(toolClass))
                return SelectByExp(c => c.ToolClassID == toolClass).ToList();

            return null;
        }

        public DbTool GetLastUsedTool()
        {
            // Only the single most recent tool by LastUsed is considered; an empty table gives
            // null.
            DbTool lastToolUsed = Table.OrderByDescending(c => c.LastUsed).FirstOrDefault();
            // If that tool's serial number contains '#', null is returned; the next most recent
            // tool is not tried.
            if (lastToolUsed != null && !lastToolUsed.SerialNo.Contains("#"))
                return lastToolUsed;

            return null;
        }

        #endregion Public methods to search
    }

    [Table(Name = "ToolClasses")]
    public class DbToolClass : DbEntityBase
    {
        #region Constants

        public const String PK_TOOL_CLASS_ID = "ToolClassID";

        #endregion Constants

        #region Construction

        public DbToolClass()
        {
            // The Parameters setter calls Assign on this field, so the set must exist before any
            // assignment.
            m_parameters = new EntitySet<DbToolParameter>();
            m_tools = new EntitySet<DbTool>();
        }

        #endregion Construction

        #region Members

        private float m_toolLength;
        private int m_maxVolume;
        private float m_needleLength;
        private float m_needleID;
        private EntitySet<DbToolParameter> m_parameters;
        private EntitySet<DbTool> m_tools;
        private float m_plungerLength;
        private float m_subToolEngagementLengthDeviation;
        private float m_toolEndToConnectionPointLength;
        private String m_toolClassID;
        private ToolData.EnumToolType m_toolType;
        private ToolData.EnumToolCustomType m_toolCustomType;
        private EnumWashType m_washType;
        private Boolean m_isGeneric;
        /// <summary>
        /// Defaults for new classes: Color "Red", empty texts, Version "0", and -1 for PickupZ and
        /// the coefficient and tolerance fields until they are set or derived.
        /// </summary>
        private String m_color = "Red";
        private String m_description = String.Empty;
        private String m_reOrder = String.Empty;
        private int m_pickupZ = -1;
        private float m_volumeCoefficient = -1;
        private float m_plungerCoefficient = -1;
        private float m_calibrationAccuracy = -1;
        private float m_maxCADPlungerLength = -1;
        private float m_allowablePlungerLengthTolerance = -1;
        private String m_signature = String.Empty;
        private String m_version = "0";
        private String m_icon = String.Empty;

        #endregion Members

        #region Column mapping...

        /// <summary>
        /// A self-describing name.
        /// </summary>
        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
        public String ToolClassID
        {
            get { return m_toolClassID; }
            set
            {
                // The key constant holds the property's own name, so the notifications name the
                // right member.
                OnPropertyChanging(PK_TOOL_CLASS_ID);
                m_toolClassID = value;
                RaisePropertyChanged(PK_TOOL_CLASS_ID);
            }
        }

        [Column(DbType = "nvarchar(200)")]
        public String ReOrder
        {
            get { return m_reOrder; }
            set
            {
                OnPropertyChanging("ReOrder");
                m_reOrder = value;
                RaisePropertyChanged("ReOrder");
            }
        }

        [JsonIgnore]
        public Boolean CanAspirate
        {
            // True when the ToolType enum name, upper-cased, starts with "LH_"; the test is on the
            // name text, so renaming enum members changes the result.
            get { return m_toolType.ToString().TrimStart().ToUpper().StartsWith("LH_"); }
        }

        [Column(DbType = "nvarchar(50)")]
        public String Color
        {
            // The stored name goes through CheckColorName on every read; the field keeps exactly
            // what was set.
            get { return CheckColorName(m_color); }
            set
            {
                OnPropertyChanging("Color");
                m_color = value;
                RaisePropertyChanged("Color");
            }
        }

        [Column(DbType = "nvarchar(100)")]
        public String Description
        {
            get { return m_description; }
            set
            {
                OnPropertyChanging("Description");
                m_description = value;
                RaisePropertyChanged("Description");
            }
        }
        [Column(DbType = "nvarchar(50)")]
        public String Icon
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
        public String IconFullPath
        {
            // A null or empty icon name gives an empty path instead of the bare images folder.
            get { return String.IsNullOrEmpty(m_icon) ? String.Empty : System.IO.Path.Combine(daltaRaSpecialFolders.ToolImagesFolder, m_icon); }
        }

        [JsonIgnore]
        public Boolean IsSyringe
        {
            get
            {
                // Matches on the lower-cased enum name: any name containing syringe, luer or speed
                // counts as a syringe.
                if (m_toolType.ToString().ToLower().Contains("syringe")) return true;
                if (m_toolType.ToString().ToLower().Contains("luer")) return true;
                if (m_toolType.ToString().ToLower().Contains("speed")) return true;
                return false;
            }
        }

        [JsonIgnore]
        public Boolean IsProbe
        {
            // Any enum name containing DISPENSER, in any letter case, counts as a probe.
            get { return m_toolType.ToString().ToUpper().Contains("DISPENSER"); }
        }

        [JsonIgnore]
        public Boolean IsSyringeOrProbe
        {
            get { if (IsSyringe) return true; else if (IsProbe) return true; else return false; }
        }

        [Column]
        public float ToolLength
        {
            get { return m_toolLength; }
            set
            {
                OnPropertyChanging("ToolLength");
                m_toolLength = value;
                RaisePropertyChanged("ToolLength");
            }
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

        /// <summary>
        /// Volume Coefficient. initialized to plungerLength / maxVolume.
        /// </summary>
        [Column]
        public float VolumeCoefficient
        {
            get
            {
                // Derived lazily: while the field is still -1 and MaxVolume is positive, the first
                // read stores PlungerLength / MaxVolume without change notifications, e.g.
                // PlungerLength 60 and MaxVolume 10 give 6. Once stored, later changes to either
                // input do not update it; with MaxVolume 0 or less it stays -1.
                if (MaxVolume > 0 && m_volumeCoefficient == -1)
                {
                    m_volumeCoefficient = PlungerLength / MaxVolume;
                }
                return m_volumeCoefficient;
            }
            set
            {
                OnPropertyChanging("VolumeCoefficient");
                m_volumeCoefficient = value;
                RaisePropertyChanged("VolumeCoefficient");
            }
        }

        [Column]
        public float CalibrationAccuracy
        {
            get { return m_calibrationAccuracy; }
            set
            {
                OnPropertyChanging("CalibrationAccuracy");
                m_calibrationAccuracy = value;
                RaisePropertyChanged("CalibrationAccuracy");
            }
        }

        [Column]
        public float MaxCADPlungerLength
        {
            get { return m_maxCADPlungerLength; }
            set
            {
                OnPropertyChanging("MaxCADPlungerLength");
                m_maxCADPlungerLength = value;
                RaisePropertyChanged("MaxCADPlungerLength");
            }
        }

        [Column]
        public float AllowablePlungerLengthTolerance
        {
            get { return m_allowablePlungerLengthTolerance; }
            set
            {
                OnPropertyChanging("AllowablePlungerLengthTolerance");
                m_allowablePlungerLengthTolerance = value;
                RaisePropertyChanged("AllowablePlungerLengthTolerance");
            }
        }

        [Column]
        public Int32 MaxVolume
        {
            get { return m_maxVolume; }
            set
            {
                OnPropertyChanging("MaxVolume");
                m_maxVolume = value;
                RaisePropertyChanged("MaxVolume");
            }
        }

        [JsonIgnore]
        [Association(Name = "FK_ToolClass_Parameters", Storage = "m_parameters",
          DeleteRule = "Cascade", ThisKey = "ToolClassID", OtherKey = "ToolClassID")]
        public EntitySet<DbToolParameter> Parameters
        {
            get { return m_parameters; }
            // Assign replaces the contents of the existing EntitySet instead of swapping in the
            // given instance, so the association keeps tracking the same set.
            set { m_parameters.Assign(value); }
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
        /// The enum is mapped to an nvarchar column, and several properties here read its name
        /// text.
        /// </summary>
        [Column(DbType = "nvarchar(100)")]
        public ToolData.EnumToolType ToolType
        {
            get { return m_toolType; }
            set
            {
                OnPropertyChanging("ToolType");
                m_toolType = value;
                RaisePropertyChanged("ToolType");
            }
        }

        [JsonIgnore]
        public float TotalToolLength
        {
            // Sum of the two stored lengths, e.g. 50 and 30 give 80.
            get { return ToolLength + NeedleLength; }
        }

        public float PlungerCoefficient
        {
            get
            {
                // Recomputed on every read while MaxVolume is positive, scaling PlungerLength /
                // MaxVolume by SamplerData.mm_to_PSteps, e.g. 60 and 10 give 6 times that factor.
                // With MaxVolume 0 or less the last stored value is returned, -1 if never
                // computed. Without a Column attribute it is not stored in the table.
                if (MaxVolume > 0)
                {
                    m_plungerCoefficient = SamplerData.mm_to_PSteps * PlungerLength / MaxVolume;
                }
                return m_plungerCoefficient;
            }
        }

        [JsonIgnore]
        public String Tool_MainType
        {
            get
            {

                // Text before the first underscore of the enum name, e.g. A_B gives A; a name with
                // no underscore is returned whole.
                return m_toolType.ToString().Split(new Char[] { '_' })[0];
            }
        }

        [JsonIgnore]
        public String Tool_SubType
        {
            get
            {
                // Text between the first and second underscore; a name with no underscore has no
                // second part, so the index throws IndexOutOfRangeException.
                return m_toolType.ToString().Split(new Char[] { '_' })[1];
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

        /// <summary>
        /// Version of the tool class.
        /// 
        /// Default value is "0".
        /// 
        /// </summary>
        [Column]
        public String Version
        {
            get { return m_version; }
            set
            {
                OnPropertyChanging("Version");
                m_version = value;
                RaisePropertyChanged("Version");
            }
        }

        /// <summary>
        /// Signature of the tool class.
        /// 
        /// Default value is "" (empty string).
        /// </summary>
        public String Signature
        {
            // Signature has no Column attribute, so it is kept on the object and in JSON but not
            // in the table.
            get { return m_signature; }
            set
            {
                OnPropertyChanging("Signature");
                m_signature = value;
                RaisePropertyChanged("Signature");
            }
        }


        [Column]
        public Boolean IsGeneric
        {
            get { return m_isGeneric; }
            set
            {
                OnPropertyChanging("IsGeneric");
                m_isGeneric = value;
                RaisePropertyChanged("IsGeneric");
            }
        }

        [Column]
        public float SubToolEngagementLengthDeviation
        {
            get { return m_subToolEngagementLengthDeviation; }
            set
            {
                OnPropertyChanging("SubToolEngagementLengthDeviation");
                m_subToolEngagementLengthDeviation = value;
                RaisePropertyChanged("SubToolEngagementLengthDeviation");
            }
        }

        [Column]
        public float ToolEndToConnectionPointLength
        {
            get { return m_toolEndToConnectionPointLength; }
            set
            {
                OnPropertyChanging("ToolEndToConnectionPointLength");
                m_toolEndToConnectionPointLength = value;
                RaisePropertyChanged("ToolEndToConnectionPointLength");
            }
        }

        /// <summary>
        /// Like ToolType, this enum is mapped to an nvarchar column.
        /// </summary>
        [Column(DbType = "nvarchar(200)")]
        public ToolData.EnumToolCustomType CustomToolType
        {
            get { return m_toolCustomType; }
            set
            {
                OnPropertyChanging("CustomToolType");
                m_toolCustomType = value;
                RaisePropertyChanged("CustomToolType");
            }
        }

        #endregion Column mapping...

        #region Derived column properties...

        public override string ToString()
        {
            return string.Format("ToolClassID={0}, Description={1}", m_toolClassID, m_description);
        }

        #endregion Derived column properties...

        #region Public methods

        public static DbToolClass Create()
        {
            return new DbToolClass();
        }

        public static DbToolClass Create(String toolClassID, String description,
          String signature, ToolData.EnumToolType toolType, Color color)
        {
            // Color.Name gives the known name, such as Red for Color.Red, or ARGB hex text for an
            // unnamed color; all other fields keep their defaults.
            return new DbToolClass
            {
                ToolClassID = toolClassID,
                Description = description,
                Signature = signature,
                ToolType = toolType,
                Color = color.Name,
            };
        }

        public DbToolParameter GetParameter(String name)
        {
            return GetParameter(name, true);
        }

        public DbToolParameter GetParameter(String name, Boolean throwException)
        {
            // HasParameter tests the same predicate first, so First finds a match; with duplicate
            // names the first in the set is returned.
            if (HasParameter(name))
                return m_parameters.First(c => c.Name == name);

            // A missing name throws DbException naming both the parameter and the class, or
            // returns null when throwException is false.
            if (throwException)
                throw new DbException(String.Format("Parameter '{0}' not found for ToolClassID '{1}'.",
                  name, m_toolClassID));

            return null;
        }

        public String GetParameterValue(String name, String defaultValue)
        {
            // A missing parameter yields defaultValue; a present one is looked up again through
            // the throwing overload.
            if (!HasParameter(name))
                return defaultValue;
            return GetParameter(name).Value;
        }

        public String GetParameterValue(String name)
        {
            // Throws DbException when the parameter is missing, since this passes true.
            return GetParameter(name, true).Value;
        }

        public Boolean HasParameter(String name)
        {
            // Counts over the Parameters EntitySet with LINQ to Objects rather than building a
            // table query.
            return m_parameters.Count(c => c.Name == name) > 0;
        }

        public Boolean HasLongNeedle()
        {
            // Strictly greater: a NeedleLength of exactly 85 is not long.
            return NeedleLength > 85;
        }

        #endregion Public methods
    }
}
