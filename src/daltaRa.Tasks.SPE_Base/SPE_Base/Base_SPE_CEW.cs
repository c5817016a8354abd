/*
 * Runs one SPE liquid pass. It loads the task's variables into fields and shared CommandBase
 * state, checks that there are enough cartridges, then washes or initialises the tool. For each
 * cycle it aspirates from the auxiliary group and dispenses each aliquot through a cartridge into
 * the output group. Execute calls SetupVars before ExecuteTask, either directly or through
 * ExecuteValidation, so every field read by ExecuteTask and PerformAspiration has been reset and
 * reloaded first. PerformAspiration takes one of two paths, chosen by the active tool type: a
 * probe dispenser, or a syringe that moves to the reagent, primes and aspirates.
 */
using System;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using daltaRa.Tasks.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Accessories;
using daltaRa.Database;
using TelroLix.Core;
using static daltaRa.Common.ToolData;

namespace  daltaRa.Tasks.SPE_Base
{
    public class Base_SPE_CEW : WFTaskBaseSPE, IDbXmlPersist 
    {
        public int              WASTE_INSERT = 8;
        /// <summary>
        /// Wash type from the WashType variable, trimmed and upper-cased, then handed to
        /// ProcessEndOfTask; it stays empty when the variable is absent because InitVars clears it
        /// on every run.
        /// </summary>
        private string          m_washType = "";
        public Base_SPE_CEW() : base()
        {
            BaseClass = "Base_SPE_CEW";
        }

        #region SetupVars

        /// <summary>
        /// Resets every per-run field to its default so that, when an optional variable is missing,
        /// no value from an earlier run of this instance survives; SetupVars depends on this
        /// because it reads optional variables only when they are present.
        /// </summary>
        private void InitVars()
        {
            AspirateVolumes = null;
            PreDispenseVolume = 0;
            PreDispenseMethod = "";
            PreDispenseDeckGroup = null;
            AspirateVolume = 0;
            Cycles = 1;
            DispenseOption = string.Empty;
            RinseTime = 0.0f;
            AspiratePause = 0.0f;
            AspirateFlowrate = 0.0f;

            DispensePause = 0.0f;
            DispenseFlowrate = 0.0f;
            // Both positions keep -1000 unless the AspiratePos or DispensePos variable exists.
            AspiratePos = -1000.0f;
            DispensePos = -1000.0f;
            m_washType = "";
            AspirateDispenseType = TaskData.AspDispType.NON;

            // InterPrimeCycles lives on CommandBase and is shared, so it is cleared here and set
            // again only when InterPrime_Cycles exists.
            CommandBase.InterPrimeCycles = 0;
            SingleDispense = false;
            
            CommandBase.TaskFunction = TaskFunction;
            
            InitMSInterfaceVariables();      
        }

        public override void EditControl(object obj)
        {
            // The bool cast unboxes obj, so any other type, or null, throws before DoEditControl
            // is reached.
            LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj);
        }

