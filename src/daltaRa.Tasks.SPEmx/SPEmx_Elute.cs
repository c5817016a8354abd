/*
 * Defines the SPEmx elution task. It takes liquid from an Eluent Source aux group and delivers it
 * through the cartridge into an eluted-sample tube or interface output. It repeats the SPEmx_CEW
 * pattern on a different base class: LoadVariables builds the variables, including the
 * bidirectional switch and the pre-dispense options. AdjustVariables reshapes visibility and
 * groups. SetUpTaskSpecificVars picks the aspirate class from the switch, and that class then
 * drives Wash and ManageAspirateSubtool and decides whether Prime runs. Unlike the conditioning
 * task, TaskQtyValidation and the output group are fixed in the constructor, and a liquid ID is
 * set for the run.
 */
using System;
using daltaRa.Common;
using daltaRa.Commands;
using static daltaRa.Data.SysData;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPEed.Common;
using daltaRa.Data;

namespace daltaRa.Tasks.SPE_Base
{
    [daltaRa.Tasks.Common.wfTask]
     public class SPEmx_Elute : Base_SPE_Elute
    {
        /// <summary>
        /// AdjustVariables changes the input accessory only for the first task (to empty) or the
        /// last; a task between them keeps the 7719 accessory set here.
        /// </summary>
        public SPEmx_Elute()
        {
            BitmapName = "SPEmx Elute.bmp";
            TaskID = "TKD406";
            BaseName = "SPEmx Elute";
            SortOrder = gTaskSortOrder.SPE_MX_ELUTE;
            IsVisible = false;

            EditTaskType = EnumTaskType.COMMAND;
            CommonTool = true;
            TaskFunction = TaskData.LHFunction.TASK;
            ToolType_Options.Add(ToolData.EnumToolType.SPE_MX);

                HasInputGroup = EnumHasGroup.SOURCE;
                InputGroupID = "SPEmx Cartridge";
                InputGroupDesc = "SPEmx cartridges";
                InputObjectType = "SPE_MX";
                InputRackFunction = "RACK";
                InputAccessories = "7719";
                InputIsType = EnumGroupIs.NON_ACC_RACK;

                HasAuxGroup = EnumHasGroup.AUX;
                AuxGroupID = "Eluent Source";
                AuxObjectType = _STR.Cat("TUBE", "SI_PORT", "SIO_PORT");
                AuxRackFunction = "RACK";
                AuxIsType = EnumGroupIs.ACCESSORY;
                AuxAccessories = _STR.Cat("7713", "7723");

            HasOutputGroup = EnumHasGroup.DISPENSE;
            OutputGroupID = "Eluted Sample Tube";
            OutputGroupDesc = "Eluted sample group";
            OutputObjectType =_STR.Cat("TUBE", "INTERFACE");
            OutputRackFunction = _STR.Cat("RACK", "INTERFACE"); 
            OutputIsType = EnumGroupIs.BOTH;
            OutputAccessories = "7712";

            // This rule holds for the whole task, because AdjustVariables in this class never
            // rewrites TaskQtyValidation.
            TaskQtyValidation = "O=CI:S=O";


            SPE_CARTRIDGE_MIN_VOL = 100;
        }

