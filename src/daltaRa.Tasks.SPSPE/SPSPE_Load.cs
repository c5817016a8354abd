/*
 * Defines the sample-load step of an spSPE run, using an spSPE cartridge input group, a sample
 * tube aux group and a dispense output group. The constructor sets the default group layout, and
 * LoadVariables builds the settings. AdjustVariables then rewrites the output group and quantity
 * rule from the chosen dispense option and from the task's place among tasks sharing the tool.
 * Validate checks the volumes. When all three groups are chosen, it walks the tubes by index,
 * deducting prime and aspirate volume from the sample tubes and adding the load volume to the
 * output tubes. Those tube volumes stay changed in the deck groups.
 */
using System;
using System.Collections.Generic;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;
using daltaRa.Tasks.SPSPE;
using static daltaRa.Common.ToolData;

namespace daltaRa.Tasks.SPE_Base
{
    [wfTask()]
    public class SPSPE_Load : Base_SPE_Load
    {
        public SPSPE_Load() : base()
        {
            BaseName = "spSPE Load";
            SortOrder = gTaskSortOrder.SPSPE_LOAD;
            TaskID = "TKD309";
            BitmapName = "";
            IsVisible = true;

            ToolType_Options = new List<EnumToolType> { EnumToolType.SPIPETTORNG };
            EditTaskType = EnumTaskType.PRIMARY;
            CommonTool = true;
            ResidualVolumeMode = TaskData.ResidualVolumeMode.AFTER_TASK;
            TaskFunction = TaskData.LHFunction.SAMPLE_PREP;

            // AdjustVariables later switches this input group between fresh and used cartridges,
            // using IsFirstCommonToolTask and IsLastCommonToolTask.
            HasInputGroup = EnumHasGroup.MANDATORY;
            InputGroupID = "spSPE Cartridge";
            InputObjectType = "SPE RACK";
            InputRackFunction = "RACK";
            InputIsType = EnumGroupIs.NESTED;
            InputAccessories = "";

            HasAuxGroup = EnumHasGroup.MANDATORY_ONE;
            AuxGroupID = "Sample tube";
            AuxObjectType = "TUBE";
            AuxRackFunction = "RACK";
            AuxIsType = EnumGroupIs.OUTPUT;
            AuxAccessories = "";

            // Both flags start set. AdjustVariables replaces them with a single flag once it reads
            // the dispense option.
            HasOutputGroup = EnumHasGroup.MANDATORY | EnumHasGroup.MANDATORY_ONE;
            OutputGroupID = "Dispense To Tube";
            OutputGroupDesc = "Load Dispense Group";
            OutputObjectType = "TUBE" + _STR.Cat("LO_PORT", "INTERFACE");
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.OUTPUT;
            OutputAccessories = "7712";

            // This is only the default rule. AdjustVariables overwrites it for each dispense
            // option; for example, TO WASTE TUBE gives CI=A:O=HI.
            TaskQtyValidation = "CI=A:O=A";

            SecPerSample = 30;

            WashGroup = EnumGroupType.WAS;
        }

        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Sample Load";
                // Filling the list here means the VERSETTE2 branch below always adds the dispense
                // and drain pickers, both defaulting as shown.
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|TO COLLECT TUBES|RECYCLE TO SOURCE|IN RACK";
                CheckTool();
                if (TaskTool == null) return;

                LoadToolVariables();

