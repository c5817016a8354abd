using System;
using System.Collections.Generic;
using daltaRa.Common;
using daltaRa.Tasks.Common;
using daltaRa.Sampler;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Tasks.SPEed.Common;
using daltaRa.Commands;

namespace daltaRa.Tasks.SPE_Base
{   /// <summary>
    /// Task that equilibrates SPEmx cartridges before the sample is loaded.
    /// </summary>
    [wfTaskAttribute]
    public class SPEmx_Equilibrate : SPEmx_CEW
    {     // Class constructor
        public SPEmx_Equilibrate()
        {
            BitmapName   = "SPEmx Equilibrate - Wash.bmp";
            TaskID       = "TKD402";
            BaseName     = "SPEmx Equilibrate";
            SortOrder    = gTaskSortOrder.SPE_MX_EQUILIBRATE;
   
            TaskProcedure   = "Equilibrate SPE Cartridge"; 
            IsVisible       = false;

            AuxGroupID       = "Equilibrate Source";   
            OutputGroupDesc  = "Equilibrate dispense group";

            // The equilibrate and wash steps only validate output quantity; they have no
            // sample-to-cartridge count rule.
            TaskQtyValidation = "O=HI";
        }

        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Equilibration";
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|IN RACK";

                CheckTool();
                // CheckTool leaves TaskTool null on failure, so no variables are loaded without a
                // tool.
                if (TaskTool == null) return;              // Abort on error
                TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0801");  // Get the subtool class for  5 µL tip

                LoadToolVariables();                       // Load the tool variables
                // The flow mode defaults to OFF, so the display starts as unidirectional.
                Variables.Add(new wfTaskVariable(EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE, EnumDataType.REFERENCE, "SPEmx Bidirectional", "ON|OFF", "OFF", "", (decimal)3.2, false));
                DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;
                LoadTaskGeneralVariables(true);
                SPEmx_Common.LoadTaskWashAndRinseVariables(this);
                SPEmx_Common.LoadTaskPiercerWashVariables(this);
                SPEmx_Common.LoadTaskPrimeVariables(this);
                LoadTaskAdvancedVariables(6.0m);

