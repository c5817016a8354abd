/*
 * Keeps a version record in the Versions table through LINQ to SQL. DbVersionRepository checks
 * whether any version row exists and returns the first one or null. DbVersion is the mapped row
 * with a text key, a major number and a creation time stored as ticks. The creation time fills
 * itself from the current date on first read when no positive value has been set.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using daltaRa.Common;
using TelroLix.Core;

namespace daltaRa.Database
{
    public class DbVersionRepository : RepositoryBase<DbVersion>
    {
        #region Construction

        public DbVersionRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        #endregion Construction

        #region Public methods

        public Boolean Contains()
        {
            // True once the table holds at least one row.
            return Count() > 0;
        }

        public DbVersion GetFirst()
        {
            // An empty table gives null instead of calling First.
            if (Count() == 0)
                return null;

            return First();
        }

        #endregion Public methods
    }

    [Table(Name = "Versions")]
    public class DbVersion : DbEntityBase
    {
        #region Constants

        public const String K_VERSION_ID = "VersionID";

        #endregion Constants

        #region Construction

        public DbVersion()
        {
        }

        #endregion Construction

        #region Members

        private int m_major;
        /// <summary>
        /// -1 leaves the creation time unset, so the getter derives it on first read.
        /// </summary>
        private long m_createdDate = -1;
        private String m_versionID = String.Empty;

        #endregion Members

        #region Column mapping...

        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
        public String VersionID
        {
            get { return m_versionID; }
            set
            {
                OnPropertyChanging(K_VERSION_ID);
                m_versionID = value;
                RaisePropertyChanged(K_VERSION_ID);
            }
        }

        [Column(DbType = "bigint")]
        public long CreatedDate
        {
            get
            {
                // Any value of zero or below is replaced on read: the date string from
                // daltaRaDateTime is parsed with the current culture, converted to universal time,
                // and its Ticks cached in the field without change notifications.
                if (m_createdDate <= 0)
                {
                    daltaRaDateTime dateTime = new daltaRaDateTime();
                    DateTime created = DateTime.Parse(dateTime.GetStandardDateString(false));
                    m_createdDate = created.ToUniversalTime().Ticks;
                }
                return m_createdDate;
            }
            set
            {
                OnPropertyChanging("CreatedDate");
                m_createdDate = value;
                RaisePropertyChanged("CreatedDate");
            }
        }

        [Column]
        public int Major
        {
            get { return m_major; }
            set
            {
                OnPropertyChanging("Major");
                m_major = value;
                RaisePropertyChanged("Major");
            }
        }

        #endregion Column mapping...

        #region Public methods

        public static DbVersion Create(String versionID, int major)
        {
            // Only the key and Major are set; CreatedDate stays -1 until its first read derives
            // it.
            return new DbVersion
            {
                VersionID = versionID,
                Major = major,
            };
        }

        #endregion Public methods
    }
}
