/*
 * Runs a serial dilution on a liquid handler. Liquid is drawn from a source tube in the auxiliary
 * group into the output group, and then each output tube in turn is aspirated and that volume is
 * dispensed into the next tube. The constructor fixes the task's metadata and groups.
 * LoadVariables and AdjustVariables build and tune the editable variable list. Execute reads those
 * variables, copies them into the shared static CommandBase and TaskData state, and then drives
 * the tube, tool, aspirate, dispense, mix and wash command singletons. In VALIDATION mode Execute
 * only simulates output tube volumes and reports messages; ExecuteValidation is the entry point
 * that calls it that way.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using daltaRa.Common;
using static daltaRa.Common.WF_RUN_TIME;
using static daltaRa.Common.Status;

using daltaRa.Sampler;

using daltaRa.Commands;

using daltaRa.Tasks.Common;
using static daltaRa.Tasks.Common.Task_Interface;
using daltaRa.Tasks.Shake;

using daltaRa.Database;
using daltaRa.Data;
using TelroLix.Core;

namespace daltaRa.Tasks.LH
{
    /// <summary>
    /// The Serial_Dilution task class.
    /// Derived from the intermediate wfTaskBase base class and implements the iTask, IDbXmlPersist interfaces.
    /// </summary>
    [wfTask]
    public class SerialDilution : wfTaskBase, IDbXmlPersist, iTask
    {
        /// <summary>
        /// Fixes the task's identity and group layout: no input group, an auxiliary "Source Tube"
        /// group marked as the liquid source, and an editable "Dilution Tube" output group of
        /// tubes. These settings are fixed for every instance; the editable values come later from
        /// LoadVariables.
        /// </summary>
        public SerialDilution()
            : base()
        {
            base.BaseName = "Serial Dilution";
            base.SortOrder = global::daltaRa.Common.gTaskSortOrder.SERIAL_DILUTION;
            base.TaskID = "TKD007";
            base.BitmapName = "SerialDilution.bmp";
            base.IsVisible = true;

            // Only these two tool types can be chosen for the task. Execute later picks the
            // subtool class IDs from whether the active tool is the LowVolume type.
            base.ToolType_Options = new List<ToolData.EnumToolType> { ToolData.EnumToolType.STANDARD, ToolData.EnumToolType.LowVolume };
            base.EditTaskType = EnumTaskType.VOLUME;
            base.CommonTool = false;

            // The RESIDUAL mode set here is copied into CommandBase.ResidualVolumeMode in Execute,
            // with the residual amount reset to 0 there.
            base.ResidualVolumeMode = TaskData.ResidualVolumeMode.RESIDUAL;
            base.TaskFunction = TaskData.LHFunction.SERIALDIL;

            base.EditControl_Options = new List<TaskData.EditControl> { TaskData.EditControl.AspDispPosition };

            // The task has no input group, and the added auxiliary group acts as the single source
            // for stage 1 of Execute.
            base.HasInputGroup = EnumHasGroup.NONE;
            base.HasAuxGroup = EnumHasGroup.ADD;
            base.AuxGroupID = "Source Tube";
            // _STR.Cat joins the accepted object type names into one value, so the auxiliary group
            // may be a TUBE or any of the other listed object types.
            base.AuxObjectType = _STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT");
            base.AuxRackFunction = "RACK";
            base.AuxIsType = EnumGroupIs.IsSource;
            base.AuxAccessories = _STR.Cat("7713", "7724", "7723");

            // The output group holds the dilution series. Stage 1 of Execute fills it from the
            // source, and stage 2 passes liquid from each of its tubes to the next.
            base.HasOutputGroup = EnumHasGroup.ADD;
            base.OutputGroupID = "Dilution Tube";
            base.OutputObjectType = "TUBE";
            base.OutputRackFunction = "RACK";
            // Unlike the auxiliary group, the output group is marked editable rather than as a
            // source, although Execute both aspirates from and dispenses into its tubes.
            base.OutputIsType = EnumGroupIs.IsEditable;

            base.SecPerSample = 30;

            // Wash and prime both point at the auxiliary group. This matches Execute, where the
            // first pre-aspirate wash and the main prime are done at the source group.
            WashGroup = EnumGroupType.AuxDeckGroup;
            PrimeGroup = EnumGroupType.AuxDeckGroup;

            // Set after BaseName, so TaskProcedure takes the "Serial Dilution" text; Execute
            // copies it into WorkflowRunTimeData.TaskProcedure before running.
            TaskProcedure = BaseName;
        }

        /// <summary>
        /// Load variables on task save.
        /// </summary>
        public override void LoadVariables()
        {
            // Variables are only added when CommandBase.TaskTool is non-null after CheckTool. With
            // no tool, the method returns with the list unchanged, and AdjustVariables then finds
            // nothing to adjust.
            try
            {
                int maxvol = 10;

                this.CheckTool();

                if (CommandBase.TaskTool != null)
                {
                    base.LoadToolVariables();

                    // The task volume's upper limit follows the tool. MaxVolume is truncated by
                    // the int cast, so a tool of 250.5 µL caps the volume at 250 µL.
                    maxvol = (int)CommandBase.TaskTool.ToolClass.MaxVolume;

                    // TaskVolume is the amount moved at every transfer, both from the source tube
                    // in stage 1 and from tube to tube in stage 2. Execute splits it into several
                    // passes when it exceeds the tool's MaxVolume.
                    base.Variables.Add(new wfTaskVariable(EnumVarName.TaskVolume, EnumDataType.NUM, "Serial Dilution Volume", 1, maxvol, 0, "µL", 0.1M, false));

                    base.Variables.Add(new wfTaskVariable(EnumVarName.SPEC_TOOL_CHECK, EnumDataType.STR, "Requires Serial No. Tool", "Yes|No", "No", "", 0.1M, true));

                    // The shared addition loader adds its liquid-handling variables under the
                    // given labels. The lines below index AspPosition and DispPosition directly,
                    // so they rely on this call having created those entries.
                    LH_Addition_BaseProcedure.LoadTaskVariables(this as wfTaskBase, CommandBase.TaskTool, "Serial Diluent", "Serial Dilution Settings");
                    base.Variables[EnumVarName.AspPosition].Label = string.Format("Reagent Aspirate Needle Position <AutoL>", Environment.NewLine);
                    base.Variables[EnumVarName.AspPosition].FunctionIndex = 2.1M;

                    base.Variables[EnumVarName.DispPosition].Label = string.Format("Serial Asp/Disp Needle Position <AutoL>", Environment.NewLine);
                    // The needle position used in the dilution tubes starts as "Auto Low", while
                    // the aspirate entry keeps whatever default the loader gave it.
                    base.Variables[EnumVarName.DispPosition].Value = "Auto Low";

                    // These four names are removed by their string form after the shared loader
                    // has run, which keeps them out of this task's list. Execute reads none of
                    // them.
                    base.Variables.Remove(EnumVarName.SourceLiquid.ToString());
                    base.Variables.Remove(EnumVarName.SourceVolume.ToString());
                    base.Variables.Remove(EnumVarName.Multi_Aspirate.ToString());
                    base.Variables.Remove(EnumVarName.VolPlus_PlateTubeConsumable.ToString());

                    // DisplayVariableValue holds a variable name, not a value, so the summary
                    // display shows whatever TaskVolume currently holds under the short label.
                    base.DisplayVariableLabel = "Ser Dil Volume";
                    base.DisplayVariableValue = EnumVarName.TaskVolume.ToString();
                }
            }
            catch (DbException err)
            {
                // Only DbException and wfException are caught and reported through Error. Any
                // other exception thrown while loading leaves this method to the caller.
                base.Error(err.Message);
            }
            catch (wfException err)
            {
                base.Error(err.Message);
            }
        }

        /// <summary>
        /// Adjust task variables.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                // An empty or null list means LoadVariables found no tool, so there is nothing to
                // adjust and the shared adjustment below is skipped too.
                if (base.Variables == null || base.Variables.Count == 0)
                    return;

                if (base.Variables.Contains(EnumVarName.CloseTube))
                {
                    // CloseTube is hidden by default and shown only when the output group matches
                    // the EPPENDORF type. For any other output group it is also forced to NEVER,
                    // because Execute copies this value into CommandBase.CloseEppendorfLid. With
                    // no output group, it stays hidden but keeps its value.
                    base.Variables[EnumVarName.CloseTube].IsHidden = true;

                    if (OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.IsType("EPPENDORF", -1, true) == true)
                            base.Variables[EnumVarName.CloseTube].IsHidden = false;
                        else
                            base.Variables[EnumVarName.CloseTube].Value = "NEVER";

                    }
                }

                // The shared adjustment runs after the CloseTube handling, with -1 as its last
                // argument.
                AdjustTask.Variables(this as wfTaskBase, BaseClass, -1);
            }
            catch (Exception err)
            {
                // Any exception raised during adjustment is reported through Error rather than
                // thrown to the caller.
                base.Error(err.Message);
            }

        }

        /// <summary>
        /// Edit task variables.
        /// </summary>
        /// <param name="obj">objective.</param>
        public override void EditControl(object obj)
        {
            // The argument is unboxed to bool, so callers must pass a boxed bool. Any other type
            // throws InvalidCastException, and null throws NullReferenceException.
            LH_BaseProcedure.Instance.DoEditControl(this as wfTaskBase, (bool)obj);
        }

        /// <summary>
        /// Additional tasks functions to load after task loaded.
        /// </summary>
        public override void LoadAccessory()
        {
        }

        /// <summary>
        /// Construct task.
        /// </summary>
        /// <param name="type">type.</param>
        /// <param name="index">index.</param>
        /// <returns></returns>
        public override object Construct(string type, object index)
        {
            // Ignores both arguments and returns an empty string every time.
            return string.Empty;
        }

        /// <summary>
        /// Execute validation.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            // Only VALIDATION mode runs the checks; any other mode returns None without calling
            // Execute.
            if (ProcessMode == EnumProcessMode.VALIDATION)
            {
                // Execute runs only when the output group is selected and has an unskipped group
                // index; otherwise the task reports Skipped. Completed is set whatever result
                // Execute returns, but not if Execute throws.
                if ((OutputDeckGroup.GroupIndex > -1) && (UnSkippedGroupIndex(EnumGroupType.OutputDeckGroup) > -1))
                {
                    TaskCompletion result = this.Execute();
                    this.Completed = true;
                    return result;
                }
                else
                    return TaskCompletion.Skipped;
            }
            else
                return TaskCompletion.None;
        }

        /// <summary>
        /// Execute task.
        /// </summary>
        public override TaskCompletion Execute()
        {
            // The whole body is inside try/finally, so Exit runs on every early return below, on
            // both the validation and run paths, and on any exception.
            try
            {
                this.CheckTool();

                // Source and target are set before the tool check, so they are already in place
                // even when InvalidSetNoTools is returned.
                base.SetSourceAndTarget(EnumGroupType.AuxDeckGroup, EnumGroupType.OutputDeckGroup);

                if (CommandBase.TaskTool == null)
                    return TaskCompletion.InvalidSetNoTools;

                // CommandBase holds static state shared with the command classes called below. The
                // task function is published on it before any variables are read.
                CommandBase.TaskFunction = base.TaskFunction;


                // Aspirate and dispense always get the same subtool class ID, chosen by the active
                // tool's type. The aspirate ID later feeds CurrentNeedleLength and
                // ManageAspirateSubTool in the run path.
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.LowVolume)
                {
                    base.SubtoolClassID_Aspirate = "0701";
                    base.SubtoolClassID_Dispense = "0701";
                }
                else
                {
                    base.SubtoolClassID_Aspirate = "0000";
                    base.SubtoolClassID_Dispense = "0000";
                }


                #region Set Parameters

                // InterTaskDelay is optional and defaults to 0. The values read after it, such as
                // ReagentMixSpeed, AspirateHeight and TaskVolume, are read without a Contains
                // check, so this code expects those variables to be present.
                float interTaskDelay = 0.0f;

                if (Variables.Contains(EnumVarName.InterTaskDelay))
                    interTaskDelay = Variables[EnumVarName.InterTaskDelay].SingleValue;

                
                float aspirateMixSpeed = Variables[EnumVarName.ReagentMixSpeed].SingleValue;
                float aspirateHeight = Variables[EnumVarName.AspirateHeight].SingleValue;
                // aspirateVolume is the full amount for each stage 1 and stage 2 transfer, not a
                // per-pass amount. The pass loops split it against the tool's MaxVolume.
                float aspirateVolume = Variables[EnumVarName.TaskVolume].SingleValue;

                float Needle_SurfaceMode_DispZOffsetFromPreviousSurface = Variables[EnumVarName.Needle_SurfaceMode_DispZOffsetFromPreviousSurface].SingleValue;
                float Needle_SurfaceMode_WithdrawSpeed = Variables[EnumVarName.Needle_SurfaceMode_WithdrawSpeed].SingleValue;

                SetPiercerMode();
                SetFlowRateAdjustments();

                // Reset to 0 before the optional read because CommandBase is static, so an earlier
                // task's value cannot carry into this one.
                CommandBase.InterPrimeCycles = 0;

                if (base.Variables.Contains(EnumVarName.InterPrimeCycles))
                    CommandBase.InterPrimeCycles = base.Variables[EnumVarName.InterPrimeCycles].IntegerValue;

                // The source and output needle offsets default to -1000 when their variables are
                // absent. They are passed to SetTubeDeadVolume and MoveToolTo, and FormatNeedlePos
                // turns them into text for validation notes.
                float soureDeadVolume = -1000;
                if (Variables.Contains(EnumVarName.AspirateNeedlePos))
                    soureDeadVolume = Variables[EnumVarName.AspirateNeedlePos].SingleValue;

                float destDeadVolume = -1000;
                if (Variables.Contains(EnumVarName.DispenseNeedlePos))
                    destDeadVolume = Variables[EnumVarName.DispenseNeedlePos].SingleValue;

                // The bottle name is trimmed and upper-cased, and is used only by ProcessEndOfTask
                // at the very end of the run.
                string primeFrom = Variables[EnumVarName.SysLiq_Bottle].Value.Trim().ToUpper();

                SetWashLiquids(false);

                CommandBase.PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.Wash_WasteLvl);

                // Mixing before dispensing or operation to mix a reaction setting.
                TaskData.mixType = "OFF";
                // mixType stays "OFF" unless the before-operation mix variable exists. Later tests
                // compare it against "SYRINGE MIX" case-insensitively, but against "Vortex Mix"
                // and "Magnetic Stirrer" exactly, so the stored text must match those two
                // spellings.
                if (Variables.Contains(EnumVarName.AspMixDisp_Before_Operation_Mode))
                    TaskData.mixType = Variables[EnumVarName.AspMixDisp_Before_Operation_Mode].Value;

                // Mixing method: Each Dispense vs. End of Task (Mix after operation has been performed on all: may apply in ChMix tasks but not in DLyDsp tasks)
                TaskData.mixMethod = "Each Dispense";
                // mixMethod is read from MixMode only for vortex mixing. For a Magnetic Stirrer
                // mix it stays "Each Dispense", so stirring follows each dispense.
                if (TaskData.mixType == "Vortex Mix" && Variables.Contains(EnumVarName.MixMode))
                    TaskData.mixMethod = Variables[EnumVarName.MixMode].Value;

                // Vortex mixing variables and defaults
                TaskData.VortexMixer.matSpan = "";
                // Each vortex setting is reset to an empty or zero default before its optional
                // read. TaskData.VortexMixer is static and would otherwise keep an earlier task's
                // values.
                if (Variables.Contains(EnumVarName.VortexMix_MaterialSpan))
                    TaskData.VortexMixer.matSpan = Variables[EnumVarName.VortexMix_MaterialSpan].Value;

                TaskData.VortexMixer.acceleration = 0;
                if (Variables.Contains(EnumVarName.VortexMix_Acceleration))
                    TaskData.VortexMixer.acceleration = Variables[EnumVarName.VortexMix_Acceleration].IntegerValue;

                TaskData.VortexMixer.speed = 0;
                if (Variables.Contains(EnumVarName.VortexMix_Speed))
                    TaskData.VortexMixer.speed = Variables[EnumVarName.VortexMix_Speed].IntegerValue;

                TaskData.VortexMixer.time = 0;
                if (Variables.Contains(EnumVarName.VortexMix_Time))
                    TaskData.VortexMixer.time = Variables[EnumVarName.VortexMix_Time].IntegerValue;

                TaskData.VortexMixer.waitForCompletion = false;
                if (Variables.Contains(EnumVarName.VortexMix_WaitForCompletion))
                    TaskData.VortexMixer.waitForCompletion = Variables[EnumVarName.VortexMix_WaitForCompletion].BoolValue;

                // Syringe Mix
                float syrMixVolume = Variables[EnumVarName.SyringeMix_Volume].SingleValue;
                // SyringeMix_Height is read without a Contains check and becomes the dispense
                // offset on the pass that precedes a syringe mix.
                float mix_mixHeight = Variables[EnumVarName.SyringeMix_Height].SingleValue;

                // The float comparison is exact, so only -1000 itself is shifted by one; an offset
                // such as -999.5 passes through unchanged.
                if (mix_mixHeight == -1000)
                    mix_mixHeight = -1001; // Prevent syringe mixing at -1000 offset which would indicate "View Seek" option

                // mag-stirrer settings and defaults
                TaskData.MagStir_SyrMix_Settings mag_syr_settings = new TaskData.MagStir_SyrMix_Settings(
                               Variables.Contains(EnumVarName.Mag_Mix_WaitBeforeStirringSeconds) ? Variables[EnumVarName.Mag_Mix_WaitBeforeStirringSeconds].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirringTime) ? Variables[EnumVarName.Mag_Mix_StirringTime].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirringRPM) ? Variables[EnumVarName.Mag_Mix_StirringRPM].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirOnPulse) ? Variables[EnumVarName.Mag_Mix_StirOnPulse].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirOffPulse) ? Variables[EnumVarName.Mag_Mix_StirOffPulse].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirringRPM_Reaction_Mix) ? Variables[EnumVarName.Mag_Mix_StirringRPM_Reaction_Mix].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirringTime_Reaction_Mix) ? Variables[EnumVarName.Mag_Mix_StirringTime_Reaction_Mix].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirStopTimeForEndTaskStirOperation) ? Variables[EnumVarName.Mag_Mix_StirStopTimeForEndTaskStirOperation].IntegerValue : 0,
                               Variables.Contains(EnumVarName.Mag_Mix_StirringForeverOption) ? Variables[EnumVarName.Mag_Mix_StirringForeverOption].StringValue.Contains("Yes") ? true : false : false
                               );

                // The stirrer object is built only when the settings hold a positive stir time or
                // pulse total time. Every later Stir call checks for null, so with both at zero no
                // stirring is done even when Magnetic Stirrer is chosen.
                MagneticStirrer magStir = null;
                if (mag_syr_settings.stir_time > 0 || mag_syr_settings.stir_pulse_total_time > 0)
                {
                    magStir = new MagneticStirrer();
                    // Mag_Mix_StirMode is read without a Contains check. Any value other than
                    // "Left", compared case-insensitively, selects Right.
                    magStir.stir_mode = Variables[EnumVarName.Mag_Mix_StirMode].Value.ToUpper() == MagneticStirrer.StirMode.Left.ToString().ToUpper() ? MagneticStirrer.StirMode.Left : MagneticStirrer.StirMode.Right;           // Intialize the magStir object
                }

                // Cleared first so an earlier task's lid setting does not remain in the static
                // CommandBase when CloseTube is absent.
                CommandBase.CloseEppendorfLid = string.Empty;

                if (Variables.Contains(EnumVarName.CloseTube))
                    CommandBase.CloseEppendorfLid = Variables[EnumVarName.CloseTube].Value;

                // Residual handling uses the mode fixed in the constructor, with the amount reset
                // to 0 for this run.
                CommandBase.ResidualVolumeMode = ResidualVolumeMode;
                CommandBase.ResidualVolume = 0;

                // A snapshot of the task variables is stored for SyringeMix and
                // EmptyToolToWaste_WithTipRinse. Stage 1 later sets SetReactionAfter on this same
                // object.
                CommandBase.taskVariables = base.LoadTaskVariables();

                CommandBase.LiquidID = "Serial Dilute Reagent/Sample";
                // Copies the task procedure name into shared runtime data before either branch
                // runs.
                WorkflowRunTimeData.TaskProcedure = TaskProcedure;
                #endregion Set Parameters
                // VALIDATION mode only checks volumes and returns without the transfer stages.
                // Every other mode falls through to the run path below.
                if (ProcessMode == EnumProcessMode.VALIDATION)
                {
                    #region Validation

                    // Any exception inside the checks is swallowed and reported as
                    // InvalidSetNotEnoughSource rather than thrown. Exit in the outer finally
                    // block still runs.
                    try
                    {
                        // A zero or negative volume gives a message and None rather than a failure
                        // code, so validation does not stop the run here.
                        if (aspirateVolume > 0)
                        {
                            // Determine if the syringeMix integer is greter than the maximum tool class volume.
                            // If greater perform multiple syringe mixes.
                            if (TaskData.mixType.ToUpper() == "SYRINGE MIX")
                            {
                                Validate(string.Format("WARN:<point>When using Syringe Mixing for serial dilution considertion should be given to the volume of the needle"));
                            }

                            // The minimum is a percentage of the tool's MaxVolume taken from the
                            // Min_Tool_Volume_Percent setting. With a 100 µL tool and a setting of
                            // 10, any volume below 10 µL gives this warning, and the checks
                            // continue.
                            if (aspirateVolume < CommandBase.TaskTool.ToolClass.MaxVolume * ((SysData.UofW.Settings.GetSingle("Min_Tool_Volume_Percent").SingleValue) * 0.01))
                            {
                                Validate(string.Format("WARN:<point>The {0} µL dispensed is less than the recommended minimum aspirate volume for the selected tool.", aspirateVolume));
                            }

                            // The volume checks need both a selected source group and an unskipped
                            // output group. Without them, validation returns None with no volume
                            // messages.
                            if ((AuxGroupIndex > -1) && (UnSkippedGroupIndex(EnumGroupType.OutputDeckGroup) > -1))
                            {
                                // Dead volumes are set with the needle length for subtool class
                                // 0000 before the checks below read TubeDeadVolume and
                                // AvailableInTubeVolume.
                                TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, soureDeadVolume, CommandBase.CurrentNeedleLength("0000", true), false);
                                TubeCommands.Instance.SetTubeDeadVolume(OutputDeckGroup, PiercerPos.Aspirate, destDeadVolume, CommandBase.CurrentNeedleLength("0000", true), false);


                                // A current index of -1 means no tube is selected yet, so it is
                                // treated as the first tube to give the lookups below a valid
                                // position.
                                int sIndex = AuxDeckGroup.CurrentObjIndex;

                                if (sIndex == -1)
                                    sIndex = 0;

                                float tubeSenseStart = 0.0f;

                                // Check source tube volume
                                int returnNext = TubeCommands.Instance.ReturnNextTubeWithVolume(AuxDeckGroup, sIndex, aspirateVolume);
                                string validateTubeResult = string.Empty;

                                string zseekVolUnit = string.Empty;
                                string zseekmsg;
                                if (returnNext == -1)
                                {
                                    validateTubeResult = string.Format("<point>Insufficient {0} in the serial diluent tube (Group {1}) to complete this task", CommandBase.LiquidID, this.AuxGroupIndex);
                                    Validate(validateTubeResult);
                                    // The note about unusable volume is added only when the
                                    // current source tube holds less than its dead volume plus the
                                    // transfer. For example, a dead volume of 500 µL and a 100 µL
                                    // transfer need at least 600 µL.
                                    if (AuxDeckGroup.DeckObjects[sIndex].InTubeVolume < AuxDeckGroup.TubeDeadVolume + aspirateVolume)
                                    {
                                        tubeSenseStart = AuxDeckGroup.TubeDeadVolume;
                                        zseekVolUnit = "µL";
                                        // Dead volumes above 1000 µL are shown in mL, so 1500 µL
                                        // is reported as 1.5 mL through the {1:0.0} format.
                                        if (tubeSenseStart > 1000)
                                        {
                                            tubeSenseStart = tubeSenseStart / 1000;
                                            zseekVolUnit = "mL";
                                        }
                                        string seekPos = FormatNeedlePos(soureDeadVolume);
                                        zseekmsg = string.Format(@"\Line (NOTE: * Due to Aspirate Needle Position [{0}] the minimum unusable volume for the serial diluent tubes is approximately {1:0.0} {2})",
                                            seekPos, tubeSenseStart, zseekVolUnit);
                                        Validate(zseekmsg);
                                    }

                                    return TaskCompletion.InvalidSetNotEnoughSource;
                                }

                                // A group of exactly one tube is rejected, because stage 2 has to
                                // pass liquid from one output tube into another.
                                if (OutputDeckGroup.ObjectCount == 1)
                                {
                                    Validate(string.Format("<point>Output tube groups need to have at least 2 vials", OutputDeckGroup.CurrentRack.MaxTubeVolume));
                                    return TaskCompletion.InvalidSetNotEnoughSource;
                                }

                                // ValidationCount bounds the tube loop. Each tube is checked as if
                                // aspirateVolume had just arrived from the previous tube.
                                int valCount = OutputDeckGroup.ValidationCount;

                                bool exitValidation = false;

                                float inTubeVolStart = 0.0f;

                                bool allowedDifferentVolumes = false;

                                for (int i = 0; i < valCount; i++)
                                {
                                    // Grab the first in-tube volume and save it

                                    if (i == 0)
                                        inTubeVolStart = OutputDeckGroup.DeckObjects[i].InTubeVolume;

                                    // Check the starting volume of the current tube
                                    if (OutputDeckGroup.DeckObjects[i].InTubeVolume != inTubeVolStart && allowedDifferentVolumes == false)
                                        Validate(string.Format("WARN:<point>The volumes in the output tubes, used for the serial dilution, are not the same. If this is intentional disregard this warning."));

                                    // The incoming transfer is added to the stored volume for the
                                    // checks, so MaxFillVolume and AvailableInTubeVolume see the
                                    // tube at its fullest. For example, 200 µL plus a 50 µL
                                    // transfer is checked as 250 µL. The same amount is taken off
                                    // again after the checks.
                                    OutputDeckGroup.DeckObjects[i].InTubeVolume += aspirateVolume;

                                    // The first overfilled tube sets exitValidation, which skips
                                    // the mix checks and ends the loop once the volume is
                                    // restored.
                                    if (OutputDeckGroup.DeckObjects[i].InTubeVolume > OutputDeckGroup.MaxFillVolume())
                                    {
                                        Validate(string.Format("<point>Total volume added to the Output Tubes exceedes their {0} µL maximum volume", OutputDeckGroup.CurrentRack.MaxTubeVolume));
                                        exitValidation = true;
                                    }

                                    // messageShown is reset for each tube, so the needle-position
                                    // note appears once per tube even when both the syringe mix
                                    // check and the normal check fail.
                                    string messageShown = "";
                                    // Check the dilution tube volumes
                                    if (!exitValidation)
                                    {
                                        // syringe mix - We must check the syringe volume to see if there is enough for a mix before dispensing or after any reaction.
                                        if (TaskData.mixType.ToUpper() == "SYRINGE MIX" && OutputDeckGroup.AvailableInTubeVolume(i) < syrMixVolume)
                                        {
                                            // The tube must hold enough usable volume for the
                                            // syringe mix volume. A shortfall reports the output
                                            // group's dead volume, shown in mL above 1000 µL.
                                            validateTubeResult = string.Format("<point>Insufficient volume in at least one of the serial dilution tubes (Group {0}) to complete the syringe mix", OutputGroupIndex);
                                            Validate(validateTubeResult);
                                            tubeSenseStart = OutputDeckGroup.TubeDeadVolume;
                                            zseekVolUnit = "µL";
                                            if (tubeSenseStart > 1000)
                                            {
                                                tubeSenseStart = tubeSenseStart / 1000;
                                                zseekVolUnit = "mL";
                                            }
                                            string seekPos = FormatNeedlePos(soureDeadVolume);
                                            if (messageShown == "")
                                            {
                                                messageShown = string.Format(@"\Line (NOTE: * Due to Aspirate Needle Position [{0}] the useable volume in the serial dilution tubes is approximately {1:0.0} {2})",
                                                    seekPos, tubeSenseStart, zseekVolUnit);
                                                Validate(messageShown);
                                            }
                                            exitValidation = true;
                                        }

                                        // normal check
                                        if (OutputDeckGroup.AvailableInTubeVolume(i) < aspirateVolume)
                                        {
                                            // This check runs even after a syringe mix shortfall,
                                            // so both messages can appear for one tube. The tube
                                            // must still hold aspirateVolume of usable liquid to
                                            // pass on to the next tube.
                                            validateTubeResult = string.Format("<point>Insufficient volume in at least one of the serial dilution tubes (Group {0}) to complete this task", OutputGroupIndex);
                                            Validate(validateTubeResult);
                                            tubeSenseStart = OutputDeckGroup.TubeDeadVolume;
                                            zseekVolUnit = "µL";
                                            if (tubeSenseStart > 1000)
                                            {
                                                tubeSenseStart = tubeSenseStart / 1000;
                                                zseekVolUnit = "mL";
                                            }
                                            string seekPos = FormatNeedlePos(soureDeadVolume);
                                            if (messageShown == "")
                                            {
                                                messageShown = string.Format(@"\Line (NOTE: * Due to Aspirate Needle Position [{0}] the useable volume in the serial dilution tubes is approximately {1:0.0} {2})",
                                                    seekPos, tubeSenseStart, zseekVolUnit);
                                                Validate(messageShown);
                                            }
                                            exitValidation = true;
                                        }
                                    }

                                    // The stored volume is restored before any break, so
                                    // validation leaves the output group's volumes as it found
                                    // them.
                                    OutputDeckGroup.DeckObjects[i].InTubeVolume -= aspirateVolume;

                                    if (exitValidation)
                                        break;
                                }

                                if (exitValidation)
                                    return TaskCompletion.InvalidSetNotEnoughSource;
                            }

                            // Reached when all checks passed or the groups were not set. In both
                            // cases validation returns None, with warnings only if any were
                            // raised.
                            return TaskCompletion.None;
                        }
                        else
                        {
                            Validate("<point>A volume has not been set for this task");
                            return TaskCompletion.None;
                        }
                    }
                    catch
                    {
                        // A failure anywhere in the checks above maps to this single result code.
                        return TaskCompletion.InvalidSetNotEnoughSource;
                    }

                    #endregion
                }

                else if ((AuxGroupIndex > -1) && (UnSkippedGroupIndex(EnumGroupType.OutputDeckGroup) > -1))
                {
                    // Run path: tube tops for both groups are set before the dead volumes and the
                    // first moves.
                    TubeCommands.Instance.SetTubeTop(AuxDeckGroup, false, 0);
                    TubeCommands.Instance.SetTubeTop(OutputDeckGroup, false, 0);

                    // outputIndex receives the result of the rack scan below.
                    int outputIndex = -1;

                    VolData retVol = null;

                    // unaspiratedVolume counts down across the passes of one transfer, so the last
                    // pass takes whatever remains.
                    float unaspiratedVolume = aspirateVolume;

                    // AdditionSource falls back to the auxiliary group only when nothing else has
                    // set it.
                    if (AdditionSource == null)
                        AdditionSource = AuxDeckGroup;

                    VolumeValidation_Base.SetVolumeValidationData(this as wfTaskBase);

                    float addVolume = 0;

                    // pipInc is the number of passes; it is recomputed below before the stage 1
                    // loop and again for each stage 2 transfer.
                    int pipInc = 1;

                    // Print first bit of task summary.
                    Summary(string.Format("Serially dilute <[AspirateVolume]µL,{0},{1}> Reagent/Sample from the tube in <[AuxGroupIndex],{0},{1}> into each tube in <[OutputGroupIndex],{0},{1}>",
                                        GroupNo, TaskNo));
                    // Blank line and stage header added to the task description after the summary
                    // text.
                    Description("");
                    Description("-----STAGE 1-----");

                    #region Desination Check

                    // Unlike validation, run-time dead volumes use the needle length of the chosen
                    // aspirate subtool class.
                    TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, soureDeadVolume, CommandBase.CurrentNeedleLength(base.SubtoolClassID_Aspirate, false), false);
                    TubeCommands.Instance.SetTubeDeadVolume(OutputDeckGroup, PiercerPos.Aspirate, destDeadVolume, CommandBase.CurrentNeedleLength(base.SubtoolClassID_Aspirate, false), false);

                    // The scan result decides the outcome: 0 ends the task at the end of the rack,
                    // -1 cancels with InvalidSetNotEnoughOutput, and any other value continues
                    // into stage 1.
                    outputIndex = TubeCommands.Instance.ScanRacksForNextTubes(OutputDeckGroup, EnumGroupType.OutputDeckGroup, 1, true, false);

                    if (outputIndex == 0)       // Skip to end of stage
                        return TaskCompletion.TerminateEndOfRack;
                    else if (outputIndex == -1)   // Cancel
                        return TaskCompletion.InvalidSetNotEnoughOutput;

                    #endregion

                    // The pre-aspirate wash runs at the source group before anything is drawn from
                    // it.
                    WashCommands.Instance.WashController(ToolData.EnumToolWash.PreAuxillery, AuxDeckGroup);

                    // Liquid still in the tool is emptied to waste first, so stage 1 starts with
                    // an empty tool. The syringe speed is the default tip rinse insert constant.
                    if (CommandBase.ActiveTool != null && CommandBase.ActiveTool.ToolVolume > 0)
                    {
                        ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                        Description("Empty tool to waste");

                        float syrSpeed = CommandBase.DEFAULT_NEEDLE_TIP_RINSE_INSERT;

                        LH_Syringe.Instance.EmptyTool_Syringe(true, 5.0f, syrSpeed, -1);
                        ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true, true);
                    }

                    // Passes are needed when the volume exceeds the tool. For example, 250 µL with
                    // a 100 µL tool gives Ceiling(2.5) = 3 passes of 100, 100 and 50 µL. A volume
                    // at or below MaxVolume gives one pass.
                    pipInc = ((aspirateVolume > CommandBase.TaskTool.ToolClass.MaxVolume) ? (int)(Math.Ceiling(aspirateVolume / CommandBase.TaskTool.ToolClass.MaxVolume)) : 1);

                    for (int p = 1; p <= pipInc; p++)
                    {
                        #region Reagent Aspirate
                        //--------------------------------
                        //
                        //  Aspirate Reagent/Solvent
                        //
                        //--------------------------------
                        if (unaspiratedVolume >= CommandBase.TaskTool.ToolClass.MaxVolume)
                        {
                            // A full tool load is taken while at least MaxVolume remains. With 200
                            // µL and a 100 µL tool, the second pass also takes 100 µL through this
                            // branch and leaves 0.
                            addVolume = CommandBase.TaskTool.ToolClass.MaxVolume;
                            unaspiratedVolume -= addVolume;
                        }
                        else
                        {
                            addVolume = unaspiratedVolume;
                            unaspiratedVolume = 0f;
                        }
                        // Need to ensure tool is in position above wash before getting tool for aspirate
                        CommandBase.taskVariables.SetReactionAfter = TaskData.React.All;
                        // The needle is withdrawn before each pass's move to the source.
                        ToolCommands.Instance.ExtractNeedle(false, true, false, false);

                        LH_Luer.Instance.ManageAspirateSubTool(AuxDeckGroup, CommandBase.ActiveSubToolGroup, SubtoolClassID_Aspirate);

                        // Prime volumes are fetched on every pass but zeroed after the first, so
                        // only pass 1 carries prime or prime waste volume.
                        PrimeVolumes pv = VolumeValidation_Prime.Instance.GetPrimeVolumes
                            (false, (CommandBase.TaskTool.ToolVolume == 0));
                        if (p > 1)
                        {
                            pv.PrimeVolume = 0;
                            pv.PrimeWaste = 0;
                        }

                        //---------------------------------------
                        //
                        // Move to accesssory position or to within aspirate range of the current Aux tube
                        //
                        //---------------------------------------
                        if (AuxDeckGroup.IsInstalledAccessory)   // v2.2.1.3: PR-000011 demo build and AccessoryDefinition Class IsInstalledAccessory
                        {
                            // Accessory sources are reached through AccCommand by command name,
                            // with the same argument order as GotoReagentTube. The result is cast
                            // to VolData, and a non-OK code ends the task before ConnectToPort is
                            // sent.
                            retVol = (VolData)global::daltaRa.Accessories.AccessoryBase.AccCommand(new object[] { 
                                        base.TaskType,              // pipMode
                                        1,                          // aspCnt
                                        AuxDeckGroup, 
                                        OutputDeckGroup, 
                                        aspirateVolume, 
                                        soureDeadVolume, 
                                        pv, 
                                        p, 
                                        -1,
                                        false }, "GotoReagentPort", AuxDeckGroup.RackClassID);

                            if (retVol.completionCode != CompletionCode.OK)
                                return TaskCompletion.AccessoryPortMoveFailed;

                            global::daltaRa.Accessories.AccessoryBase.AccCommand(new object[] { AuxDeckGroup }, "ConnectToPort", AuxDeckGroup.RackClassID);
                        }
                        else
                        {
                            // For a plain tube, the source index returned by GotoReagentTube is
                            // stored on the group before the completion code is checked. Only then
                            // does the tool move to the aspirate position at the source needle
                            // offset.
                            retVol = TubeCommands.Instance.GotoReagentTube(base.TaskType, 1, AuxDeckGroup, OutputDeckGroup, aspirateVolume, soureDeadVolume, pv, p, -1, false);

                            AuxDeckGroup.CurrentObjIndex = retVol.sourceIndex;

                            if (retVol.completionCode != CompletionCode.OK)
                                return TaskCompletion.AccessoryPortMoveFailed;
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.AtObjAspirate, AuxDeckGroup, PiercerPos.Aspirate, soureDeadVolume);
                        }
                        // The main prime is considered only on the first pass, after the tool has
                        // reached the source.
                        if (p == 1)
                        {
                            bool aspReagentFilling =
                                PrimeCommands.Instance.SyringeIsRefilling(TaskFunction, -1, p);

                            PrimeCommands.Instance.PrimeController(aspReagentFilling, AuxDeckGroup, this.GetTaskDeckGroup(EnumVarName.Wash_WasteLvl));  // Do a main prime before first aspiration if the tip/syringe needs refilling
                        }

                        // Status text shows this pass's amount, not the whole transfer volume.
                        GraphicStatus(string.Format("Aspirate {0} µL of {1} from {2} ...", addVolume, CommandBase.LiquidID, AuxDeckGroup.TubeID()));
                        //---------------------------------------
                        //
                        // Aspirate Reagent/Solvent
                        //
                        //---------------------------------------

                        AspirateCommands.Instance.Aspirate(TaskData.AspDispType.SingleLiquid,
                                                           AuxDeckGroup,
                                                           addVolume,
                                                           0,
                                                           aspirateHeight,
                                                           aspirateMixSpeed,
                                                           interTaskDelay,
                                                           true,
                                                           true,                                // Move to z-bottom to begin aspiration with a 0 second delay... using SentInsertOffset
                                                           0.0f);

                        // The source is disconnected after aspirating and before any output group
                        // handling.
                        TubeCommands.Instance.DisconnectFromObject(AuxDeckGroup);      // v2.2.1.3: PR-000016

                        // Move to next input tube (target) if the input tube is different from the output tube (destination)
                        LH_Luer.Instance.ManageWashAndPrimeSubTool(OutputDeckGroup);

                        // The output group moves to its next object before the tool moves to the
                        // dispense position.
                        TubeCommands.Instance.GotoNextObject(OutputDeckGroup);

                        // On the final pass with syringe mix, the needle goes to the mix height so
                        // that SyringeMix starts there. Every other pass dispenses at the output
                        // needle offset.
                        if (unaspiratedVolume == 0 && TaskData.mixType.ToUpper() == "SYRINGE MIX" && p == pipInc)
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.AtObjDispense, OutputDeckGroup, PiercerPos.Dispense, mix_mixHeight);
                        else
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.AtObjDispense, OutputDeckGroup, PiercerPos.Dispense, destDeadVolume);

                        // Status text names both the source tube and the receiving output tube for
                        // this pass.
                        GraphicStatus(string.Format("Aspirate {0} µL of {1} from {2} and dispense into {3}", addVolume, CommandBase.LiquidID, AuxDeckGroup.TubeID(), OutputDeckGroup.TubeID()));

                        #region Reagent Dispense
                        //---------------------------------------
                        //
                        // Dispense Reagent ONLY
                        //
                        //---------------------------------------

                        DispenseCommands.Instance.Dispense(TaskData.AspDispType.SingleLiquid,
                                                              OutputDeckGroup,
                                                              addVolume,
                                                              Needle_SurfaceMode_WithdrawSpeed,
                                                              Needle_SurfaceMode_DispZOffsetFromPreviousSurface,
                                                              1,                        // confMixCycles,
                                                              true,
                                                              true,
                                                              false,
                                                              0.0f);

                        #endregion
                        #region Bottom Mix
                        //
                        //-------------------------------
                        //
                        // Reaction mix/Stir objective/enviroment after dispense...
                        //
                        //-------------------------------


                        if (p == pipInc)
                        {
                            // Mixing follows only the final pass. Syringe mix also needs the whole
                            // volume to have been dispensed, while vortex and magnetic mixing need
                            // the Each Dispense method. The needle is withdrawn before vortexing
                            // or stirring.
                            if (TaskData.mixType.ToUpper() == "SYRINGE MIX" && unaspiratedVolume == 0)
                            {
                                LH_BaseProcedure.Instance.SyringeMix(this, OutputDeckGroup, CommandBase.taskVariables);
                                ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                            }
                            else if (TaskData.mixType == "Vortex Mix" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                            {
                                ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                                daltaRaSampler.Instance.GetPosition(true);
                                LH_BaseProcedure.Instance.VortexMix(this);
                            }
                            else if (TaskData.mixType == "Magnetic Stirrer" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                            {
                                ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                                daltaRaSampler.Instance.GetPosition(true);

                                if (magStir != null)
                                    magStir.Stir(this, mag_syr_settings);
                            }
                        }

                        #endregion Reaction mix

                        #endregion Dispense section
                    }

                    // Stage 2 header in the description. Stage 1's transfer is counted once on the
                    // run timers before the series restarts at index 0.
                    Description("");
                    Description("-----STAGE 2-----");

                    // Increment the timers
                    WFRunTimers.AddCompleted(1);

                    //---------------------------------------
                    //
                    // Move to next tube and restart all over again, till the end of the list of tubes
                    //
                    //---------------------------------------

                    OutputDeckGroup.CurrentObjIndex = 0;

                    // foundEndObj turns true once the output group first reports its end object.
                    // The iteration after that aspirates from the last tube and empties the tool
                    // to waste instead of dispensing.
                    bool foundEndObj = false;

                    // Each iteration moves aspirateVolume from the current output tube into the
                    // next one, with a pre-aspirate wash at the output group first.
                    while (true)
                    {
                        WashCommands.Instance.WashController(ToolData.EnumToolWash.PreAuxillery, OutputDeckGroup);

                        // pipInc and unaspiratedVolume are reset for every transfer, using the
                        // same split as stage 1.
                        pipInc = 1;

                        unaspiratedVolume = aspirateVolume;
                        if (aspirateVolume > CommandBase.TaskTool.ToolClass.MaxVolume)
                        {
                            pipInc = (int)(Math.Ceiling((float)(aspirateVolume) / CommandBase.TaskTool.ToolClass.MaxVolume));
                        }

                        for (int p = 1; p <= pipInc; p++)
                        {
                            #region Dest Aspirate
                            //--------------------------------
                            //
                            //  Aspirate Reagent/Solvent
                            //
                            //--------------------------------
                            if (unaspiratedVolume >= CommandBase.TaskTool.ToolClass.MaxVolume)
                            {
                                addVolume = CommandBase.TaskTool.ToolClass.MaxVolume;
                                unaspiratedVolume -= addVolume;
                            }
                            else
                            {
                                addVolume = unaspiratedVolume;
                                unaspiratedVolume = 0f;
                            }

                            // The aspirate subtool is managed for the output group, since the
                            // output tubes are now the source.
                            LH_Luer.Instance.ManageAspirateSubTool(OutputDeckGroup, CommandBase.ActiveSubToolGroup, SubtoolClassID_Aspirate);

                            // Go to the first position
                            TubeCommands.Instance.GotoCurrentObject(OutputDeckGroup, true);

                            // Don't allow moving to assume and aspiration position if there are needles being used with sense modes
                            if ((CommandBase.ActiveInfo_PiercerInsertLength == 0) && (CommandBase.ActiveInfo_NeedleInsertLength == 0))
                                ToolCommands.Instance.MoveToolTo(EnumToolPosition.AtObjAspirate, OutputDeckGroup, PiercerPos.Aspirate, destDeadVolume);

                            // Status shows this pass's amount being drawn from the current output
                            // tube.
                            GraphicStatus(string.Format("Aspirate {0} µL of {1} from {2} ...", addVolume, CommandBase.LiquidID, OutputDeckGroup.TubeID()));

                            //---------------------------------------
                            //
                            // Aspirate Reagent/Solvent
                            //
                            //---------------------------------------


                            AspirateCommands.Instance.Aspirate(TaskData.AspDispType.SingleLiquid,
                                                                OutputDeckGroup,
                                                                addVolume,
                                                                0.0f,
                                                                aspirateHeight,
                                                                aspirateMixSpeed,
                                                                interTaskDelay,
                                                                true,
                                                                true, // Move to z-bottom to begin aspiration with a 0 second delay... using SentInsertOffset
                                                                0.0f);

                            // The needle is withdrawn after aspirating, before either moving to
                            // the next tube or emptying to waste.
                            ToolCommands.Instance.ExtractNeedle(false, true, false, false);

                            #region Dest Dispense
                            //---------------------------------------
                            //
                            // Dispense ONLY, next serial dilution blank tube
                            //
                            //---------------------------------------
                            if (!foundEndObj)
                            {
                                // AllowSetNextObject is enabled only around this advance and
                                // turned off right after it. The two calls differ only in their
                                // last argument, which is true only on the final pass.
                                OutputDeckGroup.AllowSetNextObject = true;

                                if (p == pipInc)
                                    TubeCommands.Instance.GotoNextObject(OutputDeckGroup, daltaRaSampler.MoveMode.Absolute, true, false, false, true, true);
                                else
                                    TubeCommands.Instance.GotoNextObject(OutputDeckGroup, daltaRaSampler.MoveMode.Absolute, true, false, false, true, false);


                                OutputDeckGroup.AllowSetNextObject = false;

                                // As in stage 1, only the final pass before a syringe mix
                                // dispenses at the mix height.
                                if (unaspiratedVolume == 0f && TaskData.mixType.ToUpper() == "SYRINGE MIX" && p == pipInc)
                                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.AtObjDispense, OutputDeckGroup, PiercerPos.Dispense, mix_mixHeight);
                                else
                                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.AtObjDispense, OutputDeckGroup, PiercerPos.Dispense, destDeadVolume);

                                // Status text for the stage 2 dispense into the tube just reached.
                                GraphicStatus(string.Format("Aspirate {0} µL of {1} from {2} and dispense into {3}", addVolume, CommandBase.LiquidID, AuxDeckGroup.TubeID(), OutputDeckGroup.TubeID()));

                                //---------------------------------------
                                //
                                // Dispense Dest ONLY
                                //
                                //---------------------------------------

                                DispenseCommands.Instance.Dispense(TaskData.AspDispType.SingleLiquid,
                                                                      OutputDeckGroup,
                                                                      addVolume,
                                                                      Needle_SurfaceMode_WithdrawSpeed,
                                                                      Needle_SurfaceMode_DispZOffsetFromPreviousSurface,
                                                                      1,                    // confMixCycles,
                                                                      true,
                                                                      true,
                                                                      false,
                                                                      0.0f);

                                //-------------------------------
                                //
                                // Reaction mix/Stir objective/enviroment after dispense...
                                //
                                //-------------------------------

                                if (unaspiratedVolume == 0f && TaskData.mixType.ToUpper() == "SYRINGE MIX" && p == pipInc)
                                    LH_BaseProcedure.Instance.SyringeMix(this, OutputDeckGroup, CommandBase.taskVariables);

                                // Unlike stage 1, vortex and magnetic mixing here are not limited
                                // to the final pass, so with several passes they run after each
                                // pass's dispense.
                                if (TaskData.mixType == "Vortex Mix" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                                {
                                    ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                                    daltaRaSampler.Instance.GetPosition(true);
                                    LH_BaseProcedure.Instance.VortexMix(this);
                                }

                                if (TaskData.mixType == "Magnetic Stirrer" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                                {
                                    ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                                    daltaRaSampler.Instance.GetPosition(true);

                                    if (magStir != null)
                                        magStir.Stir(this, mag_syr_settings);
                                }
                            }
                            else
                            {
                                // End branch: the last tube has been aspirated but there is no
                                // next tube, so its liquid goes to waste below. As a result, every
                                // tube in the series both receives and gives up aspirateVolume.
                                ToolCommands.Instance.ExtractNeedle(false, true, false, false);

                                // Final Mix before tip stripping
                                if (TaskData.mixType == "Vortex Mix" && TaskData.mixMethod.ToUpper() == "END OF TASK"
                                        && EndOfTask.IsEndOfTask(this, OutputDeckGroup, false) == true)
                                    LH_BaseProcedure.Instance.VortexMix(this);

                                // End-of-task vortexing and stirring run here only when
                                // IsEndOfTask confirms the end of the output group.
                                if (TaskData.mixType == "Magnetic Stirrer" && TaskData.mixMethod.ToUpper() == "END OF TASK"
                                        && EndOfTask.IsEndOfTask(this, OutputDeckGroup, false) == true
                                        && magStir != null)
                                    magStir.Stir(this, mag_syr_settings);

                                // A pass with zero volume leaves the pass loop without emptying to
                                // waste or counting a completion.
                                if (addVolume == 0f)
                                    break;  // stage 2

                                // Empty the tool back to wash
                                LH_Syringe.Instance.EmptyToolToWaste_WithTipRinse(CommandBase.taskVariables, null, -1);

                                // Counted once for each pass emptied to waste in the end branch.
                                WFRunTimers.AddCompleted(1);
                            }


                            #endregion Dispense section

                        }

                        // Repeat task for all tubes in the group...**/
                        Description(string.Format("/endtask/[Repeat task {0} for all the selected/used {1}s in Group {2}]", GroupNo + 1, OutputGroupID, OutputGroupIndex));

                        // Only FIRST_SAMPLE and CYCLE_TEST carry on through the whole series here.
                        // Any other run mode returns None after the first tube-to-tube transfer,
                        // skipping ProcessEndOfTask.
                        if (ProcessMode != EnumProcessMode.FIRST_SAMPLE && ProcessMode != EnumProcessMode.CYCLE_TEST)
                            return TaskCompletion.None;
                        else
                        {
                            // If IsAtEndObj first reports true after a transfer into the last
                            // tube, the next iteration aspirates that tube and empties it to
                            // waste, and this check then breaks the loop.
                            if (foundEndObj && OutputDeckGroup.IsAtEndObj(true))
                                break;  // stage 2

                            if (OutputDeckGroup.IsAtEndObj(true))
                                foundEndObj = true;
                        }
                    }

                    // End-of-task handling gets the output group and the bottle name read at the
                    // start, and its result becomes the task's result.
                    return EndOfTask.ProcessEndOfTask(this, OutputDeckGroup, null, primeFrom, false);

                    #endregion Dilution section
                }

                else
                    return TaskCompletion.Skipped;


            }

            catch (Exception err)
            {
                // Abort exceptions are rethrown with their message unchanged, keeping the text
                // that IsAbortedException matched. Other errors get the task name prefixed as
                // "[TASK:] name|message", with the original exception kept as the inner one.
                if (ExceptionHandler.IsAbortedException(err.Message))
                    throw new Exception(err.Message, err);
                throw new Exception(string.Format("[TASK:] {0}|{1}", Name, err.Message), err);
            }
            finally
            {
                // Runs after every return in both the validation and run paths, and after any
                // exception.
                Exit();
            }
        }

    }
}
