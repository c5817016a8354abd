using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Linq;
using daltaRa.Common;
using TelroLix.Core;

namespace daltaRa.Database
{
    /// <summary>
    /// Repository of the task types found in the task libraries, keyed by TaskID.
    /// </summary>
    public class DbTaskRepository : RepositoryBase<DbTask>
    {
        public DbTaskRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        public override bool Contains(string taskID)
        {
            return Count(c => c.TaskID == taskID) > 0;
        }

        public override bool Contains(DbTask item)
        {
            return Contains(item.TaskID);
        }

        public override DbTask GetSingle(string taskID)
        {
            return GetSingle(taskID, false);
        }

        /// <summary>
        /// Returns null for an unknown ID unless throwException is set.
        /// </summary>
        public override DbTask GetSingle(string taskID, bool throwException)
        {
            if (Contains(taskID))
                return base.GetSingle(c => c.TaskID == taskID);

            if (throwException)
                throw new DbException(string.Format("TaskID '{0}' not found", taskID));

            return null;
        }

        /// <summary>
        /// The tasks of one library file, e.g. "daltaRa.Tasks.SPEmx.dll".
        /// </summary>
        public List<DbTask> GetAllByFileName(string fileName)
        {
            return SelectByExp(c => c.FileName == fileName).ToList();
        }
    }

    /// <summary>
    /// One task type of a task library, in the Tasks table: wfTaskManager writes a row for each
    /// task it loads and wfTaskFactory makes tasks from the stored AssemblyQualifiedName.
    /// </summary>
    [Table(Name = "Tasks")]
    public class DbTask : DbEntityBase
    {
        public const string PK_TASK_ID = "TaskID";

        private string m_taskID;
        private string m_baseName = string.Empty;
        private string m_fullName = string.Empty;
        private string m_fileName = string.Empty;
        private string m_assemblyQualifiedName = string.Empty;
        private EnumTaskType m_editTaskType;
        private Int64 m_createdDate;
        private string m_version = "0";
        private bool m_isVisible;

        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = K_DBTYPE_STRING_KEY)]
        public string TaskID
        {
            get { return m_taskID; }
            set
            {
                OnPropertyChanging(PK_TASK_ID);
                m_taskID = value;
                RaisePropertyChanged(PK_TASK_ID);
            }
        }

        [Column(DbType = K_DBTYPE_NAME)]
        public string BaseName
        {
            get { return m_baseName; }
            set
            {
                OnPropertyChanging("BaseName");
                m_baseName = value;
                RaisePropertyChanged("BaseName");
            }
        }

        [Column(DbType = K_DBTYPE_NVARCHAR_200)]
        public string FullName
        {
            get { return m_fullName; }
            set
            {
                OnPropertyChanging("FullName");
                m_fullName = value;
                RaisePropertyChanged("FullName");
            }
        }

        [Column(DbType = K_DBTYPE_NAME)]
        public string FileName
        {
            get { return m_fileName; }
            set
            {
                OnPropertyChanging("FileName");
                m_fileName = value;
                RaisePropertyChanged("FileName");
            }
        }

        [Column(DbType = K_DBTYPE_NVARCHAR_500)]
        public string AssemblyQualifiedName
        {
            get { return m_assemblyQualifiedName; }
            set
            {
                OnPropertyChanging("AssemblyQualifiedName");
                m_assemblyQualifiedName = value;
                RaisePropertyChanged("AssemblyQualifiedName");
            }
        }

        [Column]
        public EnumTaskType EditTaskType
        {
            get { return m_editTaskType; }
            set
            {
                OnPropertyChanging("EditTaskType");
                m_editTaskType = value;
                RaisePropertyChanged("EditTaskType");
            }
        }

        [Column(DbType = K_DALTARA_DATE_TICKS)]
        public Int64 CreatedDate
        {
            get { return m_createdDate; }
            set
            {
                OnPropertyChanging("CreatedDate");
                m_createdDate = value;
                RaisePropertyChanged("CreatedDate");
            }
        }

        int m_sortOrder;
        /// <summary>
        /// Where the task stands in the editor's task lists (the task's gTaskSortOrder key).
        /// </summary>
        [Column]
        public int SortOrder
        {
            get { return m_sortOrder; }
            set
            {
                OnPropertyChanging("SortOrder");
                m_sortOrder = value;
                RaisePropertyChanged("SortOrder");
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
            return string.Format("TaskID={0}, BaseName={1}", m_taskID, m_baseName);
        }

        public static DbTask Create()
        {
            return new DbTask();
        }
    }
}
