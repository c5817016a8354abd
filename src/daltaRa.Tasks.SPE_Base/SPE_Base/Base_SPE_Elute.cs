#region Using Directives

using System;
using System.Windows.Forms;
using System.Security.Cryptography;
using daltaRa.Commands;
using daltaRa.Data;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Accessories;
using daltaRa.Database;
using static daltaRa.Common.TaskData;
#endregion

namespace daltaRa.Tasks.SPE_Base
{
    /// <summary>
    /// Elute task: one aspirate from the Aux tubes covers every aliquot, then each aliquot is
    /// dispensed through its own cartridge into the output group.
    /// </summary>
    public class Base_SPE_Elute : WFTaskBaseSPE, IDbXmlPersist
    {
        #region Local Variables

        //Local Variables
        private float m_aspirateAirGap = 0f;

        /// <summary>
        /// Public and mutable, and not read anywhere in this class.
        /// </summary>
        public int WASTE_INSERT = 8;

        // added 08Aug2017 default to blank, read from TaskDefinition
        private string m_washType = "";

        #endregion

        #region Properties (Local)

        public float AspirateAirGap
        {
            get { return m_aspirateAirGap; }
            set { m_aspirateAirGap = value; }
        }

        #endregion

        #region Methods


        /// <summary>
        /// BaseClass and TaskProcedure are fixed here, before any variables load, so the task is
        /// known by these names even if setup fails later.
        /// </summary>
        public Base_SPE_Elute() : base()
        {
            // Provide static information about the task
            base.BaseClass = "Base_SPE_Elute";
            base.TaskProcedure = "Elute SPE Cartridge";
        }

        /// <summary>
        /// Resets every task variable to a neutral value before SetupVars reads the task
        /// definition. Without it, a reused instance would keep values from its previous run
        /// whenever a variable is missing.
        /// </summary>
        private void InitVars()
        {
            //Initialize Local Variables
            m_aspirateAirGap = 0f;
            AspirateVolumes = null;

            PreDispenseVolume = 0;
            PreDispenseMethod = "";
            PreDispenseDeckGroup = null;
            AspirateVolume = 0f;
            AspiratePause = 0f;
            AspirateFlowrate = 0f;
            DispensePause = 0f;
            DispenseFlowrate = 0f;
            // -1000 is the starting value for an unset position. It stays that way unless
            // ASPIRATE_POS is defined, and it is passed on to the tool moves as it stands.
            AspiratePos = -1000;
            DispensePos = -1000;

            DiscardVolume = 0;
            RinseTime = 0f;

            // added 08Aug2017 default to blank, read from TaskDefinition
            m_washType = "";
            // Elute always uses the regular aspirate/dispense type. Load hard-codes
            // ThroughSpeCartridge in its own aspirate instead.
            AspirateDispenseType = AspDispType.RegularAspDisp;
            InterPrimeCycles = 0;
            SingleDispense = false;
            CommandBase.TaskFunction = base.TaskFunction;

            // Set ELUTE DispenseOption = "TO COLLECT TUBES" when not specified in the DB.
            DispenseOption = "TO COLLECT TUBES";

            // Init MS interface vars (SampleID, BatchId, etc)
            this.InitMSInterfaceVariables();
        }

