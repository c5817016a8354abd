/*
 * Decides whether a workflow task has finished with its deck groups and, for each kind of task,
 * runs the hardware steps that close it out. Most entry points first require ProcessMode Multi or
 * Transfer. They then judge the end in one of three ways: from the inherited-tool status
 * (IsEndOfExtraWashTasks), from the match index and group position (IsAtEndOfTask), or, in the
 * BMTM and NonTool variants, directly from the groups' end positions. The resulting TaskCompletion
 * controls whether needle extraction, residual-volume dispensing, tool emptying, washing and
 * parking take place. All methods are static and read and write shared state on CommandBase and
 * wfTaskManager.previousToolTask, so their results depend on what earlier commands left there.
 */
using System;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Database;

namespace daltaRa.Tasks.Common
{
    public static class EndOfTask
    {
        /// <summary>
        /// Answers yes or no without any hardware action. An end verdict from the extra-wash check
        /// wins outright, and First or Intermediate status forces false. Only NotCurrentCommand
        /// falls through to the group check. Both EndOfTask and EndOfTaskAndWorkflow count as true.
        /// </summary>
        public static bool IsEndOfTask(wfTaskBase task, wfDeckGroup EndingGroup, bool forcedEnd = false)
        {
            // Other process modes never end here, while the ProcessEndOfTask variants return
            // NoEndOfTask for them.
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return false;

            TaskCompletion tc = IsEndOfExtraWashTasks(task);
            if (tc == TaskCompletion.EndOfTask || tc == TaskCompletion.EndOfTaskAndWorkflow)
                return true;
            if (tc == TaskCompletion.NoEndOfTask)
                return false;

            tc = IsAtEndOfTask(task, EndingGroup, forcedEnd);
            if (tc == TaskCompletion.EndOfTask || tc == TaskCompletion.EndOfTaskAndWorkflow)
                return true;

            return false;
        }

        /// <summary>
        /// Maps the task's inherited-tool status to a verdict without looking at any deck group.
        /// NotCurrentCommand means the status is none of the four handled values, which tells
        /// callers to decide from the group instead.
        /// </summary>
        public static TaskCompletion IsEndOfExtraWashTasks(wfTaskBase task)
        {
            if (task.InheritedToolInfo.InheritedToolStatus == ToolData.EnumInheritToolData.LastInheritTaskToUseTool) // If TOOWSH and last task then end
                return TaskCompletion.EndOfTaskAndWorkflow;
            if (task.InheritedToolInfo.InheritedToolStatus == ToolData.EnumInheritToolData.FirstInheritTaskToUseTool) // First TOOWSH in task chain
                return TaskCompletion.NoEndOfTask;
            if (task.InheritedToolInfo.InheritedToolStatus == ToolData.EnumInheritToolData.IntermediateInherittoolData) // Intermediate TOOWSH in task chain
                return TaskCompletion.NoEndOfTask;
            if (task.InheritedToolInfo.InheritedToolStatus == ToolData.EnumInheritToolData.LastUsingExternalTool) // If last task then end
            {
                if (task.IsLastTaskInGroup)
                    return TaskCompletion.EndOfTaskAndWorkflow;
                else
                    return TaskCompletion.EndOfTask;
            }
            return TaskCompletion.NotCurrentCommand;
        }

        /// <summary>
        /// Requires a non-null EndingGroup, since IsAtEndObj is called on it on every path. Example
        /// with ValidationCount 4: a matched run with MatchTubeIndex 3 meets the threshold of 3 and
        /// returns EndOfTask, even for the last task in the group. When unmatched and at the end
        /// object, CurrentObjIndex 2 gives EndOfTask, while CurrentObjIndex 3 gives
        /// EndOfTaskAndWorkflow if IsLastTaskInGroup.
        /// </summary>
        public static TaskCompletion IsAtEndOfTask(wfTaskBase task, wfDeckGroup EndingGroup, bool forcedEnd)
        {
            bool endJustThatGroup = false;
            if (CommandBase.MatchedTubes || CommandBase.MatchedDispense)
            {
                // With ValidationCount 0 the threshold is -1, so any non-negative MatchTubeIndex
                // ends the group.
                if (CommandBase.MatchTubeIndex >= EndingGroup.ValidationCount - 1)
                    endJustThatGroup = true;
            }

            // forcedEnd ends the group whatever its position, but the index checks below still
            // decide which verdict is returned.
            if (EndingGroup.IsAtEndObj(true, -1) || forcedEnd)
                endJustThatGroup = true;

            if (endJustThatGroup)
            {
                // whole task is matched end of engage
                if (CommandBase.MatchedTubes || CommandBase.MatchedDispense)
                {
                    if (CommandBase.MatchTubeIndex >= EndingGroup.ValidationCount - 1) // force it return if task was matched but index still small
                        return TaskCompletion.EndOfTask;
                }
                // An end reached before the last validated object is reported as the end of this
                // task only, never of the workflow.
                if (EndingGroup.CurrentObjIndex < EndingGroup.ValidationCount - 1)
                {
                    return TaskCompletion.EndOfTask;
                }

                if (task.IsLastTaskInGroup)
                    return TaskCompletion.EndOfTaskAndWorkflow;
                else
                    return TaskCompletion.EndOfTask;
            }
            // NotCurrentCommand here means the group still has objects left to process.
            return TaskCompletion.NotCurrentCommand;
        }

