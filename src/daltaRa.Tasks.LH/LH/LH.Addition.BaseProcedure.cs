/*
 * Builds the settings list for a liquid-handling addition task and then runs the addition,
 * aspirating from a source deck group and dispensing into an output deck group. LoadTaskVariables
 * fills task.Variables in sections, and AdjustVariables later tunes them; both hand Dispenser and
 * ElectronicSyringe tools to XT_Dispenser_BaseProcedure. Execute_LHAProcedure reads those settings
 * back into static state on CommandBase and TaskData, then in Run mode scans for output tubes,
 * aspirates, dispenses in chunks no larger than the tool, mixes, and passes the result to
 * EndOfTask. Execute_Validation first runs Execute_LHAProcedure through SetTaskValues, which stops
 * once settings and volumes are stored, and then checks volumes with VolumeValidation_V2.
 */
using System;
using System.Linq;
using daltaRa.Database;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.CSPopup;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.Shake;
using TelroLix.Core;
using static daltaRa.Common.TaskData;

namespace daltaRa.Tasks.LH
{
    /// <summary>
    /// The class has no fields of its own, so every setting it uses comes from the task or from the
    /// static CommandBase and TaskData state; the two Execute methods are instance methods, and
    /// SetTaskValues creates a fresh instance for its settings pass.
    /// </summary>
    public class LH_Addition_BaseProcedure : wfTaskBase, IDbXmlPersist
    {
        #region Class Implementation.....

        /// <summary>
        /// SetTaskValues needs this parameterless constructor to create the instance it runs
        /// Execute_LHAProcedure on.
        /// </summary>
        public LH_Addition_BaseProcedure() { }

        #region Task Variables....

        /// <summary>
        /// Adds each setting an addition task exposes, each with its limits, default, units and a
        /// decimal that pairs a section label (2.0, 3.0, 4.0, 5.0, 6.0) with its members (2.2, 3.1
        /// to 3.5, 4.1, 4.2, 5.2, 6.1 to 6.3). The work is done only while task.Reloadvariables is
        /// true, and the flag is cleared at the end, so a second call adds nothing.
        /// </summary>
        public static void LoadTaskVariables(wfTaskBase task, DbTool tool, string param, string headerText)
        {
            // This tool-type check comes before the Reloadvariables guard, so Dispenser and
            // ElectronicSyringe tools hand off to the dispenser loader on every call, whatever the
            // flag holds.
            if (tool.ToolClass.ToolType == ToolData.EnumToolType.Dispenser || tool.ToolClass.ToolType == ToolData.EnumToolType.ElectronicSyringe)
            {
                XT_Dispenser_BaseProcedure.LoadTaskVariables(task, tool);
                return;
            }
            if (!task.Reloadvariables) return;

            // AdjustVariables passes this name to AdjustTask.Variables, so the two methods are
            // tied through it.
            task.BaseClass = "LH_Addition_BaseProcedure";

            // The tool's maximum volume is the upper limit for the tool wash, piercer wash, prime
            // and syringe mix volume settings, and 150 is the upper limit for the needle-position
            // settings given in mm below the cap.
            float maxSyringeVol = tool.ToolClass.MaxVolume;
            float maxNeedlePos = 150;

            #region Basic Options....

            // The flowrate limits and defaults below come from the tool's own Standard variables,
            // so each tool type sets its own range; the pauses use a fixed 0 to 360 second range.
            task.Variables.Add(new wfTaskVariable("Parameters", EnumDataType.Label, "Basic Settings", EnumVarName.Default, 2.0M));

            task.Variables.Add(new wfTaskVariable(EnumVarName.AspirateFlowrate, EnumDataType.Single, "Aspirate Flowrate", task.ToolVariables[EnumVarName.StandardFlowrate].SingleLow, task.ToolVariables[EnumVarName.StandardFlowrate].SingleHigh, task.ToolVariables[EnumVarName.StandardFlowrate].SingleValue, "µL/sec", 2.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.AspiratePause, EnumDataType.Single, "Aspirate Pause", 0, 360, task.ToolVariables[EnumVarName.StandardPause].SingleValue, "Sec", 2.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.DispenseFlowrate, EnumDataType.Single, "Dispense Flowrate", task.ToolVariables[EnumVarName.StandardDispenseFlowrate].SingleLow, task.ToolVariables[EnumVarName.StandardDispenseFlowrate].SingleHigh, task.ToolVariables[EnumVarName.StandardDispenseFlowrate].SingleValue, "µL/sec", 2.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.DispensePause, EnumDataType.Single, "Dispense Pause", 0, 360, task.ToolVariables[EnumVarName.StandardDispensePause].SingleValue, "Sec", 2.2M, false));

            #endregion

            #region Tool Wash Options....

            // The label names ToolWashMode as its linked setting, the same way the prime label
            // names PrimeType and the mix label names MixType.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash, EnumDataType.Label, "Tool Wash Settings", EnumVarName.ToolWashMode, 3.0M));

            // Execute_LHAProcedure trims and uppercases this value into washMode and hands it to
            // EndOfTask when the task pass finishes.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWashMode, EnumDataType.RadioButtonGroup, "Tool Wash mode", "AUTO|ALWAYS|NEVER", "AUTO", "", 3.1M, false));

            // The choices are the two fixed entries followed by the deck groups whose objects are
            // of type TUBE.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWashLocation, EnumDataType.ComboBox, "Wash tool using", "WASH STATION|RINSE NEEDLE|" + CommandBase.GetDeckGroupListByObjectType("TUBE"), "WASH STATION", "", 3.1M, true));

            task.Variables.Add(new wfTaskVariable(EnumVarName.WashWasteStation, EnumDataType.ComboBox, "Wash waste to", "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(""), "WASTE STATION", "", 3.1M, true));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PreRinseTime, EnumDataType.Integer, "Needle pre-rinse time in Wash Station", 0, 360, 0, "", 3.3M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.NeedleRinseTime, EnumDataType.Integer, "Needle Rinse Time", 0, 360, 0, "Sec", 3.3M, false));

            // The default is the tool's WashVolume integer, and the upper limit is the tool's
            // maximum volume.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWashVolume, EnumDataType.Single, "Tool Wash Volume", 0, maxSyringeVol, task.ToolVariables[EnumVarName.WashVolume].IntegerValue, "µL", 3.4M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWashAspirateFlowrate, EnumDataType.Single, 2, "Tool Wash Aspirate Flowrate", task.DefaultSingle("WashAspirateFlowrate", DefaultValue.Low), task.DefaultSingle("WashAspirateFlowrate", DefaultValue.High), task.DefaultSingle("WashAspirateFlowrate", DefaultValue.Default), "µL/sec", 3.4M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.WashAspiratePause, EnumDataType.Single, "Wash Aspirate Pause", task.DefaultSingle("WashAspiratePause", DefaultValue.Low), task.DefaultSingle("WashAspiratePause", DefaultValue.High), task.DefaultSingle("WashAspiratePause"), "Sec", 3.4M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWashDispenseFlowrate, EnumDataType.Single, 1, "Tool Wash Dispense Flowrate", task.DefaultSingle("WashDispenseFlowrate", DefaultValue.Low), task.DefaultSingle("WashAspirateFlowrate", DefaultValue.High), task.DefaultSingle("WashDispenseFlowrate", DefaultValue.Default), "µL/sec", 3.4M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.WashDispensePause, EnumDataType.Single, "Wash Dispense Pause", task.DefaultSingle("WashDispensePause", DefaultValue.Low), task.DefaultSingle("WashDispensePause", DefaultValue.High), task.DefaultSingle("WashDispensePause", DefaultValue.Default), "Sec", 3.4M, false));

            // Wash cycles are limited to 0 to 50 and default to the task's WashCycles default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWashCycles, EnumDataType.Integer, "Tool Wash Cycles", 0, 50, task.DefaultInt(EnumVarName.WashCycles), "", 3.4M, false));

            // Piercer wash settings are added only when the task's tool type is not
            // ElectronicSyringe, MultiChannel or Script.
            if (task.ToolType != ToolData.EnumToolType.ElectronicSyringe && task.ToolType != ToolData.EnumToolType.MultiChannel && task.ToolType != ToolData.EnumToolType.Script)
            {
                // The piercer air-dry volume may be three times the syringe volume, up to 5000.
                // Example: a 1000 µL syringe gives 3000, and a 2500 µL syringe gives 7500, which
                // is cut to 5000.
                float piercerSyringeVolume = maxSyringeVol * 3;
                if (piercerSyringeVolume > 5000) piercerSyringeVolume = 5000;

                task.Variables.Add(new wfTaskVariable(EnumVarName.WashPiercer, EnumDataType.ComboBox, "Wash piercer after tool wash", "YES|NO", "NO", "", 3.5M, true));

                task.Variables.Add(new wfTaskVariable(EnumVarName.PiercerWashVolume, EnumDataType.Single, "Piercer wash volume", 0, maxSyringeVol, task.DefaultSingle("PiercerWashVolume", DefaultValue.Default), "µL", 3.5M, false));

                task.Variables.Add(new wfTaskVariable(EnumVarName.PiercerWashCycles, EnumDataType.Integer, "Piercer Wash Cycles", 0, 50, task.DefaultSingle("PiercerWashCycles", DefaultValue.Default), "", 3.5M, false));

                task.Variables.Add(new wfTaskVariable(EnumVarName.PiercerDryVolume, EnumDataType.Single, "Piercer air dry volume", 0, piercerSyringeVolume, task.DefaultSingle("PiercerDryVolume", DefaultValue.Default), "µL", 3.5M, false));
            }

            #endregion

            #region Prime Parameters....

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeOption, EnumDataType.Label, "Prime Settings", EnumVarName.PrimeType, 4.0M));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeType, EnumDataType.RadioButtonGroup, "Prime Type", "AUTO|ALWAYS|NEVER", "AUTO", "", 4.1M, true));

