/*
 * Maps one row of the Resources table to an observable object. Each mapped setter calls a changing
 * notification, stores the value, then calls a changed notification, in that order. The three
 * usage dates are held as text in the K_DALTARA_DATE type and start at
 * daltaRaDateTime.DEFAULT_DATE_TIME; their getters restore that default when the field holds an
 * empty string. ResourceID is the primary key and must be supplied by the caller, because the
 * database does not generate it.
 */
using System.Data.Linq.Mapping;

namespace daltaRa.Database
{
    [Table(Name = "Resources")]
    public class DbResource : DbEntityBase
    {
        #region Private Member Variables
        /// <summary>
        /// Initialisers give empty strings or the default date string, so m_resourceID is the only
        /// text field that starts null.
        /// </summary>
        private string m_comms = string.Empty;
        private string m_firstUsed = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
        private string m_lastUsed = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
        private string m_name = string.Empty;
        /// <summary>
        /// Coordinates start at 0 and have no range check on set.
        /// </summary>
        private int m_positionX;
        private int m_positionY;
        private int m_positionZ;
        private string m_registeredBy = string.Empty;
        private string m_registeredDate = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
        private string m_resourceClassCode = string.Empty;
        /// <summary>
        /// Null until assigned; the column is declared non-nullable, so it needs a value before the
        /// row is inserted.
        /// </summary>
        private string m_resourceID;
        private string m_serialNo = string.Empty;
        private string m_signature = string.Empty;
        #endregion

        #region Constructors

        /// <summary>
        /// Sets the three date fields to the same default their initialisers already gave them.
        /// </summary>
        public DbResource()
        {
            m_firstUsed = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
            m_lastUsed = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
            m_registeredDate = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// No DbType is given, so the mapping's default type for a string applies to this column.
        /// </summary>
        [Column]
        public string Comms
        {
            get
            {
                return this.m_comms;
            }
            set
            {
                // The changing call runs while the field still holds the old value, and the
                // changed call runs after the new value is stored; an assignment moved outside
                // this pair would not be reported by either call.
                this.OnPropertyChanging("Comms");
                this.m_comms = value;
                this.RaisePropertyChanged("Comms");
            }
        }

        [Column(DbType = K_DALTARA_DATE)]
        public string FirstUsed
        {
            get
            {
                // Only an exact empty string is replaced, so a null read into the field is
                // returned as null. The replacement is written back to the field without any
                // notification.
                if (m_firstUsed == string.Empty)
                {
                    m_firstUsed = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
                }

                return this.m_firstUsed;
            }
            set
            {
                this.OnPropertyChanging("FirstUsed");
                this.m_firstUsed = value;
                this.RaisePropertyChanged("FirstUsed");
            }
        }

        [Column(DbType = K_DALTARA_DATE)]
        public string LastUsed
        {
            get
            {
                if (m_lastUsed == string.Empty)
                {
                    m_lastUsed = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
                }

                return this.m_lastUsed;
            }
            set
            {
                this.OnPropertyChanging("LastUsed");
                this.m_lastUsed = value;
                this.RaisePropertyChanged("LastUsed");
            }
        }

        [Column(DbType = K_DBTYPE_NAME)]
        public string Name
        {
            get
            {
                return this.m_name;
            }
            set
            {
                this.OnPropertyChanging("Name");
                this.m_name = value;
                this.RaisePropertyChanged("Name");
            }
        }

        [Column]
        public int PositionX
        {
            get
            {
                return this.m_positionX;
            }
            set
            {
                this.OnPropertyChanging("PositionX");
                this.m_positionX = value;
                this.RaisePropertyChanged("PositionX");
            }
        }

        [Column]
        public int PositionY
        {
            get
            {
                return this.m_positionY;
            }
            set
            {
                this.OnPropertyChanging("PositionY");
                this.m_positionY = value;
                this.RaisePropertyChanged("PositionY");
            }
        }

        [Column]
        public int PositionZ
        {
            get
            {
                return this.m_positionZ;
            }
            set
            {
                this.OnPropertyChanging("PositionZ");
                this.m_positionZ = value;
                this.RaisePropertyChanged("PositionZ");
            }
        }

        [Column(DbType = K_DBTYPE_NAME)]
        public string RegisteredBy
        {
            get
            {
                return this.m_registeredBy;
            }
            set
            {
                this.OnPropertyChanging("RegisteredBy");
                this.m_registeredBy = value;
                this.RaisePropertyChanged("RegisteredBy");
            }
        }

        [Column(DbType = K_DALTARA_DATE)]
        public string RegisteredDate
        {
            get
            {
                if (m_registeredDate == string.Empty)
                {
                    m_registeredDate = daltaRa.Common.daltaRaDateTime.DEFAULT_DATE_TIME;
                }

                return this.m_registeredDate;
            }
            set
            {
                this.OnPropertyChanging("RegisteredDate");
                this.m_registeredDate = value;
                this.RaisePropertyChanged("RegisteredDate");
            }
        }

        [Column(DbType = K_DBTYPE_STRING_KEY)]
        public string ResourceClassCode
        {
            get
            {
                return this.m_resourceClassCode;
            }
            set
            {
                this.OnPropertyChanging("ResourceClassCode");
                this.m_resourceClassCode = value;
                this.RaisePropertyChanged("ResourceClassCode");
            }
        }

        /// <summary>
        /// IsDbGenerated is false, so the database supplies no value; as the primary key, two
        /// resources cannot share an ID.
        /// </summary>
        [Column(DbType = K_DBTYPE_STRING_KEY, IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false)]
        public string ResourceID
        {
            get
            {
                return this.m_resourceID;
            }
            set
            {
                this.OnPropertyChanging("ResourceID");
                this.m_resourceID = value;
                this.RaisePropertyChanged("ResourceID");
            }
        }

        [Column]
        public string SerialNo
        {
            get
            {
                return this.m_serialNo;
            }
            set
            {
                this.OnPropertyChanging("SerialNo");
                this.m_serialNo = value;
                this.RaisePropertyChanged("SerialNo");
            }
        }

        /// <summary>
        /// Has no Column attribute, so it is outside the Resources mapping and is not saved with
        /// the row, even though its setter still raises notifications.
        /// </summary>
        public string Signature
        {
            get
            {
                return this.m_signature;
            }
            set
            {
                this.OnPropertyChanging("Signature");
                this.m_signature = value;
                this.RaisePropertyChanged("Signature");
            }
        }

        #endregion

    }
}
