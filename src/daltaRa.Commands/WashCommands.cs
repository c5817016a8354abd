/*
 * Decides whether, when and how the active liquid-handling tool is washed, rinsed or emptied
 * during a workflow task, and drives the moves, aspirations, dispenses and wash pumps that do it.
 * Workflow code calls WashController with a stage; it filters out tools and modes that never wash
 * and hands off to a per-stage method. That method reads the task's wash type and the tool's wash
 * state and, when a wash is due, calls WashDirector. WashDirector picks the wash values and routes
 * to the tool-type command. The remaining public methods are lower-level steps (port or tube
 * connect, aspirate, dispense, piercer wash, waste-to-waste rinse) sharing the task variables,
 * wash source and waste deck groups, and the active tool's WashState.
 */
using System;
using System.Windows.Forms;
using TelroLix.Core;
using daltaRa.Common;
using static daltaRa.Common.Status;
using daltaRa.Database;
using daltaRa.CSPopup;
using daltaRa.Data;
using daltaRa.Sampler;
using static daltaRa.Common.WF_RUN_TIME;
using static daltaRa.Common.TaskData;
using System.Threading;
using daltaRa.BusinessLayer;

namespace daltaRa.Commands
{
    /// <summary>
    /// Wash command set reached through the Instance singleton; it inherits the active tool, task
    /// variables, process mode and motion helpers from CommandBase.
    /// </summary>
    public class WashCommands : CommandBase, IDisposable
    {
        /// <summary>
        /// Shared instance handed out by Instance; null until the first get and again after any
        /// set.
        /// </summary>
        private static WashCommands m_instance = null;

        public WashCommands()
        {

        }

        /// <summary>
        /// Thread-safe singleton.
        /// </summary>
        public static WashCommands Instance
        {
            // Synchronized on a static accessor locks on the type, so two threads cannot both see
            // null and create two instances.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new WashCommands();
                }

                // Every access marks wash commands as the application's active command, even when
                // the instance already exists.
                AppGlobals.MyActiveCommand = "WashCommands";
                return m_instance;
            }
            // Any assignment, whatever value is given, disposes and drops the current instance;
            // the next get builds a fresh one.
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

        #region Wash Workflow Controllers

