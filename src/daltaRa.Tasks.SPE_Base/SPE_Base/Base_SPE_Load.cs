#region Using Directives



using System;



using System.ComponentModel;


using System.Windows.Forms;



using daltaRa.Commands;

using daltaRa.Common;

using daltaRa.Data;

using daltaRa.Sampler;




using daltaRa.Database;
using static daltaRa.Common.TaskData;

#endregion



namespace daltaRa.Tasks.SPE_Base

{
    /// <summary>
    /// Load task: for each cycle it draws sample from the Aux tube through the SPE cartridge and
    /// dispenses into the output. With RECYCLE TO SOURCE, the sample goes back to the same source
    /// tube.
    /// </summary>
    public class Base_SPE_Load : WFTaskBaseSPE, IDbXmlPersist
    {
        #region Local Variables



        // added 08Aug2017 default to blank, read from TaskDefinition

        private string m_washType = "";



        #endregion



        #region Constructor and Reset



        public Base_SPE_Load() : base()

       {

            // Provide static information about the task

            base.BaseClass = "Base_SPE_Load";

            base.TaskProcedure = "Load SPE Cartridge";

        }



        private void InitVars()

        {

            AspirateVolume = 0;

            // One cycle by default. CYCLES overrides it, and a value of 0 or less skips the
            // aspirate/dispense loop completely.
            Cycles = 1;

            DispenseOption = "";



            AspiratePos = -1000;

            DispensePos = -1000;

            PreDispenseVolume = 0;

            PreDispenseMethod = "";

            PreDispenseDeckGroup = null;

            AspiratePause = 0f;

            AspirateFlowrate = 0f;

            DispensePause = 0f;

            DispenseFlowrate = 0f;

            RinseTime = 0;



            // 080817 replaced RINSE_METHOD from XML with this WASH_TYPE for

            // consistency with other Modules.

            m_washType = "";



            // ValvePrimeVol is added to the first aspirate only. Later cycles set it to zero.
            ValvePrimeVol = 0f;

            InterPrimeCycles = 0;

            SingleDispense=false;

            CommandBase.TaskFunction = base.TaskFunction;



           // Init MS interface vars (SampleID, BatchId, etc)

            this.InitMSInterfaceVariables();

        }



        /// <summary>
        /// Unlike Elute, the volume, pause, flowrate and WASH_TYPE variables are read without a
        /// Contains check, so a definition that lacks any of them fails here.
        /// </summary>
        private void SetupVars()

        {

            // initialize local variables.

            InitVars();



            // Load the Task Specific Variables

            SetUpTaskSpecificVars();



            // Save each variable to a local variable

            AspirateVolume = Variables[EnumVarName.ASPIRATE_VOLUME].SingleValue;



            AspiratePause = Variables[EnumVarName.ASPIRATE_PAUSE].IntegerValue;

            AspirateFlowrate = Variables[EnumVarName.ASPIRATE_FLOWRATE].SingleValue;

            DispensePause = Variables[EnumVarName.DISPENSE_PAUSE].IntegerValue;

            DispenseFlowrate = Variables[EnumVarName.DISPENSE_FLOWRATE].SingleValue;



            if (Variables.Contains(EnumVarName.CYCLES))

            {

                Cycles = Variables[EnumVarName.CYCLES].IntegerValue;

            }



            if (Variables.Contains(EnumVarName.DISPENSE_OPTION))

            {

                // Normalized so it compares exactly with "RECYCLE TO SOURCE" in ExecuteTask.
                DispenseOption = Variables[EnumVarName.DISPENSE_OPTION].Value.Trim().ToUpper();

            }



            // Determine the Piercer and Needle to use for this Task

            this.SetPiercerMode();



            // Calculate flowrate adjustments per syringe size

            SetFlowRateAdjustments();



            if (Variables.Contains(EnumVarName.ASPIRATE_POS))

            {

                AspiratePos = Variables[EnumVarName.ASPIRATE_POS].SingleValue;

            }



            if (Variables.Contains(EnumVarName.DISPENSE_POS))

            {

                DispensePos = Variables[EnumVarName.DISPENSE_POS].SingleValue;

            }

                       

            if(Variables.Contains(EnumVarName.SINGLE_DISPENSE))

            {

                SingleDispense=Variables[EnumVarName.SINGLE_DISPENSE].BoolValue;

            }



            // 080817 replaced with rinse_method

            m_washType = Variables[EnumVarName.WASH_TYPE].Value.Trim().ToUpper();



            if (Variables.Contains(EnumVarName.PRE_DISPENSE_VOLUME))

            {

                PreDispenseVolume = Variables[EnumVarName.PRE_DISPENSE_VOLUME].SingleValue;

            }

            if (Variables.Contains(EnumVarName.PRE_DISPENSE_METHOD))

            {

                PreDispenseMethod = Variables[EnumVarName.PRE_DISPENSE_METHOD].Value.ToUpper();

            }

            // Same rule as Elute: the text after the colon is a numeric index into DeckGroups.
            if (PreDispenseMethod.Contains(":") && DeckGroups != null)

            {

                int dgidx = Convert.ToInt16(MyString.GetSplit(1, PreDispenseMethod, ":"));

                PreDispenseDeckGroup = DeckGroups[dgidx];

            }



            SetWashLiquids(false);



            //Create Task Specific Variabled

            PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.PRIME_TO_LOCATION);



