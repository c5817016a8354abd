/*
 * Records a running workflow's progress in one XML recovery file with a fixed name in the
 * workflows folder, and later puts that progress back onto a freshly loaded workflow. Progress is
 * written by SaveAsXml, called directly or through UpdateTaskAndSave after it stores a task's
 * object count in the static CurrentWorkflow. The file holds the active task group and task, each
 * task's completion state, and each deck group's positions and per-object states. WorkflowID reads
 * only the run ID from that file, and Load replays the whole file onto a workflow instance.
 * LoadRecoveryWF and LoadRecoveryWf instead apply an in-memory WorkflowRecoveryObject, and return
 * null when the failed task is not in the recoverable list.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Diagnostics;
using daltaRa.Commands;
using static daltaRa.Common.WF_RUN_TIME;
using static daltaRa.Common.DeckGroups;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.Shake;
using daltaRa.Sampler;

using TelroLix.Extensions;
using TelroLix.Helpers;
using daltaRa.Common;

namespace daltaRa.Workflow
{
    public class WFRunRestore
    {
        /// <summary>
        /// Shared workflow that UpdateTaskAndSave edits and that the parameterless SaveAsXml writes
        /// when no workflow is passed; it must be set before either is called, or the first
        /// dereference throws NullReferenceException.
        /// </summary>
        public static wfWorkflow CurrentWorkflow = null;
        public static string CurrentWorkflowRunID = string.Empty;

        public WFRunRestore()
        {
        }

        /// <summary>
        /// Stores the number of objects one task has finished, then rewrites the whole recovery
        /// file at once, so the file follows progress object by object; groupNo and taskIndex are
        /// positions in the lists, not the tasks' stored numbers.
        /// </summary>
        public static void UpdateTaskAndSave(int groupNo, int taskIndex, int objCompleted)
        {
            CurrentWorkflow.TaskGroups[groupNo].Tasks[taskIndex].ObjCompleted = objCompleted;
            SaveAsXml();
        }

        /// <summary>
        /// Writes the given workflow, or CurrentWorkflow when none is passed, to the fixed recovery
        /// file that WorkflowID and Load(wfWorkflow) later read.
        /// </summary>
        public static void SaveAsXml(wfWorkflow RecoveryWorkflow = null)
        {
            if (RecoveryWorkflow == null)
            {
                RecoveryWorkflow = CurrentWorkflow;
            }
            // The file name is a constant, so each save replaces the previous file and only the
            // latest state is kept.
            FileInfo fiRun = new FileInfo(Path.Combine(daltaRaSpecialFolders.WorkflowsFolder, string.Format("{0}.Xml", "RWF-80164A98788C")));
            TelroLix.Extensions.FileInfoExtensions.CheckDirectoryExists(fiRun);
            // The old file is deleted first, so the new file holds exactly one document.
            if (fiRun.Exists)
                fiRun.Delete();
            FileStream fs = new FileStream(fiRun.FullName, FileMode.Create);
            SaveAsXml(fs, RecoveryWorkflow);
            if (fs != null)
            {
                fs.Close();
                fs = null;
            }
        }

        /// <summary>
        /// Writes a fixed nesting: the root, a details block with the name, run ID and active task
        /// group and task, then every task of every group, then each non-null deck group with its
        /// non-null objects. The run ID comes from WorkflowRunTimeData, not from the workflow
        /// passed in. Load(Stream, wfWorkflow) reads the same tag names back.
        /// </summary>
        public static void SaveAsXml(Stream stream, wfWorkflow RecoveryWorkflow)
        {
            // Times the write for the optional console message at the end; the message is skipped
            // when an exception escapes.
            Stopwatch sw = new Stopwatch();
            sw.Start();
            try
            {
                T4XmlTextWriter tr = new T4XmlTextWriter(stream);
                tr.Formatting = Formatting.Indented;
                tr.WriteStartDocument(true);
                tr.WriteStartElement(wfRunRestore_xml.XML_RECOVERY_WF);
                tr.WriteStartElement(wfRunRestore_xml.XML_DETAILS);//wrf
                tr.Write(wfRunRestore_xml.XML_WF_NAME, RecoveryWorkflow.Name);
                tr.Write(wfRunRestore_xml.XML_WFRUN_ID, WorkflowRunTimeData.WorkflowRunID);
                // These two indices tell Load and LoadRecoveryWf where to resume the run.
                tr.Write(wfRunRestore_xml.XML_RECOVERY_TASKGROUP_INDEX, RecoveryWorkflow.activeTaskgroup);
                tr.Write(wfRunRestore_xml.XML_RECOVERY_TASK_INDEX, RecoveryWorkflow.activeTask);

                tr.WriteEndElement();//wfrd
                tr.WriteStartElement(wfRunRestore_xml.XML_TASKGROUPS);
                foreach (wfTaskGroup tg in RecoveryWorkflow.TaskGroups)
                {
                    tr.WriteStartElement(wfRunRestore_xml.XML_TASKGROUP);
                    foreach (daltaRa.Tasks.Common.wfTaskBase tsk in tg.Tasks)
                    {
                        tr.WriteStartElement(wfRunRestore_xml.XML_TASK);
                        // Each task stores its own task and group numbers, and Load uses these
                        // numbers, not the element's position, to find the task again.
                        tr.Write(wfRunRestore_xml.XML_TASKCOMPLETED, tsk.Completed);
                        tr.Write(wfRunRestore_xml.XML_TASKINDEX, tsk.TaskNo);
                        tr.Write(wfRunRestore_xml.XML_TASKGROUPINDEX, tsk.GroupNo);
                        tr.Write(wfRunRestore_xml.XML_TASK_OBJCOMPLETED, tsk.ObjCompleted);
                        tr.WriteEndElement();
                    }
                    tr.WriteEndElement();
                }
                tr.WriteEndElement();
                tr.WriteStartElement(wfRunRestore_xml.XML_DGS);
                foreach (wfDeckGroup dg in RecoveryWorkflow.DeckGroups)
                {
                    if (dg != null)
                    {
                        tr.WriteStartElement(wfRunRestore_xml.XML_DG);
                        tr.Write(wfRunRestore_xml.XML_DG_PREVIOUSLY_USED, dg.GroupPrevUsed);
                        tr.Write(wfRunRestore_xml.XML_DG_CURRENT_OBJINDEX, dg.CurrentObjIndex);
                        // CurrentRack must be set for every saved deck group, because its Position
                        // is read without a null check.
                        tr.Write(wfRunRestore_xml.XML_DG_CURRENT_RACKINDEX, dg.CurrentRack.Position);
                        tr.Write(wfRunRestore_xml.XML_DG_CURRENT_POSINDEX, dg.CurrentPosIndex);
                        tr.Write(wfRunRestore_xml.XML_DG_GROUPINDEX, dg.GroupIndex);
                        tr.WriteStartElement(wfRunRestore_xml.XML_DG_OBJs);
                        foreach (wfObj obj in dg.DeckObjects)
                        {
                            if (obj != null)
                            {
                                tr.WriteStartElement(wfRunRestore_xml.XML_DG_OBJ);
                                tr.Write(wfRunRestore_xml.XML_DG_OBJ_INDEX, obj.ObjIndex);
                                tr.Write(wfRunRestore_xml.XML_DG_OBJ_FOUND, obj.ObjFound);
                                tr.Write(wfRunRestore_xml.XML_DG_OBJ_USED, obj.ObjUsed);
                                tr.Write(wfRunRestore_xml.XML_DG_OBJ_DISPENSED, obj.ObjDispensed);
                                // Volume is written as a double and narrowed back to float when
                                // loaded.
                                tr.Write(wfRunRestore_xml.XML_DG_OBJ_VOLUME, (double)obj.InTubeVolume);
                                tr.WriteEndElement();
                            }
                        }
                        tr.WriteEndElement();
                        tr.WriteEndElement();
                    }
                }
                tr.WriteEndElement();
                tr.Close();
            }
            catch
            {
                // The bare throw keeps the original exception and its stack trace for the caller.
                throw;
            }
            if (CommonSettings.Write_To_Console)
                System.Console.WriteLine(string.Format("XML Save milliseconds: {0}", sw.ElapsedMilliseconds));
        }

        /// <summary>
        /// Tag names shared by the writer and both readers; renaming one stops files written with
        /// the old name from loading that value.
        /// </summary>
        private class wfRunRestore_xml
        {
            public const string XML_RECOVERY_WF = "WorkFlowRestoreData";
            public const string XML_DETAILS = "WorkflowDetails";
            public const string XML_WF_NAME = "WorkflowName";
            public const string XML_WFRUN_ID = "WorkflowRunID";

            public const string XML_REPORT_RECORD = "ReportRecord";

            public const string XML_RECOVERY_TASKGROUP_INDEX = "RestoreTaskGroupIdex";
            public const string XML_RECOVERY_TASK_INDEX = "RestoreTaskIndex";

            public const string XML_TASKGROUPS = "TaskGroups";
            public const string XML_TASKGROUP = "TaskGroup";
            public const string XML_TASKS = "Tasks";
            public const string XML_TASK = "Task";
            public const string XML_TASKGROUPINDEX = "TaskGroupIndex";
            public const string XML_TASKINDEX = "TaskIndex";
            public const string XML_TASKCOMPLETED = "TaskCompleted";
            public const string XML_TASK_OBJCOMPLETED = "TaskObjCompleted";

            public const string XML_DGS = "DeckGroups";
            public const string XML_DG = "DeckGroup";
            public const string XML_DG_GROUPINDEX = "DeckGroupIndex";
            public const string XML_DG_PREVIOUSLY_USED = "PreviouslyUsed";
            public const string XML_DG_CURRENT_OBJINDEX = "CurrentObjIndex";
            public const string XML_DG_CURRENT_RACKINDEX = "CurrentRackIndex";
            public const string XML_DG_CURRENT_POSINDEX = "CurrentPosIndex";
            public const string XML_DG_OBJs = "DeckObjects";
            public const string XML_DG_OBJ = "DeckObject";
            public const string XML_DG_OBJ_INDEX = "ObjectIndex";
            public const string XML_DG_OBJ_FOUND = "Found";
            public const string XML_DG_OBJ_USED = "Used";
            public const string XML_DG_OBJ_DISPENSED = "Dispensed";
            public const string XML_DG_OBJ_VOLUME = "Volume";
        }

        /// <summary>
        /// Reads only the run ID from the recovery file. A missing file throws
        /// FileNotFoundException before anything is opened. Any error while reading or parsing is
        /// swallowed, and the ID collected so far, empty if none, is returned. A parsed document
        /// with no root element returns null instead of an empty string.
        /// </summary>
        public static string WorkflowID()
        {
            FileInfo fiRun = new FileInfo(Path.Combine(daltaRaSpecialFolders.WorkflowsFolder, string.Format("{0}.Xml", "RWF-80164A98788C")));
            if (!fiRun.Exists)
                throw new FileNotFoundException("File Not Found", fiRun.FullName);
            FileStream fs = null;
            string wfrunid = string.Empty;
            try
            {
                fs = new FileStream(fiRun.FullName, FileMode.Open);
                #region Read The Whole XML Document as The DOM
                XmlDocument doc = new XmlDocument();
                // With XmlResolver set to null, external entities and DTD references in the file
                // are not resolved.
                doc.XmlResolver = null;
                doc.Load(fs);

                if (doc.DocumentElement == null)
                    return null;
                XmlElement rootElement = doc.DocumentElement;
                XmlElement restoreElement = (XmlElement)rootElement;
                XmlElement wfdElement = (XmlElement)rootElement.SelectSingleNode(wfRunRestore_xml.XML_DETAILS);
                if (wfdElement != null)
                {
                    // Falls back to an empty string when the run ID element is absent.
                    wfrunid = T4XmlTextReader.GetString(wfdElement, wfRunRestore_xml.XML_WFRUN_ID, string.Empty);
                }
                #endregion
            }
            catch { }
            finally
            {
                // The finally block closes the stream on every path, including the early null
                // return.
                if (fs != null)
                    fs.Close();
            }
            return wfrunid;
        }

        /// <summary>
        /// Opens the fixed recovery file and replays it onto wf through Load(Stream, wfWorkflow);
        /// unlike WorkflowID, parse and index errors reach the caller, and finally still closes the
        /// stream.
        /// </summary>
        public static wfWorkflow Load(wfWorkflow wf)
        {
            FileInfo fiRun = new FileInfo(Path.Combine(daltaRaSpecialFolders.WorkflowsFolder, string.Format("{0}.Xml", "RWF-80164A98788C")));
            if (!fiRun.Exists)
                throw new FileNotFoundException("File Not Found", fiRun.FullName);
            FileStream fs = null;
            try
            {
                fs = new FileStream(fiRun.FullName, FileMode.Open);
                return Load(fs, wf);
            }
            finally
            {
                if (fs != null)
                    fs.Close();
            }
        }

        /// <summary>
        /// Returns null when no recovery object is supplied; otherwise it returns the result of
        /// LoadRecoveryWf, which is itself null when the failed task is not recoverable.
        /// </summary>
        public static wfWorkflow LoadRecoveryWF(wfWorkflow wf,WorkflowRecoveryObject workflowRecoveryObject = null)
        {
            if (workflowRecoveryObject != null)
            {
                return LoadRecoveryWf(workflowRecoveryObject, wf);
            }
            else
            {
                return null;
            }                
        }

        /// <summary>
        /// Writes the saved state into wf in place and returns the same instance. When the
        /// TaskGroups or DeckGroups section is missing, the method returns early with only the
        /// state applied up to that point.
        /// </summary>
        public static wfWorkflow Load(Stream stream, wfWorkflow wf)
        {
            #region Read The Whole XML Document as The DOM
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(stream);
            if (doc.DocumentElement == null)
                return null;
            XmlNode rootElement = doc.DocumentElement;

            XmlElement restoreElement = (XmlElement)rootElement;
            XmlElement wfdElement = (XmlElement)rootElement.SelectSingleNode(wfRunRestore_xml.XML_DETAILS);
            if (wfdElement != null)
            {
                string wfName = T4XmlTextReader.GetString(wfdElement, wfRunRestore_xml.XML_WF_NAME, string.Empty);
                string wfrunid = T4XmlTextReader.GetString(wfdElement, wfRunRestore_xml.XML_WFRUN_ID, string.Empty);
                // Both indices default to -1 when their tags are missing.
                int tgidx = T4XmlTextReader.GetInt(wfdElement, wfRunRestore_xml.XML_RECOVERY_TASKGROUP_INDEX, (int)-1);
                int tidx = T4XmlTextReader.GetInt(wfdElement, wfRunRestore_xml.XML_RECOVERY_TASK_INDEX, (int)-1);
                // Example: in a group of 3 tasks, a saved index of 2 gives 3 > 2, so the run
                // restarts at task 0; an index of 1 gives 2 > 2, false, so it stays 1. The reset
                // therefore happens when the saved task is the last in its group.
                if (tidx + 1 > wf.TaskGroups[tgidx].Tasks.Count - 1)
                    tidx = 0;//start with first task in group incase we fail on the last task in a taskgroup
                wf.activeTaskgroup = tgidx;
                wf.activeTask = tidx;
            }
            // These hold the group and task numbers read from each task element.
            int gridx = -1;
            int tidx_ = -1;

            var taskGroupElements = (XmlElement)rootElement.SelectSingleNode(wfRunRestore_xml.XML_TASKGROUPS);
            if (taskGroupElements == null)
                return wf;
            else
            {
                int numTaskGroups = taskGroupElements.ChildNodes.Count;
                for (int i = 0; i < numTaskGroups; i++)
                {
                    #region Task Group
                    // Task groups are walked by element position, but each task is placed by its
                    // stored TaskGroupIndex and TaskIndex, so the nesting does not decide which
                    // task is updated.
                    var taskgroup = (XmlElement)taskGroupElements.ChildNodes[i];
                    var numTasks = taskgroup.ChildNodes.Count;
                    for (int tidx = 0; tidx < numTasks; tidx++)
                    {
                        XmlElement task = (XmlElement)taskgroup.ChildNodes[tidx];
                        gridx = T4XmlTextReader.GetInt(task, wfRunRestore_xml.XML_TASKGROUPINDEX, (int)-1);
                        tidx_ = T4XmlTextReader.GetInt(task, wfRunRestore_xml.XML_TASKINDEX, (int)-1);
                        wf.TaskGroups[gridx].Tasks[tidx_].Completed = T4XmlTextReader.GetBoolean(task, wfRunRestore_xml.XML_TASKCOMPLETED, false);
                        // The object count becomes -99 when its tag is missing.
                        wf.TaskGroups[gridx].Tasks[tidx_].ObjCompleted = T4XmlTextReader.GetInt(task, wfRunRestore_xml.XML_TASK_OBJCOMPLETED, (int)-99);
                    }
                    #endregion
                }
            }
            #endregion

            var deckGroupElements = (XmlElement)rootElement.SelectSingleNode(wfRunRestore_xml.XML_DGS);
            if (deckGroupElements == null)
                return wf;
            else
            {
                int numDeckGroups = deckGroupElements.ChildNodes.Count;
                int deckgroupIndex = -1;
                for (int i = 0; i < numDeckGroups; i++)
                {
                    #region Deck Group
                    var deckgroup = (XmlElement)deckGroupElements.ChildNodes[i];
                    deckgroupIndex = T4XmlTextReader.GetInt(deckgroup, wfRunRestore_xml.XML_DG_GROUPINDEX, (int)-1);
                    // The saved rack Position goes into RecoveryRackIndex rather than back into
                    // CurrentRack.
                    wf.DeckGroups[deckgroupIndex].RecoveryRackIndex = T4XmlTextReader.GetInt(deckgroup, wfRunRestore_xml.XML_DG_CURRENT_RACKINDEX, (int)-1);
                    wf.DeckGroups[deckgroupIndex].CurrentObjIndex = T4XmlTextReader.GetInt(deckgroup, wfRunRestore_xml.XML_DG_CURRENT_OBJINDEX, (int)-1);
                    wf.DeckGroups[deckgroupIndex].CurrentPosIndex = T4XmlTextReader.GetInt(deckgroup, wfRunRestore_xml.XML_DG_CURRENT_POSINDEX, (int)-1);
                    // The object list is taken to be the first child node of the deck group
                    // element, so the object loop depends on that element coming first.
                    var deckobjElements = (XmlElement)deckgroup.ChildNodes[(int)0];
                    int numObjs = deckobjElements.ChildNodes.Count;
                    // Objects are matched to DeckObjects by their position in the saved list;
                    // ObjIndex is then overwritten with the stored value.
                    for (int oi = 0, on = numObjs; oi < on; oi++)
                    {
                        #region Object
                        //	<wf.DeckObjects>
                        XmlElement obj = (XmlElement)deckobjElements.ChildNodes[oi];
                        if (obj != null)
                        {
                            string found = T4XmlTextReader.GetString(obj, wfRunRestore_xml.XML_DG_OBJ_FOUND, "Unknown");
                            // Enum.Parse throws ArgumentException when the stored text is not a
                            // member name; a missing tag parses the default "Unknown" instead.
                            wf.DeckGroups[deckgroupIndex].DeckObjects[oi].ObjFound = (wfObj.EnumObjFound)Enum.Parse(typeof(wfObj.EnumObjFound), found);

                            string usedStatus = T4XmlTextReader.GetString(obj, wfRunRestore_xml.XML_DG_OBJ_USED, EnumObjUsed.Unknown.ToString());
                            wf.DeckGroups[deckgroupIndex].DeckObjects[oi].ObjUsed = (EnumObjUsed)Enum.Parse(typeof(EnumObjUsed), usedStatus);

                            wf.DeckGroups[deckgroupIndex].DeckObjects[oi].ObjIndex = T4XmlTextReader.GetInt(obj, wfRunRestore_xml.XML_DG_OBJ_INDEX, (int)-1);
                            wf.DeckGroups[deckgroupIndex].DeckObjects[oi].ObjDispensed = T4XmlTextReader.GetBoolean(obj, wfRunRestore_xml.XML_DG_OBJ_DISPENSED, false);
                            // A missing volume becomes 0.
                            wf.DeckGroups[deckgroupIndex].DeckObjects[oi].InTubeVolume = (float)T4XmlTextReader.GetDouble(obj, wfRunRestore_xml.XML_DG_OBJ_VOLUME, (double)0);
                        }
                        #endregion
                    }
                    #endregion
                }
            }
            return wf;
        }



        /// <summary>
        /// Applies an in-memory recovery record onto wf and returns it, or returns null when the
        /// failed task is not recoverable. Task states are restored first, and an empty task-group
        /// list returns before any deck-group state is touched. For deck groups, a negative current
        /// object index is reset to 0, and the object being processed at the failure is marked used
        /// and dispensed.
        /// </summary>
        public static wfWorkflow LoadRecoveryWf(WorkflowRecoveryObject wfRecoveryObject, wfWorkflow wf)
        {

            string wfName = wfRecoveryObject.WorkflowDetails.WorkflowName;
            string wfrunid = wfRecoveryObject.WorkflowDetails.WorkflowRunID;
            int tgidx = wfRecoveryObject.WorkflowDetails.WorkflowRecoveryTaskGroupIndex;
            int tidx = wfRecoveryObject.WorkflowDetails.WorkflowRecoveryTaskIndex;
            // Index of the deck group in use when the run stopped; FailedInCurrentSample compares
            // each deck group's own GroupIndex against it.
            int activeDeckGroupIndex = wfRecoveryObject.WorkflowDetails.WorkflowRecoveryActiveDeckGroupIndex;

            // This check runs before any state is copied, so a record that is not recoverable
            // leaves wf unchanged.
            bool isrecoverable = WfFailedInRecoverableTask(wf, wfRecoveryObject);

            if (!isrecoverable)
            {
                return null;
            }
            // start with first task in group incase we fail on the last task in a taskgroup
            if ((tidx + 1) > (wf.TaskGroups[tgidx].Tasks.Count - 1))
                tidx = 0;
            // Same rule as in Load: a saved position on the last task of a group restarts that
            // group at task 0.
            wf.activeTaskgroup = tgidx;
            wf.activeTask = tidx;


            int gridx = -1;
            int tidx_ = -1;

            if (wfRecoveryObject.TaskGroups.Count > 0)
            {
                for (int i = 0; i < wfRecoveryObject.TaskGroups.Count; i++)
                {
                    WorkflowRecoveryTaskGroup trg = wfRecoveryObject.TaskGroups[i];

                    for (int i_ = 0; i_ < trg.Tasks.Count; i_++)
                    {
                        #region taskgroup object

                        WorkflowRecoveryTask task = trg.Tasks[i_];
                        gridx = task.TaskGroupIndex;
                        tidx_ = task.TaskIndex;
                        // Completion flags and object counts are placed by each task's stored
                        // indices.
                        wf.TaskGroups[gridx].Tasks[tidx_].Completed = task.TaskCompleted;
                        wf.TaskGroups[gridx].Tasks[tidx_].ObjCompleted = task.TaskObjectCompleted;

                        // t refers to the same task object just updated through wf.
                        wfTaskBase t = wf.TaskGroups[gridx].Tasks[tidx_];
                        string bn;
                        bn = t.BaseName;
                        // Only a BaseName of exactly "Variable Dispense" gets extra work here,
                        // while the recoverable check matches by substring; other names pass
                        // through unchanged.
                        switch (bn)
                        {
                            case "Variable Dispense":
                                if (t != null)
                                {
                                    // One volume variable per output object, with keys counted
                                    // from 1: 3 output objects give VariableVolume_1,
                                    // VariableVolume_2 and VariableVolume_3.
                                    for (int i__ = 0; i__ < t.OutputDeckGroup.ObjectCount; i__++)
                                    {
                                        string Key = string.Concat("VariableVolume_", i__ + 1);
                                        // An existing variable only has its value reloaded from
                                        // the variables bank.
                                        if (t.Variables.Contains(Key))
                                            wf.TaskGroups[gridx].Tasks[tidx_].Variables[Key].Value = t.Variables.LoadFromVariablesBank(Key);
                                        else
                                        {
                                            decimal minIncValue = 1.2M;
                                            // A missing variable is created as a FloatNum with a
                                            // per-tube label, the tool class's MaxVolume and a
                                            // minIncValue of 1.2, then filled from the bank.
                                            wf.TaskGroups[gridx].Tasks[tidx_].Variables.Add(new wfTaskVariable(Key, EnumDataType.FloatNum, "Dispense Volume [Tube:" + (i__ + 1) + "] ", 0, (float)daltaRa.Commands.CommandBase.TaskTool.ToolClass.MaxVolume, 0, "µL", minIncValue));
                                            wf.TaskGroups[gridx].Tasks[tidx_].Variables[Key].Value = t.Variables.LoadFromVariablesBank(Key);
                                            // UndoValue is read through t, the same task object,
                                            // so it equals the value just loaded.
                                            wf.TaskGroups[gridx].Tasks[tidx_].Variables[Key].UndoValue = t.Variables[Key].Value;
                                            wf.TaskGroups[gridx].Tasks[tidx_].Variables[Key].EditGroup = (int)1;
                                        }
                                    }
                                }
                                break;
                        }
                        #endregion
                    }
                }
            }
            else
            {
                // Returning here skips the deck-group restore entirely.
                return wf;
            }

            if (wfRecoveryObject.DeckGroups.Count > 0)
            {
                var deckgroupIndex = -1;
                for (int i = 0; i < wfRecoveryObject.DeckGroups.Count; i++)
                {
                    #region Deck Group
                    WorkflowRecoveryDeckGroup deckgroup = wfRecoveryObject.DeckGroups[i];
                    if (deckgroup != null)
                    {
                        deckgroupIndex = deckgroup.DeckGroupIndex;
                        // A negative saved index, for example -1, is reset to 0 so the group
                        // starts at its first object.
                        if (deckgroup.CurrentObjectIndex < 0)
                        {
                            wf.DeckGroups[deckgroupIndex].CurrentObjIndex = 0;
                        }
                        else
                        {
                            wf.DeckGroups[deckgroupIndex].CurrentObjIndex = deckgroup.CurrentObjectIndex;
                        }
                        wf.DeckGroups[deckgroupIndex].CurrentPosIndex = deckgroup.CurrentPosIndex;
                        wf.DeckGroups[deckgroupIndex].AllowSetNextObject = deckgroup.AllowSetNextObj;
                        // deckgroupIndex is the record's position key into wf.DeckGroups, while
                        // deckgroupIndex_ is that group's own GroupIndex, the value compared with
                        // the active deck group index.
                        var deckgroupIndex_ = wf.DeckGroups[deckgroupIndex].GroupIndex;
                        for (int i1 = 0; i1 < deckgroup.DeckObjects.Count; i1++)
                        {
                            #region Object
                            //	<wf.DeckObjects>
                            WorkflowRecoveryDeckObject obj = deckgroup.DeckObjects[i1];
                            if (obj != null)
                            {
                                wf.DeckGroups[deckgroupIndex].DeckObjects[i1].ObjFound = obj.Found;
                                wf.DeckGroups[deckgroupIndex].DeckObjects[i1].ObjUsed = obj.Used;
                                wf.DeckGroups[deckgroupIndex].DeckObjects[i1].ObjIndex = obj.ObjectIndex;
                                wf.DeckGroups[deckgroupIndex].DeckObjects[i1].ObjDispensed = obj.Dispensed;
                                wf.DeckGroups[deckgroupIndex].DeckObjects[i1].InTubeVolume = obj.Volume;

                                // After the saved flags are copied, the object in progress at the
                                // failure is set to Used and Dispensed unless it is Missing.
                                // Example: if the active task's deck group is at object 4, found
                                // and dispensed, object 4 gets both flags here, and the other
                                // objects keep their saved flags.
                                if (FailedInCurrentSample(wf, i1, activeDeckGroupIndex, deckgroupIndex_) && (wf.DeckGroups[deckgroupIndex].DeckObjects.Count > i1))
                                {
                                    int index = i1;
                                    if (wf.DeckGroups[deckgroupIndex].DeckObjects[index].ObjFound != wfObj.EnumObjFound.Missing)
                                    {
                                        wf.DeckGroups[deckgroupIndex].DeckObjects[index].ObjUsed = EnumObjUsed.Used;
                                        wf.DeckGroups[deckgroupIndex].DeckObjects[index].ObjDispensed = true;
                                    }
                                }
                            }
                            #endregion
                        }
                    }
                    #endregion
                }
            }
            return wf;
        }

        /// <summary>
        /// Finds the task at the recorded group and task indices and returns true if its BaseName
        /// contains any entry of RecoverableTaskList. Matching is by substring, so "Extra Tool Wash
        /// - Pre Task" also matches "Extra Tool Wash", and "spSPE Dry" also matches "SPE Dry".
        /// </summary>
        private static bool WfFailedInRecoverableTask(wfWorkflow wf, WorkflowRecoveryObject wfRecoveryObject)
        {
            bool recoverable = false;

            wfTaskBase task = wf.TaskGroups[wfRecoveryObject.WorkflowDetails.WorkflowRecoveryTaskGroupIndex].Tasks[wfRecoveryObject.WorkflowDetails.WorkflowRecoveryTaskIndex];
            var taskname = task.BaseName;

            foreach (var t in RecoverableTaskList())
            {
                if (taskname.Contains(t))
                {
                    recoverable = true;
                    break;
                }
            }

            return recoverable;
        }

        /// <summary>
        /// A new list is built on each call; because names are compared with Contains, each entry
        /// also covers longer names that include it.
        /// </summary>
        private static List<string> RecoverableTaskList()
        {
            List<string> strings = new List<string>() {
                    "Add Diluent",
                    "Add Reagent",
                    "Add Internal Standard",
                    "Add Reagent and React",
                    "Add Surrogate",
                    "Aliquot Sample",
                    "Serial Dispense",
                    "Variable Dispense",
                    "Make Up To Volume",
                    "Set Sample Volume",
                    "Batch Many To Many",
                    "Serial Dilution",

                    "µSPEed Condition",
                    "µSPEed Equilibrate",
                    "µSPEed Load",
                    "µSPEed Wash",
                    "µSPEed Dry",
                    "µSPEed Elute",

                    "spSPE Condition",
                    "spSPE Equilibrate",
                    "spSPE Load",
                    "spSPE Wash",
                    "spSPE Dry",
                    "spSPE Elute",

                    "SPEmx Condition",
                    "SPEmx Equilibrate",
                    "SPEmx Load",
                    "SPEmx Wash",
                    "SPEmx Dry",
                    "SPEmx Elute",

                    "Filter Samples",
                    "Filter Pickup Test",
                    "Aliquot pre Filtering",
                    "Vortex Mix",
                    "Magnetic Stirrer",
                    "Syringe Mix",
                    "Extra Tool Wash",
                    "Extra Tool Wash - Pre Task",
                    "Extra Tool Wash - Post Task",
                    "IO Control",
                    "Pause",
                    "Prompt",
                    "Send Email",
                    "Read PreRun Barcodes",
                    "Deck Calibration",
                    "SPE Luer Connect",
                    "SPE Vacuum Load",
                    "SPE Dry",
                    "SPE Vacuum Manifold Functions",
                    "Temperature Control"
                    };
            return strings;
        }

        /// <summary>
        /// Returns true only when currentDeckGroupIndex equals activeDeckGroupIndex and obj_index
        /// is that deck group's current object index in the active task. That object must be Found
        /// and dispensed, or already Used; a null object gives false.
        /// </summary>
        private static bool FailedInCurrentSample(wfWorkflow wf, int obj_index, int activeDeckGroupIndex, int currentDeckGroupIndex)
        {
            bool activesample = false;

            if (currentDeckGroupIndex == activeDeckGroupIndex)
            {
                // Reads from the active task's own DeckGroups collection at activeDeckGroupIndex,
                // using the activeTaskgroup and activeTask that LoadRecoveryWf has just set.
                int idx = wf.TaskGroups[wf.activeTaskgroup].Tasks[wf.activeTask].DeckGroups[activeDeckGroupIndex].CurrentObjIndex;
                if (obj_index == idx)
                {
                    if (idx >= 0)
                    {
                        wfObj obj = wf.TaskGroups[wf.activeTaskgroup].Tasks[wf.activeTask].DeckGroups[activeDeckGroupIndex].DeckObjects[idx];
                        if ((obj != null) && ((obj.ObjFound == wfObj.EnumObjFound.Found && obj.ObjDispensed) || (obj.ObjUsed == EnumObjUsed.Used)))
                        {
                            activesample = true;
                        }
                    }
                    else
                    {
                        // A negative idx can only equal a negative obj_index, and LoadRecoveryWf
                        // passes loop positions starting at 0, so that caller does not reach this
                        // branch.
                        activesample = true;
                    }
                }
            }
            return activesample;
        }
    }
}
