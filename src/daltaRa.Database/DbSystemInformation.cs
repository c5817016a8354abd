using System.Data.Linq.Mapping;

namespace daltaRa.Database
{
    /// <summary>
    /// A named value the system keeps for itself, e.g. the workstation lock records
    /// "WorkstationLock_Password" and "WorkstationLock_Serial".
    /// </summary>
    [Table(Name = "SystemInformation")]
    public class DbSystemInformation : DbEntityBase
    {
        public const string PK_ID = "ID";

        private string m_id;
        private string m_name = string.Empty;
        private string m_description = string.Empty;
        private string m_value = string.Empty;
        private bool m_isVisible;

        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = K_DBTYPE_STRING)]
        public string ID
        {
            get { return m_id; }
            set
            {
                OnPropertyChanging(PK_ID);
                m_id = value;
                RaisePropertyChanged(PK_ID);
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

        [Column(DbType = K_DBTYPE_DESC)]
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

        [Column(DbType = K_DBTYPE_DESC)]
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

        [Column]
        public bool IsVisible
        {
            get { return m_isVisible; }
            set
            {
                OnPropertyChanging("IsVisible");
                m_isVisible = value;
                RaisePropertyChanged("IsVisible");
            }
        }

        public override string ToString()
        {
            return string.Format("ID={0}, Name={1}", m_id, m_name);
        }
    }
}
