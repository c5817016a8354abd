/*
 * Defines the spSPE elution task. It aspirates eluent from an optional source and dispenses it to
 * an eluted sample tube or interface, with optional pre-dispense to the wash station, the source
 * tube or the rack. The constructor fixes the groups and a quantity-validation rule, and
 * LoadVariables builds the tool-specific variable set. AdjustVariables reshapes visibility by the
 * task's place in the tool sequence and the output type. Validation, priming, washing, subtool
 * handling and parking reuse the shared spSPE helpers. End-of-task closes on the cartridge group
 * rather than the ending group.
 */
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;
using daltaRa.Tasks.SPE_Base;
using daltaRa.Tasks.SPSPE;
using System;
using VarName = daltaRa.Common.EnumVarName;
using static daltaRa.Common.TaskData;

namespace daltaRa.Tasks.SPE_Base
{
    [wfTaskAttribute]
    public class SPSPE_Elute : Base_SPE_Elute
    {
        public SPSPE_Elute()
            : base()
        {
			// Task Info
			BitmapName = "";
            TaskID = "TKD304";
            BaseName = "spSPE Elute";
            SortOrder = gTaskSortOrder.SPSPE_ELUTE;
            IsVisible = true;

            // Task Type Options
            EditTaskType = EnumTaskType.CommonTool;
            CommonTool = true;
            TaskFunction = LHFunction.SPE_TOOL;
			ToolType_Options = new System.Collections.Generic.List<ToolData.EnumToolType> { ToolData.EnumToolType.Syringe };

            // Input Group
            HasInputGroup = EnumHasGroup.Always;
            InputGroupID = "spSPE Cartridge";
            InputGroupDesc = "spSPE cartridges";
            InputObjectType = "SPE RACK";
            InputRackFunction = "RACK";
            // InputAccessories starts at "7719"; AdjustVariables clears it for the first
            // common-tool task and sets it again for the last.
            InputAccessories = "7719";
            InputIsType = EnumGroupIs.Rack;

            // Aux Group
            HasAuxGroup = EnumHasGroup.Optional;
            AuxGroupID = "Eluent Source";
            AuxObjectType = _STR.Cat("TUBE", "LI_PORT");
            AuxRackFunction = "RACK";
            AuxIsType = EnumGroupIs.Tube;
            AuxAccessories = "7723";

            // Output Group
            HasOutputGroup = EnumHasGroup.Optional;
            OutputGroupID = "Eluted Sample Tube";
            OutputGroupDesc = "Eluted sample group";
            OutputObjectType = _STR.Cat("TUBE", "INTERFACE");
            OutputRackFunction = _STR.Cat("RACK", "INTERFACE");
            OutputIsType = EnumGroupIs.TubeOrRack;
            OutputAccessories = "7712";

            // Unlike in SPSPE_CEW, the quantity-validation rule is fixed here and AdjustVariables
            // does not change it.
            TaskQtyValidation = "O=CI:S=O";
        }

        /// <summary>
        /// DispenseOptions is cleared, so the Xtender branch adds only the diluent volume and the
        /// dispenser procedure variables. For a syringe, LoadTaskGeneralVariables receives false
        /// where Condition and Dry pass true, and the pre-dispense variables offer three targets. A
        /// missing tool returns before anything is added.
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Eluting";
                DispenseOptions = string.Empty;

                CheckTool();
                if (CommandBase.TaskTool == null) return;

                CommandBase.TaskSubToolClass = null;
                LoadToolVariables();
                
