/*
 * Dries an SPE cartridge. Execute checks the tool, loads the task variables through InitVars and
 * SetupVars, then runs ExecuteTask directly or through ExecuteValidation. In each cycle,
 * ExecuteTask calls PerformAspiration once; that call sums the volumes for all aliquots starting
 * at the cartridge group's current object, advances the group, and aspirates the total in one
 * stroke. The aliquots are then dispensed one by one into the output group. Instance creates a
 * shared object lazily under a lock, but the public constructor still allows separate objects.
 */
using System;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using daltaRa.Tasks.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Accessories;
using daltaRa.Database;

namespace  daltaRa.Tasks.SPE_Base
{
    // Purpose:     The purpose of this task is to 
    //              dry the SPE cartridge
    public class Base_SPE_Dry : WFTaskBaseSPE, IDbXmlPersist 
    {
        /// <summary>
        /// Backing field for Instance; it is public, so code outside the getter can read or replace
        /// it.
        /// </summary>
        public static Base_SPE_Dry m_instance;
        
        /// <summary>
        /// Sets BaseClass and a fixed procedure text, which SetupVars copies into the workflow
        /// run-time data.
        /// </summary>
        public Base_SPE_Dry() : base()
        {
            BaseClass = "Base_SPE_Dry";
            TaskProcedure = "Dry SPE Cartridge";
        }

        public static Base_SPE_Dry Instance
        {
            // Synchronized on a static getter locks on the type, so two threads cannot both see
            // null here and each create an instance.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get {
                if (m_instance == null) {
                    m_instance = new Base_SPE_Dry();
                }
                return m_instance;
            }
        }

        #region SetupVars

        /// <summary>
        /// Clears per-run fields and the shared InterPrimeCycles, so absent optional variables get
        /// defaults rather than values from an earlier run; this matters because Instance hands the
        /// same object to every caller.
        /// </summary>
        private void InitVars()
        {
            AspirateVolumes = null;
            PreDispenseVolume = 0;
            AspirateVolume = 0;
            Cycles = 1;
            DispenseOption = string.Empty;
            AspiratePause = 0.0f;
            AspirateFlowrate = 0.0f;

            DispensePause = 0.0f;
            DispenseFlowrate = 0.0f;
            AspiratePos = -1000.0f;
            DispensePos = -1000.0f;
            AspirateDispenseType = TaskData.AspDispType.NON;

            CommandBase.InterPrimeCycles = 0;
            RinseTime = 0.0f;
            SingleDispense = false;
            
            
            CommandBase.TaskFunction = TaskFunction;
            
        }

        /// <summary>
        /// Required variables (AspirateVolume, both pauses and both flowrates) are read without
        /// checks; optional ones are read only when present. This task does not touch the wash
        /// type, pre-dispense settings or the Eppendorf lid value on CommandBase.
        /// </summary>
        private void SetupVars()
        {
            InitVars();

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

            SetWashLiquids(false);

            CommandBase.PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.Prime_To);
            CommandBase.taskVariables.CustomFlowrate    = DispenseFlowrate;
            CommandBase.taskVariables.CustomPause       = DispensePause;
            CommandBase.taskVariables.CustomNeedlePos   = 3.0f;
            CommandBase.taskVariables.CustomPiercerPos  = -1000.0f;
            CommandBase.taskVariables = LoadTaskVariables();

            SetUpTaskSpecificVars();