        /// <summary>
        /// Returns the verdict after running the close-out steps. A First or Intermediate TOOWSH
        /// status yields NoEndOfTask, which is not NotCurrentCommand. In that case the needle
        /// extraction, residual dispense and post wash still run, and NoEndOfTask is returned.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask(wfTaskBase task, wfDeckGroup EndingGroup, wfDeckGroup DispensedGroup = null, string washType = "", bool forcedEnd = false, bool asSPE = false)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            TaskCompletion tc = IsEndOfExtraWashTasks(task);

            if (tc == TaskCompletion.NotCurrentCommand) // if not an extra wash, try for valid end of task
                tc = IsAtEndOfTask(task, EndingGroup, forcedEnd);

            if (tc != TaskCompletion.NotCurrentCommand)
            {
                // When running as SPE, the vacuum-manifold extraction happens before the needle is
                // extracted.
                if (asSPE) XT_Dispenser.Instance.DoVacManExtraction(true, 20, 15);

                // Without a separate dispense group, the ending group is flagged as both used and
                // dispensed.
                if (DispensedGroup == null)
                    DispensedGroup = EndingGroup;

                if (DispensedGroup != null && EndingGroup != null)
                {
                    EndingGroup.GroupPrevUsed = true;
                    DispensedGroup.GroupPrevUsed = true;
                    DispensedGroup.GroupPrevDispensed = true;
                }

                // Needle extraction comes before the residual dispense and post wash here, whereas
                // ProcessEndOfTask_SPE dispenses the residual first.
                ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                ResidualVolumeCommands.Instance.DispenseResidualVolume(false, 5, null);

                ManagePostWash(task);

                return tc;
            }
            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// Makes the same decision and runs the same close-out as ProcessEndOfTask, minus the SPE
        /// extraction and the used/dispensed flags, so the groups' prior-use state is left
        /// unchanged.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_SetSampleVolume(wfTaskBase task, wfDeckGroup EndingGroup, bool forcedEnd = false)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            TaskCompletion tc = IsEndOfExtraWashTasks(task);

            if (tc == TaskCompletion.NotCurrentCommand) // if not an extra wash, try for valid end of task
                tc = IsAtEndOfTask(task, EndingGroup, forcedEnd);

            if (tc != TaskCompletion.NotCurrentCommand)
            {
                ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                ResidualVolumeCommands.Instance.DispenseResidualVolume(false, 5, null);

                ManagePostWash(task);

                return tc;
            }
            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// Decides from CommandBase.TaskTool rather than from the task argument. Only a TouchTip
        /// tool gets the post wash, which uses the wash source and waste held in CommandBase.
        /// </summary>
        public static void ManagePostWash(wfTaskBase task)
        {
            if (CommandBase.TaskTool.ToolClass.ToolType == ToolData.EnumToolType.TouchTip)
                XT_Dispenser.Instance.DoPostWash(CommandBase.WashSource, CommandBase.WashWaste);
        }