        /// <summary>
        /// Order matters here: InitVars must run first, and PreDispenseMethod has to be read before
        /// the deck group lookup that parses it.
        /// </summary>
        private void SetupVars()
        {
            InitVars();

            // AspirateVolume, both pauses and both flowrates are read without a Contains check, so
            // these variables must exist on the task; the other variables fall back to their
            // InitVars defaults.
            AspirateVolume                  = Variables[EnumVarName.AspirateVolume].SingleValue;

            if (Variables.Contains(EnumVarName.Cycles)) {
                Cycles                          = Variables[EnumVarName.Cycles].IntegerValue;
            }

            if (Variables.Contains(EnumVarName.DispenseOption)) {
                DispenseOption                  = Variables[EnumVarName.DispenseOption].Value;
            }

            if (Variables.Contains(EnumVarName.RinseTime)) {
                RinseTime                       = Variables[EnumVarName.RinseTime].SingleValue;
            }

            SetPiercerMode();
            SetFlowRateAdjustments();

            AspiratePause                   = Variables[EnumVarName.AspiratePause].SingleValue;
            AspirateFlowrate                = Variables[EnumVarName.AspirateFlowrate].SingleValue;

            DispensePause                   = Variables[EnumVarName.DispensePause].SingleValue;
            DispenseFlowrate                = Variables[EnumVarName.DispenseFlowrate].SingleValue;

            if (Variables.Contains(EnumVarName.AspiratePos)){
                AspiratePos                     = Variables[EnumVarName.AspiratePos].SingleValue;
            }

            if (Variables.Contains(EnumVarName.DispensePos)) {
                DispensePos                     = Variables[EnumVarName.DispensePos].SingleValue;
            }
            
            if (Variables.Contains(EnumVarName.SingleDispense)) {
                SingleDispense                  = Variables[EnumVarName.SingleDispense].BoolValue;
            }

            if (Variables.Contains(EnumVarName.WashType)) {
                m_washType                      = Variables[EnumVarName.WashType].Value.Trim().ToUpper();
            }

            // PreDispenseVolume is read only when PreDispenseMethod exists, so the two are
            // expected together.
            if (Variables.Contains(EnumVarName.PreDispenseMethod)) {
                PreDispenseVolume               = Variables[EnumVarName.PreDispenseVolume].SingleValue;
                PreDispenseMethod               = Variables[EnumVarName.PreDispenseMethod].Value.ToUpper(); ;
            }

            // A PreDispenseMethod containing a colon names a deck group. The part returned by
            // MyString.GetSplit(1, ...) is parsed with Convert.ToInt16, which throws on
            // non-numeric text, and is then used as an index into DeckGroups.
            if (PreDispenseMethod.Contains(":") && DeckGroups != null) {
                int dg                          = Convert.ToInt16(MyString.GetSplit(1, PreDispenseMethod, ":"));
                PreDispenseDeckGroup            = DeckGroups[dg];
            }
            
            SetWashLiquids(false);
            CommandBase.taskVariables.CustomFlowrate    = DispenseFlowrate;
            CommandBase.taskVariables.CustomPause       = DispensePause;
            CommandBase.taskVariables.CustomNeedlePos   = 3.0f;
            CommandBase.taskVariables.CustomPiercerPos  = -1000.0f;
            CommandBase.PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.Prime_To);

            if (Variables.Contains(EnumVarName.InterPrime_Cycles)) {
                CommandBase.InterPrimeCycles = Variables[EnumVarName.InterPrime_Cycles].IntegerValue;
            }

            CommandBase.taskVariables = LoadTaskVariables();

            // CloseEppendorfLid is shared on CommandBase, so it is emptied before the optional
            // read; otherwise an earlier task's value would carry over.
            CommandBase.CloseEppendorfLid = string.Empty;
            
            if (Variables.Contains(EnumVarName.CloseEppendorfLid)) {
                CommandBase.CloseEppendorfLid = Variables[EnumVarName.CloseEppendorfLid].Value;
            }

            SetUpTaskSpecificVars();
            SetUpMSInterfaceVariables();

