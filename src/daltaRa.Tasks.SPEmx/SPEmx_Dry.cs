/*
 * Defines the SPEmx air-dry task, which works from air instead of a liquid source. It declares no
 * aux group, uses aspirate class "0000" and sets the aspirate/dispense type to FromAir.
 * LoadVariables adds a volume capped by the tool's maximum and a cycle count. AdjustVariables
 * switches the input group for the first or last common-tool task. Validate and ExecuteValidation
 * decide whether the task reports a problem or runs at all. Dispense, end-of-task handling,
 * exception rethrowing and parking go to the same SPEmx helpers that the other SPEmx tasks use.
 */
using System;
using daltaRa.Common;
using daltaRa.Database;
using static daltaRa.Data.SysData;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPEed.Common;
using daltaRa.Commands;

namespace daltaRa.Tasks.SPE_Base
{
    [daltaRa.Tasks.Common.wfTask]
    public class SPEmx_Dry : Base_SPE_Dry
    {
        /// <summary>
        /// Unlike SPEmx_CEW, the output here is a plain tube rack only, with no accessory allowed.
        /// </summary>
        public SPEmx_Dry()
        {
            BitmapName = "SPEmx Dry.bmp";
            TaskID = "TKD405";
            BaseName = "SPEmx Dry";
            SortOrder = gTaskSortOrder.SPE_MX_DRY;
            IsVisible = false; 

            EditTaskType = EnumTaskType.COMMAND;
            CommonTool = true;
            ToolType_Options.Add(ToolData.EnumToolType.SPE_MX);

            HasInputGroup = EnumHasGroup.SOURCE;
            InputGroupID = "SPEmx Cartridge";
            InputGroupDesc = "SPEmx cartridges";
            InputObjectType = "SPE_MX";
            InputRackFunction = "RACK";
            InputIsType = EnumGroupIs.NON_ACC_RACK;
         
                HasAuxGroup = EnumHasGroup.NONE;

            HasOutputGroup = EnumHasGroup.DISPENSE;
            OutputGroupID = "Dispense To Tube";
            OutputGroupDesc = "Air-Dry dispense group";
            OutputObjectType = "TUBE";
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.NON_ACC_RACK;
            OutputAccessories = "";

        }



        public override void LoadVariables()
        {

            try
            {
                // 10 is only a placeholder until the tool is known; it is replaced by the tool
                // class's MaxVolume before the volume variable is built.
                int maxVol = 10;

                CheckTool();

                if (CommandBase.TaskTool == null)
                    return;

                LoadToolVariables();
                LoadTaskGeneralVariables(true);
                LoadTaskAdvancedVariables(.06M);


                maxVol = CommandBase.TaskTool.ToolClass.MaxVolume;
                // The upper bound of the volume follows the installed tool's MaxVolume, so a
                // different tool changes the allowed range.
                base.Variables.Add(new wfTaskVariable(EnumVarName.AIR_DRY_SOLVENT_VOLUME, EnumDataType.FLOAT, "Air-Dry Volume", 1, maxVol, 0, _STR.uL, .01M)); 
                // The cycle count reuses the ELUTION_CYCLES key, so the ShowVariable call on that
                // key in AdjustVariables controls whether Air-Dry Cycles is visible.
                base.Variables.Add(new wfTaskVariable(EnumVarName.ELUTION_CYCLES, EnumDataType.INT32, "Air-Dry Cycles", 0, 50, 1, "", 2.0M)); 

                base.DisplayVariableLabel = "Solvent Volume";
                // DisplayVariableValue stores the variable's name, not its numeric value.
                base.DisplayVariableValue = EnumVarName.AIR_DRY_SOLVENT_VOLUME.ToString();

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
        /// Only visibility and the input group are adjusted here; the output group set in the
        /// constructor is never changed.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                ShowVariable(EnumVarName.AIRGAP.ToString(), Variables, isAirGapCompatible);     // Adjust variable visibility per chart
                ShowVariable(EnumVarName.ELUTION_CYCLES.ToString(), Variables, isSequentialTask);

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
            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }

        }

       

        public override void SetUpTaskSpecificVars()
        {
            // "0000" means no aspirate subtool: air is drawn, as in the spSPE air-dry task.
            this.SubtoolClassID_Aspirate = "0000";  // not aspirating in AIR-DRY procedure
            this.SubtoolClassID_Dispense = "0801";// TASK_ID_SPE_MICRO_CARTRIDGE_BIDIRECTIONAL;
            this.AspirateDispenseType = TaskData.AspDispType.FromAir;
        }

        /// <summary>
        /// The message goes to base.Validate only when an addition source and an unskipped source
        /// group exist and the cartridge rack has no installed subtool. This method returns Success
        /// in every case.
        /// </summary>
        public override TaskCompletion Validate()
        {

            SetSourceAndTarget(EnumGroupType.ADDITION_SOURCE, EnumGroupType.DISPENSE);

            if (AdditionSourceIndex > -1 && UnSkippedGroupIndex(EnumGroupType.SOURCE) > -1 && InputDeckGroup.CurrentRack.InstalledSubTool == String.Empty)
                base.Validate("<point>Select a spSPE Cartridge type for this task");
            return TaskCompletion.Success;
        }


        /// <summary>
        /// The task runs only in STANDARD mode, with an output group selected (GroupIndex above -1)
        /// and an unskipped dispense group. Completed is set after Execute returns. In every other
        /// case the method returns Skipped without running.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {

            if (ProcessMode == EnumProcessMode.STANDARD && OutputDeckGroup != null && OutputDeckGroup.GroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.DISPENSE) > -1)
            {
                TaskCompletion taskResult = Execute();
                Completed = true;

                return taskResult;
            }
            else
                return TaskCompletion.Skipped;


        }

      

       

        /// <summary>
        /// Passes the aspirate class set in SetUpTaskSpecificVars, which is "0000" for this task.
        /// </summary>
        public override void ManageAspirateSubtool()
        {

           
                Commands.LH_SPEed.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        public override bool IsBulkAspirationAllowed()
        {
            return true;
        }

       

        public override void ManageDispenseSubtool()
        {
            SPEmx_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        public override TaskCompletion ProcessEndOfTask(string washType = "")
        {
            
            return EndOfTask.ProcessEndOfTask_SPEmx(this, EndingGroup, washType);
        }


        /// <summary>
        /// Rethrows the same way as the other SPEmx tasks: a needle blockage passes through, an
        /// aborted exception is wrapped with its message unchanged, and any other exception gets
        /// the task-name prefix.
        /// </summary>
        public override void HandleException(Exception ex)
        {

            if (ex.Message.Contains("[SAMPLER:]Dispense Failed - Possible needle blockage"))
                throw ex;

            if (ExceptionHandler.IsAbortedException(ex.Message))
                throw new Exception(ex.Message, ex);

            throw new Exception(String.Format("[TASK:] {0}|{1}", this.Name, ex.Message), ex);
        }

        public override CompletionCode ParkCartridge()
        {
            return SPEmx_Common.ReplaceSPEed(SPECartridgeGroup);

        }

    }
}
