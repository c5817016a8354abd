/*
 * Sets up the shared behaviour of the SPEmx cartridge tasks. The constructor declares the
 * cartridge input group, an aux source that may be a rack or an accessory, and a tube or interface
 * output group. SetUpTaskSpecificVars reads the bidirectional flow switch to choose the aspirate
 * subtool class and copies it into CommandBase. That choice later steers Wash and
 * ManageAspirateSubtool, and decides whether Prime runs at all. AdjustVariables reshapes groups
 * and variable visibility from the current settings, so the output group type and
 * TaskQtyValidation follow the DispenseOptions choice. The execution hooks check the deck, choose
 * per-step aspirate volumes, write the closing description and rethrow exceptions.
 */
using System;
using System.Linq;
using daltaRa.Common;
using daltaRa.Commands;
using static daltaRa.Data.SysData;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPEed.Common;

namespace daltaRa.Tasks.SPE_Base
{
    public class SPEmx_CEW : Base_SPE_CEW
    {
        /// <summary>
        /// These defaults do not all last: AdjustVariables later rewrites InputGroupID and
        /// InputAccessories by the task's common-tool position, and HasOutputGroup and
        /// OutputGroupID by the DispenseOptions choice.
        /// </summary>
        public SPEmx_CEW()
        {
            EditTaskType = EnumTaskType.COMMAND;
            CommonTool = true;
            TaskFunction = TaskData.LHFunction.TASK;
            ToolType_Options.Add(ToolData.EnumToolType.SPE_MX);

            HasInputGroup = EnumHasGroup.SOURCE;
            InputGroupID = "SPEmx Cartridge";
            InputGroupDesc = "SPEmx cartridges";
            InputObjectType = "SPE_MX";
            InputRackFunction = "RACK";
            InputIsType = EnumGroupIs.NON_ACC_RACK;

                // The aux group supplies the liquid (Condition labels it Conditioner Source) and
                // may be a tube or either port type, on a rack or on one of the listed
                // accessories.
                HasAuxGroup = EnumHasGroup.AUX;
                AuxObjectType = _STR.Cat("TUBE", "SI_PORT", "SIO_PORT");
                AuxRackFunction = _STR.Cat("RACK", "ACC");
                AuxIsType = EnumGroupIs.ACCESSORY;
                AuxAccessories = _STR.Cat("7713", "7723");

            HasOutputGroup = EnumHasGroup.DISPENSE;
            OutputGroupID = "Dispense To Tube";
            OutputObjectType = _STR.Cat("TUBE", "INTERFACE");
            OutputRackFunction = _STR.Cat("RACK", "ACC");
            OutputIsType = EnumGroupIs.BOTH;
            OutputAccessories = "7712";
        }

        /// <summary>
        /// If the flow switch is absent, SubtoolClassID_Aspirate and
        /// CommandBase.SubToolClassID_ASPIRATE keep whatever they held before, while the dispense
        /// class is always set below.
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            // Reset subtool selected from ui
            CommandBase.TaskSubToolClass = null;

            // Set Cartridge aspirate over ride based on bidirectional flow selection. Prime already forces bidirectional flow.
            if (Variables.Contains(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow))
            {
                // Only the exact string "ON" selects this branch; "OFF" or any other text,
                // including a different letter case, falls to the else branch.
                if (Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value == "ON")
                {
                    this.SubtoolClassID_Aspirate = "0801"; // TASK_ID_SPE_MICRO_CARTRIDGE_BIDIRECTIONAL;
                    // Copying the choice into CommandBase lets code outside this task read the
                    // same aspirate class.
                    CommandBase.SubToolClassID_ASPIRATE = this.SubtoolClassID_Aspirate;
                    Console.WriteLine("SPEmx Bidirectional Setting:: " +
                    Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value
                    + "  --- Cartridge Aspirate: " + this.SubtoolClassID_Aspirate);
                }
                else
                {
                    this.SubtoolClassID_Aspirate = "0702"; // TASK_ID_SPE_MICRO_CARTRIDGE_UNIDIRECTIONAL;
                    CommandBase.SubToolClassID_ASPIRATE = this.SubtoolClassID_Aspirate;
                    Console.WriteLine("SPEmx Bidirectional Setting:: " +
                    Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value
                    + "  --- Cartridge Aspirate: " + this.SubtoolClassID_Aspirate);
                }
            }
            this.SubtoolClassID_Dispense = "0801";// TASK_ID_SPE_MICRO_CARTRIDGE_BIDIRECTIONAL;

                // Both an aspirate and a dispense step run, unlike the Dry task, which uses
                // FromAir.
                this.AspirateDispenseType = TaskData.AspDispType.AspiratesAndDispenses;
        }