        /// <summary>
        /// Entry point for a wash at a given workflow stage. It returns Success without washing for
        /// a dispenser tool, a virtual run, a sub-tool class that is not an asp/disp washer (except
        /// class "0702"), a tool with no wash type, a common tool unless washCommon is set, or a
        /// task with wash type NEVER or zero wash volume. An unknown stage gives
        /// Error_BadProcedureCall. With GetWashStatusOnly set, the stage methods report whether a
        /// wash would run instead of running it.
        /// </summary>
        public CompletionCode WashController(ToolData.EnumToolWash stage, wfDeckGroup dg, bool forceWash = false, bool washCommon = false, bool GetWashStatusOnly = false, wfDeckGroup toDG = null)
        {
            CompletionCode CC = CompletionCode.Success;
            // The caller's procedure name is held so the finally block can put it back after "Wash
            // Tool" is shown during the wash.
            string holdProc = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;

            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "Wash Tool";
            try
            {
                #region Validity checks
                // Check to see that this is not a permanent tool
                if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XT_Dispenser)
                {
                    return CC;
                }

                // Don't Wash on a Virtual run
                if (ProcessMode == EnumProcessMode.VirtualRun)
                {
                    return CC;
                }

                // Don't wash for hex or reagent prime tools
                if (ActiveSubToolClass != null &&
                    ActiveSubToolClass.WashType != EnumWashType.AspDisp &&
                    ActiveSubToolClass.SubToolClassID != "0702")
                {
                    return CC;
                }
                #endregion

                #region Missing volume checks
                // unless an SPEed tool still holds volume, check if the tool can wash
                if (!(ActiveTool.ToolVolume > 0 &&
                    ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.Air_SPEed))
                {
                    if (ActiveTool.WashType == EnumWashType.None)
                    {
                        return CC;
                    }

                    if (ActiveTool.IsCommonTool && washCommon == false)
                    {
                        return CC;
                    }

                    if (taskVariables.WashType.ToUpper() == "NEVER" ||
                        taskVariables.WashVolume == 0)
                    {
                        return CC;
                    }
                }
                #endregion

                switch (stage)
                {
                    case ToolData.EnumToolWash.PostPickup:
                        return CC = Wash_Post_Pickup(dg, forceWash, GetWashStatusOnly);

                    case ToolData.EnumToolWash.PreAspiration:
                        return CC = Wash_Pre_Aspiration(dg, forceWash, GetWashStatusOnly);

                    case ToolData.EnumToolWash.PostAspiration:
                        return CC = Wash_Post_Aspiration(dg, forceWash, GetWashStatusOnly);

                    case ToolData.EnumToolWash.PreStow:
                        return CC = Wash_Pre_Park(dg, forceWash, GetWashStatusOnly);

                    case ToolData.EnumToolWash.PostDispense:
                        // Only the post-dispense stage passes both deck groups on; it ignores
                        // forceWash and GetWashStatusOnly.
                        return CC = Wash_Post_Dispense(dg, toDG);
                }

                return CompletionCode.Error_BadProcedureCall;
            }
            catch
            {
                // On an exception the current procedure name is captured, so the finally block
                // leaves in place the name that was active when the failure happened rather than
                // the caller's.
                holdProc = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
                throw;
            }
            finally
            {
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = holdProc;
            }
        }

        /// <summary>
        /// Post-dispense wash: nothing happens if the tool is already Washed. Only wash type "ON"
        /// with a positive volume washes; any other type returns Success.
        /// </summary>
        private CompletionCode Wash_Post_Dispense(wfDeckGroup dg, wfDeckGroup toDG)
        {
            CompletionCode CC = CompletionCode.Success;

            if (ActiveTool.WashState == EnumWashState.Washed)
            {
                return CC;
            }

            switch (taskVariables.WashType.ToUpper())
            {
                case "ON":
                    if (taskVariables.WashVolume > 0)
                    {
                        // This is the only call that hands source and destination groups to
                        // WashDirector, where the XT pipette/dispenser branch uses them.
                        CC = this.WashDirector(false, dg, toDG);
                    }
                    break;

                case "OFF":
                    break;
            }

            return CC;
        }


        /// <summary>
        /// Post-pickup wash: forceWash washes at once whatever the wash type. Otherwise only "AFTER
        /// PICKUP" washes, and every other type returns Success.
        /// </summary>
        private CompletionCode Wash_Post_Pickup(wfDeckGroup dg, bool forceWash, bool GetWashStatusOnly)
        {
            CompletionCode CC = CompletionCode.Success;

            if (forceWash)
            {
                return this.WashDirector(GetWashStatusOnly);
            }

            switch (taskVariables.WashType.ToUpper())
            {
                case "NEVER":
                    break;

                case "AFTER PICKUP":
                    CC = this.WashDirector(GetWashStatusOnly);
                    break;

                case "ALWAYS":
                    break;

                case "AUTO":
                    break;
            }

            return CC;
        }

        /// <summary>
        /// Pre-aspiration wash. The result starts as Error_BadProcedureCall, so with
        /// GetWashStatusOnly set, Success means a wash would have run and the error means none was
        /// due.
        /// </summary>
        private CompletionCode Wash_Pre_Aspiration(wfDeckGroup dg, bool forceWash, bool GetWashStatusOnly)
        {
            CompletionCode CC = CompletionCode.Error_BadProcedureCall;

            if (forceWash)
            {
                // forceWash rewrites the shared task variable, so the "AUTO" wash type stays in
                // force for later stages of the same task.
                taskVariables.WashType = "AUTO";
            }

            switch (taskVariables.WashType.ToUpper())
            {
                case "NEVER":
                    if (GetWashStatusOnly)
                    {
                        return CompletionCode.Error_BadProcedureCall;
                    }
                    break;

                case "ALWAYS":
                    CC = this.WashDirector(GetWashStatusOnly);
                    break;

                case "AUTO":
                    // If there is no deck group specified then we are cleaning tips in a tip rack
                    if (dg == null)
                    {
                        // With no deck group, the tool is being cleaned over a tip rack, so it
                        // washes with no index checks.
                        CC = WashDirector(GetWashStatusOnly);
                        return CC;
                    }

                    // finally we do the wash...
                    switch (dg.GroupTypeIs)
                    {
                        case EnumGroupIs.SourceGroup:
                            // If tubes are being sampled and the prime type is "To Tube" then we don't need to do this wash.
                            if (taskVariables.PrimeType.ToUpper() == "TO TUBE")
                            {
                                // With "To Tube" priming, a wash is needed only when the group or
                                // the tube has changed since the tool was last used.
                                if (dg.GroupIndex != ActiveTool.PrevUsed_Group ||
                                    dg.PreviousObjIndex != dg.NextObjIndex)
                                {
                                    CC = this.WashDirector(GetWashStatusOnly);
                                }
                                break;
                            }

                            // if in dry state, a wash will do nothing, we already know this 
                            if (ActiveTool.WashState == EnumWashState.Washed)
                            {
                                break;
                            }

                            #region Hexplex 120 uL pickup workflow
                            if (TaskFunction == LHFunction.HexPlex120uL_Pickup)
                            {
                                // An unset index of -1 is moved to tube 0, the temporary storage
                                // tube for this pickup, before it is compared.
                                if (dg.CurrentObjIndex == -1)
                                {
                                    dg.CurrentObjIndex = 0; // tube 1 is the temp storage tube
                                }
                                // Else:
                                if (dg.GroupIndex != ActiveTool.PrevUsed_Group ||
                                    dg.PreviousObjIndex != dg.CurrentObjIndex)
                                {
                                    // Recording the current tube as the previous one means the
                                    // next aspiration from the same tube in the same group will
                                    // not wash again.
                                    dg.PreviousObjIndex = dg.CurrentObjIndex;
                                    CC = this.WashDirector(GetWashStatusOnly);
                                }
                            }
                            #endregion

                            // Else - HexPlex 100 uL Pickup and Hexplex 75 uL Pickup Workflows
                            else
                            {
                                // The tool washes when it moves to a new group, or when the tube
                                // last used differs from the next tube to be taken.
                                if (dg.GroupIndex != ActiveTool.PrevUsed_Group ||
                                    dg.PreviousObjIndex != dg.NextObjIndex)
                                {
                                    CC = this.WashDirector(GetWashStatusOnly);
                                }

                                // have aspirated,
                                if (dg.NextObjIndex < 0)
                                {
                                    dg.PreviousObjIndex = 0;
                                }
                                else
                                {
                                    // Tracks the tube just aspirated from, one before the next
                                    // index; for example, a NextObjIndex of 4 stores 3. A negative
                                    // next index stores 0.
                                    dg.PreviousObjIndex = dg.NextObjIndex - 1;
                                }
                            }
                            break;

                        case EnumGroupIs.TipRackGroup:
                            // if in dry state, a wash will do nothing, we already know this 
                            if (ActiveTool.WashState == EnumWashState.Washed)
                            {
                                break;
                            }

                            // In a tip rack, a wash happens on a group change or when the group is
                            // flagged as holding a new tube.
                            if (dg.GroupIndex != ActiveTool.PrevUsed_Group || dg.NewTube == true)
                            {
                                CC = WashDirector(GetWashStatusOnly);
                            }
                            break;

                        case EnumGroupIs.WasteGroup:
                            break;
                    }
                    break;
            }
            return CC;
        }

        /// <summary>
        /// Post-aspiration wash. As in the pre-aspiration stage, the result starts as
        /// Error_BadProcedureCall, so Success signals that a wash ran or would run.
        /// </summary>
        private CompletionCode Wash_Post_Aspiration(wfDeckGroup dg, bool forceWash, bool GetWashStatusOnly)
        {
            CompletionCode CC = CompletionCode.Error_BadProcedureCall;

            if (forceWash)
            {
                // forceWash sets the shared wash type to "ALWAYS", and that value persists for
                // later calls.
                taskVariables.WashType = "ALWAYS";
            }

            switch (taskVariables.WashType.ToUpper())
            {
                case "ALWAYS":
                    CC = this.WashDirector(GetWashStatusOnly);
                    break;

                case "AUTO":
                    if (ActiveTool.WashState != EnumWashState.Washed)
                    {
                        // In "AUTO" mode the tool washes only when it is not yet Washed and the
                        // task has a positive wash volume.
                        if (taskVariables.WashVolume > 0)
                        {
                            CC = this.WashDirector(GetWashStatusOnly);
                        }
                    }
                    break;

                case "NEVER":
                    break;

                case "AFTER PICKUP":
                    break;
            }

            return CC;
        }

        /// <summary>
        /// Pre-park (stow) wash, defaulting to Success. "ALWAYS" washes when the volume is
        /// positive. "AUTO" also needs the tool not to be Washed, and forceWash turns the task into
        /// "AUTO" for the rest of the task.
        /// </summary>
        private CompletionCode Wash_Pre_Park(wfDeckGroup dg, bool forceWash, bool GetWashStatusOnly)
        {
            CompletionCode CC = CompletionCode.Success;

            if (forceWash)
            {
                taskVariables.WashType = "AUTO";
            }

            switch (taskVariables.WashType.ToUpper())
            {
                case "ALWAYS":
                    if (taskVariables.WashVolume <= 0) break;
                    CC = WashDirector(GetWashStatusOnly);
                    break;

                case "AUTO":
                    if (ActiveTool.WashState != EnumWashState.Washed)
                    {
                        if (taskVariables.WashVolume > 0)
                        {
                            CC = WashDirector(GetWashStatusOnly);
                        }
                    }
                    break;

                case "NEVER":
                    break;

                case "AFTER PICKUP":
                    break;
            }

            return CC;
        }
        #endregion

        #region Wash Technique Director

        /// <summary>
        /// Runs one wash of the active tool, or with GetWashStatusOnly returns Success at once so
        /// callers can ask whether a wash is due. A tool class with no wash type returns
        /// Error_BadProcedureCall. The method chooses between the tool-type wash command and the
        /// needle rinse, then switches the wash timer around the work.
        /// </summary>
        public CompletionCode WashDirector(bool GetWashStatusOnly = false, wfDeckGroup sourceDG = null, wfDeckGroup toDG = null)
        {
            if (GetWashStatusOnly)
            {
                return CompletionCode.Success;
            }

            CompletionCode CC = CompletionCode.Error_BadProcedureCall;

            if (ActiveTool.ToolClass.WashType != EnumWashType.None)
            {
                #region Wash Variables
                string WashMethod;
                float WashVolume, WashAspirateFlowrate, WashDispenseFlowrate, WashDispensePause = 0;
                int WashCycles;
                float RinseTime;

                // In normal runs every wash value comes from the task variables. In crash recovery
                // fixed values are used instead.
                if (Mode.CrashRecovery == false)
                {
                    WashMethod = taskVariables.WashMethod;
                    WashVolume = taskVariables.WashVolume;
                    WashAspirateFlowrate = taskVariables.WashAspirateFlowrate;
                    WashDispenseFlowrate = taskVariables.WashDispenseFlowrate;
                    WashDispensePause = taskVariables.WashDispensePause;
                    WashCycles = taskVariables.WashCycles;
                    RinseTime = taskVariables.RinseTime;

                    // Use the default rinse time if the Rinse Time Task Variable value is 0.
                    // The rinse time variable is only valid for Syringe tools for now.
                    if (RinseTime == 0 )
                    {
                        // A zero rinse time becomes 5 here, whereas Rinse treats zero as "no
                        // rinse".
                        RinseTime = 5;
                    }
                }
                else
                {
                    if (taskVariables.WashMethod != string.Empty)
                    {
                        WashMethod = taskVariables.WashMethod;
                    }
                    else
                    {
                        // Crash recovery keeps the task's wash method when it has one and
                        // otherwise uses the wash station.
                        WashMethod = "WASH STATION";
                    }

                    // The wash volume will be 10% of the max volume;
                    // The wash flowrates will be 200.                    
                    WashVolume = ActiveTool.ToolClass.MaxVolume * .1f;
                    WashAspirateFlowrate = 200;
                    WashDispenseFlowrate = 200;
                    WashCycles = 3;
                    RinseTime = 5;
                }

                if (ActiveTool.ToolClass.WashType == EnumWashType.RinseNeedle)
                {
                    // A rinse-needle tool class always rinses, whatever method the task or
                    // recovery chose.
                    WashMethod = "RINSE NEEDLE";
                }
                #endregion

                WFRunTimers.SetWashTimerON(true);


                if (WashMethod != "RINSE NEEDLE")
                {
                    switch (ActiveTool.ToolClass.ToolType)
                    {
                        case ToolData.EnumToolType.XT_Rack:
                            break;

                        case ToolData.EnumToolType.Syringe:
                            CC = LH_Syringe.Instance.WashCommand(WashVolume, WashAspirateFlowrate, WashDispenseFlowrate, WashCycles, WashDispensePause);
                            break;

                        case ToolData.EnumToolType.Air_SPEed:
                            CC = LH_SPEed.Instance.WashCommand(WashVolume, WashAspirateFlowrate, WashDispenseFlowrate, WashCycles, WashDispensePause);
                            break;

                        case ToolData.EnumToolType.LuerConnector:
                            CC = LH_Luer.Connect.Instance.WashCommand(WashVolume, WashAspirateFlowrate, WashDispenseFlowrate, WashCycles, WashDispensePause);
                            break;

                        case ToolData.EnumToolType.Luer:
                            CC = LH_Luer.Instance.WashCommand(WashVolume, WashAspirateFlowrate, WashDispenseFlowrate, WashCycles, WashDispensePause);
                            break;

                        case ToolData.EnumToolType.XT_Pipette:
                        case ToolData.EnumToolType.XT_Dispenser:
                            // The XT pipette and dispenser command receives the source and
                            // destination groups, which only the post-dispense path supplies.
                            XT_Dispenser.Instance.WashCommand(sourceDG, toDG, taskVariables, true);
                            break;

                        default:
                            CC = CompletionCode.Error_ToolMisconfiguration;
                            break;
                    }
                }
                else if (WashMethod == "RINSE NEEDLE")
                {
                    // A PartiallyWashed tool, as left by the rinse in DoWasteToWaste, returns
                    // Success without rinsing again.
                    if (ActiveTool.WashState != EnumWashState.PartiallyWashed)
                    {
                        switch (ActiveTool.ToolClass.ToolType)
                        {
                            case ToolData.EnumToolType.Syringe:
                                // dispense residual volume into waste
                                ResidualVolumeCommands.Instance.DispenseResidualVolume(true);

                                CC = LH_Syringe.Instance.RinseCommand(RinseTime, true);
                                break;

                            case ToolData.EnumToolType.Luer:
                                CC = LH_Luer.Instance.RinseCommand(RinseTime, true);
                                break;

                            default:
                            // Only syringe and Luer tools can rinse the needle; any other tool
                            // type stops the run with this message.
                            throw new Exception("RINSE NEEDLE is not supported as a Wash Method for the current tool type. Please select a different Wash Method for the " + ActiveTool.Name_SafeGet() + ".");
                        }
                    }
                    else
                    {
                        return CompletionCode.Success;
                    }
                }
                else
                {
                    return CompletionCode.Error_SystemError_Severe;
                }

                WFRunTimers.SetWashTimerON(false);
            }

            return CC;
        }
        #endregion

        #region Wash Device Commands
        /// <summary>
        /// Empties the active tool by tool type. The syringe call does not take needleWasteInsert,
        /// and XT tools only dispense residual volume. Tool types not listed return
        /// Error_ToolMisconfiguration.
        /// </summary>
        public CompletionCode EmptyTool_Wash(bool andInsert = true,
                            float needleWasteInsert = -1,
                            float rinseSeconds = 0,
                            float needleRinseInsert = -1,
                            float volume = -1,
                            TaskVariables.VarTypes varType = TaskVariables.VarTypes.ResidualVolume)
        {
            CompletionCode CC = CompletionCode.Success;

            try
            {
                switch (ActiveTool.ToolClass.ToolType)
                {
                    case ToolData.EnumToolType.Syringe:
                        // dispenses its volume
                        CC = LH_Syringe.Instance.EmptyTool_Syringe(andInsert, rinseSeconds, needleRinseInsert, volume, varType);
                        break;

                    case ToolData.EnumToolType.Air_SPEed:
                        // Dispense --> Wash --> Rinse
                        CC = LH_SPEed.Instance.EmptyTool_SPEed(andInsert, needleWasteInsert, rinseSeconds, needleRinseInsert, volume, varType);
                        break;

                    case ToolData.EnumToolType.Luer:
                        // Dispense --> Wash --> Rinse
                        CC = LH_Luer.Instance.EmptyTool_Luer(andInsert, needleWasteInsert, rinseSeconds, needleRinseInsert, volume, varType);
                        break;

                    case ToolData.EnumToolType.XT_Pipette:
                    case ToolData.EnumToolType.XT_Dispenser:
                        ResidualVolumeCommands.Instance.DispenseResidualVolume(false, 5);
                        break;

                    default:
                        CC = CompletionCode.Error_ToolMisconfiguration;
                        break;
                }
            }
            catch (Exception ex)
            {
                // Needle-blockage and abort messages are passed up with their text unchanged, so
                // callers that match on that text still recognise them.
                if (ex.Message.Contains("Possible needle blockage"))
                {
                    throw new Exception(ex.Message);
                }

                if (ExceptionHandler.IsAbortedException(ex.Message))
                {
                    throw new Exception(ex.Message);
                }

                // Any other failure is logged and re-raised in the "[PROCEDURE:] Empty
                // Tool|message" format.
                SysDebug.WriteDebugInfo("Empty Tool procedure failed - " + ex.Message);
                throw new Exception(string.Format("[PROCEDURE:] {0}|{1}", "Empty Tool", ex.Message));
            }

            return CC;
        }

        /// <summary>
        /// Rinses the needle with the syringe rinse command. Nothing is done when the tool or its
        /// sub-tool class has no wash type.
        /// </summary>
        public CompletionCode Rinse(float rinseTime = -1)
        {
            CompletionCode CC = CompletionCode.Success;

            if (ActiveTool.WashType == EnumWashType.None ||
                (ActiveSubToolClass != null && 
                 ActiveSubToolClass.WashType == EnumWashType.None))
            {
                return CC;
            }

            // Any value of -1 or below means "use the task's rinse time".
            if (rinseTime <= -1)
            {
                rinseTime = taskVariables.RinseTime;
            }

            // Rinse time of 0 means no rinse.
            if (rinseTime == 0)
            {
                return CC;
            }

            CC = LH_Syringe.Instance.RinseCommand(rinseTime, true);

            return CC;
        }

        /// <summary>
        /// Performs one aspirate-and-dispense wash cycle, with the pump running during aspiration.
        /// It returns false only when the aspirate or dispense reports Error_BadProcedureCall;
        /// other codes still give true. OnExecuted runs in the finally block, so it follows
        /// OnExecuting on every path, including the early returns.
        /// </summary>
        public bool WashAspDisp(float washVolume, float washAspirateFlowrate, float washDispenseFlowrate, float aspiratePause = 0, float dispensePause = 0, bool withPump = true)
        {
            bool postSuccess = true;

            OnExecuting();

            try
            {
                // Nothing is done, and true is returned, unless the tool washes by
                // aspirate/dispense and the volume is non-zero.
                if (ActiveTool.WashType == EnumWashType.AspDisp && washVolume != 0)
                {
                    // Outside run mode and the hex barcode run, the cycle is reported as a success
                    // without any motion.
                    if (ProcessMode != EnumProcessMode.RunMode && ProcessMode != EnumProcessMode.HexBarcodeRun)
                    {
                        return true;
                    }

                    if (withPump)
                    {
                        TheSampler.WashPump(ActiveTool, -1, -1, -1000, (ProcessMode == EnumProcessMode.CalMode), false);
                    }

                    if (AspirateCommands.Instance.Aspirate(AspDispType.AspDisp, null,
                                washVolume, 0, washAspirateFlowrate, aspiratePause) == CompletionCode.Error_BadProcedureCall)
                    {
                        postSuccess = false;
                    }

                    if (withPump)
                    {
                        // The pump is set again before the dispense, here with different arguments
                        // from the aspirate step.
                        TheSampler.WashPump(ActiveTool, 0, -1000, -1000, (ProcessMode == EnumProcessMode.CalMode), false);
                    }

                    if (DispenseCommands.Instance.Dispense(AspDispType.AspDisp, null, -1, washDispenseFlowrate,
                              0, 1, true, true, false) == CompletionCode.Error_BadProcedureCall)
                    {
                        postSuccess = false;
                    }

                    // After a dispense pause is asked for, the pump is restarted and the plunger
                    // holds for that time.
                    if (dispensePause > 0)
                    {
                        if (withPump)
                        {
                            TheSampler.WashPump(ActiveTool, -1, -1, -1000, (ProcessMode == EnumProcessMode.CalMode), false);
                        }

                        PlungerPause(dispensePause, true);
                    }
                }
                return postSuccess;
                
            }
            finally
            {
                OnExecuted();
            }
        }

        /// <summary>
        /// Sets the wash state of the active tool and its sub-tool class.
        /// </summary>
        public void SetWashedState(EnumWashState washedState)
        {
            SetWashedState(ActiveTool, ActiveSubToolClass, washedState);
        }
        /// <summary>
        /// Whether or not a sub-tool class is given, the tool's state is set and saved through the
        /// shared unit of work.
        /// </summary>
        public void SetWashedState(DbTool tool, DbSubToolClass subToolClass, EnumWashState washedState)
        {
            if (subToolClass != null)
            {
                tool.WashState = washedState;
                tool.SaveChanges(daltaRa.Data.SysData.UofW);
            }
            else
            {
                tool.WashState = washedState;
                tool.SaveChanges(daltaRa.Data.SysData.UofW);
            }
        }

        /// <summary>
        /// Resets the level tracking of a wash source. A null source is ignored. A tube rack also
        /// has its tube top reset, and every rack gets its dead volume set from the current needle
        /// length.
        /// </summary>
        public void SetWashTubeTopAndDeadVolume(wfDeckGroup washSource)
        {
            if (washSource != null)
            {
                if (washSource.CurrentRack.IsType("TUBE"))
                {
                    // the tube top is not set in wash
                    TubeCommands.Instance.SetTubeTop(washSource, false, 0);
                }
                TubeCommands.Instance.SetTubeDeadVolume(washSource, -1000, -1000, CurrentNeedleLength("0000"), false);
            }
        }
        #endregion

        #region Internal Workflow Commands

        /// <summary>
        /// Moves to the wash source's reagent port and, when andInsert is set, connects to it. The
        /// index chosen by GotoReagentTube is stored on the source before its result is checked.
        /// Any failure is returned as Error_Hardware_System_Init.
        /// </summary>
        public CompletionCode ConnectToWashPort(int aliquotTarget = 1, bool andInsert = true, TaskVariables.VarTypes varType = TaskVariables.VarTypes.Wash)
        {
            TaskVariables tv = taskVariables;
            wfDeckGroup washSource = WashSource;
            wfDeckGroup washWaste = WashWaste;
            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(varType);

            VolData returnData = new VolData();
            returnData = TubeCommands.Instance.GotoReagentTube(EnumTaskType.Wash, 
                                                               aliquotTarget, 
                                                               washSource, 
                                                               null, 
                                                               varsData.Volume, 
                                                               varsData.NeedlePos);

            washSource.CurrentObjIndex = returnData.sourceIndex;

            if (returnData.completionCode != CompletionCode.Success)
            {
                return CompletionCode.Error_Hardware_System_Init;
            }

            if (andInsert == false)
            {
                return returnData.completionCode;
            }

            return PortsCommands.Instance.ConnectToPort(washSource);
            
        }

        /// <summary>
        /// Moves to a wash tube and, when andInsert is set, moves the tool into it at the piercer
        /// and needle positions for varType. Unlike the port version, it passes the wash waste
        /// group to GotoReagentTube and returns its code unchanged.
        /// </summary>
        public CompletionCode ConnectToWashTube(int aliquotTarget = 1, bool andInsert = true, TaskVariables.VarTypes varType = TaskVariables.VarTypes.Wash)
        {
            TaskVariables tv = taskVariables;
            wfDeckGroup washSource = WashSource;
            wfDeckGroup washWaste = WashWaste;
            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(varType);

            VolData returnData = new VolData();
            returnData = TubeCommands.Instance.GotoReagentTube(EnumTaskType.Wash, aliquotTarget, washSource, washWaste, varsData.Volume, varsData.NeedlePos);
            washSource.CurrentObjIndex = returnData.sourceIndex;

            // A tube reached successfully is marked as found, so later steps treat it as present.
            if (returnData.completionCode == CompletionCode.Success && 
                washSource.CurrentDeckObj.ObjFound != wfObj.EnumObjFound.Yes)
            {
                washSource.CurrentDeckObj.ObjFound = wfObj.EnumObjFound.Yes;
            }

            if (andInsert == false)
            {
                return returnData.completionCode;
            }

            return ToolCommands.Instance.MoveToolTo(EnumToolPosition.Wash, washSource, varsData.PiercerPos, varsData.NeedlePos);
        }

        /// <summary>
        /// Runs tv.WashCycles asp/disp washes, showing the cycle count; zero cycles runs no washes.
        /// Afterwards a piercer wash runs when the wash uses tubes outside the wash station. With
        /// withPump set, the pump is started first and auto-shut down at the end.
        /// </summary>
        public void DoWashCycles(TaskVariables tv, bool withPump, string statusDesc = "")
        {
            if (withPump)
            {
                daltaRaSampler.Instance.WashPump(ActiveTool, -1, -1, -1000, (ProcessMode == EnumProcessMode.CalMode), false);
            }

            for (int i = 0; i < tv.WashCycles; i++)
            {
                if (statusDesc == string.Empty)
                {
                    Graphic(EnumGraphicCommandID.hidestatus, new string[] { string.Format("Washing tool with {0} µL at the Wash Station ({1} of {2} washes)", tv.WashVolume, i+1, tv.WashCycles) });
                }
                else
                {
                    Graphic(EnumGraphicCommandID.hidestatus, new string[] { string.Format("{0} ({1} of {2} washes)", statusDesc, i+1, tv.WashCycles) });
                }
                Instance.WashAspDisp(tv.WashVolume, tv.WashAspirateFlowrate, tv.WashDispenseFlowrate, tv.WashAspiratePause, tv.WashDispensePause,withPump);
            }

            // A piercer wash runs only when washing outside the wash station and both the source
            // and the waste are tubes.
            if (WashInWashStation == false &&
                WashSource.IsType("TUBE") && WashWaste.IsType("TUBE"))
            {
                Instance.DoPiercerWashInTube();
            }

            if (withPump)
            {
                // shut it down
                daltaRaSampler.Instance.WashPumps_AutoShutdown(ActiveTool, ProcessMode == EnumProcessMode.CalMode, false);
            }
        }

        /// <summary>
        /// Connects to the wash port, aspirates the wash liquid, then pulls the needle out. A
        /// volume of -1 means the task's wash volume. The returned code is the needle extraction's,
        /// so the aspirate result is not passed on.
        /// </summary>
        public CompletionCode GotoPortAndAspirateWash(
                    int aliquotTarget,
                    bool andInsert = true,
                    float volume = -1,
                    TaskVariables.VarTypes varType = TaskVariables.VarTypes.Wash)
        {
            TaskVariables tv = taskVariables;
            wfDeckGroup washSource = WashSource;
            wfDeckGroup washWaste = WashWaste;
            CompletionCode CC = CompletionCode.Success;
            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(varType);

            if (volume == -1)
            {
                volume = tv.WashVolume;
            }

            // The connect call receives no varType, so it positions with the default Wash
            // variables even when another varType is given here.
            CC = ConnectToWashPort(aliquotTarget, andInsert);

            if (andInsert == false)
            {
                return CC;
            }

            CC = AspirateCommands.Instance.Aspirate(AspDispType.AspDisp, washSource,
                                      volume, 0, varsData.Flowrate, varsData.Pause);

            // take the needle out
            CC = ToolCommands.Instance.ExtractNeedle();

            return CC;

        }

        /// <summary>
        /// Tube counterpart of GotoPortAndAspirateWash. With andInsert false it only positions and
        /// returns that code.
        /// </summary>
        public CompletionCode GotoTubeAndAspirateWash(int aliquotTarget = 1,
                                bool andInsert = true, float volume = -1, 
                                TaskVariables.VarTypes varType = TaskVariables.VarTypes.Wash)
        {
            TaskVariables tv = taskVariables;
            wfDeckGroup washSource = WashSource;
            wfDeckGroup washWaste = WashWaste;
            CompletionCode CC = CompletionCode.Success;
            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(varType);

            if (volume == -1)
            {
                // A volume of -1 is resolved only for the Wash and PiercerWash variable types; for
                // any other type -1 goes on to Aspirate.
                if (varType == TaskVariables.VarTypes.Wash) { volume = tv.WashVolume; }
                else if (varType == TaskVariables.VarTypes.PiercerWash) { volume = tv.PiercerWashVolume; }
            }

            CC = ConnectToWashTube(aliquotTarget, andInsert, varType);

            if (andInsert == false)
            {
                return CC;
            }

            CC = AspirateCommands.Instance.Aspirate(AspDispType.AspDisp, washSource,
                                      volume, 0, varsData.Flowrate, varsData.Pause, 0, false, false);

            CC = ToolCommands.Instance.ExtractNeedle();

            return CC;
        }


        /// <summary>
        /// Moves to the wash waste port and dispenses into it. The needle is extracted first, and a
        /// failed move reports an error and returns Error_Hardware_System_Init. With andInsert
        /// false it returns Success after the move, without dispensing.
        /// </summary>
        public CompletionCode GotoPortAndDispenseWash(bool andInsert = true, float volume = -1,
                        TaskVariables.VarTypes varType = TaskVariables.VarTypes.ResidualVolume)
        {
            TaskVariables tv = taskVariables;
            CompletionCode CC = CompletionCode.Success;
            wfDeckGroup washSource = WashSource;
            wfDeckGroup washWaste = WashWaste;
            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(varType);

            if (volume == -1)
            {
                volume = tv.WashVolume;
            }

            //-- take out the needle before moving (wouldn't be dispensing if it was still in anyway!)
            ToolCommands.Instance.ExtractNeedle();

            // move 
            if (TubeCommands.Instance.GotoSetup(washWaste, washWaste.CurrentPosIndex, daltaRaSampler.MoveMode.Normal, optionalSafetyMove: true, showDescription: true) != CompletionCode.Success)
            {
                Error(string.Format("Error moving to reagent port {0}", washWaste.CurrentPosIndex));
                return CompletionCode.Error_Hardware_System_Init;
            }

            if (andInsert == false)
            {
                return CC;
            }

            CC = PortsCommands.Instance.ConnectToPort(washWaste);

            CC = DispenseCommands.Instance.Dispense(AspDispType.AspDisp, washWaste, volume, varsData.Flowrate,varsData.Pause, 1, false, false, false);

            // take the needle out
            CC = ToolCommands.Instance.ExtractNeedle();

            return CC;

        }
        /// <summary>
        /// Dispenses the tool's contents into the next wash waste tube with room. When no tube can
        /// be reached, it pulls the needle out, retracts and throws "Insufficient Output Waste
        /// Tubes". The run may pause only at the marked points.
        /// </summary>
        public CompletionCode GotoTubeAndDispenseWash(bool andInsert = true, float volume = -1, 
                        TaskVariables.VarTypes varType = TaskVariables.VarTypes.ResidualVolume)
        {
            CanPauseAfterThis(Sys_Mode.Run);

            TaskVariables tv = taskVariables;
            CompletionCode CC = CompletionCode.Success;
            wfDeckGroup washSource = WashSource;
            wfDeckGroup washWaste = WashWaste;
            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(varType);

            if (volume == -1)
            {
                // The default volume is what the tool currently holds, unlike the port version,
                // which defaults to the wash volume.
                volume = ActiveTool.ToolVolume;
            }
            ToolCommands.Instance.ExtractNeedle();
            CanPauseHere();

            if (GotoNextWashWasteTube(washWaste, volume, varsData, andInsert) != CompletionCode.Success)
            {
                // take the needle out
                if (ToolCommands.Instance.ExtractNeedle() == CompletionCode.Success)
                {
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                            0, Speed.Z, -1000, -1000,
                            -1, -1000, -1000,
                            -1, -1000, -1000,
                            -1, -1000, -1000,
                            -1, -1000, 0, -1000, 0);
                    // The second retract move runs only when the Y position is at or below zero.
                    if (daltaRaSampler.Instance.mm_Y <= 0)
                    {
                        MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000,
                            -1000, -1000, -1, -1000, -1000,
                            -1, -1000, -1000,
                            -1, -1000, -1000,
                            -1, -1000, 0, -1000, 0);
                    }
                }

                throw new Exception("Error: Insufficient Output Waste Tubes");
            }

            CC = DispenseCommands.Instance.Dispense(AspDispType.AspDisp, washWaste, volume, varsData.Flowrate, varsData.Pause, 1, false, false, false);

            // take the needle out
            CC = ToolCommands.Instance.ExtractNeedle();

            return CC;
        }

        /// <summary>
        /// Chooses the waste tube for a dispense of the given volume. It stays on the current tube
        /// when volume tracking returns "Current" and otherwise moves to the next tube. A failed
        /// move is reported as Error_OutputWaste. On success it marks the tube found and, when
        /// andInsert is set, moves the tool into dispense position.
        /// </summary>
        public CompletionCode GotoNextWashWasteTube(wfDeckGroup washWaste,
                                        float volume, TaskVariables.VarData varsData, bool andInsert = true)
        {
            CompletionCode CC = CompletionCode.Success;

            // An unset index below zero is moved to the first tube so the volume check has a tube
            // to look at.
            if (washWaste.CurrentObjIndex < 0)
            {
                washWaste.CurrentObjIndex = 0;
            }

            if (TubeCommands.Instance.TrackVolumeInDispense(washWaste, volume) == "Current")
            {
                CC = TubeCommands.Instance.GotoCurrentObject(washWaste);
            }
            else
            {
                CC = TubeCommands.Instance.GotoNextObject(washWaste, daltaRaSampler.MoveMode.Normal, false, true);
            }

            if (CC != CompletionCode.Success)
            {
                return CompletionCode.Error_OutputWaste;
            }

            if (washWaste.DeckObjects[washWaste.CurrentObjIndex].ObjFound != wfObj.EnumObjFound.Yes)
            {
                washWaste.DeckObjects[washWaste.CurrentObjIndex].ObjFound = wfObj.EnumObjFound.Yes;
            }

            if (andInsert == true)
            {
                CC = ToolCommands.Instance.MoveToolTo(EnumToolPosition.Dispense, washWaste, varsData.PiercerPos, varsData.NeedlePos);
            }

            return CC;

        }

        /// <summary>
        /// Washes the piercer by dispensing wash liquid into waste tubes with the piercer's feet
        /// extended. It then dries the piercer by pushing air through in the same way, and finally
        /// extracts the needle. It does nothing unless piercer washing is on with a positive
        /// volume.
        /// </summary>
        public CompletionCode DoPiercerWashInTube()
        {
            CompletionCode CC = CompletionCode.Success;
            TaskVariables tv = taskVariables;
            if (tv.PiercerWash == false || tv.PiercerWashVolume <= 0)
            {
                return CC;
            }

            wfDeckGroup washSource = WashSource;
            wfDeckGroup washWaste = WashWaste;
            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(TaskVariables.VarTypes.PiercerWash);

            float addtlFeetBottoming = 20.4f;
            float toolCap = ActiveTool.ToolClass.MaxVolume;

            float reducedVolumeToSubtract = 0;

            float washVolume = tv.PiercerWashVolume;
            // Runs PiercerWashCycles passes (w is the last index); a count of zero or less runs
            // none.
            for (int w = tv.PiercerWashCycles - 1, i = 0; i <= w; i++)
            {
                Graphic(EnumGraphicCommandID.hidestatus, new string[] { string.Format("Washing piercer with {0} uL from {1} ({2} of {3} washes)", tv.PiercerWashVolume, washSource.Name, i + 1, w + 1) });

                washVolume = tv.PiercerWashVolume;

                // Volume larger than the tool holds is split into loads; for example, 250 µL with
                // a 100 µL tool gives Ceiling(2.5) = 3 loads of 100, 100 and 50.
                int washLoopCount2 = (int)System.Math.Ceiling(tv.PiercerWashVolume / toolCap);

                for (int wlc = 1; wlc <= washLoopCount2; wlc++)
                {
                    // if this volume is greater than the cap then we just grab what we can and run the loop again
                    if (washVolume > toolCap)
                    {
                        reducedVolumeToSubtract = toolCap;
                    }
                    else
                    {
                        reducedVolumeToSubtract = washVolume;
                    }

                    washVolume -= reducedVolumeToSubtract;

                    // Liquid is aspirated only when the tool is empty, so liquid still in the tool
                    // is dispensed first.
                    if (ActiveTool.ToolVolume == 0)
                    {
                        CC = GotoTubeAndAspirateWash(1, true, reducedVolumeToSubtract, TaskVariables.VarTypes.PiercerWash);
                    }

                    CC = GotoNextWashWasteTube(washWaste, reducedVolumeToSubtract, varsData);

                    // The feet are moved to this depth before the dispense and moved back after
                    // it, so the liquid passes over the piercer.
                    float bottomZ = Needle_Piercer_Extend + addtlFeetBottoming - 5; // turn around this much...
                    CC = ToolCommands.Instance.DoMoveFeet(Set_feet.MovePostZ, bottomZ, 30, 0);

                    if (CC != CompletionCode.Success)
                    {
                        // A failed foot move stops the whole wash with Error_BadProcedureCall;
                        // other step failures are not checked.
                        return CompletionCode.Error_BadProcedureCall;
                    }

                    CC = DispenseCommands.Instance.Dispense(AspDispType.AspDisp, washWaste, reducedVolumeToSubtract, tv.WashDispenseFlowrate,
                              tv.WashDispensePause, 1, false /*dont wash*/, true, false);

                    CC = ToolCommands.Instance.DoMoveFeet(Set_feet.MovePreZ, bottomZ, 30, 0);
                }

                // take the needle out
                if (i < w)
                {
                    CC = ToolCommands.Instance.ExtractNeedle();
                }
            }

            // now fill what we have to 0
            washVolume = taskVariables.PiercerDryVolume;

            if (washVolume > 0)
            {
                // The dry volume is split into loads no larger than the tool's capacity, as in the
                // wash loop, and each load is air aspirated and then pushed out past the extended
                // feet.
                int washLoopCount2 = (int)System.Math.Ceiling(washVolume / ActiveTool.ToolClass.MaxVolume);

                // Drying uses the tool class's upper default dispense flow rate for both the air
                // aspirate and the dispense.
                float piercerEmptyFlowrate = Convert.ToSingle(ActiveTool.ToolClass.GetParameter("DefaultDispenseFlowrate").High);

                reducedVolumeToSubtract = 0;
                Graphic(EnumGraphicCommandID.hidestatus, new string[] { string.Format("Drying piercer with {0} uL", taskVariables.PiercerDryVolume) });
                for (int wlc = 1; wlc <= washLoopCount2; wlc++)
                {
                    // if this volume is greater than the cap then we just grab what we can and run the loop again
                    if (washVolume > toolCap)
                    {
                        reducedVolumeToSubtract = toolCap;
                    }
                    else
                    {
                        reducedVolumeToSubtract = washVolume;
                    }

                    washVolume -= reducedVolumeToSubtract;

                    float moveZ = Needle_Piercer_Extend + addtlFeetBottoming - 5; // turn around this much...

                    CC = AspirateCommands.Instance.Aspirate(AspDispType.Air, null, reducedVolumeToSubtract, 0,
                                                         piercerEmptyFlowrate, 0, 0, false);


                    CC = ToolCommands.Instance.DoMoveFeet(Set_feet.MovePostZ, moveZ, 30, 0);

                    CC = DispenseCommands.Instance.Dispense(AspDispType.Air, null, reducedVolumeToSubtract,
                              piercerEmptyFlowrate, 0, 1, false /*dont wash*/, true, false);

                    CC = ToolCommands.Instance.DoMoveFeet(Set_feet.MovePreZ, moveZ, 30, 0);
                }

            }

            // take the needle out
            CC = ToolCommands.Instance.ExtractNeedle();

            return CC;
        }


        /// <summary>
        /// Empties the tool into the waste station with wash flush, then, when rinseSeconds is
        /// positive, rinses the needle tip in the wash station with the pump on. It always returns
        /// Success, and it leaves the tool PartiallyWashed after a rinse, which makes
        /// WashDirector's needle rinse return at once.
        /// </summary>
        public CompletionCode DoWasteToWaste(float rinseSeconds = 5,
                            float needleRinseInsertLength = -1, float volume = -1, bool withPiercerWash = false,
                            TaskVariables.VarTypes varType = TaskVariables.VarTypes.ResidualVolume)
        {
            TaskVariables tv = taskVariables;
            if (volume == -1)
            {
                volume = ActiveTool.ToolVolume;
            }

            //-- take out the needle before moving (wouldn't be dispensing if it was still in anyway!)
            ToolCommands.Instance.ExtractNeedle();

            TaskVariables.VarData varsData = taskVariables.CreateVarCollection(varType);

            // if no 0 set it in here...
            if (varsData.NeedlePos == -1)
            {
                // A needle position of -1 means none was set; 5 is used instead.
                varsData.NeedlePos = 5;
            }

            if (withPiercerWash)
            {
                // move to waste
                ToolCommands.Instance.MoveToolToWaste(false); // do not insert
                // New wash code to extend the piercer down below the needle tip as far wondered as the safe piercer length can go.
                // The piercer needs to be under extended by 5 mm without going below the foot for this action.
                // In this case it washes out a mixing tip in waste without exposing the needle to the waste station.


                // determine bottom of foot...
                float moveF = ActiveTipOfNeedle(null, false) - SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue + 7;

                // 5mm below the foot
                float bottomZ = moveF + 5;

                float fOffset = System.Math.Abs(moveF - daltaRaSampler.Instance.mm_G);
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                    // move up the absolute value difference between the current foot
                    daltaRaSampler.Instance.mm_Z - fOffset, Speed.FZ,
                    // then set the foot zero point...
                    // enough to bottom out
                    bottomZ, Speed.FZ, -1,
                    // then move down the foot to within 5mm of the bottom...
                    moveF, Speed.FZ, -1,
                    -1000, -1000, -1,
                    -1000, -1000, -1,
                    -1000, 0, -1000, 0);
            }
            else
            {
                ToolCommands.Instance.MoveToolToWaste(true, varsData.NeedlePos);
            }

            // we do the dispense with the wash flush for bleeding and stiffening up...
            DispenseCommands.Instance.Dispense(AspDispType.Normal, null, volume, varsData.Flowrate,
                      varsData.Pause, 1, true /*wash*/, true, false);

            // take the needle out
            ToolCommands.Instance.ExtractNeedle();

            if (rinseSeconds > 0)
            {
                GraphicStatus("Rinsing needle tip.");

                // use about 2 mm above the top of the needle and so the rinse is 2mm above to reach the whole tip.
                ToolCommands.Instance.MoveToolToWash(false); // no insert

                float rinseOffset = 2;
                // Foot depth is the G position less the needle top and a 2 mm offset, so the rinse
                // also covers the whole tip.
                float foot = daltaRaSampler.Instance.mm_G - ActiveTopOfNeedle(null, false) - rinseOffset;
                float foot_in_wash = 1;
                float deckHeight = SysData.UofW.Settings.GetSingle("Wash_Foot_Offset").SingleValue;
                // washZ is the shallowest insert allowed in the wash station: the configured foot
                // offset plus the safe needle recess, less 1 mm.
                float washZ = deckHeight + CommandBase.SafeNeedleRecess - foot_in_wash; // this is a nominal constant

                // When the foot would sit above washZ, the insertion is built from separate moves,
                // and the resulting insert lengths are stored for later volume tracking.
                if (foot < washZ)
                {
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                        daltaRaSampler.Instance.mm_Z + washZ, Speed.FZ,
                        daltaRaSampler.Instance.mm_F - washZ, Speed.FZ, -1,
                        daltaRaSampler.Instance.mm_G - foot, Speed.FZ, -1,
                        -1000, -1000, -1,
                        -1000, -1000, -1,
                        -1000, 0, -1000, 0);

                    // if really deep the piercer rinse may actually fill tubes in the station...
                    // we have to track this by recomputing everything
                    ActiveInfo_PiercerInsertLength = washZ - foot;
                    ActiveInfo_NeedleInsertLength = washZ;
                }
                else
                {
                    // this offset may bring foot = z, we should check for this and limit the foot down to the minimum alloed
                    if (needleRinseInsertLength < washZ)
                    {
                        // The insert length is clamped to the range from washZ to foot; for
                        // example, with washZ 10 and foot 25, a default of -1 becomes 10 and 30
                        // becomes 25.
                        needleRinseInsertLength = washZ;
                    }
                    else if (needleRinseInsertLength > foot)
                    {
                        needleRinseInsertLength = foot;
                    }

                    ToolCommands.Instance.MoveToolToWash(true, needleRinseInsertLength); // insert
                }

                // pump on
                TheSampler.WashPump(ActiveTool, -1, -1, -1000, (ProcessMode == EnumProcessMode.CalMode), false);

                PlungerPause(rinseSeconds, true);

                // Marks the tool PartiallyWashed, so a later needle rinse in WashDirector is
                // skipped.
                ActiveTool.WashState = EnumWashState.PartiallyWashed;
            }

            //-- take out the needle after rinsing (or not)
            ToolCommands.Instance.ExtractNeedle();

            // pump off
            daltaRaSampler.Instance.WashPumps_AutoShutdown(ActiveTool, (ProcessMode == EnumProcessMode.CalMode), false);


            return CompletionCode.Success;
        }
        #endregion

        /// <summary>
        /// Builds the wash status text: the volume and source with a 1-based port or tube number,
        /// plus a waste suffix in some cases. A null source gives an empty string.
        /// </summary>
        public string CreateStatusDescription(TaskVariables tv, wfDeckGroup washSource, wfDeckGroup washWaste, bool CheckPiercerWash = false)
        {
            if (washSource == null)
            {
                return "";
            }

            string statusDesc = "";

            // Input ports are checked before tube types, so a source matching both reads as a
            // reagent port; for example, index 0 is shown as "Reagent Port: 1".
            if (washSource.IsType(SMPORT.GetAllInputPorts()))
            {
                statusDesc = string.Format("Washing tool with {0} µL from {1} (Reagent Port: {2})",
                        tv.WashVolume, washSource.Name, (washSource.CurrentObjIndex + 1));
            }
            else if (washSource.IsType(_STR.Cat("TUBE", "LTUBE")))
            {
                statusDesc = string.Format("Washing tool with {0} µL from {1} (Tube: {2})",
                        tv.WashVolume, washSource.Name, (washSource.CurrentObjIndex + 1));
            }

            // because of how SDD is presently coded in all cases tube 1 is waste instead of being the total 
            // summation of all tubes
            if (WashInWashStation == false &&
                washSource.CurrentDeckObj == washWaste.CurrentDeckObj)
            {
                if (WashInWashStation) // in the station...
                {
                    statusDesc += " - waste dispensed to waste station";
                }
                else if (washWaste.IsType(SMPORT.GetAllOutputPorts()))
                {
                    // The suffix is added only when the two tube IDs differ.
                    if (washSource.TubeID(-1) != washWaste.TubeID(-1))
                    {
                        statusDesc += string.Format(" - waste dispensed to {0} (Reagent Port: {1})",
                                                 washWaste.Name, (washWaste.CurrentObjIndex + 1));
                    }
                }
                else if (washWaste.IsType(_STR.Cat("TUBE", "LTUBE")))
                {
                    if (washSource.TubeID(-1) != washWaste.TubeID(-1))
                    {
                        statusDesc += string.Format(" - waste dispensed to {0} (Tube: {1})",
                                        washWaste.Name, (washWaste.CurrentObjIndex + 1));
                    }
                }
            }

            return statusDesc;
        }
    }
}
