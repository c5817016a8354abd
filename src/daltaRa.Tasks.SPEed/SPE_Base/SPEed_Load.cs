using System;
using System.Collections.Generic;

using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Database;
using daltaRa.Tasks.SPEed.Common;
using daltaRa.Data;
using mVariables = daltaRa.Common.EnumVarName;

namespace daltaRa.Tasks.SPE_Base
{
    [wfTaskAttribute()]
    public class SPEed_Load : Base_SPE_Load
    {
        /// <summary>
        /// Configures the load task's fixed metadata and labware groups; AdjustVariables later
        /// overrides the output group and quantity rules to match the chosen dispense option.
        /// </summary>
        public SPEed_Load()
        {
            BitmapName = "µSPEed Cartridge - Load.bmp";                                         // Set this to the name of the image file ending with .bmp. An empty string means no image file is supplied for the task. File resides in the project folder ..\Resources.
            TaskID = "TKD212";                                                                  // This is a unique task id number; usually three digits long and beginning with alphabetic characters.
            BaseName = "µSPEed Load";                                                           // GUI name; the name that is displayed in the protocol tree and task brief.
            SortOrder = gTaskSortOrder.SPEED_LOAD;                                              // This is used to arrange SPE tasks when displayed in context menus and the drag and drop template
            IsVisible = true;                                                                   // If true the task appears in the GUI task bar for selection, otherwise not.
            EditTaskType = EnumTaskType.Execute;                                                // This task can be edited manually
            CommonTool = true;                                                                  // Set to true if the task uses a CDiTIP 1ml tool (Tecan CAS) or an SPE tool (µSPEed)
            ToolType_Options = new List<ToolData.EnumToolType>() { ToolData.EnumToolType.µSPEed };   // Tool Type "µSPEed 1200ul"

            // LH platform methods management
            TaskFunction = TaskData.LHFunction.UseExternalAccessories;                          // daltaRa.Common.TaskData.FunctionalType.  This tells the task management code what to do Step 1, 2, or 3; required e.g. evacuation, etc.

            // Input Group management
            HasInputGroup = EnumHasGroup.REQUIRED_INPUTOUTPUT_RACK;                             // daltaRa.Common.TaskData.InputOutput.  This information is necessary for the creation of input and output lists.
            InputGroupID = "µSPEed Cartridge";                                                  // Default object group name displayed in group name field of Task brief. This name is also returned to the Initialisation query.
            InputGroupDesc = "µSPEed cartridges";                                               // “Description” that is displayed for input group in Task brief
            InputObjectType = "SPEED";                                                          // Object of type SPEED
            InputRackFunction = "RACK";                                                         // default rack function for new inputs
            InputIsType = EnumGroupIs.ONE_OF_MANY;                                              // EnumGroupType: ONLY, MANY, or ONE_OF_MANY

            // Aux Group management
            HasAuxGroup = EnumHasGroup.REQUIRED_SINGLE_OBJGROUP;                                // daltaRa.Common.TaskData.InputOutput: OPTIONAL, NONE, REQUIRED_TUBE_RACK, or REQUIRED_SINGLE_OBJGROUP
            AuxGroupID = "Sample Tube";                                                         // Default name displayed in group name field of Task brief. This name is also returned to the Initialisation query.
            AuxObjectType = "TUBE";
            AuxRackFunction = "RACK";                                                           // default rack function for new groups
            AuxIsType = EnumGroupIs.ONLY;                                                       // daltaRa.Common.TaskData.TaskRequiresGrouptype

            // Output Group management
            HasOutputGroup = EnumHasGroup.OPTIONAL_INASSEMBLY_RACK;                             // daltaRa.Common.TaskData.InputOutput: OPTIONAL, NONE, REQUIRED_TUBE_RACK, or REQUIRED_SINGLE_OBJGROUP
            OutputGroupID = "Dispense To Tube";                                                 // Default name displayed in group name field of Task brief. This name is also returned to the Initialisation query.
            OutputGroupDesc = "Load dispense group";                                            // “Description” that is displayed for output group in Task brief
            OutputObjectType = _STR.Cat("TUBE", "INTERFACE");
            OutputRackFunction = "RACK";                                                        // default rack function for new groups
            OutputIsType = EnumGroupIs.MANY;                                                    // daltaRa.Common.TaskData.TaskRequiresGrouptype

            // Output accessory "7712" is the waste tube used for cartridge dispensing, per the
            // code's own note.
            OutputAccessories = "7712";             // µSPEed cartidge waste tube

            // Task Qty validation
            TaskQtyValidation = "CI=A:O=A";         // This line declares that "Count Input" must match "Count of Output" groups; Input:Output uses a "1-to-1" unless messages. Use commas to separate multiple validations: e.g. "CI=NZ:CO=HI,CI=HI:CO=O;A2" (states: count input must not be zero and count output must be hi-bin, and count input and output must be hi bin and equal object count in labware group A2)
        }

