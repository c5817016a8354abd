/*
 * Defines a hidden multisampler task that pushes air through µSPEed cartridges. It has a cartridge
 * input group and no aux or output group. LoadVariables adds an air volume capped at the tool's
 * maximum volume and a cycle count from 0 to 50, and AdjustVariables controls their visibility and
 * the input group naming. ExecuteValidation runs Execute only in Execute mode when an unskipped
 * input group exists, and Execute turns the stored volume into summary and description text for
 * first or last task types.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.Common;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPE_Base;
using daltaRa.Commands;
using daltaRa.Tasks.SPEed.Common;


namespace daltaRa.Tasks.SPEed
{
    [wfTask]
    public class SPEed_Dry : wfTaskBase, Database.IDbXmlPersist
    {
        public SPEed_Dry()
        {
            this.BitmapName = "µSPEed Dry.bmp";
            this.TaskID = "TKD209";
            this.BaseName = "µSPEed Dry";
            this.SortOrder = gTaskSortOrder.SPE_DRY;
            // The task is not visible; it is configured like the other µSPEed tasks but has no aux
            // or output group.
            this.IsVisible = false;
            this.EditTaskType = EnumTaskType.Option;
            this.CommonTool = true;
            this.ToolType_Options = new List<ToolData.EnumToolType>() { ToolData.EnumToolType.MULTISAMPLER };
            this.HasInputGroup = EnumHasGroup.Sequential_Wash;
            this.InputGroupID = "µPEed Cartridge";
            this.InputObjectType = "SPEED";
            this.InputRackFunction = "RACK";
            this.InputGroupDesc = "µSPEed cartridges";
            this.InputIsType = EnumGroupIs.SPECartridge;
            this.HasAuxGroup = EnumHasGroup.NoGroup;
            this.HasOutputGroup = EnumHasGroup.NoGroup;

            // The procedure text is simply the base name, "µSPEed Dry".
            this.TaskProcedure = this.BaseName;

        }

        public override void LoadVariables()
        {
            try
            {
                int maxVolume = 10;
                CheckTool();
                if (TaskTool == null) return;
                LoadToolVariables();

                // set the maximum task volume to the tools maxvolume
                maxVolume = TaskTool.ToolClass.MaxVolume;

                // The air-dry volume is bounded above by maxVolume, which was just taken from the
                // tool class; the cycle count below uses fixed limits of 0 and 50.
                Variables.Add(new wfTaskVariable(EnumVarName.SUPPMIX_VOL, EnumDataType.Integer
                                                       , "Air-Dry Volume", 1, maxVolume, 0, "µL", (decimal)1, false));
                Variables.Add(new wfTaskVariable(EnumVarName.SPE_Air_Dry_Cycles, EnumDataType.Integer
                                                       , "Air-Dry Cycles", 0, 50, 1, "", (decimal)2, false));

                // The task's displayed value is the air-dry volume variable, shown under the label
                // "Solvent Volume".
                this.DisplayVariableLabel = "Solvent Volume";
                this.DisplayVariableValue = EnumVarName.SUPPMIX_VOL.ToString();
            }
            catch (Database.DbException ex) { this.Error(ex.Message); }
            catch (wfException ex) { this.Error(ex.Message); }
        }

        public override void AdjustVariables()
        {
            try
            {
                // NEEDLE is shown only for air-gap-compatible tools, and the cycle count only for
                // sequential tasks.
                ShowVariable(EnumVarName.NEEDLE.ToString(), Variables, isAirGapCompatible);
                ShowVariable(EnumVarName.SPE_Air_Dry_Cycles.ToString(), Variables, isSequentialTask);

                // First and last common-tool tasks get their own input group ID and accessory;
                // tasks in between keep the constructor's values.
                if (IsFirstCommonToolTask)
                {
                    this.InputGroupID = "µSPEed Cartridge";
                    this.InputAccessories = "";
                }
                else if (IsLastCommonToolTask)
                {
                    this.InputGroupID = "Used µSPEed Cartridge";
                    this.InputAccessories = "701";
                }
            }
            catch (Exception ex) { this.Error(ex.Message); }
        }

        /// <summary>
        /// Execute runs only in Execute mode when at least one unskipped input group exists.
        /// Otherwise the result is Failure.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (ProcessMode == EnumProcessMode.Execute && UnSkippedGroupIndex(EnumGroupType.Input) > -1)
            {
                // Completed is set to true whatever Execute returns, including Failure.
                TaskCompletion result = Execute();
                this.Completed = true;
                return result;
            }

            return TaskCompletion.Failure;
        }

        /// <summary>
        /// Writes the summary and description text for the first or last task type. Without an
        /// active tool the result is Failure, otherwise Success.
        /// </summary>
        public override TaskCompletion Execute()
        {
            //Declare variables
            TaskCompletion completion = TaskCompletion.Failure;
            int aspVol;
            int dryCycles;

            //Execute base task code 
            try
            {
                // The base Execute runs first. Without an active tool the method returns Failure,
                // yet the finally block still calls Exit. Any exception is rethrown with the task
                // name prefixed and the original kept as the inner exception.
                base.Execute();
                if (ActiveTool == null)
                    return completion;

                //Collect variables
                aspVol = Variables[EnumVarName.SUPPMIX_VOL].IntegerValue;
                dryCycles = Variables[EnumVarName.SPE_Air_Dry_Cycles].IntegerValue;

                //Execute task
                if (TaskType == EnumTaskType.First)
                {
                    // GroupNo and TaskNo fill the placeholders. For example, group 0 and task 1
                    // give "<[OutputGroup],0,1>", while "[aspirateVolume]" is left for later
                    // substitution.
                    Summary(string.Format("Dry each µSPEed cartridge in <[OutputGroup],{0},{1}> with [aspirateVolume]µL of air,{0},{1}>", GroupNo, TaskNo));
                    // AuxDeckGroup may be null because this task sets HasAuxGroup to NoGroup.
                    Description(string.Format("Move to the next tube in {0} that contains µSPEed conditioning solution", this.AuxDeckGroup != null ? this.AuxDeckGroup.Name : ""));
                    Description(string.Format("Aspirate {0} µL of air", aspVol));
                    // InputDeckGroup is dereferenced directly, unlike the null-checked
                    // AuxDeckGroup above.
                    Description(string.Format("Move to the next µSPEed cartidge in {0}", this.InputDeckGroup.Name));
                    Description(string.Format("Dispense {0} µL of air through the µSPEed cartridge", aspVol));
                }
                else if (TaskType == EnumTaskType.Last)
                {
                    Summary(string.Format("Dry each µSPEed cartridge in <[OutputGroup],{0},{1}> with [aspirateVolume]µL of air,{0},{1}>", GroupNo, TaskNo));
                    Description(string.Format("Move to the next tube in {0} that contains µSPEed conditioning solution", this.AuxDeckGroup != null ? this.AuxDeckGroup.Name : ""));
                    Description(string.Format("Aspirate {0} µL of air", aspVol));
                    Description(string.Format("Move to the next SMEmx cartidge in {0}", this.InputDeckGroup.Name));
                    Description(string.Format("Dispense {0} µL of air through the µSPEed cartridge", aspVol));
                }

                // Any task type other than First or Last writes no text but still returns Success.
                completion = TaskCompletion.Success;
                return completion;
            }
            catch (Exception ex) { throw new Exception(string.Format("[TASK:] {0}|{1}", this.Name, ex.Message), ex); }
            finally { Exit(); }
        }

    }
}
