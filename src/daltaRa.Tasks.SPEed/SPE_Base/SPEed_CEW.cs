/*
 * Configures a common-tool µSPEed cartridge task for the multisampler. It also reshapes its
 * variables and output group according to the chosen dispense option and where the task falls in
 * the common-tool sequence. The constructor fixes the group layout, SetUpTaskSpecificVars picks
 * the subtool classes, and AdjustVariables re-derives the output group, the quantity-validation
 * string and which variables are visible every time it runs. Washing, subtool handling, parking
 * and end-of-task work are handed to SPEed_Common, LH_SPEed.Instance and EndOfTask, which receive
 * either this task or one of its deck groups.
 */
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
    /// <summary>
    /// Shared base for the condition and equilibrate steps; those subclasses add their own IDs, aux
    /// group name and variable loading on top of this configuration.
    /// </summary>
    public class SPEed_CEW : Base_SPE_CEW
    {
        public SPEed_CEW()
        {
            this.EditTaskType = EnumTaskType.Option;
            this.CommonTool = true;
            this.TaskFunction = TaskData.LHFunction.SPE;
            this.ToolType_Options = new List<ToolData.EnumToolType>() { ToolData.EnumToolType.MULTISAMPLER };

            //define groups
            this.HasInputGroup = EnumHasGroup.Sequential_Wash;
            // The input group starts as a fresh cartridge group; AdjustVariables swaps the ID and
            // accessory when this is the last task of the common-tool run.
            this.InputGroupID = "µSPEed Cartridge";
            this.InputObjectType = "SPEED";
            this.InputRackFunction = "RACK";
            this.InputGroupDesc = "µSPEed cartridges";
            this.InputIsType = EnumGroupIs.SPECartridge;
            this.HasAuxGroup = EnumHasGroup.Option_Single;
            // The aux source may be a plain tube or one of two port types; IsBulkAspirationAllowed
            // later tests for the port types only.
            this.AuxObjectType = _STR.Cat("TUBE", "SI_PORT", "SIO_PORT");
            this.AuxRackFunction = _STR.Cat("RACK", "ACC");
            this.AuxIsType = EnumGroupIs.Tube;
            this.AuxAccessories = _STR.Cat("7713", "7723");
            // Multi-alternative dispense is the default output shape; AdjustVariables narrows it
            // to a single group when a waste or collect tube option is chosen.
            this.HasOutputGroup = EnumHasGroup.Dispense_Multi_Alt;
            this.OutputGroupID = "Dispense To Tube";
            this.OutputObjectType = _STR.Cat("TUBE", "INTERFACE");
            this.OutputRackFunction = _STR.Cat("RACK", "ACC");
            this.OutputIsType = EnumGroupIs.Tube;
            this.OutputAccessories = "7712";

        }

        // the follow variables will be overridden by subclasses
        // if the subclass defines them differently
        public override void SetUpTaskSpecificVars()
        {
            // Aspirate and dispense both use subtool class "0800", which is the same class
            // LoadVariables in the subclasses assigns to CommandBase.
            this.SubtoolClassID_Aspirate = "0800";
            this.SubtoolClassID_Dispense = "0800";

            this.AspirateDispenseType = TaskData.AspDispType.SPEed;
        }

        // used for when the task is loaded into the LowLevle/ViewLaoded WF
        // -calls functions to handle various variables if they are hidden or shown and such

        public override void AdjustVariables()
        {
            try
            {
                // With no variables loaded, the method returns here and leaves every group setting
                // as it was.
                if (Variables == null || Variables.Count == 0) return;
                AdjustMSInterfaceVariables();
                ShowVariable(EnumVarName.NEEDLE.ToString(), Variables, isAirGapCompatible);
                ShowVariable(EnumVarName.SPE_Air_Dry_Cycles.ToString(), Variables, isSequentialTask);

                // A task that is neither first nor last in the common-tool run keeps whatever
                // input group ID and accessory it already had.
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


                // SET THE INPUT, AUX and OUTPUT GROUPS
                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE")
                {
                    // "TO WASTE TUBE" gives validation "O=HI" and "TO COLLECT TUBES" gives "O=CI";
                    // any other option restores the multi-alternative group with an empty
                    // validation string.
                    this.HasOutputGroup = EnumHasGroup.Option_Single;
                    this.OutputGroupID = "Dispense Waste Tube";
                    this.TaskQtyValidation = "O=HI";
                }
                else if (Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    this.HasOutputGroup = EnumHasGroup.Option_Single;
                    this.OutputGroupID = "Waste Collect Tube";
                    this.TaskQtyValidation = "O=CI";
                }
                else
                {
                    this.HasOutputGroup = EnumHasGroup.Dispense_Multi_Alt;
                    this.TaskQtyValidation = "";
                }

                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE" || Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    // The pre-dispense delay is visible only for the two single-tube dispense
                    // options.
                    Variables[EnumVarName.PreDispenseDelay].IsHidden = false;
                }
                else
                {
                    Variables[EnumVarName.PreDispenseDelay].IsHidden = true;
                }

                // only show the 'ONLY WHEN SOURCE TUBE CHANGES' if the output is an eppendorfs rack
                if (Variables.Contains(EnumVarName.NeedleChangeOption))
                {
                    // Hidden by default. It becomes visible only when the output group's current
                    // rack is an EPPENDORF type; other racks force the value to "NEVER". With no
                    // output group, it stays hidden and its value is left alone.
                    Variables[EnumVarName.NeedleChangeOption].IsHidden = true;

                    if (this.OutputDeckGroup != null)
                    {
                        if (this.OutputDeckGroup.CurrentRack.IsType("EPPENDORF"))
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

        public override void ManageWashSubTool()
        {
            SPEed_Common.ManageWashSubTool(this);
        }

        public override void Wash()
        {
            SPEed_Common.Wash(this);
        }

        public override void ManageAspirateSubtool()
        {
            LH_SPEed.Instance.ManageAspirateSubTool(this.AuxDeckGroup, this.SPECartridgeGroup, this.SubtoolClassID_Aspirate);
        }

        public override bool IsBulkAspirationAllowed()
        {
            // Bulk aspiration is allowed only when the aux group is a port. With no aux group, the
            // base class decides.
            if (this.AuxDeckGroup != null)
                return this.AuxDeckGroup.IsType(_STR.Cat("SI_PORT", "SIO_PORT"));
            else
                return base.IsBulkAspirationAllowed();
        }

        public override void ManageDispenseSubtool()
        {
            SPEed_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        public override void FinalDescription()
        {
            if (this.TaskType == EnumTaskType.First)
            {
                Description(string.Format("/endtask/[Repeat task {0} for all the selected/used {1}s in Group {2}]", GroupNo + 1, this.OutputGroupID, this.OutputGroupIndex));
            }
            else if (this.IsLastTaskInGroup)
            {
                // The last task letter is TaskNo + 1 + 64 as a character, so GroupNo 0 and TaskNo
                // 2 give code 67, 'C', and the text "Repeat task 1A to 1C".
                Description(string.Format("/endtask/[Repeat task {0}A to {0}{1} for all the selected/used {2}s in Group {3}]", GroupNo + 1, (char)(this.TaskNo + 1 + 64), this.OutputGroupID, this.OutputGroupIndex));
            }

        }

        public override void HandleException(Exception ex)
        {
            // The task name is prefixed to the message, and the original exception is kept as the
            // inner exception.
            throw new Exception(string.Format("[TASK:] {0}|{1}", this.Name, ex.Message), ex);
        }

        public override CompletionCode ParkCartridge()
        {
            return LH_SPEed.Instance.ReplaceSPEedInRack(this.SPECartridgeGroup);
        }

        public override TaskCompletion ProcessEndOfTask(string washType = "")
        {
            // End-of-task processing is passed EndingGroup here, so which group is handled depends
            // on that property.
            return EndOfTask.ProcessEndOfTask_SPEed(this, this.EndingGroup, washType);
        }
    }

}
