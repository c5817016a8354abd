/*
 * Stores and queries deck objects in the DeckObjects table through LINQ to SQL. DbObjectRepository
 * adds lookups on top of RepositoryBase, keyed on ObjectID and ClassID. DbObject is the mapped
 * row. Its setters raise changing and changed notifications so the data context can track edits.
 * Properties without a Column attribute, such as GroupNo, Compatible, Length and XYCords, live
 * only on the in-memory object. Factory methods and Clone build new instances that no data context
 * tracks until a caller attaches them.
 */
using System;
using System.Data;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Linq;
using daltaRa.Common;
using Newtonsoft.Json;
using TelroLix.Core;

namespace daltaRa.Database
{
    /// <summary>
    /// All lookups here key on ObjectID or ClassID; other queries go through the inherited
    /// RepositoryBase members.
    /// </summary>
    public class DbObjectRepository : RepositoryBase<DbObject>
    {
        #region Construction

        public DbObjectRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        #endregion Construction

        #region Public methods to add, delete, select

        /// <summary>
        /// Checks to see if there is an DbObject with the specifed name (ID) in the project database.
        /// </summary>
        /// <param name="tubeID"></param>
        public override Boolean Contains(String tubeID)
        {
            // If the query fails then do it the long way.
            try
            {
                // Count is translated to a database query; any exception from it falls through to
                // the catch, which scans every row in memory instead, giving the same true or
                // false at the cost of loading the whole table.
                return Count(c => c.ObjectID == tubeID) > 0;
            }
            catch
            {
                foreach (DbObject each in GetAll())
                {
                    if (each.ObjectID == tubeID)
                        return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Only the ObjectID of the item is compared, so a different instance with the same key
        /// also counts as contained.
        /// </summary>
        public override Boolean Contains(DbObject item)
        {
            return Contains(item.ObjectID);
        }

        public override DbObject GetSingle(String tubeID)
        {
            // The existence check makes a missing id return null before the predicate overload is
            // reached; a present id costs two queries.
            if (!Contains(tubeID))
                return null;
            else
                return GetSingle(c => c.ObjectID == tubeID);
        }

        /// <summary>
        /// Returns a deferred query: the ClassID filter runs when the result is enumerated, so it
        /// reflects the table at that moment.
        /// </summary>
        public IQueryable<DbObject> SelectByRackClass(String rackClassID)
        {
            return SelectByExp(c => c.ClassID == rackClassID);
        }

        public void DeleteByRackClass(String rackClassID)
        {
            // Each object whose ClassID matches is handed to the inherited Delete one at a time.
            foreach (var entity in SelectByRackClass(rackClassID))
                Delete(entity);
        }

        #endregion Public methods to add, delete, select
    }

    [Table(Name = "DeckObjects")]
    public class DbObject : DbEntityBase
    {
        #region Constants

        public const String PK_OBJECT_ID = "Object ID";

        #endregion Constants

        #region Construction

        public DbObject()
        {
        }

        #endregion Construction

        #region Members

        private int m_number;
        private float m_X;
        private float m_Y;
        /// <summary>
        /// Holds the loaded DbRackClass for the Class association, which is linked to this row
        /// through ClassID.
        /// </summary>
        private EntityRef<DbRackClass> m_Class;
        private String m_ClassID;
        private String m_ObjectID;
        private int m_groupNo;
        /// <summary>
        /// Starts empty so that TubeTag falls back to the Number text until a tag is set.
        /// </summary>
        private String m_tubeTag = String.Empty;
        /// <summary>
        /// Defaults for new objects: Section "1", Compatible true and Length -1 until a caller sets
        /// them.
        /// </summary>
        private String m_section = "1";
        private Boolean m_compatible = true;
        private float m_length = -1;


        #endregion Members

        #region Column mapping...

        /// <summary>
        /// Primary key supplied by the caller, not generated by the database, and not nullable in
        /// the table.
        /// </summary>
        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
        public String ObjectID
        {
            get { return m_ObjectID; }
            set
            {
                OnPropertyChanging("ObjectID");
                m_ObjectID = value;
                RaisePropertyChanged("ObjectID");
            }
        }

        [Column(Name = "ClassID", DbType = "nvarchar(50)")]
        public String ClassID
        {
            get { return m_ClassID; }
            set
            {
                OnPropertyChanging("ClassID");
                m_ClassID = value;
                RaisePropertyChanged("ClassID");
            }
        }

        [Column]
        public int Number
        {
            get { return m_number; }
            // Setting this raises change notifications, so the change tracker sees a change to
            // Number.
            set
            {
                OnPropertyChanging("Number");
                m_number = value;
                RaisePropertyChanged("Number");
            }
        }

        [Column(DbType = "nvarchar(10)")]
        public String TubeTag
        {
            get
            {
                // An empty tag is replaced by the current Number as text and cached in the field
                // without notifications, e.g. Number 7 gives "7"; later changes to Number leave
                // that cached tag as it is. A null tag is not equal to String.Empty and is
                // returned as null.
                if (m_tubeTag == String.Empty)
                    m_tubeTag = m_number.ToString();
                return m_tubeTag;
            }
            // Change notifications are raised here too.
            set
            {
                OnPropertyChanging("TubeTag");
                m_tubeTag = value;
                RaisePropertyChanged("TubeTag");
            }
        }

        [Column]
        public float X
        {
            get { return m_X; }
            set
            {
                OnPropertyChanging("X");
                m_X = value;
                RaisePropertyChanged("X");
            }
        }

        [Column]
        public float Y
        {
            get { return m_Y; }
            set
            {
                OnPropertyChanging("Y");
                m_Y = value;
                RaisePropertyChanged("Y");
            }
        }

        /// <summary>
        /// Foreign key association through ClassID; the setter assigns the EntityRef's entity,
        /// while the ClassID column is what links the stored row.
        /// </summary>
        [Association(Name = "FK_Class_Objects", Storage = "m_Class", IsForeignKey = true, ThisKey = "ClassID")]
        public DbRackClass Class
        {
            get { return m_Class.Entity; }
            set
            {
                OnPropertyChanging("Class");
                m_Class.Entity = value;
                RaisePropertyChanged("Class");
            }
        }

        [Column]
        public String Section
        {
            get { return m_section; }
            set
            {
                OnPropertyChanging("Section");
                m_section = value;
                RaisePropertyChanged("Section");
            }
        }

        /// <summary>
        /// GroupNo, Compatible and Length have no Column attribute, so they are not read from or
        /// written to the table, and JsonIgnore keeps them out of JSON as well.
        /// </summary>
        [JsonIgnore]
        public int GroupNo
        {
            get { return m_groupNo; }
            set
            {
                OnPropertyChanging("GroupNo");
                m_groupNo = value;
                RaisePropertyChanged("GroupNo");
            }
        }

        [JsonIgnore]
        public Boolean Compatible
        {
            get { return m_compatible; }
            set
            {
                OnPropertyChanging("Compatible");
                m_compatible = value;
                RaisePropertyChanged("Compatible");
            }
        }

        [JsonIgnore]
        public float Length
        {
            get { return m_length; }
            set
            {
                OnPropertyChanging("Length");
                m_length = value;
                RaisePropertyChanged("Length");
            }
        }

        [JsonIgnore]
        public String XYCords
        {
            // Joins section, number, X and Y with commas, e.g. section "1", number 5, X 10.5, Y 20
            // gives "1,5,10.5,20"; the floats are formatted with the current culture.
            get { return string.Format("{0},{1},{2},{3}", m_section, m_number, m_X, m_Y); }
        }

        #endregion Column mapping...

        #region Public methods

        public static DbObject Create()
        {
            return new DbObject();
        }

        /// <summary>
        /// Integer offsets and length become the float properties, and Length replaces the -1
        /// default. A null rackClass leaves ClassID null, and only ClassID is set, never the Class
        /// reference.
        /// </summary>
        public static DbObject Create(String tubeID, DbRackClass rackClass, int offsetX, int offsetY, int defaultLength)
        {
            DbObject _DbTubeObject = new DbObject();

            _DbTubeObject.ObjectID = tubeID;
            if (rackClass != null)
                _DbTubeObject.ClassID = rackClass.ClassID;
            _DbTubeObject.X = offsetX;
            _DbTubeObject.Y = offsetY;
            _DbTubeObject.Length = defaultLength;

            return _DbTubeObject;
        }

        /// <summary>
        /// Leaves ClassID unset and Length at its -1 default.
        /// </summary>
        public static DbObject Create(String tubeID, int offsetX, int offsetY)
        {
            DbObject _DbTubeObject = new DbObject();

            _DbTubeObject.ObjectID = tubeID;
            _DbTubeObject.X = offsetX;
            _DbTubeObject.Y = offsetY;

            return _DbTubeObject;
        }

        public override string ToString()
        {
            return String.Format("Number={0}, X={1}, Y={2}, GroupNo={3}",
              Number, X, Y, GroupNo);
        }

        public DbObject Clone()
        {
            var clone = new DbObject();
            clone.GroupNo = m_groupNo;
            clone.Number = m_number;
            // TubeTag copies the raw field, so an empty tag stays empty on the clone and again
            // falls back to the clone's own Number.
            clone.TubeTag = m_tubeTag;
            // The Class reference is not copied; the clone is linked only through ClassID.
            clone.ClassID = m_ClassID;
            // Section and ObjectID are written straight to the fields, so no change notifications
            // are raised for them, unlike the copies made through setters.
            clone.m_section = m_section;
            clone.m_ObjectID = m_ObjectID;
            clone.X = m_X;
            clone.Y = m_Y;
            clone.Compatible = m_compatible;
            clone.Length = Length;
            return clone;
        }

        #endregion Public methods
    }
}