            if (Variables.Contains(EnumVarName.PRIME_CYCLES))

            {

                InterPrimeCycles = Variables[EnumVarName.PRIME_CYCLES].IntegerValue;

            }



            if (Variables.Contains(EnumVarName.RINSE_TIME))

            {

               // Read as an integer here, while Elute reads RINSE_TIME as a float.
               RinseTime = Variables[EnumVarName.RINSE_TIME].IntegerValue;

            }



            // Load and process variables for task (used by IAHs)

            taskVariables = LoadTaskVariables();



            CloseEppendorfLid = string.Empty;

            if (Variables.Contains(EnumVarName.LID))

            {

                CloseEppendorfLid = Variables[EnumVarName.LID].Value;

            }



            // We never want to replace the Dispense Tip Rack when a Setup or Sample Channel is used

            LiquidID = "Sample";



            // Init MS interface vars (SampleID, BatchId, etc)

            this.SetUpMSInterfaceVariables();



            // Load always ends on the Aux group, which is the sample source.
            EndingGroupType = EnumGroupType.AuxGroup;



            // 250923 Capture TaskProcedure for use at end of task to set RunTime

            AppGlobals.WorkflowRunTimeData.TaskProcedure = TaskProcedure;

        }



        #endregion



        #region Methods



        public override TaskCompletion Execute()
        {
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

                //Validatation to check whether the correct labware is available and are the labware in the correct position
                // Can not validate non-hardware tasks 
                if (CommandBase.ProcessMode == EnumProcessMode.Real)
                {
                    TaskCompletion tcStatus;
                    if ((tcStatus = Validate()) != TaskCompletion.TO_Completed)
                    {
                        return tcStatus;
                    }
                }

                return ExecuteTask();
            }
            catch (Exception ex)
            {
                // The task name is added to the message and the original exception is kept as the
                // inner exception, so callers see which task failed.
                throw new Exception(string.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
            }
            finally
            {
                Exit();
            }
        }





        /// <summary>
        /// In recycle mode the needle stays in the source tube between cycles. The tube advances
        /// only if the needle is not inserted, which keeps every cycle on the same sample.
        /// </summary>
        private void PerformAspirate(float volume, bool recycleToSource, int repeat)
        {
            ManageAspirateSubtool();

            if (!recycleToSource || (recycleToSource && !CommandBase.NeedleInserted))
            {
                // Move to the next sample tube
                if (TubeCommands.Instance.GotoNextObject(AuxDeckGroup) != CompletionCode.OK)
                {
                    throw new Exception("Error while trying to move to the next sample.");
                }
            }

            // Insert needle into the Sample Tube only if it is not already inserted
            if(!CommandBase.NeedleInserted)
            {
                ToolCommands.Instance.MoveToolTo(EnumToolPosition.Aspirate, AuxDeckGroup, PiercerPos.Aspirate, AspiratePos);
            }              

            // Prime - if required
            bool isRefilling = PrimeCommands.Instance.SyringeIsRefilling(TaskFunction, -1, repeat);

            Prime(isRefilling);

            // 022024 required for the Dispense of the volume transferred from the valve back to the sample tube
            if(repeat > 1)
            {
                // The valve prime volume goes back into the tube on the first cycle only. Leaving
                // it set would add it to every repeat.
                ValvePrimeVol = 0;
            }

            GraphicStatus(string.Format("Aspirate {0} µL of sample from tube {1} in Group {2}", volume, AuxDeckGroup.CurrentObjIndex + 1, SPECartridgeGroup.GroupIndex));

            AspirateCommands.Instance.Aspirate(AspDispType.ThroughSpeCartridge, AuxDeckGroup, volume, 0f, AspirateFlowrate, AspiratePause, 0, true, true, ValvePrimeVol);
        }

        private void FinalDescription()
        {
            // SUMMARY Description:
            if (TaskType == EnumTaskType.GroupTask)
            {
                Description(string.Format("/endtask/[Repeat task {0} for all the selected samples in Group {1}]", GroupNo + 1, AuxGroupIndex));
            }
            else if (TaskType == EnumTaskType.GroupToTaskSequence && IsLastTaskInGroup == true)
            {
                Description(string.Format("/endtask/[Repeat tasks 1 to {0} of task group {1} until task group is completed", TasksInGroup + 1, GroupNo + 1));
            }
        }