            // The options come from GetDefaultPrimeMethodOptions, with TO TUBE selected.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeMethod, EnumDataType.RadioButtonGroup, "Prime Method", wfTaskBase.GetDefaultPrimeMethodOptions(""), "TO TUBE", "", 4.1M, true));

            // The label of the prime-waste setting depends on the PrimeMethod value just added;
            // with its default TO TUBE the first-volume wording is kept, and only TO WASTE
            // switches to the plain wording.
            string primeDescr = "Dispense first Prime volume to";
            if (task.Variables[EnumVarName.PrimeMethod].Value == "TO WASTE") primeDescr = "Dispense Prime volume to";
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeWaste, EnumDataType.ComboBox, primeDescr, "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(""), "WASTE STATION", "", 4.1M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeVolume, EnumDataType.Single, "Prime Volume", 0, maxSyringeVol, task.DefaultSingle("PrimeVolume"), "µL", 4.2M, false));

            // Prime flowrates start at 1 rather than 0, unlike the prime pauses and volume.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspirateFlowrate, EnumDataType.Single, "Prime Aspirate Flowrate", 1, task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.High), task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Default), "µL/sec", 4.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspiratePause, EnumDataType.Single, "Prime Aspirate Pause", 0, 360, task.DefaultSingle("PrimeAspiratePause"), "Sec", 4.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeDispenseFlowrate, EnumDataType.Single, "Prime Dispense Flowrate", 1, task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.High), task.DefaultSingle("PrimeDispenseFlowrate"), "µL/sec", 4.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeDispensePause, EnumDataType.Single, "Prime Dispense Pause", 0, 360, task.DefaultSingle("PrimeDispensePause"), "Sec", 4.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeCycles, EnumDataType.Integer, "Prime Cycles", 0, 50, task.DefaultInt("PrimeCycles"), "", 4.2M, false));