            // Assigned after SetUpTaskSpecificVars, so the ending group type is SPE_Output
            // whatever that call set.
            EndingGroupType = EnumGroupType.SPE_Output;
            AppGlobals.WorkflowRunTimeData.TaskProcedure  = TaskProcedure;
        }

        #endregion SetupVars

        #region Validation

        /// <summary>
        /// Runs the task only in validate mode, only when the output group's index is above -1, and
        /// only when an unskipped SPE_Utility group exists; it marks the task Completed after
        /// ExecuteTask returns. In every other case it returns UnrecovWarn without running
        /// anything.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (CommandBase.ProcessMode == EnumProcessMode.VALIDATE && OutputDeckGroup != null && OutputDeckGroup.GroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.SPE_Utility) > -1) {
                TaskCompletion e = ExecuteTask();
                Completed = true;
                return e;
            }
            return TaskCompletion.UnrecovWarn;
        }

        #endregion Validation

        #region PerformAspiration

        /// <summary>
        /// Aspirates for one cycle and returns how many aliquots the dispense loop should make.
        /// repeat is the 1-based cycle number and is used only in the syringe refilling check.
        /// </summary>
        public int PerformAspiration(int aliquotTarget, bool recycleToSource, int repeat)
        {
            VolData result = new VolData();

            float    plungerBlowout = 0;
            if (Variables.Contains(EnumVarName.Base_SPE_PlungerBlowout))
                plungerBlowout = Variables[EnumVarName.Base_SPE_PlungerBlowout].SingleValue;
            ManageAspirateSubtool();

            if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.probe) {
                // Probe tool: aspirate through the probe dispenser //
                int             pipetteGroup = InputDeckGroup.CurrentObjIndex;
                int             firstTube =  TubeCommands.Instance.GetNextFoundIndex(InputDeckGroup, pipetteGroup, EnumGroupType.SPE_Utility, false, true);

                // Two or more aliquots: MaxAliquots works out the combined volume and the
                // residual, and both are drawn in one aspirate at the auxiliary group's start
                // position. Exactly one: the first entry of the volume series for AspirateVolume
                // is drawn with no residual and no blowout. A target of 0 or less aspirates
                // nothing.
                if (aliquotTarget > 1) {
                    result    = XT_Dispenser.Instance.MaxAliquots(AspirateVolumes, firstTube, AuxDeckGroup, AuxDeckGroup.StartPos);
                    AspirateCommands.Instance.Aspirate(TaskData.AspDispType.ASP_NOPREPOST, AuxDeckGroup, result.totalVolume_Aliquots, result.primevolumes.ResidualVolume, AspirateFlowrate, 
                                                        AspiratePause, plungerBlowout, false, true, 0, AuxDeckGroup.StartPos);
                } else if (aliquotTarget == 1) {
                    float primevol   = XT_Dispenser.Instance.GetVolumeSeries(AspirateVolume)[0];
                    AspirateCommands.Instance.Aspirate(TaskData.AspDispType.ASP_NOPREPOST, AuxDeckGroup, primevol, 0, AspirateFlowrate, 
                                                        AspiratePause, 0, true, true, 0, AuxDeckGroup.StartPos);
                }

                return aliquotTarget;
            } else {
                #region Std Pippetteman
                
                // Syringe path: the first output tube found from the ending group's current
                // object, together with the cycle number, decides whether the syringe is
                // refilling.
                int             firstTube =  TubeCommands.Instance.GetNextFoundIndex(EndingGroup, EndingGroup.CurrentObjIndex, EndingGroupType, false, true);
                bool            refilling = PrimeCommands.Instance.SyringeIsRefilling(TaskFunction, firstTube, repeat);
                // Same as !recycleToSource || !NeedleInserted. When recycling with the needle
                // still inserted, the move and reconnect are skipped and aliquotTarget is returned
                // as given; otherwise result.aliquots from MoveToReagent replaces it.
                if (recycleToSource == false || (recycleToSource && CommandBase.NeedleInserted == false)) {
                    result                  = MoveToReagent(aliquotTarget, repeat, refilling);
                    aliquotTarget           = result.aliquots;
                    TubeCommands.Instance.ConnectToObject(EnumToolPosition.Needle, AuxDeckGroup, -1000, AspiratePos);
                }

                // Priming comes after the needle is connected and before the aspirate, using the
                // refilling state found above.
                Prime(refilling, false);

                AspirateCommands.Instance.Aspirate(AspirateDispenseType, AuxDeckGroup, result.totalVolume_Aliquots, 0, AspirateFlowrate, 
                                                    AspiratePause, 0, true, true);

                return aliquotTarget;
                #endregion Std Pippetteman
            }
        }

        #endregion PerformAspiration

        /// <summary>
        /// Returns Abort when no task tool is set. In validate mode the task runs inside
        /// ExecuteValidation only, and its result is returned. An exception is
        /// handled and the method returns retVal; Exit always runs.
        /// </summary>
        public override TaskCompletion Execute()
        {
            TaskCompletion retVal = TaskCompletion.Success;

            try {
                CheckTool();

                if (CommandBase.TaskTool == null) {
                    return TaskCompletion.Abort;
                }

                SetupVars();

                if (CommandBase.ProcessMode == EnumProcessMode.VALIDATE) {
                    return ExecuteValidation();
                }

                return ExecuteTask();

            } catch (Exception ex) {
                HandleException(ex);

            } finally {
                Exit();
            }
            
            return retVal;
        }
        
        /// <summary>
        /// Any exception thrown here, including the one for too few cartridges, goes to Execute's
        /// handler.
        /// </summary>
        private TaskCompletion ExecuteTask()
        {
            SetDeckGroupTubeTops();
            Summary(String.Format("For each tube in <[AuxGroupIndex],{0},{1}>, aspirate <[AspirateVolume]µL,{0},{1}> of Sample and dispense through a cartridge into the Output Tubes in <[OutputGroupIndex], {0}, {1}>", GroupNo, TaskNo));

            SetSPECartridgeGroup(false);

            // Set the correct object type for SPEedmx operation 
            SetSPEmxAspirationNeedleGroup();
            LH_SPEed.SPEedmx_GroupType = InputObjectType;

            // Dead volume for the auxiliary tubes is set from the aspirate position and the
            // aspirate subtool's needle length before the aliquots are counted.
            TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, AspiratePos, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate, false), false);

            // GetTotalAliquots is read as a three-way result: 0 throws, -1 ends the task with
            // UnrecovWarn, and any other value is the aliquot target.
            int aliquotTarget = GetTotalAliquots();

            if (aliquotTarget == 0) {
                throw new Exception("Insufficient cartridges to complete the task.");
            } else if (aliquotTarget == -1) {
                return TaskCompletion.UnrecovWarn;
            }

            ManageWashSubTool();

            // A probe tool has its dispenser bound to the auxiliary group; any other tool is
            // washed instead.
            if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.probe) {
                XT_Dispenser.Instance.SourceGroupIndex  = AuxDeckGroup.GroupIndex;
                XT_Dispenser.Instance.InitialiseProbeDispenser(AuxDeckGroup);
            } else {
                Wash();
            }

            // Exact, case-sensitive match; SetupVars does not upper-case DispenseOption.
            bool recycleToSource = (DispenseOption == "RECYCLE TO SOURCE");

            // Runs from 1 to Cycles inclusive. With 0 or less there is no aspirating or
            // dispensing, but the clean-up below still runs.
            for (int cycle  = 1; cycle <= Cycles; cycle++) {
                int ccount      = PerformAspiration(aliquotTarget, recycleToSource, cycle);

                for (int i  = 0; i < ccount; i++) {
                    // AspirateVolumes must hold at least ccount entries by this point, since
                    // InitVars sets it to null and it is indexed directly here.
                    float AspVol    = AspirateVolumes[i];
                    if (i > 0) {
                        EndingGroup.AllowSetNextObject = true;          // dispense to next tube if Multi Dispense and getting 2+ aliquots //
                    }

                    // When recycling, the needle stays in the source so that the next cycle's
                    // PerformAspiration can skip moving to the reagent.
                    if (recycleToSource == false) {
                        TubeCommands.Instance.DisconnectFromObject(AuxDeckGroup);
                    }

                    PerformDispense(ref AspVol, cycle, i, AspirateVolumes);
                    // The break leaves only the aliquot loop. For example, with Cycles 2 and
                    // ccount 3, reaching the end object at i 1 skips i 2, and cycle 2 still
                    // aspirates.
                    if (EndingGroup.IsAtEndObj(true, -1)) {
                        break;
                    }
                }
            }

            ToolCommands.Instance.ExtractNeedle(false, true, false, false);
            daltaRaSampler.Instance.TrayPump_AutoShutdown(CommandBase.ActiveTool, ProcessMode == EnumProcessMode.RUN, false);

            if (RinseTime > 0 && CommandBase.ActiveTool.WashState != EnumWashState.Dirty) {
                RinseNeedlePostTask();
            }

            FinalDescription();

            if (SPECartridgeGroup != null) {
                // The cartridge is parked for block tasks, for the last task of a common tool, or
                // for the last task in the group.
                if (TaskType == EnumTaskType.Block || (TaskType == EnumTaskType.Common && IsLastCommonToolTask) || IsLastTaskInGroup) {
                    ParkCartridge();
                }
            }

            // While end-of-task processing runs, auto-adjust is 0 when AutomagicFlowrate is
            // exactly "ON" and 1 otherwise; the finally block sets it back to 0 even if
            // ProcessEndOfTask throws.
            try {
                if (Variables.Contains(EnumVarName.AutomagicFlowrate)) {
                    ChangeAutoAdjustFlowrateTo((Variables[EnumVarName.AutomagicFlowrate].Value == "ON") ? 0 : 1, Name, CommandBase.ProcessMode);
                }

                return ProcessEndOfTask(m_washType);
            } finally {
                if (Variables.Contains(EnumVarName.AutomagicFlowrate)) {
                    ChangeAutoAdjustFlowrateTo(0, Name, CommandBase.ProcessMode);
                }
            }
        }

    }
}