        /// <summary>
        /// Returns before any hardware move when samples are missing or any source, Aux or required
        /// output index is -1 or lower.
        /// </summary>
        private TaskCompletion ExecuteTask()
        {
            // If there are no more source samples, then complete the task.
            if (SkipTaskForMissingSamples(AuxDeckGroup, EnumGroupType.AuxGroup))
            {
                // 070817 change to pass m_wash_type in for use with PERFORM WASH
                return ProcessEndOfTask(m_washType);
            }

            // Set the Aux and Output Pointers completely (SourceGroup and TargetGroup were pointing to different tubes if active/source tube > loaded sample tubes
            SetSourceAndTarget(EnumGroupType.AuxGroup, EnumGroupType.OutputGroup);

            // Check to see if we have any more Dispense/Output/Mag samples to perform the task on
            if (AdditionSourceIndex <= -1 || AuxGroupIndex <= -1)
            {
                return TaskCompletion.TO_Cancelled;
            }

            // Check to see if we have any more Dispense/Output/Mag samples to perform the task on
            if (HasOutputGroup == EnumHasGroup.Yes && OutputGroupIndex <= -1)
            {
                return TaskCompletion.TO_Cancelled;
            }


            // ADM/NUC - remove faceplate covering tube bottom/side view.
            if (InputDeckGroup != null)
            {
                TubeCommands.Instance.SetTubeTop(InputDeckGroup, false);
            }

            if (AuxDeckGroup != null)
            {
                TubeCommands.Instance.SetTubeTop(AuxDeckGroup, false);
            }

            // ADM/NUT - remove faceplate covering tube bottom/side view
            if (OutputDeckGroup != null)
            {
                TubeCommands.Instance.SetTubeTop(OutputDeckGroup, false);
            }


            Summary(string.Format("For each tube in <[AuxGroupIndex],{0},{1}>, aspirate <[AspirateVolume]µL,{0},{1}> of Sample and dispense through a cartridge/filter into the Output Tubes in <[OutputGroupIndex], {0}, {1}>", GroupNo, TaskNo));

            SetSPECartridgeGroup();

            SetSPEmxAspirationNeedleGroup();
            LH_SPEed.SPEedmx_GroupType = InputObjectType;

            // update tube dead volume used for approach height during the shuffle operation.
            TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, AspiratePos, CurrentNeedleLength(SubtoolClassID_Aspirate, isProgammable: false), false);


            TaskCompletion tcStatus;

            // the task may still be completed if worked on with multiple SPEedMX (CT_1.1)

            if ((tcStatus = ScanForNextSampleOutputTubes(AuxDeckGroup)) == TaskCompletion.TO_AlreadyCompleted)
            {
                return ProcessEndOfTask(m_washType);
            }
            else if (tcStatus != TaskCompletion.TO_Continue)
            {
                return tcStatus;
            }
            ManageWashSubTool();
            Wash();

            //
            // Perform the Aspirate and Dispense steps as needed
            //

            bool recycleToSource = (DispenseOption == "RECYCLE TO SOURCE");

            // has to be declared to support PreDispense function

            float aspirateVolume = 0.0f;

            // The return value is ignored. The call is made for its side effects before the cycle
            // loop.
            GetTotalAliquots();
            for (int repeat = 1; repeat <= Cycles; repeat++)
            {
                // Each cycle draws the sample plus the pre-dispense volume. For example, 500 µL
                // plus 50 µL gives 550 µL, and that total is checked against one syringe stroke
                // first.
                aspirateVolume = AspirateVolume + PreDispenseVolume;
                LH_Luer.Instance.SingleCycleSyringeVolumeCheck(aspirateVolume);
                PerformAspirate(aspirateVolume, recycleToSource, repeat);

                // In recycle mode the needle stays in the source tube so the next cycle can reuse
                // it.
                if (!recycleToSource)
                {
                    TubeCommands.Instance.DisconnectFromObject(AuxDeckGroup);
                }

                // aspirateVolume is passed by ref, so PerformDispense can change it. It is reset
                // at the top of each cycle.
                PerformDispense(ref aspirateVolume, repeat, 0);
            }

            // Auto-Shutdown Tray Pump post aspirate (if auto-speed task).
            daltaRaSampler.Instance.TrayPump_AutoShutdown(ActiveTool, ProcessMode == EnumProcessMode.Simulator, false);

            FinalDescription();

            if (SPECartridgeGroup != null)
            {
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
                    ChangeAutoAdjustFlowrateTo(Variables[EnumVarName.AUTO_ADJUST_FLOWRATE].Value == "ON" ? (int)0 : (int)1, base.BaseName, ProcessMode);
                }

                // 070817 change to pass m_wash_type in for use with PERFORM WASH
               return ProcessEndOfTask(m_washType);
            }
            finally
            {
                if (Variables.Contains(EnumVarName.AUTO_ADJUST_FLOWRATE))
                {
                    ChangeAutoAdjustFlowrateTo(0, base.BaseName, ProcessMode);
                }
            }
        }
        #endregion

    }

}