        /// <summary>
        /// Order matters: InitVars clears state first, so the optional variables below override the
        /// defaults only when the definition contains them.
        /// </summary>
        private void SetupVars()
        {
            // Initialize the Local Variables
            this.InitVars();

            // Load the Task Specific Variables
            SetUpTaskSpecificVars();

            // Determine the Piercer and Needle to use for this Task
            this.SetPiercerMode();

            // Calculate flowrate adjustments per syringe size
            SetFlowRateAdjustments();

            if (Variables.Contains(EnumVarName.ASPIRATE_VOLUME)) { AspirateVolume = Variables[EnumVarName.ASPIRATE_VOLUME].SingleValue; }

            if (Variables.Contains(EnumVarName.ASPIRATE_POS)) { AspiratePos = Variables[EnumVarName.ASPIRATE_POS].SingleValue; }

            if (Variables.Contains(EnumVarName.DISPENSE_POS)) { DispensePos = Variables[EnumVarName.DISPENSE_POS].SingleValue; }
            

            if (Variables.Contains(EnumVarName.ASPIRATE_FLOWRATE))
            {
                AspirateFlowrate = Variables[EnumVarName.ASPIRATE_FLOWRATE].SingleValue;
            }

            if (Variables.Contains(EnumVarName.DISPENSE_FLOWRATE))
            {
                DispenseFlowrate = Variables[EnumVarName.DISPENSE_FLOWRATE].SingleValue;
            }


            if (Variables.Contains(EnumVarName.ASPIRATE_PAUSE))
            {
                // The pauses are read as integers, so a fractional pause in the definition loses
                // its fraction.
                AspiratePause = Variables[EnumVarName.ASPIRATE_PAUSE].IntegerValue;
            }

            if (Variables.Contains(EnumVarName.DISPENSE_PAUSE))
            {
                DispensePause = Variables[EnumVarName.DISPENSE_PAUSE].IntegerValue;
            }

            if(Variables.Contains(EnumVarName.SINGLE_DISPENSE))
            {
                SingleDispense=Variables[EnumVarName.SINGLE_DISPENSE].BoolValue;
            }

            if (Variables.Contains(EnumVarName.DISCARD_VOLUME))
            {
                DiscardVolume = Variables[EnumVarName.DISCARD_VOLUME].SingleValue;
            }

            if (Variables.Contains(EnumVarName.RINSE_TIME))
            {
                RinseTime = Variables[EnumVarName.RINSE_TIME].SingleValue;
            }

            // 080817 replaced with rinse_method
            if (Variables.Contains(EnumVarName.WASH_TYPE))
            {
                // Trimmed and upper-cased so ProcessEndOfTask compares the wash type without
                // regard to case or spacing.
                m_washType = Variables[EnumVarName.WASH_TYPE].Value.Trim().ToUpper();
            }

            if (Variables.Contains(EnumVarName.PRE_DISPENSE_METHOD))
            {
                // PRE_DISPENSE_VOLUME is read whenever PRE_DISPENSE_METHOD exists, so the two have
                // to be defined together.
                PreDispenseVolume = Variables[EnumVarName.PRE_DISPENSE_VOLUME].SingleValue;
                PreDispenseMethod = Variables[EnumVarName.PRE_DISPENSE_METHOD].Value.ToUpper();
            }
            // A method like "X:2" names a deck group by index. The text after the first colon is
            // parsed as Int16 and used to index DeckGroups. Non-numeric text makes the conversion
            // throw.
            if (PreDispenseMethod.Contains(":") && DeckGroups != null)
            {
                int dgidx = Convert.ToInt16(MyString.GetSplit(1, PreDispenseMethod, ":"));
                PreDispenseDeckGroup = DeckGroups[dgidx];
            }

            SetWashLiquids(false);

            PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.PRIME_TO_LOCATION);

            if (Variables.Contains(EnumVarName.PRIME_CYCLES))
            {
                InterPrimeCycles = Variables[EnumVarName.PRIME_CYCLES].IntegerValue;
            }

            // Load and process variables for task (used by IAHs)
            taskVariables = LoadTaskVariables();

            // Cleared before the read, so a task without LID never keeps the lid setting from an
            // earlier run.
            CloseEppendorfLid = string.Empty;
            if (Variables.Contains(EnumVarName.LID))
            {
                CloseEppendorfLid = Variables[EnumVarName.LID].Value;
            }

            // Init MS interface vars (SampleID, BatchId, etc)
            this.SetUpMSInterfaceVariables();

            // Labcyte - for Elute end up in Aux group index like a Seal task
            if (OutputDeckGroup.IsInstalledAccessory == true && OutputDeckGroup.RackClassID == "7712")
            {
                // With the installed accessory of rack class 7712 on the output, the task ends in
                // the Aux3 group instead of the output group.
                EndingGroupType = EnumGroupType.Aux3Group;
            }
            else
            {
                EndingGroupType = EnumGroupType.OutputGroup;
            }

            // 250923 Capture TaskProcedure for use at end of task to set RunTime
            AppGlobals.WorkflowRunTimeData.TaskProcedure = TaskProcedure;
        }

