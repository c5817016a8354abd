using System;
using System.Linq;
using daltaRa.BusinessLayer;
using System.IO;
using daltaRa.Database;
using daltaRa.Workflow;
using daltaRa.Common;
using daltaRa.Tasks.Common;
using System.Net.Mail;
using System.Runtime.CompilerServices;
using daltaRa.Data;
using System.Data.Linq;
using System.Windows;
using daltaRa.CSPopup;
using System.Windows.Markup;
using TelroLix.Extensions;

namespace daltaRa.Presentation.DataModels
{
    /// <summary>
    /// Wrapper for data access related to Worklows.
    /// </summary>
    public class WorkflowDataModel : DataModelBase, IDisposable
    {
        #region Constructors...

        private static bool m_maintainenceDone;

        /// <summary>
        /// Initializes a new instance of the WorkflowDataModel class.
        /// </summary>
        /// <param name="dataContext"></param>
        public WorkflowDataModel(DbDataContext dataContext) : base(dataContext)
        {
            // Maintenance runs once per process, on the first construction; the flag is static and
            // unsynchronized, so concurrent first constructions could both run it.
            if (!m_maintainenceDone)
            {
                DoDatabaseMaintenance();
                m_maintainenceDone = true;
            }
        }

        #endregion
            
        #region Public Methods...

        public void DeleteRecoveryWorkflow()
        {
            System.IO.FileInfo fi = new FileInfo(daltaRaSpecialFolders.RecoveryFilePath);
            if (fi.Exists) fi.Delete();
        }

        #endregion

        #region Public Properties...

        private string m_username = string.Empty;
        public string UserName
        {
            get { return m_username; }
            set { m_username = value; }
        }

        // Provide access to the database class for Page bindings
        public DbWorkflowRepository Workflows
        {
            get { return SysData.UofW.Workflows; }
        }

        #endregion


        #region Public Methods...

        private bool m_useExternalFile = false;

        /// <summary>
        /// Create a Task using the specified taskID and name, and add it to the task group's collection.
        /// </summary>
        /// <param name="taskGroup"></param>
        /// <param name="taskID"></param>
        /// <param name="TaskName"></param>
        /// <returns></returns>
        public wfTaskBase AddTask(wfTaskGroup taskGroup, string taskID, string TaskName)
        {
            wfTaskBase newTask = null;

            // GetSingle's result goes straight to the factory; an unknown taskID is not handled
            // here.
            newTask = wfTaskFactory.Create(SysData.UofW.Tasks.GetSingle(taskID));
            newTask.Name = TaskName;

            // Add task to taskgroup
            taskGroup.Tasks.Add(newTask);
            return newTask;
        }

        /// <summary>
        /// Create a wfTaskGroup for the given wfWorkflow and add it to the workflow.
        /// </summary>
        /// <param name="workflow"></param>
        /// <param name="taskType"></param>
        /// <returns></returns>
        public wfTaskGroup AddTaskGroup(wfWorkflow workflow, EnumTaskType taskType)
        {
            // taskType is not used; the group is created empty and appended at the end of the
            // workflow's groups.
            wfTaskGroup taskGroup = new wfTaskGroup();
            workflow.TaskGroups.Add(taskGroup);
            return taskGroup;
        }

        public wfTaskBase CreateTask(string taskID)
        {
            return wfTaskFactory.Create(SysData.UofW.Tasks.GetSingle(taskID));
        }

        /// <summary>
        /// Get FileInfo for specified fileName.
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public FileInfo GetFileInfo(string fileName)
        {
            // create a filename under the workflows folder.
            string folder = daltaRaSpecialFolders.WorkflowsFolder;
            FileInfo fi = new FileInfo(Path.Combine(folder, fileName));
            // Creates the workflows folder if needed, so callers can write to the returned path at
            // once.
            fi.CheckDirectoryExists();
            return fi;
        }