            EndingGroupType = EnumGroupType.SPE_Output;
            AppGlobals.WorkflowRunTimeData.TaskProcedure  = TaskProcedure;
        }
        #endregion SetupVars

        #region Validation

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
        /// Example: with a current index of -1, which is clamped to 0, and a target of 3, entries
        /// 0, 1 and 2 are summed. The cartridge group moves to its next object before a single
        /// aspirate of that total. ExecuteTask ignores the returned code.
        /// </summary>
        public CompletionCode PerformAspiration(int aliquotTarget)
        {
            ManageAspirateSubtool();

            float    aspVol = 0;
            int     firstTube =  SPECartridgeGroup.CurrentObjIndex;
            if (firstTube < 0) firstTube = 0;
            // AspirateVolumes needs at least firstTube + aliquotTarget entries, or the indexing
            // throws.
            for (int i = firstTube; i < (firstTube + aliquotTarget); i++) {
                aspVol  += AspirateVolumes[i];
            }

            TubeCommands.Instance.GotoNextObject(SPECartridgeGroup);

            return AspirateCommands.Instance.Aspirate(AspirateDispenseType, AuxDeckGroup, aspVol, 0, AspirateFlowrate, 
                                                        AspiratePause, 0, true, true);
        }
        #endregion PerformAspiration
	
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
        /// Has no dead-volume setup, wash, probe branch or rinse, and end-of-task processing gets
        /// an empty wash type.
        /// </summary>
        private TaskCompletion ExecuteTask()
        {
            SetDeckGroupTubeTops();
            Summary(String.Format("For each tube in <[AuxGroupIndex],{0},{1}>, aspirate <[AspirateVolume]µL,{0},{1}> of Sample and dispense through a cartridge into the Output Tubes in <[OutputGroupIndex], {0}, {1}>", GroupNo, TaskNo));

            SetSPECartridgeGroup(false);

            // Set the correct object type for SPEedmx operation 
            SetSPEmxAspirationNeedleGroup();
            LH_SPEed.SPEedmx_GroupType = InputObjectType;

            // A count of 0 throws, and Execute's handler catches it; -1 returns UnrecovWarn.
            int aliquotTarget = GetTotalAliquots();

            if (aliquotTarget == 0) {
                throw new Exception("Insufficient cartridges to complete the task.");
            } else if (aliquotTarget == -1) {
                return TaskCompletion.UnrecovWarn;
            }

            // Aspiration happens only at i 0 and draws the whole cycle's volume. With
            // aliquotTarget 3 and Cycles 2 there are two aspirates and six dispenses, unless the
            // end object is reached first.
            for (int cycle  = 1; cycle <= Cycles; cycle++) {
                for (int i  = 0; i < aliquotTarget; i++) {
                    float AspVol    = AspirateVolumes[i];

                    if (i == 0) {
                        PerformAspiration(aliquotTarget);
                    } else {
                        EndingGroup.AllowSetNextObject = true;          // dispense to next tube if Multi Dispense and getting 2+ aliquots //
                    }

                    // With no recycle option, the needle leaves the source before every dispense;
                    // this step is skipped only when there is no auxiliary group.
                    if (AuxDeckGroup != null) {
                        TubeCommands.Instance.DisconnectFromObject(AuxDeckGroup);
                    }


                    // Only this aliquot's AspVol is passed, by reference; no volume list is given.
                    PerformDispense(ref AspVol, cycle, i, null);
                    // Stops only this cycle's aliquots; the next cycle still aspirates.
                    if (EndingGroup.IsAtEndObj(true, -1)) {
                        break;
                    }
                }
            }

            daltaRaSampler.Instance.TrayPump_AutoShutdown(CommandBase.ActiveTool, ProcessMode == EnumProcessMode.RUN, false);
         
            ToolCommands.Instance.ExtractNeedle(false, true, false, false);
            FinalDescription();

            // Parks for block tasks, for the last task of a common tool, or for the last task in
            // the group.
            if (SPECartridgeGroup != null) {
                if (TaskType == EnumTaskType.Block || (TaskType == EnumTaskType.Common && IsLastCommonToolTask) || IsLastTaskInGroup) {
                    ParkCartridge();
                }
            }

            // Auto-adjust is 0 when AutomagicFlowrate is exactly "ON" and 1 otherwise during
            // end-of-task processing; the finally block restores 0 even if ProcessEndOfTask
            // throws.
            try {
                if (Variables.Contains(EnumVarName.AutomagicFlowrate)) {
                    ChangeAutoAdjustFlowrateTo((Variables[EnumVarName.AutomagicFlowrate].Value == "ON") ? 0 : 1, Name, CommandBase.ProcessMode);
                }

                return ProcessEndOfTask("");
            } finally {
                if (Variables.Contains(EnumVarName.AutomagicFlowrate)) {
                    ChangeAutoAdjustFlowrateTo(0, Name, CommandBase.ProcessMode);
                }
            }
        }
    }
}
