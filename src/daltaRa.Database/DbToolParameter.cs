/*
 * Maps one row of the ToolParameters table to an object through LINQ to SQL attributes, so each
 * mapped property is read from and written to a column. Every property setter follows the same
 * pattern: it notifies the base class before the change, stores the new value, then notifies after
 * it. ToolClass and ToolClassID together describe the link to the owning tool class row. LowLow,
 * HighHigh and DisplayName carry no Column attribute, so they exist only in memory and are never
 * loaded or saved.
 */
using System;
using System.Data.Linq.Mapping;

using daltaRa.Common;
using TelroLix.Extensions;

namespace daltaRa.Database
{
    [Table(Name="ToolParameters")]
    public class DbToolParameter : DbEntityBase
    {
        #region [ Fields and Properties ]

        /// <summary>
        /// Shared with the ID setter so the change notifications use the same name as the key
        /// property.
        /// </summary>
        public const string PK_TOOL_PARAMETER_ID = "ToolParameterID";

        private string m_toolParameterID;
        /// <summary>
        /// IsDbGenerated is false, so the caller must assign a unique key before the row is
        /// inserted; the database will not supply one.
        /// </summary>
        [Column(IsPrimaryKey=true, IsDbGenerated=false, CanBeNull=false, DbType="nvarchar(50)")]
        public string ToolParameterID
        {
            get { return m_toolParameterID; }
            set
            {
                this.OnPropertyChanging(DbToolParameter.PK_TOOL_PARAMETER_ID);
                m_toolParameterID = value;
                this.RaisePropertyChanged(DbToolParameter.PK_TOOL_PARAMETER_ID);
            }
        }

        /// <summary>
        /// Because the association names this field as Storage, LINQ to SQL fills it directly when
        /// loading, without going through the ToolClass setter.
        /// </summary>
        private System.Data.Linq.EntityRef<DbToolClass> m_toolClass;
        /// <summary>
        /// ThisKey ties the association to ToolClassID, so the foreign key value and the loaded
        /// ToolClass entity describe the same link.
        /// </summary>
        [Association(Name = "FK_ToolClass_Parameters", Storage = "m_toolClass", IsForeignKey = true, ThisKey = "ToolClassID")]
        public DbToolClass ToolClass
        {
            get { return m_toolClass.Entity; }
            set
            {
                this.OnPropertyChanging("ToolClass");
                m_toolClass.Entity = value;
                this.RaisePropertyChanged("ToolClass");
            }
        }

        private string m_toolClassID;
        /// <summary>
        /// CanBeNull is true here, so a parameter may exist without any owning tool class.
        /// </summary>
        [Column(Name = "ToolClassID", DbType = "nvarchar(50)", CanBeNull = true)]
        public string ToolClassID
        {
            get { return m_toolClassID; }
            set
            {
                this.OnPropertyChanging("ToolClassID");
                m_toolClassID= value;
                this.RaisePropertyChanged("ToolClassID");
            }
        }

        /// <summary>
        /// A new parameter starts with Low set to "0", while High starts empty.
        /// </summary>
        private string m_low = "0";
        [Column(DbType = "nvarchar(100)")]
        public string Low
        {
            get { return m_low; }
            set
            {
                this.OnPropertyChanging("Low");
                m_low = value;
                this.RaisePropertyChanged("Low");
            }
        }

        /// <summary>
        /// Unmapped, so whatever value is set here is lost once the entity is reloaded from the
        /// database.
        /// </summary>
        private string m_lowLow = "0";
        public string LowLow
        {
            get { return m_lowLow; }
            set
            {
                this.OnPropertyChanging("LowLow");
                m_lowLow = value;
                this.RaisePropertyChanged("LowLow");
            }
        }

        private string m_high = string.Empty;
        [Column(DbType = "nvarchar(100)")]
        public string High
        {
            get { return m_high; }
            set
            {
                this.OnPropertyChanging("High");
                m_high = value;
                this.RaisePropertyChanged("High");
            }
        }