        /// <summary>
        /// Archives the workflow. This prevents it from being displayed within the list of Active Workflows.
        /// </summary>
        /// <param name="workflowID">The workflow to archive.</param>
        public void ArchiveWorkflow(string workflowID)
        {
            // An unknown ID is ignored rather than reported.
            DbWorkflow dbWorkflow = Workflows.GetSingle(workflowID);
            if (dbWorkflow == null)
                return;

            // Archiving only sets the flag; the row and its data stay in the database.
            dbWorkflow.Archived = true;
            Workflows.SaveChanges();

        }

        /// <summary>
        /// Do Database Maintenance
        /// </summary>
        public void DoDatabaseMaintenance()
        {
            using (wfTaskManager taskManager = new wfTaskManager())
            {
                // Make sure that every task in the database is valid.
                taskManager.Import();
                // Import runs before removal so the database task list reflects current task
                // definitions before unwanted entries are pruned.
                taskManager.RemoveUnwantedTasks();
            }
            
        }

        /// <summary>
        /// Retrieves the workflow from the database and returns a ready to run workflow.
        /// </summary>
        /// <param name="workflowID"></param>
        /// <param name="loadOptions"></param>
        /// <returns></returns>
        public virtual wfWorkflow Load(string workflowID, wfLoadOptions loadOptions = wfLoadOptions.All)
        {
            // The second argument to GetSingle is passed here but not by the other lookups;
            // dbWorkflow is dereferenced below without a null check.
            DbWorkflow dbWorkflow = Workflows.GetSingle(workflowID, true);
            wfWorkflow workflow = wfWorkflow.Create();

            workflow.LoadFromDBTableColumns(dbWorkflow);
            // m_useExternalFile is only ever false in this class, so the stored Data bytes are the
            // path taken; the file branch silently keeps column values only when the file is
            // absent.
            if (m_useExternalFile)
            {
                FileInfo fi = dbWorkflow.FileInfo;
                if (File.Exists(fi.FullName))
                {
                    workflow.LoadFromXMLFile(fi, loadOptions);
                }
            }
            else
            {
                // A row without XML data cannot produce a runnable workflow, so this throws
                // instead of returning a half-built one.
                if (dbWorkflow.Data == null)
                    throw new DbException("Workflow XML data not found.");
                MemoryStream ms = new MemoryStream(dbWorkflow.Data);
                // The final false and true arguments differ between this load and the report load
                // below; keep each caller's value when editing.
                workflow.LoadFromXMLStream(ms, loadOptions, false);
            }
            return workflow;
        }

        public wfWorkflow LoadWorkflowFromWFRunDatabase(string workflowRunID)
        {
            wfWorkflow workflow = wfWorkflow.Create();
            // Marks the workflow as loaded for reporting before its XML is read, so the flag is in
            // place during LoadFromXMLStream.
            workflow.IsLoadingForReports = true;
            
            // GetSingle's result is used without a null check, so an unknown run ID fails when
            // WorkflowXML is read.
            DbWorkflowRun dbWorkflow = WFData.UofW.WfRun.GetSingle(workflowRunID);

            if (dbWorkflow.WorkflowXML == null)
                throw new DbException("Workflow XML data not found.");
            MemoryStream ms = new MemoryStream(dbWorkflow.WorkflowXML);
            // Default load options are used because a run record is loaded only for viewing.
            workflow.LoadFromXMLStream(ms, default(wfLoadOptions), true);
                        
            return workflow;
        }

        /// <summary>
        /// Loads the workflow from the run file, starting at its first task.
        /// </summary>
        /// <returns></returns>
        public virtual wfWorkflow LoadWorkflowRunFile()
        {
            wfWorkflow workFlow = wfWorkflow.Create();
            workFlow.LoadFromXMLFile(daltaRaSpecialFolders.RunFilePath);
            // Both indices are reset to zero so the run file always starts at the first task of
            // the first task group, whatever position it was saved with.
            workFlow.activeTaskgroup = 0;
            workFlow.activeTask = 0;
            return workFlow;
        }

