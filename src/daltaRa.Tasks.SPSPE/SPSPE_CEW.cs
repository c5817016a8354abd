/*
 * Configures a spSPE cartridge task that aspirates from an optional auxiliary tube or port and
 * dispenses to tubes, a wash station, a waste or collect tube, or into the rack; SPSPE_Condition
 * derives from it. The constructor fixes which tools and deck groups the task accepts.
 * AdjustVariables then reshapes the visible variables and the output-group rules from three
 * things: the current tool, the chosen dispense option and the task's place in a common-tool
 * sequence. Most run-time steps are handed to SPSPE_Common, LH_Luer and EndOfTask, with this task
 * passed as context. These steps are washing, priming, subtool handling, cartridge parking and
 * end-of-task.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPSPE;

using _STR = daltaRa.Common._STR;
using VarName = daltaRa.Common.EnumVarName;
using static daltaRa.Common.TaskData;

namespace daltaRa.Tasks.SPE_Base
{
    /// <summary>
    /// Shared settings and behaviour for spSPE tasks that take a syringe or Xtender tool; a
    /// subclass only needs to add its identity and variable loading.
    /// </summary>
    public class SPSPE_CEW : Base_SPE_CEW
    {
        #region Constructor
        /// <summary>
        /// Only assigns configuration fields. InputAccessories is not set here; AdjustVariables
        /// assigns it for the first and last task of a common-tool sequence.
        /// </summary>
        public SPSPE_CEW()
            : base()
        {
            // Task Type Options
            EditTaskType = EnumTaskType.CommonTool;
            CommonTool = true;
            TaskFunction = LHFunction.SPE_TOOL;
            // Both syringe and Xtender tools are accepted. With the Xtender dispenser procedure,
            // AdjustVariables hides the tube-top and dispense-option variables.
            ToolType_Options = new List<ToolData.EnumToolType> { ToolData.EnumToolType.Syringe, ToolData.EnumToolType.Xtender };

            // Input Group
            HasInputGroup = EnumHasGroup.Always;
            InputGroupID = "spSPE Cartridge";
            InputGroupDesc = "spSPE cartridges";
            InputObjectType = "SPE RACK";
            InputRackFunction = "RACK";
            InputIsType = EnumGroupIs.Rack;

            // Edit Control Options
            EditControl_Options = new List<EditControl> { TaskData.EditControl.Volume, TaskData.EditControl.Syringe };

            // Aux Group
            HasAuxGroup = EnumHasGroup.Optional;
            // Several allowed object types, rack functions and accessories are combined into one
            // setting each with _STR.Cat.
            AuxObjectType = _STR.Cat("TUBE", "LI_PORT");
            AuxRackFunction = _STR.Cat("RACK", "ACC");
            AuxIsType = EnumGroupIs.Tube;
            AuxAccessories = _STR.Cat("7723", "7713");

            // Output Group
            HasOutputGroup = EnumHasGroup.OS;
            // These output-group values are defaults; AdjustVariables overrides them when
            // DispenseOptions selects a waste or collect tube.
            OutputGroupID = "Dispense To Tube";
            OutputObjectType = _STR.Cat("TUBE", "LO_PORT", "INTERFACE");
            OutputRackFunction = _STR.Cat("RACK", "ACC");
            OutputIsType = EnumGroupIs.TubeOrRack;
            OutputAccessories = "7712";
        }
        #endregion Constructor

        #region Public Methods

        /// <summary>
        /// Sets the aspirate and dispense subtool classes. FromSPE here contrasts with the FromAir
        /// used by SPSPE_Dry, which has no liquid source.
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            SubtoolClassID_Aspirate = "0701";
            SubtoolClassID_Dispense = "0909";
            AspirateDispenseType = AspDispType.FromSPE;
        }

        /// <summary>
        /// Rebuilds variable visibility, values and output-group rules after an edit. Order
        /// matters: AdjustTask.Variables runs between the two needle-length adjustments, so the
        /// DispenseOptions restriction is applied after it.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                // There is nothing to adjust until LoadVariables has filled the collection.
                if (Variables == null || Variables.Count == 0) return;

                // Only with an Xtender tool under the XT_Dispenser_BaseProcedure base class are
                // the tube-top and dispense options hidden, and the pre-dispense target is derived
                // rather than chosen.
                if (CommandBase.TaskTool != null && CommandBase.TaskTool.ToolClass.ToolType == ToolData.EnumToolType.Xtender && BaseClass == "XT_Dispenser_BaseProcedure")
                {
                    Variables[VarName.TubeTop].IsHidden = true;
                    Variables[VarName.PreDispenseTubeTop].IsHidden = true;
                    Variables[VarName.DispenseOptions].IsHidden = true;

                    // Example: KeepPurgeToWaste "WASTE STATION" gives "TO WASTE"; any other value
                    // gives "TO TUBE (First to Waste)".
                    if (Variables[VarName.KeepPurgeToWaste].Value == "WASTE STATION")
                        Variables[VarName.PreDispenseTubeTop].Value = "TO WASTE";
                    else
                        Variables[VarName.PreDispenseTubeTop].Value = "TO TUBE (First to Waste)";

                    Variables[VarName.KeepPurgeToWaste].Label = "Dispense Purge volume to";
                }

                // Runs before AdjustPreDispenseVariables, so the pre-dispense variables are
                // adjusted with the needle-length restriction already in place.
                SPSPE_Common.AdjustDispenseOptionsBySPENeedleLength(this, VarName.PreDispenseMethod, "TO WASH STATION");

                // Pre-Dispense
                AdjustPreDispenseVariables();

                // Microserve Interface
                AdjustMSInterfaceVariables();

                // The air-gap and sequential-head variables are shown only when the matching flag
                // is true.
                ShowVariable(VarName.DispenserAirGap.ToString(), Variables, isAirGapCompatible);
                ShowVariable(VarName.SequentialHead.ToString(), Variables, isSequentialTask);

                // A task that is neither first nor last in the common-tool sequence keeps its
                // current input group ID and accessories.
                if (IsFirstCommonToolTask)
                {
                    InputGroupID = "spSPE Cartridge";
                    InputAccessories = "";
                }
                else if (IsLastCommonToolTask)
                {
                    InputGroupID = "Used spSPE Cartridge";
                    InputAccessories = "7719";
                }

                // Waste-tube and collect-tube dispensing make the output group optional and set a
                // quantity-validation rule. Any other option restores the default output group and
                // clears the rule.
                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE")
                {
                    HasOutputGroup = EnumHasGroup.Optional;
                    OutputGroupID = "Dispense Waste Tube";
                    TaskQtyValidation = "O=HI";
                }
                else if (Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    HasOutputGroup = EnumHasGroup.Optional;
                    OutputGroupID = "Waste Collect Tube";
                    TaskQtyValidation = "O=CI";
                }
                else
                {
                    HasOutputGroup = EnumHasGroup.OS;
                    TaskQtyValidation = "";
                }

                // The waste tube dispense position applies only to the two tube-based dispense
                // options.
                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE" || Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                    Variables[VarName.WasteTubeDispensePos].IsHidden = false;
                else
                    Variables[VarName.WasteTubeDispensePos].IsHidden = true;

                // PutOnEppendorf starts hidden. It is shown only when the output group's current
                // rack is Eppendorf-type; otherwise its value is forced to "NEVER". With no output
                // group it stays hidden and keeps its value.
                if (Variables.Contains(VarName.PutOnEppendorf))  // spSPE CEW | spSPE Wash Cleanup
                {
                	Variables[VarName.PutOnEppendorf].IsHidden = true;    
                    if (OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.CurrentRack.IsType("EPPENDORF", -1, true)) Variables[VarName.PutOnEppendorf].IsHidden = false;
                        else Variables[VarName.PutOnEppendorf].Value = "NEVER";
                    }
                }

                AdjustTask.Variables(this, BaseClass);
                SPSPE_Common.AdjustDispenseOptionsBySPENeedleLength(this, VarName.DispenseOptions, "TO WASH STATION");
                AdjustDispensePositionVariable();

                AdjustSingleAliquotVariable();
            }
            catch (Exception ex)
            {
                // Any exception stops the remaining adjustments and is reported through Error with
                // only its message.
                Error(ex.Message);
            }
        }

        public override void Wash()
        {
            SPSPE_Common.Wash(this);
        }

        /// <summary>
        /// Requires an installed needle station: an empty lookup returns
        /// TaskCompletion.AccNeedleStation before any tube top is set. Otherwise tube tops are set
        /// on each group that exists.
        /// </summary>
        public override TaskCompletion SetDeckGroupTubeTops()
        {
            Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType(OBJTYPE.NEEDLE_STATION);
            if (Rack_Info.AccNeedleStation == string.Empty) return TaskCompletion.AccNeedleStation;

            if (InputDeckGroup != null) TubeCommands.Instance.SetTubeTop(InputDeckGroup, false);
            if (AuxDeckGroup != null) TubeCommands.Instance.SetTubeTop(AuxDeckGroup, false);
            if (OutputDeckGroup != null) TubeCommands.Instance.SetTubeTop(OutputDeckGroup, false);

            // This check runs outside simulation and demo and when AspiratePos differs from -1000.
            // An aspirate position above the aux rack's object height pauses, asks for
            // confirmation and stops the workflow. Example: ObjHeight 40 with AspiratePos 45 stops
            // the run, yet the method still returns Successful.
            if (AspiratePos != -1000f && ProcessMode != EnumProcessMode.Simulation && !Mode.IsDemo && AuxDeckGroup != null && AuxDeckGroup.CurrentRack.ObjHeight < AspiratePos)
            {
                CommandBase.Paused = true;
                Graphic( EnumGraphicCommandID.ConfirmMessage, new string[] { String.Format("Needle position for aspirating the supernatant exceeds the height of the tube.{0}Workflow execution will be aborted", Environment.NewLine) });
                CommandBase.StopWorkflow("Incorrect setting for needle aspirate position");
            }

            return TaskCompletion.Successful;
        }

        public override void ManageAspirateSubtool()
        {
            LH_Luer.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        /// <summary>
        /// Bulk aspiration is always allowed for this task.
        /// </summary>
        public override bool IsBulkAspirationAllowed()
        {
            return true;
        }

        /// <summary>
        /// Priming is delegated; getPrimeStatusOnly is passed through unchanged.
        /// </summary>
        public override bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            return SPSPE_Common.Prime(this, refillingSyringe, getPrimeStatusOnly);
        }

        /// <summary>
        /// Pre-dispense and main dispense share one helper and differ only in the option passed:
        /// PreDispenseMethod here, DispenseOption below.
        /// </summary>
        public override void ManagePreDispenseSubtool()
        {
            SPSPE_Common.ManageDispenseSubTool(this, PreDispenseMethod);
        }

        public override void ManageDispenseSubtool()
        {
            SPSPE_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        /// <summary>
        /// In Validation mode, a single-entry AspirateVolumes is reused for every index; otherwise
        /// the entry at nextIndex is taken. Example: {200} with nextIndex 3 gives 200 in
        /// validation, while other modes need an entry at index 3.
        /// </summary>
        public override void DetermineAspirateVolume(ref float aspirateVolume, int nextIndex)
        {
            float[] volumes = AspirateVolumes;
            if (ProcessMode == EnumProcessMode.Validation)
            {
                aspirateVolume = volumes.Length == 1 ? volumes[0] : volumes[nextIndex];
            }
            else 
            {
                aspirateVolume = volumes[nextIndex];
            }
        }

        /// <summary>
        /// A Single task describes one repeat; otherwise only the last task of the group writes a
        /// range whose letter comes from TaskNo. Example: GroupNo 1 and TaskNo 2 give "Repeat task
        /// 2A to 2C", since 2+1+64 is 67, which is 'C'.
        /// </summary>
        public override void FinalDescription()
        {
            if (TaskType == EnumTaskType.Single)
                Description(String.Format("/endtask/[Repeat task {0} for all the selected/used {1}s in Group {2}]", GroupNo + 1, InputGroupID, InputGroupIndex));
            else if (IsLastTaskInGroup)
                Description(String.Format("/endtask/[Repeat task {0}A to {0}{1} for all the selected/used {2}s in Group {3}]", GroupNo + 1, (char)(TaskNo + 1 + 64), InputGroupID, InputGroupIndex));
        }

        /// <summary>
        /// Ends the task on EndingGroup, whereas SPSPE_Elute passes SPECartridgeGroup; washType is
        /// not used.
        /// </summary>
        public override TaskCompletion ProcessEndOfTask(String washType = "")
        {
            return EndOfTask.ProcessEndOfTask_SPE(this, EndingGroup);
        }

        /// <summary>
        /// Every branch throws. A needle-blockage error is rethrown as is, and an aborted error is
        /// wrapped with its message unchanged. Anything else is wrapped with a "[TASK:]
        /// name|message" prefix.
        /// </summary>
        public override void HandleException(Exception ex)
        {
            if (ex.Message.Contains("Possible needle blockage"))
            {
                throw ex;
            }
            else if (ExceptionHandler.IsAbortedException(ex.Message))
            {
                throw new Exception(ex.Message, ex);
            }
            else
            {
                throw new Exception(string.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
            }
        }

        public override CompletionCode ParkCartridge()
        {
            return SPSPE_Common.ParkSPSPECartridge(this);
        }
        #endregion Public Methods


    }//End of class
}
