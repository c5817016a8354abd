using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.Tasks.Common;
using daltaRa.Data;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Tasks.SPEed.Common;

namespace daltaRa.Tasks.SPE_Base
{
    ///<summary>Elutes µSPEed Cartridges.
    ///</summary>
    [wfTask]
    public class SPEed_Elute : Base_SPE_Elute
    {
        public SPEed_Elute()
        {
            this.BitmapName = "µSPEed Elute.bmp";
            this.TaskID = "TKD211";
            this.BaseName = "µSPEed Elute";
            this.SortOrder = gTaskSortOrder.SPEED_ELUTE;
            this.IsVisible = true;
            this.EditTaskType = EnumTaskType.Option;
            this.CommonTool = true;
            this.TaskFunction = TaskData.LHFunction.SPE;
            this.ToolType_Options = new List<ToolData.EnumToolType>() { ToolData.EnumToolType.MULTISAMPLER };

            //define groups
            this.HasInputGroup = EnumHasGroup.Sequential_Wash;
            this.InputGroupID = "µSPEed Cartridge";
            this.InputGroupDesc = "µSPEed cartridges";
            this.InputObjectType = "SPEED";
            this.InputRackFunction = "RACK";
            this.InputAccessories = "7719";
            this.InputIsType = EnumGroupIs.SPECartridge;
            this.HasAuxGroup = EnumHasGroup.Option_Single;
            this.AuxGroupID = "Eluent Source";
            this.AuxObjectType = _STR.Cat("TUBE", "SI_PORT", "SIO_PORT");
            this.AuxRackFunction = "RACK";
            this.AuxIsType = EnumGroupIs.Tube;
            this.AuxAccessories = _STR.Cat("7713", "7723");
            this.HasOutputGroup = EnumHasGroup.Option_Single;
            this.OutputGroupID = "Eluted Sample Tube";
            this.OutputGroupDesc = "Eluted sample group";
            this.OutputObjectType = _STR.Cat("TUBE", "INTERFACE");
            this.OutputRackFunction = _STR.Cat("RACK", "INTERFACE");
            this.OutputIsType = EnumGroupIs.Tube;
            this.OutputAccessories = "7712";
            this.TaskQtyValidation = "O=CI:S=O";
            // The elute task requires at least 100 µL in the cartridge.
            this.SPE_CARTRIDGE_MIN_VOL = 100.0f;

        }

        #region Validation
        /// <summary>
        /// Loads the Task's variables from the database. Runs each time the task is instantiated for a procedure.
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                // USED IN THE 'ON TASK DEFINITION VALIDATION' TO SET THE DESCRIPTION
                SPEStep = "Eluting";
                // Elute has no dispense options, so this is cleared before loading.
                this.DispenseOptions = string.Empty;

                // LOAD THE VARIABLES NEEDED BY THE SUBTOOL USED FOR THE ASPIRATE. THIS LOADS DATA EXTRACTED FROM THE DATABASE INTO OBSERVABLE COLLECTION VARIABLES
                CheckTool();
                if (TaskTool == null) return;
                CommandBase.TaskSubToolClass = Data.SysData.UofW.SubToolClasses.GetSingle("0800");

                // LOAD THE VARIABLES NEEDED BY THE TASK
                LoadToolVariables();
                // The false argument is passed to LoadTaskGeneralVariables. Its meaning is defined
                // there.
                LoadTaskGeneralVariables(false);
                SPEed_Common.LoadTaskWashVariables(this);