        /// <summary>
        /// Builds the task's variable set; if CheckTool leaves no task tool, it returns early and
        /// later steps never run.
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Sample Load";
                // Load adds RECYCLE TO SOURCE, which Wash omits; AdjustVariables compares against
                // these exact strings, so a change here must be matched there.
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|TO COLLECT TUBES|RECYCLE TO SOURCE" + "|IN RACK";

                CheckTool();
                if (CommandBase.TaskTool == null)
                    return;
                // The subtool class is set before LoadToolVariables, presumably because tool
                // variables are read from it; the same "0800" class is set again in
                // SetUpTaskSpecificVars.
                CommandBase.TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0800");
                LoadToolVariables();

                LoadTaskGeneralVariables(true);                                                            // Call to "LoadmVariables()" in BaseTask.cs to load task with default variables

                SPEed_Common.LoadTaskWashVariables(this);
                // In a sequential task the dispense speed is hidden from the user, not removed, so
                // its value is still stored.
                if (isSequentialTask)
                    Variables[mVariables.DispSpeed].IsHidden = true;

                m_sourceVerbPast = "Sample Loaded";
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
        /// Runs after user edits and re-derives the output group, input group and visible options
        /// from the current variable values.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                // With no variables loaded yet, nothing can be adjusted, so it returns before
                // touching any group settings.
                if (Variables == null || (Variables.Count == 0))
                    return;

                AdjustMSInterfaceVariables();

                ShowVariable(mVariables.DispAirGap.ToString(), Variables, isAirGapCompatible);

                // Each dispense option sets both the output group requirement and the quantity
                // rule. A waste tube needs one output object shared by all inputs ("O=HI"), while
                // collect tubes need one output per input ("O=A").
                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE")
                {
                    HasOutputGroup = EnumHasGroup.REQUIRED_SINGLE_OBJGROUP;              // daltaRa.Common.TaskData.InputOutput: OPTIONAL, NONE, REQUIRED_TUBE_RACK, or REQUIRED_SINGLE_OBJGROUP
                    OutputGroupID = "Dispense Waste Tube";                             // Default group name displayed in group name field of Task brief
                    TaskQtyValidation = "CI=A:O=HI";         // This line declares that "Count Input" must match "Count of Output" groups; Input:Output uses a "1-to-1" unless messages. Use commas to separate multiple validations: e.g. "CI=NZ:CO=HI,CI=HI:CO=O;A2" (states: count input must not be zero and count output must be hi-bin, and count input and output must be hi bin and equal object count in labware group A2)
                }
                else if (Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    HasOutputGroup = EnumHasGroup.REQUIRED_SINGLE_OBJGROUP;
                    OutputGroupID = "Waste Collect Tube";
                    TaskQtyValidation = "CI=A:O=A";
                }
                else if (Variables["DispenseOptions"].StringValue == "RECYCLE TO SOURCE")
                {
                    HasOutputGroup = EnumHasGroup.OPTIONAL_INASSEMBLY_RACK;                 // daltaRa.Common.TaskData.InputOutput: OPTIONAL, NONE, REQUIRED_TUBE_RACK, or REQUIRED_SINGLE_OBJGROUP
                    TaskQtyValidation = "CI=A";         // This line declares that "Count Input" must match "Count of Output" groups; Input:Output uses a "1-to-1" unless messages. Use commas to separate multiple validations: e.g. "CI=NZ:CO=HI,CI=HI:CO=O;A2" (states: count input must not be zero and count output must be hi-bin, and count input and output must be hi bin and equal object count in labware group A2)
                }
                else
                {
                    HasOutputGroup = EnumHasGroup.OPTIONAL_INASSEMBLY_RACK;
                    TaskQtyValidation = "CI=A:O=A";         // This line declares that "Count Input" must match "Count of Output" groups; Input:Output uses a "1-to-1" unless messages. Use commas to separate multiple validations: e.g. "CI=NZ:CO=HI,CI=HI:CO=O;A2" (states: count input must not be zero and count output must be hi-bin, and count input and output must be hi bin and equal object count in labware group A2)
                }