        /// <summary>
        /// Returns Success without washing in any of these cases: the active tool is already
        /// Washed, tc is not an end verdict, the task is not last in its group, or WASH_TYPE is
        /// absent or not exactly AUTO or ALWAYS. Otherwise it returns the WashController result.
        /// </summary>
        private static CompletionCode DoWashIfRequired(wfTaskBase task, TaskCompletion tc)
        {
            if (CommandBase.ActiveTool.WashState == EnumWashState.Washed)
            {
                return CompletionCode.Success;
            }

            if (tc == TaskCompletion.EndOfTask || tc == TaskCompletion.EndOfTaskAndWorkflow)
            {
                if (task.IsLastTaskInGroup)
                {
                    // When the task is the previous tool task, its variables and wash liquids are
                    // loaded into CommandBase before its WASH_TYPE is read and the wash is
                    // started.
                    if (wfTaskManager.previousToolTask != null && wfTaskManager.previousToolTask == task)
                    {
                        CommandBase.taskVariables = wfTaskManager.previousToolTask.LoadTaskVariables();
                        wfTaskManager.previousToolTask.SetWashLiquids(false);

                        if (wfTaskManager.previousToolTask.Variables.Contains(EnumVarName.WASH_TYPE))
                        {
                            string washType = wfTaskManager.previousToolTask.Variables[EnumVarName.WASH_TYPE].Value;
                            // Compared exactly as written, without ToUpper.
                            if (washType == "AUTO" || washType == "ALWAYS")
                                return WashCommands.Instance.WashController(ToolData.EnumToolWash.AutoWash, CommandBase.WashSource, true, false);
                        }
                    }
                    else if (task.Variables.Contains(EnumVarName.WASH_TYPE))
                    {
                        string washType = task.Variables[EnumVarName.WASH_TYPE].Value;
                        if (washType == "AUTO" || washType == "ALWAYS")
                            return WashCommands.Instance.WashController(ToolData.EnumToolWash.AutoWash, CommandBase.WashSource, true, false);
                    }
                }
            }

            return CompletionCode.Success;
        }

        /// <summary>
        /// Skips the extra-wash check and relies only on the group position. A null group gives
        /// NoEndOfTask rather than an exception.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_SPEed(wfTaskBase task, wfDeckGroup EndingGroup, string washType)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            if (EndingGroup == null)
                return TaskCompletion.NoEndOfTask;

            TaskCompletion tc = IsAtEndOfTask(task, EndingGroup, false);
            if (tc != TaskCompletion.NotCurrentCommand)
            {
                // The tool is emptied to waste only when it holds volume and the wash type,
                // compared case-insensitively, is neither AUTO nor ALWAYS. washType must not be
                // null because ToUpper is called on it.
                if (CommandBase.ActiveTool.ToolVolume > 0 && (washType.ToUpper() != "AUTO" && washType.ToUpper() != "ALWAYS"))
                {
                    task.Description("Empty tool to waste");
                    WashCommands.Instance.EmptyTool_Wash(true, -1, 0, -1, -1, TaskVariables.VarTypes.PostWashWaste);

                    ToolCommands.Instance.MoveFromWashToDeck();
                }

                // Resetting ActiveInfo_NeedleInsertLength to 0 after the move keeps a later call
                // from repeating the move.
                if (CommandBase.ActiveInfo_NeedleInsertLength > 0)
                {
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.InFocusholder);
                    CommandBase.ActiveInfo_NeedleInsertLength = 0;
                }

                return tc;
            }

            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// Performs the same steps as ProcessEndOfTask_SPEed, including the null-group guard and
        /// the case-insensitive wash-type test.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_SPEmx(wfTaskBase task, wfDeckGroup EndingGroup, string washType)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            if (EndingGroup == null)
                return TaskCompletion.NoEndOfTask;

            TaskCompletion tc = IsAtEndOfTask(task, EndingGroup, false);
            if (tc != TaskCompletion.NotCurrentCommand)
            {
                if (CommandBase.ActiveTool.ToolVolume > 0 && (washType.ToUpper() != "AUTO" && washType.ToUpper() != "ALWAYS"))
                {
                    task.Description("Empty tool to waste");
                    WashCommands.Instance.EmptyTool_Wash(true, -1, 0, -1, -1, TaskVariables.VarTypes.PostWashWaste);

                    ToolCommands.Instance.MoveFromWashToDeck();
                }

                if (CommandBase.ActiveInfo_NeedleInsertLength > 0)
                {
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.InFocusholder);
                    CommandBase.ActiveInfo_NeedleInsertLength = 0;
                }

