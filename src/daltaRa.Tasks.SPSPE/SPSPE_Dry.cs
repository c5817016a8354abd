/*
 * Defines the spSPE drying task, which has no auxiliary source and aspirates from air. It
 * dispenses to a tube, the wash station, a waste or collect tube, or into the rack. It accepts
 * only a syringe tool and, for that tool, loads just general and advanced variables. Validate
 * checks the cartridge type, and ExecuteValidation runs the task only during estimation. Dispense
 * subtool handling, end-of-task and cartridge parking go to the same shared helpers as the other
 * spSPE tasks.
 */
using System;

using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;
using daltaRa.Tasks.SPSPE;

using VarName = daltaRa.Common.EnumVarName;
using static daltaRa.Common.TaskData;

namespace daltaRa.Tasks.SPE_Base
{
    [wfTaskAttribute]
    public class SPSPE_Dry : Base_SPE_Dry
    {
        public SPSPE_Dry()
            : base()
        {
			// Task Info
			BitmapName = "";
            TaskID = "TKD305";
            BaseName = "spSPE Dry";
            SortOrder = gTaskSortOrder.SPSPE_DRY;
            IsVisible = true;

            // Task Type Options
            EditTaskType = EnumTaskType.CommonTool;
            CommonTool = true;
            ToolType_Options = new System.Collections.Generic.List<ToolData.EnumToolType> { ToolData.EnumToolType.Syringe };

            // Input Group
            HasInputGroup = EnumHasGroup.Always;
            InputGroupID = "spSPE Cartridge";
            InputGroupDesc = "spSPE cartridges";
            InputObjectType = "SPE RACK";
            InputRackFunction = "RACK";
            InputIsType = EnumGroupIs.Rack;

            // Aux Group
            HasAuxGroup = EnumHasGroup.Never;

            // Output Group
            HasOutputGroup = EnumHasGroup.OS;
            OutputGroupID = "Dispense To Tube";
            OutputGroupDesc = "Air-Dry dispense group";
            OutputObjectType = "TUBE";
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.TubeOrRack;
            OutputAccessories = "";

        }

        #region Public Methods

        /// <summary>
        /// The four dispense choices are set before the tool check so the Xtender branch can offer
        /// them; a missing tool returns with no variables. For a syringe, LiquidID becomes "Drying
        /// air", built from SPEStep.
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Drying";
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|TO COLLECT TUBES|IN RACK";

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
                    LoadTaskGeneralVariables(true);
                    LoadTaskAdvancedVariables(6.0M);

                    m_sourceVerbPast = "Dried";
                    CommandBase.LiquidID = SPEStep + " air";
                }
            }
            catch (DbException ex)
            {
                // Only database and workflow exceptions are reported; others propagate.
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }

        /// <summary>
        /// Does less than SPSPE_CEW: there are no pre-dispense, interface or output-group rules. As
        /// there, the needle-length restriction on DispenseOptions runs after AdjustTask.Variables.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                if (Variables == null || Variables.Count == 0) return;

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

                // The waste tube position is hidden only when the output group is an accessory;
                // with no output group it is shown.
                if (Variables.Contains(VarName.WasteTubeDispensePos))  // spSPE Dry
                {
                    if (OutputDeckGroup != null && OutputDeckGroup.IsAccessory) Variables[VarName.WasteTubeDispensePos].IsHidden = true;
                    else Variables[VarName.WasteTubeDispensePos].IsHidden = false;
                }

                AdjustTask.Variables(this, BaseClass);
                SPSPE_Common.AdjustDispenseOptionsBySPENeedleLength(this, VarName.DispenseOptions, "TO WASH STATION");

                AdjustDispensePositionVariable();
                AdjustSingleAliquotVariable();
            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }
        }

        /// <summary>
        /// The aspirate type is FromAir, which fits a task with no aux group.
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            SubtoolClassID_Aspirate = "0000";
            SubtoolClassID_Dispense = "0909";
            AspirateDispenseType = AspDispType.FromAir;
        }

        /// <summary>
        /// Pairs the input group with the filler group as source and target. The cartridge-type
        /// message is raised only when an addition source exists, an aux group is unskipped and the
        /// input rack has no installed subtool. The method returns Successful either way.
        /// </summary>
        public override TaskCompletion Validate()
        {
            SetSourceAndTarget(EnumGroupType.InputGroup, EnumGroupType.FillerGroup);

            if (AdditionSourceIndex > -1 && UnSkippedGroupIndex(EnumGroupType.AuxGroup) > -1 && InputDeckGroup.CurrentRack.InstalledSubTool == String.Empty)
                Validate("<point>Select a spSPE Cartridge type for this task");
            return TaskCompletion.Successful;
        }

        /// <summary>
        /// Runs the full task only in Estimation mode, with an indexed output group and an
        /// unskipped filler group, then marks it Completed. Every other case returns Skipped
        /// without executing.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (ProcessMode == EnumProcessMode.Estimation && OutputDeckGroup != null && OutputDeckGroup.GroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.FillerGroup) > -1)
            {
                TaskCompletion taskCompletion = this.Execute();
                Completed = true;
                return taskCompletion;
            }
            return TaskCompletion.Skipped;
        }

        public override void ManageAspirateSubtool()
        {
            LH_Luer.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        public override bool IsBulkAspirationAllowed()
        {
            return true;
        }

        public override void ManageDispenseSubtool()
        {
            SPSPE_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        /// <summary>
        /// Ends the task on EndingGroup; washType is ignored.
        /// </summary>
        public override TaskCompletion ProcessEndOfTask(String washType = "")
        {
            return EndOfTask.ProcessEndOfTask_SPE(this, EndingGroup);
        }

        /// <summary>
        /// Same rule as SPSPE_CEW: every path throws, and only errors that are neither a needle
        /// blockage nor an abort get the "[TASK:] name|message" prefix.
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