        /// <summary>
        /// Reconciles groups and variable visibility with the current settings; any exception is
        /// passed to Error rather than propagated.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                // This exit covers a list left empty, for example when LoadVariables stopped
                // because no task tool was found.
                if (Variables == null || Variables.Count == 0)
                    return;

                if (Variables.Contains(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow) && Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value == "ON")           // show flow mode for SPEmx
                    base.DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_BIDIRECTIONAL;
                else
                    base.DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;

                    AdjustMSInterfaceVariables();
                    ShowVariable(EnumVarName.AIRGAP.ToString(), Variables, isAirGapCompatible);
                    ShowVariable(EnumVarName.ELUTION_CYCLES.ToString(), Variables, isSequentialTask);

                // Only the first and last tasks that share the tool change the input group; a task
                // between them keeps the ID and accessories it already had.
                if (IsFirstCommonToolTask)
                {
                    InputGroupID = "SPEmx Cartridge";
                    InputAccessories = "";
                }
                else if (IsLastCommonToolTask)
                {
                    InputGroupID = "Used SPEmx Cartridge";
                    InputAccessories = "7719";
                }

                // These literals must match the entries a derived LoadVariables puts in
                // DispenseOptions. Condition offers TO WASTE TUBE; its TO WASH STATION and IN RACK
                // choices fall to the final else, which restores the DISPENSE group and clears the
                // quantity rule.
                if (this.Variables["DispenseOptions"].StringValue == "TO WASTE TUBE")
                {
                    HasOutputGroup = EnumHasGroup.AUX;
                    OutputGroupID = "Dispense Waste Tube";
                    TaskQtyValidation = "O=HI";
                }
                else if (this.Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    HasOutputGroup = EnumHasGroup.AUX;
                    OutputGroupID = "Waste Collect Tube";
                    TaskQtyValidation = "O=CI";
                }
                else
                {
                    HasOutputGroup = EnumHasGroup.DISPENSE;
                    TaskQtyValidation = "";
                }
                // The liquid-height option is offered only when the dispense goes to a waste or
                // collect tube.
                if (this.Variables["DispenseOptions"].StringValue == "TO WASTE TUBE" || this.Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    this.Variables[EnumVarName.CALCULATE_LIQUID_HEIGHT].IsHidden = false;
                }
                else
                {
                    this.Variables[EnumVarName.CALCULATE_LIQUID_HEIGHT].IsHidden = true;
                }

