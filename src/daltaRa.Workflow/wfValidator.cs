/*
 * Checks a workflow's task groups and deck groups and records per-task findings in static status
 * tables that every instance shares. InitValidationMessages renumbers groups and tasks, then
 * builds Validation_Status as a jagged list indexed by group number and then task number. The
 * other checks look up that list through task.GroupNo and TaskNo, so it must run before them.
 * ValidateWorkflow and the AdjustGroupQty overloads compare each task's deck-group quantities with
 * its TaskQtyValidation expression (such as "O=I") and can copy counts from the task a tool is
 * inherited from. CheckGroup, CheckNeedlePositions, CheckWorkflowOrderLogic and their helpers
 * check one task's deck groups for rack geometry, capping, tube type, volumes and needle depth,
 * writing text into ValidationStatus entries.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Data.Linq;

using daltaRa.Common;
using daltaRa.BusinessLayer;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Accessories;
using daltaRa.Tasks.Common;

// TelroLix
using TelroLix.Core;

namespace daltaRa.Workflow
{
    /// <summary>
    /// Combines per-instance state (ErrList, the deck-group lists, the rack capping table) with the
    /// static status tables. Its Dispose releases nothing, because Dispose(bool) is empty.
    /// </summary>
    public class wfValidator : IDisposable
    {
        /// <summary>
        /// The list ValidateWorkflow returns; callers get this same list object, not a copy.
        /// </summary>
        private List<string> ErrList = new List<string>();

        /// <summary>
        /// Static, so every instance and the singleton write into the same table. After
        /// InitValidationMessages, Validation_Status[g][t] is the entry for task t of task group g.
        /// </summary>
        public static List<List<ValidationStatus>> Validation_Status = new List<List<ValidationStatus>>();
        /// <summary>
        /// Holds findings not tied to one task; InitValidationMessages empties it, and
        /// Clear_GeneralError_Validation_Status can also remove entries one by one.
        /// </summary>
        public static List<ValidationStatus> GeneralError_Validation_Status = new List<ValidationStatus>();

        public string PointIndent = "P25";
        public string Indent = "In25";

        /// <summary>
        /// Both accessors are marked Synchronized, and on a static property that locks on the type,
        /// so creating or replacing the instance is serialized across threads.
        /// </summary>
        public static wfValidator Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                // Lazy creation: the first get builds the instance, and later gets return it until
                // the setter clears it.
                if (m_instance == null)
                {
                    m_instance = new wfValidator();
                }
                return m_instance;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The assigned value is ignored. Any assignment, including null, disposes the
                // current instance and clears the field, so the next get builds a fresh one.
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }
        private static wfValidator m_instance = null;

        #region Init Validation_Status[][] list
        /// <summary>
        /// Rebuilds Validation_Status to match the current shape of the workflow and clears all
        /// general errors. Every method that indexes Validation_Status[task.GroupNo][task.TaskNo]
        /// relies on this having run for the same workflow; otherwise the lookup can land on the
        /// wrong entry or go out of range.
        /// </summary>
        public void InitValidationMessages(wfWorkflow wf)
        {
            if (Validation_Status != null)
            {
                for (int i = Validation_Status.Count - 1; i >= 0; --i)
                {
                    if (Validation_Status[i] != null)
                    {
                        Validation_Status.RemoveAt(i);
                    }
                }
            }
            Validation_Status.Clear();
            // Renumbering must happen before the loop below, because the loop indexes the new
            // lists by task.GroupNo and task.TaskNo. Stale numbers would put entries in the wrong
            // slot or throw.
            Fixtask_GroupNo_TaskNo(wf);

            foreach (wfTaskGroup block in wf.TaskGroups)
            {
                // One inner list per task group, appended in the same order Fixtask_GroupNo_TaskNo
                // numbered them, so the outer index equals block.GroupNo. For example, groups
                // holding 2 and 1 tasks give [[s(0,0), s(0,1)], [s(1,0)]].
                Validation_Status.Add(new List<ValidationStatus>());
                foreach (wfTaskBase task in block.Tasks)
                {
                    // Adding first and then indexing by TaskNo works because tasks are visited in
                    // the order 0, 1, 2, which is the order TaskNo was assigned, so each new entry
                    // sits at index TaskNo.
                    Validation_Status[task.GroupNo].Add(new ValidationStatus());
                    Validation_Status[task.GroupNo][task.TaskNo].GroupNo = block.GroupNo;
                    Validation_Status[task.GroupNo][task.TaskNo].TaskNo = task.TaskNo;
                }
            }

            Clear_GeneralError_Validation_Status();
        }

        /// <summary>
        /// With no token, every general entry is removed. With a token, only entries whose
        /// ErrorText contains it are removed. A null token throws at the Length check.
        /// </summary>
        public void Clear_GeneralError_Validation_Status(string errText_token_for_targeted_removal = "")
        {
            if (GeneralError_Validation_Status != null)
            {
                if (errText_token_for_targeted_removal.Length > 0)
                {
                    // The loop walks backwards so RemoveAt does not shift entries that have not
                    // been visited yet.
                    for (int i = GeneralError_Validation_Status.Count - 1; i >= 0; --i)
                    {
                        if (GeneralError_Validation_Status[i] != null && GeneralError_Validation_Status[i].ErrorText.Contains(errText_token_for_targeted_removal))
                        {
                            GeneralError_Validation_Status.RemoveAt(i);
                        }
                    }
                }
                else
                    GeneralError_Validation_Status.Clear();
            }
        }

        /// <summary>
        /// Numbers task groups from 0 in list order, and tasks from 0 within each group, restarting
        /// at each group. For example, groups [A,B] and [C] give A=(0,0), B=(0,1), C=(1,0). Each
        /// task's GroupNo is set to its group's number.
        /// </summary>
        public void Fixtask_GroupNo_TaskNo(wfWorkflow wf)
        {      // This fixes the blocknumbers and task numbers
            int blockNo = -1;
            int taskNo = -1;

            foreach (wfTaskGroup block in wf.TaskGroups)
            {
                blockNo++;
                taskNo = -1;
                block.GroupNo = blockNo;

                foreach (wfTaskBase task in block.Tasks)
                {
                    taskNo++;
                    task.GroupNo = blockNo;
                    task.TaskNo = taskNo;
                }
            }
        }
        #endregion

        /// <summary>
        /// Standard dispose pattern. Because Dispose(bool) is empty, disposing has no effect beyond
        /// suppressing finalization; the Instance setter still calls it before dropping the
        /// singleton.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }

        #region wfValidator Main Validation methods

        /// <summary>
        /// Distinct deck-group indexes used by the workflow's tasks; LoadDeckGroupList rebuilds it.
        /// </summary>
        public List<Int32> WF_DeckGroups;
        /// <summary>
        /// Rack-type input and aux groups with their task details; LoadDeckGroupList rebuilds it
        /// and also publishes it to CommandBase.WorkflowSampleDeckGroups.
        /// </summary>
        public List<CommandBase.SampleDeckGroup> WF_SampleDeckGroups;

        /// <summary>
        /// Passes the workflow's racks to RacksDataModel.CheckInstalledRacks and disposes the model
        /// in the finally block, even if the check throws. The returned code is Success unless an
        /// exception propagates.
        /// </summary>
        public CompletionCode ValidateRacks(wfWorkflow workflow)
        {
            CompletionCode completionCode = CompletionCode.Success;

            RacksDataModel racksData = null;
            try
            {
                racksData = new RacksDataModel();

                racksData.CheckInstalledRacks(workflow.WFRacks);
            }
            finally
            {
                if (racksData != null)
                {
                    racksData.Dispose();
                    racksData = null;
                }
            }
            return completionCode;
        }
        /// <summary>
        /// Each required slot (HasXGroup equal to True) with no deck group fires its own
        /// FailedValidation message through wfMessageRouter, so up to three messages can go out.
        /// Nothing is written to Validation_Status, and the return value is Success in every case.
        /// </summary>
        public CompletionCode ValidateTubeGroupsExist(wfTaskBase task)
        {
            CompletionCode completioncode = CompletionCode.Success;
            if (task.HasInputGroup == EnumHasGroup.True && task.InputDeckGroup == null)
            {
                wfMessageRouter.FireMessage(new wfMessageEventArgs(EnumMessageID.FailedValidation, task.GroupNo, task.Name, String.Format("Task {0} requires an input deck group", task.Name)));
            }
            if (task.HasOutputGroup == EnumHasGroup.True && task.OutputDeckGroup == null)
            {
                wfMessageRouter.FireMessage(new wfMessageEventArgs(EnumMessageID.FailedValidation, task.GroupNo, task.Name, String.Format("Task {0} requires an output deck group", task.Name)));
            }
            if (task.HasAuxGroup == EnumHasGroup.True && task.AuxDeckGroup == null)
            {
                wfMessageRouter.FireMessage(new wfMessageEventArgs(EnumMessageID.FailedValidation, task.GroupNo, task.Name, String.Format("Task {0} requires a reagent deck group", task.Name)));
            }
            return completioncode;
        }

        /// <summary>
        /// Sets every non-null deck group's ValidationCount to its physical object count. This
        /// gives the quantity pass a known starting value.
        /// </summary>
        private void ResetDeckGroupQty(wfWorkflow wf)
        {
            foreach (wfDeckGroup dg in wf.DeckGroups)
            {
                if (dg != null)
                    dg.ValidationCount = dg.DeckObjects.Count();
            }
        }

        /// <summary>
        /// Tasks are adjusted in workflow order, and this order matters: AdjustGroupQty(task) can
        /// raise a group's ValidationCount, and a later task sharing that group reads the raised
        /// value.
        /// </summary>
        public List<String> ValidateWorkflow(wfWorkflow wf)
        {
            // Bad things happen if the deckgroups aren't reset before tube group qty validation is done!
            // I know in this new methodology it might not matter whether a task has "O:I" in the
            // task qty validation, but the deck groups still need to be reset anyway.
            ResetDeckGroupQty(wf);

            foreach (wfTaskGroup block in wf.TaskGroups)
            {
                foreach (wfTaskBase task in block.Tasks)
                {
                    AdjustGroupQty(task);
                }
            }
            return ErrList;
        }

        /// <summary>
        /// One parsed clause of a quantity expression: the comparison operator and the two group
        /// codes on either side of it.
        /// </summary>
        class ValidationData
        {
            public string function;
            public string[] validationGroups;
        }
        /// <summary>
        /// Parses TaskQtyValidation into clauses. An empty expression returns null, which the
        /// caller treats as nothing to check. The expression is split on ':' into clauses, and each
        /// clause is then split on an operator character.
        /// </summary>
        private List<ValidationData> GetValidationData(wfTaskBase task)
        {
            if (task.TaskQtyValidation == string.Empty)
                return null;

            var data = new List<ValidationData>();
            // Operators are tried in this order, and the first one found anywhere in the whole
            // expression (not just the current clause) is used for the clause. A clause with no
            // operator adds no entry. For example, "O=I" yields one entry with function "=" and
            // groups ["O","I"].
            string[] functions = new string[] { "=", ">", "<" };
            string[] tasks = task.TaskQtyValidation.Split(':');
            for (int i = 0; i < tasks.Count(); i++)
            {
                for (int j = 0; j < functions.Count(); j++)
                {
                    if (task.TaskQtyValidation.Contains(functions[j]))
                    {
                        data.Add(new ValidationData());
                        data[i].function = functions[j];
                        data[i].validationGroups = tasks[i].Split(data[i].function.ToCharArray());
                        break;
                    }
                }
            }
            return data;
        }

        #region GroupQuantity validation/adjustment methods
        /// <summary>
        /// Works over the whole workflow in three passes. First, each task is adjusted on its own.
        /// Second, tasks that inherit a tool copy a quantity from the task they inherit from.
        /// Third, any deck group whose count is still 0 gets its physical object count.
        /// </summary>
        public void AdjustGroupQty(wfWorkflow wf)
        {
            for (int i = 0; i < wf.TaskGroups.Count; ++i)
            {
                // Null task groups are skipped only in this first pass.
                if (wf.TaskGroups[i] == null) continue;
                for (int j = 0; j < wf.TaskGroups[i].Tasks.Count; ++j)
                {
                    AdjustGroupQty(wf.TaskGroups[i].Tasks[j]);
                }
            }

            for (int i = 0; i < wf.TaskGroups.Count; ++i)
            {
                for (int j = 0; j < wf.TaskGroups[i].Tasks.Count; ++j)
                {
                    // Only tasks that inherit a tool take part in this pass. The source task's
                    // position comes from InheritedToolInfo and is used directly as indexes into
                    // wf.TaskGroups.
                    if (wf.TaskGroups[i].Tasks[j].InheritTool != ToolData.EnumInheritToolData.NotApplicable)
                    {
                        int itool_g = wf.TaskGroups[i].Tasks[j].InheritedToolInfo.inheritTool_GroupIndex;
                        int itool_t = wf.TaskGroups[i].Tasks[j].InheritedToolInfo.inheritTool_TaskIndex;
                        int taskInQty = -1;
                        int taskOutQty = -1;

                        // The whole TaskQtyValidation string is used as the group code. It
                        // resolves to a deck group only when it is exactly "I", "A", "O" or "CI"
                        // after trimming and upper-casing; otherwise dg is null and the task is
                        // skipped.
                        wfDeckGroup dg = GetDeckGroupFromStr(wf.TaskGroups[i].Tasks[j].TaskQtyValidation, wf.TaskGroups[i].Tasks[j]);
                        if (dg != null)
                        {
                            if (wf.TaskGroups[i].Tasks[j].InheritTool != ToolData.EnumInheritToolData.SpeedAssayBuilder)
                            {
                                wfTaskBase takeQtyFromTask = wf.TaskGroups[itool_g].Tasks[itool_t];
                                // The source task's output group is preferred. Its input group is
                                // used only when the source declares no output group at all
                                // (HasOutputGroup is False). For example, a source output group
                                // with ValidationCount 8 sets dg.ValidationCount to 8. If an
                                // output group is declared but null, dg keeps its count.
                                if (takeQtyFromTask.HasOutputGroup != EnumHasGroup.False)
                                {
                                    if (takeQtyFromTask.OutputDeckGroup != null)
                                    {
                                        taskOutQty = takeQtyFromTask.OutputDeckGroup.ValidationCount;
                                        dg.ValidationCount = taskOutQty;
                                    }
                                }
                                else
                                {
                                    if (takeQtyFromTask.HasInputGroup != EnumHasGroup.False)
                                    {
                                        if (takeQtyFromTask.InputDeckGroup != null)
                                        {
                                            taskInQty = takeQtyFromTask.InputDeckGroup.ValidationCount;
                                            dg.ValidationCount = taskInQty;
                                        }
                                    }
                                }
                            }
                            else if(wf.TaskGroups[i].Tasks[j].InheritTool == ToolData.EnumInheritToolData.SpeedAssayBuilder)
                            {
                                // SpeedAssayBuilder inheritance fixes the quantity at 1, whatever
                                // the source task holds.
                                dg.ValidationCount = 1;
                            }
                        }
                    }
                }
            }

            // Clean-up steps (finalize aux/iqty setting if they weren't acquired in the process above)
            for (int i = 0; i < wf.DeckGroups.Count; ++i)
            {
                if (wf.DeckGroups[i] != null)
                {
                    // A count of 0 means no earlier step set it, so the group falls back to its
                    // physical object count.
                    if (wf.DeckGroups[i].ValidationCount == 0)
                        wf.DeckGroups[i].ValidationCount = wf.DeckGroups[i].DeckObjects.Count();
                }
            }
        }

        // This is a method to be called specifically under validation the task is saved (i.e. during WF_Editor use through the UI)
        public void AdjustGroupQty(wfTaskBase task)
        {
            // SetCommonGroups runs before parsing, ahead of any lookup of the "CI" code through
            // GetCommonValidationGroup.
            task.SetCommonGroups();

            var validationData = GetValidationData(task);
            if (validationData == null) return;

            for (int count = 0; count < validationData.Count; ++count)
            {
                // Index 0 is the left operand and index 1 is the right one. A clause is checked
                // only when both codes resolve to deck groups.
                wfDeckGroup group1 = GetDeckGroupFromStr(validationData[count].validationGroups[0], task);
                wfDeckGroup group2 = GetDeckGroupFromStr(validationData[count].validationGroups[1], task);

                if (group1 != null && group2 != null)
                {
                    // An accessory left group with rack class ID "7712" ends the whole method, so
                    // any later clauses are not examined.
                    if (group1.IsAccessory && group1.RackClassID == "7712") return;
                    
                    bool conditionValidated = false;
                    string errorMsg = string.Empty;
                    // A right-hand group that has no count yet takes its physical object count, so
                    // the comparison below never runs against an unset 0.
                    if (group2.ValidationCount == 0)
                    {
                        group2.ValidationCount = group2.DeckObjects.Count();
                    }
                    // For "Variable Dispense" tasks, the left group's count is reset to its
                    // physical object count each time, which discards any count raised by earlier
                    // tasks.
                    if (task.BaseName == "Variable Dispense")
                    {
                        group1.ValidationCount = group1.DeckObjects.Count();
                    }

                    // The left group's physical object count is compared with the right group's
                    // ValidationCount. Both "=" and ">" pass when the left group has at least as
                    // many objects; "<" passes only when it has strictly fewer. For example, with
                    // "O=I", 4 output tubes and an input count of 9 fail the check.
                    switch (validationData[count].function)
                    {
                        case "=":
                            if (group1.DeckObjects.Count() >= group2.ValidationCount)
                                conditionValidated = true;
                            break;
                        case ">":
                            if (group1.DeckObjects.Count() >= group2.ValidationCount)
                                conditionValidated = true;
                            break;
                        case "<":
                            if (group1.DeckObjects.Count() < group2.ValidationCount)
                                conditionValidated = true;
                            break;
                    }

                    bool messageErr = false;

                    // When the condition holds, a left count below the right is raised to match
                    // it. Example: counts 4 and 9 with 12 objects give a left count of 9, plus a
                    // warning because 4 was non-zero. A left count above the right is left as it
                    // is but still warned about.
                    if (conditionValidated)
                    {
                        //the two groups are set correctly...ex 4:4
                        if (group1.ValidationCount < group2.ValidationCount)
                        {
                            // A left count of 0 means it was never set, so raising it from 0 is
                            // silent.
                            if (group1.ValidationCount != 0)
                                messageErr = true;
                            //the first group is deficient in qty...ex 4:9
                            group1.ValidationCount = group2.ValidationCount;
                        }
                        else if (group1.ValidationCount > group2.ValidationCount)
                        {
                            //the first group major in qty...ex 9:4
                            messageErr = true;
                        }
                    }
                    else
                    {
                        // The insufficiency message names the left group through GetObjectDesc.
                        // The Contains check keeps repeated runs from stacking the same error,
                        // because the ErrorText setter appends rather than replaces.
                        string groupName = GetObjectDesc(validationData[count].validationGroups[0], task);

                        errorMsg = String.Format("<point> Insufficient {0}(s) to complete this task", groupName);
                        if (!Validation_Status[task.GroupNo][task.TaskNo].ErrorText.Contains(errorMsg))
                        {
                            Validation_Status[task.GroupNo][task.TaskNo].ErrorText = errorMsg;
                        }
                        // A failed condition also flags the variation warning, unless the left
                        // count was still unset at 0.
                        if (group1.ValidationCount != 0)
                            messageErr = true;
                    }
                    if (messageErr)
                    {
                        // The warning is added only when the task's warning text does not already
                        // contain it.
                        string warning = "<point> A variation in the number of output tubes processed in this task has been identified. If this is intentional disregard this warning.";
                        if (!Validation_Status[task.GroupNo][task.TaskNo].WarningText.Contains(warning))
                        {
                            Validation_Status[task.GroupNo][task.TaskNo].WarningText += warning;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks the input, then aux, then output slot, and returns the first non-null group whose
        /// role type equals groupIs. If none matches, it returns null.
        /// </summary>
        public wfDeckGroup GetDeckGroupIs(EnumGroupIs groupIs, wfTaskBase task)
        {
            if (task.InputDeckGroup != null && task.InputIsType == groupIs)
            {
                return task.InputDeckGroup;
            }
            else if (task.AuxDeckGroup != null && task.AuxIsType == groupIs)
            {
                return task.AuxDeckGroup;
            }
            else if (task.OutputDeckGroup != null && task.OutputIsType == groupIs)
            {
                return task.OutputDeckGroup;
            }

            return null;
        }

        /// <summary>
        /// Maps a trimmed, case-insensitive code to one of the task's deck groups: "I", "A" or "O"
        /// to that slot, and "CI" to the common input validation group. Any other code gives null.
        /// A null code throws at Trim.
        /// </summary>
        private wfDeckGroup GetDeckGroupFromStr(string group, wfTaskBase task)
        {
            switch (group.Trim().ToUpper())
            {
                case "I":
                    if (task.InputDeckGroup == null) return null;
                    return task.InputDeckGroup;
                case "A":
                    if (task.AuxDeckGroup == null) return null;
                    return task.AuxDeckGroup;
                case "O":
                    if (task.OutputDeckGroup == null) return null;
                    return task.OutputDeckGroup;
                case "CI":
                    return task.GetCommonValidationGroup(EnumGroupType.Input);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Gives the same codes as text for messages, with "CI" reported using the input group's
        /// ID. Unknown codes give an empty string.
        /// </summary>
        private string GetObjectDesc(string group, wfTaskBase task)
        {
            switch (group.Trim().ToUpper())
            {
                case "I":
                    return task.InputGroupID;
                case "A":
                    return task.AuxGroupID;
                case "O":
                    return task.OutputGroupID;
                case "CI":
                    return task.InputGroupID;
                default:
                    return string.Empty;
            }
        }
        #endregion
        #endregion

        #region wfValidator Individual Task Validation

        /// <summary>
        /// Only the aux slot produces a result here. When the aux deck group is an accessory,
        /// AccessoryBase.AccCommand runs "ValidateAcc" for the rack class of the group's start
        /// rack. Any exception, including a bad index, is logged through SysDebug and swallowed, so
        /// a failure leaves no status entry.
        /// </summary>
        public void ValidateTubegroups(wfWorkflow wf, int groupIndex, int taskIndex)
        {
            try
            {
                int dgn = -1;
                wfDeckGroup deckGroup = new wfDeckGroup();
                wfTaskBase task = wf.TaskGroups[groupIndex].Tasks[taskIndex];

                if (task.InputGroupIndex > -1)
                {
                    dgn = task.InputGroupIndex;
                }
                if (task.AuxGroupIndex > -1)
                {
                    dgn = task.AuxGroupIndex;
                    deckGroup = wf.DeckGroups[dgn];

                    if (deckGroup.IsAccessory)
                    {
                        object retVal = AccessoryBase.AccCommand(new object[] { task, deckGroup, task.AuxGroupDesc }, "ValidateAcc", DeckData.gWFRacks[deckGroup.StartRack].ClassID);
                        // The result is cast to string, so a non-string result throws and is
                        // caught below. A non-empty string becomes an error prefixed with "<point>
                        // ".
                        if ((string)retVal != string.Empty) { Validation_Status[groupIndex][taskIndex].ErrorText = "<point> " + (object)retVal; }
                    }
                }
                if (task.OutputGroupIndex > -1)
                {
                    dgn = task.OutputGroupIndex;
                }
            }
            catch (Exception e)
            { SysDebug.WriteDebugError(e);}
        }

        /// <summary>
        /// Rebuilds both lists from scratch. Deck-group indexes above 0 are collected from each
        /// task's input, aux and output slots. Tasks whose BaseName contains "Extra Tool Wash" are
        /// skipped, and output groups of the "Base_SPE_CEW" and "Base_SPE_Load" base classes are
        /// not collected.
        /// </summary>
        public void LoadDeckGroupList(wfWorkflow wf)
        {
            if (WF_DeckGroups != null)
            {
                WF_DeckGroups.Clear();
                WF_DeckGroups = null;
            }
            if (WF_SampleDeckGroups != null)
            {
                WF_SampleDeckGroups.Clear();
                WF_SampleDeckGroups = null;
            }
            WF_DeckGroups = new List<Int32>();
            WF_SampleDeckGroups = new List<CommandBase.SampleDeckGroup>();

            // Placeholder entry so the comparison loops below run at least once
            CommandBase.SampleDeckGroup tempGroup = new CommandBase.SampleDeckGroup();
            // The placeholder is marked by its task name, "TempObjectToDelete", and is removed by
            // that name after the scan.
            tempGroup.SetData(true, -1, -1, -1, "TempObjectToDelete");
            WF_SampleDeckGroups.Add(tempGroup);

            foreach (wfTaskGroup block in wf.TaskGroups)
            {
                foreach (wfTaskBase task in block.Tasks)
                {
                    if (task.BaseName.Contains("Extra Tool Wash")) continue;

                    // The test is > 0, so index 0 is excluded as well as the unset value -1.
                    if (task.InputGroupIndex > 0)
                    {
                        if (!WF_DeckGroups.Contains(task.InputGroupIndex))
                            WF_DeckGroups.Add(task.InputGroupIndex);

                        // A new entry is created when an existing entry's index differs, but only
                        // for rack-type slots. Whether a repeat is rejected depends on how
                        // SampleDeckGroup defines equality for Contains. The loop bound grows as
                        // entries are added.
                        for (int i = 0; i < WF_SampleDeckGroups.Count; i++)
                        {
                            if (WF_SampleDeckGroups[i].index != task.InputGroupIndex && task.InputIsType == EnumGroupIs.IsRack)
                            {
                                CommandBase.SampleDeckGroup sampleGroup = new CommandBase.SampleDeckGroup();
                                sampleGroup.SetData(task.isSequentialTask, task.InputGroupIndex, task.TaskNo, task.GroupNo, task.Name);
                                if (!WF_SampleDeckGroups.Contains(sampleGroup))
                                    WF_SampleDeckGroups.Add(sampleGroup);
                            }
                        }
                    }
                    if (task.AuxGroupIndex > 0)
                    {
                        if (!WF_DeckGroups.Contains(task.AuxGroupIndex))
                            WF_DeckGroups.Add(task.AuxGroupIndex);

                        for (int i = 0; i < WF_SampleDeckGroups.Count; i++)
                        {
                            if (WF_SampleDeckGroups[i].index != task.AuxGroupIndex && task.AuxIsType == EnumGroupIs.IsRack)
                            {
                                CommandBase.SampleDeckGroup sampleGroup = new CommandBase.SampleDeckGroup();
                                sampleGroup.SetData(task.isSequentialTask, task.AuxGroupIndex, task.TaskNo, task.GroupNo, task.Name);
                                if (!WF_SampleDeckGroups.Contains(sampleGroup))
                                    WF_SampleDeckGroups.Add(sampleGroup);
                            }
                        }
                    }
                    // Output groups are added to the index list only; they never produce
                    // sample-group entries.
                    if (task.OutputGroupIndex > 0 && !WF_DeckGroups.Contains(task.OutputGroupIndex)
                        && task.BaseClass != "Base_SPE_CEW" && task.BaseClass != "Base_SPE_Load")
                    {
                        WF_DeckGroups.Add(task.OutputGroupIndex);
                    }
                }
            }

            for (int i = 0; i < WF_SampleDeckGroups.Count; i++)
            {
                if (WF_SampleDeckGroups[i].taskName == "TempObjectToDelete")
                    WF_SampleDeckGroups.RemoveAt(i);
            }
            // Publishes the same list object to the CommandBase static, so later changes to
            // WF_SampleDeckGroups are visible there too.
            CommandBase.WorkflowSampleDeckGroups = WF_SampleDeckGroups;
        }

        /// <summary>
        /// Checks one slot of one task and stops at the first failure, writing an error and
        /// returning false. It returns true only when every check passes. Checks on the group's
        /// geometry run only when the slot has both an index of -1 or more and a deck group. The
        /// index checks (-2, -1), tube type and volume follow.
        /// </summary>
        public bool CheckGroup(wfWorkflow wf, int taskGroupIndex, int taskIndex, EnumGroupType GroupPos)
        {
            int groupIndex = -1;
            string groupID = string.Empty;
            string objectType = string.Empty;
            wfDeckGroup deckGroup = null;
            wfTaskBase task = wf.TaskGroups[taskGroupIndex].Tasks[taskIndex];

            switch (GroupPos)
            {
                case EnumGroupType.Input:
                    groupIndex = task.InputGroupIndex;
                    groupID = task.InputGroupID;
                    deckGroup = task.InputDeckGroup;
                    objectType = task.InputObjectType;
                    break;
                case EnumGroupType.Aux:
                    groupIndex = task.AuxGroupIndex;
                    groupID = task.AuxGroupID;
                    deckGroup = task.AuxDeckGroup;
                    objectType = task.AuxObjectType;
                    break;
                case EnumGroupType.Output:
                    groupIndex = task.OutputGroupIndex;
                    groupID = task.OutputGroupID;
                    deckGroup = task.OutputDeckGroup;
                    objectType = task.OutputObjectType;
                    break;
            }

            if (groupIndex > -1 && deckGroup != null)
            {
                // Rejects a group whose end rack comes before its start rack.
                if (deckGroup.EndRack < deckGroup.StartRack)
                {
                    Validation_Status[taskGroupIndex][taskIndex].ErrorText = String.Format("<point>The deck group {0} selected for '{1}' has incompatible start and end rack positions. Please re-create it again. If the problem persist, please contact Tech Support.", deckGroup.Name, groupID);
                    return false;
                }
                // The group's stored objects must fit the rack: both positions within MaxObjects,
                // the object count equal to what CalculateDeckObjectCount derives from the rack
                // span, and no null entries.
                if (deckGroup.StartPos > deckGroup.CurrentRack.MaxObjects
                    || deckGroup.EndPos > deckGroup.CurrentRack.MaxObjects
                    || deckGroup.DeckObjects.Count != CalculateDeckObjectCount(deckGroup)
                    || AnyDeckObjectIsNull(deckGroup))
                {
                    Validation_Status[taskGroupIndex][taskIndex].ErrorText = String.Format("<point>The deck group number {0} selected for '{1}' has incompatible start and end positions. This could be due to a Rack update. Please delete and re-create this group. If you have not updated the software or if the problem persist after recreating the group, please contact Tech Support.", deckGroup.GroupIndex, groupID);
                    return false;
                }

                // For rack class "0052", this only adds a warning, and only when the workflow's
                // last-edited version string is non-empty and earlier than the cutoff (CompareTo >
                // 0 means the cutoff is later). new Version throws on a malformed string.
                Version cutoffVersion = AppGlobals.SPEMX_RACKPOSITION_CUTOFF_VERSION;
                if (deckGroup.CurrentRack != null && deckGroup.CurrentRack.ClassID == "0052"
                    && wf.m_softVerLastEditedIn != ""
                    && cutoffVersion.CompareTo(new Version(wf.m_softVerLastEditedIn)) > 0)
                {
                    Validation_Status[taskGroupIndex][taskIndex].WarningText = String.Format("<point>This workflow was last edited in an older software version: {0}. The {1} has been updated. Please verify that the number of cartridges and their positions are correct and save workflow before continuing.", wf.m_softVerLastEditedIn, deckGroup.CurrentRack.RackClass.Name);
                }

                // Records or compares capping per rack in RackTubesCapped, which keeps its state
                // across calls until ResetCheckedCapped.
                CheckCapped(deckGroup, taskGroupIndex, taskIndex);

                // The object type is checked at the group's start position.
                if (!deckGroup.CurrentRack.IsType(objectType, deckGroup.StartPos, true))
                {
                    Validation_Status[taskGroupIndex][taskIndex].ErrorText = String.Format("<point>The deck group {0} selected for '{1}' is not supported for this task. Please re-select the deck group for '{1}' for this task.", deckGroup.Name, groupID);
                    return false;
                }
            }

            // An index of -2 fails silently, without a message.
            if (groupIndex == -2) return false;

            // An index of -1 means nothing was selected. For example, groupID "Sample Tube" gives
            // "The Sample Tubes are not selected for this task.", while IDs containing "Vortex
            // Mix" get the singular wording.
            if (groupIndex == -1)
            {
                Validation_Status[taskGroupIndex][taskIndex].ErrorText = "<point> The "
                    + (groupID.Contains("Vortex Mix") ? groupID + " has not been selected for this task." : groupID + "s are not selected for this task.");

                // Removes VariableVolume_1, VariableVolume_2 and so on, stopping at the first
                // missing number. For example, with _1, _2 and _4 present, it removes _1 and _2
                // and leaves _4.
                if (task.Variables.Contains("Variable Volumes"))
                {
                    int volumeNo = 1;
                    string suffix = volumeNo.ToString();
                    while (task.Variables.Contains("VariableVolume_" + suffix))
                    {
                        task.Variables.Remove("VariableVolume_" + suffix);
                        volumeNo++;
                        suffix = volumeNo.ToString();
                    }
                }
                return false;
            }

            // The tube-type and volume checks index wf.DeckGroups by groupIndex, so the index must
            // be valid at this point.
            if (!IsTubeTypeSelected(wf, groupIndex, GroupPos))
            {
                Validation_Status[taskGroupIndex][taskIndex].ErrorText = "<point> Select a tube type for " + groupID + "s (" + wf.DeckGroups[groupIndex].StrGroupIndex + ")";
                return false;
            }

            if (VolumeRequired(wf, taskGroupIndex, taskIndex, GroupPos))
            {
                Validation_Status[taskGroupIndex][taskIndex].ErrorText = "<point> The volume(s) need to be set for the " + groupID + "s (" + wf.DeckGroups[groupIndex].StrGroupIndex + ")";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Counts the positions a group spans, stepping through racks by MatSpan, so MatSpan must
        /// be at least 1 for the loop to advance. For example, StartRack 1, EndRack 2, MatSpan 1,
        /// StartPos 3, EndPos 5 and MaxObjects 24 give (24-3+1) + (5-0+1) = 28. It returns -1 when
        /// EndRack &lt; StartRack.
        /// </summary>
        public int CalculateDeckObjectCount(wfDeckGroup dg)
        {
            int count = 0;

            if (dg.StartRack <= dg.EndRack)
            {
                int matSpan = dg.CurrentRack.RackClass.MatSpan;

                for (int i = dg.StartRack; i <= dg.EndRack; i += matSpan)
                {
                    int start = 0;
                    int end = 0;

                    // Only the first rack starts at StartPos; every later rack keeps start at 0.
                    if (i == dg.StartRack)
                    {//First Rack in group selection,use starting tube position
                        start = dg.StartPos;
                    }
                    if (i == dg.EndRack)
                    {//Last Rack in group selection,use ending tube position
                        end = dg.EndPos;
                    }
                    else
                    {//Not first or last rack, use all tubes in rack
                        end = dg.CurrentRack.MaxObjects;
                    }
                    count += (end - start) + 1;
                }
            }
            else
            {
                count = -1;//An error condition
            }
            return count;
        }

        /// <summary>
        /// Stops at the first null object.
        /// </summary>
        private bool AnyDeckObjectIsNull(wfDeckGroup taskDeckGroup)
        {
            bool isNull = false;
            foreach (wfObj item in taskDeckGroup.DeckObjects)
            {
                if (item == null)
                {
                    isNull = true;
                    break;
                }
            }
            return isNull;
        }

        /// <summary>
        /// Runs only when the wash-volume value contains ':'. The part MyString.GetSplit returns
        /// for index 1 goes through Convert.ToInt16 and is used as a deck-group index, so
        /// non-numeric text throws. It returns true as soon as any object in that group has a
        /// SetTubeVolume of 0.
        /// </summary>
        public bool CheckWashVolumeRequired(wfWorkflow wf, wfTaskBase task)
        {
            if (task.Variables.Contains(EnumVarName.VariableWashVolume)
                && task.Variables[EnumVarName.VariableWashVolume].Value.ToUpper().Contains(":"))
            {
                int inx = Convert.ToInt16(MyString.GetSplit(1, task.Variables[EnumVarName.VariableWashVolume].Value, ":"));
                for (int k = 0; k < wf.DeckGroups[inx].DeckObjects.Count(); k++)
                {
                    if (wf.DeckGroups[inx].DeckObjects[k].SetTubeVolume == 0)
                        return true;
                }
            }
            return false;
        }
		
        #region GroupToGroup Capped/Uncapped tube validation

        /// <summary>
        /// One capping state per rack number. Rack numbers from StartRack to EndRack must be below
        /// 23, or CheckCapped goes out of range. The table persists across CheckGroup calls, so
        /// ResetCheckedCapped belongs before a new pass.
        /// </summary>
        public EnumCapped[] RackTubesCapped = new EnumCapped[23];

        /// <summary>
        /// Sets all 23 entries back to Unknown.
        /// </summary>
        public void ResetCheckedCapped()
        {
            for(int i=0; i<23; ++i)
            {
                RackTubesCapped[i] = EnumCapped.Unknown;
            }
        }

        /// <summary>
        /// Walks the group's racks. At the first rack with an Unknown state, it records the group's
        /// capping and stops. Each rack it visits before that whose recorded state conflicts with
        /// the group's (Capped versus Uncapped) adds an error to the task.
        /// </summary>
        private void CheckCapped(wfDeckGroup taskDeckGroup, int taskGroupIndex, int taskIndex)
        {
            if (taskDeckGroup == null) return;
            for (int i = taskDeckGroup.StartRack; i <= taskDeckGroup.EndRack; i++)
            {
                if (RackTubesCapped[i] == EnumCapped.Unknown)
                {
                    RackTubesCapped[i] = taskDeckGroup.ObjCapped;
                    break;
                }
                else
                {
                    if (RackTubesCapped[i] == EnumCapped.Uncapped
                        && taskDeckGroup.ObjCapped == EnumCapped.Capped)
                    {
                        Validation_Status[taskGroupIndex][taskIndex].ErrorText =
                            String.Format("<point> The tubes in Deck Group {0} are set to un-capped and cannot be placed in a rack with other capped tubes",
                            taskDeckGroup.GroupIndex);
                    }
                    else if (RackTubesCapped[i] == EnumCapped.Capped
                        && taskDeckGroup.ObjCapped == EnumCapped.Uncapped)
                    {
                        Validation_Status[taskGroupIndex][taskIndex].ErrorText = 
                            String.Format("<point> The tubes in Deck Group {0} are set to capped and cannot be placed in a rack with other un-capped tubes",
                            taskDeckGroup.GroupIndex);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Uses the group's start rack from the global DeckData.gWFRacks. For the input, output and
        /// aux slots, a rack that accepts more than one tube volume must have a tube type selected;
        /// any other rack or slot passes.
        /// </summary>
        private bool IsTubeTypeSelected(wfWorkflow wf, int GroupIndex, EnumGroupType groupType)
        {
            int rackNo = wf.DeckGroups[GroupIndex].StartRack;

            if ((groupType == EnumGroupType.Input || groupType == EnumGroupType.Output || groupType == EnumGroupType.Aux)
                && IsRackMultiTubeTypes(DeckData.gWFRacks[rackNo]))
            {
                if (!DeckData.gWFRacks[rackNo].IsTubeTypeSelected)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// The same rule for a single rack: only racks with multiple tube types need a selection.
        /// </summary>
        public static bool IsTubeTypeSelected(DbRack rack)
        {
            return IsRackMultiTubeTypes(rack) ? rack.IsTubeTypeSelected : true;
        }

        /// <summary>
        /// A rack counts as multi-type when its class lists more than one compatible tube volume. A
        /// null list counts as single-type.
        /// </summary>
        public static bool IsRackMultiTubeTypes(DbRack rack)
        {
            List<String> allCompatibleVolumes = rack.RackClass.CompatibleTubeVolumesList();
            if (allCompatibleVolumes == null) return false;
            return allCompatibleVolumes.Count() > 1;
        }

        /// <summary>
        /// Determines if one or several volumes is required
        /// </summary>
        private bool VolumeRequired(wfWorkflow wf, int groupIndex, int taskIndex, EnumGroupType groupType)
        {
            wfDeckGroup dg = null;
            wfTaskBase task = wf.TaskGroups[groupIndex].Tasks[taskIndex];

            // accClsIDs combines literal tags with the result of SMPORT.GetSPEedPorts() and is
            // passed to the IsNotType filters below.
            string accClsIDs = _STR.Cat("TUBE",
                "NIO_PORT", SMPORT.GetSPEedPorts(),
                "NI_PORT", "", "", "", "", "", "", "", "", "", "");

            #region Return false cases
            // Each slot returns false when its index is 0 or less, or when its type filters
            // exclude it. A validation-reference group also returns false when
            // CheckforPrevDeckgroupType reports IsRackwithVolumes. An unknown slot returns true
            // straight away.
            switch (groupType)
            {
                case EnumGroupType.Input:
                    if (task.InputGroupIndex <= 0) return false;
                    if (task.InputIsType == EnumGroupIs.IsRack || 
                        wf.DeckGroups[task.InputGroupIndex].CurrentRack.IsNotType(
                        accClsIDs, -1)) return false;
                    if (task.InputIsType == EnumGroupIs.IsValidationReference)
                    {
                        if (wf.DeckGroups[task.InputGroupIndex].CheckforPrevDeckgroupType(groupIndex, taskIndex, EnumGroupIs.IsRackwithVolumes)) return false;
                        dg = wf.DeckGroups[task.InputGroupIndex];
                    }
                    else
                    {
                        dg = wf.DeckGroups[task.InputGroupIndex];
                    }
                    break;
                case EnumGroupType.Output:
                    if (task.OutputGroupIndex <= 0) return false;
                    // For output, dg is set only in the validation-reference branch, so any other
                    // output type falls through to false.
                    if (task.OutputIsType == EnumGroupIs.IsRackwithVolumes ||
                        wf.DeckGroups[task.OutputGroupIndex].CurrentRack.RackClass.IsNotType(accClsIDs)) return false;
                    if (task.OutputIsType == EnumGroupIs.IsValidationReference)
                    {
                        if (wf.DeckGroups[task.OutputGroupIndex].CheckforPrevDeckgroupType(groupIndex, taskIndex, EnumGroupIs.IsRackwithVolumes)) return false;
                        dg = wf.DeckGroups[task.OutputGroupIndex];
                    }
                    break;
                case EnumGroupType.Aux:
                    if (task.AuxGroupIndex <= 0) return false;
                    // For aux, the first test already returns false unless the slot is a
                    // validation reference, so only that branch continues.
                    if (task.AuxIsType != EnumGroupIs.IsValidationReference ||
                        wf.DeckGroups[task.AuxGroupIndex].CurrentRack.IsNotType(accClsIDs, -1)) return false;
                    if (task.AuxIsType == EnumGroupIs.IsValidationReference)
                    {
                        if (wf.DeckGroups[task.AuxGroupIndex].CheckforPrevDeckgroupType(groupIndex, taskIndex, EnumGroupIs.IsRackwithVolumes)) return false;
                        dg = wf.DeckGroups[task.AuxGroupIndex];
                    }
                    else
                    {
                        dg = wf.DeckGroups[task.AuxGroupIndex];
                    }
                    break;
                default:
                    return true;
            }
            #endregion

            // True as soon as any object still has a SetTubeVolume of 0. For example, volumes 50,
            // 0 and 50 return true, and CheckGroup then reports that the volumes need to be set.
            if (dg != null)
            {
                for (int i = 0; i < dg.DeckObjects.Count(); i++)
                {
                    if (dg.DeckObjects[i].SetTubeVolume == 0)
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Scans task groups startGroup to endGroup inclusive and keeps the most recent aux-only
        /// task across groups. When a later task has fewer input objects than output objects, an
        /// info note about task order is appended.
        /// </summary>
        public void CheckWorkflowOrderLogic(wfWorkflow wf, int startGroup, int endGroup)
        {
            string OutputTask = string.Empty;
            string inputTask = string.Empty;
            string strInputGroup = string.Empty;

            wfTaskBase task = null;
            for (int i = startGroup; i <= endGroup; i++)
            {
                for (int j = 0; j < wf.TaskGroups[i].Tasks.Count; j++)
                {
                    task = wf.TaskGroups[i].Tasks[j];

                    // Tasks whose name contains "SPEED", in any case, are ignored entirely and do
                    // not change the remembered task.
                    if (task.BaseName.ToUpper().Contains("SPEED"))
                        continue;
                    if (task.InputGroupIndex > 0)
                    {
                        if (task.OutputDeckGroup != null && task.OutputDeckGroup.DeckObjects != null)
                        {
                            OutputTask = task.Name;


                            // InputDeckGroup is dereferenced whenever InputGroupIndex > 0, so such
                            // a task must have its input group set.
                            int cnt1 = task.InputDeckGroup.ObjectCount;

                            // Reports only when input objects are fewer than output objects and an
                            // aux task has already been seen. For example, after "Add Reagent"
                            // (aux "Reagent Tube"), a "Transfer" with 4 inputs and 8 outputs
                            // reports Reagent dispensed to all 8 output tubes before the input is
                            // added to only the ObjectCount of them.
                            if (task.InputDeckGroup.DeckObjects.Count - 1 < task.OutputDeckGroup.DeckObjects.Count - 1
                                && inputTask != string.Empty)
                            {
                                int outQty = task.OutputDeckGroup.DeckObjects.Count;
                                string groupName = task.InputGroupID.Replace(" Tube", "");

                                string defaultErrorMessage = "Putting the {0} task before the {1} task will result in {2} being dispensed to all the {3} output tubes before {4} is added to only {5} of them. ";
                                defaultErrorMessage += "The Workflow Validation will attempt to anticipate and correct these types of issues by applying a set of logic predictions. ";
                                defaultErrorMessage += "If the current task order is not intentional consider simplifying and improving the workflow by changing the order of the tasks so the {2} task is processed before the {1} task.";

                                Validation_Status[i][j].InfoText += String.Format(defaultErrorMessage, inputTask, OutputTask, strInputGroup, outQty, groupName, cnt1);

                            }
                        }
                    }
                    else if (task.AuxGroupIndex > 0)
                    {
                        // Remembers the last task that has an aux group but no input group, with "
                        // Tube" stripped from its group ID for the message.
                        inputTask = task.Name;
                        strInputGroup = task.AuxGroupID.Replace(" Tube", "");
                    }
                }
            }
        }

        /// <summary>
        /// Only runs when the sampler is connected and the task defines the relevant needle
        /// variable. A set depth deeper than the default insert position for the rack's tube height
        /// produces a note. It returns early when the group has no tasks.
        /// </summary>
        public void CheckNeedlePositions(wfWorkflow wf, int groupIndex, int taskIndex)
        {
            if (wf.TaskGroups[groupIndex].Tasks.Count == 0) return;

            wfTaskBase task = wf.TaskGroups[groupIndex].Tasks[taskIndex];

            wfDeckGroup dg = null;
            DbRack dbRack = null;
            DbRackClass dbRackClass = null;

            if (task.Variables.Contains(EnumVarName.AspireNeedlePosition) && daltaRaSampler.Instance.IsConnected)
            {
                /* Aspirate to Low */
                {
                    // A rack-type group is preferred, with a validation-reference group as the
                    // fallback.
                    dg = GetDeckGroupIs(EnumGroupIs.IsRack, task);
                    if (dg == null) dg = GetDeckGroupIs(EnumGroupIs.IsValidationReference, task);

                    if (dg != null)
                    {
                        // Rack data is taken for index 0 of the group. A non-positive object
                        // height on the rack falls back to the rack's default height.
                        dbRack = ((CommandBase)TubeCommands.Instance).Get_DB_Rack(dg, 0);
                        dbRackClass = dbRack.RackClass;

                        float needleLength = SysData.UofW.ToolClasses.GetSingle(task.ToolClassID).NeedleLength;

                        float likelyNeedleAspHeight = (float)task.Variables[EnumVarName.AspireNeedlePosition].SingleValue;
                        if (dg != null && likelyNeedleAspHeight > 0)
                        {
                            float rackObjHeight = dbRack.ObjHeight <= 0 ? dbRack.DefaultObjectHeight : dbRack.ObjHeight;
                            float defaultNAsp = ToolCommands.Instance.Get_NPPositions(EnumToolPosition.Default, dg, task.PiercerPos.Aspirate, -1001f, rackObjHeight, true).FZMoveToInsertNeedle;
                            // For example, a set depth of 30 against a default of 25 triggers the
                            // note. Rack classes whose default volume range contains '-' get a
                            // warning about automatic adjustment after height detection; other
                            // rack classes get an info note.
                            if (likelyNeedleAspHeight > defaultNAsp)
                            {
                                //if you're here, you're probably picking up at a taller tube - because we're NOT using the High positions, 
                                //you probably want to notify the operator!
                                if (dbRackClass.DefaultObjVolumeRange.Contains("-"))
                                {
                                    Validation_Status[groupIndex][taskIndex].WarningText =
                                        String.Format("<pointindent> This rack can hold tubes of varying heights so, if required, the set aspirate needle position of {0} mm below the cap will be automatically adjusted following tube height detection", likelyNeedleAspHeight);
                                }
                                else
                                {
                                    Validation_Status[groupIndex][taskIndex].InfoText =
                                        String.Format("<point> The aspirate needle position of {0} mm below the cap exceeds the maximimum allowable ({1} mm) for the default tube height and will be adjusted", likelyNeedleAspHeight, defaultNAsp);
                                }
                            }
                        }
                    }
                }
            }
            /* Dispense to Low */
            if (task.Variables.Contains(EnumVarName.DispenseNeedlePosition) && daltaRaSampler.Instance.IsConnected)
            {
                // Dispense uses only a group whose role is IsRackwithVolumes, and otherwise
                // follows the same comparison as aspirate.
                dg = GetDeckGroupIs(EnumGroupIs.IsRackwithVolumes, task);
                if (dg != null)
                {
                    float likelyNeedleDispHeight = (float)task.Variables[EnumVarName.DispenseNeedlePosition].SingleValue;
                    if (dg != null && likelyNeedleDispHeight > 0)
                    {
                        /* Repeat necessary lines of code */
                        dbRack = ((CommandBase)TubeCommands.Instance).Get_DB_Rack(dg, 0);
                        dbRackClass = dbRack.RackClass;

                        float rackObjHeight = dbRack.ObjHeight <= 0 ? dbRack.DefaultObjectHeight : dbRack.ObjHeight;
                        float defaultNDisp = ToolCommands.Instance.Get_NPPositions(EnumToolPosition.Default, dg, task.PiercerPos.Aspirate, -1001f, rackObjHeight, true).FZMoveToInsertNeedle;
                        if (likelyNeedleDispHeight > defaultNDisp)
                        {
                            //if you're here, you're probably picking up at a taller tube - because we're NOT using the High positions,
                            //you probably want to notify the operator!
                            if (dbRackClass.DefaultObjVolumeRange.Contains("-"))
                            {
                                Validation_Status[groupIndex][taskIndex].WarningText =
                                    String.Format("<point> If the dispense needle position of {0} mm below the cap will be automatically adjusted if it exceeds the maximimum allowable for the detected tube height", likelyNeedleDispHeight);
                            }
                            else
                            {
                                Validation_Status[groupIndex][taskIndex].InfoText =
                                    String.Format("<point> The dispense needle position of {0} mm below the cap exceeds the maximimum allowable ({1} mm) for the default tube height and will be adjusted", likelyNeedleDispHeight, defaultNDisp);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Starts from the tool class's needle length and replaces it with the sub-tool class's
        /// length when subtoolClassID is neither empty nor "0000". If that lookup throws, the error
        /// is logged and the tool length is kept.
        /// </summary>
        private float CalculateNeedleLength(wfTaskBase task, wfDeckGroup dg, string subtoolClassID)
        {
            float needleLength = SysData.UofW.ToolClasses.GetSingle(task.ToolClassID).NeedleLength;
            if (subtoolClassID != "" && subtoolClassID != "0000")
            {
                try
                {
                    needleLength = SysData.UofW.SubToolClasses.GetSingle(subtoolClassID).NeedleLength;
                }
                catch (Exception ex)
                {
                    SysDebug.WriteDebugError(string.Format("wfValidator.cs -> CalculateNeedleLength() Failed!{0}{1}", Environment.NewLine, ex.Message));
                }
            }
            return needleLength;
        }

        /// <summary>
        /// -1 is the default-argument marker and becomes 80. The result is the smaller of two
        /// limits: the needle's usable length under the cap, and the tube height above the
        /// needle-to-base offset. For example, needle 80, offset 10, cap 3 and feet 5 minus bumper
        /// 2 give 80-10-3-1-3 = 63. A tube of 100-3-2 = 95 with a base offset of 40 gives 55, so 55
        /// is returned.
        /// </summary>
        private float GetMaxNeedleUnderCap(wfDeckGroup deckGroup, DbRack rack, float needleLength = -1f)
        {
            if (needleLength == -1f) needleLength = 80f;
            DbRackClass dbRackClass = rack.RackClass;

            float tubeHeight = dbRackClass.DefaultObjectHeight - dbRackClass.DefaultCapThickness - rack.TubeOffsetZ;
            //Height of the tube above the rack default high rack position
            float needleToBaseOffset = deckGroup.GetNeedleToBaseOffset(dbRackClass);
            float maxHeightAboveDefaultHighPos = tubeHeight - needleToBaseOffset;
            float defaultNeedleOffset = dbRackClass.DefaultNeedleOffset;
            float defaultCapThickness = dbRackClass.DefaultCapThickness;
            float aboveNeedleRestPos = 1f;
            float feetThickness = SysData.UofW.Settings.GetSingle("Feet_Thickness").SingleValue;
            float bumperOffset = Calibration.Instance.Bumper_Offset;
            float feetOffset = feetThickness - bumperOffset;

            float maxNeedleUnderCap = needleLength - defaultNeedleOffset - defaultCapThickness - aboveNeedleRestPos - feetOffset;
            if (maxNeedleUnderCap > maxHeightAboveDefaultHighPos)
                return maxHeightAboveDefaultHighPos;
            return maxNeedleUnderCap;
        }

        /// <summary>
        /// Iterates ObjectCount rather than DeckObjects.Count, so ObjectCount must not exceed the
        /// list size. It returns false at the first unset volume.
        /// </summary>
        private bool AllVolumesSet(wfDeckGroup dg)
        {
            for (int i = 0; i < dg.ObjectCount; i++)
            {
                if (dg.DeckObjects[i].SetTubeVolume == 0)
                {
                    return false;
                }
            }
            return true;
        }
        #endregion

        /// <summary>
        /// The result record for one task. Its text properties accumulate every non-empty
        /// assignment and raise the matching Has flag. Nothing here clears a flag or text once set,
        /// so a fresh record from InitValidationMessages is how results get reset.
        /// </summary>
        public class ValidationStatus
        {
            public bool HasWarnings;
            public bool HasSourceWarnings;
            public bool HasOutputWarnings;
            public bool HasErrors;
            public bool HasSourceErrors;
            public bool HasOutputErrors;
            public Group_ErrData ErrSourceGroupMarker;
            public Group_ErrData ErrOutputGroupMarker;
            public bool HasInfo;

            /// <summary>
            /// Both stay -1 until InitValidationMessages assigns the task's position.
            /// </summary>
            public int GroupNo = -1;
            public int TaskNo = -1;
            public List<string> AffectedTasks_Source = new List<string>();
            public List<string> AffectedTasks_Output = new List<string>();
            public string TaskHeader = string.Empty;
            public List<string> TasksUsingGroup = new List<string>();

            private string m_errorText = string.Empty;
            private string m_sourceErrorText = string.Empty;
            private string m_outputErrorText = string.Empty;
            private string m_warningText = string.Empty;
            private string m_sourceWarningText = string.Empty;
            private string m_outputWarningText = string.Empty;
            private string m_infoText = string.Empty;

            // Each assignment appends the text, separated by '\u0002'
            public string ErrorText
            {
                get { return m_errorText; }
                set
                {
                    if (value != string.Empty)
                    {
                        value += "\u0002";
                        m_errorText += value;
                        HasErrors = true;
                    }
                }
            }

            public string SourceErrorText
            {
                get { return m_sourceErrorText; }
                set
                {
                    // Same appending rule, raising HasSourceErrors.
                    if (value != string.Empty)
                    {
                        value += "\u0002";
                        m_sourceErrorText += value;
                        HasSourceErrors = true;
                    }
                }
            }

            public string OutputErrorText
            {
                get { return m_outputErrorText; }
                set
                {
                    // Same appending rule, raising HasOutputErrors.
                    if (value != string.Empty)
                    {
                        value += "\u0002";
                        m_outputErrorText += value;
                        HasOutputErrors = true;
                    }
                }
            }

            public string WarningText
            {
                get { return m_warningText; }
                set
                {
                    // Same appending rule, raising HasWarnings.
                    if (value != string.Empty)
                    {
                        value += "\u0002";
                        m_warningText += value;
                        HasWarnings = true;
                    }
                }
            }

            public string SourceWarningText
            {
                get { return m_sourceWarningText; }
                set
                {
                    // Same appending rule, raising HasSourceWarnings.
                    if (value != string.Empty)
                    {
                        value += "\u0002";
                        m_sourceWarningText += value;
                        HasSourceWarnings = true;
                    }
                }
            }

            public string OutputWarningText
            {
                get { return m_outputWarningText; }
                set
                {
                    // Same appending rule, raising HasOutputWarnings.
                    if (value != string.Empty)
                    {
                        value += "\u0002";
                        m_outputWarningText += value;
                        HasOutputWarnings = true;
                    }
                }
            }

            public string InfoText
            {
                get { return m_infoText; }
                set
                {
                    // Same appending rule, raising HasInfo.
                    if (value != string.Empty)
                    {
                        value += "\u0002";
                        m_infoText += value;
                        HasInfo = true;
                    }
                }
            }

            public override string ToString()
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(String.Format("GroupNo={0}, TaskNo={1}", GroupNo, TaskNo));
                if (HasErrors)
                {
                    sb.Append(", ");
                    sb.Append(String.Format("Error={0}", ErrorText));
                }
                if (HasWarnings)
                {
                    sb.Append(", ");
                    sb.Append(String.Format("Warning={0}", WarningText));
                }
                return sb.ToString();
            }
        }
    }
}
