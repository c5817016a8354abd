using System.Data.Linq;
using System.Data.Linq.Mapping;
using daltaRa.Common;

namespace daltaRa.Database
{
    [Table(Name = "SubTools")]
    public class DbSubTool : DbEntityBase
    {
        /// <summary>
        /// Marks a subtool with no park position.
        /// </summary>
        public const int K_NULL_PARK_POSITION = -1;

        /// <summary>
        /// Static, so it is shared by every instance in the process.
        /// </summary>
        static DbSubTool m_currentSubTool = null; // We need to be able to compare currentSubTool against newly created instances
        /// <summary>
        /// LINQ to SQL needs a parameterless constructor to materialise rows.
        /// </summary>
        public DbSubTool() { }

        string m_subToolClassID;
        string m_name;
        int m_subToolParkPosition; 
        [Column]
        public string SubToolClassID
        {
            get { return m_subToolClassID; }
            set { OnPropertyChanging("SubToolClassID"); m_subToolClassID = value; RaisePropertyChanged("SubToolClassID"); }
        }
        [Column]
        public string Name
        {
            get { return m_name; }
            set { OnPropertyChanging("Name"); m_name = value; RaisePropertyChanged("Name"); }
        }
        [Column]
        public int SubToolParkPosition
        {
            get { return m_subToolParkPosition; }
            set { OnPropertyChanging("SubToolParkPosition"); m_subToolParkPosition = value; RaisePropertyChanged("SubToolParkPosition"); }
        }

        /// <summary>
        /// A property for storing the current subtool on the application. 
        /// This is needed because DbSubTools are mapped to tables, making them
        /// new entities everytime we retrieve them from the database.
        /// </summary>
        private static DbSubTool CurrentSubTool
        {
            get { return m_currentSubTool; }
            set
            {
                // Reference comparison; an equal subtool loaded again is a different instance and
                // will replace the stored one.
                if (m_currentSubTool == value)
                    return;

                m_currentSubTool = value; 
            }
        }

        EnumWashState m_washState;
        [Column]
        public EnumWashState WashState
        {
            get { return m_washState; }
            set { OnPropertyChanging("WashState"); m_washState = value; RaisePropertyChanged("WashState"); }
        }
    }
}