                // Hidden by default. It is shown only when the output's current rack is an
                // EPPENDORF type; otherwise its value is forced to NEVER. With no output group
                // set, it stays hidden and keeps its value.
                if (Variables.Contains(EnumVarName.KEEP_SUPERNATANT))
                {
                    Variables[EnumVarName.KEEP_SUPERNATANT].IsHidden = true;
                    if (OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.CurrentRack.IsType("EPPENDORF"))
                            Variables[EnumVarName.KEEP_SUPERNATANT].IsHidden = false;
                        else
                            Variables[EnumVarName.KEEP_SUPERNATANT].Value = "NEVER";
                    }
                }

                // The task-specific wash and dispense-position adjustments run first, then the
                // shared AdjustTask pass, and the single-aliquot check comes last.
                AdjustWashVariables();
                AdjustDispensePositionVariable();

                AdjustTask.Variables(this, this.BaseClass);

                AdjustSingleAliquotVariable();

            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }

        }

        /// <summary>
        /// Wash receives the aspirate class picked in SetUpTaskSpecificVars, so it follows the flow
        /// direction chosen for the run.
        /// </summary>
        public override void Wash()
        {


            SPEmx_Common.Wash(this, SubtoolClassID_Aspirate);


        }

        /// <summary>
        /// An installed needle station is required: without one the method returns
        /// Cancel_LHTypeError before any tube tops are set.
        /// </summary>
        public override TaskCompletion SetDeckGroupTubeTops()
        {
            Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION");
            if (Rack_Info.AccNeedleStation == string.Empty)
            {
                return TaskCompletion.Cancel_LHTypeError;

            }

            if (InputDeckGroup != null) Commands.TubeCommands.Instance.SetTubeTop(InputDeckGroup);
            if (AuxDeckGroup != null) Commands.TubeCommands.Instance.SetTubeTop(AuxDeckGroup);
            if (OutputDeckGroup != null) Commands.TubeCommands.Instance.SetTubeTop(OutputDeckGroup);

            // The height check is skipped when AspiratePos equals -1000, in a fake run, and in
            // demo mode.
            if (AspiratePos != -1000f && ProcessMode != EnumProcessMode.FAKE_RUN)
            {
                // If the aspirate position is above the aux rack's object height, the workflow is
                // paused, a warning is shown and the workflow is stopped. The method still returns
                // Success afterwards.
                if (!Mode.IsDemo && AuxDeckGroup.CurrentRack.ObjHeight < AspiratePos)
                {
                    CommandBase.Paused = true;
                    Graphic(EnumGraphicCommandID.DISPLAY_USER_WARNING, "Needle position for aspirating the supernatant exceeds the height of the tube." + Environment.NewLine + "Workflow execution will be aborted");
                    CommandBase.StopWorkflow("Incorrect setting for needle aspirate position");
                }
            }

            return TaskCompletion.Success;
        }


        /// <summary>
        /// Hands the aux source, the cartridge group and the chosen aspirate class to LH_SPEed.
        /// </summary>
        public override void ManageAspirateSubtool()
        {
          
                Commands.LH_SPEed.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        public override bool IsBulkAspirationAllowed()
        {
            return true;
        }

        /// <summary>
        /// Priming happens only in unidirectional mode. If the switch is missing or equals "ON",
        /// the &amp;&amp; short-circuits, SPEmx_Common.Prime is never called and false is returned.
        /// Otherwise the helper's result is returned.
        /// </summary>
        public override bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            return (Variables.Contains(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow) && Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value != "ON" && SPEmx_Common.Prime(this, refillingSyringe, getPrimeStatusOnly));
        }

        /// <summary>
        /// Pre-dispense and dispense use the same helper and differ only in the method or option
        /// passed.
        /// </summary>
        public override void ManagePreDispenseSubtool()
        {
            SPEmx_Common.ManageDispenseSubTool(this, PreDispenseMethod);
        }

        public override void ManageDispenseSubtool()
        {
            SPEmx_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        /// <summary>
        /// The incoming aspirateVolume is always replaced. In REWORK mode a single-entry list
        /// applies to every step: with [250] and nextIndex 3 the result is 250. Otherwise nextIndex
        /// selects the entry and must be inside the array: with [100, 200] and nextIndex 1 the
        /// result is 200.
        /// </summary>
        public override void DetermineAspirateVolume(ref float aspirateVolume, int nextIndex)
        {
           float[] aspVolumes = AspirateVolumes;

            if (ProcessMode == EnumProcessMode.REWORK)
                aspirateVolume = (aspVolumes.Length == 1) ? aspVolumes[0] : aspirateVolume = aspVolumes[nextIndex];
            else
                aspirateVolume = aspVolumes[nextIndex];

        }

         /// <summary>
         /// GroupNo is shown one-based, and TaskNo becomes a letter as (char)(TaskNo + 1 + 64), so
         /// TaskNo 0 gives A. With GroupNo 1 and TaskNo 2 the text reads "Repeat task 2A to 2C". A
         /// task that is neither ENDING nor last in its group adds no description.
         /// </summary>
         public override void FinalDescription()
        {
            
            if ( base.TaskType == EnumTaskType.ENDING)
                Description(String.Format("/endtask/[Repeat task {0} for all the selected/used {1}s in Group {2}]",
                  (GroupNo + 1), InputGroupID, InputGroupIndex));
            else
                if (IsLastTaskInGroup)  //Previously Used
                Description(String.Format("/endtask/[Repeat task {0}A to {0}{1} for all the selected/used {2}s in Group {3}]",
                   (GroupNo + 1), (char)(TaskNo + 1 + 64), InputGroupID, InputGroupIndex));


        }

        public override TaskCompletion ProcessEndOfTask(string washType = "")
        {
            

            return EndOfTask.ProcessEndOfTask_SPEmx(this, EndingGroup, washType);


        }

        /// <summary>
        /// Every path rethrows. The needle-blockage message passes through as the same exception.
        /// An aborted exception is wrapped with its message unchanged. Any other exception is
        /// wrapped with a "[TASK:] Name|message" prefix. The two wrapped cases keep the original as
        /// InnerException.
        /// </summary>
        public override void HandleException(Exception ex)
        {

            if (ex.Message.Contains("[SAMPLER:]Dispense Failed - Possible needle blockage"))
                throw ex;

            if (ExceptionHandler.IsAbortedException(ex.Message))
                throw new Exception(ex.Message, ex);

            throw new Exception(String.Format("[TASK:] {0}|{1}", this.Name, ex.Message), ex);
        }

        /// <summary>
        /// Parking is done through ReplaceSPEed on the cartridge group, and its completion code is
        /// returned unchanged.
        /// </summary>
        public override CompletionCode ParkCartridge()
        {
            return SPEmx_Common.ReplaceSPEed(SPECartridgeGroup);

        }

      

    }
}