                if (CommandBase.TaskTool.ToolClass.ToolType == ToolData.EnumToolType.Xtender)
                {
                    Variables.Add(new wfTaskVariable(VarName.DiluterVolume, EnumDataType.IntegerNumber, "Diluent Volume", 1, CommandBase.TaskTool.ToolClass.MaxVolume, 0, "µL", 0.0M, true));

                    if (DispenseOptions != String.Empty)
                    {
                        Variables.Add(new wfTaskVariable(VarName.DispenseOptions, EnumDataType.StringList, "Dispense options", DispenseOptions, "IN RACK", "", 3.2M, false));
                        Variables.Add(new wfTaskVariable(VarName.DrainRackOptions, EnumDataType.StringList, "Drain Rack Using", DrainRackOptions, "TRAY PUMP", "", 3.2M, false));
                    }
                    XT_Dispenser_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool);
                }
                else
                {
                    LoadTaskGeneralVariables(false);
                    SPSPE_Common.LoadTaskWashAndRinseVariables(this);
                    SPSPE_Common.LoadTaskPiercerWashVariables(this);
                    SPSPE_Common.LoadTaskPrimeVariables(this);
                    LoadTaskAdvancedVariables(6.0M);
                    LoadTaskPreDispenseVariables(6.0M, "TO WASH STATION|TO SOURCE TUBE|IN RACK");
                    m_sourceVerbPast = "Eluted";
                }
            }
            catch (DbException ex)
            {
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }

        /// <summary>
        /// Keeps the SPSPE_CEW order: pre-dispense choices are limited by needle length before
        /// AdjustPreDispenseVariables, and DispenseOptions after AdjustTask.Variables. There is no
        /// Xtender branch and no output-group switching.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                if (Variables == null || Variables.Count == 0) return;

                SPSPE_Common.AdjustDispenseOptionsBySPENeedleLength(this, VarName.PreDispenseMethod, "TO WASH STATION");

                // Pre-Dispense
                AdjustPreDispenseVariables();

                // Microserve Interface
                AdjustMSInterfaceVariables();

                ShowVariable(VarName.DispenserAirGap.ToString(), Variables, isAirGapCompatible);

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

                // Hidden only when the output group is an accessory; shown when there is no output
                // group.
                if (Variables.Contains(VarName.WasteTubeDispensePos))  // spSPE Elute
                {
                    if (OutputDeckGroup != null && OutputDeckGroup.IsAccessory) Variables[VarName.WasteTubeDispensePos].IsHidden = true;
                    else Variables[VarName.WasteTubeDispensePos].IsHidden = false;
                }

                // Unlike SPSPE_CEW, the Eppendorf check is made on the output group itself rather
                // than on its current rack. With no output group, the variable stays hidden and
                // keeps its value.
                if (Variables.Contains(VarName.PutOnEppendorf))  // spSPE | spSPE Wash Cleanup
                {
                	Variables[VarName.PutOnEppendorf].IsHidden = true;    
                    if (OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.IsType("EPPENDORF", -1, true)) Variables[VarName.PutOnEppendorf].IsHidden = false;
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
                // Any exception ends the remaining adjustments and is reported by its message
                // only.
                Error(ex.Message);
            }
        }

        /// <summary>
        /// Besides the subtool classes and the FromSPE type, sets the liquid identity for this
        /// step.
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            SubtoolClassID_Aspirate = "0701";
            SubtoolClassID_Dispense = "0909";

            CommandBase.LiquidID = "spSPE Eluting liquid";
            AspirateDispenseType = AspDispType.FromSPE;
        }

        /// <summary>
        /// Same check as SPSPE_Dry: the cartridge-type message needs an addition source, an
        /// unskipped aux group and no installed subtool on the input rack. The result is Successful
        /// regardless.
        /// </summary>
        public override TaskCompletion Validate()
        {
            SetSourceAndTarget(EnumGroupType.InputGroup, EnumGroupType.FillerGroup);

            if (AdditionSourceIndex > -1 && UnSkippedGroupIndex(EnumGroupType.AuxGroup) > -1 && InputDeckGroup.CurrentRack.InstalledSubTool == String.Empty)
                Validate("<point>Select a spSPE Cartridge type for this task");
            return TaskCompletion.Successful;
        }

        /// <summary>
        /// Executes only during estimation, with an indexed output group and an unskipped filler
        /// group, and marks the task Completed; otherwise it returns Skipped.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (ProcessMode == EnumProcessMode.Estimation && OutputDeckGroup != null && OutputDeckGroup.GroupIndex > -1 &&
				UnSkippedGroupIndex(EnumGroupType.FillerGroup) > -1)
            {
                TaskCompletion taskCompletion = this.Execute();
                Completed = true;
                return taskCompletion;
            }
            return TaskCompletion.Skipped;
        }

        public override void Wash()
        {
            SPSPE_Common.Wash(this);
        }

        public override void ManageAspirateSubtool()
        {
            LH_Luer.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        public override bool IsBulkAspirationAllowed()
        {
            return true;
        }

        /// <summary>
        /// Priming goes to the shared helper, with getPrimeStatusOnly passed through.
        /// </summary>
        public override bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            return SPSPE_Common.Prime(this, refillingSyringe, getPrimeStatusOnly);
        }
        /// <summary>
        /// Pre-dispense uses PreDispenseMethod and the main dispense uses DispenseOption, both
        /// through one helper.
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
        /// Closes the task on SPECartridgeGroup, where the other spSPE tasks use EndingGroup;
        /// washType is ignored.
        /// </summary>
        public override TaskCompletion ProcessEndOfTask(String washType = "")
        {
            return EndOfTask.ProcessEndOfTask_SPE(this, SPECartridgeGroup);
        }

        /// <summary>
        /// Every path throws; only errors that are neither a needle blockage nor an abort gain the
        /// "[TASK:] name|message" prefix.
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
    }//End of class
}
