/*
 * Holds one numbered group of workflow tasks and loads it from XML, saves it back and clones it.
 * The group's reported type comes from how many tasks it holds, while Load keeps the XML value,
 * falling back to the type the collection passes in. Clone rebuilds each task from its
 * database-registered type through wfTaskFactory and then copies the source task into it.
 * Disposing releases the task collection.
 */
using System;
using System.Xml;
using System.Reflection;

using System.Windows;
using System.Windows.Forms;

using TelroLix;
using TelroLix.Core;
using TelroLix.Extensions;
using TelroLix.Helpers;

using daltaRa.Common;

using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Accessories;
using daltaRa.Sampler;

using daltaRa.Tasks.Common;
using daltaRa.Tasks.Shake;
using daltaRa.Tasks.BCReader;

using daltaRa.Commands;

using daltaRa.CSPopup;

namespace daltaRa.Workflow
{
    public class wfTaskGroup : ObservableObject, IDisposable
    {
        #region Private Members

        private int m_groupNo;
        private EnumTaskType m_taskType;
        private string m_name = string.Empty;
        /// <summary>
        /// Copied by Clone; Load and Save neither read nor write it.
        /// </summary>
        private bool m_CommonTool;
        private wfTasks m_tasks;
        private wfWorkflow m_workflow;
        #endregion

        #region Constructors

        public wfTaskGroup()
        {
            // m_workflow is still null here, so the collection starts without a workflow; Clone
            // replaces it with one bound to the source group's workflow.
            m_tasks = new wfTasks(m_workflow);
        }

        #endregion

        #region Public Members

        /// <summary>
        /// Get or Set the tasks group number
        /// </summary>
        public int GroupNo
        {
            get { return m_groupNo; }
            // Change notifications come only from this setter; Load and Clone assign the field
            // directly and raise none.
            set
            {
                OnPropertyChanging("GroupNo");
                m_groupNo = value;
                RaisePropertyChanged("GroupNo");
            }
        }

        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        /// <summary>
        /// Derived from the task count, not from the stored m_taskType. One task gives Separate,
        /// while zero or two or more give Group.
        /// </summary>
        public EnumTaskType TaskType
        {
            get
            {
                if (this.Tasks.Count == 1)
                {
                    return EnumTaskType.Separate;
                }

                return EnumTaskType.Group;
            }
        }

        public bool CommonTool
        {
            get { return m_CommonTool; }
            set { m_CommonTool = value; }
        }

        public wfTasks Tasks
        {
            get { return m_tasks; }
        }

        #endregion

        #region Public Methods
        public void Add(wfTaskBase task)
        {
            m_tasks.Add(task);
        }

        #endregion

        #region Implementation of IDisposable

        /// <summary>
        /// Dispose routine for workflow task group object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose routine for workflow task group object.
        /// </summary>
        /// <param name="disposing">true for IDisposable dispose</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_tasks != null)
                {
                    m_tasks.Dispose();
                    m_tasks = null;
                }
            }
        }

        #endregion

        #region IDbXmlPersist implementation

        /// <summary>
        /// Only an explicit Undefined in the XML is replaced by the caller's type. wfTaskGroups
        /// passes Group when the XML holds more than one group, and Separate otherwise.
        /// </summary>
        public void Load(XmlElement element, wfLoadOptions options, EnumTaskType taskType)
        {
            m_groupNo = element.GetInt("GroupNo");
            m_taskType = (EnumTaskType)element.GetEnum("TaskType", EnumTaskType.Separate);
            if (m_taskType == EnumTaskType.Undefined)
            {
                m_taskType = taskType;
            }

            m_tasks.Load(element, options, m_taskType);
        }

        public void Save(T4XmlTextWriter tw)
        {
            tw.Write("GroupNo", m_groupNo);
            // Writes the count-derived type, so a group loaded as Group that holds one task is
            // saved as Separate.
            tw.Write("TaskType", (Enum)this.TaskType);
            m_tasks.Save(tw);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Splits the registered assembly-qualified name on commas. The first piece is the type
        /// name and the second the assembly to load, and the rest is dropped. A name with no comma
        /// makes split[1] throw.
        /// </summary>
        private Type GetTaskType(string taskID)
        {
            DbTask taskDB = SysData.UofW.Tasks.GetSingle(taskID);

            string[] split = taskDB.AssemblyQualifiedName.Split(new char[] { ',' });
            string typeName = split[0];
            // leave out the version details in order to prevent conflicts e.g. version 1.0.0.0 Vs 1.0.0.1
            Assembly taskAssembly = Assembly.Load(split[1]);
            return taskAssembly.GetType(typeName);
        }

        #endregion

        /// <summary>
        /// this method will create a clone of the task group object
        /// </summary>
        /// <param name="tgFrom"></param>
        /// <param name="newGroupNum"></param>
        public void Clone(wfTaskGroup tgFrom, int newGroupNum = -1)
        {
            m_CommonTool = tgFrom.CommonTool;
            // The default of -1 keeps the source group number. Any other non-negative value
            // renumbers the group, and that number is also passed to each cloned task.
            m_groupNo = newGroupNum > -1 ? newGroupNum : tgFrom.m_groupNo;
            base.HasChanges = tgFrom.HasChanges;
            m_name = tgFrom.Name;
            m_tasks = new wfTasks(tgFrom.m_workflow);
            m_taskType = tgFrom.TaskType;
            m_workflow = tgFrom.m_workflow;

            // For each task, a fresh instance of its database-registered type is appended, then
            // m_tasks.Clone copies the source task at the same index, so task order is kept.
            for (int taskIdIndex = 0; taskIdIndex < tgFrom.Tasks.Count; taskIdIndex++)
            {
                m_tasks.Add(wfTaskFactory.Create(GetTaskType(tgFrom.Tasks[taskIdIndex].TaskID)));

                m_tasks.Clone(tgFrom.Tasks[taskIdIndex], taskIdIndex, m_groupNo);
            }
        }
    }
}