        private string m_highHigh = string.Empty;
        public string HighHigh
        {
            get { return m_highHigh; }
            set
            {
                this.OnPropertyChanging("HighHigh");
                m_highHigh = value;
                this.RaisePropertyChanged("HighHigh");
            }
        }

        private string m_description = string.Empty;
        [Column(DbType = "nvarchar(200)")]
        public string Description
        {
            get { return m_description; }
            set
            {
                this.OnPropertyChanging("Description");
                m_description = value;
                this.RaisePropertyChanged("Description");
            }
        }

        /// <summary>
        /// Stores the enum member's name rather than its number, so a new parameter reads "Double"
        /// until changed.
        /// </summary>
        private string m_dataType = EnumDataType.Double.ToString();
        [Column(DbType = "nvarchar(20)")]
        public string DataType
        {
            get { return m_dataType; }
            set
            {
                this.OnPropertyChanging("DataType");
                m_dataType = value;
                this.RaisePropertyChanged("DataType");
            }
        }

        /// <summary>
        /// New parameters start hidden, and the flag is persisted because the property has a Column
        /// attribute.
        /// </summary>
        private bool m_isHidden = true;
        /// <summary>
        /// Without a Name, LINQ to SQL uses the property name as the column name.
        /// </summary>
        [Column()]
        public bool IsHidden
        {
            get { return m_isHidden; }
            set
            {
                this.OnPropertyChanging("IsHidden");
                m_isHidden = value;
                this.RaisePropertyChanged("IsHidden");
            }
        }

        private string m_name = string.Empty;
        /// <summary>
        /// CanBeNull is false, and the empty string default keeps a new entity from holding null
        /// before a name is assigned.
        /// </summary>
        [Column(DbType = "nvarchar(100)", CanBeNull = false)]
        public string Name
        {
            get { return m_name; }
            set
            {
                this.OnPropertyChanging("Name");
                m_name = value;
                this.RaisePropertyChanged("Name");
            }
        }

        private string m_displayName = string.Empty;
        /// <summary>
        /// Not mapped, so it has to be filled in by code after each load.
        /// </summary>
        public string DisplayName
        {
            get { return m_displayName; }
            set
            {
                this.OnPropertyChanging("DisplayName");
                m_displayName = value;
                this.RaisePropertyChanged("DisplayName");
            }
        }

        private string m_value = string.Empty;
        [Column(DbType = "nvarchar(100)", CanBeNull = false)]
        public string Value
        {
            get { return m_value; }
            set
            {
                this.OnPropertyChanging("Value");
                m_value = value;
                this.RaisePropertyChanged("Value");
            }
        }

        private string m_units = string.Empty;
        [Column(DbType = "nvarchar(20)", CanBeNull = false)]
        public string Units
        {
            get { return m_units; }
            set
            {
                this.OnPropertyChanging("Units");
                m_units = value;
                this.RaisePropertyChanged("Units");
            }
        }

        /// <summary>
        /// The enum is stored as its integer value, so the column holds a number rather than the
        /// member name.
        /// </summary>
        private int m_priority = (int)EnumPriority.Standard;
        [Column()]
        public int Priority
        {
            get { return m_priority; }
            set
            {
                this.OnPropertyChanging("Priority");
                m_priority = value;
                this.RaisePropertyChanged("Priority");
            }
        }
        #endregion

        #region [ Constructors ]

        public DbToolParameter()
        {
            // EntityRef is a struct, and its default is an empty reference that holds no loaded
            // ToolClass.
            this.m_toolClass = default(System.Data.Linq.EntityRef<DbToolClass>);
        }

        #endregion [ Constructors ]

        #region [ Methods ]

        /// <summary>
        /// Returns a parameter built by the default constructor, so every field keeps its
        /// initializer default.
        /// </summary>
        public static DbToolParameter Create()
        {
            DbToolParameter parameter = new DbToolParameter();
            return parameter;
        }

        /// <summary>
        /// ToString
        /// </summary>
        public override string ToString()
        {
            // Reads the backing fields directly, so an unset Name or Value appears as an empty
            // string, for example "Name=, Value=".
            return string.Format("Name={0}, Value={1}", this.m_name, this.m_value);
        }
        #endregion
    }
}