                // The first task on a common tool presents fresh cartridges. The last one presents
                // used cartridges and adds accessory "7719"; middle tasks keep whatever values
                // they already have.
                if (IsFirstCommonToolTask)
                {
                    InputGroupID = "µSPEed Cartridge";                                              // Default name displayed in group name field of Task brief. This name is also returned to the Initialisation query.
                    InputAccessories = "";
                }
                else if (IsLastCommonToolTask)
                {
                    InputGroupID = "Used µSPEed Cartridge";                                         // Default name displayed in group name field of Task brief. This name is also returned to the Initialisation query.
                    InputAccessories = "7719";
                }

                // Dispense position is hidden by default. It is shown only when the output rack is
                // an EPPENDORF type; for any other output rack it is forced to "NEVER". With no
                // output group it stays hidden with its value unchanged.
                if (Variables.Contains(mVariables.DispensePosition))
                {
                    Variables[mVariables.DispensePosition].IsHidden = true;

                    if (OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.CurrentRack.IsType("EPPENDORF", -1, true))
                            Variables[mVariables.DispensePosition].IsHidden = false;
                        else
                            Variables[mVariables.DispensePosition].Value = "NEVER";
                    }
                }

                AdjustWashVariables();
                AdjustDispensePositionVariable();

                // Generic for all CITO/CDiTIP tasks
                AdjustTask.Variables(this, BaseClass, -1);