                return tc;
            }

            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// True only when the input group is at its end and the output group is at its end or
        /// forcedEnd is set. A forced end with inputs remaining still gives false.
        /// </summary>
        public static bool IsEndOfTask_BMTM(wfTaskBase task, wfDeckGroup InputSources, wfDeckGroup OutputTargets, bool forcedEnd = false)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return false;

            if (InputSources == null || OutputTargets == null)
                return false;

            if (OutputTargets.IsAtEndObj(true, -1) || forcedEnd)
            {
                if (InputSources.IsAtEndObj(true, -1))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Walks the output targets once for each input source. While outputs remain it returns
        /// NoEndOfTask. When the outputs end, or forcedEnd is set, it either finishes the task or
        /// wraps to the next input that GetNextFoundIndex finds.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_BMTM(wfTaskBase task, wfDeckGroup InputSources, wfDeckGroup OutputTargets, string washType, bool forcedEnd = false)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            if (InputSources == null || OutputTargets == null)
                return TaskCompletion.NoEndOfTask;

            if (OutputTargets.IsAtEndObj(true, -1) || forcedEnd)
            {
                ResidualVolumeCommands.Instance.DispenseResidualVolume(false, 5, null);

                if (InputSources.IsAtEndObj(true, -1))
                {
                    ResidualVolumeCommands.Instance.DispenseResidualVolume(false, 5, null);

                    ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Wash, 0, null);

                    // The end-of-arm wash is skipped when the next task uses the same tool.
                    if (!task.SameToolAsNextTask)
                        WashCommands.Instance.WashController(ToolData.EnumToolWash.EndOfArm, InputSources, true, false);

                    if (task.IsLastTaskInGroup)
                    {
                        // A wash failure turns the workflow end into an error verdict:
                        // HardwareError maps to EndOnHardwareError, and any other non-Success code
                        // maps to EndOnSoftwareError.
                        CompletionCode ret = DoWashIfRequired(task, TaskCompletion.EndOfTaskAndWorkflow);

                        if (ret != CompletionCode.Success)
                        {
                            if (ret == CompletionCode.HardwareError)
                                return TaskCompletion.EndOnHardwareError;
                            else
                                return TaskCompletion.EndOnSoftwareError;
                        }

                        return TaskCompletion.EndOfTaskAndWorkflow;
                    }
                    else
                        return TaskCompletion.EndOfTask;
                }
                else
                {
                    // Looks for the next input after the current one. A result of -1 means none is
                    // left, so the task ends without the foot move, wash or park steps of the
                    // branch above.
                    int next_InputIndex = TubeCommands.Instance.GetNextFoundIndex(InputSources, InputSources.CurrentObjIndex, EnumGroupType.Sources, false, true);
                    if (next_InputIndex == -1)
                    {
                        if (task.IsLastTaskInGroup)
                            return TaskCompletion.EndOfTaskAndWorkflow;
                        else
                            return TaskCompletion.EndOfTask;
                    }
                    else
                    {
                        // Example: with the input at index 0 and the next found at 2, the input
                        // index moves to 2 and the output index is reset to -1 so the outputs are
                        // walked again for the new input. DummyWrapToNextTube reports this wrap
                        // instead of an end.
                        InputSources.CurrentObjIndex = next_InputIndex;
                        OutputTargets.CurrentObjIndex = -1;
                        return TaskCompletion.DummyWrapToNextTube;
                    }
                }
            }

            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// Dispenses the residual volume before extracting the needle, the reverse of
        /// ProcessEndOfTask, and no wash follows.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_SPE(wfTaskBase task, wfDeckGroup EndingGroup)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            if (EndingGroup == null)
                return TaskCompletion.NoEndOfTask;

            TaskCompletion tc = IsAtEndOfTask(task, EndingGroup, false);
            if (tc != TaskCompletion.NotCurrentCommand)
            {
                ResidualVolumeCommands.Instance.DispenseResidualVolume(false, 5, null);
                ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                return tc;
            }

            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// After the residual dispense the foot moves to the wash position for safety. An
        /// end-of-arm wash with no source group follows only when the next task uses a different
        /// tool.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_Filter(wfTaskBase task, wfDeckGroup EndingGroup, bool forcedEnd = false)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            if (EndingGroup == null)
                return TaskCompletion.NoEndOfTask;

            TaskCompletion tc = IsAtEndOfTask(task, EndingGroup, forcedEnd);
            if (tc != TaskCompletion.NotCurrentCommand)
            {
                ResidualVolumeCommands.Instance.DispenseResidualVolume(false, 5, null);

                ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Wash, 80, null);

                if (!task.SameToolAsNextTask)
                    WashCommands.Instance.WashController(ToolData.EnumToolWash.EndOfArm, null, true, false);

                return tc;
            }

            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// Runs no hardware steps. It only reports the verdict from IsAtEndOfTask, mapping
        /// NotCurrentCommand to NoEndOfTask.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_Dispenser(wfTaskBase task, wfDeckGroup EndingGroup, string primeType, bool forcedEnd, float dispenseFlowrate)
        {
            if (task.ProcessMode != EnumProcessMode.Multi && task.ProcessMode != EnumProcessMode.Transfer)
                return TaskCompletion.NoEndOfTask;

            TaskCompletion tc = IsAtEndOfTask(task, EndingGroup, forcedEnd);
            if (tc != TaskCompletion.NotCurrentCommand)
            {
                return tc;
            }

            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// Does not check ProcessMode and requires a non-null EndingGroup, whose current rack the
        /// foot is raised above before any decision is made. Example: a Transfer task that is last
        /// in the workflow but has no OutputDeckGroup skips both last-task branches and reaches the
        /// Transfer branch, which returns NoEndOfTask.
        /// </summary>
        public static TaskCompletion ProcessEndOfTask_NonTool(wfTaskBase task, wfDeckGroup EndingGroup)
        {
            // Stays empty when there is no previous tool task or it has no WASH_TYPE, and then
            // CheckToolWashAndPark does not empty the tool.
            string washType = "";
            if (wfTaskManager.previousToolTask != null)
                if (wfTaskManager.previousToolTask.Variables.Contains(EnumVarName.WASH_TYPE))
                    washType = wfTaskManager.previousToolTask.Variables[EnumVarName.WASH_TYPE].Value;

            ToolCommands.Instance.MoveZ_forFootAboveTube(EndingGroup.CurrentRack, 5);

            if (task.IsLastTaskInWorkflow && task.TaskType != EnumTaskType.Transfer)
            {
                CheckToolWashAndPark(task, washType);

                return TaskCompletion.EndOfTaskAndWorkflow;
            }
            else if (task.IsLastTaskInWorkflow && task.TaskType == EnumTaskType.Transfer && task.OutputDeckGroup != null)
            {
                if (task.OutputDeckGroup.IsAtEndObj(true, -1))
                {
                    CheckToolWashAndPark(task, washType);

                    return TaskCompletion.EndOfTaskAndWorkflow;
                }
                else
                {
                    return TaskCompletion.NoEndOfTask;
                }
            }
            else if (task.TaskType == EnumTaskType.Sample)
            {
                return TaskCompletion.EndOfTaskAndWorkflow;
            }
            else if (task.TaskType == EnumTaskType.Transfer)
            {
                if (task.OutputDeckGroup != null && task.OutputDeckGroup.IsAtEndObj(true, -1))
                {
                    return TaskCompletion.EndOfTask;
                }
                else
                {
                    return TaskCompletion.NoEndOfTask;
                }
            }

            return TaskCompletion.NoEndOfTask;
        }

        /// <summary>
        /// Does nothing without an active tool. Whenever ActiveTool is set, it reads
        /// wfTaskManager.previousToolTask without a null check, so that task must be set too.
        /// </summary>
        private static void CheckToolWashAndPark(wfTaskBase task, string washType)
        {
            if (CommandBase.ActiveTool != null)
            {
                // last task then empty the tool only if the task does not have post wash.  Otherwise post wash will take care of it.
                if (CommandBase.ActiveTool.ToolVolume > 0 && (washType.ToUpper() == "NEVER"))
                {
                    task.Description("Empty tool to waste");
                    WashCommands.Instance.EmptyTool_Wash(true, -1, 0, -1, -1, TaskVariables.VarTypes.PostWashWaste);
                }

                // The previous tool task's variables and wash liquids are in CommandBase while
                // ParkController runs. Afterwards the current task's are loaded back so that later
                // commands see its own settings.
                CommandBase.taskVariables = wfTaskManager.previousToolTask.LoadTaskVariables();
                wfTaskManager.previousToolTask.SetWashLiquids(false);
                task.Description("Park the tool");

                ToolManager.Instance.ParkController();

                CommandBase.taskVariables = task.LoadTaskVariables();
                task.SetWashLiquids(false);
            }
        }
    }
}