                // Sequential tasks cannot use an air gap, so the variable is hidden.
                if (isSequentialTask) Variables[EnumVarName.AIRGAP].IsHidden = true;   // Do not allow an airgap in sequential tasks
                m_sourceVerbPast = "Equilibrated";
            }
            catch (DbException e) { Error(e.Message); }
            catch (wfException e) { Error(e.Message); }
        }
    }

    [wfTaskAttribute]
    public class SPEmx_Load : Base_SPE_Load
    {     
        public SPEmx_Load()
        {
            BitmapName        = "SPEmx Cartridge - Load.bmp";
            TaskID            = "TKD403";
            BaseName          = "SPEmx Load";
            SortOrder         = gTaskSortOrder.SPE_MX_LOAD;
            IsVisible         = false;

            // Tool processing
            EditTaskType      = EnumTaskType.SINGLE;                                // (E)dit (T)ask (T)ype	                        "S"=single, "C"=combination, "P"=parallel
            // The cartridge task set can share one hypodermic tool across the SPE steps.
            CommonTool      = true;                             // The LH is able to share the same tool for SPE task sets (the cartridge is using a standard hypo tip with resized priming volumes)
            ToolType_Options  = new List<ToolData.EnumToolType> {ToolData.EnumToolType.HYPODERMIC};

            // LH Function
            TaskFunction      = TaskData.LHFunction.TRANSFER;

            // Input flags
            HasInputGroup     = EnumHasGroup.YES_OPTIONAL;
            InputGroupID      = "SPEmx Cartridge";              // Assigned input group ID
            InputGroupDesc    = "SPEmx cartridges";             // Group displayed when task functionality is displayed in GUI
            InputObjectType   = "SPE_MX";
            InputRackFunction = "RACK";
            InputIsType       = EnumGroupIs.ANY;

            // Aux Input flags
            HasAuxGroup       = EnumHasGroup.YES_MANDATORY;
            AuxGroupID        = "Sample Tube";                // Assigned input group ID
            AuxObjectType     = "TUBE";
            AuxRackFunction   = "RACK";
            AuxIsType         = EnumGroupIs.TYPE;
            

            // Output flags
            HasOutputGroup    = EnumHasGroup.YES_INCLUDE_DUP;   
            OutputGroupID     = "Dispense To Tube";           // Assigned output group ID
            OutputGroupDesc   = "Load dispense group";        // Group displayed when task functionality is displayed in GUI
            OutputObjectType  = _STR.Cat("TUBE", "INTERFACE");
            OutputRackFunction = "RACK";
            OutputIsType      = EnumGroupIs.ANY;

            OutputAccessories = "7712";

            // Default quantity rule; AdjustVariables replaces it according to the dispense option.
            TaskQtyValidation = "CI=A:O=A";
        }

        // LoadVariables is called once to initialize the task variables.        
        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Sample Load";
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|TO COLLECT TUBES|RECYCLE TO SOURCE|IN RACK";

                CheckTool();
                // CheckTool leaves TaskTool null on failure, so no variables are loaded without a
                // tool.
                if (TaskTool == null) return;              // Abort on error
                TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0801");  // Get the subtool class for  5 µL tip

                LoadToolVariables();                       // Load the tool variables
                Variables.Add(new wfTaskVariable(EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE, EnumDataType.REFERENCE, "SPEmx Bidirectional", "ON|OFF", "OFF", "", (decimal)3.2, false));
                DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;
                LoadTaskGeneralVariables(true);
                SPEmx_Common.LoadTaskWashAndRinseVariables(this);
                SPEmx_Common.LoadTaskPiercerWashVariables(this);
                SPEmx_Common.LoadTaskPrimeVariables(this);
                LoadTaskAdvancedVariables(6.0m);
                // The load step is the only one here with pre-dispense variables, and its
                // destinations differ from the main dispense options.
                LoadTaskPreDispenseVariables(6.0m, "TO WASH STATION|TO SOURCE TUBE|IN RACK");

                // Sequential tasks cannot use an air gap, so the variable is hidden.
                if (isSequentialTask) Variables[EnumVarName.AIRGAP].IsHidden = true;   // Do not allow an airgap in sequential tasks
                m_sourceVerbPast = "Sample Loaded";
            }
            catch (DbException e)  { Error(e.Message); }
            catch (wfException e) { Error(e.Message); }
        }

        // AdjustVariables is called when a task is added or saved to the current Method. 
        public override void AdjustVariables()
        {
            try
            {
                // Nothing to adjust before LoadVariables has filled the variables.
                if (Variables == null || Variables.Count == 0) return;

                // The second display value shows the flow mode; anything other than "ON" counts as
                // unidirectional.
                if (Variables.Contains(EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE) && Variables[EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE].Value == "ON")
                    DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_BIDIRECTIONAL;
                else
                    DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;

                AdjustMSInterfaceVariables();

                // The pre-dispense volume is shown only when the task is air-gap compatible.
                ShowVariable(EnumVarName.PRE_DISPENSE_VOL.ToString(), Variables, isAirGapCompatible);

                // NOTE: make sure to set Input*, Aux* and Output* flags BEFORE you change display values           

                // Override the task specific qty validation and output group ID definitions
                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE")
                {
                    HasOutputGroup = EnumHasGroup.YES_MANDATORY;
                    OutputGroupID = "Dispense Waste Tube";
                    TaskQtyValidation = "CI=A:O=HI";
                }
                else if (Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    HasOutputGroup = EnumHasGroup.YES_MANDATORY;
                    OutputGroupID = "Waste Collect Tube";
                    TaskQtyValidation = "CI=A:O=A";
                }
                else if (Variables["DispenseOptions"].StringValue == "RECYCLE TO SOURCE")
                {
                    HasOutputGroup = EnumHasGroup.YES_INCLUDE_DUP;
                    TaskQtyValidation = "CI=A";
                }
                else
                {
                    HasOutputGroup = EnumHasGroup.YES_INCLUDE_DUP;
                    TaskQtyValidation = "CI=A:O=A";
                }

                // Override the input group when positioned at the head or tail of a sequential process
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

                // Adjust variables based on other Task Specific Variable values.
                if (Variables.Contains(EnumVarName.DISPENSE_POSITION))
                {
                    // The dispense position stays hidden unless the output rack is of type
                    // EPPENDORF. Other racks force it to "NEVER".
                    Variables[EnumVarName.DISPENSE_POSITION].IsHidden = true;

                    if(OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.CurrentRack.IsType("EPPENDORF"))
                            Variables[EnumVarName.DISPENSE_POSITION].IsHidden = false;
                        else
                            Variables[EnumVarName.DISPENSE_POSITION].Value = "NEVER";
                    }
                }

                // These adjustments run after the group flags are set, in line with the note about
                // setting flags before display values.
                AdjustWashVariables();
                AdjustDispensePositionVariable();
                AdjustTask.Variables(this, BaseClass);
                AdjustSingleAliquotVariable();
            }
            catch (Exception e) 
            { 
                Error(e.Message);
            }
        }

        /// <summary>
        /// Define specific processing for Subtool classes and operations
        /// </summary>
        public override void SetUpTaskSpecificVars()
        {
            // Clear the shared static subtool class so a previous task's choice does not carry
            // over.
            daltaRa.Commands.CommandBase.TaskSubToolClass = null;

            // Get the Aspirate subtool class based on a couple of user define task variables
            if (Variables.Contains(EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE))
            {
                // Bidirectional flow aspirates through the 5 µL tip, and unidirectional flow uses
                // the 15 µL tip. If the variable is absent, the aspirate subtool class is left
                // unchanged.
                if (Variables[EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE].Value == "ON")
                {
                    SubtoolClassID_Aspirate = "0801"; // 5 µl Standard Tip (Reduced Priming Volume)

                    // CommandBase holds the aspirate class statically, so the commands issued
                    // later pick up this choice.
                    CommandBase.SubToolClassID_ASPIRATE = SubtoolClassID_Aspirate;

                    Console.WriteLine("SPEmx Bidirectional Setting:: " + Variables[EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE].Value + "  --- Cartridge Aspirate: " + SubtoolClassID_Aspirate);
                }
                else
                {
                    SubtoolClassID_Aspirate = "0702"; // 15 µl Standard Tip

                    CommandBase.SubToolClassID_ASPIRATE = SubtoolClassID_Aspirate;

                    Console.WriteLine("SPEmx Bidirectional Setting:: " + Variables[EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE].Value + "  --- Cartridge Aspirate: " + SubtoolClassID_Aspirate);
                }
            }

            // Get the Dispense subtool class based on a couple of user define task variables
            SubtoolClassID_Dispense = "0801"; // 5 µl Standard Tip (Reduced Priming Volume)

            // Define Task operation
            AspirateDispenseType = TaskData.AspDispType.ASPIRATEDISPENSE;
        }

        // ExecuteValidation is called at run time (before Execute).  It validates any
        // variables which may be dependent on other commands executed previously in the method.        
        public override TaskCompletion ExecuteValidation()
        {
            // In export mode with all groups assigned, the task is simulated by running Execute
            // and marked completed. Every other mode returns Completed with no checks.
            if (ProcessMode == EnumProcessMode.EXPORT && InputGroupIndex > -1 && AuxGroupIndex > -1 && OutputGroupIndex > -1)
            {
                // Simulate and validate the task here... limited info
                this.Execute();

                Completed = true;
            }

            return TaskCompletion.Completed;
        }

        /// <summary>
        /// This function is called immediately before Task Execution
        /// </summary>
        /// <returns></returns>
        public override TaskCompletion Validate()
        {
            // *** VALIDATION FOR AQUEOUS ***
            float massloadvol    = Variables[EnumVarName.SPE_AQ_LOAD_VOLUME].SingleValue;          // Priming volume
            float sampleLoadVol  = Variables[EnumVarName.LOAD_VOLUME].SingleValue;                 // Sample volume
            float deadVolume     = 0;                                                              // Tube dead volume
            
            TaskData.PiercerPositions ppos = new TaskData.PiercerPositions();
            string primeMode      = Variables[EnumVarName.SPE_PRIME_MODE].Value.Trim().ToUpper();
            string primeDispenseOption = Variables[EnumVarName.SPE_PRIME_VOLUME_DESTINATION].Value.Trim().ToUpper();

            float primeVol = Variables[EnumVarName.SPE_EQ_PRIME_VOLUME].SingleValue;
            int capacityFactor = Variables[EnumVarName.SPE_CARTRIDGE_CAPACITY].IntegerValue;
            int primeConcurrent = 1;

            // Dead volume defaults to 0 when the task has no such variable.
            if (Variables.Contains(EnumVarName.DEAD_VOLUME)) deadVolume = Variables[EnumVarName.DEAD_VOLUME].SingleValue;

            try
            {
                // --- Check for valid PRIME Volume variable value ---
                if (massloadvol == 0)
                {
                    Validate(string.Format("WARN:<point>The SPEmx priming volume has not been set. This should be set to at least the dead volume of the SPEmx " +
                        "cartridge used, and slightly more if priming 'to waste' or back into the 'sample tube', otherwise the dispensed collected volume will be reduced by the SPEmx cartridge dead volume.", 
                        sampleLoadVol, massloadvol, TaskTool.ToolClass.MaxVolume));
                    return TaskCompletion.Error;
                }

                // --- Check for input tube exceeding the max volume of the pipette ---
                if (sampleLoadVol + massloadvol > TaskTool.ToolClass.MaxVolume)
                {
                    Validate(string.Format("<point>The SPEmx priming volume ({0} µL) plus the SPEmx cleanup collection volume ({1} µL) exceedes the {2} µL maximum tool volume.",
                       sampleLoadVol, massloadvol, TaskTool.ToolClass.MaxVolume));
                    return TaskCompletion.Error;
                }

                // This check is made out of the base routine because the tips contain cartridge with different aspirate values
                if (InputGroupIndex > -1 && AuxGroupIndex > -1 && OutputGroupIndex > -1)
                {
                    // This check is only necessary for Aqueous or Organic SPE tasks
                    TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, ppos.Aspirate, deadVolume, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate, true), false);

                    // Ensure the resulting quantities across all three groups are equal
                    if (InputDeckGroup.ObjectCount != AuxDeckGroup.ObjectCount || InputDeckGroup.ObjectCount != OutputDeckGroup.ObjectCount)
                    {
                        Validate(string.Format("<point>The number of SPEmx cartridges must be the same as the sample tubes and output tubes"));
                        return TaskCompletion.Error;
                    }

                    // Determine if any Aux tubes are used
                    bool someAuxUsed = false;
                    for (int index = 0; index < (AuxDeckGroup.ObjectCount - 1); index++)
                    {
                        if (AuxDeckGroup.DeckObjects[index].SetTubeVolume > 0)
                        {
                            someAuxUsed = true;
                            break;
                        }
                    }

                    // Set loop logic to ensure only one loop of Aux tubes
                    int auxIndex = 0;
                    // Simulates the tube volumes, one sample tube, cartridge and output tube per
                    // index, so that shortages are reported before the run starts.
                    while (true)
                    {
                        float primeToWasteVol = 0.0f;

                        // Because && binds tighter than ||, priming happens in two cases: in AUTO
                        // mode when the tool's previous group differs from the aux group, or
                        // always in ALWAYS mode.
                        if (primeMode == "AUTO" && TaskTool.PrevUsed_Group != AuxGroupIndex || primeMode == "ALWAYS")
                        {
                            switch (primeDispenseOption)
                            {
                                case "TO WASTE":
                                    // Priming to waste draws the prime volume once per unit of
                                    // cartridge capacity. For example, 10 µL with a capacity of 3
                                    // removes 30 µL from the sample tube.
                                    primeToWasteVol = primeVol * capacityFactor;
                                    break;
                                case "TO TUBE (FIRST TO WASTE)":
                                    // In this mode only the first prime goes to waste, so a single
                                    // prime volume is taken from the tube. Any other destination
                                    // removes nothing here.
                                    primeToWasteVol = primeVol;
                                    break;
                            }

                            // REMOVAL OF PRIMING VOLUME
                            if (primeToWasteVol > 0 && AuxDeckGroup.DeckObjects[auxIndex].SetTubeVolume > 0)
                            {
                                // Check the available volume before subtracting, so the tube's
                                // in-tube volume never goes below what can be drawn for the prime.
                                if (primeToWasteVol > AuxDeckGroup.AvailableInTubeVolume(auxIndex))
                                {
                                    Validate("<point> Insufficient useable volume in at least one sample tube to complete the Prime to waste.");
                                    return TaskCompletion.Error;
                                }
                                AuxDeckGroup.DeckObjects[auxIndex].InTubeVolume -= primeToWasteVol;
                            }
                        }

                        // ASPIRATION FROM SAMPLE VIAL
                        if (AuxDeckGroup.AvailableInTubeVolume(auxIndex) > 0 && sampleLoadVol > AuxDeckGroup.AvailableInTubeVolume(auxIndex))
                        {
                            Validate("<point>Total volume aspirated from at least one sample tube exceedes the useable volume");
                            return TaskCompletion.Error;
                        }
                        // primeConcurrent is fixed at 1, so exactly one sample load volume is
                        // removed per tube.
                        AuxDeckGroup.DeckObjects[auxIndex].InTubeVolume -= sampleLoadVol * primeConcurrent;

                        // ADD TO WASTE TUBES
                        if (OutputDeckGroup.CurrentRack.MaxTubeVolume != -1 && OutputDeckGroup.DeckObjects[auxIndex].InTubeVolume + sampleLoadVol > OutputDeckGroup.CurrentRack.MaxTubeVolume)
                        {
                            Validate(string.Format("<point>Total volume added to the Output Tubes exceedes their {0} µL maximum volume", OutputDeckGroup.CurrentRack.MaxTubeVolume));
                            return TaskCompletion.Error;
                        }
                        // Output tubes are indexed by the aux index, which relies on the
                        // equal-count check above.
                        OutputDeckGroup.DeckObjects[auxIndex].InTubeVolume += sampleLoadVol;

                        // If no aux tube has a set volume, only the first position is simulated
                        // and the loop ends.
                        if (!someAuxUsed) break;
                        auxIndex++;
                        // The loop stops after a single pass over the aux tubes and never wraps
                        // back to the first tube.
                        if (auxIndex >= AuxDeckGroup.ObjectCount) break;
                    }
                }

                return TaskCompletion.Completed;
            }
            catch {	return TaskCompletion.Error; }
        }

        // This function is called at the end of every Task as defined by the procedure class
        // method EndTaskInLabOut
        public override TaskCompletion ProcessEndOfTask(string washType = "")
        {
            return EndOfTask.ProcessEndOfTask_SPEed(this, EndingGroup, washType);
        }

        /// <summary>
        /// Washs syringe
        /// </summary>
        public override void Wash()
        {
            SPEmx_Common.Wash(this, SubtoolClassID_Aspirate);
        }

        /// <summary>
        /// Manage the syringe flow in the case of a MultiSampling device to preven incorrect cross contamination
        /// </summary>
        public override void ManageAspirateSubtool()
        {
            LH_SPEed.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }


        /// <summary>
        /// Primes the cartridge; no priming is done when the bidirectional flow mode is on or not defined
        /// </summary>
        /// <param name="refillingSyringe"></param>
        /// <param name="getPrimeStatusOnly"></param>
        /// <returns></returns>
        public override bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            // Priming is skipped, and reported as not done, when bidirectional flow is ON or the
            // mode variable is missing.
            if (!Variables.Contains(EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE) || Variables[EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE].Value == "ON") return false;

            return SPEmx_Common.Prime(this, refillingSyringe, getPrimeStatusOnly);
        }

        public override void ManagePreDispenseSubtool()
        {
            SPEmx_Common.ManageDispenseSubTool(this, PreDispenseMethod);
        }

        public override void ManageDispenseSubtool()
        {
            SPEmx_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        /// <summary>
        /// Replace the current SPCartridge with the next SPCartridge form the group
        /// </summary>
        /// <returns></returns>
        public override CompletionCode ParkCartridge()
        {
            // Returns the completion code from replacing the cartridge with the next one in the
            // cartridge group.
            return SPEmx_Common.ReplaceSPEed(SPECartridgeGroup);
        }
    }

    [wfTaskAttribute]
    public class SPEmx_Wash : SPEmx_CEW
    {
        public SPEmx_Wash()
        {
            BitmapName = "SPEmx Cartridge - Wash.bmp";
            TaskID = "TKD404";
            BaseName = "SPEmx Wash";
            SortOrder = gTaskSortOrder.SPE_MX_WASH;

            TaskProcedure = "Wash SPE Cartridge";
            IsVisible = false;

            AuxGroupID = "Wash Source";
            OutputGroupDesc = "Wash dispense group";

            // The wash step validates output quantity only, like equilibrate.
            TaskQtyValidation = "O=HI";
        }

        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Wash";
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|TO COLLECT TUBES|IN RACK";

                CheckTool();
                // CheckTool leaves TaskTool null on failure, so no variables are loaded without a
                // tool.
                if (TaskTool == null) return;              // Abort on error
                TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0801");  // Get the subtool class for  5 µL tip

                LoadToolVariables();                       // Load the tool variables
                Variables.Add(new wfTaskVariable(EnumVarName.SPE_BIDIRECTIONAL_FLOW_MODE, EnumDataType.REFERENCE, "SPEmx Bidirectional", "ON|OFF", "OFF", "", (decimal)3.2, false));
                DisplayVariableValue2 = AppGlobals.MICRO_SPE_FLOW_MODE_UNIDIRECTIONAL;
                LoadTaskGeneralVariables(true);
                SPEmx_Common.LoadTaskWashAndRinseVariables(this);
                SPEmx_Common.LoadTaskPiercerWashVariables(this);
                SPEmx_Common.LoadTaskPrimeVariables(this);
                LoadTaskAdvancedVariables(6.0m);

                // Sequential tasks cannot use an air gap, so the variable is hidden.
                if (isSequentialTask) Variables[EnumVarName.AIRGAP].IsHidden = true;   // Do not allow an airgap in sequential tasks
                m_sourceVerbPast = "Washed";
            }
            catch (DbException e) { Error(e.Message); }
            catch (wfException e) { Error(e.Message); }
        }
    }
}
