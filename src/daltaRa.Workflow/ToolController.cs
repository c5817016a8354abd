/*
 * Handles tool changes on the deck as each workflow task starts, through one lazily created shared
 * instance. ManageTools looks at the task, the engaged tool and sub-tool, and the previous
 * tool-owning task. From these it decides whether to release a sub-tool, wash and park the old
 * tool, dispense residual volume and pick up the new tool. Parking is retried until it succeeds or
 * the process mode leaves InRack/Run. Pickup is retried until it succeeds. State is shared through
 * wfTaskManager.previousToolTask and activeTask and the inherited ActiveTool, TaskTool and
 * taskVariables, which DoPreParkWash also rewrites and Reset clears.
 */
#region Using Derivatives

using System;
using System.Collections.Generic;
using System.Linq;

using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Accessories;

using TelroLix;
using TelroLix.Helpers;

using ToolData = daltaRa.Common.ToolData;
using static daltaRa.Common.WF_RUN_TIME;

#endregion

namespace daltaRa.Workflow
{
    public class ToolController : daltaRa.Commands.CommandBase, IDisposable
    {
        /// <summary>
        /// Holds the single instance. It is null until Instance is first read, and null again after
        /// Instance is assigned.
        /// </summary>
        private static ToolController m_instance = null;

        /// <summary>
        /// The singleton instance to the object
        /// </summary>
        public static ToolController Instance
        {
            // Synchronized on a static accessor locks the type, so two threads reading at once
            // cannot each create an instance.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new ToolController();
                }
                return m_instance;
            }
            // The assigned value is ignored. Any assignment, including null, disposes the current
            // instance and clears it, so the next read builds a fresh controller.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// invokes park/ pickup command depending on the requirement
        /// </summary>
        /// <param name="task"></param>
        /// <param name="forcedPark"></param>
        /// <returns></returns>
        public TaskCompletion ManageTools(wfTaskBase task, bool forcedPark = false)
        {
            // Starts at Success, so a call that neither parks nor picks up reports success. The
            // same holds when the park loop exits on its first pass.
            TaskCompletion status = TaskCompletion.Success;
            CompletionCode cc = CompletionCode.Success;
            string graphicMsg = string.Empty;
            // Stays true unless the park loop recomputes it. Whatever value it ends with is also
            // passed to PickupController.
            bool skipPreWashPark = true;

            // Without forcedPark, a task that needs no tool returns here. With forcedPark, the old
            // tool is still parked, and the method returns NoTool at the second Tool_IsRequired
            // check.
            if (!task.Tool_IsRequired && !forcedPark)
            {
                graphicMsg = String.Format("{0}|{1},{2}", task.GroupNo,
                                            task.TaskNo, task.Name);
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.SourceTubeColor, graphicMsg);

                // setup the graphic environment
                CommandBase.Graphic(EnumGraphicCommandID.STATUS_TOOLTIP_UPDATE, "NoTool", "");

                return TaskCompletion.Success;
            }