        /// <summary>
        /// Loads the workflow from the recovery file.
        /// </summary>
        /// <returns></returns>
        public virtual wfWorkflow LoadRecoveryWorkflow()
        {
            // Just directly load from the RecoveryFile. This is the running copy of the selected workflow.
            wfWorkflow workFlow = wfWorkflow.Create();
            workFlow.LoadFromXMLFile(daltaRaSpecialFolders.RecoveryFilePath);
            return workFlow;
        }

        /// <summary>
        /// Loads the workflow from the DataBase('wfID'), then from the recovery file.
        /// </summary>
        /// <param name="wfID">The workflow ID retrieved from the DataBase.</param>
        /// <returns></returns>
        public virtual wfWorkflow LoadRecoveredWorkflowRun(string wfID)
        {
            wfWorkflow wf = wfWorkflow.Create();
            // Order matters: database values are loaded first, then the recovery file is applied
            // on top of them.
            wf.LoadFromDB(wfID);
            wf.LoadFromXMLFile(daltaRaSpecialFolders.RecoveryFilePath);
            return wf;
        }

        /// <summary>
        /// Saves a Workflow in the Database and Creates a record that identifies the Workflow that can be executed. 
        /// </summary>
        /// <param name="workflow">Workflow that is being saved to the database.</param>
        public void Save(wfWorkflow workflow, bool archived)
        {
            // Trim is called on Name before the emptiness check, so a null name throws
            // NullReferenceException rather than wfException; a name of only spaces is rejected.
            if (String.IsNullOrEmpty(workflow.Name.Trim()))
                throw new wfException("Workflow has no name.");

            // Workflows are matched by name, not ID: saving under an existing name overwrites that
            // record's data and keeps its WorkflowID, CreatedDate and CreatedBy.
            DbWorkflow dbWorkflow = Workflows.GetSingleByName(workflow.Name);
            bool isNew = dbWorkflow == null;

            daltaRaDateTime dt = new daltaRaDateTime();

            if (isNew)
            {
                dbWorkflow = new DbWorkflow();
                dbWorkflow.WorkflowID = Workflows.CreateUniqueKey();
                dbWorkflow.Name = workflow.Name;
                // Dates are stored as UTC ticks of the standard date string, so precision is
                // whatever that string carries. The same conversion is repeated for ModifiedDate,
                // LastUsedDate and in SetLastUsedDateTime; keep them in step so stored dates
                // compare consistently.
                dbWorkflow.CreatedDate = DateTime.Parse(dt.GetStandardDateString(false)).ToUniversalTime().Ticks;
                dbWorkflow.CreatedBy = ActiveSession.User.Username;
            }

            dbWorkflow.ModifiedBy = ActiveSession.User.Username;
            dbWorkflow.ModifiedDate = DateTime.Parse(dt.GetStandardDateString(false)).ToUniversalTime().Ticks;
            dbWorkflow.LastUsedDate = DateTime.Parse(dt.GetStandardDateString(false)).ToUniversalTime().Ticks;
            dbWorkflow.Status = workflow.Status;
            dbWorkflow.Archived = archived;

            // Column values are copied into the workflow before it is serialized, so the XML
            // stored in Data carries the same ID, name and dates as the row.
            workflow.LoadFromDBTableColumns(dbWorkflow);
            dbWorkflow.Data = workflow.GetWorkflowInByteArray();

            // Only new rows are added; an existing row is tracked by the data context already, so
            // SaveChanges alone persists its edits.
            if (isNew)
                Workflows.Add(dbWorkflow);

            Workflows.SaveChanges();
        }

        public void SaveWorkflowRunFile(wfWorkflow workflow)
        {
            /* Create the Workflow Run file. */
            workflow.SaveAsXml(daltaRaSpecialFolders.RunFilePath);
        }

        public void SaveRecoveryWorkflow(wfWorkflow workflow)
        {
            // Just directly save to the RecoveryFile. This is the running copy of the selected workflow.
            workflow.SaveAsXml(daltaRaSpecialFolders.RecoveryFilePath);
        }

