using System;
using System.Data.Linq.Mapping;
using Newtonsoft.Json;

namespace daltaRa.Database
{
    /// <summary>
    /// One run of a workflow in the WorkflowRun table of the workflow run database. The key is
    /// "WFRnnnn" from DbWorkflowRunRepository.CreateUniqueKey; the times are UTC ticks.
    /// </summary>
    [Table(Name = "WorkflowRun")]
    public class DbWorkflowRun : DbEntityBase, IDisposable
    {
        public const string PK_WORKFLOW_RUN_ID = "WorkflowRunID";

        private string m_workflowRunID;
        private string m_workflowID = string.Empty;
        private string m_workflowName = string.Empty;
        private byte[] m_workflowXML;
        private Int64 m_startTime;
        private Int64 m_endTime;
        private string m_userAccountID = string.Empty;
        private string m_auditLog = string.Empty;
        private string m_instrumentSNo = string.Empty;

        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = K_DBTYPE_STRING_KEY)]
        public string WorkflowRunID
        {
            get { return m_workflowRunID; }
            set
            {
                OnPropertyChanging(PK_WORKFLOW_RUN_ID);
                m_workflowRunID = value;
                RaisePropertyChanged(PK_WORKFLOW_RUN_ID);
            }
        }

        [Column(DbType = K_DBTYPE_STRING_KEY)]
        public string WorkflowID
        {
            get { return m_workflowID; }
            set
            {
                OnPropertyChanging("WorkflowID");
                m_workflowID = value;
                RaisePropertyChanged("WorkflowID");
            }
        }

        [Column(DbType = K_DBTYPE_NAME)]
        public string WorkflowName
        {
            get { return m_workflowName; }
            set
            {
                OnPropertyChanging("WorkflowName");
                m_workflowName = value;
                RaisePropertyChanged("WorkflowName");
            }
        }

        /// <summary>
        /// The workflow file as it was run; DbXML reads it back to a file.
        /// </summary>
        [Column(DbType = K_DBTYPE_IMAGE, UpdateCheck = UpdateCheck.Never)]
        [JsonIgnore]
        public byte[] WorkflowXML
        {
            get { return m_workflowXML; }
            set
            {
                OnPropertyChanging("WorkflowXML");
                m_workflowXML = value;
                RaisePropertyChanged("WorkflowXML");
            }
        }

        [Column(DbType = K_DALTARA_DATE_TICKS)]
        public Int64 StartTime
        {
            get { return m_startTime; }
            set
            {
                OnPropertyChanging("StartTime");
                m_startTime = value;
                RaisePropertyChanged("StartTime");
            }
        }

        [Column(DbType = K_DALTARA_DATE_TICKS)]
        public Int64 EndTime
        {
            get { return m_endTime; }
            set
            {
                OnPropertyChanging("EndTime");
                m_endTime = value;
                RaisePropertyChanged("EndTime");
            }
        }

        [Column(DbType = K_DBTYPE_USER_NAME)]
        public string UserAccountID
        {
            get { return m_userAccountID; }
            set
            {
                OnPropertyChanging("UserAccountID");
                m_userAccountID = value;
                RaisePropertyChanged("UserAccountID");
            }
        }

        [Column(DbType = K_DBTYPE_AUDIT_EVENT)]
        public string AuditLog
        {
            get { return m_auditLog; }
            set
            {
                OnPropertyChanging("AuditLog");
                m_auditLog = value;
                RaisePropertyChanged("AuditLog");
            }
        }

        /// <summary>
        /// Serial number of the instrument the workflow ran on.
        /// </summary>
        [Column(DbType = K_DBTYPE_SERIAL_NO)]
        public string InstrumentSNo
        {
            get { return m_instrumentSNo; }
            set
            {
                OnPropertyChanging("InstrumentSNo");
                m_instrumentSNo = value;
                RaisePropertyChanged("InstrumentSNo");
            }
        }

        public override string ToString()
        {
            return string.Format("WorkflowRunID={0}, WorkflowName={1}", m_workflowRunID, m_workflowName);
        }

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }

        #endregion
    }
}