                AdjustSingleAliquotVariable();  // Manage single aliquot variable
            }
            catch (Exception ex)                      // Catch all exceptions not specifically handled elsewhere
            {
                // Every exception is reported through Error rather than rethrown, so a failed
                // adjustment leaves the settings partly updated.
                Error(ex.Message);
            }
        }

        /// <summary>
        /// Aspirate and dispense both use subtool class "0800", and the valve prime volume comes
        /// from the "SPEed_ValvePrime" setting.
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            CommandBase.TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0800");
            SubtoolClassID_Aspirate = "0800";
            SubtoolClassID_Dispense = "0800";
            AspirateDispenseType = TaskData.AspDispType.SPEed_Aspirate__InvalidateTracking;
            ValvePrimeVol = SysData.UofW.Settings.GetSingle("SPEed_ValvePrime").SingleValue;
        }

        /// <summary>
        /// In validate mode, with a non-skipped output group, the task actually executes so that
        /// the output tubes receive the sample. Otherwise validation execution fails.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if ((ProcessMode == EnumProcessMode.Validate) && (OutputDeckGroup != null) && (OutputDeckGroup.GroupIndex > -1) &&
                (UnSkippedGroupIndex(EnumGroupType.Output) > -1))
            {
                TaskCompletion tcValExec = Execute();   // if validating, this tasks always execute to create in sub-routine(s) new tube objects in the output (contains the sample)
                Completed = true;
                return tcValExec;
            }               
            else
                return TaskCompletion.Failed;
        }

        /// <summary>
        /// Simulates the load on tube volumes. Each sample tube loses the load volume times the tip
        /// count, and the matching output tube gains the same amount. Example: 200 µL with 4 tips
        /// moves 800 µL.
        /// </summary>
        public override TaskCompletion Validate()
        {
            try
            {                
                // Without a common input cartridge group or a sample tube group, the check reports
                // Failed. Any exception also reports Failed.
                if ((CommandBase.CommonInputGroup != null) && (CommandBase.CommonInputGroup.GroupIndex > -1) && (AuxDeckGroup != null))
                {
                    float totalAsp_InTubeVolume = 0f;                                        // total of all liquid droped to a tube 
                    float totalDisp_InTubeVolume = 0f;
                    float fLoadVol = Variables[mVariables.AspirateVol].SingleValue;
                    float fAuxTubeDeadVolume = 0f;
                    int nTipCount = Variables[mVariables.ValidationPipTipCount].IntegerValue;
                    TaskData.PiercerPositions piercerAspDisp = new TaskData.PiercerPositions();

                    if (Variables.Contains(mVariables.DispDeadVolume))
                        fAuxTubeDeadVolume = Variables[mVariables.DispDeadVolume].SingleValue;

                    // totalDisp_InTubeVolume is always zero here, so this step and the subtraction
                    // below have no effect.
                    if (totalDisp_InTubeVolume > 0)
                        totalAsp_InTubeVolume = totalAsp_InTubeVolume + totalDisp_InTubeVolume;

                    if (fLoadVol > 0)
                    {
                        if (fLoadVol < CommandBase.TaskTool.ToolClass.MaxVolume - totalDisp_InTubeVolume)
                        {
                            totalAsp_InTubeVolume = totalAsp_InTubeVolume + fLoadVol;
                            if (OutputGroupIndex > 0)
                                totalAsp_InTubeVolume = totalAsp_InTubeVolume - (fLoadVol + totalDisp_InTubeVolume);
                        }
                        else
                        {
                            // Splits a load above the tool's capacity into full strokes. Example:
                            // 2500 µL with a 1000 µL tool gives strokes of 1000, 1000 and 500.
                            // Each stroke is added then removed, so the running total is
                            // unchanged.
                            float fTemp = 0f;
                            float fReloadVol = fLoadVol;
                            do
                            {                                
                                if (fReloadVol > CommandBase.TaskTool.ToolClass.MaxVolume)
                                {
                                    fTemp = CommandBase.TaskTool.ToolClass.MaxVolume;
                                }
                                else
                                {
                                    fTemp = fReloadVol;
                                }
                                totalAsp_InTubeVolume = totalAsp_InTubeVolume + fTemp;
                                totalAsp_InTubeVolume = totalAsp_InTubeVolume - fTemp;    // Aspirate
                                fReloadVol = fReloadVol - fTemp;
                            }
                            while (fReloadVol != 0);
                        }
                    }

                    // Sets the tube dead volume from the needle length and aspirate position
                    // before the per-tube volume checks that rely on it.
                    TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, piercerAspDisp.Aspirate, fAuxTubeDeadVolume, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate, true), false);

                    TaskCompletion validated = TaskCompletion.Success;
                    for (int t = 0; t < AuxDeckGroup.ValidationCount; t++)
                    {                        
                        // Only tubes with a tracked volume and no set volume are checked against
                        // the available volume. Tubes with a set volume are skipped but still have
                        // their volume reduced below.
                        if ((AuxDeckGroup.DeckObjects[t].SetTubeVolume == 0) && (AuxDeckGroup.DeckObjects[t].InTubeVolume > 0) && (AuxDeckGroup.AvailableInTubeVolume(t) - (fLoadVol * nTipCount) < 0))
                        {
                            Validate("<point>Total volume aspirated from the Sample Tubes exceedes the available volume (Note: based on tube height, needle length and position the estimated minimum volume for these tubes is " + AuxDeckGroup.TubeDeadVolume + " µL)");
                            validated = TaskCompletion.Failed;
                        }
                          
                        AuxDeckGroup.DeckObjects[t].InTubeVolume = AuxDeckGroup.DeckObjects[t].InTubeVolume - (fLoadVol * nTipCount);

                        // A missing output group, or fewer output objects than sample tubes, makes
                        // validation fail at that tube.
                        if (OutputDeckGroup != null && (t < OutputDeckGroup.DeckObjects.Count))
                        {
                            OutputDeckGroup.DeckObjects[t].InTubeVolume = OutputDeckGroup.DeckObjects[t].InTubeVolume + (fLoadVol * nTipCount);
                            // A rack MaxTubeVolume of -1 means no limit, and overflow is not
                            // checked.
                            if ((OutputDeckGroup.CurrentRack.MaxTubeVolume != -1) && OutputDeckGroup.DeckObjects[t].InTubeVolume > OutputDeckGroup.CurrentRack.MaxTubeVolume)
                            {
                                Validate("<point>Total volume added to the Output Tubes exceedes their " + OutputDeckGroup.CurrentRack.MaxTubeVolume + " µL maximum volume");
                                validated = TaskCompletion.Failed;
                            }}
                        else
                            validated = TaskCompletion.Failed;

                        // Stops at the first failing tube, so tubes after it are not reduced.
                        if(validated != TaskCompletion.Success)
                            return validated;
                    }
                    return validated;
                }
                else
                    return TaskCompletion.Failed;
            }
            catch 
            { 
                return TaskCompletion.Failed; 
            }
        }
            
        public override void ManageWashSubTool() { SPEed_Common.ManageWashSubTool(this); }
        public override void Wash() { SPEed_Common.Wash(this); }

        public override void ManageAspirateSubtool() { LH_SPEed.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate); }

        public override void ManageDispenseSubtool() { SPEed_Common.ManageDispenseSubTool(this, DispenseOption); }

        public override TaskCompletion ProcessEndOfTask(string washType)
        {
            return Common.EndOfTask.ProcessEndOfTask_SPEed(this, EndingGroup, washType);
        }

        public override CompletionCode ParkCartridge()
        {
            return LH_SPEed.Instance.ReplaceSPEedInRack(SPECartridgeGroup);
        }
    }
}