                // Both the advanced and the pre-dispense variables use the same 5 µL default.
                decimal preDispVol = (decimal)5.0;
                LoadTaskAdvancedVariables(preDispVol);
                LoadTaskPreDispenseVariables(preDispVol);
                m_sourceVerbPast = "Eluted";
            }
            catch (DbException e) { this.Error(e.Message); }
            catch (wfException e) { this.Error(e.Message); }
        }

        /// <summary>
        /// Runs each time a task is loaded into the procedure to check for any specific variable adjustments needed.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                if (Variables == null || Variables.Count == 0) return;
                AdjustMSInterfaceVariables();

                AdjustPreDispenseVariables();

                ShowVariable(EnumVarName.NEEDLE.ToString(), Variables, isAirGapCompatible);
                if (IsFirstCommonToolTask)
                {
                    this.InputGroupID = "µSPEed Cartridge";
                    this.InputAccessories = "";
                }
                else if (IsLastCommonToolTask)
                {
                    this.InputGroupID = "Used µSPEed Cartridge";
                    this.InputAccessories = "7719";
                }

                // only show the 'DISPENSE POSITION' variable if the output is NOT an accessory
                if (Variables.Contains(EnumVarName.SingleAspirate))
                {
                    // Single aspirate is hidden when the output is an accessory, in spite of the
                    // 'DISPENSE POSITION' wording above.
                    if (OutputDeckGroup != null && OutputDeckGroup.IsAccessory)
                    {
                        Variables[EnumVarName.SingleAspirate].IsHidden = true;
                    }
                    else
                    {
                        Variables[EnumVarName.SingleAspirate].IsHidden = false;
                    }
                }

                // only show the 'ONLY WHEN SOURCE TUBE CHANGES' if the output is an eppendorfs rack
                if (Variables.Contains(EnumVarName.NeedleChangeOption))
                {
                    Variables[EnumVarName.NeedleChangeOption].IsHidden = true;

                    if (OutputDeckGroup != null)
                    {
                        // Unlike the CEW task, the type is checked on the group itself, not on its
                        // rack.
                        if (OutputDeckGroup.IsType("EPPENDORF"))
                        {
                            Variables[EnumVarName.NeedleChangeOption].IsHidden = false;
                        }
                        else
                        {
                            Variables[EnumVarName.NeedleChangeOption].Value = "NEVER";
                        }
                    }
                }

                AdjustWashVariables();
                AdjustDispensePositionVariable();

                AdjustTask.Variables(this, BaseClass);
                AdjustSingleAliquotVariable();
            }
            catch (Exception e) { this.Error(e.Message); }
        }
        #endregion


        #region Execution
        /// <summary>
        /// Sets the subtool classes, liquid and aspirate/dispense type used by the task
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            this.SubtoolClassID_Aspirate = "0800";
            this.SubtoolClassID_Dispense = "0800";

            // Sets the shared liquid ID used by the commands for this task.
            CommandBase.LiquidID = "µSpeed Eluting liquid";

            this.AspirateDispenseType = TaskData.AspDispType.SPEed;
        }

        /// <summary>
        /// Validate the task based on the deck groups and the liquid requirement
        /// </summary>
        /// <returns>TaskCompletion.Failure or TaskCompletion. Success</returns>
        public override TaskCompletion Validate()
        {
            if (ProcessMode == EnumProcessMode.Execute)
            {
                try // Subject to ActiveTool.ValidateSubtool - Do validation for liquid requirement within
                {
                    if (this.AuxGroupIndex > -1)
                    {
                        //declare variables
                        float LiquidNeeded = 0;

                        float airgapVol = AspirateAirGap;
                        float aspVol = AspirateVolume;

                        //Determine airgap volume for this task
                        if (airgapVol > 0)
                        {
                            LiquidNeeded += airgapVol;
                        }
                        //Determine aspirate volume for this task
                        if (aspVol > 0)
                        {
                            // The amounts added and then subtracted below always leave the running
                            // total at 0 or at the air-gap volume. Only the per-tube check further
                            // down uses the volume.
                            if (aspVol < CommandBase.TaskTool.ToolClass.MaxVolume - airgapVol)
                            {
                                LiquidNeeded += aspVol;
                                if (this.OutputGroupIndex > 0)
                                {
                                    LiquidNeeded -= aspVol + airgapVol;
                                }
                            }
                            else //multiple aspirates
                            {
                                float volToAspirate = 0;
                                // Repeats in chunks of at most MaxVolume until aspVol reaches 0.
                                // For example, 250 µL with a 100 µL maximum gives 100, 100 and 50.
                                do
                                {
                                    if (aspVol > CommandBase.TaskTool.ToolClass.MaxVolume)
                                    {
                                        volToAspirate = CommandBase.TaskTool.ToolClass.MaxVolume;
                                    }
                                    else
                                    {
                                        volToAspirate = aspVol;
                                    }
                                    LiquidNeeded += volToAspirate;
                                    LiquidNeeded -= volToAspirate;
                                    aspVol -= volToAspirate;

                                } while (aspVol != 0);
                                aspVol = AspirateVolume;
                            }
                        }


                        int curTube = 0;
                        // After a multi-aspirate split aspVol is restored to the full aspirate
                        // volume, so the per-tube check below asks for that volume.
                        float thisAspirate = aspVol;
                        int groupsToValidate = 0;
                        bool NeedToClearCommonInputGroup = false;

                        // When no common input group is set, one is borrowed for this check and
                        // cleared again afterwards. This stops validation from leaving shared
                        // state behind.
                        SetCommonGroups();
                        if (CommandBase.CommonInputGroup == null)
                        {
                            NeedToClearCommonInputGroup = true;
                            wfDeckGroup activeGroup = GetCommonValidationGroup(EnumGroupType.Input);
                            CommandBase.CommonInputGroup = activeGroup;
                            // One group is validated fewer than ValidationCount.
                            groupsToValidate = (CommandBase.CommonInputGroup).ValidationCount - 1;
                        }
                        else
                        {
                            groupsToValidate = CommandBase.CommonInputGroup.ValidationCount - 1;
                        }

                        //set the dead volume based on the needle
                        TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, AspiratePos, CommandBase.CurrentNeedleLength(this.SubtoolClassID_Aspirate));

                        if (CommandBase.CommonInputGroup.GroupIndex > -1)
                        {
                            for (int validationGroupIndex = 0; validationGroupIndex < groupsToValidate; validationGroupIndex++)
                            {
                                if (this.AuxGroupIndex > -1)
                                {
                                    thisAspirate = aspVol;
                                    // The search starts from the last tube used, so tubes are used
                                    // up in order.
                                    curTube = TubeCommands.Instance.ReturnNextTubeWithVolume(this.AuxDeckGroup, curTube, thisAspirate);
                                    if (curTube == -1)
                                    {
                                        this.Validate(string.Format("<point>Insufficient {0} in {1} (Group {2}) to complete this task", this.AuxLiquidType, this.AuxGroupDesc, this.AuxGroupIndex));
                                        if (NeedToClearCommonInputGroup) CommandBase.CommonInputGroup = null;
                                        return TaskCompletion.Failure;
                                    }
                                    // Takes the volume from the tube so that later groups see what
                                    // remains.
                                    this.AuxDeckGroup.DeckObjects[curTube].InTubeVolume -= thisAspirate;
                                }
                            }
                        }

                        if (NeedToClearCommonInputGroup)
                        {
                            CommandBase.CommonInputGroup = null;
                        }
                    }
                    else //error
                    {
                        // Reached only without an aux group. Even when the output-volume check
                        // passes, the result is still Failure.
                        if (OutputGroupIndex > -1)
                        {
                            if (OutputDeckGroup.CurrentRack.MaxTubeVolume != -1.0f && OutputDeckGroup.DeckObjects[0].InTubeVolume > OutputDeckGroup.CurrentRack.MaxTubeVolume)
                            {
                                this.Validate(string.Format("<point>Total volume added to the Output Tubes exceedes their {0} µL maximum volume", OutputDeckGroup.CurrentRack.MaxTubeVolume));
                                return TaskCompletion.Failure;
                            }
                        }

                        return TaskCompletion.Failure;
                    }


                }
                catch // Subject to ActiveTool.ValidateSubtool - Do validation for liquid requirement within
                {
                    return TaskCompletion.Failure;
                }
            }

            return TaskCompletion.Success;
        }

        /// <summary>
        /// This task is executed after all Validation is completed.
        /// If the input and output groups are initialized, then execute.
        /// </summary>
        /// <returns>Returns TaskCompletion.Failure, TaskCompletion.Cancel, TaskCompletion.Retry</returns>
        public override TaskCompletion ExecuteValidation()
        {
            // Same rule as the Dry task: Execute mode, an assigned output group and an unskipped
            // input group are required.
            if (ProcessMode == EnumProcessMode.Execute && OutputDeckGroup != null && OutputDeckGroup.GroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.Input) > -1)
            {
                TaskCompletion result = Execute();
                this.Completed = true;
                return result;
            }

            return TaskCompletion.Failure;
        }
        #endregion

        #region Task Procedure Functions
        /// <summary>
        /// Runs the subtool for washing the µSpeed cartridge based on the Wash Option and Droplet Position variables. Is contained within the Wash region in the subtool steps in the Task Procedure.
        /// </summary>
        public override void ManageWashSubTool()
        {
            SPEed_Common.ManageWashSubTool(this);
        }

        /// <summary>
        /// Executes washing the µSPEed cartridge (after it has been loaded on the Multisampler).
        /// </summary>
        public override void Wash()
        {
            SPEed_Common.Wash(this);
        }

        public override void ManageAspirateSubtool()
        {
            LH_SPEed.Instance.ManageAspirateSubTool(this.AuxDeckGroup, this.SPECartridgeGroup, this.SubtoolClassID_Aspirate);
        }

        public override void ManagePreDispenseSubtool()
        {
            // The pre-dispense uses the same dispense helper with the pre-dispense method.
            SPEed_Common.ManageDispenseSubTool(this, PreDispenseMethod);
        }

        public override void ManageDispenseSubtool()
        {
            SPEed_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        public override TaskCompletion ProcessEndOfTask(string washType = "")
        {
            // Ending uses the cartridge group.
            return EndOfTask.ProcessEndOfTask_SPEed(this, this.SPECartridgeGroup, washType);
        }

        public override void HandleException(Exception ex)
        {
            throw new Exception(string.Format("[TASK:] {0}|{1}", this.Name, ex.Message), ex);
        }

        public override CompletionCode ParkCartridge()
        {
            return LH_SPEed.Instance.ReplaceSPEedInRack(this.SPECartridgeGroup);
        }
        #endregion
    }

}