        /// <summary>
        /// Runs the task only in Real mode, with an output group that has an index and at least one
        /// unskipped output tube. Otherwise it returns TO_Ignored without touching hardware.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (ProcessMode == EnumProcessMode.Real && OutputDeckGroup != null && OutputDeckGroup.GroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.OutputGroup) > -1)
            {
                // Validation here means running the task in full. When Execute calls this in Real
                // mode, it returns this result and does not run ExecuteTask a second time.
                TaskCompletion tcStatus = ExecuteTask();
                Completed = true;
                return tcStatus;
            }

            return TaskCompletion.TO_Ignored;
        }

        private TaskCompletion ValidateElute()
        {

            return ExecuteValidation();
        }

        /// <summary>
        /// Needs aliquotTarget greater than zero. It returns the number of aliquots actually drawn,
        /// which MoveToReagent may lower, and the dispense loop runs that many times.
        /// </summary>
        private int PerformAspirate(int aliquotTarget)
        {
            ManageAspirateSubtool();

            const int repeat = 1;
            // Looks ahead to the next found output tube so the syringe can work out whether this
            // draw needs a refill.
            int nextFoundIndex = TubeCommands.Instance.GetNextFoundIndex(EndingGroup, EndingGroup.CurrentObjIndex, EndingGroupType, false, true);

            // Determine whether the syringe is refilling
            bool isRefilling = PrimeCommands.Instance.SyringeIsRefilling(TaskFunction, nextFoundIndex, repeat);

            // Move to the first tube
            VolData aliquotData = MoveToReagent(aliquotTarget, repeat, isRefilling);

            // Insert the needle into the Aux tube before aspirating.
            TubeCommands.Instance.ConnectToObject(EnumToolPosition.Aspirate, AuxDeckGroup, -1000, AspiratePos);

            // Priming happens after the needle is in the Aux tube, so the prime volume does not
            // end up in the aspirate.
            Prime(isRefilling);

            // Draws the summed volume of every aliquot in a single stroke. The per-aliquot volumes
            // come from AspirateVolumes.
            AspirateCommands.Instance.Aspirate(AspirateDispenseType,AuxDeckGroup, aliquotData.totalVolume_Aliquots, 0f, AspirateFlowrate, AspiratePause, 0, true, true, 0f, -1, false);

            // Disconnect the needle from the Aux tube
            TubeCommands.Instance.DisconnectFromObject(AuxDeckGroup);

            return aliquotData.aliquots;
        }

        public override TaskCompletion Execute()
        {
            TaskCompletion tcStatus = TaskCompletion.TO_Completed;

            try
            {
                //Verify either the Serial or Tool Sub tool is selected
                CheckTool();
                if (TaskTool == null)
                {
                    return TaskCompletion.TO_Failed;
                }

                // Setup all variables needed for this task and confirm all required variables are set
                this.SetupVars();

                //Validation to check whether the correct labware is available and are the labware in the correct position
                // Can not validate non-hardware tasks 
                if (CommandBase.ProcessMode == EnumProcessMode.Real)
                {
                    tcStatus = ValidateElute();
                    if (tcStatus != TaskCompletion.TO_Completed)
                    {
                        return tcStatus;
                    }
                    return tcStatus;
                }

                return ExecuteTask();
            }
            catch (Exception ex)
            {
                HandleException(ex);
            }
            finally
            {
                Exit();
            }

            return tcStatus;
        }

        private TaskCompletion ExecuteTask()
        {
            try
            {
                //Validatation to check whether the correct Output labware is available and are the labware in the correct position
                // Can not validate non-hardware tasks 
                TaskCompletion tcStatus;
                if ((tcStatus = Validate()) != TaskCompletion.TO_Completed)
                {
                    return tcStatus;
                }

                // SUMMARY Description: Aspirate <ASPIRATE VOLUME µL> from tubes in <AUX group>
                Summary(string.Format("Aspirate <[AspirateVolume]µL,{0},{1}> from the tubes in <[AuxGroupIndex],{0}, {1}> ({{AuxGroupID}}) and elute from each cartridge in <[InputGroupIndex],{0},{1}>", GroupNo, TaskNo));

                SetSPECartridgeGroup();

                SetSPEmxAspirationNeedleGroup();
                LH_SPEed.SPEedmx_GroupType = InputObjectType;

                // update tube dead volume used for approach height during the shuffle operation.
                TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, AspiratePos, CurrentNeedleLength(SubtoolClassID_Aspirate, isProgammable: false), false);

                // 0 means there are not enough output tubes, which is a failure. -1 means there is
                // nothing to do, so the task is ignored.
                int aliquots = GetTotalAliquots();
                if (aliquots == 0)
                {
                    throw new Exception("Insufficient output tubes to complete the task.");
                }
                else if (aliquots == -1)
                {
                    return TaskCompletion.TO_Ignored;
                }

                ManageWashSubTool();
                Wash();


                // Aspirate the total volume for all aliquots
                aliquots = PerformAspirate(aliquots);

                for (int ct = 0; ct < aliquots; ct++)
                {
                    // AspirateVolumes has to hold at least as many entries as PerformAspirate
                    // returned aliquots.
                    float newAliquotVol = AspirateVolumes[ct];

                    // The first aliquot uses the cartridge already selected. Every later one lets
                    // the cartridge group advance to its next cartridge.
                    if (ct > 0)
                    {
                        SPECartridgeGroup.AllowSetNextObject = true;
                    }

                    PerformDispense(ref newAliquotVol, 1, ct);

                    // Stops early once the output group has no tube left, even if aliquots remain
                    // in the syringe.
                    if (OutputDeckGroup.IsAtEndObj())
                    {
                        break; // there is no more output sample tubes
                    }
                }

                // AutoShutdown Tray Pump post aspirate (if auto-speed task).
                daltaRaSampler.Instance.TrayPump_AutoShutdown(ActiveTool, ProcessMode == EnumProcessMode.Simulator, false);

                // Rinses only when the wash liquid is not already loaded on the tool.
                if (RinseTime > 0 && CommandBase.ActiveTool.WashState != EnumWashState.LOADED)
                {
                    RinseNeedlePostTask();
                }

                // SUMMARY Description: Repeat the task for the next sample tube
                if (TaskType == EnumTaskType.GroupTask)
                {
                    Description(string.Format("/endtask/[Repeat task {0} for all the selected samples in Group {1}]", GroupNo + 1, AuxGroupIndex));
                }
                // SUMMARY Description: Repeat the task sequence
                else if (TaskType == EnumTaskType.GroupToTaskSequence && IsLastTaskInGroup)
                {
                    Description(string.Format("/endtask/[Repeat tasks 1 to {0} of task group {1} until task group is completed", TasksInGroup + 1, GroupNo + 1));
                }

                // Any volume left in the tool after the dispenses is pushed out through the
                // pre-dispense path, then the needle is rinsed again if a rinse time is set.
                if (ActiveTool.ToolVolume > 0)
                {
                    DispensePreDispenseVolume(ActiveTool.ToolVolume);

                    if (RinseTime > 0)
                    {
                        RinseNeedlePostTask();
                    }
                }

                if (SPECartridgeGroup != null)
                {
                    // Parks the cartridge only at the end of a group or a shared-tool sequence, so
                    // the next task in a sequence can keep using it.
                    if (TaskType == EnumTaskType.GroupTask ||
                        (TaskType == EnumTaskType.GroupToTaskSequence && IsLastCommonToolTask) ||
                        IsLastTaskInGroup)
                    {
                        ParkCartridge();
                    }
                }

                try
                {
                    if (Variables.Contains(EnumVarName.AUTO_ADJUST_FLOWRATE))
                    {
                        // "ON" maps to 0 and anything else maps to 1. The finally block always
                        // resets the setting to 0, even when ProcessEndOfTask throws.
                        ChangeAutoAdjustFlowrateTo(Variables[EnumVarName.AUTO_ADJUST_FLOWRATE].Value == "ON" ? (int)0 : (int)1, base.BaseName, CommandBase.ProcessMode);
                    }

                    return ProcessEndOfTask(m_washType);
                }
                finally
                {
                    if (Variables.Contains(EnumVarName.AUTO_ADJUST_FLOWRATE))
                    {
                        ChangeAutoAdjustFlowrateTo(0, base.BaseName, CommandBase.ProcessMode);
                    }
                }
            }
            finally
            {
                Exit();
            }
        }

        #endregion
    }
}