        public IQueryable<DbWorkflow> SelectAllWorkflows()
        {
            // A new repository over SysData.DataContext is used rather than the UofW one; the
            // query is deferred and runs against that context when enumerated.
            DbWorkflowRepository rot = new DbWorkflowRepository(SysData.DataContext);
            return rot.SelectAll();
        }

        /// <summary>
        /// Saves an MemoryStream as a file specified by the path.
        /// </summary>
        /// <param name="path"></param>
        /// <param name="ms"></param>
        private void SaveAsFile(string path, MemoryStream ms)
        {
            FileStream fs = new FileStream(path, FileMode.Create);
            // GetBuffer returns the whole internal buffer, which can be longer than the data, so
            // only ms.Length bytes are written.
            byte[] buffer = ms.GetBuffer();
            fs.Write(buffer, 0, (int)ms.Length);
            fs.Close();
        }


        /// <summary>
        /// Create workflow with rack scanning enabled.
        /// </summary>
        /// <returns></returns>
        public wfWorkflow CreateScanRacksWorkflow()
        {
            wfWorkflow wf = new wfWorkflow();
            wf.Name = "Scan Racks";
            wf.EnableRackScan = true;
            return wf;
        }

        /// <summary>
        /// Create workflow with tool scanning enabled.
        /// </summary>
        /// <returns></returns>
        public wfWorkflow CreateScanToolsWorkflow()
        {
            wfWorkflow wf = new wfWorkflow();
            wf.Name = "Scan Tools";
            wf.EnableToolScan = true;
            return wf;
        }

        /// <summary>
        /// Create wfWorkflow and wfTaskGroup for the specified wfTaskBase.
        /// </summary>
        /// <param name="task"></param>
        /// <returns></returns>
        private wfWorkflow CreateWorkflow(wfTaskBase task)
        {
            // Create workflow
            wfWorkflow wf = new wfWorkflow();

            // Create WF Tasks group for this task.
            wfTaskGroup tg = new wfTaskGroup();
            wf.TaskGroups.Add(tg);

            // Add the task to the taskgroup.
            tg.Tasks.Add(task);

            return wf;
        }


        #region=== Utilities ===

        public void SetLastUsedDateTime(string workflowName)
        {
            DbWorkflow dbWorkflow = SysData.UofW.Workflows.GetSingleByName(workflowName);
            if (dbWorkflow == null)
                return;

            daltaRaDateTime dt = new daltaRaDateTime();
            dbWorkflow.LastUsedDate = DateTime.Parse(dt.GetStandardDateString(false)).ToUniversalTime().Ticks;
            SysData.UofW.Workflows.SaveChanges();
        }

        public void UpdateDescription(string workflowID, string text)
        {
            DbWorkflow dbWorkflow = SysData.UofW.Workflows.GetSingle(workflowID);
            if (dbWorkflow == null) 
                return;
            // The description is written to the workflow's XML file under the workflows folder,
            // not to the database row.
            XML_Manager.UpdateDescription(GetFileInfo(dbWorkflow.FileName), text);
        }

        #endregion

        /// <summary>
        /// This loads back up a previously failed workflow run.
        /// </summary>
        /// <param name="workflowRunID"></param>
        /// <param name="loadOptions"></param>
        /// <returns></returns>
        public wfWorkflow LoadFailedWF(string workflowRunID, wfLoadOptions loadOptions)
        {
            DbWorkflowRun dbWorkflow = WFData.UofW.WfRun.GetSingle(workflowRunID);
            
            wfWorkflow workflow = wfWorkflow.Create();

            // Run-table columns are copied before the null check on the XML, so a missing-data
            // failure still leaves the columns read.
            workflow.LoadFromWfRunDBTableColumns(dbWorkflow);

            if (dbWorkflow.WorkflowXML == null)
                throw new DbException("Workflow XML data not found.");
            
            MemoryStream ms = new MemoryStream(dbWorkflow.WorkflowXML);
            workflow.LoadFromXMLStream(ms, loadOptions, false);

            return workflow;
        }

        #endregion
    }
}
