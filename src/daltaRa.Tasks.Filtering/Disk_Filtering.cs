/*
 * Defines a liquid-handling workflow task that draws sample from sample tubes, pushes it through a
 * disk filter and collects the filtrate in output tubes. The constructor fixes three deck groups:
 * filters as input, sample tubes as the auxiliary source and filtered tubes as the output target.
 * LoadVariables builds the editable parameter list from the active tool's limits, and
 * AdjustVariables later refreshes the holdup-waste choices. Execute reads those variables by name,
 * so LoadVariables must have run first. In validation mode Execute only does volume bookkeeping
 * across the tubes. Otherwise it picks up a needle, washes, primes and aspirates, then swaps the
 * needle for a filter, dispenses the holdup and the filtrate, and hands off to EndOfTask, sharing
 * state through CommandBase throughout.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.Accessories;
using daltaRa.BusinessLayer;
using daltaRa.Commands;
using daltaRa.Common;
using static daltaRa.Common.DeckGroups;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using TaskData = daltaRa.Common.TaskData;
using ToolData = daltaRa.Common.ToolData;


namespace daltaRa.Tasks.Filtering {
[wfTask()]
public class Disk_Filtering : wfTaskBase, IDbXmlPersist {
        /// <summary>
        /// Sets only fixed configuration here; no tool, deck or database lookups happen until
        /// LoadVariables and Execute.
        /// </summary>
        public Disk_Filtering()
        {

            this.TaskID = "FDD001";
            this.IsVisible = true;
            this.BaseName = "Filter Samples";

            this.EditTaskType = EnumTaskType.Sample;

            // Input group: the filters, handled one at a time (SingleIn); Execute picks each
            // filter from InputDeckGroup with LH_Filtering.PickupFilter.
            this.HasInputGroup = EnumHasGroup.Yes;
            this.InputGroupID = "Disk Filter";
            this.InputGroupDesc = "Disk Filters";
            this.InputObjectType = "FILTER";
            this.InputRackFunction = "RACK";
            this.InputAccessories = "7719";
            this.InputIsType = EnumGroupIs.SingleIn;

            this.TaskFunction = TaskData.LHFunction.Filtering;

            // Auxiliary group: the sample tubes that Execute aspirates from (AuxDeckGroup); volume
            // checks in validation are made against these tubes.
            this.HasAuxGroup = EnumHasGroup.Yes;
            this.AuxGroupID = "Sample Tube";
            this.AuxGroupDesc = "Sample Tubes";
            this.AuxObjectType = "TUBE";
            this.AuxRackFunction = "RACK";
            this.AuxIsType = EnumGroupIs.Source;

            // Output group: the tubes that receive the filtered liquid; validation adds the
            // filtered volume to them index by index.
            this.HasOutputGroup = EnumHasGroup.Yes;
            this.OutputGroupID = "Filtered Sample Tube";
            this.OutputObjectType = "TUBE";
            this.OutputRackFunction = "RACK";
            this.OutputIsType = EnumGroupIs.Target;

            // Filtering8 is the only tool type offered; the switch in LoadVariables adds
            // piercer-wash variables only for tool types other than the three it lists.
            this.ToolType_Options = new List<ToolData.EnumToolType>{ToolData.EnumToolType.Filtering8};
            this.CommonTool = false;

            this.TaskQtyValidation = "CI=A:O=A";
            this.SecPerSample = 30;

            // Wash and prime both work on the auxiliary group, which is the group Execute passes
            // to WashController and PrimeController.
            this.WashGroup = EnumGroupType.Auxillary;
            this.PrimeGroup = EnumGroupType.Auxillary;

            // TaskProcedure mirrors BaseName; Execute copies it into
            // WF_RUN_TIME.WorkflowRunTimeData before running.
            this.TaskProcedure = this.BaseName;
        }

        /// <summary>
        /// Holds no resources of its own, so disposal goes straight to the base class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds Variables in display order; the decimal passed last to each entry groups it under
        /// a heading (1, 3 and 4 are headings, 1.2, 3.1 and 4.2 sit under them). If no tool is
        /// available nothing is added. A DbException or wfException stops the list part-way and is
        /// reported through Error, while other exceptions propagate.
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                // volRange is the upper bound for every volume variable below; it is replaced by
                // the tool's MaxVolume before any of them is created.
                int volRange = 150;
                CheckTool();
                // LoadToolVariables must succeed before the ToolVariables lookups below, which
                // take their low, high and default values from the tool.
                if (CommandBase.TaskTool == null) { return ; }
                //-- base configuration
                BaseClass = "LH_Filtering";
                //-- generated in ancestor
                LoadToolVariables();
                // For example, a tool with a 1000 µL MaxVolume gives every volume variable a
                // 0–1000 µL range and a 3000 µL piercer-dry cap further down.
                volRange = CommandBase.TaskTool.ToolClass.MaxVolume;
                float z = (float)100;
                // z, 150 mm below the cap, is the upper limit for both needle-position variables,
                // whatever the tool's volume.
                z = 150;

                // Execute reads this as intAspVol, the volume that ends up in each output tube;
                // range 1 to volRange, default 0.
                Variables.Add(new wfTaskVariable(EnumVarName.OutputVolume, EnumDataType.Single, "Filtered Volume to Collect", 1, volRange, 0, "µL" , Convert.ToDecimal(0.1)));
                Variables.Add(new wfTaskVariable(EnumVarName.HasEquipment, EnumDataType.YN, "Requires Serial No. Tool", "Yes|No", "No", "", Convert.ToDecimal(0.1), true));
                
                // Holdup defaults to 650 µL. Validation fails on 0, and also when OutputVolume +
                // holdup exceeds the tool's MaxVolume: 400 + 650 = 1050 > 1000 fails.
                Variables.Add(new wfTaskVariable(EnumVarName.FilterHoldUpVolume, EnumDataType.Single, "Filter Holdup Volume", 0, volRange, 650, "µL" , Convert.ToDecimal(0.2)));
                // Three fixed choices followed by the tube deck groups. AdjustVariables rebuilds
                // this list, and Execute treats a value containing ":" as a deck-group reference.
                Variables.Add(new wfTaskVariable(EnumVarName.FilterHoldup_WasteTo, EnumDataType.TaskLocation, "Filter Holdup Waste To", "TO WASH STATION|TO SAMPLE TUBE|TO FILTERED SAMPLE TUBE|" + CommandBase.GetDeckGroupListByObjectType("TUBE", null, false), "TO WASH STATION", "", Convert.ToDecimal(0.2), true));
                
                Variables.Add(new wfTaskVariable("Sample Parameters", EnumDataType.Heading, "Filtering Settings", default(EnumVarName), Convert.ToDecimal(1)));
                
                // Default "Auto". Execute reads this value as objDeadVol when the variable exists,
                // and otherwise keeps the -1000 value that stands for no set position.
                Variables.Add(new wfTaskVariable(EnumVarName.AspirateNeedlePos, EnumDataType.Single, 2, "Aspirate Needle Position <Auto>", 1, z, "Auto", "mm below cap", Convert.ToDecimal(1.2), false));
                // Low, high and default are all taken from the tool's own AspirateFlowrate
                // variable.
                Variables.Add(new wfTaskVariable(EnumVarName.AspirateFlowrate, EnumDataType.Single, "Aspirate Flowrate", ToolVariables[EnumVarName.AspirateFlowrate].SingleLow, ToolVariables[EnumVarName.AspirateFlowrate].SingleHigh, ToolVariables[EnumVarName.AspirateFlowrate].SingleValue, "µL/sec", Convert.ToDecimal(1.2), false));
                // Range is a fixed 0–360 s; only the default comes from the tool, converted to
                // text.
                Variables.Add(new wfTaskVariable(EnumVarName.AspiratePause, EnumDataType.Single, "Aspirate Pause", 0, 360, Convert.ToString(ToolVariables[EnumVarName.AspiratePause].IntegerValue), "Sec", Convert.ToDecimal(1.2), false));
                
                // Same scheme as the aspirate position; Execute reads it as objDeadVolDisp for the
                // dispense side.
                Variables.Add(new wfTaskVariable(EnumVarName.DispenseNeedlePos, EnumDataType.Single, 2, "Dispense Needle Position <Auto>", 1, z, "Auto", "mm below cap", Convert.ToDecimal(1.2), false));
                Variables.Add(new wfTaskVariable(EnumVarName.DispenseFlowrate, EnumDataType.Single, "Filtering Dispense Flowrate", ToolVariables[EnumVarName.DispenseFlowrate].SingleLow, ToolVariables[EnumVarName.DispenseFlowrate].SingleHigh, ToolVariables[EnumVarName.DispenseFlowrate].SingleValue, "µL/sec", Convert.ToDecimal(1.2), false));
                Variables.Add(new wfTaskVariable(EnumVarName.DispensePause, EnumDataType.Single, "Dispense Pause", ToolVariables[EnumVarName.DispensePause].IntegerLow, ToolVariables[EnumVarName.DispensePause].IntegerHigh, ToolVariables[EnumVarName.DispensePause].IntegerValue, "Sec", Convert.ToDecimal(1.2), false));

                Variables.Add(new wfTaskVariable(EnumVarName.InOutPositionMatch, EnumDataType.YN, "Match Input to Output tube positions", "Yes|No", "Yes", "", Convert.ToDecimal(1.2), false));

                //-- Common Tool Variables
                Variables.Add(new wfTaskVariable(EnumVarName.WashSettings, EnumDataType.Heading, "Tool Wash Settings", EnumVarName.WashMethod, Convert.ToDecimal(3)));
                // Offers AUTO, ALWAYS or NEVER as the wash choices.
                Variables.Add(new wfTaskVariable(EnumVarName.WashMethod, EnumDataType.YN, "Tool Wash Method", "AUTO|ALWAYS|NEVER", "AUTO", "", Convert.ToDecimal(3.1), false));
                // Wash source: the wash station, the rinse needle, or any deck group of TUBE or
                // LI_PORT objects.
                Variables.Add(new wfTaskVariable(EnumVarName.WashSource, EnumDataType.TaskLocation, "Wash tool using", "WASH STATION|RINSE NEEDLE|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LI_PORT"),null,false), "WASH STATION", "", Convert.ToDecimal(3.1), true));
                Variables.Add(new wfTaskVariable(EnumVarName.WashWasteLocation, EnumDataType.TaskLocation, "Wash waste to", "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT")), "WASTE STATION", "", Convert.ToDecimal(3.1), true));
                // Both rinse times are fixed 0–360 ranges defaulting to 0.
                Variables.Add(new wfTaskVariable(EnumVarName.WashPrerinseTime, EnumDataType.Integer, "Needle pre-rinse time in Wash Station", 0, 360, 0, "", Convert.ToDecimal(3.3), false));
                Variables.Add(new wfTaskVariable(EnumVarName.WashTime, EnumDataType.Integer, "Needle Rinse Time", 0, 360, 0, "Sec", Convert.ToDecimal(3.3), false));
                // Upper bound follows tool volume; the default is the tool's WashVolume integer
                // value.
                Variables.Add(new wfTaskVariable(EnumVarName.WashVolume, EnumDataType.Single, "Tool Wash Volume", 0, volRange, ToolVariables[EnumVarName.WashVolume].IntegerValue, "µL" , Convert.ToDecimal(3.2), false));
                // DefaultSingle supplies the low bound, high bound and default by name; the
                // one-argument form used on the next line returns the default.
                Variables.Add(new wfTaskVariable(EnumVarName.WashAspirateFlowrate, EnumDataType.Single, "Tool Wash Aspirate Flowrate", DefaultSingle("WashAspirateFlowrate", DefaultValue.Low), DefaultSingle("WashAspirateFlowrate", DefaultValue.High), DefaultSingle("WashAspirateFlowrate", DefaultValue.Value), "µL/sec", Convert.ToDecimal(3.2), false));
                Variables.Add(new wfTaskVariable(EnumVarName.WashAspiratePause, EnumDataType.Single, "Wash Aspirate Pause", DefaultSingle("WashAspiratePause", DefaultValue.Low), DefaultSingle("WashAspiratePause", DefaultValue.High), DefaultSingle("WashAspiratePause"), "Sec", Convert.ToDecimal(3.4), false));
                Variables.Add(new wfTaskVariable(EnumVarName.WashDispenseFlowrate, EnumDataType.Single, 1, "Tool Wash Dispense Flowrate", DefaultSingle("WashDispenseFlowrate", DefaultValue.Low), DefaultSingle("WashDispenseFlowrate", DefaultValue.High), DefaultSingle("WashDispenseFlowrate", DefaultValue.Value), "µL/sec", Convert.ToDecimal(3.4), false));
                Variables.Add(new wfTaskVariable(EnumVarName.WashDispensePause, EnumDataType.Single, "Wash Dispense Pause", DefaultSingle("WashDispensePause", DefaultValue.Low), DefaultSingle("WashDispensePause", DefaultValue.High), DefaultSingle("WashDispensePause", DefaultValue.Value), "Sec", Convert.ToDecimal(3.4), false));
                // Cycle count is limited to 0–50, with the default from DefaultInt.
                Variables.Add(new wfTaskVariable(EnumVarName.WashCycles, EnumDataType.Integer, "Tool Wash Cycles", 0, 50, DefaultInt(EnumVarName.WashCycles), "", Convert.ToDecimal(3.2), false));

                // Three times the tool volume, capped at 5000 µL: a 1000 µL tool gives 3000, a
                // 2500 µL tool gives 7500, which is cut to 5000. It is used only as the
                // PiercerDryVolume upper bound.
                var maxWasteTubeVolume = volRange * 3;
                if (maxWasteTubeVolume > 5000)
                {
                    maxWasteTubeVolume = 5000;
                }

                // The two Luer pipette tips and Filtering8 get no piercer settings; any other tool
                // type adds the four piercer-wash variables.
                switch (ToolType)
                {
                    case ToolData.EnumToolType.LuerPipetteTip12:
                    case ToolData.EnumToolType.LuerPipetteTip6:
                    case ToolData.EnumToolType.Filtering8:
                        break;
                    default:
                        Variables.Add(new wfTaskVariable(EnumVarName.WashPiercer, EnumDataType.YN, "Wash piercer after tool wash", "YES|NO", "NO", "", Convert.ToDecimal(3.5), true));
                        Variables.Add(new wfTaskVariable(EnumVarName.PiercerWashVolume, EnumDataType.Single, "Piercer wash volume", 0, volRange, DefaultSingle("PiercerWashVolume", DefaultValue.Value), "µL", Convert.ToDecimal(3.5), false));
                       Variables.Add(new wfTaskVariable(EnumVarName.PiercerWashCycles, EnumDataType.Integer, "Piercer Wash Cycles", 0, 50, DefaultSingle("PiercerWashCycles", DefaultValue.Value), "", Convert.ToDecimal(3.5), false));
                        Variables.Add(new wfTaskVariable(EnumVarName.PiercerDryVolume, EnumDataType.Single, "Piercer air dry volume", 0, maxWasteTubeVolume, DefaultSingle("PiercerDryVolume", DefaultValue.Value), "µL", Convert.ToDecimal(3.5), false));
                        break;
                }

                //-- Common Tool Variables
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeSettings, EnumDataType.Heading, "Prime Settings", EnumVarName.PrimeMethod, Convert.ToDecimal(4)));
                // In validation, AUTO counts a prime only when the tool was last used on a
                // different group than the sample tubes; ALWAYS counts one every time.
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeMethod, EnumDataType.YN, "Prime Type", "AUTO|ALWAYS|NEVER", "AUTO", "", Convert.ToDecimal(4.1), false));
                // Validation charges sample tubes differently per option: TO WASTE takes volume ×
                // cycles, TO TUBE (First to Waste) takes one volume, and TO TUBE takes nothing.
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeFlowOption, EnumDataType.YN, "Prime Method", "TO TUBE|TO TUBE (First to Waste)|TO WASTE", "TO WASTE", "", Convert.ToDecimal(4.1), false));

                // The label follows PrimeFlowOption's value at the moment this list is built: TO
                // WASTE gives the all-volume wording and any other option the first-volume
                // wording.
                var throwAwayLabel = "Dispense first Prime volume to";
                if (Variables[EnumVarName.PrimeFlowOption].Value == "TO WASTE")
                {
                    throwAwayLabel = "Dispense Prime volume to";
                }

                // Execute resolves the chosen location with GetTaskDeckGroup into
                // CommandBase.PrimeTo_DeckGroup before priming.
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeLocation, EnumDataType.TaskLocation, throwAwayLabel, "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(""), "WASTE STATION", "", Convert.ToDecimal(4.1), false));
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeVolume, EnumDataType.Single, "Prime Volume", 0, volRange, DefaultSingle("PrimeVolume"), "µL",  Convert.ToDecimal(4.2), false));
                // Prime flowrates have a fixed lower bound of 1 µL/sec; only the high bound and
                // default come from the defaults table.
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspirateFlowrate, EnumDataType.Single, "Prime Aspirate Flowrate", 1, DefaultSingle("PrimeAspirateFlowrate", DefaultValue.High), DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Value), "µL/sec", Convert.ToDecimal(4.2), false));
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspiratePause, EnumDataType.Single, "Prime Aspirate Pause", 0, 360, DefaultSingle("PrimeAspiratePause"), "Sec", Convert.ToDecimal(4.2), false));
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeDispenseFlowrate, EnumDataType.Single, "Prime Dispense Flowrate", 1, DefaultSingle("PrimeDispenseFlowrate", DefaultValue.High), DefaultSingle("PrimeDispenseFlowrate"), "µL/sec", Convert.ToDecimal(4.2), false));
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeDispensePause, EnumDataType.Single, "Prime Dispense Pause", 0, 360, DefaultInt("PrimeDispensePause"), "Sec", Convert.ToDecimal(4.2), false));
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeCycles, EnumDataType.Integer, "Prime Cycles", 0, 50, DefaultInt("PrimeCycles"), "", Convert.ToDecimal(4.2), false));


                // Shows OutputVolume as the task's headline value.
                DisplayVariableLabel = "Filtered Volume";
                DisplayVariableValue = EnumVarName.OutputVolume.ToString();
            }
            catch (DbException e)
            {
                Error(e.Message);
            }
            catch (wfException e)
            {
                Error(e.Message);
            }
        }

        /// <summary>
        /// Only acts once Variables has entries, that is, after a successful LoadVariables. Every
        /// exception is caught and reported through Error.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                if ((Variables != null) && (Variables.Count() > 0))
                {
                    // Starts from the deck groups the current tool can reach; the sample and
                    // output groups are removed because they already appear as the fixed TO SAMPLE
                    // TUBE and TO FILTERED SAMPLE TUBE choices.
                    var deckGroups = CommandBase.GetDeckGroupListByTool(DeckGroups, ToolClassID);
                    if (AuxDeckGroup != null)
                    {
                        // Matching is done on the groups' short-string form, the same form the
                        // list entries use.
                        deckGroups.RemoveAll(d => d == AuxDeckGroup.ToShortString());
                    }
                    if (OutputDeckGroup != null)
                    {
                        deckGroups.RemoveAll(d => d == OutputDeckGroup.ToShortString());
                    }

                    // Rebuilds the holdup-waste choices from the filtered group list, keeping the
                    // three fixed options first.
                    Variables[EnumVarName.FilterHoldup_WasteTo].ListData = "TO WASH STATION|TO SAMPLE TUBE|TO FILTERED SAMPLE TUBE|" + CommandBase.GetDeckGroupListByObjectType("TUBE", deckGroups, false);

                    // A saved choice that is no longer in the rebuilt list, such as a group
                    // removed from the deck, is reset to "*". A value that is already "*" is left
                    // as it is.
                    var val = Variables[EnumVarName.FilterHoldup_WasteTo].Value;
                    if (!Variables[EnumVarName.FilterHoldup_WasteTo].Data.Contains(val) && val != "*")
                    {
                        Variables[EnumVarName.FilterHoldup_WasteTo].Value = "*";
                    }
                    // Runs after the list refresh so the general adjustment for LH_Filtering sees
                    // the updated choices.
                    AdjustTask.Variables(this, BaseClass);
                }
            }
            catch (Exception e)
            {
                Error(e.Message);
            }
        }

        /// <summary>
        /// Returns an empty string whatever type and index are asked for.
        /// </summary>
        public override object Construct(string type, object index)
        {
            return string.Empty;
        }

        /// <summary>
        /// In validation mode, with all three groups assigned (index above -1), this runs Execute,
        /// which takes its validation branch, and marks the task Completed. Problems are reported
        /// through Execute's Validate messages, and this method returns TaskValidated in every
        /// case.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (ProcessMode == EnumProcessMode.__Validation__)
            {
                if ((InputGroupIndex > -1) && (AuxGroupIndex > -1) && (OutputGroupIndex > -1))
                {
                    Execute();
                    Completed = true;
                }
            }
            return TaskCompletion.TaskValidated;
        }

        /// <summary>
        /// Has two paths. In validation mode it checks and books volumes, then returns. Otherwise
        /// it runs the physical needle, wash, prime, aspirate, filter and dispense cycle for one
        /// tube. Exit runs on every path through the finally block.
        /// </summary>
        public override TaskCompletion Execute()
        {
            // Returned unchanged on the early exits: no tool, a failed move to the next object, or
            // groups that are not assigned.
            TaskCompletion tR = TaskCompletion.NoCompletion;

            try
            {
                CheckTool();
                if (CommandBase.TaskTool == null) { return tR; }

                // With 8 filters (ObjectCount 8), reaching CurrentObjIndex 7 ends the task here as
                // validated, without any further work.
                if (InputDeckGroup.ObjectCount - 1 == InputDeckGroup.CurrentObjIndex)
                {
                    return TaskCompletion.TaskValidated;
                }
                
                // Published on CommandBase before any command class runs, since they read the
                // shared state there.
                CommandBase.TaskFunction = TaskFunction;

                //-- ToolSubCartridge
                int intNeedleDepth = Variables[EnumVarName.AspiratePause].IntegerValue;
                float sngAzVelocity = Variables[EnumVarName.AspirateFlowrate].SingleValue;

                //handle SubtoolClassID_Aspirate (no ADS subtool)
                SubtoolClassID_Aspirate = "0700";
                if (Variables.Contains(EnumVarName.BarcodeSubTool)) { SubtoolClassID_Aspirate = Variables[EnumVarName.AspirateNeedlePos].Value; }
                // SubtoolClassID_Dispense is what gets discarded into the bin after dispensing, so
                // it must name the filter subtool the tool holds at that point.
                SubtoolClassID_Dispense = "0710";
                if (Variables.Contains(EnumVarName.DispenseBarcodeSubTool)) { SubtoolClassID_Dispense = Variables[EnumVarName.DispenseBarcodeSubTool].Value; }

                //-- ToolLiquidHandlingParameter
                float objDeadVol = -1000;
                if (Variables.Contains(EnumVarName.AspirateNeedlePos))
                {
                    objDeadVol = Variables[EnumVarName.AspirateNeedlePos].SingleValue;
                }

                // -1000 stands for "no position set"; the needle-height check before aspirating is
                // skipped when objDeadVol keeps this value.
                float objDeadVolDisp = -1000;
                if (Variables.Contains(EnumVarName.DispenseNeedlePos))
                {
                    objDeadVolDisp = Variables[EnumVarName.DispenseNeedlePos].SingleValue;
                }
                var filterHoldUpVolume = Variables[EnumVarName.FilterHoldUpVolume].SingleValue;
                // Upper-cased so DispenseHoldUpVolume receives the choice in one case, whichever
                // way it was stored.
                var filterHoldUpDeckGroup = Variables[EnumVarName.FilterHoldup_WasteTo].Value.ToUpper();

                wfDeckGroup sourceGroup = null;
                // A value containing ":" names a deck group by index; for a value "A:3", the
                // second piece gives DeckGroups[3]. Otherwise sourceGroup stays null, and it is
                // passed by reference to DispenseHoldUpVolume.
                if (Variables[EnumVarName.FilterHoldup_WasteTo].Value.Contains(":") && DeckGroups != null)
                {
                    var groupIndex = Convert.ToInt16(MyString.GetSplit(1, Variables[EnumVarName.FilterHoldup_WasteTo].Value, ":"));
                    sourceGroup = DeckGroups[groupIndex];
                }

                // The filtered volume per tube, taken as a float.
                var intAspVol = Variables[EnumVarName.OutputVolume].SingleValue;
                var intPause = Variables[EnumVarName.DispensePause].IntegerValue;
                var dispFlowRate = Variables[EnumVarName.DispenseFlowrate].SingleValue;

                // Piercer mode and flowrate adjustments are applied before the wash and prime
                // settings are read and used.
                TaskData.PiercerPositions piercerSettings = SetPiercerMode();
                SetFlowRateAdjustments();

                // Fixed at 1, so validation takes exactly one filtered volume from each sample
                // tube.
                var sngMultiplier = 1;

                //-- Wash
                var washTime = Variables[EnumVarName.WashTime].IntegerValue;
                var washMethod = Variables[EnumVarName.WashMethod].Value.Trim().ToUpper();
                Variables["WashMethod"].Value.Trim().ToUpper();
                var sngWashMod = Variables[EnumVarName.WashVolume].SingleValue;
                var intWashCycles = Variables[EnumVarName.WashCycles].IntegerValue;
                var sngWashSuckBackSpeed = Variables[EnumVarName.WashAspirateFlowrate].SingleValue;
                var sngWashDispSpeed = Variables[EnumVarName.WashDispenseFlowrate].SingleValue;
                // Runs after the wash values are read and before the prime values are read.
                SetWashLiquids();

                //-- Prime
                string primeMethod = Variables[EnumVarName.PrimeMethod].Value.Trim().ToUpper();
                var primeFlowOption = Variables[EnumVarName.PrimeFlowOption].Value.Trim().ToUpper();
                var sngPrimeMod = (float)Variables[EnumVarName.PrimeVolume].SingleValue;
                var sngPrimeSuckBackSpeed = Variables[EnumVarName.PrimeAspirateFlowrate].SingleValue;
                var intPrimeSuckBackPause = Variables[EnumVarName.PrimeAspiratePause].IntegerValue;
                var intPrimePause = Variables[EnumVarName.PrimeDispensePause].IntegerValue;
                var intPrimeCycles = Variables[EnumVarName.PrimeCycles].IntegerValue;
                var sngPrimeDispSpeed = Variables[EnumVarName.PrimeDispenseFlowrate].SingleValue;

                // The prime target and the collected task variables go onto CommandBase, where
                // PrimeController and the other commands pick them up.
                CommandBase.PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.PrimeLocation);
                CommandBase.taskVariables = LoadTaskVariables();
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = TaskProcedure;

                // The validation branch does volume bookkeeping on the deck objects and emits
                // Validate messages, then returns before any source/target setup or accessory
                // command.
                if (ProcessMode == EnumProcessMode.__Validation__)
                {
                    #region
                    try
                    {
                        // A zero holdup volume fails validation even though the message is marked
                        // WARN.
                        if (filterHoldUpVolume == 0)
                        {
                            Validate(string.Format("WARN:<point>The filter priming volume has not been set. This should be set to at least the dead volume of the filter, and slightly more if priming 'to waste' or back into the 'sample tube', otherwise the dispensed filtered volume will be reduced by the filter dead volume.", intAspVol, filterHoldUpVolume, CommandBase.TaskTool.ToolClass.MaxVolume));
                            return TaskCompletion.Failure;
                        }

                        // With a 1000 µL tool, 400 µL filtered + 650 µL holdup = 1050 µL, so
                        // validation fails here.
                        if (intAspVol + filterHoldUpVolume > CommandBase.TaskTool.ToolClass.MaxVolume)
                        {
                            Validate(string.Format("<point>The volume to filter ({0} µL) plus the volume to prime the filter ({1} µL) exceeds the {2} µL maximum tool volume.", intAspVol, filterHoldUpVolume, CommandBase.TaskTool.ToolClass.MaxVolume));
                            return TaskCompletion.Failure;
                        }

                        if ((InputGroupIndex > -1) && (AuxGroupIndex > -1) && (OutputGroupIndex > -1))
                        {
                            // Sets the sample tubes' dead volume, using the aspirate subtool's
                            // needle length, before any available-volume check, since
                            // AvailableInTubeVolume depends on it.
                            TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, piercerSettings.Aspirate, objDeadVol, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate, true));

                            // bNextAvailable becomes true if any tube from index 0 to
                            // ObjectCount-2 has a set volume. When it stays false, the loop below
                            // checks only tube 0.
                            var bNextAvailable = false;
                            for (var i = 0; i < (AuxDeckGroup.ObjectCount - 1); i++)
                            {
                                if (AuxDeckGroup.DeckObjects[i].SetTubeVolume > 0)
                                {
                                    bNextAvailable = true;
                                    break;
                                }
                            }

                            // Walks tubes 0 to ObjectCount-2; with ObjectCount 9 that is tubes 0
                            // to 7. Each pass takes prime and sample from a sample tube and adds
                            // the filtered volume to the output tube with the same index.
                            var intCurrentCnt = 0;
                            do
                            {
                                float prime_ThrowAwayMod = 0;

                                // Prime is counted when it is ALWAYS, or when it is AUTO and the
                                // tool was last used on a different group than the sample tubes.
                                if ((primeMethod == "AUTO" && CommandBase.TaskTool.PrevUsed_Group != AuxGroupIndex) || primeMethod == "ALWAYS")
                                {
                                    if (primeFlowOption == "TO WASTE")
                                    {
                                        //-- Prime to waste of fluidic pathway
                                        prime_ThrowAwayMod = sngPrimeMod * intPrimeCycles;
                                    }
                                    else if (primeFlowOption == "TO TUBE (FIRST TO WASTE)")
                                    {
                                        //-- Only Prime sample with first Cycle of Prime NOT Throw away.
                                        prime_ThrowAwayMod = sngPrimeMod;
                                    }

                                    // The prime volume is only taken from tubes that have a set
                                    // volume. For example, 100 µL × 3 cycles TO WASTE = 300 µL,
                                    // which fails against a tube with only 250 µL available.
                                    if (prime_ThrowAwayMod > 0 && AuxDeckGroup.DeckObjects[intCurrentCnt].SetTubeVolume > 0)
                                    {
                                        if (prime_ThrowAwayMod > AuxDeckGroup.AvailableInTubeVolume(intCurrentCnt))
                                        {
                                            string NeedleWarn = "<point> Insufficient usable volume in at least one sample tube to complete the Prime to waste.";
                                            Validate(NeedleWarn);
                                            return TaskCompletion.Failure;
                                        }

                                        AuxDeckGroup.DeckObjects[intCurrentCnt].InTubeVolume -= prime_ThrowAwayMod;
                                    }
                                }

                                // The check applies only to tubes with some available volume; a
                                // tube showing none is not compared, but it is still debited on
                                // the next line.
                                if (AuxDeckGroup.AvailableInTubeVolume(intCurrentCnt) > 0 && intAspVol > AuxDeckGroup.AvailableInTubeVolume(intCurrentCnt))
                                {
                                    Validate("<point>Total volume aspirated from at least one sample tube exceeds the usable volume");
                                    return TaskCompletion.Failure;
                                }

                                AuxDeckGroup.DeckObjects[intCurrentCnt].InTubeVolume -= intAspVol * sngMultiplier;
                                // -1 means the output rack has no volume limit. The check runs
                                // before the addition below, so it tests the volume already in the
                                // tube plus the volume about to be added.
                                if (OutputDeckGroup.CurrentRack.MaxTubeVolume != -1)
                                {
                                    if (OutputDeckGroup.DeckObjects[intCurrentCnt].InTubeVolume + intAspVol > OutputDeckGroup.CurrentRack.MaxTubeVolume)
                                    {
                                        Validate(string.Format("<point>Total volume added to the Output Tubes exceeds their {0} µL maximum volume", OutputDeckGroup.CurrentRack.MaxTubeVolume));
                                        return TaskCompletion.Failure;
                                    }
                                }
                                // Adds the filtered volume to the output tube at the same index as
                                // the sample tube, after the limit check above.
                                OutputDeckGroup.DeckObjects[intCurrentCnt].InTubeVolume += intAspVol;

                                // With no tube showing a set volume, only tube 0 is processed.
                                if (!bNextAvailable)
                                    break;
                                intCurrentCnt++;
                                // Stops at the same ObjectCount-1 boundary that the first loop
                                // uses.
                                if (intCurrentCnt >= AuxDeckGroup.ObjectCount - 1)
                                    break;
                            } while (true);
                        }
                        return TaskCompletion.TaskValidated;
                    }
                    catch
                    {
                        return TaskCompletion.Failure;
                    }
                    #endregion
                }

                // Sets the sample tubes as source and the output tubes as target for the commands
                // that follow.
                SetSourceAndTarget(EnumGroupType.Auxillary, EnumGroupType.Output);

                if (AdditionSourceIndex > -1 && AuxGroupIndex > -1 && OutputGroupIndex > -1)
                {
                    // When samples are missing, the task goes straight to end-of-task processing
                    // for the sample group.
                    if (SkipTaskForMissingSamples(AuxDeckGroup, EnumGroupType.Auxillary))
                    {
                        return EndOfTask.ProcessEndOfTask_Filter(this, AuxDeckGroup);
                    }

                    // Both the bin and the needle station must be installed; their IDs, taken as
                    // the part before ":", are used for every accessory command below.
                    Rack_Info.AccBin = Commands.Accessories.Instance.GetInstalledAcc_ByType("BIN");
                    if (Rack_Info.AccBin == string.Empty) return TaskCompletion.Failure;

                    Rack_Info.AccNeedleStation = Commands.Accessories.Instance.GetInstalledAcc_ByType("NEEDLESTATION");
                    if (Rack_Info.AccNeedleStation == string.Empty) return TaskCompletion.Failure;

                    // Resets the tube-top setting on all three groups. The luer object is used
                    // later to pick up the filter.
                    TubeCommands.Instance.SetTubeTop(InputDeckGroup, false, 0);

                    var luer = new LH_Filtering();
                    if (AuxDeckGroup != null)
                        TubeCommands.Instance.SetTubeTop(AuxDeckGroup, false, 0);
                    if (OutputDeckGroup != null)
                        TubeCommands.Instance.SetTubeTop(OutputDeckGroup, false, 0);

                    // Only in real runs, and only when a needle position was set: a position
                    // deeper than the rack's object height pauses, shows a dialog and stops the
                    // workflow.
                    if (objDeadVol != -1000 && ProcessMode != EnumProcessMode.__SimulateSingleTask__ && !Mode.IsDemo)
                    {
                        if (AuxDeckGroup.CurrentRack.ObjHeight < objDeadVol)
                        {
                            CommandBase.Paused = true;
                            Graphic(EnumGraphicCommandID.ShowDialog, string.Format("Needle position for aspirating the supernatant exceeds the height of the tube.{0}Workflow execution will be aborted", Environment.NewLine));
                            CommandBase.StopWorkflow("Incorrect setting for needle aspirate position");
                        }
                    }

                    Summary(String.Format("For each tube in <[InputGroupIndex],{0},{1}>, aspirate <[AspirateVolume]µL,{0},{1}> of Sample and filter into the Output Tubes in <[AuxGroupIndex], {0}, {1}>", GroupNo, TaskNo));
                    //This Check the available tubes and set up the available tubes for pipetting operation

                    var det = ScanForNextSampleOutputTubes(AuxDeckGroup, false);

                    //Need to check the result
                    if (det == TaskCompletion.NoMoreObject)
                    {
                        return EndOfTask.ProcessEndOfTask_Filter(this, AuxDeckGroup);
                    }

                    if (det != TaskCompletion.Completed)
                    {
                        return det;
                    }

                    CompletionCode NeedleReadyStatus = CompletionCode.Success;
                    // A filter that is not detected becomes a StoppedException with a length hint;
                    // any other failed pickup returns Error.
                    if ((NeedleReadyStatus = (CompletionCode)AccessoryBase.AccCommand(null, "PickupAspirationNeedle", Rack_Info.AccNeedleStation.Split(':')[0])) != CompletionCode.Success)   // Stop-N-Go Luer Loack Version.
                    {
                        if (NeedleReadyStatus == CompletionCode.FilterNotPickedUpSuccessfully)
                        {
                            throw new StoppedException(String.Format("Touch Off Probe: Needle/Filter Length not detected!{1}{0}", "Check Filter/Needle length: Recommended total (Needle + Filter) length is from 60mm to 79mm", Environment.NewLine));
                        }
                        return TaskCompletion.Error;
                    }

                    // Sets the dead volume again now that a needle is fitted, so that its length
                    // is used for positioning.
                    TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, piercerSettings.Aspirate, objDeadVol, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate));

                    //-- Handle wash process
                    if (CommandBase.WashMethod == "WASH STATION" ||
                        CommandBase.WashMethod == "RINSE NEEDLE" ||
                        (CommandBase.WashSource != null && CommandBase.WashSource.IsType(_STR.Cat("TUBE", "LI_PORT"), CommandBase.WashSource.StartPos, true)))
                    {
                        WashCommands.Instance.WashController(ToolData.EnumToolWash.EternalTool,
                            AuxDeckGroup, false, false, false, null);
                    }

                    // Needle pickup is requested again after washing, before moving to the sample.
                    if ((NeedleReadyStatus = (CompletionCode)AccessoryBase.AccCommand(null, "PickupAspirationNeedle", Rack_Info.AccNeedleStation.Split(':')[0])) != CompletionCode.Success)   // Stop-N-Go Luer Loack Version.
                    {
                        return TaskCompletion.Error;
                    }

                    // Advances to the next sample tube; a failed move ends the task with
                    // NoCompletion.
                    if (TubeCommands.Instance.GotoNextObject(AuxDeckGroup) != CompletionCode.Success) { return tR; }

                    // Aspirates filtered + holdup together. For example, 400 + 500 = 900 µL; a
                    // total above the active tool's MaxVolume aborts the run.
                    var totalVolume = intAspVol + filterHoldUpVolume;
                    LH_Luer.Instance.SingleCycleSyringeVolumeCheck(totalVolume);
                    if (totalVolume > CommandBase.ActiveTool.ToolClass.MaxVolume)
                    {
                        throw new StoppedException(string.Format("ABORT {0}", "Total of Filtered and Holdup Volumes is exceeding the Tool capacity of " + CommandBase.ActiveTool.ToolClass.MaxVolume.ToString() + " μL"));
                    }

                    // Lowers slowly to the sample tube at the aspirate position, then primes
                    // before aspirating.
                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.Slow, AuxDeckGroup, piercerSettings.Aspirate, objDeadVol);

                    // Priming into CommandBase.PrimeTo_DeckGroup; any failure ends the task with
                    // Failure.
                    if (PrimeCommands.Instance.PrimeController(false, AuxDeckGroup, CommandBase.PrimeTo_DeckGroup) != CompletionCode.Success)
                    { return TaskCompletion.Failure; }

                    if (CommandBase.ActiveInfo_NeedleInsertLength == 0)
                    {
                        // Stop-n-go doesn't go down to input level before pipettting into output tube, so must return to input now to pickup filter.
                        //  goes down to the tube input level and prepare to aspirated pipette tip.
                        ToolCommands.Instance.MoveToolTo(EnumToolPosition.Slow, InputDeckGroup, piercerSettings.Aspirate, objDeadVol);
                    }
                    // The status message reports the combined sample + holdup volume.
                    GraphicStatus(string.Format("Aspirate {0} µL of sample from tube {1} in Group {2}", totalVolume, AuxDeckGroup.CurrentObjIndex + 1, InputDeckGroup.GroupIndex));

                    if ((NeedleReadyStatus = (CompletionCode)AccessoryBase.AccCommand(null, "PickupAspirationNeedle", Rack_Info.AccNeedleStation.Split(':')[0])) != CompletionCode.Success)   // Stop-N-Go Luer Loack Version.
                    {
                        return TaskCompletion.Error;
                    }

                    // Takes the whole total in a single aspirate, so the holdup portion can be
                    // dispensed first once the filter is fitted.
                    AspirateCommands.Instance.Aspirate(TaskData.AspDispType.TouchTo, AuxDeckGroup, totalVolume, 0, sngAzVelocity, intNeedleDepth, 0, true, true, 0, -1);

                    // The needle is withdrawn and parked in the station, freeing the tool to pick
                    // up a filter.
                    ToolCommands.Instance.ExtractNeedle(false, true, false);

                    if ((NeedleReadyStatus = (CompletionCode)AccessoryBase.AccCommand(null, "ParkAspirationNeedle", Rack_Info.AccNeedleStation.Split(':')[0])) != CompletionCode.Success)   // Stop-N-Go Luer Loack Version.
                    {
                        return TaskCompletion.Error;
                    }

                    // A touch-off on the filter rack happens before the filter is picked up.
                    base.PerformWorkflowRunCartridgeTouchOff(InputDeckGroup);

                    // Failures are handled the same way as the needle pickup: an undetected filter
                    // stops the run, and other failures return Error.
                    if ((NeedleReadyStatus = luer.PickupFilter(InputDeckGroup)) != CompletionCode.Success)   // Stop-N-Go Luer Loack Version.
                    {
                        if (NeedleReadyStatus == CompletionCode.FilterNotPickedUpSuccessfully)
                        {
                            throw new StoppedException(String.Format("Touch Off Probe: Needle/Filter Length not detected!{1}{0}", "Check Filter/Needle length: Recommended total (Needle + Filter) length is from 60mm to 79mm", Environment.NewLine));
                        }
                        return TaskCompletion.Error;
                    }

                    // dispense needle volume
                    DispenseCommands.Instance.DispenseHoldUpVolume(filterHoldUpVolume, ref sourceGroup, AuxDeckGroup, OutputDeckGroup, ref totalVolume, piercerSettings.Dispense, dispFlowRate, intPause, objDeadVolDisp, filterHoldUpDeckGroup);

                    //-- GOTO Dispense Location
                    if (OutputGroupIndex > 0)
                    {
                        // When the needle is not already inserted, the tool first moves to the
                        // current output tube and then to its OtherEnd position.
                        if (!CommandBase.NeedleInserted)
                        {
                            if (TubeCommands.Instance.GotoNextObject(OutputDeckGroup, true, OutputDeckGroup.CurrentObjIndex) != CompletionCode.Success) { return tR; }
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.OtherEnd, OutputDeckGroup, piercerSettings.Aspirate);
                        }
                        GraphicStatus(string.Format("Aspirate {0} µL of {1} from tube {2} in Group {3} and filter into tube {4} of Group {5}",
                           totalVolume, CommandBase.LiquidID, InputDeckGroup.CurrentObjIndex + 1, InputDeckGroup.GroupIndex, OutputDeckGroup.CurrentObjIndex + 1, OutputDeckGroup.GroupIndex));

                        //-- Dispense to output tube
                        DispenseCommands.Instance.Dispense(TaskData.AspDispType.TouchTo, OutputDeckGroup, totalVolume, dispFlowRate, intPause, 1, true, true, false, 0, false, true);
                        ToolCommands.Instance.ExtractNeedle(false, true, false);
                        AccessoryBase.AccCommand(new object[] { SubtoolClassID_Dispense }, "DiscardSubTool", Rack_Info.AccBin.Split(':')[0]);

                        // If no subtool is reported after the discard ("0000" or empty), the
                        // current filter is marked as successfully ejected.
                        if (CommandBase.ActiveInfo_SubToolClassID == "0000" || CommandBase.ActiveInfo_SubToolClassID == string.Empty)
                        {
                            InputDeckGroup.DeckObjects[InputDeckGroup.CurrentObjIndex].ObjDiscarded = EnumObjDiscarded.EjectSuccessful;
                        }
                    }

                    // Counts one completed sample in the run timers.
                    WFRunTimers.AddCompleted(1);

                    if (TaskType == EnumTaskType.LoopTubes)
                    {
                        Description(String.Format("/endtask/[Repeat task {0} for all the selected/used {1}s in Group {2}]", GroupNo + 1, OutputGroupID, OutputGroupIndex));
                    }
                    else if (IsLastTaskInGroup)
                    {
                        // The letter is (char)(TaskNo + 1 + 64): with GroupNo 0 and TaskNo 2 this
                        // gives "Repeat task 1A to 1C".
                        Description(String.Format("/endtask/[Repeat task {0}A to {0}{1} for all the selected/used {2}s in Group {3}]", GroupNo + 1, (char)(TaskNo + 1 + 64), OutputGroupID, OutputGroupIndex));
                    }

                    TaskCompletion eodResult = TaskCompletion.NoCompletion;

                    // In go-to-next-task simulation, NoCompletion is returned without end-of-task
                    // processing.
                    if (ProcessMode == EnumProcessMode.__SimulateGoToNextTask__)
                        return eodResult;

                    // End-of-task processing for the sample group decides how the task continues.
                    eodResult = EndOfTask.ProcessEndOfTask_Filter(this, AuxDeckGroup);
                    return eodResult;
                }
                // Reached when the source, sample or output group is not assigned.
                return tR;
            }
            catch (Exception e)
            {
                // Rethrown with the task name prefixed to the message, and the original exception
                // kept as the inner exception.
                throw new Exception(String.Format("[TASK:] {0}|{1}", Name, e.Message), e);
            }
            finally
            {
                // Runs on every return and throw, including the validation branch and the early
                // exits.
                Exit();
            }
        }
    }
}
