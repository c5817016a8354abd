/*
 * Liquid-handling task that levels each tube in the sample source group down to a chosen remaining
 * volume by aspirating the excess and dispensing it to the wash station or a waste tube. The
 * constructor registers the task's metadata, LoadVariables builds the editable settings, and
 * AdjustVariables derives the aspirate volume, needle depth, cycle count and volume adjustment
 * from the source tubes' set volumes and the rack class geometry. Validate reserves volume in each
 * tube before a run. Execute then calls SetupVars to copy settings into run fields, followed by
 * ExecuteTask, which recomputes the aspirate volume for the next tube and splits it into
 * syringe-sized aspirate and dispense cycles. A set tube volume of 0 is treated as a full tube
 * (the rack's MaxTubeVolume) both when deriving settings and when starting a run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.CSPopup;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using static daltaRa.Common.WF_RUN_TIME;
using static daltaRa.Common.ToolData;


namespace daltaRa.Tasks.LH
{
    /// <summary>
    /// Registered as a workflow task through the attribute. The source tubes come from the
    /// auxiliary group rather than an input group, and the ending group of a run is that same
    /// source group.
    /// </summary>
    [wfTask]
    public class SetSampleVolume : wfTaskBaseInnerLH, IDbXmlPersist, Common.Task_Interface.iTask
    {
        /// <summary>
        /// Tool wash method read from the settings in SetupVars, trimmed and upper-cased. InitVars
        /// clears it, and it is passed to ProcessEndOfTask on every normal exit of ExecuteTask.
        /// </summary>
        string m_washType;

        /// <summary>
        /// Copied from the desired sample volume setting in SetupVars. ExecuteTask subtracts it
        /// from a tube's set volume to get the excess to aspirate.
        /// </summary>
        public float m_desiredSampleVolume;
        /// <summary>
        /// Holds the aspirate buffer as a raw percentage, for example 5 for 5 %. ExecuteTask
        /// divides it by 100 before applying it to the rack's max tube volume.
        /// </summary>
        public float m_airBuffer;
        private float m_measuredVolume;
        /// <summary>
        /// Signed difference between desired and measured volume, taken from the adjust setting.
        /// ExecuteTask subtracts it from the aspirate volume.
        /// </summary>
        private float m_adjustVolume;

        /// <summary>
        /// Search state for the height bisection. Higher means the volume at the current height was
        /// below target, so the search moves up. Lower moves it down, Equal ends the loop, and None
        /// is only the starting value.
        /// </summary>
        private enum EnumSampleComparison { Higher, Lower, Equal, None }

        public float DesiredSampleVolume 
        {
            get { return m_desiredSampleVolume; }
            set { m_desiredSampleVolume = value; }
        }

        public float AirBuffer
        {
            get { return m_airBuffer; }
            set { m_airBuffer = value; }
        }

        public float MeasuredVolume
        {
            get { return m_measuredVolume; }
            set { m_measuredVolume = value; }
        }

        public float AdjustVolume
        {
            get { return m_adjustVolume; }
            set { m_adjustVolume = value; }
        }

        /// <summary>
        /// The output starts in list mode with the "CI=A:O=A" quantity rule. AdjustVariables can
        /// switch both when the dispense option is changed. The only tool type offered is
        /// LH_LUER_775.
        /// </summary>
        public SetSampleVolume() : base()
        {
            this.m_washType = string.Empty;
            BaseClass = "Base_Set_Remaining_Volume";
            TaskProcedure = "Set Sample Volume";
            BaseName = "Set Sample Volume";
            SortOrder = gTaskSortOrder.SET_SAMPLE_VOLUME;
            TaskID = "TKD022";
            BitmapName = string.Empty;
            IsVisible = true;
            ToolType_Options = new List<EnumToolType> { EnumToolType.LH_LUER_775 };
            EditTaskType = EnumTaskType.SAMPLE;
            CommonTool = true;
            ResidualVolumeMode = TaskData.ResidualVolumeMode.rvmNONE;
            TaskFunction = TaskData.LHFunction.SET_SAMPLE_VOLUME;
            HasInputGroup = EnumHasGroup.NO;
            HasAuxGroup = EnumHasGroup.YES;
            AuxGroupID = "Sample Source";
            AuxObjectType = "TUBE";
            AuxRackFunction = "RACK";
            AuxIsType = EnumGroupIs.SAME_AS_THIS_TASKS_INTYPE;            
            AuxAccessories = string.Empty;
            HasOutputGroup = EnumHasGroup.LIST;
            OutputGroupID = "Waste Destination";
            OutputGroupDesc = "Waste Destination Group";
            OutputObjectType = _STR.Cat("TUBE", "NIO_PORT", "NO_PORT", "LO_PORT");
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.EMPTY_ONLY;
            OutputAccessories = _STR.Cat("7713", "7723");
            TaskQtyValidation = @"CI=A:O=A";
            SecPerSample = 30;
            WashGroup = EnumGroupType.SOURCE;
        }

        /// <summary>
        /// Any database or workflow exception is reported through Error instead of propagating.
        /// Other exception types are not caught here.
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                // Must be set before LoadTaskGeneralVariables, which adds the dispense options
                // setting only when this string is non-empty and uses "TO WASH STATION" as its
                // default.
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE";

                // Returning on a missing tool matters because the later loaders read
                // TaskTool.ToolVolume, TaskTool.ToolClass.MaxVolume and ToolVariables, and would
                // fail without one.
                CheckTool();
                if (TaskTool == null)
                    return;

                Variables.Add(new wfTaskVariable(EnumVarName.wvnRequireSerialNoTool, EnumDataType.dtSELECT_FROM_LIST, "Requires Serial No. Tool",
                                               "Yes|No", "No", string.Empty, 0.1M, true));

                // Tool variables have to load first, because LoadTaskGeneralVariables copies the
                // low, high and default flowrates and pauses from ToolVariables. The decimal
                // arguments are display positions: general settings use 0 to 6, wash settings 7,
                // and advanced settings 9.
                LoadToolVariables();
                LoadTaskGeneralVariables();
                LoadTaskWashAndRinseVariables(7M);
                LoadTaskAdvancedVariables(9M);

                m_sourceVerbPast = "Sample Levelled";
            }
            catch (daltaRa.Database.DbException ex)
            { base.Error(ex.Message); }
            catch (daltaRa.Common.wfException ex)
            { base.Error(ex.Message); }
        }

        /// <summary>
        /// The volume settings get an upper range of the source rack's MaxTubeVolume when a source
        /// group is chosen, and the tool volume otherwise. Measured and adjust volumes are created
        /// with a 0 to 0 range. Passing addCycles false leaves out the cycles setting, which
        /// SetupVars and AdjustVariables handle differently: SetupVars checks for it,
        /// AdjustVariables does not.
        /// </summary>
        public void LoadTaskGeneralVariables(bool addCycles = true)
        {
            Variables.Add(new wfTaskVariable(EnumVarName.wvnDesiredSampleVolume, EnumDataType.dtFLOAT_RANGE, "Desired Sample Volume", 1F,
                (AuxDeckGroup != null ? AuxDeckGroup.CurrentRack.MaxTubeVolume : TaskTool.ToolVolume), 0, "µL", 0.0M, true));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnTubeToleranceRange, EnumDataType.dtMINMAX_FLOAT_RANGE, "Min and Max Set Tube Volume Range", 0,
                (AuxDeckGroup != null ? AuxDeckGroup.CurrentRack.MaxTubeVolume : TaskTool.ToolVolume), "N/A", "µL", 1.0M, true));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnBufferPercentage, EnumDataType.dtFLOAT_RANGE, "% Aspirate Buffer - Max Set Tube Volume", (float)0.0,
                                             (float)100.0, 5, "%", 2.0M, true));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnAspirateVolume, EnumDataType.dtFLOAT_RANGE, "Calculated Total Aspirate Volume", 1F,
                (AuxDeckGroup != null ? AuxDeckGroup.CurrentRack.MaxTubeVolume : TaskTool.ToolVolume), 0, "µL", 3.0M, true));

            if (addCycles)
            {
                Variables.Add(new wfTaskVariable(EnumVarName.wvnCycles, EnumDataType.dtINTEGER_RANGE, "Cycles", 1F, 50F, 1, string.Empty, 4.0M, true));
            }

            // Section numbering: each header takes a whole number and its children take that
            // number plus tenths, so Vial Compensation is 5 with children at 5.1 and 5.2.
            decimal postfix = 5;
            Variables.Add(new wfTaskVariable("VialCompensation", EnumDataType.dtHEADER, "Vial Compensation", EnumVarName.wvnNone, postfix));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnMeasuredVolume, EnumDataType.dtFLOAT_RANGE, "Sample Measured Volume",
                0F, 0F, 0, "µL", postfix + 0.1M, true));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnAdjustVolume, EnumDataType.dtFLOAT_RANGE, "Sample Adjust Volume",
                0F, 0F, 0, "µL", postfix + 0.2M, true));

            postfix = 6;
            Variables.Add(new wfTaskVariable("Sample Parameters", EnumDataType.dtHEADER, "Basic Settings", EnumVarName.wvnNone, postfix));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnAutoAdjustFlowRate, EnumDataType.dtSELECT_FROM_LIST, "Auto Adjust Flow Rate", "ON|OFF", "ON",
                string.Empty, postfix + 0.1M, false));

            if (DispenseOptions != string.Empty)
            {
                Variables.Add(new wfTaskVariable(EnumVarName.wvnDispenseOptions, EnumDataType.dtSELECT_FROM_LIST, "Dispense options", DispenseOptions,
                                                  "TO WASH STATION", string.Empty, postfix + 0.2M, false));
            }

            // Range and default for each of these four settings come from the tool variable of the
            // same name. The lookup requires LoadToolVariables to have run.
            Variables.Add(new wfTaskVariable(EnumVarName.wvnAspirateFlowrate, EnumDataType.dtFLOAT_RANGE, "Aspirate Flowrate", ToolVariables[EnumVarName.wvnAspirateFlowrate].SingleLow,
                                             ToolVariables[EnumVarName.wvnAspirateFlowrate].SingleHigh, ToolVariables[EnumVarName.wvnAspirateFlowrate].SingleValue, 
                                             "µL/sec", postfix + 0.3M, false));

            Variables.Add(new wfTaskVariable(EnumVarName.wvnAspiratePause, EnumDataType.dtFLOAT_RANGE, "Aspirate Pause", ToolVariables[EnumVarName.wvnAspiratePause].SingleLow,
                                             ToolVariables[EnumVarName.wvnAspiratePause].SingleHigh, ToolVariables[EnumVarName.wvnAspiratePause].SingleValue, "Sec", 
                                             postfix + 0.4M, false));

            Variables.Add(new wfTaskVariable(EnumVarName.wvnDispenseFlowrate, EnumDataType.dtFLOAT_RANGE, "Dispense Flowrate", ToolVariables[EnumVarName.wvnDispenseFlowrate].SingleLow,
                                                ToolVariables[EnumVarName.wvnDispenseFlowrate].SingleHigh, ToolVariables[EnumVarName.wvnDispenseFlowrate].SingleValue,
                                                "µL/sec", postfix + 0.5M, false));

            Variables.Add(new wfTaskVariable(EnumVarName.wvnDispensePause, EnumDataType.dtFLOAT_RANGE, "Dispense Pause", ToolVariables[EnumVarName.wvnDispensePause].SingleLow,
                                                ToolVariables[EnumVarName.wvnDispensePause].SingleHigh, ToolVariables[EnumVarName.wvnDispensePause].SingleValue,
                                                "Sec", postfix + 0.6M, false));

            
            Variables.Add(new wfTaskVariable(EnumVarName.wvnNeedleRinseTime, EnumDataType.dtFLOAT_RANGE, "Needle Rinse Time", 0F, 360F, 2, "Sec", postfix + 0.7M, false));

            DisplayVariableLabel = "Desired Sample Volume";
            // Stores the setting's enum name as text, not its value, so the display can look the
            // value up later.
            DisplayVariableValue = EnumVarName.wvnDesiredSampleVolume.ToString();

            CommandBase.LiquidID = "Sample";
        }

        /// <summary>
        /// Both needle positions default to the text "Auto Low" and accept 1 to 150 mm below the
        /// cap. Both children share the position taskVariableIndex + 0.1.
        /// </summary>
        public void LoadTaskAdvancedVariables(decimal taskVariableIndex = 9)
        {
            Variables.Add(new wfTaskVariable("ParametersAdv", EnumDataType.dtHEADER, "Advanced Settings", EnumVarName.wvnNone, taskVariableIndex));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnAspirateNeedlePos, EnumDataType.dtFLOAT_RANGE, 2, "Aspirate Needle Position <AutoL>", 1F, 150F, "Auto Low",
                "mm below cap", taskVariableIndex + 0.1M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnDispenseNeedlePos, EnumDataType.dtFLOAT_RANGE, 2, "Dispense Needle Position <AutoB>", 1F, 150F, "Auto Low",
                "mm below cap", taskVariableIndex + 0.1M, false));
        }

        /// <summary>
        /// The wash-using and waste-to lists start with fixed choices, followed by the names of
        /// deck groups that hold tubes or ports of the given object types, joined into a
        /// pipe-separated option string. The wash volume is capped at the tool class MaxVolume and
        /// defaults to the tool's wash pump size variable.
        /// </summary>
        public void LoadTaskWashAndRinseVariables(decimal taskVariableIndex = 7)
        {
            Variables.Add(new wfTaskVariable(EnumVarName.wvnToolWashSettings, EnumDataType.dtHEADER, "Tool Wash Settings", EnumVarName.wvnToolWashMethod, taskVariableIndex));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnToolWashMethod, EnumDataType.dtSELECT_FROM_LIST, "Tool Wash Method", "AUTO|ALWAYS|NEVER",
                "AUTO", string.Empty, taskVariableIndex + 0.1M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnToolWashUsing, EnumDataType.dtSELECT_FROM_LIST_OR_STR, "Wash tool using",
                string.Format("WASH STATION|RINSE NEEDLE|{0}", CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LI_PORT"))),
                "WASH STATION", string.Empty, taskVariableIndex + 0.1M, true));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnWashWasteTo, EnumDataType.dtSELECT_FROM_LIST_OR_STR, "Wash waste to",
                string.Format("WASTE STATION|{0}", CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT"))),
                "WASTE STATION", string.Empty, taskVariableIndex + 0.1M, true));

            Variables.Add(new wfTaskVariable(EnumVarName.wvnNeedlePrerinseTime, EnumDataType.dtINTEGER_RANGE, "Needle pre-rinse time in Wash Station", 0F,
                360F, 0, string.Empty, taskVariableIndex + 0.3M, false));

            Variables.Add(new wfTaskVariable(EnumVarName.wvnNeedleRinseTime, EnumDataType.dtINTEGER_RANGE, "Needle Rinse Time", 0F, 360F, 0, "Sec", 
                taskVariableIndex + 0.3M, false));

            Variables.Add(new wfTaskVariable(EnumVarName.wvnWashVolume, EnumDataType.dtFLOAT_RANGE, "Tool Wash Volume", 0F, TaskTool.ToolClass.MaxVolume, ToolVariables[EnumVarName.wvnWashPumpToolSize].IntegerValue,
                "µL", taskVariableIndex + 0.2M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnWashAspirateFlowrate, EnumDataType.dtFLOAT_RANGE, "Tool Wash Aspirate Flowrate", DefaultSingle("WashAspirateFlowrate", DefaultValue.dvlLOW),
                DefaultSingle("WashAspirateFlowrate", DefaultValue.dvlHIGH), DefaultSingle("WashAspirateFlowrate", DefaultValue.dvlVALUE), "µL/sec", taskVariableIndex + 0.2M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnWashAspiratePause, EnumDataType.dtFLOAT_RANGE, "Wash Aspirate Pause", DefaultSingle("WashAspiratePause", DefaultValue.dvlLOW),
                DefaultSingle("WashAspiratePause", DefaultValue.dvlHIGH), DefaultSingle("WashAspiratePause"), "Sec", taskVariableIndex + 0.4M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnWashDispenseFlowrate, EnumDataType.dtFLOAT_RANGE, 1, "Tool Wash Dispense Flowrate", DefaultSingle("WashDispenseFlowrate", DefaultValue.dvlLOW),
                DefaultSingle("WashAspirateFlowrate", DefaultValue.dvlHIGH), DefaultSingle("WashDispenseFlowrate", DefaultValue.dvlVALUE), "µL/sec", taskVariableIndex + 0.4M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnWashDispensePause, EnumDataType.dtFLOAT_RANGE, "Wash Dispense Pause", DefaultSingle("WashDispensePause", DefaultValue.dvlLOW),
                DefaultSingle("WashDispensePause", DefaultValue.dvlHIGH), DefaultSingle("WashDispensePause", DefaultValue.dvlVALUE), "Sec", taskVariableIndex + 0.4M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.wvnWashCycleCount, EnumDataType.dtINTEGER_RANGE, "Tool Wash Cycles", 0F, 50F, DefaultInt(EnumVarName.wvnWashPumpCycles), string.Empty, taskVariableIndex + 0.2M, false));
        }

        /// <summary>
        /// Runs only once variables exist. The base adjustment runs first, then the volume limits,
        /// then the derived volumes. These must come before the output configuration is chosen, and
        /// any exception is reported through Error rather than rethrown.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                if (Variables == null || Variables.Count == 0)
                    return;

                AdjustTask.Variables(this, BaseClass);

                AdjustRemainingVolumeLimits();
                AdjustAspirationNeedlePositionAndAspirateVolumeSetting();

                // "TO WASTE TUBE" needs a single output group and the "CI=A" quantity rule. Any
                // value that matches no branch, including "TO WASH STATION", falls to the last
                // branch and restores list mode with "CI=A:O=A".
                if (Variables["DispenseOptions"].StringValue == "TO WASTE TUBE")
                {
                    HasOutputGroup = EnumHasGroup.YES;
                    OutputGroupID = "Dispense Waste Tube";
                    TaskQtyValidation = @"CI=A";
                }
                else if (Variables["DispenseOptions"].StringValue == "TO WASTE PORT")
                {
                    HasOutputGroup = EnumHasGroup.YES;
                    OutputGroupID = "Dispense Waste Port";
                    TaskQtyValidation = @"CI=A";
                }
                else if (Variables["DispenseOptions"].StringValue == "TO COLLECT TUBES")
                {
                    HasOutputGroup = EnumHasGroup.YES;
                    OutputGroupID = "Waste Collect Tube";
                    TaskQtyValidation = @"CI=A:O=A";
                }
                else
                {
                    HasOutputGroup = EnumHasGroup.LIST;
                    TaskQtyValidation = @"CI=A:O=A";
                }

                RefreshTaskVariables();
            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }
        }

        private void RefreshTaskVariables()
        {
        }

        /// <summary>
        /// Ranges are stored as strings. The high limit is the source rack's MaxTubeVolume, or the
        /// tool class MaxVolume when no source group is chosen. Any exception here, such as a
        /// missing tool, is swallowed and leaves the ranges unchanged.
        /// </summary>
        private void AdjustRemainingVolumeLimits()
        {
            try
            {
                Variables[EnumVarName.wvnDesiredSampleVolume].LowRange = "1";
                Variables[EnumVarName.wvnDesiredSampleVolume].HighRange = 
                    (AuxDeckGroup != null ? AuxDeckGroup.CurrentRack.MaxTubeVolume : TaskTool.ToolClass.MaxVolume).ToString();

                if (Variables.Contains(EnumVarName.wvnAspirateVolume))
                {
                    Variables[EnumVarName.wvnAspirateVolume].LowRange = "1";
                    Variables[EnumVarName.wvnAspirateVolume].HighRange = (AuxDeckGroup != null ? AuxDeckGroup.CurrentRack.MaxTubeVolume
                        : TaskTool.ToolClass.MaxVolume).ToString();
                }
            }
            catch { }
        }

        /// <summary>
        /// Derives the total aspirate volume, the needle depth, the cycle count and the signed
        /// volume adjustment from the source tubes and the rack class. Any failure shows a popup
        /// and leaves whatever values were already written.
        /// </summary>
        private void AdjustAspirationNeedlePositionAndAspirateVolumeSetting()
        {
            // These five settings are computed, so they are locked against editing. Locking
            // happens before the source-group check, so they stay locked even when no group is
            // chosen and nothing is recomputed.
            Variables[EnumVarName.wvnAspirateVolume].IsDisabled = true;
            Variables[EnumVarName.wvnAspirateNeedlePos].IsDisabled = true;
            Variables[EnumVarName.wvnAdjustVolume].IsDisabled = true;
            Variables[EnumVarName.wvnCycles].IsDisabled = true;
            Variables[EnumVarName.wvnTubeToleranceRange].IsDisabled = true;

            if (AuxDeckGroup == null)
                return;

            try
            {
                // Converts the percentage to a fraction, so 5 becomes 0.05.
                float bufferPercentage = (float.Parse(Variables[EnumVarName.wvnBufferPercentage].Value)) / 100;
                float desiredSampleVolume = float.Parse(Variables[EnumVarName.wvnDesiredSampleVolume].Value);
                float totalAspirationVolume;
                float tubeCalcMaxVolume;
                float tubeMinVolume;
                float tubeMaxVolume;

                var tubeSetVolumeList = new List<float>();
                for (int index = 0; index < AuxDeckGroup.DeckObjects.Count; index++)
                {
                    // A set volume of 0 means the tube was never given a starting volume, so it
                    // counts as full at the rack's MaxTubeVolume. SetStartingSampleVolumes applies
                    // the same rule at run time.
                    if (AuxDeckGroup.DeckObjects[index].SetTubeVolume == 0)
                    {
                        tubeSetVolumeList.Add(AuxDeckGroup.CurrentRack.MaxTubeVolume);
                    }
                    else
                    {
                        tubeSetVolumeList.Add(AuxDeckGroup.DeckObjects[index].SetTubeVolume);
                    }
                }

                // Min and Max on an empty list throw an InvalidOperationException. With no deck
                // objects, that sends control to the catch and its popup.
                tubeMinVolume = tubeSetVolumeList.Min();
                tubeMaxVolume = tubeSetVolumeList.Max();

                // Sizing from the fullest tube lets one aspirate setting cover every tube.
                // ExecuteTask recomputes the volume for a tube that is less full.
                tubeCalcMaxVolume = tubeMaxVolume;

                if (tubeMinVolume == tubeMaxVolume)
                {
                    // Shows a single figure when all tubes match, or a "min to max" span, for
                    // example "800 to 1000".
                    Variables[EnumVarName.wvnTubeToleranceRange].Value = string.Format("{0}", tubeMinVolume);
                }
                else
                {
                    Variables[EnumVarName.wvnTubeToleranceRange].Value = string.Format("{0} to {1}", tubeMinVolume, tubeMaxVolume);
                }

                // Worked example: fullest tube 1000 µL, desired 200 µL, buffer 5 %. The result is
                // 1000 - 200 + 1000 × 0.05 = 850 µL.
                totalAspirationVolume = tubeCalcMaxVolume - desiredSampleVolume + (tubeCalcMaxVolume * bufferPercentage);

                float remainingSampleVolume = Variables[EnumVarName.wvnDesiredSampleVolume].SingleValue;
                float measuredVolume = Variables[EnumVarName.wvnMeasuredVolume].SingleValue;
                // A measured volume of 0 means nothing was measured, so there is no adjustment.
                // With desired 200 and measured 180 the adjustment is +20; with measured 230 it is
                // -30.
                float adjustVolume = (measuredVolume > 0) ? remainingSampleVolume - measuredVolume : 0;

                if (adjustVolume > 0)
                {
                    // Only positive values get an explicit plus sign. Negative values already
                    // carry their minus, and zero is written as "0".
                    Variables[EnumVarName.wvnAdjustVolume].Value = string.Format("+{0}", adjustVolume);
                }
                else if (adjustVolume < 0)
                {
                    Variables[EnumVarName.wvnAdjustVolume].Value = string.Format("{0}", adjustVolume);
                }
                else
                {
                    Variables[EnumVarName.wvnAdjustVolume].Value = string.Format("{0}", adjustVolume);
                }

                // Makes the adjust volume the task's second displayed value, again stored as the
                // setting name.
                DisplayVariableValue2 = EnumVarName.wvnAdjustVolume.ToString();

                float needleAspirateOffset = 0.0f;
                float totalTubeAspirationVolumeHeight = 0.0f;
                float totalTubeAspirationVolumeHeightOffset = 0.0f;
                float baseAspirateVolume = 1f;
                float aspirateVolumeHeight = 0.0f;

                // If the rack class is not found, the needle offset stays 0 while the aspirate
                // volume and cycles are still written below.
                DbRackClass sourceGroupRackClass = SysData.UofW.RackClasses.GetSingle(this.AuxDeckGroup.RackClassID);

                if (sourceGroupRackClass != null)
                {
                    float maxTubeVolumeHeight = sourceGroupRackClass.GetHeightByVolumeAndTubeType(this.AuxDeckGroup.CurrentRack.MaxTubeVolume,
                        this.AuxDeckGroup.CurrentRack.TubeType);

                    float minVolumeRange = Convert.ToSingle(sourceGroupRackClass.DefaultObjVolumeRange.Split(',')[0].Split('[')[1].Split(']')[0]);

                    // Usable height is the full-tube liquid height minus the Z offset, the
                    // needle-to-base offset and the ToolToleranceBuffer setting. Screw-capped
                    // tubes also lose the rack class cap thickness.
                    if (this.AuxDeckGroup.ObjCapped == EnumCapped.SCREW_CAPPED)
                    {
                        totalTubeAspirationVolumeHeight = maxTubeVolumeHeight 
                            - sourceGroupRackClass.DefaultCapThickness - (sourceGroupRackClass.GetOffsetZByVolumeAndTubeType(this.AuxDeckGroup.CurrentRack.TubeType, this.AuxDeckGroup.CurrentRack.MaxTubeVolume) 
                            + this.AuxDeckGroup.GetNeedleToBaseOffset(sourceGroupRackClass) + SysData.UofW.Settings.GetSingle(
                            "ToolToleranceBuffer").SingleValue);
                    }
                    else
                    {
                        totalTubeAspirationVolumeHeight = maxTubeVolumeHeight - (sourceGroupRackClass.GetOffsetZByVolumeAndTubeType
                            (this.AuxDeckGroup.CurrentRack.TubeType, this.AuxDeckGroup.CurrentRack.MaxTubeVolume)
                            + this.AuxDeckGroup.GetNeedleToBaseOffset(sourceGroupRackClass) + SysData.UofW.Settings.GetSingle("ToolToleranceBuffer").SingleValue);
                    }

                    // Source tube remaining sample volume adjustment
                    if (Variables[EnumVarName.wvnAdjustVolume].SingleValue != 0)
                    {
                        // Only the local target changes. A +20 adjustment on 200 µL computes the
                        // height for 220 µL, while the stored desired volume stays 200.
                        desiredSampleVolume += Variables[EnumVarName.wvnAdjustVolume].SingleValue;
                    }

                    // Tube_ul_Per_mm holds either a plain µL-per-mm factor or a polynomial text
                    // containing "x". When it is empty, or the target is 0 or less, the liquid
                    // height stays 0.
                    if (sourceGroupRackClass.Tube_ul_Per_mm != string.Empty && desiredSampleVolume > 0)
                    {
                        if (!sourceGroupRackClass.Tube_ul_Per_mm.Contains("x"))
                        {
                            // Linear case: 220 µL at 11 µL/mm gives a height of 20 mm.
                            aspirateVolumeHeight = desiredSampleVolume / Convert.ToSingle(sourceGroupRackClass.Tube_ul_Per_mm);
                        }
                        else
                        {
                           // Polynomial case. First find the height of the fullest tube's volume,
                           // limited to the usable height. That height then bounds the search for
                           // the height of the volume to leave.
                           totalTubeAspirationVolumeHeightOffset = GetApproximateHeightByPolinomial(tubeCalcMaxVolume, sourceGroupRackClass, totalTubeAspirationVolumeHeight);
                           aspirateVolumeHeight = GetApproximateHeightByPolinomial(desiredSampleVolume, sourceGroupRackClass, totalTubeAspirationVolumeHeightOffset);
                        }
                    }

                    float heightOfAspirationPoint = this.AuxDeckGroup.GetNeedleToBaseOffset(this.AuxDeckGroup.CurrentRack.RackClass);
                    float airBufferDistanceFromAspirationPoint = SysData.UofW.Settings.GetSingle("ToolToleranceBuffer").SingleValue;
                    // Worked example: usable height 40, height of the liquid to leave 20,
                    // needle-to-base offset 2, tolerance buffer 1, plus the fixed 1. That gives 40
                    // - 20 + 2 + 1 + 1 = 24, which is rounded to two decimals below.
                    needleAspirateOffset = totalTubeAspirationVolumeHeight - aspirateVolumeHeight + heightOfAspirationPoint + airBufferDistanceFromAspirationPoint + baseAspirateVolume;
                }

                Variables[EnumVarName.wvnAspirateVolume].Value = totalAspirationVolume.ToString();
                Variables[EnumVarName.wvnAspirateNeedlePos].Value = ((float)Math.Round(needleAspirateOffset, 2)).ToString();
                // Cycles are the total divided by the syringe volume of the task's tool class,
                // rounded up. For example, 850 µL on a 500 µL tool gives 2.
                Variables[EnumVarName.wvnCycles].IntegerValue = (int)(Math.Ceiling(totalAspirationVolume / SysData.UofW.ToolClasses.GetSingle(ToolClassID).MaxVolume));
            }
            catch
            {
                Helpers.ShowPopup("Error in calculating Aspitation Needle Position", "OK");
            }
        }

        /// <summary>
        /// This is a bisection on height between 0 and the given upper bound. Each step evaluates
        /// the polynomial until the volume lands inside the CompareSampleVolume tolerance. The loop
        /// has no iteration cap. A target volume above the volume at the bound returns the bound
        /// without searching.
        /// </summary>
        private float GetApproximateHeightByPolinomial(float remainingSamleVolume, DbRackClass sourceGroupRackClass, float totalTubeAspirationVolumeHeight)
        {
            // Relies on the polynomial volume rising with height. Each step sets low or high to
            // the last height and moves to the midpoint of the narrowed interval.
            EnumSampleComparison flag = EnumSampleComparison.None;
            float currentHeight = totalTubeAspirationVolumeHeight;
            // Tolerance as a fraction of the target. For a 200 µL target the window is 200 ×
            // 0.00001 = 0.002 µL wide, so the accepted range is 199.999 to 200.001.
            float bufferPercentage = (float)0.00001;
            float high = currentHeight;
            float low = 0;
            bool isFirstTry = true;

            if (this.CompareSampleVolume(Convert.ToSingle(
                DbRackClass.SolvePolynomialStringEquation(Convert.ToDouble(high), sourceGroupRackClass.Tube_ul_Per_mm)), remainingSamleVolume, bufferPercentage) < 0)
                return high;

            while (flag != EnumSampleComparison.Equal)
            {
                if (isFirstTry)
                {
                    isFirstTry = false;
                    // The first probe is the middle of 0 to the bound; with a bound of 40 that is
                    // 20.
                    currentHeight = (high - low) / 2;
                }
                else if (flag == EnumSampleComparison.Higher)
                {
                    // Volume too low, so the height rises. With bound 40 and probe 20: low becomes
                    // 20 and the next probe is 20 + 10 = 30.
                    low = currentHeight;
                    currentHeight = ((high - low) / 2) + currentHeight;
                }
                else if (flag == EnumSampleComparison.Lower)
                {
                    // Volume too high, so the height falls. From probe 30 with low 20: high
                    // becomes 30 and the next probe is 30 - 5 = 25.
                    high = currentHeight;
                    currentHeight = currentHeight - ((high - low) / 2);
                }

                float approximateSampleVolume = Convert.ToSingle(
                    DbRackClass.SolvePolynomialStringEquation(Convert.ToDouble(currentHeight), sourceGroupRackClass.Tube_ul_Per_mm));

                int comparisonResult = this.CompareSampleVolume(approximateSampleVolume, remainingSamleVolume, bufferPercentage);

                if (comparisonResult < 0)
                {
                    flag = EnumSampleComparison.Higher;
                }
                else if (comparisonResult > 0)
                {
                    flag = EnumSampleComparison.Lower;
                }
                else
                {
                    flag = EnumSampleComparison.Equal;
                }
            }

            return currentHeight;
        }

        /// <summary>
        /// Returns 1 above the window, -1 below it and 0 inside it, with the edges counting as
        /// inside. The window is split evenly around the target, and a target of 0 gives a
        /// zero-width window.
        /// </summary>
        private int CompareSampleVolume(float approximateSampleVolume, float remainingSamleVolume, float percentageBuffer)
        {
            float totalAcceptedSampleRemainingDeviationVolume = (remainingSamleVolume * percentageBuffer);
            float upperLimitOfTheSampleVolume = remainingSamleVolume + (totalAcceptedSampleRemainingDeviationVolume / 2);
            float lowerLimitOfTheSampleVolume = remainingSamleVolume - (totalAcceptedSampleRemainingDeviationVolume / 2);

            if (approximateSampleVolume > upperLimitOfTheSampleVolume)
                return 1;
            if (approximateSampleVolume < lowerLimitOfTheSampleVolume)
                return -1;            
            
            return 0;
        }

        // Sets up some stuff not in Validation or Execute
        public override void SetUpTaskSpecificVars()
        {
            // Clears any subtool class left from an earlier task before the aspirate and dispense
            // subtool IDs are chosen.
            CommandBase.TaskSubToolClass = null;

            // Multiblok tools use subtool class "0701" for both aspirate and dispense; every other
            // tool type uses "0000".
            if (TaskTool.ToolClass.ToolType == EnumToolType.LH_MULTIBLOK)
            {
                SubtoolClassID_Aspirate = "0701";
                SubtoolClassID_Dispense = "0701";
            }
            else
            {
                SubtoolClassID_Aspirate = "0000";
                SubtoolClassID_Dispense = "0000";
            }

            AspirateDispenseType = TaskData.AspDispType.SINGLETRANSFER;
        }

        #region "!!!!!!!!  V A L I D A T E  !!!!!!!!!"
        public override TaskCompletion ExecuteValidation()
        {
            // Returns VALIDATED in every case. Execute runs, and Completed is set, only in
            // full-verify mode and only when all three group indices are set.
            if (ProcessMode == EnumProcessMode.ACTUAL_FULL_VERIFY)
            {
                
                // This is needed because you may not learn whether a tube Has
                // a cap until you do the source tube search    
                if (InputGroupIndex > -1 && AuxGroupIndex > -1 && OutputGroupIndex > -1)
                {
                    Execute();
                    Completed = true;
                }
            }

            return TaskCompletion.VALIDATED;
        }

        // Pre-Check just the basics, referenced in the base class for all tasks
        public override TaskCompletion Validate()
        {
            // Uses the aspirate volume derived by AdjustVariables, not the per-tube figure that
            // ExecuteTask recomputes.
            float aspirateVolume = Variables[EnumVarName.wvnAspirateVolume].SingleValue;                        
            float aspiratePos = 0.0f;
            var pp = new TaskData.PiercerPositions();
            // Fixed at 1, so each checked tube has exactly one aspirate volume reserved.
            int cycles = 1;

            if (Variables.Contains(EnumVarName.wvnAspirateNeedlePos))
            { aspiratePos = Variables[EnumVarName.wvnAspirateNeedlePos].SingleValue; }

            try
            {
                if (AuxGroupIndex > -1)
                {
                    // The dead volume is set first, which the available-volume check below depends
                    // on.
                    TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, pp.Aspirate, aspiratePos, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate, true), false);

                    bool setVol = false;
                    for (int index = 0; index < AuxDeckGroup.ObjectCount - 1; index++)
                    {
                        if (AuxDeckGroup.DeckObjects[index].SetTubeVolume > 0)
                        {
                            setVol = true;                                      // Multi-Cycle Tasks require Set tube volume set
                            break;                                                  // No need to keep going.
                        }
                    }

                    // A tube with positive available volume smaller than the aspirate volume
                    // aborts validation. Tubes with none available skip the check but are still
                    // debited. Without any explicit set volume, only the first tube is debited
                    // before the loop breaks.
                    for (int index = 0; index < AuxDeckGroup.DeckObjects.Count; index++)
                    {
                        if(AuxDeckGroup.AvailableInTubeVolume(index) > 0 && aspirateVolume > AuxDeckGroup.AvailableInTubeVolume(index))
                        {
                            Validate($"<point>Total volume aspirated from at least one sample tube exceedes the useable volume");
                            return TaskCompletion.TASK_ABORTED;
                        }

                        AuxDeckGroup.DeckObjects[index].InTubeVolume -= aspirateVolume * cycles;

                        if(!setVol)
                        {
                            break;
                        }
                    }                    
                }
                return TaskCompletion.VALIDATED;
            }
            catch
            {
                return TaskCompletion.TASK_ABORTED;
            }
        }
        #endregion

        // Called from all exit points of this task to update Tool History, etc. & set up Recall
        public override TaskCompletion ProcessEndOfTask(string washType = "")
        {
            // The ending group is the source group, as set in SetupVars.
            return EndOfTask.ProcessEndOfTask_SetSampleVolume(this, EndingGroup);
        }

        // Optionally wash, rinse and reset the syringe before ending the task
        public override void Wash()
        {
            // Both short-wash calls differ only in their last argument. A first call that does not
            // validate ends the wash quietly. A failed second call throws, and Execute rewraps
            // that exception with the task name.
            if (WashCommands.Instance.WashController(EnumToolWash.tw_SHORT_WASH, AuxDeckGroup, false, true, true) != CompletionCode.VALIDATED)
                return;

            if (WashCommands.Instance.WashController(EnumToolWash.tw_SHORT_WASH, AuxDeckGroup, false, true, false) != CompletionCode.VALIDATED)
            {
                throw new Exception("Error while trying to wash the tool.");
            }
        }
        
        // Deal with Syringe volume prior to Aspirating
        public override void ManageAspirateSubtool()
        {
            LH_Luer.Instance.ManageAspirateSubTool(AuxDeckGroup, SPECartridgeGroup, SubtoolClassID_Aspirate);
        }

        /// <summary>
        /// Resets every run field so nothing carries over from an earlier run. Needle positions
        /// start at -1000 and keep that value unless the needle position settings exist.
        /// </summary>
        private void InitVars()
        {
            AspirateVolume = 0;
            Cycles = 1;
            DispenseOption = string.Empty;
            AspiratePos = -1000;
            DispensePos = -1000;
            PreDispenseVolume = 0;
            PreDispenseMethod = string.Empty;
            PreDispenseDeckGroup = null;
            AspiratePause = 0;
            AspirateFlowrate = 0;
            DispensePause = 0;
            DispenseFlowrate = 0;          
            RinseTime = 0;
            m_washType = string.Empty;

            ValvePrimeVol = 0.0f;
            InterPrimeCycles = 0;
            SingleDispense = false;
        }
        /// <summary>
        /// Order matters: InitVars clears the fields, SetUpTaskSpecificVars picks the subtool IDs,
        /// and then the settings are read. The tool wash method and the aspirate and dispense
        /// settings are read without a Contains check, so they must exist. Cycles read here is
        /// replaced by ExecuteTask's own calculation.
        /// </summary>
        public void SetupVars()
        {
            InitVars();                          
            SetUpTaskSpecificVars();

            AspirateVolume = Variables[EnumVarName.wvnAspirateVolume].SingleValue;
            AspiratePause = Variables[EnumVarName.wvnAspiratePause].IntegerValue;
            AspirateFlowrate = Variables[EnumVarName.wvnAspirateFlowrate].SingleValue;
            DispensePause = Variables[EnumVarName.wvnDispensePause].IntegerValue;
            DispenseFlowrate = Variables[EnumVarName.wvnDispenseFlowrate].SingleValue;

            DesiredSampleVolume = Variables[EnumVarName.wvnDesiredSampleVolume].SingleValue;
            // Kept as a raw percentage; ExecuteTask divides it by 100.
            AirBuffer = Variables[EnumVarName.wvnBufferPercentage].SingleValue;
            MeasuredVolume = Variables[EnumVarName.wvnMeasuredVolume].SingleValue;
            AdjustVolume = Variables[EnumVarName.wvnAdjustVolume].SingleValue;

            if (Variables.Contains(EnumVarName.wvnCycles))
            {
                Cycles = Variables[EnumVarName.wvnCycles].IntegerValue;
            }
            if (Variables.Contains(EnumVarName.wvnDispenseOptions))
            {
                DispenseOption = Variables[EnumVarName.wvnDispenseOptions].Value.Trim().ToUpper();
            }

            // Runs only after the flowrates and pauses have been copied into the run fields.
            SetPiercerMode();
            SetFlowRateAdjustments();
            
            if (Variables.Contains(EnumVarName.wvnAspirateNeedlePos))
            {
                AspiratePos = Variables[EnumVarName.wvnAspirateNeedlePos].SingleValue;
            }
            if (Variables.Contains(EnumVarName.wvnDispenseNeedlePos))
            {
                DispensePos = Variables[EnumVarName.wvnDispenseNeedlePos].SingleValue;
            }

            m_washType = Variables[EnumVarName.wvnToolWashMethod].Value.Trim().ToUpper();
            SetWashLiquids();

            PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.wvnPrimeToIndex);

            if (Variables.Contains(EnumVarName.wvnInterPrimeCycles))
                InterPrimeCycles = Variables[EnumVarName.wvnInterPrimeCycles].IntegerValue;

            if (Variables.Contains(EnumVarName.wvnNeedleRinseTime))
                RinseTime = Variables[EnumVarName.wvnNeedleRinseTime].IntegerValue;

            taskVariables = LoadTaskVariables();
            CloseEppendorfLid = string.Empty;

            if (Variables.Contains(EnumVarName.wvnCloseLid))
            {
                CloseEppendorfLid = Variables[EnumVarName.wvnCloseLid].Value;
            }

            LiquidID = "Sample";
            EndingGroupType = EnumGroupType.SOURCE; // The ending group is going to be the Source (Tube Type) gorup as Dest (Well Pack/Block) is source for next step

            WorkflowRunTimeData.TaskProcedure = TaskProcedure;
        }

        #region "!!!!!!!!!!!!   E X E C U T E   !!!!!!!!!!!!!"       
        /// <summary>
        /// A missing tool returns TASK_ERROR without running. Any exception is rethrown as "[TASK:]
        /// name|message", and Exit runs on every path, including that early return.
        /// </summary>
        public override TaskCompletion Execute()
        {
            try
            {
                CheckTool();
                if (TaskTool == null)
                    return TaskCompletion.TASK_ERROR;              

                SetupVars();
                return ExecuteTask();
            }          
            catch (Exception ex){ throw new Exception(string.Format("[TASK:] {0}|{1}", Name, ex.Message)); }
            finally { Exit(); }
        }
        #endregion

        public TaskCompletion ExecuteTask()
        {
            // A group with no samples still goes through normal end-of-task processing.
            if (SkipTaskForMissingSamples(AuxDeckGroup, EnumGroupType.SOURCE))
                return ProcessEndOfTask(m_washType);

            SetSourceAndTarget(EnumGroupType.SOURCE, EnumGroupType.DESTINATION);

            if (AdditionSourceIndex < 0 || AuxGroupIndex < 0)
                return TaskCompletion.ITEM_NOT_FOUND;

            // An output group is required only when the dispense option set HasOutputGroup to YES.
            // In list mode this check is skipped.
            if (HasOutputGroup == EnumHasGroup.YES && OutputGroupIndex < 0)
                return TaskCompletion.ITEM_NOT_FOUND;

            if (AuxDeckGroup != null)
            {
                TubeCommands.Instance.SetTubeTop(AuxDeckGroup, false);
            }
            if (OutputDeckGroup != null)
            {
                TubeCommands.Instance.SetTubeTop(OutputDeckGroup, false);
            }
            
            Summary(string.Format("For each tube in <[AuxGroupIndex],{0},{1}>, aspirate <[AspirateVolume]µL,{0},{1}> of Sample and dispense through a cartridge/filter into the Output Tubes in <[OutputGroupIndex], {0}, {1}>",
                GroupNo, TaskNo));

            // The dead volume is set for the configured aspirate position before the starting
            // volumes are filled in and compared against it.
            TubeCommands.Instance.SetTubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, AspiratePos, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate, true), false);
            // Must come before the dead-volume comparison. It fills unset tubes to full and throws
            // when any tube starts below the desired volume.
            SetStartingSampleVolumes();
            CompareSampleVolumeAndMinTubeDeadVolume();

            var validate = ScanForNextSampleOutputTubes(AuxDeckGroup);

            // NO_SAMPLES_REMAIN ends the task normally, SAMPLES_FOUND continues, and any other
            // status is returned unchanged.
            switch (validate)
            {
                case TaskCompletion.NO_SAMPLES_REMAIN:
                    return ProcessEndOfTask(m_washType);
                case TaskCompletion.SAMPLES_FOUND:
                    break;
                default:
                    return validate;
            }

            // The wash subtool is set up and the tool washed before the first aspirate.
            ManageWashSubTool();
            Wash();

            var pvAspVol = 0f;
            // Picks the next found object in the ending group, which is the source group, so its
            // set volume decides this run's aspirate volume.
            var index = TubeCommands.Instance.GetNextFoundIndex(EndingGroup, EndingGroup.CurrentObjIndex, EndingGroupType);

            if (AuxDeckGroup != null && index < AuxDeckGroup.DeckObjects.Count())
            {
                var currentVolume = AuxDeckGroup.DeckObjects[index].SetTubeVolume;                
                var maxVolume = AuxDeckGroup.CurrentRack.MaxTubeVolume;

                // Recalculated only for a tube below full. Example: set 800 µL, desired 200 µL,
                // buffer 5 on a 1000 µL rack gives 800 - 200 + 1000 × 5 / 100 = 650 µL. A full
                // tube keeps the value from AdjustVariables.
                if (currentVolume < maxVolume)
                    AspirateVolume = currentVolume - DesiredSampleVolume + (maxVolume * AirBuffer / 100);
            }

            if(AdjustVolume != 0)
            {
                // With an adjustment of +20, 650 µL becomes 630 µL, so 20 µL more stays in the
                // tube. A negative adjustment draws more.
                AspirateVolume = AspirateVolume - AdjustVolume;
            }

            // Worked example: 630 µL on a 250 µL syringe gives ceiling(2.52) = 3 cycles.
            Cycles = (int)Math.Ceiling(AspirateVolume / TaskTool.ToolClass.MaxVolume);

            for (int index_c = 1; index_c <= Cycles; index_c++)
            {
                //added to wash the needle before the tube, as per the trasenfer plate needle tip size
                if (Variables[EnumVarName.wvnDispenseOptions].Value == "TO WASH STATION")
                    daltaRaSampler.Instance.WashPump(CommandBase.ActiveTool, 0, 100, -1000, false);

                // Every cycle except the last takes a full syringe, and the last takes the
                // remainder. For the example above: 250, 250, then 630 - 250 × 2 = 130 µL.
                if (index_c < Cycles)
                    pvAspVol = TaskTool.ToolClass.MaxVolume;
                else
                    pvAspVol = AspirateVolume - (TaskTool.ToolClass.MaxVolume * (Cycles - 1));

                // The syringe volume check runs before each partial aspirate.
                LH_Luer.Instance.SingleCycleSyringeVolumeCheck(pvAspVol);

                PerformAspirate(pvAspVol, false, index_c);

                // added, in case the pause time or primevol >1
                TubeCommands.Instance.DisconnectFromObject(AuxDeckGroup);

                // The volume is passed by reference, so the dispense step can change the figure
                // for this cycle.
                PerformDispense(ref pvAspVol, index_c, 0);
            }
            // The tray pump shutdown receives true only in an actual run.
            if (Variables[EnumVarName.wvnDispenseOptions].Value == "TO WASH STATION")
                daltaRaSampler.Instance.TrayPump_AutoShutdown(CommandBase.ActiveTool, ProcessMode == EnumProcessMode.ACTUAL_RUN);

            FinalDescription();

            try
            {                
                if (Variables.Contains(EnumVarName.wvnAutoAdjustFlowRate))
                {
                    // ON maps to 0 and OFF to 1. That setting is in force while ProcessEndOfTask
                    // runs, and the finally block puts it back to 0 even if that call throws.
                    ChangeAutoAdjustFlowrateTo((Variables[EnumVarName.wvnAutoAdjustFlowRate].Value == "ON") ? 0 : 1, BaseName, ProcessMode);
                }
                return ProcessEndOfTask(m_washType);
            }
            finally
            {
                if (Variables.Contains(EnumVarName.wvnAutoAdjustFlowRate))
                {
                    ChangeAutoAdjustFlowrateTo(0, BaseName, ProcessMode);
                }
            }            
        }

        /// <summary>
        /// Changes the deck objects themselves. An unset tube gets both its set and in-tube volumes
        /// at the rack maximum, so later calculations see an explicit value. A tube set to, for
        /// example, 150 µL with a desired volume of 200 µL throws, and the message reports the
        /// zero-based tube index.
        /// </summary>
        private void SetStartingSampleVolumes()
        {
            var groupObjCnt = AuxDeckGroup.DeckObjects.Count();

            for (var tubeIndex = 0; tubeIndex < groupObjCnt; tubeIndex++)
            {
                if (AuxDeckGroup.DeckObjects[tubeIndex].SetTubeVolume == 0)
                {
                    AuxDeckGroup.DeckObjects[tubeIndex].SetTubeVolume = AuxDeckGroup.CurrentRack.MaxTubeVolume;
                    AuxDeckGroup.DeckObjects[tubeIndex].InTubeVolume = AuxDeckGroup.CurrentRack.MaxTubeVolume;
                }

                if (AuxDeckGroup.DeckObjects[tubeIndex].SetTubeVolume < Variables[EnumVarName.wvnDesiredSampleVolume].FloatValue)
                {
                    throw new Exception
                        (string.Format("The starting tube volume {0}ul for tube {1} is less than the desired sample volume {2}ul. Please a set a starting volume greater than the desired volume {3}ul for tube {4}",
                        AuxDeckGroup.DeckObjects[tubeIndex].SetTubeVolume, 
                        tubeIndex, Variables[EnumVarName.wvnDesiredSampleVolume].FloatValue, 
                        Variables[EnumVarName.wvnDesiredSampleVolume].FloatValue, tubeIndex));
                }
            }
        }

        private void CompareSampleVolumeAndMinTubeDeadVolume()
        {
            // The dead volume is computed at position -1001 for the current aspirate needle and
            // stored on the group for later steps.
            var deadVol =  MeasureCalcs.TubeDeadVolume(AuxDeckGroup, PiercerPos.Aspirate, -1001, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate, true));
            this.AuxDeckGroup.MinTubeDeadVolume = deadVol;

            // Throws when the dead volume exceeds the desired volume, unless volume validation for
            // the group is set to NO. Equal values pass.
            if( deadVol > float.Parse(Variables[EnumVarName.wvnDesiredSampleVolume].Value) 
                && this.AuxDeckGroup.EnableVolumeValidaion != EnumEnableVolumeValidation.NO)
            {
                throw new Exception(string.Format("The Desired Sample Volume {0}ul is less than the Minimum Tube Dead Volume {1}ul.\n Hence the desired sample volume cannot be reached.",
                    Variables[EnumVarName.wvnDesiredSampleVolume].Value, deadVol));
            }
        }

        #region "!!!!!!!!!!!!   D E S C R I P T I O N   !!!!!!!!!!!!!"
        /// <summary>
        /// Only looping task types add a closing description; every other type adds nothing.
        /// GroupNo + 1 and TasksInGroup + 1 show one-based numbers.
        /// </summary>
        public override void FinalDescription()
        {
            if (TaskType == EnumTaskType.LOOP)
            {
                Description($"/endtask/[Repeat task {GroupNo + 1} for all the selected samples in Group {AuxGroupIndex}]");
                return;
            }
            else if (TaskType == EnumTaskType.END_LOOP && IsLastTaskInGroup)
            {
                Description($"/endtask/[Repeat tasks 1 to {TasksInGroup + 1} of task group {GroupNo + 1} until task group is completed");
                return;
            }
        }
        #endregion
    }
}