        public override void LoadVariables()
        {

            try
            {
                SPEStep = "Eluting";
                // No dispense options are offered; the destination choices are given to the
                // pre-dispense variables further down instead.
                DispenseOptions=String.Empty;

                CheckTool();

                // Returning here leaves the variable list empty, which makes AdjustVariables exit
                // early.
                if (CommandBase.TaskTool == null)
                    return;

                // Preselected only while loading; SetUpTaskSpecificVars resets
                // CommandBase.TaskSubToolClass to null before the run.
                CommandBase.TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0801");

                LoadToolVariables();
                // The OFF default matches the unidirectional display value set on the next line.
                Variables.Add(new wfTaskVariable(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow, EnumDataType.BOOL, "SPEmx Bidirectional", "ON" + "|" + "OFF", "OFF", "", 3.2M));
                DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;


                LoadTaskGeneralVariables(false);
                SPEmx_Common.LoadTaskWashAndRinseVariables(this);
                SPEmx_Common.LoadTaskPiercerWashVariables(this);
                SPEmx_Common.LoadTaskPrimeVariables(this);
                LoadTaskAdvancedVariables(6.0M);

                LoadTaskPreDispenseVariables(6.0M, "TO WASH STATION" + "|" + "TO SOURCE TUBE" + "|" + "IN RACK");

                m_sourceVerbPast = "Eluted";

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

        public override void AdjustVariables()
        {

            try
            {
                if (Variables == null || Variables.Count == 0)
                    return;


                // A missing switch, or any value other than exactly "ON", shows the unidirectional
                // flow mode.
                if (Variables.Contains(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow) && Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value == "ON")           // show flow mode for SPEmx
                    base.DisplayVariableValue2 =  AppGlobals.MICRO_SPE_FLOW_MODE_BIDIRECTIONAL;
                else
                    base.DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;

                    AdjustMSInterfaceVariables();
                    AdjustPreDispenseVariables();

                    ShowVariable(EnumVarName.AIRGAP.ToString(), Variables, isAirGapCompatible);

                    // A task between the first and the last keeps the input group it already had.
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

                    // The gravity-flow option is always shown here whenever the variable exists.
                    if (Variables.Contains(EnumVarName.KEEP_SOURCE_ON_GRAVITY))
                        Variables[EnumVarName.KEEP_SOURCE_ON_GRAVITY].IsHidden = false;    // Options for  Gravity Flow filtration

                // The tip option is hidden when the output group is an accessory. It is shown for
                // a rack output and also when no output group is set.
                if (Variables.Contains(EnumVarName.KEEP_TIP))    // hide this because task assumes empty tip is required
                {
                    if (OutputDeckGroup != null && OutputDeckGroup.IsAccessory) // MSi Interface Plate
                        Variables[EnumVarName.KEEP_TIP].IsHidden = true;
                    else
                        Variables[EnumVarName.KEEP_TIP].IsHidden = false;
                }

                // Same rule as in SPEmx_CEW, except that the EPPENDORF test is made on the output
                // group itself rather than on its current rack.
                if (Variables.Contains(EnumVarName.KEEP_SUPERNATANT))
                {
                    Variables[EnumVarName.KEEP_SUPERNATANT].IsHidden = true;  // hide this because task assumes empty drip plate is required
                    if (OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.IsType("EPPENDORF"))
                            Variables[EnumVarName.KEEP_SUPERNATANT].IsHidden = false;
                        else
                            Variables[EnumVarName.KEEP_SUPERNATANT].Value = "NEVER";
                    }
                }


                // The task-specific adjustments run before the shared AdjustTask pass, and the
                // single-aliquot check comes last.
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
        /// If the switch is absent, the previous aspirate class stays in both the field and
        /// CommandBase; the dispense class and the liquid ID are always set.
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            // Reset subtool selected from ui
            CommandBase.TaskSubToolClass = null;

            // Set Cartridge aspirate over ride based on bidirectional flow selection. Prime already forces bidirectional flow.
            if(Variables.Contains(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow)) 
            {
                // Only the exact string "ON" selects the bidirectional class; any other value
                // selects "0702".
                if(Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value == "ON")
                {
                    this.SubtoolClassID_Aspirate = "0801"; // TASK_ID_SPE_MICRO_CARTRIDGE_BIDIRECTIONAL;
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
            // Unlike the conditioning task, this one also sets a liquid ID on CommandBase for the
            // run.
            CommandBase.LiquidID = "SPEmx Eluting liquid";
            this.AspirateDispenseType = TaskData.AspDispType.AspiratesAndDispenses;
        }

        public override TaskCompletion Validate()
        {
            SetSourceAndTarget(EnumGroupType.ADDITION_SOURCE, EnumGroupType.DISPENSE);

                // The missing-cartridge message is raised only when both an addition source and an
                // unskipped source exist; the method returns Success either way.
                if (AdditionSourceIndex > -1 && UnSkippedGroupIndex(EnumGroupType.SOURCE) > -1 && InputDeckGroup.CurrentRack.InstalledSubTool == String.Empty )
                    base.Validate("<point>Select a spSPE Cartridge type for this task");

            return TaskCompletion.Success;
        }


        public override TaskCompletion ExecuteValidation()
        {
            // The task runs only in STANDARD mode with a selected output and an unskipped dispense
            // group. Completed is set after Execute returns; otherwise the method returns Skipped.
            if (ProcessMode == EnumProcessMode.STANDARD && OutputDeckGroup != null && OutputDeckGroup.GroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.DISPENSE) > -1)
            {
                TaskCompletion taskResult = Execute();
                Completed = true;

                return taskResult;
            }
            else
                return TaskCompletion.Skipped;
        }

        public override void Wash()
        {
            
            // The aspirate class passed here is the one SetUpTaskSpecificVars chose from the flow
            // switch.
            SPEmx_Common.Wash(this,SubtoolClassID_Aspirate);


        }


        public override void ManageAspirateSubtool()
        {

               
                Commands.LH_SPEed.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        public override bool IsBulkAspirationAllowed()
        {
            return true;
        }
        /// <summary>
        /// If the switch is missing or equals "ON", false is returned and SPEmx_Common.Prime is
        /// never called; priming runs only in unidirectional mode.
        /// </summary>
        public override bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            return (Variables.Contains(EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow) && Variables[EnumVarName.SPE_MX_Bidirectional_Cartridge_Flow].Value != "ON" && SPEmx_Common.Prime(this, refillingSyringe, getPrimeStatusOnly));
        }

        /// <summary>
        /// Pre-dispense and dispense use the same helper, fed with PreDispenseMethod and
        /// DispenseOption respectively.
        /// </summary>
        public override void ManagePreDispenseSubtool()
        {
            SPEmx_Common.ManageDispenseSubTool(this, PreDispenseMethod);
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
        /// A needle blockage passes through as the same exception, an aborted exception is wrapped
        /// with its message unchanged, and any other exception gets the "[TASK:] Name|message"
        /// prefix.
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