                if (TaskTool.ToolClass.ToolType == EnumToolType.VERSETTE2)
                {
                    Variables.Add(new wfTaskVariable(EnumVarName.DILUENT_VOLUME, EnumDataType.SINGLE, "Diluent Volume", 1, TaskTool.ToolClass.MaxVolume, 0, "µL", new decimal(0.0), true));
                    if (DispenseOptions != string.Empty)
                    {
                        Variables.Add(new wfTaskVariable(EnumVarName.DISPENSE_OPTIONS, EnumDataType.STRING, "Dispense options", DispenseOptions, "IN RACK", "", new decimal(3.2), false));
                        Variables.Add(new wfTaskVariable(EnumVarName.DRAIN_OPTIONS, EnumDataType.STRING, "Drain Rack Using", DrainRackOptions, "TRAY PUMP", "", new decimal(3.2), false));
                    }
                    XT_Dispenser_BaseProcedure.LoadTaskVariables(this, TaskTool);
                }
                else
                {
                    LoadTaskGeneralVariables(true);

                    SPSPE_Common.LoadTaskWashAndRinseVariables(this);
                    SPSPE_Common.LoadTaskPiercerWashVariables(this);
                    SPSPE_Common.LoadTaskPrimeVariables(this);

                    LoadTaskAdvancedVariables(new decimal(6.0));

                    // The pre-dispense choices are a shorter list than DispenseOptions: wash
                    // station, back to the source tube, or in rack.
                    LoadTaskPreDispenseVariables(new decimal(6.0), "TO WASH STATION|TO SOURCE TUBE|IN RACK");

                    m_sourceVerbPast = "Sample Loaded";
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

        public override void AdjustVariables()
        {
            try
            {
                // Nothing is adjusted until LoadVariables has filled Variables.
                if ((Variables == null) || (Variables.Count == 0)) return;

                // The needle-length trim runs here for the aux dispense options, and again for the
                // main dispense options after AdjustTask.Variables.
                SPSPE_Common.AdjustDispenseOptionsBySPENeedleLength(this, EnumVarName.AUX_DISPENSE_OPTIONS);

                AdjustPreDispenseVariables();
                AdjustMSInterfaceVariables();
                ShowVariable(EnumVarName.AIR_GAP_VOLUME.ToString(), Variables, isAirGapCompatible);

                // The dispense choice decides the output group. A waste tube or collect tubes need
                // exactly one tube group. RECYCLE TO SOURCE drops the output part from
                // TaskQtyValidation. Every other choice gets the default layout.
                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE")
                {
                    HasOutputGroup = EnumHasGroup.MANDATORY_ONE;
                    OutputGroupID = "Dispense Waste Tube";
                    TaskQtyValidation = "CI=A:O=HI";
                }
                else if (Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    HasOutputGroup = EnumHasGroup.MANDATORY_ONE;
                    OutputGroupID = "Waste Collect Tube";
                    TaskQtyValidation = "CI=A:O=A";
                }
                else if (Variables["DispenseOptions"].StringValue == "RECYCLE TO SOURCE")
                {
                    HasOutputGroup = EnumHasGroup.MANDATORY;
                    TaskQtyValidation = "CI=A";
                }
                else
                {
                    HasOutputGroup = EnumHasGroup.MANDATORY;
                    TaskQtyValidation = "CI=A:O=A";
                }

                // If the task is neither first nor last among tasks sharing the tool, the input
                // group and its accessories are left as they were.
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

                // The dispense position is shown only for an EPPENDORF output rack. Any other rack
                // forces its value to NEVER. With no output group, it stays hidden and its value
                // is left unchanged.
                if (Variables.Contains(EnumVarName.DISPENSE_POSITION))
                {
                    Variables[EnumVarName.DISPENSE_POSITION].IsHidden = true;
                    if (OutputDeckGroup != null)
                    {
                        if (OutputDeckGroup.CurrentRack.IsType("EPPENDORF"))
                        {
                            Variables[EnumVarName.DISPENSE_POSITION].IsHidden = false;
                        }
                        else
                        {
                            Variables[EnumVarName.DISPENSE_POSITION].Value = "NEVER";
                        }
                    }
                }

                AdjustTask.Variables(this, BaseClass);

                SPSPE_Common.AdjustDispenseOptionsBySPENeedleLength(this, EnumVarName.DISPENSE_OPTIONS);
                AdjustDispensePositionVariable();
                AdjustSingleAliquotVariable();
            }
            catch (Exception ex)
            {
                // Any exception is reported through Error, so settings changed before the failing
                // step stay changed.
                Error(ex.Message);
            }
        }

        public override void SetUpTaskSpecificVars()
        {
            // SubtoolClassID_Aspirate is read by ManageAspirateSubtool, and also by Validate,
            // which uses it to get the needle length for the sample tube dead volume.
            TaskSubToolClass = null;
            SubtoolClassID_Aspirate = "0701";
            SubtoolClassID_Dispense = "0909";

            AspirateDispenseType = TaskData.AspDispType.PIPETTEORNG_TO_PIPETTEORNG;
        }

        public override TaskCompletion ExecuteValidation()
        {
            // Execute runs only in validation mode with input, aux and output groups all chosen.
            // Either way the result is SUCCEEDED, so a skipped run is not reported as a failure.
            if ((ProcessMode == EnumProcessMode.VALIDATION) && (InputGroupIndex > -1) && (AuxGroupIndex > -1) && (OutputGroupIndex > -1))
            {
                Execute();
                Completed = true;
            }
            return TaskCompletion.SUCCEEDED;
        }

        public override TaskCompletion Validate()
        {
            // These lookups sit outside the try, so a missing variable here throws out of Validate
            // instead of returning FAILED.
            var primeVol = Variables[EnumVarName.PRIME_VOLUME].SingleValue;
            var volume = Variables[EnumVarName.ASPIRATE_VOLUME].SingleValue;
            var reqdVol = 0f;
            var piercerPos = new TaskData.PiercerPositions();

            var primeToWasteType = Variables[EnumVarName.CART_PRIME_TO_WASTE].Value.Trim().ToUpper();
            var primeMult = Variables[EnumVarName.MULT_VOL_TO_WASTE].SingleValue;
            var primeCycles = Variables[EnumVarName.VOLUME_CYCLES].IntegerValue;
            var primeType = Variables[EnumVarName.PRIME_TO].Value.Trim().ToUpper();
            // numAliquots is held at 1, so each tube loses exactly one aspirate volume below.
            var numAliquots = 1;

            // Without a LOAD_VOLUME variable, reqdVol stays 0 and the output tubes gain nothing in
            // the check below.
            if (Variables.Contains(EnumVarName.LOAD_VOLUME)) reqdVol = Variables[EnumVarName.LOAD_VOLUME].SingleValue;
            try
            {
                // A zero prime volume ends validation with a WARN-prefixed message and a FAILED
                // result.
                if (primeVol == 0)
                {
                    Validate("WARN:<point>The spSPE priming volume has not been set. This should be set to at least the dead volume of the SPE cartridge used, and slightly more if priming 'to waste' or back into the 'sample tube', otherwise the dispensed collected volume will be reduced by the SPE cartridge dead volume.");
                    return TaskCompletion.FAILED;
                }

                // The aspirate and prime volumes must fit in the tool together; for example, 900
                // plus 150 fails on a 1000 µL tool.
                if (volume + primeVol > TaskTool.ToolClass.MaxVolume)
                {
                    Validate($"<point>The spSPE priming volume ({volume} µL) plus the spSPE cleanup collection volume ({primeVol} µL) exceedes the {TaskTool.ToolClass.MaxVolume} µL maximum tool volume.");
                    return TaskCompletion.FAILED;
                }

                if (InputGroupIndex > -1 && AuxGroupIndex > -1 && OutputGroupIndex > -1)
                {
                    // The sample tubes' dead volume is set from the aspirate subtool's needle
                    // length before any available-volume check below.
                    TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, piercerPos.Aspirate, 0.0f, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate));

                    // Cartridges, sample tubes and output tubes are paired by the same index t, so
                    // all three counts must match.
                    if ((InputDeckGroup.ObjectCount != AuxDeckGroup.ObjectCount) || (InputDeckGroup.ObjectCount != OutputDeckGroup.ObjectCount))
                    {
                        Validate($"<point>The number of SPE cartridges must be the same as the sample tubes and output tubes");
                        return TaskCompletion.FAILED;
                    }

                    // If a tube scanned here has a set volume, loopOnce lets the do-while walk
                    // every tube. Otherwise the do-while handles tube 0 only and then stops.
                    var loopOnce = false;
                    for (var n = 0; n < AuxDeckGroup.ObjectCount - 1; n++)
                    {
                        if (AuxDeckGroup.DeckObjects[n].SetTubeVolume > 0)
                        {
                            loopOnce = true;
                            break;
                        }
                    }

                    var t = 0;
                    do
                    {
                        #region Prime Off-Deck vs. Original Tube

                        var primeTo = 0.0f;

                        // Prime volume is taken from the sample tube when the mode is ALWAYS, or
                        // when it is AUTO and the tool was last used on a group other than this
                        // aux group.
                        if ((primeToWasteType == "AUTO" && TaskTool.PrevUsed_Group != AuxGroupIndex) || primeToWasteType == "ALWAYS")
                        {
                            // For example, TO WASTE with multiplier 50 and 3 cycles deducts 150,
                            // while TO TUBE (FIRST TO WASTE) deducts only the multiplier, 50. Any
                            // other prime type leaves primeTo at 0, so nothing is deducted.
                            if (primeType == "TO WASTE")
                            {
                                primeTo = primeMult * primeCycles;
                            }
                            else if (primeType == "TO TUBE (FIRST TO WASTE)")
                            {
                                primeTo = primeMult;
                            }

                            // Only tubes with a set volume are checked and reduced for priming;
                            // other tubes skip this step.
                            if (primeTo > 0.0f && AuxDeckGroup.DeckObjects[t].SetTubeVolume > 0.0f)
                            {
                                if (primeTo > AuxDeckGroup.AvailableInTubeVolume(t))
                                {
                                    Validate("<point> Insufficient useable volume in at least one sample tube to complete the Prime to waste.");
                                    return TaskCompletion.FAILED;
                                }

                                AuxDeckGroup.DeckObjects[t].InTubeVolume = AuxDeckGroup.DeckObjects[t].InTubeVolume - primeTo;
                            }
                        }
                        #endregion

                        // A tube whose available volume is not positive skips this check, so only
                        // tubes with some usable volume can fail here.
                        if (AuxDeckGroup.AvailableInTubeVolume(t) > 0.0f && volume > AuxDeckGroup.AvailableInTubeVolume(t))
                        {
                            Validate($"<point>Total volume aspirated from at least one sample tube exceedes the useable volume");
                            return TaskCompletion.FAILED;
                        }

                        // The deduction is applied even to tubes that skipped the check above, and
                        // it stays in the aux group after Validate returns.
                        AuxDeckGroup.DeckObjects[t].InTubeVolume = AuxDeckGroup.DeckObjects[t].InTubeVolume - (volume * numAliquots);

                        // The output limit is checked with this task's volume included, and -1
                        // means the rack has no limit.
                        if (OutputDeckGroup.CurrentRack.MaxTubeVolume != -1.0f && OutputDeckGroup.DeckObjects[t].InTubeVolume + reqdVol > OutputDeckGroup.CurrentRack.MaxTubeVolume)
                        {
                            Validate($"<point>Total volume added to the Output Tubes exceedes their {OutputDeckGroup.CurrentRack.MaxTubeVolume} µL maximum volume");
                            return TaskCompletion.FAILED;
                        }

                        // The output tube keeps this added load volume after Validate returns.
                        OutputDeckGroup.DeckObjects[t].InTubeVolume += reqdVol;

                        if (!loopOnce) break;

                        t++;
                    } while (t < AuxDeckGroup.ObjectCount);
                }

                return TaskCompletion.SUCCEEDED;
            }
            catch
            {
                // Any exception inside the try ends as FAILED, with no message passed to Validate.
                return TaskCompletion.FAILED;
            }
        }

        public override TaskCompletion ProcessEndOfTask(string washType = "")
        {
            // The SPE end-of-task handler receives EndingGroup; the washType argument is not
            // passed on.
            return EndOfTask.ProcessEndOfTask_SPE(this, EndingGroup);
        }

        public override void Wash()
        {
            SPSPE_Common.Wash(this);
        }

        public override void ManageAspirateSubtool()
        {
            // Uses the aux sample tubes and the cartridge group, with the aspirate subtool ID set
            // in SetUpTaskSpecificVars.
            LH_Luer.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        public override bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            return SPSPE_Common.Prime(this, refillingSyringe, getPrimeStatusOnly);
        }

        public override void ManagePreDispenseSubtool()
        {
            // The pre-dispense and main dispense paths share one helper, which gets
            // PreDispenseMethod here and DispenseOption below.
            SPSPE_Common.ManageDispenseSubTool(this, PreDispenseMethod);
        }

        public override void ManageDispenseSubtool()
        {
            SPSPE_Common.ManageDispenseSubTool(this, DispenseOption);
        }

        public override CompletionCode ParkCartridge()
        {
            return SPSPE_Common.ParkSPSPECartridge(this);
        }
    }
}
