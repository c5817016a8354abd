/*
 * Maps one row of the WorkflowReportEvent table for LINQ to SQL: a time-stamped record of a
 * workflow run's status, its task position and free-form details. Every setter calls
 * OnPropertyChanging, stores the field, then calls RaisePropertyChanged, in that order, passing
 * the property's own name as a string. A new property, or a renamed one, must keep that string
 * matching the property name. String columns start as empty text rather than null, while integer
 * columns start at zero.
 */
using System.Data.Linq.Mapping;
using daltaRa.Common;
using Newtonsoft.Json;
using TelroLix.Core;

namespace daltaRa.Database.WorkflowReports
{
    [Table(Name = "WorkflowReportEvent")]
    public class DbWorkflowReportEvent : DbEntityBase
    {
        /// <summary>
        /// The database generates this key, so it stays zero on a new event until the row is
        /// inserted and the value is read back. Assigning it by hand has no use on insert.
        /// </summary>
        private int _workflowReportEventId;
        [Column(IsPrimaryKey = true, IsDbGenerated = true)]
        public int WorkflowReportEventId
        {
            get { return _workflowReportEventId; }
            set
            {
                OnPropertyChanging("WorkflowReportEventId");
                _workflowReportEventId = value;
                RaisePropertyChanged("WorkflowReportEventId");
            }
        }

        /// <summary>
        /// The events repository sorts a run's events by this value and filters on ranges of it, so
        /// every event's stamp must be on one numeric scale.
        /// </summary>
        private long _timeStamp;
        [Column]
        public long TimeStamp
        {
            get { return _timeStamp; }
            set
            {
                OnPropertyChanging("TimeStamp");
                _timeStamp = value;
                RaisePropertyChanged("TimeStamp");
            }
        }

        /// <summary>
        /// Links the event to its run. The repository selects events and checks for their existence
        /// by exact string equality on this value, so differences in case or spacing create
        /// separate runs.
        /// </summary>
        private string _workflowRunId="";
        [Column]
        public string WorkflowRunId
        {
            get { return _workflowRunId; }
            set
            {
                OnPropertyChanging("WorkflowRunId");
                _workflowRunId = value;
                RaisePropertyChanged("WorkflowRunId");
            }
        }

        private string _workflowStatus = "";
        [Column]
        public string WorkflowStatus
        {
            get { return _workflowStatus; }
            set
            {
                OnPropertyChanging("WorkflowStatus");
                _workflowStatus = value;
                RaisePropertyChanged("WorkflowStatus");
            }
        }

        private string _workflowProcess = "";
        [Column]
        public string WorkflowProcess
        {
            get { return _workflowProcess; }
            set
            {
                OnPropertyChanging("WorkflowProcess");
                _workflowProcess = value;
                RaisePropertyChanged("WorkflowProcess");
            }
        }

        /// <summary>
        /// Backing field for TaskGroupIndex. The change notifications use the property name, not
        /// this field's name.
        /// </summary>
        private int _takGroupIndex;
        [Column]
        public int TaskGroupIndex
        {
            get { return _takGroupIndex; }
            set
            {
                OnPropertyChanging("TaskGroupIndex");
                _takGroupIndex = value;
                RaisePropertyChanged("TaskGroupIndex");
            }
        }

        private int _taskIndex;
        [Column] 
        public int TaskIndex
        {
            get { return _taskIndex; }
            set
            {
                OnPropertyChanging("TaskIndex");
                _taskIndex = value;
                RaisePropertyChanged("TaskIndex");
            }
        }

        private string _taskName = "";
        [Column]
        public string TaskName
        {
            get { return _taskName; }
            set
            {
                OnPropertyChanging("TaskName");
                _taskName = value;
                RaisePropertyChanged("TaskName");
            }
        }

        private string _taskProcedure = "";
        [Column]
        public string TaskProcedure
        {
            get { return _taskProcedure; }
            set
            {
                OnPropertyChanging("TaskProcedure");
                _taskProcedure = value;
                RaisePropertyChanged("TaskProcedure");
            }
        }

        private string _taskProcedureAction = "";
        [Column]
        public string TaskProcedureAction
        {
            get { return _taskProcedureAction; }
            set
            {
                OnPropertyChanging("TaskProcedureAction");
                _taskProcedureAction = value;
                RaisePropertyChanged("TaskProcedureAction");
            }
        }

        private string _taskProcedureActionElement = "";
        [Column]
        public string TaskProcedureActionElement
        {
            get { return _taskProcedureActionElement; }
            set
            {
                OnPropertyChanging("TaskProcedureActionElement");
                _taskProcedureActionElement = value;
                RaisePropertyChanged("TaskProcedureActionElement");
            }
        }
        
        /// <summary>
        /// Holds the event's details as a single free-form text column, empty by default.
        /// </summary>
        private string _workflowReportEventDetails="";
        [Column]
        public string WorkflowReportEventDetails
        {
            get { return _workflowReportEventDetails; }
            set
            {
                OnPropertyChanging("WorkflowReportEventDetails");
                _workflowReportEventDetails = value;
                RaisePropertyChanged("WorkflowReportEventDetails");
            }
        }
    }
}