            // The refill prime-cycle setting (0 to 5, default from the Intermediate_PrimeCycles
            // setting) is only offered in AutoRefill residual mode; Execute_LHAProcedure copies it
            // into CommandBase.InterPrimeCycles.
            if (task.ResidualVolumeMode == ResidualVolumeMode.AutoRefill)
            {
                task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeIntermediateCycles, EnumDataType.Integer, "Prime Cycles for refills", 0, 5, SysData.UofW.Settings.GetSingle("Intermediate_PrimeCycles").IntegerValue, "", 4.2M, true));
            }

            #endregion

            #region Advanced Settings....

            task.Variables.Add(new wfTaskVariable("ParametersAdv", EnumDataType.Label, "Advanced Settings", EnumVarName.Default, 5.0M));

            // Read back as oneToMany; Yes forces one aliquot per aspirate in Execute_LHAProcedure.
            task.Variables.Add(new wfTaskVariable(EnumVarName.DefaultSingleAspirateOption, EnumDataType.RadioButtonGroup, "Aspirate only single aliquots", "Yes|No", "No", "", 5.2M, false));

            // Read back as lastUsedOption; with Yes and one aliquot, a tube with no previous
            // dispense is passed over without dispensing.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Prev_Dispensed, EnumDataType.RadioButtonGroup, "Dispense only to previously dispensed tubes", "Yes|No", "Yes", "", 5.2M, false));

            // The range is 0 to 1 although the unit reads %; the value goes unchanged as the
            // over-aspirate argument of AspirateCommands.Aspirate.
            task.Variables.Add(new wfTaskVariable(EnumVarName.OverAspirateVolume, EnumDataType.Single, string.Format("% Tool volume to over aspirate"), 0.00F, 1F, SysData.UofW.Settings.GetSingle("DefaultOverAspiratePercent").SingleValue, "%", 5.2M, false));

            // The buffer setting only exists when the task keeps a residual volume. Its default
            // string is built from the Tool_BufferPercent setting, for example 2 gives "2|>2";
            // Execute_LHAProcedure divides the value by 100 and multiplies it by the tool's
            // maximum volume.
            if (task.ResidualVolumeMode != ResidualVolumeMode.NoResidualVolume)
            {
                float defaultResidualValue = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue;
                task.Variables.Add(new wfTaskVariable(EnumVarName.ResidualVolumeBuffer, EnumDataType.Single, "% Tool residual volume as buffer", 0.00F, 4.00F, string.Format("{0}|>{0}", defaultResidualValue), "%", 5.2M, false));
            }
            // All four piercer modes are offered, and the first is the default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.DispensePiercerMode, EnumDataType.RadioButtonGroup, "Septum Piercer Mode", string.Format("{0}|{1}|{2}|{3}", TaskVariables.Piercer_Modes[0], TaskVariables.Piercer_Modes[1], TaskVariables.Piercer_Modes[2], TaskVariables.Piercer_Modes[3]), TaskVariables.Piercer_Modes[0], "", 5.2M, false));

            // The default is the text Auto Low, not a number; Execute_LHAProcedure reads
            // SingleValue from it and uses -1000 only when the setting is missing.
            task.Variables.Add(new wfTaskVariable(EnumVarName.DefaultSingleAspirateDepth, EnumDataType.Single, 2, "Aspirate Needle Position <AutoL>", 1, maxNeedlePos, "Auto Low", "mm below cap", 5.2M, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.DefaultSingleDispenseDepth, EnumDataType.Single, 2, "Dispense Needle Position <AutoB>", 1, maxNeedlePos, SysData.UofW.Settings.GetSingle("Default_AutoDispensePos").Value, "mm below cap", 5.2M, false));

            // Execute_LHAProcedure rinses with this time after each dispense pass only when it is
            // above 0 and the output group is not at its end object.
            task.Variables.Add(new wfTaskVariable(EnumVarName.RinseTime, EnumDataType.Integer, "Needle Rinse Time between dispenses", 0, 360, 0, "Sec", 5.2M, false));

            #endregion

            #region Tool Mix Options....

            task.Variables.Add(new wfTaskVariable("MixParameters", EnumDataType.Label, "Mix Settings", EnumVarName.MixType, 6.0M));

            // Adds the mix type and method choices that Execute_LHAProcedure reads as
            // TaskData.mixType and TaskData.mixMethod.
            wfTaskBase.CreateMixModeList(task, 6.1M, true);

            VortexMix.LoadMixOptionsVariables(task, 6.1M);

            // Syringe mix limits use the same tool volume and 150 mm needle limits as the rest of
            // this method.
            SyringeMix.LoadMixOptionsVariables(task, maxSyringeVol, maxNeedlePos);

            #endregion

            #region Residual Volume....

            // Like the buffer setting, the residual discard choice exists only when the task keeps
            // a residual volume.
            if (task.ResidualVolumeMode != ResidualVolumeMode.NoResidualVolume)
            {
                task.Variables.Add(new wfTaskVariable(EnumVarName.DisposeResidualTo, EnumDataType.ComboBox, "Discard residual volume to:", "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(""), "", "", 6.2M, false));
            }
            #endregion

            #region Magnetic Stirrer Options....

            // Adds the stirrer settings that Execute_LHAProcedure reads into
            // MagStir_SyrMix_Settings, each read as 0 when missing.
            MagneticStirrer.LoadMixOptionsVariables(task, 6.3M);

            #endregion

            // Clearing the flag makes the guard at the top of this method return on the next call,
            // so settings are not added twice.
            task.Reloadvariables = false;
        }

        #endregion

        /// <summary>
        /// Shows the CloseEppendorfLid setting only when the output deck group is of type
        /// EPPENDORF, forces it to NEVER when a non-Eppendorf output group is set, and leaves it
        /// hidden but unchanged when no output group is set; AdjustTask.Variables then applies the
        /// shared adjustments for this base class. Errors are reported through task.Error instead
        /// of being thrown.
        /// </summary>
        public static void AdjustVariables(wfTaskBase task)
        {
            if (task.ToolType == ToolData.EnumToolType.Dispenser || task.ToolType == ToolData.EnumToolType.ElectronicSyringe)
            {
                XT_Dispenser_BaseProcedure.AdjustVariables(task);
                return;
            }

            try
            {
                // Before LoadTaskVariables has run there is nothing to adjust, so the method
                // returns without error.
                if (task.Variables == null || task.Variables.Count == 0) return;

                if (task.Variables.Contains(EnumVarName.CloseEppendorfLid))
                {
                    // The setting is hidden first, so it stays hidden in every case except an
                    // Eppendorf output group.
                    task.Variables[EnumVarName.CloseEppendorfLid].IsHidden = true;

                    if (task.OutputDeckGroup != null)
                    {
                        if (task.OutputDeckGroup.IsType("EPPENDORF", -1, true))
                        {
                            task.Variables[EnumVarName.CloseEppendorfLid].IsHidden = false;
                        }
                        else
                        {
                            task.Variables[EnumVarName.CloseEppendorfLid].Value = "NEVER";
                        }
                    }
                }
                AdjustTask.Variables(task, task.BaseClass);
            }
            catch (Exception ex) { task.Error(ex.Message); }
        }

        #endregion

        #region Execute Options....

        /// <summary>
        /// Runs only in Validate mode with an addition source and an unskipped output group, and
        /// returns Skipped otherwise. The first call loads settings and AspirateVolumes through
        /// SetTaskValues, validation data is set while the output group's CurrentObjIndex is -1,
        /// and each call then checks task.AspirateVolumes with VolumeValidation_V2.
        /// </summary>
        public TaskCompletion Execute_Validation(wfTaskBase task, float[] aspVol = null)
        {
            if (task.ProcessMode == EnumProcessMode.Validate)
            {
                if (task.AdditionSourceIndex > -1 && task.UnSkippedGroupIndex(EnumGroupType.Output) > -1)
                {
                    TaskCompletion tCode = TaskCompletion.OK;

                    // SetTaskValues checks the same flag again, so the settings pass runs once per
                    // task until VarValuesSet is cleared.
                    if (!task.VarValuesSet) SetTaskValues(task, aspVol);

                    // Validation data is set only while CurrentObjIndex is -1, so later calls for
                    // further output objects keep the data already set.
                    if (task.OutputDeckGroup.CurrentObjIndex == -1)
                        VolumeValidation_Base.SetVolumeValidationData(task);

                    // task.AspirateVolumes was stored by Execute_LHAProcedure during the settings
                    // pass, either from aspVol or as one TRANSFER_VOL entry per output tube.
                    tCode = VolumeValidation_V2.Instance.ValidateVolumes(task, task.AspirateVolumes);

                    // The task completes at the last output object, as soon as validation skips, or
                    // when it takes no action (None) for the task's function, as then nothing steps
                    // through the output group, or at the check's stop (SourceEmpty: its outputs or
                    // source tubes are done, a shortage recorded for the pre-run check).
                    if (task.OutputDeckGroup.IsAtEndObj(true, -1) || tCode == TaskCompletion.Skipped || tCode == TaskCompletion.None || tCode == TaskCompletion.SourceEmpty)
                        task.Completed = true;

                    // As in the aliquot procedure, None (no action taken) reports nothing found; the
                    // check's stop ends this task only, and the group goes on with its next task.
                    if (tCode != TaskCompletion.OK && tCode != TaskCompletion.None && tCode != TaskCompletion.SourceEmpty)
                        return tCode;

                    return TaskCompletion.OK;
                }
                else
                    return TaskCompletion.Skipped;
            }
            else
                return TaskCompletion.Skipped;
        }

        /// <summary>
        /// Runs Execute_LHAProcedure on a new instance; in Validate mode that method returns before
        /// any motion, so this only stores settings and aspirate volumes. VarValuesSet is set after
        /// the call, so if Execute_LHAProcedure throws, the flag stays false and the next
        /// validation call tries again.
        /// </summary>
        private static void SetTaskValues(wfTaskBase task, float[] aspVol = null)
        {
            if (!task.VarValuesSet)
            {
                LH_Addition_BaseProcedure ui = new LH_Addition_BaseProcedure();
                ui.Execute_LHAProcedure(task, aspVol);
                task.VarValuesSet = true;
            }
        }

        /// <summary>
        /// Loads the task's settings into shared state, returns OK there in Validate mode, and
        /// otherwise runs one pass of the addition: it finds the next output tubes, aspirates and
        /// dispenses them, mixes, and returns the EndOfTask result. Other results are Aborted
        /// without a task tool, WaitingForRack, Skipped, Failed when the source cannot be reached,
        /// and NoOutput without a source or output group.
        /// </summary>
        public TaskCompletion Execute_LHAProcedure(wfTaskBase task, float[] aspVol = null)
        {
            float lastDispVol = 0;
            try
            {
                // CheckTool runs first, and the procedure aborts if no task tool is set after it.
                task.CheckTool();

                if ((CommandBase.TaskTool == null)) return TaskCompletion.Aborted;

                // The task function is also passed to PrimeCommands.SyringeIsRefilling later in
                // this method.
                CommandBase.TaskFunction = task.TaskFunction;

                // MultiChannel tools get one subtool class ID for both aspirate and dispense, and
                // all other tools another; the aspirate ID later selects the needle length and the
                // aspirate subtool.
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.MultiChannel)
                {
                    //Set subtool request from controller task .....
                    task.SubtoolClassID_Aspirate = "0701";
                    task.SubtoolClassID_Dispense = "0701";
                }
                else
                {
                    task.SubtoolClassID_Aspirate = "0000";
                    task.SubtoolClassID_Dispense = "0000";
                }
                float overAspirateVolume = 0;
                // Over-aspirate stays 0 when the task lacks the setting.
                if (task.Variables.Contains(EnumVarName.OverAspirateVolume))
                {
                    overAspirateVolume = task.Variables[EnumVarName.OverAspirateVolume].SingleValue;
                }

                // These are read without a Contains check, so AspiratePause, AspirateFlowrate,
                // DispensePause and DispenseFlowrate must exist; LoadTaskVariables adds all four.
                float defaultPauseAfterAspirate = task.Variables[EnumVarName.AspiratePause].SingleValue;
                float defaultAspirateFlowrate = task.Variables[EnumVarName.AspirateFlowrate].SingleValue;
                float[] aspVolumes = null;
                // Without explicit volumes every output tube gets the same transfer volume (TRANSFER_VOL, the
                // setting the addition tasks add). Example: 8
                // output tubes and 50 µL gives eight entries of 50. In Validate mode the array is
                // also stored for volume checks.
                if (aspVol == null && task.OutputDeckGroup != null && task.OutputDeckGroup.DeckObjects.Count() > 0)
                {
                    aspVolumes = new float[task.OutputDeckGroup.DeckObjects.Count()];
                    for (int i = 0; i < task.OutputDeckGroup.DeckObjects.Count(); i++) aspVolumes[i] = task.Variables[EnumVarName.TRANSFER_VOL].SingleValue;
                    if (CommandBase.ProcessMode == EnumProcessMode.Validate) task.AspirateVolumes = aspVolumes;
                }
                else
                {
                    // Given volumes are used as passed. When aspVol is null and there is no output
                    // group with objects, aspVolumes is null as well.
                    aspVolumes = aspVol;
                    if (CommandBase.ProcessMode == EnumProcessMode.Validate) task.AspirateVolumes = aspVolumes;
                }

                // Both options are false when the task lacks the setting.
                bool lastUsedOption = false;
                if (task.Variables.Contains(EnumVarName.Prev_Dispensed))
                    lastUsedOption = task.Variables[EnumVarName.Prev_Dispensed].BoolValue;

                bool oneToMany = false;
                if (task.Variables.Contains(EnumVarName.DefaultSingleAspirateOption))
                    oneToMany = task.Variables[EnumVarName.DefaultSingleAspirateOption].BoolValue;

                float defaultPauseAfterDispense = task.Variables[EnumVarName.DispensePause].SingleValue;
                float defaultDispenseFlowrate = task.Variables[EnumVarName.DispenseFlowrate].SingleValue;

                // Piercer mode and flowrate adjustments are set before any move or aspirate that
                // uses them.
                task.SetPiercerMode();
                task.SetFlowRateAdjustments();

                // CommandBase is shared static state, so the value is reset to 0 first and a count
                // from an earlier task does not carry over when this task lacks the setting.
                CommandBase.InterPrimeCycles = 0;
                if (task.Variables.Contains(EnumVarName.PrimeIntermediateCycles))
                {
                    CommandBase.InterPrimeCycles = task.Variables[EnumVarName.PrimeIntermediateCycles].IntegerValue;
                }

                //Get Aspirate Needle position...
                float defaultSingleAspirateDepth = -1000;
                // -1000 is the depth passed on when the setting is missing; the same value then
                // goes to SetTubeDeadVolume and to the aspirate move.
                if (task.Variables.Contains(EnumVarName.DefaultSingleAspirateDepth))
                {
                    defaultSingleAspirateDepth = task.Variables[EnumVarName.DefaultSingleAspirateDepth].SingleValue;
                }

                //Get dispense needle position...
                float defaultSingleDispenseDepth = -1000;
                if (task.Variables.Contains(EnumVarName.DefaultSingleDispenseDepth))
                {
                    defaultSingleDispenseDepth = task.Variables[EnumVarName.DefaultSingleDispenseDepth].SingleValue;
                }

                //Get Rinse Time...
                float rinseTime = 0;
                if (task.Variables.Contains(EnumVarName.RinseTime))
                {
                    rinseTime = task.Variables[EnumVarName.RinseTime].SingleValue;
                }

                //Get Tool Wash options.....
                string washMode = "";
                // washMode stays empty when the task has no wash mode setting.
                if (task.Variables.Contains(EnumVarName.ToolWashMode))
                {
                    washMode = task.Variables[EnumVarName.ToolWashMode].Value.Trim().ToUpper();
                }
                // Wash liquids are set before the wash controller and prime calls that come later
                // in the pass.
                task.SetWashLiquids(false);

                //Set Prime destination....
                CommandBase.PrimeTo_DeckGroup = task.GetTaskDeckGroup(EnumVarName.PrimeWaste);

                // mixType defaults to OFF. mixMethod is read from the task only for Vortex Mix and
                // Magnetic Stirrer; for every other mix type it stays Each Dispense.
                TaskData.mixType = "OFF";
                if (task.Variables.Contains(EnumVarName.MixType))
                {
                    TaskData.mixType = task.Variables[EnumVarName.MixType].Value;
                }
                TaskData.mixMethod = "Each Dispense";
                if (TaskData.mixType == "Vortex Mix" || TaskData.mixType == "Magnetic Stirrer")
                {
                    if (task.Variables.Contains(EnumVarName.MixMethod))
                    {
                        TaskData.mixMethod = task.Variables[EnumVarName.MixMethod].Value;
                    }
                }

                // The vortex settings are read from the task under the names
                // VortexMix.LoadMixOptionsVariables adds them.
                TaskData.VortexMixer.matSpan = "";
                if (task.Variables.Contains(EnumVarName.MIX_TYPE))
                {
                    TaskData.VortexMixer.matSpan = task.Variables[EnumVarName.MIX_TYPE].Value;
                }
                // Each vortex field is reset before it is read, so a missing setting gives 0, an
                // empty span or false instead of a value left from an earlier task.
                TaskData.VortexMixer.acceleration = 0;
                if (task.Variables.Contains(EnumVarName.MIX_ACCEL_TIME))
                {
                    TaskData.VortexMixer.acceleration = task.Variables[EnumVarName.MIX_ACCEL_TIME].IntegerValue;
                }
                TaskData.VortexMixer.speed = 0;
                if (task.Variables.Contains(EnumVarName.MIX_SPEED))
                {
                    TaskData.VortexMixer.speed = task.Variables[EnumVarName.MIX_SPEED].IntegerValue;
                }
                TaskData.VortexMixer.time = 0;
                if (task.Variables.Contains(EnumVarName.MIX_TIME))
                {
                    TaskData.VortexMixer.time = task.Variables[EnumVarName.MIX_TIME].IntegerValue;
                }
                TaskData.VortexMixer.waitForCompletion = false;
                if (task.Variables.Contains(EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING))
                {
                    TaskData.VortexMixer.waitForCompletion = task.Variables[EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING].BoolValue;
                }

                //Set mix values for sync call.....
                float syrmix_repeatTime = 0;
                // A syringe mix after a dispense only runs when this repeat time is above 0.
                if (task.Variables.Contains(EnumVarName.SyrineMix_Rpttime))
                {
                    syrmix_repeatTime = task.Variables[EnumVarName.SyrineMix_Rpttime].SingleValue;
                }

                // Both a missing setting and a stored -1000 give -1001, which is then passed as
                // the syringe-mix insert position to MoveToolTo and ResidualVolume_Dispense.
                float syrmix_insertPosn = -1001;
                if (task.Variables.Contains(EnumVarName.SyrineMix_InsertPosition))
                {
                    syrmix_insertPosn = task.Variables[EnumVarName.SyrineMix_InsertPosition].SingleValue;
                    if (syrmix_insertPosn == -1000)
                        syrmix_insertPosn = -1001;
                }

                // Each stir value is 0 when its setting is missing, and the wait flag is true only
                // when its text contains Yes.
                TaskData.MagStir_SyrMix_Settings stirSettings = new TaskData.MagStir_SyrMix_Settings(
                      task.Variables.Contains(EnumVarName.StirTime) ? task.Variables[EnumVarName.StirTime].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirSpeed) ? task.Variables[EnumVarName.StirSpeed].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirPulseOnTime) ? task.Variables[EnumVarName.StirPulseOnTime].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirPulseOnSpeed) ? task.Variables[EnumVarName.StirPulseOnSpeed].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirPulseOffTime) ? task.Variables[EnumVarName.StirPulseOffTime].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirPulseOffSpeed) ? task.Variables[EnumVarName.StirPulseOffSpeed].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirPulseTotalTime) ? task.Variables[EnumVarName.StirPulseTotalTime].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirUntilAtSpeed) ? task.Variables[EnumVarName.StirUntilAtSpeed].IntegerValue : 0,
                      task.Variables.Contains(EnumVarName.StirWaitForCompletion) ? (task.Variables[EnumVarName.StirWaitForCompletion].StringValue.Contains("Yes") ? true : false) : false);

                // A stirrer is created only if a stir time or pulse total time is set. Stir calls
                // later skip it when it was not created.
                MagneticStirrer stirrer = null;
                if (stirSettings.stir_time > 0 || stirSettings.stir_pulse_total_time > 0)
                {
                    stirrer = new MagneticStirrer();
                    // TimeBased is picked when StirEndMode matches the enum name, ignoring case,
                    // and MagStir otherwise; StirEndMode is read without a Contains check, so it
                    // must exist whenever a stir time or pulse total time is set.
                    string smode = MagneticStirrer.StirMode.TimeBased.ToString().ToUpper();
                    stirrer.stir_mode = (smode == task.Variables[EnumVarName.StirEndMode].Value.ToUpper()) ? MagneticStirrer.StirMode.TimeBased : MagneticStirrer.StirMode.MagStir;
                }

                // An empty value is stored when the task has no lid setting, so no earlier task's
                // choice is left in the shared field.
                CommandBase.CloseEppendorfLid = string.Empty;
                if (task.Variables.Contains(EnumVarName.CloseEppendorfLid))
                {
                    CommandBase.CloseEppendorfLid = task.Variables[EnumVarName.CloseEppendorfLid].Value;
                }

                if (task.ResidualVolumeMode == ResidualVolumeMode.AutoRefill)
                {
                    if (task.Variables.Contains(EnumVarName.PrimeIntermediateCycles))
                    {
                        CommandBase.InterPrimeCycles = task.Variables[EnumVarName.PrimeIntermediateCycles].IntegerValue;
                    }
                }

                // With the buffer setting the task's own residual mode is used; without it the
                // mode becomes AutoRefill, with no buffer for Dispenser tools and the
                // Tool_BufferPercent setting otherwise. Example: a 1000 µL tool and a buffer of 2
                // give 0.02 and a residual volume of 20 µL. In NoResidualVolume mode neither
                // shared field is assigned here.
                if (task.ResidualVolumeMode != ResidualVolumeMode.NoResidualVolume)
                {
                    float bufferPc = 0;
                    if (task.Variables.Contains(EnumVarName.ResidualVolumeBuffer))
                    {
                        CommandBase.ResidualVolumeMode = task.ResidualVolumeMode;
                        bufferPc = task.Variables[EnumVarName.ResidualVolumeBuffer].SingleValue / 100;
                    }
                    else
                    {
                        CommandBase.ResidualVolumeMode = ResidualVolumeMode.AutoRefill;
                        if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.Dispenser)
                            bufferPc = 0;
                        else
                            bufferPc = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue / 100;
                    }
                    CommandBase.ResidualVolume = CommandBase.TaskTool.ToolClass.MaxVolume * bufferPc;

                }

                CommandBase.taskVariables.SetReactionAfter = TaskData.React.NoReactionAfter;
                if (task.Variables.Contains(EnumVarName.PostReactionTime))
                {
                    CommandBase.taskVariables.SetReactionAfter = TaskData.React.SetReactionAfter;
                }

                // taskVariables is replaced by the task's loaded values; this object is later
                // passed to ResidualVolume_Dispense, SyringeMix, SyringeMixAll and
                // Dispense_To_Many.
                CommandBase.taskVariables = task.LoadTaskVariables();

                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = task.TaskProcedure;

                // Validate mode stops here, once settings and AspirateVolumes are stored and
                // before any motion; SetTaskValues relies on this return.
                if (task.ProcessMode == EnumProcessMode.Validate) return TaskCompletion.OK;

                if (task.AdditionSourceIndex > -1 && task.UnSkippedGroupIndex(task.OutputTargetIndex) > -1)
                {
                    // LastUsedObject is set further down to the index just processed, so when it
                    // equals the current index of an output group already at its end object, this
                    // pass is skipped.
                    if (task.OutputTarget.IsAtEndObj(true) && task.LastUsedObject == task.OutputTarget.CurrentObjIndex)
                        return TaskCompletion.Skipped;

                    if (lastUsedOption) task.Description(@"[Dispense to previously used tubes only]");

                    // Tube tops and dead volumes for the source and the output are set before any
                    // motion; both dead volumes use the aspirate piercer position, the aspirate
                    // depth and the aspirate subtool's needle length.
                    TubeCommands.Instance.SetTubeTop(task.AdditionSource, false);
                    TubeCommands.Instance.SetTubeTop(task.OutputTarget, false);

                    TubeCommands.Instance.SetTubeDeadVolume(task.AdditionSource, task.PiercerPos.Aspirate, defaultSingleAspirateDepth, CommandBase.CurrentNeedleLength(task.SubtoolClassID_Aspirate));
                    TubeCommands.Instance.SetTubeDeadVolume(task.OutputTarget, task.PiercerPos.Aspirate, defaultSingleAspirateDepth, CommandBase.CurrentNeedleLength(task.SubtoolClassID_Aspirate));
                    #region Process Additions....

                    VolData gotoResult = null;
                    int tubeIndex = 0;
                    int aliquots = 1;
                    // sourceIndex is the next found index in the output group from its current
                    // object, and it selects the entry of aspVolumes for this pass.
                    int destinationIndex = task.OutputTarget.CurrentObjIndex;
                    int sourceIndex = TubeCommands.Instance.GetNextFoundIndex(task.OutputTarget, destinationIndex, EnumGroupType.Output, false, true);

                    VolumeValidation_Base.SetVolumeValidationData(task);

                    // Mixing with the vortex or stirrer after each dispense, or the single-aliquot
                    // option, keeps aliquots at 1 so each aspirate serves one tube.
                    bool syringeMixOption = ((TaskData.mixType == "Vortex Mix" || TaskData.mixType == "Magnetic Stirrer") && TaskData.mixMethod.ToUpper() == "EACH DISPENSE") || oneToMany;

                    if (syringeMixOption)
                    {
                        aliquots = 1;
                    }
                    else if (task.TaskType == EnumTaskType.OneToMany && aspVolumes[sourceIndex] <= CommandBase.ActiveTool.ToolClass.MaxVolume)
                    {
                        bool syringeRefilling = PrimeCommands.Instance.SyringeIsRefilling(task.TaskFunction, sourceIndex, 1);
                        PrimeVolumes volumes = VolumeValidation_Prime.Instance.GetPrimeVolumes(syringeRefilling, CommandBase.ActiveTool.ToolVolume == 0);
                        aliquots = TubeCommands.Instance.MaxAliquots((float)CommandBase.ActiveTool.ToolClass.MaxVolume, aspVolumes, sourceIndex, volumes, task.OutputTarget, true).aliquots;
                    }

                    // With one aliquot, the previous-dispense option on and earlier dispenses in
                    // the group, a next tube that was never dispensed to becomes current and the
                    // pass ends without a dispense.
                    if (aliquots == 1 & lastUsedOption & task.OutputTarget.GroupPrevDispensed)
                    {
                        int next = TubeCommands.Instance.GetNextFoundIndex(task.OutputDeckGroup, task.OutputDeckGroup.CurrentObjIndex, EnumGroupType.Output, false, true);
                        if (!task.OutputTarget.DeckObjects[next].ObjDispensed)
                        {
                            task.OutputTarget.CurrentObjIndex = next;
                            return EndOfTask.ProcessEndOfTask(task, task.OutputTarget, null, washMode, false);
                        }
                    }

                    // The scan's result picks the path: 0 waits for a rack, -1 skips, -2 ends the
                    // task, 1 runs the single-tube loop and more than 1 runs the multi-tube fill.
                    tubeIndex = TubeCommands.Instance.ScanRacksForNextTubes(task.OutputTarget, EnumGroupType.Output, aliquots, false, false, false, (task.TaskType == EnumTaskType.ManyToMany));

                    if (tubeIndex == 0)
                        return TaskCompletion.WaitingForRack;

                    if (tubeIndex == -1)
                        return TaskCompletion.Skipped;

                    if (tubeIndex == -2)
                        return EndOfTask.ProcessEndOfTask(task, task.OutputTarget, null, washMode, false);

                    task.LastUsedObject = sourceIndex;

                    // For the Batch Many To Many task the source's next index is held at its
                    // current index.
                    if (task.BaseName == "Batch Many To Many")
                    {
                        task.AdditionSource.NextObjIndex = task.AdditionSource.CurrentObjIndex;
                    }

                    // Dispenser tools set up the probe dispenser for the source group. Other tools
                    // run the wash controller and empty any liquid to waste unless it came from
                    // the same source group and a residual volume is kept.
                    if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.Dispenser)
                    {
                        XT_Dispenser.Instance.SourceGroupIndex = task.AdditionSource.GroupIndex;
                        XT_Dispenser.Instance.InitialiseProbeDispenser(task.AdditionSource);
                    }
                    else
                    {
                        //Use wash controller to wash the tool, if required.........
                        WashCommands.Instance.WashController(ToolData.EnumToolWash.Always, task.AdditionSource);

                        if (CommandBase.ActiveTool.ToolVolume > 0)
                            if ((task.AdditionSource.GroupIndex != CommandBase.ActiveTool.PrevUsed_Group) || (task.AdditionSource.GroupIndex == CommandBase.ActiveTool.PrevUsed_Group && CommandBase.ResidualVolume == 0))
                            {
                                task.Description(@"Empty tool to waste");
                                LH_Syringe.Instance.EmptyToolToWasteWithNeedleTipRinse();
                            }
                    }
                    #region Find Aspirate volume....
                    float remainingVolume = 0;
                    #region Multi To ... Tasks....

                    // In Run mode a one-entry array gives the same volume for every tube;
                    // otherwise the entry for sourceIndex is used.
                    if (task.ProcessMode == EnumProcessMode.Run)
                    {
                        if (aspVolumes.Count() == 1)
                            remainingVolume = aspVolumes[0];
                        else
                            remainingVolume = aspVolumes[sourceIndex];
                    }
                    else
                        remainingVolume = aspVolumes[sourceIndex];

                    #endregion

                    #endregion

                    float volumeToDispense = 0;
                    // The single-tube path; the summary text is picked from the task's name and
                    // whether the source is an auxiliary group.
                    if (tubeIndex == 1)
                    {
                        if (task.AdditionSourceType == EnumGroupType.Auxillary)
                        {
                            // The replaced text is VariableDispense, matched against the task's
                            // ToString value.
                            if (task.ToString().Contains("Variable Dispense".Replace(" ", "")))
                                task.Summary($@"Aspirate { CommandBase.LiquidID} from the tubes in <[InputGroupIndex],{task.GroupNo},{task.TaskNo}> and dispense into <[OutputGroupIndex], {task.GroupNo}, {task.TaskNo}>");
                            else
                                task.Summary($@"Aspirate { CommandBase.LiquidID} from the tubes in <[InputGroupIndex],{task.GroupNo},{task.TaskNo}> and dispense <[AspirateVolume]µL,{task.GroupNo},{task.TaskNo}> into the tube in <[OutputGroupIndex], {task.GroupNo}, {task.TaskNo}>");
                        }
                        else
                        {
                            if (task.ToString().Contains("Variable Dispense".Replace(" ", "")))
                                task.Summary($@"Aspirate { CommandBase.LiquidID} from the tubes in <[AuxGroupIndex],{task.GroupNo},{task.TaskNo}> and dispense into <[OutputGroupIndex], {task.GroupNo}, {task.TaskNo}>");
                            else if (task.BaseName.ToString().Contains("Make Up To Volume"))
                            {
                                // aspVol is only counted when MultiVolumeMode is set, and more
                                // than one volume switches the summary to each tube.
                                if (task.MultiVolumeMode && aspVol.Count() > 1)
                                    task.Summary($@"Aspirate { CommandBase.LiquidID} from the tubes in <[AuxGroupIndex],{task.GroupNo},{task.TaskNo}> and make up to {task.Variables.GetSingle("MakeUptoVolume").SingleValue}µL for each tube in <[OutputGroupIndex], {task.GroupNo}, {task.TaskNo}>");
                                else
                                    task.Summary($@"Aspirate { CommandBase.LiquidID} from the tubes in <[AuxGroupIndex],{task.GroupNo},{task.TaskNo}> and make up to {task.Variables.GetSingle("MakeUptoVolume").SingleValue}µL for the tube in <[OutputGroupIndex], {task.GroupNo}, {task.TaskNo}>");
                            }

                            else if (task.BaseName.ToString().Contains("Serial Dispense"))
                            {
                                task.Summary($@"Serially Dispense {task.Variables.GetSingle("VolumeIncrement").SingleValue}µL (start volume of {task.Variables.GetSingle("StartVolume").SingleValue}µL) from tubes in <[AuxGroupIndex],{task.GroupNo},{task.TaskNo}> to tubes in <[OutputGroupIndex], {task.GroupNo}, {task.TaskNo}>");
                            }
                            else
                                task.Summary($@"Aspirate { CommandBase.LiquidID} from the tubes in <[AuxGroupIndex],{task.GroupNo},{task.TaskNo}> and dispense <[AspirateVolume]µL,{task.GroupNo},{task.TaskNo}> into the tube in <[OutputGroupIndex], {task.GroupNo}, {task.TaskNo}>");
                        }
                        #region Dispense to each objct.....

                        // Non-dispenser tools split a volume larger than the tool into passes.
                        // Example: 2500 µL with a 1000 µL tool gives Ceiling(2.5) = 3 passes of
                        // 1000, 1000 and 500 µL. Dispensers make one pass and remainingVolume is
                        // not reduced.
                        int dispenseCount = 1;
                        if (CommandBase.ActiveTool.ToolClass.ToolType != ToolData.EnumToolType.Dispenser)
                        {
                            if (remainingVolume > CommandBase.ActiveTool.ToolClass.MaxVolume)
                                dispenseCount = (int)Math.Ceiling(Convert.ToSingle(remainingVolume) / CommandBase.ActiveTool.ToolClass.MaxVolume);
                        }
                        for (int k = 1; k <= dispenseCount; k++)
                        {
                            if (remainingVolume >= CommandBase.ActiveTool.ToolClass.MaxVolume)
                            {
                                volumeToDispense = CommandBase.ActiveTool.ToolClass.MaxVolume;
                                if (CommandBase.ActiveTool.ToolClass.ToolType != ToolData.EnumToolType.Dispenser)
                                    remainingVolume = remainingVolume - volumeToDispense;
                            }
                            else
                            {
                                volumeToDispense = remainingVolume;
                                if (CommandBase.ActiveTool.ToolClass.ToolType != ToolData.EnumToolType.Dispenser)
                                    remainingVolume = 0;
                            }

                            // Set again on every pass, after the reload above replaced
                            // taskVariables.
                            CommandBase.taskVariables.SetReactionAfter = TaskData.React.SetReactionAfter;
                            if (volumeToDispense > 0)
                            {
                                //Check prime requirements before AD Prime......
                                bool syringeRefilling = PrimeCommands.Instance.SyringeIsRefilling(task.TaskFunction, sourceIndex, k);
                                bool performSyringePrime = (PrimeCommands.Instance.PrimeController(syringeRefilling, task.AdditionSource, CommandBase.PrimeTo_DeckGroup, true) == CompletionCode.OK);

                                if (!(AntiDripCommands.Instance.DispenseAntiDripVolume || (syringeRefilling && !performSyringePrime)))
                                    ResidualVolumeCommands.Instance.DispenseResidualVolume(true);

                                if (CommandBase.ActiveTool.ToolClass.ToolType != ToolData.EnumToolType.Dispenser)
                                {
                                    //Add anydrop subtool............
                                    LH_Luer.Instance.ManageAspirateSubTool(task.AdditionSource, CommandBase.ActiveSubToolGroup, task.SubtoolClassID_Aspirate);

                                    // When no prime is done, prime and prime-waste volumes are
                                    // zeroed so the goto call does not allow for them.
                                    PrimeVolumes volumes = VolumeValidation_Prime.Instance.GetPrimeVolumes(syringeRefilling, CommandBase.ActiveTool.ToolVolume == 0);

                                    //Ignore Aspirate Prime if it wasn't carried out above!...
                                    if (!performSyringePrime)
                                    {
                                        volumes.PrimeVolume = 0;
                                        volumes.PrimeWaste = 0;
                                    }

                                    // Accessory sources go through the accessory command; only the
                                    // tube path copies the result's source index back to the
                                    // source group.
                                    if (task.AdditionSource.IsInstalledAccessory)
                                    {
                                        gotoResult = Accessories.AccessoryBase.AccCommand(new object[] {task.TaskType, tubeIndex, task.AdditionSource, task.OutputTarget,  volumeToDispense, task.PiercerPos.Aspirate, volumes, k, sourceIndex, true }, "GotoReagentPort", task.AdditionSource.RackClassID) as VolData;
                                    }
                                    else
                                    {
                                        gotoResult = TubeCommands.Instance.GotoReagentTube(task.TaskType, tubeIndex, task.AdditionSource, task.OutputTarget, volumeToDispense, task.PiercerPos.Aspirate, volumes, k, sourceIndex, (task.AdditionSourceType == EnumGroupType.Auxillary));
                                        task.AdditionSource.CurrentObjIndex = gotoResult.sourceIndex;
                                    }

                                    if (gotoResult.completionCode != CompletionCode.OK)
                                        return TaskCompletion.Failed;

                                    // The tool connects to an accessory port, or moves to the
                                    // source at the aspirate depth; the second PrimeController
                                    // call (last argument false) runs there.
                                    if (task.AdditionSource.IsInstalledAccessory)
                                    {
                                        Accessories.AccessoryBase.AccCommand(new object[] { task.AdditionSource }, "ConnectToPort", task.AdditionSource.RackClassID);
                                       
                                    }
                                    else
                                    {
                                        ToolCommands.Instance.MoveToolTo(EnumToolPosition.AspirateGo, task.AdditionSource, task.PiercerPos.Aspirate, defaultSingleAspirateDepth);
                                    }
                                    PrimeCommands.Instance.PrimeController(syringeRefilling, task.AdditionSource, CommandBase.PrimeTo_DeckGroup, false);

                                    //Check for Residual Volume......
                                    if (gotoResult.primevolumes.ResidualVolume > 0)
                                        task.GraphicStatus($@"Aspirating {gotoResult.totalVolume_Aliquots} µL of {CommandBase.LiquidID} from {task.AdditionSource.TubeID()} with a {gotoResult.primevolumes.ResidualVolume} µL residual volume...");
                                    else
                                        task.GraphicStatus($@"Aspirating {gotoResult.totalVolume_Aliquots} µL of {CommandBase.LiquidID} from {task.AdditionSource.TubeID()} ...");



                                }

                                float theAspVol = 0, theResVol = 0;
                                // Dispensers aspirate the first entry of the volume series for
                                // remainingVolume with no residual; other tools use the goto
                                // result's total and residual volume.
                                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.Dispenser)
                                {
                                    theAspVol = XT_Dispenser.Instance.GetVolumeSeries(remainingVolume)[0];
                                }
                                else
                                {
                                    theAspVol = gotoResult.totalVolume_Aliquots;
                                    theResVol = gotoResult.primevolumes.ResidualVolume;
                                }
                                // No aspirate is made while anti-drip volume is being dispensed.
                                if (!AntiDripCommands.Instance.DispenseAntiDripVolume)
                                    AspirateCommands.Instance.Aspirate(TaskData.AspDispType.Script, task.AdditionSource, theAspVol, theResVol, defaultAspirateFlowrate, defaultPauseAfterAspirate, overAspirateVolume, false, true, 0, task.AdditionSource.StartPos);

                                TubeCommands.Instance.DisconnectFromObject(task.AdditionSource);

                                //Manage Luer Syringe and subtool
                                LH_Luer.Instance.ManageWashAndPrimeSubTool(task.OutputTarget);

                                // When the output is skipped, the pass ends with OK after the
                                // aspirate, before any move to the output.
                                if (task.IsOutputSkipped)
                                    return TaskCompletion.OK;

                                // The first pass moves on to the next output object, and later
                                // passes return to the current one, so every chunk of one tube's
                                // volume lands in the same tube.
                                if (k == 1)
                                    TubeCommands.Instance.GotoNextObject(task.OutputTarget);
                                else
                                    TubeCommands.Instance.GotoCurrentObject(task.OutputTarget, true);
                            }

                            //Check for a Syringe Mix with no dispense volume.....
                            if (remainingVolume == 0 && TaskData.mixType.ToUpper() == "SYRINGE MIX" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE" && CommandBase.ResidualVolume == 0)
                            {
                                ToolCommands.Instance.MoveToolTo(EnumToolPosition.DispenseGo, task.OutputTarget, task.PiercerPos.Dispense, syrmix_insertPosn);
                            }
                            //Dispense to target plate.....
                            else if (volumeToDispense > 0)
                            {
                                ToolCommands.Instance.MoveToolTo(EnumToolPosition.DispenseGo, task.OutputTarget, task.PiercerPos.Dispense, defaultSingleDispenseDepth);
                            }

                            if (volumeToDispense > 0)
                            {
                                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.Dispenser)
                                {
                                    // Dispensers take the volume for the output's current index
                                    // and aspirate and dispense in one call that gets the whole
                                    // aspVolumes array.
                                    float tvolToDispense = aspVolumes[task.OutputTarget.CurrentObjIndex];
                                    task.GraphicStatus($"Aspirate {CommandBase.LiquidID} from {task.AdditionSource.TubeID()} and dispense {tvolToDispense} µL into {task.OutputTarget.TubeID()}");
                                    bool performAntiDrip = AntiDripCommands.Instance.DispenseAntiDrip(task.OutputTarget);

                                    XT_Dispenser.Instance.AspirateDispense(TaskData.AspDispType.Script, task.AdditionSource, task.OutputTarget, aspVolumes, sourceIndex, defaultAspirateFlowrate, defaultPauseAfterAspirate, defaultDispenseFlowrate, defaultPauseAfterDispense, performAntiDrip);
                                    lastDispVol = tvolToDispense;
                                }
                                else
                                {
                                    task.GraphicStatus($"Aspirate {volumeToDispense} µL of {CommandBase.LiquidID} from {task.AdditionSource.TubeID()} and dispense into {task.OutputTarget.TubeID()}");
                                    DispenseCommands.Instance.Dispense(TaskData.AspDispType.Script, task.OutputTarget, volumeToDispense, defaultDispenseFlowrate, defaultPauseAfterDispense, 1, true, true, false, 0, false, true);
                                    // Other tools dispense this chunk at the set flowrate and
                                    // pause, and lastDispVol adds it to the total for the tube.
                                    lastDispVol = lastDispVol + volumeToDispense;
                                }
                            }
                            else
                            {
                                //Set target as completed if no dispense volume to (0)......

                                if (task.TaskType != EnumTaskType.ManyToMany) //Don;t advance pointer for Batch M>M
                                {
                                    // A zero volume marks the next found output tube as dispensed
                                    // without any liquid moved.
                                    int next = TubeCommands.Instance.GetNextFoundIndex(task.OutputDeckGroup, task.OutputDeckGroup.CurrentObjIndex, EnumGroupType.Output, false, true);
                                    task.OutputTarget.CurrentObjIndex = next;
                                    task.OutputTarget.DeckObjects[next].ObjDispensed = true;
                                }
                            }
                            //Check for a Syringe Mix after a dispense....
                            if (remainingVolume == 0 && TaskData.mixType.ToUpper() == "SYRINGE MIX" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE" && syrmix_repeatTime > 0)
                            {
                                #region Empty syringe....

                                if (CommandBase.ActiveTool.ToolVolume > 0)
                                {
                                    Description(@"Empty tool before mixing");
                                    wfDeckGroup mixGroup = task.ReturnDiscardResidualVolGroup();
                                    LH_Syringe.Instance.ResidualVolume_Dispense(CommandBase.taskVariables, mixGroup, task.OutputTarget, -1001, syrmix_insertPosn);
                                }
                                #endregion
                                LH_BaseProcedure.Instance.SyringeMix(task, task.OutputTarget, CommandBase.taskVariables);
                            }
                            // The needle is withdrawn and the Eppendorf lid handled after every
                            // pass, using the lid setting stored earlier.
                            ToolCommands.Instance.ExtractNeedle(false, true, false, false);

                            TubeCommands.Instance.CLoseEppendorfTube(task.OutputTarget);

                            if (TaskData.mixType == "Vortex Mix" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                            {
                                LH_BaseProcedure.Instance.VortexMix(task);
                            }
                            if (TaskData.mixType == "Magnetic Stirrer" && TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                            {
                                // stirrer is null when no stir or pulse time was set, so the call
                                // is skipped.
                                stirrer?.Stir(task, stirSettings);
                            }
                            // No rinse follows the last output object.
                            if (rinseTime > 0 && !task.OutputTarget.IsAtEndObj(true))
                            {
                                WashCommands.Instance.Rinse(rinseTime);
                            }
                        }
                        #endregion
                        // One completion is counted per tube, after all its passes.
                        WFRunTimers.AddCompleted();
                    }
                    else if (tubeIndex > 1)
                    {
                        #region Wash and Aliquot fills....
                        // The multi-tube path: DoAspirate fills the tool for the tubes found, and
                        // Dispense_To_Many shares it out over its aliquots; a failed aspirate
                        // returns Failed.
                        gotoResult = LH_BaseProcedure.Instance.DoAspirate(task.AdditionSource, task.OutputDeckGroup, tubeIndex, aspVolumes, task, sourceIndex, task.AdditionSourceType == EnumGroupType.Auxillary);

                        if (gotoResult.completionCode != CompletionCode.OK)
                            return TaskCompletion.Failed;

                        LH_BaseProcedure.Instance.Dispense_To_Many(task, task.OutputDeckGroup, aspVolumes, defaultDispenseFlowrate, defaultPauseAfterDispense, gotoResult.aliquots, 0, task.AuxDeckGroup, defaultSingleDispenseDepth, CommandBase.taskVariables);

                        #endregion
                    }

                    // The source is no longer treated as new on the next pass.
                    task.AdditionSource.NewTube = false;

                    //Perform post Syringe Mix task.....
                    if (TaskData.mixType.ToUpper() == "SYRINGE MIX" && TaskData.mixMethod.ToUpper() == "END OF TASK")
                    {
                        if (EndOfTask.IsEndOfTask(task, task.OutputDeckGroup))
                            LH_BaseProcedure.Instance.SyringeMixAll(task, AdditionSource, task.OutputDeckGroup, CommandBase.taskVariables, task.PiercerPos.Dispense);
                    }
                    if (TaskData.mixType == "Vortex Mix" && TaskData.mixMethod.ToUpper() == "END OF TASK")
                    {
                        if (task.AdditionSourceType == EnumGroupType.Auxillary)
                        {
                            if (EndOfTask.IsEndOfTask_BMTM(task, task.AdditionSource, task.OutputDeckGroup))
                                LH_BaseProcedure.Instance.VortexMix(task);
                        }
                        else
                        {
                            if (EndOfTask.IsEndOfTask(task, task.OutputDeckGroup))
                                LH_BaseProcedure.Instance.VortexMix(task);
                        }
                    }
                    if (TaskData.mixType == "Magnetic Stirrer" && TaskData.mixMethod.ToUpper() == "END OF TASK")
                    {
                        if (task.AdditionSourceType == EnumGroupType.Auxillary)
                        {
                            if (EndOfTask.IsEndOfTask_BMTM(task, task.AdditionSource, task.OutputDeckGroup))
                                stirrer?.Stir(task, stirSettings);
                        }
                        else
                        {
                            if (EndOfTask.IsEndOfTask(task, task.OutputDeckGroup))
                                stirrer?.Stir(task, stirSettings);
                        }
                    }


                    if (task.TaskType == EnumTaskType.OneToMany)
                    {
                        // The group number is shown counting from 1.
                        task.Description($"/endtask/[Repeat task {task.GroupNo + 1} for all the selected/used {task.OutputGroupID}s in Group {task.OutputGroupIndex}]");
                    }
                    else if (task.IsLastTaskInGroup)
                    {
                        // Task letters come from TaskNo + 1 + 64 as a character code. Example:
                        // GroupNo 0 and TaskNo 2 give "Repeat task 1A to 1C".
                        task.Description($"/endtask/[Repeat task {task.GroupNo + 1}A to {task.GroupNo + 1}{Convert.ToChar(task.TaskNo + 1 + 64)} for all the selected/used {task.OutputGroupID}s in Group {task.OutputGroupIndex}]");
                    }

                    // Auxiliary sources end through the BMTM variant, which also takes the source
                    // group; both variants get washMode.
                    if (task.AdditionSourceType == EnumGroupType.Auxillary)
                        return EndOfTask.ProcessEndOfTask_BMTM(task, task.AdditionSource, task.OutputDeckGroup, washMode);
                    else
                        return EndOfTask.ProcessEndOfTask(task, task.OutputDeckGroup, null, washMode);
                    #endregion
                }
                else
                {
                    return TaskCompletion.NoOutput;
                }
            }
            catch (Exception ex)
            {
                // The needle-blockage error is rethrown unchanged, aborts are wrapped with the
                // same message, and every other error gets a [TASK:] prefix with the task name.
                if (ex.Message.Contains("[SAMPLER:]Dispense Failed - Possible needle blockage"))
                    throw;
                else if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message, ex);
                else
                    throw new Exception($@"[TASK:] {task.Name}|{ex.Message}", ex);
            }
            finally
            {
                // Exit runs on every return, including the Validate return and thrown errors.
                task.Exit();
            }
        }

        #endregion
    }
}