            wfTaskManager.activeTask = task;
            // The previous procedure label is kept so the finally block can put it back, including
            // on the early returns inside the try.
            string oldProcedure = WorkflowRunTimeData.TaskProcedure;
            WorkflowRunTimeData.TaskProcedure = "Manage Tool";
            try
            {
                // Only a tool whose serial differs from the task's is unloaded; the same tool
                // carries on without parking.
                if (ActiveTool != null &&
                    ActiveTool.SerialNo != task.ToolSerialNo)
                {
                    // The engaged sub-tool is released by class ID before parking. 0800 and 0710
                    // are discarded, 0909 is put back in its rack, and 0700/0701 are left as they
                    // are. Any other ID throws, and the catch below wraps the exception.
                    if (ActiveInfo_SubToolClassID != "0000" || ActiveSubToolClass != null)
                    {
                        if (ActiveInfo_SubToolClassID == "0800")
                        {
                            LH_SPEed.Instance.DiscardSPEedToRack();
                        }

                        else if (ActiveInfo_SubToolClassID == "0710")
                        {
                            LH_Luer.Instance.DiscardSubTool("0710");
                        }

                        else if (ActiveInfo_SubToolClassID == "0909")
                        {
                            LH_Luer.Instance.ReplaceSPEInRack(ActiveSubToolGroup);
                        }

                        else if (ActiveInfo_SubToolClassID != "0700"
                                 && ActiveInfo_SubToolClassID != "0701")
                        {

                            throw new System.Exception("The current subtool engaged is not supported.");
                        }
                    }

                    // Without a previous tool task, no wash or park happens even though the
                    // serials differ.
                    if (wfTaskManager.previousToolTask != null)
                    {
                        taskVariables = wfTaskManager.previousToolTask.LoadTaskVariables();
                        wfTaskManager.previousToolTask.SetWashLiquids(false);

                        bool toolParked = false;
                        // Each pass tries to wash and park until ParkController returns Success.
                        // The loop exits without parking once the mode is neither InRack nor Run
                        // or no tool is engaged. In that case toolParked stays false and status
                        // keeps its last value, which is ToolError after any attempted pass.
                        while (true)
                        {
                            if ((ProcessMode != EnumProcessMode.InRack
                                && ProcessMode != EnumProcessMode.Run)
                                || ActiveTool == null)
                            {
                                break;
                            }

                            status = TaskCompletion.ToolError;

                            /* If the Tool is not allowed to wash (WashType == NONE), there is no need for a wash.   */

                            if (task.TaskType == EnumTaskType.Separate || wfTaskManager.previousToolTask.Completed)
                            {
                                // Pre-park wash runs only if three conditions hold. The new task
                                // must be separate or the previous one completed, the previous
                                // task must not be an Extra Tool Wash, and its WashType must be
                                // AUTO or ALWAYS. DoPreParkWash ends by loading the active task's
                                // variables, so the previous task's variables are reloaded for the
                                // park.
                                bool cTest = wfTaskManager.previousToolTask.BaseName.Contains("Extra Tool Wash");
                                bool clTest = wfTaskManager.previousToolTask.Variables.Contains(EnumVarName.WashType);

                                if (!cTest && clTest)
                                {
                                    if (wfTaskManager.previousToolTask.Variables[EnumVarName.WashType].Value == "AUTO" || wfTaskManager.previousToolTask.Variables[EnumVarName.WashType].Value == "ALWAYS")
                                    {
                                        DoPreParkWash();
                                        taskVariables = wfTaskManager.previousToolTask.LoadTaskVariables();
                                    }
                                }
                            }
                            // A needle-station tool holding a NEEDLE sub-tool parks the needle
                            // through the accessory named before the first ':' of the
                            // installed-accessory string. With no accessory, ToolError is returned
                            // at once. A failed command only sets PeripheralError, which a later
                            // successful park overwrites with Success.
                            if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.NeedleStation
                                && ActiveSubToolClass != null && ActiveSubToolClass.IsType("NEEDLE"))
                            {
                                Rack_Info.AccBin = daltaRa.Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION");
                                if (Rack_Info.AccBin == string.Empty)
                                {
                                    return TaskCompletion.ToolError;
                                }
                                cc = (CompletionCode)AccessoryBase.AccCommand(null, "ParkAspirationNeedle", Rack_Info.AccBin.Split(new char[] { ':' })[0]);
                                if (cc != CompletionCode.Success)
                                {
                                    status = TaskCompletion.PeripheralError;
                                }
                            }

                            // False only when the new task and the previous one both have aux
                            // function DISPENSER. DISPENSER followed by DISPENSER gives false, and
                            // DISPENSER followed by any other function gives true.
                            skipPreWashPark = !(task.AuxRackFunction == "DISPENSER"
                                         && wfTaskManager.previousToolTask.AuxRackFunction == task.AuxRackFunction);

                            if (ToolManager.Instance.ParkController(false, skipPreWashPark) == CompletionCode.Success)
                            {
                                toolParked = true;
                                break;
                            }
                        }

                        if (toolParked)
                        {
                            taskVariables = task.LoadTaskVariables();

                            status = TaskCompletion.Success;
                        }
                    }
                }

                // Residual volume is dispensed only for a group task following a different tool
                // task. The previous task must not be µSPEed or Extra Tool Wash, and the engaged
                // tool must report a volume above zero.
                if (task.TaskType == EnumTaskType.Group
                    && wfTaskManager.previousToolTask != null
                    && wfTaskManager.previousToolTask != task
                    && !wfTaskManager.previousToolTask.BaseName.Contains("µSPEed")
                    && !wfTaskManager.previousToolTask.BaseName.Contains("Extra Tool Wash")
                    )
                {
                    wfTaskBase teskBase = wfTaskManager.previousToolTask;
                    if (ActiveTool != null && ActiveTool.ToolVolume > 0)
                    {
                        TaskVariables tv = teskBase.LoadTaskVariables();
                        wfDeckGroup dGroup = null;
                        // The deck group is set only when ToolResidVolume1ID contains ':'. The
                        // field MyString.GetSplit picks at index 1 becomes an index into the
                        // previous task's deck groups, and a non-numeric field makes
                        // Convert.ToInt16 throw. Otherwise a null group goes into
                        // ResidualVolumeData.
                        if (teskBase.Variables[EnumVarName.ToolResidVolume1ID].Value.Contains(":"))
                        {
                            int tGroup = Convert.ToInt16(MyString.GetSplit(1, teskBase.Variables[EnumVarName.ToolResidVolume1ID].Value, ":"));
                            dGroup = teskBase.DeckGroups[tGroup];
                        }

                        EnumVarName groupNameID = EnumVarName.SrcID1;
                        wfDeckGroup srcGroup = teskBase.GetTaskDeckGroup(groupNameID);

                        ResidualVolumeData resVolumeData = new ResidualVolumeData(tv, dGroup, srcGroup);

                        // dispense the tool residual volume for the common tool
                        (ResidualVolumeCommands.Instance).DispenseResidualVolume(true, 5, resVolumeData);
                    }
                }

                // Both the forced-park exit and the pickup path below work with the current task's
                // variables and reset wash liquids.
                taskVariables = task.LoadTaskVariables();
                wfTaskManager.activeTask.SetWashLiquids(false);

                // A task that needs no tool gets here only under forcedPark. The old tool has been
                // handled, so only the graphic is updated and NoTool is returned without a pickup.
                if (!task.Tool_IsRequired)
                {
                    graphicMsg = String.Format("{0}|{1},{2}", task.GroupNo,
                                                task.TaskNo, task.Name);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.SourceTubeColor, graphicMsg);

                    // setup the graphic environment
                    CommandBase.Graphic(EnumGraphicCommandID.STATUS_TOOLTIP_UPDATE, "NoTool", "");

                    return TaskCompletion.NoTool;
                }

                ToolSerialNo(task.ToolSerialNo);

                Description(String.Format("Using the '{0}' tool ", TaskTool.Name_SafeGet()));
                graphicMsg = String.Format("{0}|{1},{2}", task.GroupNo,
                                            task.TaskNo, task.Name);
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.SourceTubeColor, graphicMsg);

                // In simulator mode, a pickup also runs when no tool is engaged or the engaged
                // tool's class differs from the task's.
                bool isSimManual = ProcessMode == EnumProcessMode.Simulator && (ActiveTool == null || task.ToolClassID != ActiveTool.ToolClassID);

                // A physical pickup happens when nothing is engaged, the XT tool is engaged, or
                // the simulator case applies. Otherwise a group task just adopts TaskTool as the
                // active tool.
                if (ActiveTool == null || ActiveTool == daltaRa.Commands.Accessories.Instance.GetXT_Tool() || isSimManual)
                {
                    bool toolPickedUp = false;
                    while (true)
                    {
                        // If this task already owns the tool, the loop ends without a pickup, and
                        // status keeps its earlier value.
                        if (wfTaskManager.previousToolTask == task)
                        {
                            break;
                        }

                        status = TaskCompletion.ToolError;

                        // A TaskTool with no serial returns NoTool from inside the loop; the
                        // finally block still restores the label.
                        if (string.IsNullOrEmpty(TaskTool.SerialNo))
                        {
                            return TaskCompletion.NoTool;
                        }

                        task.SetWashLiquids(false);

                        // Dispenser tasks must carry a probe dispenser index; -1 throws, and the
                        // catch wraps it.
                        if (task.AuxRackFunction == "DISPENSER")
                        {
                            if (task.UsedProbeDispenserIndex != -1)
                            {
                                XT_Dispenser.ActivePDIndex = task.UsedProbeDispenserIndex;
                            }
                            else
                            {
                                throw new Exception("There is an issue with the accessory index. Please Contact Tech Support!");
                            }
                        }
                        // Retried with no limit and no mode check until PickupController reports
                        // Success.
                        if (ToolManager.Instance.PickupController(TaskTool, skipPreWashPark) == CompletionCode.Success)
                        {
                            toolPickedUp = true;
                            break;
                        }
                    }

                    if (toolPickedUp)
                    {
                        status = TaskCompletion.Success;

                        // Recording this task as the tool owner is what makes a later task with
                        // another serial park this tool.
                        wfTaskManager.previousToolTask = task;
                    }
                }
                else if (task.TaskType == EnumTaskType.Group)
                {
                    // No movement here: the engaged tool is replaced by TaskTool and ownership is
                    // recorded.
                    ActiveTool = TaskTool;
                    wfTaskManager.previousToolTask = task;
                }

                if (!task.ResetObjectHeightsIfRequired())
                {
                    throw new StoppedException("Caps where not correctly fitted during the workflow execution");
                }

                if (ActiveTool != null)
                {
                    // Cleared for the first common-tool task, a start-output-skipped task or a
                    // normal task, and set for any other task.
                    if (task.IsFirstCommonToolTask || task.IsStartOutputSkipped || task.IsNormalTask)
                    {
                        ActiveTool.IsCommonTool = false;
                    }
                    else
                    {
                        ActiveTool.IsCommonTool = true;
                    }
                }

            }
            catch (Exception ex)
            {
                oldProcedure = WorkflowRunTimeData.TaskProcedure;
                // The rethrown exception is a plain Exception carrying only the message built by
                // ExceptionHandler.AddException. The original type, such as StoppedException, is
                // not kept.
                throw new Exception(ExceptionHandler.AddException(ex.Message, "Error while managing tools."));
            }
            finally
            {
                WorkflowRunTimeData.TaskProcedure = oldProcedure;
            }
            return status;
        }

        /// <summary>
        /// Does the transfer task pre-park wash
        /// </summary>
        public CompletionCode DoPreParkWash()
        {
            // Returns Success when there is no previous tool task, or when its WashType is neither
            // AUTO nor ALWAYS.
            CompletionCode retCode = CompletionCode.Success;

            // No need for pre-park wash if there is no previous tool
            if (wfTaskManager.previousToolTask == null)
            {
                return retCode;
            }
            // Overwrites the shared taskVariables with the previous task's. The reload at the end
            // restores the active task's, but the NotOK early returns skip that reload.
            taskVariables = wfTaskManager.previousToolTask.LoadTaskVariables();

            if (taskVariables.WashType == "AUTO" || taskVariables.WashType == "ALWAYS")
            {
                // A needle-station tool picks its needle up before the wash and parks it again
                // afterwards, both through the needle-station accessory. A missing accessory or a
                // failed command gives NotOK.
                if (wfTaskManager.previousToolTask.ToolType == ToolData.EnumToolType.NeedleStation)
                {
                    Rack_Info.AccNeedleStation = daltaRa.Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION");
                    if (Rack_Info.AccNeedleStation == string.Empty)
                    {
                        return CompletionCode.NotOK;
                    }

                    retCode = (CompletionCode)AccessoryBase.AccCommand(null, "PickupAspirationNeedle", Rack_Info.AccNeedleStation.Split(new char[] { ':' })[0]);
                    if (retCode != CompletionCode.Success)
                    {
                        return CompletionCode.NotOK;
                    }
                }

                wfTaskManager.previousToolTask.SetWashLiquids(false);

                // The wash result is not checked, so retCode reflects only the needle commands.
                WashCommands.Instance.WashController(ToolData.EnumToolWash.PreParkWash, null);

                if (wfTaskManager.previousToolTask.ToolType == ToolData.EnumToolType.NeedleStation)
                {
                    Rack_Info.AccNeedleStation = daltaRa.Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION");
                    if (Rack_Info.AccNeedleStation == string.Empty)
                    {
                        return CompletionCode.NotOK;
                    }

                    retCode = (CompletionCode)AccessoryBase.AccCommand(null, "ParkAspirationNeedle", Rack_Info.AccNeedleStation.Split(new char[] { ':' })[0]);
                    if (retCode != CompletionCode.Success)
                    {
                        return CompletionCode.NotOK;
                    }
                }
            }

            taskVariables = wfTaskManager.activeTask.LoadTaskVariables();

            return retCode;
        }

        /// <summary>
        /// method to get the gripper tool detail
        /// </summary>
        /// <returns></returns>
        public DbTool FindGripperTool()
        {
            try
            {
                // The first matching tool in SelectAll order is returned.
                List<DbTool> tools = SysData.UofW.Tools.SelectAll().ToList<DbTool>();

                // check out for the gripper tool
                for (int i = 0; i < tools.Count; i++)
                {
                    // In simulator mode, any tool of class 0501 qualifies. Otherwise it must also
                    // have a park position other than -1, the value UninstallAllTools writes for
                    // tools that are not installed.
                    if (ProcessMode == EnumProcessMode.Simulator)
                    {
                        if (tools[i].ToolClassID != "0501")
                        {
                            continue;
                        }
                        else
                        {
                            return tools[i];
                        }
                    }else if ((tools[i].ToolClassID == "0501") && (tools[i].ParkPosition != -1))
                    {
                        return tools[i];
                    }
                }

                return null;
            }
            catch
            {
                // Any exception plays the exception sound and then returns null, as when nothing
                // matches.
                Sound.Exception();
            }

            return null;
        }

        /// <summary>
        /// must be moved to global reset, which can happen before running the procedure
        /// </summary>
        public void Reset()
        {
            // With this state cleared, the next ManageTools finds no engaged tool, skips parking
            // and goes straight to pickup.
            wfTaskManager.previousToolTask = null;
            TaskTool = null;
            ActiveTool = null;
        } 
    }
}
