/*
 * Builds the editable settings list for a liquid-handling aliquot task and then runs the task: it
 * aspirates a volume from each input tube and dispenses it into an output tube, with optional
 * washing, priming, mixing and signalling to an MS interface. LoadTaskVariables fills
 * task.Variables with headed groups of settings whose limits and defaults come from tool variables
 * and system settings. AdjustVariables shows or resets the Eppendorf lid choice to suit the output
 * group. In Precheck, Execute_Validation calls SetTaskValues, which runs Execute_LHAProcedure once
 * so the shared static CommandBase and TaskData values are set before the volumes are validated.
 * In the other modes, Execute_LHAProcedure handles the next input object: it splits the volume
 * over as many syringe fills as needed, dispenses and mixes, then passes control to
 * EndOfTask.ProcessEndOfTask.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using TelroLix.Core;
using daltaRa.Accessories;
using daltaRa.Common;
using static daltaRa.Common.WF_RUN_TIME;
using daltaRa.CSPopup;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.Shake;

namespace daltaRa.Tasks.LH
{
    /// <summary>
    /// Task procedure for the aliquot workflow step. Its settings builders are static, while its
    /// execute methods run on an instance: either the shared Instance or a fresh object created by
    /// SetTaskValues. Much of the state it sets lives in static CommandBase and TaskData fields,
    /// which later commands read.
    /// </summary>
    public class LH_Aliquot_BaseProcedure : wfTaskBase, IDbXmlPersist
    {
        /// <summary>
        /// Backing field for Instance. It is created lazily by the getter and disposed by the
        /// setter.
        /// </summary>
        private static LH_Aliquot_BaseProcedure m_instance = null;

        public LH_Aliquot_BaseProcedure() : base()
        {
        }

        //'---------- Public Members ----------
        public static LH_Aliquot_BaseProcedure Instance
        {
            // For a static member, Synchronized locks on the type. Two threads therefore cannot
            // both see null and each build a separate instance.
            [System.Runtime.CompilerServices.MethodImpl((System.Runtime.CompilerServices.MethodImplOptions.Synchronized))]

            get
            {
                // Lazy creation: the first read builds the shared object, and later reads return
                // that same object until the setter clears it.
                if (m_instance == null)
                    m_instance = new LH_Aliquot_BaseProcedure();

                return m_instance;
            }
            // Any assignment disposes the current instance and clears the field, whatever value is
            // assigned. The next read of Instance then builds a new object.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        //'---------- LoadTaskVariables ----------
        public static void LoadTaskVariables(wfTaskBase task, DbTool tool, string param, string headerText)
        {
            // AdjustVariables later passes this string to AdjustTask.Variables, so task-specific
            // adjustments are keyed on it.
            task.BaseClass = "LH_Aliquot_BaseProcedure";

            // The tool's syringe capacity is the upper limit for the wash, piercer-wash and prime
            // volumes. It also sets the air-dry volume limit below.
            var max_volume = tool.ToolClass.MaxVolume;
            // Upper limit in mm for both needle positions. It is also passed to SyringeMix so its
            // mix heights use the same limit.
            const float needle_max_pos = 150;

            //'---------- Sample Parameters ----------
            task.Variables.Add(new wfTaskVariable(EnumVarName.EppendorfTubeLid, EnumDataType.ListBox,
                    caption: "Close Eppendorf Tube Lid", options: "NEVER|AFTER DISPENSE|AT TASK COMPLETION",
                    defaultValue: "NEVER",
                    height: 0.3m));

            // Headings use heights 1.0, 2.0, 3.0, 4.0 and 6.0. The entries after each heading use
            // the same whole part of the height (1.2, 2.1 to 2.5, and so on), which keeps every
            // group together under its heading.
            task.Variables.Add(new wfTaskVariable("Sample Parameters", EnumDataType.Heading,
                        caption:"Basic Settings",
                        argsindex: EnumVarName.REF_ID,
                        height: 1.0m));

            // The flow-rate range and default are copied from the tool variable
            // SyringeAspiratePWM, so the user can only pick rates within the tool's limits.
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspiratePwm, EnumDataType.Single,
                        caption: "Aspirate Flowrate",
                        minvalue: task.ToolVariables[EnumVarName.SyringeAspiratePWM].SingleLow,
                        maxvalue: task.ToolVariables[EnumVarName.SyringeAspiratePWM].SingleHigh,
                        defaultValue: task.ToolVariables[EnumVarName.SyringeAspiratePWM].SingleValue,
                        units: "µL/sec",
                        height: 1.2m)); 

            // The pause allows 0 to 360 seconds. Its default is the tool's integer
            // SyringeAspiratePause, converted to text.
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspiratePause, EnumDataType.Single,
                        caption: "Aspirate Pause",
                        minvalue: 0f,
                        maxvalue: 360f,
                        defaultValue: Convert.ToString(task.ToolVariables[EnumVarName.SyringeAspiratePause].IntegerValue),
                        units: "Sec", 
                        height: 1.2m)); 

            // Same scheme as the aspirate rate, but taken from the tool variable
            // SyringeDispensePWM.
            task.Variables.Add(new wfTaskVariable(EnumVarName.DispensePwm, EnumDataType.Single,
                        caption: "Dispense Flowrate",
                        minvalue: task.ToolVariables[EnumVarName.SyringeDispensePWM].SingleLow,
                        maxvalue: task.ToolVariables[EnumVarName.SyringeDispensePWM].SingleHigh,
                        defaultValue: task.ToolVariables[EnumVarName.SyringeDispensePWM].SingleValue,
                        units: "µL/sec", 
                        height: 1.2m));

            // The dispense pause default comes from the tool's SyringeDispensePause and is limited
            // to 0 to 360 seconds.
            task.Variables.Add(new wfTaskVariable(EnumVarName.DispensePause, EnumDataType.Single,
                        caption: "Dispense Pause",
                        minvalue: 0f,
                        maxvalue: 360f,
                        defaultValue: Convert.ToString(task.ToolVariables[EnumVarName.SyringeDispensePause].IntegerValue),
                        units: "Sec",
                        height: 1.2m));

            //'---------- Tool Wash Settings ----------
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_Settings, EnumDataType.Heading,
                        caption: "Tool Wash Settings",
                        argsindex: EnumVarName.ToolWash_Mode,
                        height: 2.0m));

            // Execute_LHAProcedure reads this value trimmed and upper-cased and passes it to
            // EndOfTask.ProcessEndOfTask.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_Mode, EnumDataType.ListBox,
                        caption: "Tool Wash mode",
                        options: "AUTO|ALWAYS|NEVER",
                        defaultValue: "AUTO",
                        height: 2.1m));

            // The choices are the two fixed entries followed by the deck groups from
            // GetDeckGroupListByObjectType. The value is locked, so it keeps WASH STATION unless
            // unlocked.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_DeckGroupID, EnumDataType.DeckGroupList,
                        caption: "Wash tool using",
                        options: string.Format("WASH STATION|RINSE NEEDLE|{0}", CommandBase.GetDeckGroupListByObjectType()),
                        defaultValue: "WASH STATION",
                        height: 2.1m,
                        isLocked:true));

            // The waste target list offers WASTE STATION first, followed by the available deck
            // groups.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_TargetDeckGroupID, EnumDataType.DeckGroupList,
                        caption: "Wash waste to",
                        options:  string.Format("WASTE STATION|{0}", CommandBase.GetDeckGroupListByObjectType()), 
                        defaultValue: "WASTE STATION",
                        height: 2.1m));

            // Pre-rinse is an integer number of seconds from 0 to 360, and 0 is the default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.NeedlePreRinseTime_Sec, EnumDataType.Integer,
                            caption: "Needle pre-rinse time in Wash Station)",
                            minvalue: 0f,
                            maxvalue: 360f,
                            defaultValue: 0,
                            height: 2.3m));

            task.Variables.Add(new wfTaskVariable(EnumVarName.NeedleRinseTime_Sec, EnumDataType.Single,
                            caption: "Needle Rinse Time",
                            minvalue: 0f,
                            maxvalue: 360f,
                            defaultValue: 5,
                            units: "Sec",
                            height: 2.3m));

            // The wash volume can be anything from 0 up to the tool's full capacity. Its default
            // is the tool's SyringeWashVolume.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_Volume, EnumDataType.Single,
                        caption: "Tool Wash Volume",
                        minvalue: 0f,
                        maxvalue: max_volume,
                        defaultValue: task.ToolVariables[EnumVarName.SyringeWashVolume].IntegerValue,
                        units: "µL",
                        height: 2.4m));

            // All four wash pump settings take their low, high and default values from the named
            // defaults through DefaultSingle.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_AspiratePwm, EnumDataType.Single,
                        caption: "Tool Wash Aspirate Flowrate",
                        minvalue: task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.LowValue),
                        maxvalue: task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.HighValue),
                        defaultValue: task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.SingleValue),  
                        units: "µL/sec",
                        height: 2.4m));

            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_AspiratePause, EnumDataType.Single,
                        caption: "Wash Aspirate Pause",
                        minvalue: task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.LowValue),
                        maxvalue: task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.HighValue),
                        defaultValue: task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.SingleValue), 
                        units: "Sec",
                        height: 2.4m));

            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_DispensePwm, EnumDataType.Single,
                        caption: "Tool Wash Dispense Flowrate",
                        minvalue: task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.LowValue),
                        maxvalue: task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.HighValue),
                        defaultValue: task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.SingleValue), 
                        units: "µL/sec",
                        height: 2.4m));

            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_DispensePause, EnumDataType.Single,
                        caption: "Wash Dispense Pause",
                        minvalue: task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.LowValue),
                        maxvalue: task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.HighValue),
                        defaultValue: task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.SingleValue), 
                        units: "Sec",
                        height: 2.4m));

            // Wash cycles are limited to 0 to 50 and locked by default. The default comes from the
            // tool's SyringeWashCycles.
            task.Variables.Add(new wfTaskVariable(EnumVarName.ToolWash_Cycles, EnumDataType.Integer,
                        caption: "Tool Wash Cycles",
                        minvalue: 0f,
                        maxvalue: 50f,
                        defaultValue: task.DefaultInt(EnumVarName.SyringeWashCycles),
                        isLocked:true,
                        height: 2.4m));

            //'---------- Wash Piercer ----------
            float airdry_aspirate_max;

            // Air-dry volume is capped at three syringe volumes or 5000 µL, whichever is smaller.
            // For example, a 1000 µL tool gives 3000, and a 2500 µL tool gives 7500, which is cut
            // to 5000.
            airdry_aspirate_max = max_volume * 3;

            if (airdry_aspirate_max > 5000)
                airdry_aspirate_max = 5000;

            // The piercer-wash settings are added only for tool types other than these three. Code
            // that reads them must cope with their absence.
            if ((task.ToolType != ToolData.EnumToolType.SYRINGE_READER) && (task.ToolType != ToolData.EnumToolType.STIFTURE) && (task.ToolType != ToolData.EnumToolType.SYRINGESAMPLER_UNIWELL_PLATE_ELUTION))
            {
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashPierceTool, EnumDataType.ListBox,
                            caption: "Wash piercer after tool wash",
                            options: "YES|NO",
                            defaultValue: "NO",
                            height: 2.5m));

                // Piercer wash volume is limited to 0 up to the tool capacity.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashPiercerVolume, EnumDataType.Single,
                        caption: "Piercer wash volume",
                        minvalue: 0f,
                        maxvalue: max_volume,
                        defaultValue: task.DefaultSingle("PiercerWashVolume", wfTaskBase.DefaultValue.SingleValue), 
                        units: "µL",
                        height: 2.5m));

                task.Variables.Add(new wfTaskVariable(EnumVarName.PiercerWashCycles, EnumDataType.Integer,
                            caption: "Piercer Wash Cycles",
                            minvalue: 0f,
                            maxvalue: 50f,
                            defaultValue: task.DefaultSingle("PiercerWashCycles", wfTaskBase.DefaultValue.SingleValue),
                            units: "",
                            height: 2.5m));

                // The air-dry volume is the only volume here limited by airdry_aspirate_max rather
                // than max_volume.
                task.Variables.Add(new wfTaskVariable(EnumVarName.PiercerPostWashVolume, EnumDataType.Single,
                        caption: "Piercer air dry volume",
                        minvalue: 0f,
                        maxvalue: airdry_aspirate_max,
                        defaultValue: task.DefaultSingle("PiercerDryVolume", wfTaskBase.DefaultValue.SingleValue),
                        units: "µL",
                        height: 2.5m));
            }

            //'---------- Prime Settings ----------
            task.Variables.Add(new wfTaskVariable(EnumVarName.Prime_Settings, EnumDataType.Heading,caption: "Prime Settings", argsindex: EnumVarName.Prime_Type, height: 3.0m));

            // Prime type uses the same AUTO, ALWAYS and NEVER choices as the tool wash mode.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Prime_Type, EnumDataType.ListBox,
                        caption: "Prime Type",
                        options: "AUTO|ALWAYS|NEVER",
                        defaultValue: "AUTO",
                        height: 3.1m));

            // The method options come from the shared helper, called with an empty argument, and
            // default to TO TUBE.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Prime_Method, EnumDataType.ListBox,
                        caption: "Prime Method",
                        options: wfTaskBase.GetDefaultPrimeMethodOptions(""), 
                        defaultValue: "TO TUBE",
                        height: 3.1m));

            // Execute_LHAProcedure resolves this choice into CommandBase.PrimeTo_DeckGroup, which
            // the prime controller then uses.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Prime_TargetDeckGroupID, EnumDataType.DeckGroupList,
                        caption: "Dispense first Prime to",
                        options: string.Format("WASTE STATION|{0}", CommandBase.GetDeckGroupListByObjectType()),
                        defaultValue: "WASTE STATION",
                        height: 3.1m));

            // Prime volume is limited by the tool capacity and defaults to the PrimeVolume
            // default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeVolume, EnumDataType.Single,
                        caption: "Prime Volume",
                        minvalue: 0f,
                        maxvalue: max_volume,
                        defaultValue: task.DefaultSingle("PrimeVolume"),
                        units: "µL", 
                        height: 3.2m));

            // Prime flow rates have a fixed minimum of 1 µL/sec. Only their maximum and default
            // come from the named defaults.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspPWM, EnumDataType.Single,
                            caption: "Prime Aspirate Flowrate",
                            minvalue: 1f,
                            maxvalue: task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.HighValue),
                            defaultValue: task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.SingleValue),
                            units: "µL/sec",
                            height: 3.2m)); 
        
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspPause, EnumDataType.Single,
                            caption: "Prime Aspirate Pause",
                            minvalue: 0f,
                            maxvalue: 360f,
                            defaultValue: task.DefaultInt("PrimeAspiratePause"),
                            units: "Sec",
                            height: 3.2m));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeDispPWM, EnumDataType.Single,
                            caption: "Prime Dispense Flowrate",
                            minvalue: 1f,
                            maxvalue: task.DefaultSingle("PrimeDispenseFlowrate", wfTaskBase.DefaultValue.HighValue),
                            defaultValue: task.DefaultSingle("PrimeDispenseFlowrate"),
                            units: "µL/sec",
                            height: 3.2m));

            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeDispPause, EnumDataType.Single,
                            caption: "Prime Dispense Pause",
                            minvalue: 0f,
                            maxvalue: 360f,
                            defaultValue: task.DefaultInt("PrimeDispensePause"),
                            units: "Sec",
                            height: 3.2m));

            // Prime cycles range from 0 to 50 and default to the PrimeCycles default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeCycles, EnumDataType.Integer,
                            caption: "Prime Cycles",
                            minvalue: 0f,
                            maxvalue: 50f,
                            defaultValue: task.DefaultInt("PrimeCycles"),
                            height: 3.2m));

            // The refill prime count comes from the system setting Intermediate_PrimeCycles and is
            // limited to 5. Execute_LHAProcedure copies it into CommandBase.InterPrimeCycles only
            // when the residual volume mode is ConfigSetting.
            task.Variables.Add(new wfTaskVariable(EnumVarName.InterPrime_Cycles, EnumDataType.Integer,
                            caption: "Prime Cycles when re-filling",
                            minvalue: 0f,
                            maxvalue: 5f,
                            defaultValue: SysData.UofW.Settings.GetSingle("Intermediate_PrimeCycles").IntegerValue,
                            height: 3.2m,
                            isLocked: true));

            //'---------- Advanced Settings ----------
            task.Variables.Add(new wfTaskVariable("Sample ParametersAdv", EnumDataType.Heading,
                        caption: "Advanced Settings",
                        argsindex: EnumVarName.REF_ID,
                        height: 4.0m));

            // Execute_LHAProcedure reads this as a bool into dispense_axis. There its only effect
            // is an extra description line about matched tubes.
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspPosLock, EnumDataType.ListBox,
                        caption: "Match Input to Output tube positions",
                        options: "Yes|No",
                        defaultValue: "Yes",
                        height: 4.2m));

            // The range 0 to 1 holds a fraction of the tool volume, even though the units show %.
            // The value is passed unchanged to Aspirate as the over-aspirate amount.
            task.Variables.Add(new wfTaskVariable(EnumVarName.OverAspirateVolume, EnumDataType.Single,
                        caption: "% Tool Volume to over aspirate",
                        minvalue: 0f,
                        maxvalue: 1f, 
                        defaultValue: SysData.UofW.Settings.GetSingle("DefaultOverAspiratePercent").SingleValue, 
                        units: "%",
                        height: 4.2m));

            // The buffer percentage is offered only when the task uses a residual volume. If it is
            // missing, Execute_LHAProcedure falls back to the system setting Tool_BufferPercent.
            if (task.ResidualVolumeMode != TaskData.ResidualVolumeMode.None)
            {
                var buffer_percent = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue; 
                // The percentage is 0 to 4 and is divided by 100 at run time. The default text
                // holds the system value twice, separated by a bar and a "greater than" sign.
                task.Variables.Add(new wfTaskVariable(EnumVarName.ResidualVolumeBufferPercent, EnumDataType.Single,
                        caption: "% Tool residual volume as buffer",
                        minvalue: 0f,
                        maxvalue: 4f,
                        defaultValue: $"{buffer_percent}|>{buffer_percent}",
                        units: "%",
                        height: 4.2m));
            }

            // The first four entries of Piercer_Modes are listed, and the first one is the
            // default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PiercerCheckMode, EnumDataType.ListBox,
                        caption: "Septum Piercer Mode",
                        options: $"{TaskVariables.Piercer_Modes[0]}|{TaskVariables.Piercer_Modes[1]}|{TaskVariables.Piercer_Modes[2]}|{TaskVariables.Piercer_Modes[3]}",
                        defaultValue: TaskVariables.Piercer_Modes[0],
                        height: 4.2m));

            // The text default "Auto Low" stands in place of a number of millimetres.
            // Execute_LHAProcedure reads this setting as piercer_dead_vol.
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspPiercerPosition, EnumDataType.Single, 2,
                        caption: "Aspirate Needle Position <AutoL>",
                        minvalue: 1f,
                        maxvalue: needle_max_pos,
                        defaultValue: "Auto Low",
                        units: "mm below cap",
                        height: 4.2m));

            // The dispense position default comes from the system setting Default_AutoDispensePos.
            task.Variables.Add(new wfTaskVariable(EnumVarName.DispPiercerPosition, EnumDataType.Single, 2,
                        caption: "Dispense Needle Position <AutoB>",
                        minvalue: 1f,
                        maxvalue: needle_max_pos,
                        defaultValue: SysData.UofW.Settings.GetSingle("Default_AutoDispensePos").Value,
                        units: "mm below cap",
                        height: 4.2m));

            //'---------- Mix Parameters ----------
            task.Variables.Add(new wfTaskVariable("MixParameters", EnumDataType.Heading,
                                        caption: "Mix Settings",
                                        argsindex: EnumVarName.MixType,
                                        height: 6.0m));
            // This adds the mix type choice, which Execute_LHAProcedure reads as MixType into
            // TaskData.mixType.
            CreateMixModeList(task, 6.1m, true);

            // The vortex options go under the same 6.1 height. Execute_LHAProcedure reads them
            // back under MIX_TYPE, MIX_ACCEL_TIME, MIX_SPEED, MIX_TIME and the wait flag.
            VortexMix.LoadMixOptionsVariables(task, 6.1m);
            // The syringe mix options use the same volume and needle-position limits as the rest
            // of the list.
            SyringeMix.LoadMixOptionsVariables(task, max_volume, needle_max_pos);

            // This target is where residual liquid goes before a mix.
            task.Variables.Add(new wfTaskVariable(EnumVarName.MagStirDiscardResidualToDeckGroup, EnumDataType.DeckGroupList,
                        caption: "Prior to mixing discard residual volume to:",
                        options: string.Format("WASTE STATION|{0}", CommandBase.GetDeckGroupListByObjectType()),
                        defaultValue: "WASTE STATION",
                        height: 6.2m));

            // The magnetic stirrer options end the list at height 6.3. Execute_LHAProcedure builds
            // MagStir_SyrMix_Settings from them.
            MagneticStirrer.LoadMixOptionsVariables(task, 6.3m);

            // Clearing the flag marks the freshly built list as current.
            task.Reloadvariables = false;
        }

        //'---------- AdjustVariables ----------
        public static void AdjustVariables(wfTaskBase task)
        {
            // Any exception is reported through task.Error and not rethrown, so a failed
            // adjustment does not stop the caller.
            try
            {
                // With no variable list there is nothing to adjust, and AdjustTask.Variables is
                // not called either.
                if (task.Variables == null)
                    return; // Exit Sub
 
                if (task.Variables.Count == 0) 
                    return; // Exit Sub

                if (task.Variables.Contains(EnumVarName.EppendorfTubeLid))
                {
                    // The lid choice is hidden by default. It becomes visible only when the output
                    // group is an EPPENDORF type.
                    task.Variables[EnumVarName.EppendorfTubeLid].IsHidden = true;

                    // With no output group, the option stays hidden and keeps its current value.
                    if (task.OutputDeckGroup != null)
                    {
                        // For a non-Eppendorf output group, the value is forced to NEVER. A choice
                        // saved earlier therefore cannot close a lid on another tube type.
                        if (task.OutputDeckGroup.IsType("EPPENDORF", -1, true))
                            task.Variables[EnumVarName.EppendorfTubeLid].IsHidden = false;
                        else
                            task.Variables[EnumVarName.EppendorfTubeLid].Value = "NEVER";
                    }
                }

                // The generic adjustments run after the lid handling, keyed on the BaseClass set
                // in LoadTaskVariables.
                AdjustTask.Variables(task, task.BaseClass);
            }
            catch (Exception ex)
            {
                task.Error(ex.Message);
            }
        }

        //'---------- Execute_Validation (SyringeSampler Tasks) ----------
        public TaskCompletion Execute_Validation(wfTaskBase task)
        {
            // Volume validation runs only in Precheck. Every other mode gets SourceNotFound, so
            // this method adds nothing outside Precheck.
            if (task.ProcessMode == EnumProcessMode.Precheck)
            {
                // Find Addition Task
                // -----------------------------------------------------------------------------------------
                if ((task.AdditionSourceIndex > -1) && (task.UnSkippedGroupIndex(EnumGroupType.Output) > -1))
                {
                    TaskCompletion rt;

                    // Continue
                    // -----------------------------------------------------------------------------------------
                    rt = TaskCompletion.None;

                    // Variable values must be set before validation reads
                    // the sample volume.
                    SetTaskValues(task);

                    // Set Up Output Groups ReadyForDispense Times
                    // -----------------------------------------------------------------------------------------
                    if (task.OutputDeckGroup.CurrentObjIndex == -1)
                        VolumeValidation_Base.SetVolumeValidationData(task);

                    // Validate
                    // -----------------------------------------------------------------------------------------               
                    rt = VolumeValidation_V2.Instance.ValidateVolumes(task, task.Variables[EnumVarName.VOLUME].SingleValue);

                    // The task is marked completed once validation reaches the last output object,
                    // or when the volume validation takes no action (None) for its function, as
                    // then nothing steps through the output group.
                    if (task.OutputDeckGroup.IsAtEndObj() || rt == TaskCompletion.None)
                        task.Completed = true;

                    // Any result other than None, such as a validation failure, is passed straight
                    // back to the caller.
                    if (rt != TaskCompletion.None)
                        return rt;

                    // Nothing found: the run goes on with the group's next task (it ends the
                    // group on any result but Success).
                    return TaskCompletion.OK;
                }
                else
                    return TaskCompletion.SourceNotFound;
            }

            // Add Nothing
            // -----------------------------------------------------------------------------------------
            return TaskCompletion.SourceNotFound;
        }

        //'---------- SetTaskValues ----------
        private static void SetTaskValues(wfTaskBase task)
        {
            // SetTaskValues (Only once - Activate=False)
            // -----------------------------------------------------------------------------------------
            if (!task.VarValuesSet)
            {
                // A fresh object is used rather than Instance. In Precheck, Execute_LHAProcedure
                // stops after setting the shared values, so no motion happens here.
                var cmd_base = new LH_Aliquot_BaseProcedure();

                cmd_base.Execute_LHAProcedure (task);
                // The flag is set only after a call that did not throw. If the procedure fails, it
                // runs again on the next validation.
                task.VarValuesSet = true;
            }
        }

        //'---------- Execute_LHAProcedure ----------
        public TaskCompletion Execute_LHAProcedure(wfTaskBase task, float[] aspVol = null)
        {
            // The result stays None if the tool, the input group or the input/output indices are
            // missing. The caller then treats the task as having done nothing.
            TaskCompletion rt;

            try
            {
               rt = TaskCompletion.None;

                // LHA Commands
                // -----------------------------------------------------------------------------------------
                task.CheckTool();

                // Set Task Function and Tip Pos
                // -----------------------------------------------------------------------------------------
                if (CommandBase.TaskTool == null) return rt;
                // These early returns still pass through the finally block, so task.Exit runs.
                if (task.InputDeckGroup == null) return rt;

                // TaskFunction is shared through a static field. It must be set before any command
                // that reads CommandBase runs.
                CommandBase.TaskFunction = task.TaskFunction;

                // The subtool class IDs depend on the tool type. They select the needle length in
                // SetTubeDeadVolume and are passed to ManageAspirateSubTool.
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.SYRINGESAMPLER_UNIWELL_PLATE_ELUTION)
                {
                    task.SubtoolClassID_Aspirate = "0701";
                    task.SubtoolClassID_Dispense = "0701";
                }
                else
                {
                    task.SubtoolClassID_Aspirate = "0000";
                    task.SubtoolClassID_Dispense = "0000";
                }

                // This defaults to false when the AspPosLock setting is absent.
                var dispense_axis = false;

                if (task.Variables.Contains(EnumVarName.AspPosLock))
                    dispense_axis = task.Variables[EnumVarName.AspPosLock].BoolValue;


                //'---------- variables ----------
                var air_gap_volume = default(float);
                // The aspirate pause and flow rate are reused for the air-gap aspirate and the
                // sample aspirate.
                var pre_aspirate_pause = task.Variables[EnumVarName.AspiratePause].IntegerValue;
                var asp_pwm = task.Variables[EnumVarName.AspiratePwm].SingleValue;

                // Piercer mode and flow-rate adjustments are applied before the piercer and flow
                // values below are used by the commands.
                task.SetPiercerMode();
                task.SetFlowRateAdjustments();

                // -1000 means no aspirate needle position is set. The tube-height check below is
                // skipped for this value.
                var piercer_dead_vol = -1000f;

                if (task.Variables.Contains(EnumVarName.AspPiercerPosition))
                    piercer_dead_vol = task.Variables[EnumVarName.AspPiercerPosition].SingleValue;

                // Same -1000 meaning for the dispense height, which is passed to MoveToolTo at the
                // dispense step.
                var dispense_goto_height = -1000f;

                if (task.Variables.Contains(EnumVarName.DispPiercerPosition))
                    dispense_goto_height = task.Variables[EnumVarName.DispPiercerPosition].SingleValue;

                var over_asp_vol_percent = task.Variables[EnumVarName.OverAspirateVolume].SingleValue;
                // VOLUME is the total to move per input tube. The loop below splits it into fills
                // that fit the syringe.
                var validate_asp_vol = task.Variables[EnumVarName.VOLUME].SingleValue;
                var dispense_wait = task.Variables[EnumVarName.DispensePause].IntegerValue;
                var dispense_pwm = task.Variables[EnumVarName.DispensePwm].SingleValue;

                // Normalised so EndOfTask receives upper-case text without surrounding spaces.
                var wash_mode = task.Variables[EnumVarName.ToolWash_Mode].Value.Trim().ToUpper();

                task.SetWashLiquids();

                // Resolved once per call. PrimeController reads it from CommandBase when the
                // syringe is primed.
                CommandBase.PrimeTo_DeckGroup = task.GetTaskDeckGroup(EnumVarName.Prime_TargetDeckGroupID);

                // TaskData.mixType is static, so it is reset first. A missing MixType then means
                // OFF rather than the previous task's choice.
                TaskData.mixType = "OFF";

                if (task.Variables.Contains(EnumVarName.MixType))
                    TaskData.mixType = task.Variables[EnumVarName.MixType].Value;

                // Only Vortex Mix and Magnetic Stirrer read MixMethod from the settings. For any
                // other mix type the method stays "Each Dispense".
                TaskData.mixMethod = "Each Dispense";

                if (TaskData.mixType == "Vortex Mix" || TaskData.mixType == "Magnetic Stirrer")
                {
                    if (task.Variables.Contains(EnumVarName.MixMethod))
                        TaskData.mixMethod = task.Variables[EnumVarName.MixMethod].Value;
                }

                // The vortex settings are read under the names VortexMix.LoadMixOptionsVariables
                // adds them.
                if (task.Variables.Contains(EnumVarName.MIX_TYPE))
                    TaskData.VortexMixer.matSpan = task.Variables[EnumVarName.MIX_TYPE].Value;
                else
                    TaskData.VortexMixer.matSpan = "";

                // Every vortex value falls back to zero or false when its setting is absent, so no
                // earlier task's settings remain.
                if (task.Variables.Contains(EnumVarName.MIX_ACCEL_TIME))
                    TaskData.VortexMixer.acceleration = task.Variables[EnumVarName.MIX_ACCEL_TIME].IntegerValue;
                else
                    TaskData.VortexMixer.acceleration = 0;

                if (task.Variables.Contains(EnumVarName.MIX_SPEED))
                    TaskData.VortexMixer.speed = task.Variables[EnumVarName.MIX_SPEED].IntegerValue;
                else
                    TaskData.VortexMixer.speed = 0;

                if (task.Variables.Contains(EnumVarName.MIX_TIME))
                    TaskData.VortexMixer.time = task.Variables[EnumVarName.MIX_TIME].IntegerValue;
                else
                    TaskData.VortexMixer.time = 0;

                if (task.Variables.Contains(EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING))
                    TaskData.VortexMixer.waitForCompletion = task.Variables[EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING].BoolValue;
                else
                    TaskData.VortexMixer.waitForCompletion = false;

                // No task adds the syringe mix repeats or start settings: without them nothing is
                // syringe mixed and the start keeps the -1000 "not configured" value.
                var mix_repeats = task.Variables.Contains(EnumVarName.SyringeMixRepeats) ? task.Variables[EnumVarName.SyringeMixRepeats].SingleValue : 0f; // Use Single because it might be -1.
                var start_mix_at_disp = task.Variables.Contains(EnumVarName.SyringeMixStartAtDispense) ? task.Variables[EnumVarName.SyringeMixStartAtDispense].SingleValue : -1000f;

                if (start_mix_at_disp == -1000)
                    start_mix_at_disp = -1001; // Use entire plunger position.

                // Each stirrer value defaults to 0 when its setting is absent. Round robin is true
                // only when the setting's text contains "Yes".
                var mag_stir = new TaskData.MagStir_SyrMix_Settings(
                              task.Variables.Contains(EnumVarName.MagStirBeforeMixingDelay) ? task.Variables[EnumVarName.MagStirBeforeMixingDelay].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.MagStirMixTime_sec) ? task.Variables[EnumVarName.MagStirMixTime_sec].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.MagStirPulseOnTime_sec) ? task.Variables[EnumVarName.MagStirPulseOnTime_sec].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.MagStirPulseOffTime_sec) ? task.Variables[EnumVarName.MagStirPulseOffTime_sec].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.MagStirMixTotalTime_sec) ? task.Variables[EnumVarName.MagStirMixTotalTime_sec].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.MagStir_CentralDispenseHeight_mm) ? task.Variables[EnumVarName.MagStir_CentralDispenseHeight_mm].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.MagStir_RadialDisplacement_mm) ? task.Variables[EnumVarName.MagStir_RadialDisplacement_mm].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.SyringeMixHeight_mm) ? task.Variables[EnumVarName.SyringeMixHeight_mm].IntegerValue : 0,
                              task.Variables.Contains(EnumVarName.MagStirRoundRobin) ? task.Variables[EnumVarName.MagStirRoundRobin].StringValue.Contains("Yes") : false);

                // The stirrer stays null unless the stir time or the total pulse time is above
                // zero. The later ?. calls then do nothing. For example, both times at 0 means no
                // stirring even when Magnetic Stirrer is chosen.
                MagneticStirrer mag_stirrer = null;

                if ((mag_stir.stir_time > 0) || (mag_stir.stir_pulse_total_time > 0))
                {
                    mag_stirrer = new MagneticStirrer();
                    var continuous_stir_selection = MagneticStirrer.StirMode.Continuous.ToString().ToUpper();
                    // StirMode.Continuous upper-cases to "CONTINUOUS". Any other MagStirMixMode
                    // text selects Pulsed. This read assumes MagStirMixMode exists whenever a stir
                    // time is set.
                    mag_stirrer.stir_mode = (continuous_stir_selection == task.Variables[EnumVarName.MagStirMixMode].Value.ToUpper()) ? MagneticStirrer.StirMode.Continuous : MagneticStirrer.StirMode.Pulsed;
                }


                // Refill prime cycles are copied only in ConfigSetting mode. Otherwise
                // CommandBase.InterPrimeCycles keeps its previous value.
                if ((task.ResidualVolumeMode == TaskData.ResidualVolumeMode.ConfigSetting) && task.Variables.Contains(EnumVarName.InterPrime_Cycles))
                    CommandBase.InterPrimeCycles = task.Variables[EnumVarName.InterPrime_Cycles].IntegerValue;

                // With mode None, CommandBase.ResidualVolume and its mode are not touched here, so
                // they keep whatever they last held.
                if (task.ResidualVolumeMode != TaskData.ResidualVolumeMode.None)
                {
                    float percent;


                    // If the task has its own buffer setting, the task's mode is used. Otherwise
                    // the mode becomes ConfigSetting and the percentage comes from the system
                    // setting.
                    if (task.Variables.Contains(EnumVarName.ResidualVolumeBufferPercent))
                    { 
                        CommandBase.ResidualVolumeMode = task.ResidualVolumeMode;
                        percent = task.Variables[EnumVarName.ResidualVolumeBufferPercent].SingleValue / 100;
                    }
                    else
                    {
                        CommandBase.ResidualVolumeMode = TaskData.ResidualVolumeMode.ConfigSetting;
                        percent = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue / 100;
                    }
                    
                    // Residual volume is the tool capacity times the fraction. For example, a 1000
                    // µL tool with 2% gives 1000 × 0.02 = 20 µL, which is then passed to every
                    // Aspirate.
                    CommandBase.ResidualVolume = CommandBase.TaskTool.ToolClass.MaxVolume * percent;
                }

                // A snapshot of the task's values that later syringe, mix and residual commands
                // read from CommandBase.
                CommandBase.taskVariables = task.LoadTaskVariables();

                if (task.Variables.Contains(EnumVarName.AspiratePwmAdjustment_Settings))
                {
                    // 0 means not adjusted flow rate.
                    if (task.Variables[EnumVarName.AspiratePwmAdjustment_Settings].BoolValue)
                        CommandBase.taskVariables.AspirateMode = 1; // 1 means adjusted flow rate
                    else
                        CommandBase.taskVariables.AspirateMode = 0;
                }


                // The lid choice is cleared first so an absent setting does not reuse the previous
                // task's value.
                CommandBase.CloseEppendorfLid = string.Empty;

                if (task.Variables.Contains(EnumVarName.EppendorfTubeLid))
                    CommandBase.CloseEppendorfLid = task.Variables[EnumVarName.EppendorfTubeLid].Value;


                // The signal settings are looked up by string name. Each falls back to a value
                // that turns its feature off when the setting is absent.
                var wait_for_io_port = 0;

                if (task.Variables.Contains("WaitForInjectSignal"))
                    wait_for_io_port = task.Variables["WaitForInjectSignal"].IntegerValue;

                var wait_high_low = 0;

                if (task.Variables.Contains("WaitSignalState"))
                {
                    // Only the exact text "High" selects 1. Any other text, including a different
                    // letter case, means 0.
                    if (task.Variables["WaitSignalState"].Value == "High")
                        wait_high_low = 1;
                    else
                        wait_high_low = 0;
                }


                // -1 disables the output signal, because every use below requires a value above
                // zero.
                var send_inject_signal = -1;

                if (task.Variables.Contains("SendInjectSignal"))
                    send_inject_signal = task.Variables["SendInjectSignal"].IntegerValue;

                var send_high_low = 0;

                if (task.Variables.Contains("InjectSignalState"))
                {
                    // Only the exact text "Set High" selects 1. Every other value means 0.
                    if (task.Variables["InjectSignalState"].Value == "Set High")
                        send_high_low = 1;
                    else
                        send_high_low = 0;
                }


                // A delay in seconds before dispensing. It is applied only in Run mode.
                var signal_to_dispense_delay = 0;

                if (task.Variables.Contains("SignalToDispenseDelay"))
                    signal_to_dispense_delay = task.Variables["SignalToDispenseDelay"].IntegerValue;


                // Minimum wait time is in minutes. It is converted to seconds when
                // ReadyforDispense is set below.
                var minimum_wait_time = 0;

                if (task.Variables.Contains("MinimumWaitTime"))
                    minimum_wait_time = task.Variables["MinimumWaitTime"].IntegerValue;

                WorkflowRunTimeData.TaskProcedure = task.TaskProcedure;
               
                // Precheck stops here with every shared value set but no hardware moved. This is
                // the state SetTaskValues relies on.
                if (task.ProcessMode == EnumProcessMode.Precheck)
                    return TaskCompletion.None;

                //'---------- DISPENSE Loop Forever (Repeat Task Style) ---------- 
                if (dispense_axis)
                    task.Description("[Dispense to matched tubes]");

                // The task runs only if it has an input group index and an unskipped output group.
                // Otherwise it returns the initial None.
                if ((task.InputGroupIndex > -1) && (task.UnSkippedGroupIndex(EnumGroupType.Output) > -1))
                {
                    // If the input tubes are missing, the task is ended through the normal
                    // end-of-task path, which includes its wash handling.
                    if (task.SkipTaskForMissingSamples(task.InputDeckGroup, EnumGroupType.Input))
                        return EndOfTask.ProcessEndOfTask(task, task.InputDeckGroup, task.OutputDeckGroup, wash_mode, false, false);


                    //'---------- Tube Heights and Aspirate Dead Volumes ----------
                    TubeCommands.Instance.SetTubeTop(task.InputDeckGroup);
                    // Both groups get tube tops and dead volumes from the aspirate piercer
                    // position and the aspirate needle length, including the output group.
                    TubeCommands.Instance.SetTubeTop(task.OutputDeckGroup);

                    TubeCommands.Instance.SetTubeDeadVolume(task.InputDeckGroup, task.PiercerPos.Aspirate, piercer_dead_vol, CommandBase.CurrentNeedleLength(task.SubtoolClassID_Aspirate));
                    TubeCommands.Instance.SetTubeDeadVolume(task.OutputDeckGroup, task.PiercerPos.Aspirate, piercer_dead_vol, CommandBase.CurrentNeedleLength(task.SubtoolClassID_Aspirate));

                    // The height check runs only when an aspirate position is set, outside Run
                    // mode and not in demo mode. For example, a 40 mm tube with a 45 mm position
                    // pauses, shows the message and stops the workflow.
                    if (((piercer_dead_vol != -1000) && (task.ProcessMode != EnumProcessMode.Run)) && !Mode.IsDemo)
                    {
                        // Checks that the needle stops above the tip of the specific tube.
                        if (task.InputDeckGroup.CurrentRack.ObjHeight < piercer_dead_vol)
                        {
                            CommandBase.Paused = true;
                            task.Graphic(EnumGraphicCommandID.MessageBox, $"Needle position for aspirating the supernatant exceeds the height of the tube.{Environment.NewLine}Workflow execution will be aborted");
                            CommandBase.StopWorkflow("Incorrect setting for needle aspirate position");
                        }
                    }


                    //'---------- Pre-Aspirate Air ----------
                    var pre_aspirate_air = false;

                    // pre_aspirate_air records that the air gap is already drawn. The first fill
                    // inside the loop then skips drawing a second one.
                    if (air_gap_volume > 0)
                    {
                        task.Summary(string.Format("For each tube in <[InputGroupIndex],{0},{1}>, Aspirate a <[AspirateAirGap]µL,{0},{1}> air gap and <[AspirateVolume]µL,{0},{1}> of Sample and dispense into the Output Tubes in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo));
                        AspirateCommands.Instance.AspirateAir_Command(CommandBase.ActiveTool, air_gap_volume, asp_pwm, pre_aspirate_pause);
                        pre_aspirate_air = true;
                    }
                    else
                        task.Summary(string.Format("For each tube in <[InputGroupIndex],{0},{1}>, aspirate <[AspirateVolume]µL,{0},{1}> of Sample and dispense into the Output Tubes in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo));

                    //'---------- Goto Next Object (Loop Protected) ----------
                    var rc = task.ScanForNextSampleOutputTubes(task.InputDeckGroup, true);

                    // EndOfRuns means no sample is left, so the end-of-task path runs. Any other
                    // non-Success result is returned unchanged.
                    if (rc == TaskCompletion.EndOfRuns)
                        return EndOfTask.ProcessEndOfTask(task, task.InputDeckGroup, task.OutputDeckGroup, wash_mode, false, false);
                    else if (rc != TaskCompletion.Success)
                        return rc;

                    //'---------- Set Tool Wash Pos ----------
                    TubeCommands.Instance.SetNextInputIndex(task.InputDeckGroup);

                    // WashController is called with WashPierce_OnceOnly after the next input index
                    // is set.
                    WashCommands.Instance.WashController(ToolData.EnumToolWash.WashPierce_OnceOnly, task.InputDeckGroup, false);

                    //'---------- Empty Tool ----------
                    if (CommandBase.ActiveTool.ToolVolume > 0)
                    {
                        // Leftover liquid in the syringe is emptied before a new input is
                        // aspirated.
                        task.Description("Empty tool");
                        LH_Syringe.Instance.EmptyTool_Syringe(true);
                    }

                    //'---------- Manage SubTool ----------
                    LH_Luer.Instance.ManageAspirateSubTool(task.InputDeckGroup, CommandBase.ActiveSubToolGroup, task.SubtoolClassID_Aspirate);

                    //'---------- Goto Next Object (Loop Protected) ----------
                    if (TubeCommands.Instance.GotoNextObject(task.InputDeckGroup) != CompletionCode.Success)
                        return TaskCompletion.SourceNotFound;


                    // asp_volume_left counts down across the fills. It reaches 0 on the last fill,
                    // which is what triggers the after-dispense mixes below.
                    var asp_volume_left = validate_asp_vol;
                    var asp_volume = 0f;

                    // Breaks up aspirate volume to fit in the tool when the input aspirate volume exceeds syringe volume.
                    var aspirate_count = 1;

                    // Fill count is the total divided by the capacity, rounded up. For example,
                    // 2500 µL in a 1000 µL tool with no air gap gives 3 fills: 1000, 1000 and 500.
                    if ((validate_asp_vol + air_gap_volume) > CommandBase.ActiveTool.ToolClass.MaxVolume)
                        aspirate_count = (int)Math.Ceiling(Convert.ToSingle(validate_asp_vol + air_gap_volume) / CommandBase.ActiveTool.ToolClass.MaxVolume);

                    for (var sub_asp = 1; sub_asp <= aspirate_count; sub_asp++)
                    {
                        // A full fill is the capacity minus the air gap. The last fill takes
                        // whatever remains.
                        if (asp_volume_left >= (CommandBase.ActiveTool.ToolClass.MaxVolume - air_gap_volume))
                        {
                            asp_volume = CommandBase.ActiveTool.ToolClass.MaxVolume - air_gap_volume;
                            asp_volume_left = asp_volume_left - asp_volume;
                        }
                        else
                        {
                            asp_volume = asp_volume_left;
                            asp_volume_left = asp_volume_left - asp_volume;
                        }

                        // Fills after the first dispense the residual volume, set up the subtool
                        // again and return to the same input tube before aspirating again.
                        if (sub_asp > 1)
                        {
                            //'---------- Residual Volume ----------
                            ResidualVolumeCommands.Instance.DispenseResidualVolume(true, 5f);

                            // '---------- Manage SubTool ----------
                            LH_Luer.Instance.ManageAspirateSubTool(task.InputDeckGroup, CommandBase.ActiveSubToolGroup, task.SubtoolClassID_Aspirate);

                            //'---------- Goto Current Object ----------
                            TubeCommands.Instance.GotoCurrentObject(task.InputDeckGroup);
                        }

                        //'---------- Set Tool to First Tube ----------
                        if (!task.IsCommonToolTask)
                        {
                            // Tools shared between tasks skip this move and the prime step.
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.Top, task.InputDeckGroup, task.PiercerPos.Aspirate, piercer_dead_vol);

                            // The fill number is passed in, so the prime logic can tell a refill
                            // from the first fill.
                            var retracting = PrimeCommands.Instance.SyringeIsRefilling(task.TaskFunction, -1, sub_asp);

                            // A failed prime stops the task with CarrierMoveProblem.
                            if (PrimeCommands.Instance.PrimeController(retracting, task.InputDeckGroup, CommandBase.PrimeTo_DeckGroup) != CompletionCode.Success)
                                return TaskCompletion.CarrierMoveProblem;
                        }
                        //'---------- Pre-Aspirate Air ----------
                        if (air_gap_volume > 0)
                        {
                            // Checks if the last time the tool used a Piercer with extraction dial adjustment.
                            if (CommandBase.ActiveInfo_NeedleInsertLength > 0)
                                ToolCommands.Instance.ExtractNeedle(false, true);

                            if (pre_aspirate_air == false)
                            {
                                task.GraphicStatus(string.Format("Pre-aspirate an {0} µL air gap", air_gap_volume));
                                AspirateCommands.Instance.AspirateAir_Command(CommandBase.ActiveTool, air_gap_volume, asp_pwm, pre_aspirate_pause);
                            }

                            // The flag is cleared so that every later fill draws its own air gap.
                            pre_aspirate_air = false;
                        }

                        // Checks if the last time the tool used a Piercer with extraction dial adjustment.
                        if (CommandBase.ActiveInfo_NeedleInsertLength == 0)
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.Top, task.InputDeckGroup, task.PiercerPos.Aspirate, piercer_dead_vol);

                        if (CommandBase.ResidualVolume > 0)
                            task.GraphicStatus(string.Format("Aspirating {0} µL of {1} from {2} with a {3} µL residual volume...", asp_volume, CommandBase.LiquidID, task.InputDeckGroup.TubeID(), CommandBase.ResidualVolume));
                        else
                            task.GraphicStatus(string.Format("Aspirating {0} µL of {1} from {2} ...", asp_volume, CommandBase.LiquidID, task.InputDeckGroup.TubeID()));

                        //'---------- Aspirate ----------
                        AspirateCommands.Instance.Aspirate(TaskData.AspDispType.Volume, task.InputDeckGroup, asp_volume, CommandBase.ResidualVolume, asp_pwm, pre_aspirate_pause, over_asp_vol_percent, false, task.ProcessMode == EnumProcessMode.DryRun);

                        // The needle is withdrawn after every aspirate, before the tool travels to
                        // the output.
                        ToolCommands.Instance.ExtractNeedle(false, true);

                        //'---------- Manage Wash SubTool ----------
                        LH_Luer.Instance.ManageWashAndPrimeSubTool(task.OutputDeckGroup);

                        // An installed accessory rack with class ID 7712 takes the signalling
                        // path. There the liquid is dispensed with no output deck group passed,
                        // and the output tube stepping below is not used.
                        if (task.OutputDeckGroup.IsInstalledAccessory && task.OutputDeckGroup.RackClassID == "7712")
                        {
                            //'---------- Evaluate Send Packet and Pause System ----------
                            var send_port = 0;

                            if (ProcessMode == EnumProcessMode.Run && send_inject_signal > 0)
                            {
                                // When the state is "Set High", the port is first driven to 0. It
                                // is driven to 1 just before the dispense.
                                send_port = HardwareConst.ReturnIOConstant(send_inject_signal);

                                if (send_high_low == 1)
                                    daltaRaSampler.Instance.SetHardware(send_port, 0);
                            }

                            // The MS interface is connected before any IO wait, and disconnected
                            // after the dispense.
                            AccessoryBase.AccCommand(null, "ConnectToMSInterface", task.OutputDeckGroup.RackClassID);

                            if (ProcessMode == EnumProcessMode.Run && wait_for_io_port > 0)
                            {
                                // The IO port and state are set on CommandBase before the system
                                // is paused on them.
                                CommandBase.WaitForIOPort = wait_for_io_port;
                                CommandBase.WaitForIOState = wait_high_low;
                                CommandBase.PauseSystem_IO(Status.Sys_Mode.PAUSED_USER_IO);
                            }

                            //'---------- Wait Prior to Dispense ----------
                            if (ProcessMode == EnumProcessMode.Run && minimum_wait_time > 0)
                            {
                                // Waits on the first object of the output group, using the
                                // condensation delay, then allows a pause at this point.
                                CommandBase.WaitUntil(task.OutputDeckGroup.DeckObjects[0], TaskData.React.CondensationDelay);
                                CommandBase.CanPauseAfterThis(Status.Sys_Mode.PAUSED_USER_IO);
                            }

                            //'---------- Evaluate Second Packet (Depending on First) ----------
                            if (ProcessMode == EnumProcessMode.Run && send_inject_signal > 0)
                            {
                                // For a low state, the port is set to 0 and then given a
                                // TimedSwitch with 1 and 2000 as its arguments.
                                daltaRaSampler.Instance.SetHardware(send_port, send_high_low);

                                if (send_high_low == 0)
                                    daltaRaSampler.Instance.TimedSwitch(send_port, 1, 2000);
                            }

                            // The plunger pause uses the signal-to-dispense delay, in Run mode
                            // only.
                            if ((task.ProcessMode == EnumProcessMode.Run) && (signal_to_dispense_delay > 0))
                                CommandBase.PlungerPause(signal_to_dispense_delay);

                            //'---------- Dispense ----------
                            DispenseCommands.Instance.Dispense(TaskData.AspDispType.Volume, null, asp_volume, dispense_pwm, dispense_wait, 1, true, true, false, 0, false, true);

                            if ((task.ProcessMode == EnumProcessMode.Run) && (minimum_wait_time > 0))
                            {
                                // Condition the delay to a specific time
                                var delayTime = new TimeSpan(0, 0, 0, minimum_wait_time * 60);

                                task.OutputDeckGroup.CurrentDeckObj.ReadyforDispense = DateTime.Now.Add(delayTime);
                            }

                            //'---------- Enable Rotation in All Ranges ----------
                            daltaRaSampler.Instance.FootRotateEnable(true);

                            //'---------- Disconnect MS Interface ----------
                            AccessoryBase.AccCommand(null, "DisConnectFromMSInterface", task.OutputDeckGroup.RackClassID);
                        }
                        else
                        {
                            // Output stepping needs an output group index above 0. Otherwise this
                            // branch neither moves nor dispenses.
                            if (task.OutputGroupIndex > 0)
                            {
                                // The first fill steps to the next output tube. Later fills return
                                // to the same tube, so a split volume ends up in a single output.
                                if (sub_asp == 1)
                                {
                                    // A failed move to an output tube ends the call with the
                                    // current result, which is still None here.
                                    if (TubeCommands.Instance.GotoNextObject(task.OutputDeckGroup) != CompletionCode.Success)
                                        return rt;
                                }
                                else
                                    TubeCommands.Instance.GotoCurrentObject(task.OutputDeckGroup);

                                task.GraphicStatus(string.Format("Aspirate {0} µL of {1} from {2} and dispense into {3}", asp_volume, CommandBase.LiquidID, task.InputDeckGroup.TubeID(), task.OutputDeckGroup.TubeID()));

                                // Syringe Mix Central position one last time.
                                if ((asp_volume_left == 0) && (TaskData.mixType.ToUpper() == "SYRINGE MIX") && (TaskData.mixMethod.ToUpper() == "EACH DISPENSE") && (CommandBase.ResidualVolume == 0))
                                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.Bottom, task.OutputDeckGroup, task.PiercerPos.Dispense, start_mix_at_disp);
                                else
                                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.Bottom, task.OutputDeckGroup, task.PiercerPos.Dispense, dispense_goto_height);

                                //'---------- Dispense ----------
                                DispenseCommands.Instance.Dispense(TaskData.AspDispType.Volume, task.OutputDeckGroup, asp_volume, dispense_pwm, dispense_wait, 1, true, true, false, 0, false, true);

                                // Syringe Mix after the last dispense.
                                if ((asp_volume_left == 0) && (TaskData.mixType.ToUpper() == "SYRINGE MIX") && (TaskData.mixMethod.ToUpper() == "EACH DISPENSE") && (mix_repeats > 0))
                                {
                                    if (CommandBase.ActiveTool.ToolVolume > 0)
                                    {
                                        base.Description("Empty tool before mixing");

                                        // Liquid still in the syringe goes to the discard group
                                        // before mixing. The -1001 sentinel is passed as in the
                                        // other call to this method.
                                        var discard_grp = task.ReturnDiscardResidualVolGroup();

                                        LH_Syringe.Instance.ResidualVolume_Dispense(CommandBase.taskVariables, discard_grp, task.OutputDeckGroup, -1001, start_mix_at_disp);
                                    }

                                    LH_BaseProcedure.Instance.SyringeMix(task, task.OutputDeckGroup, CommandBase.taskVariables);
                                }

                                //'---------- Disengage Needle Piercer ----------
                                ToolCommands.Instance.ExtractNeedle(false, true);

                                //'---------- Close Eppendorf Tube ----------
                                TubeCommands.Instance.CLoseEppendorfTube(task.OutputDeckGroup);

                                //'---------- Vortex Mix after the last dispense ----------
                                if ((asp_volume_left == 0) && (TaskData.mixType == "Vortex Mix") && TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                                {
                                    LH_BaseProcedure.Instance.VortexMix(task);

                                    if (CommandBase.ActiveTool.ToolVolume > 0)
                                        WashCommands.Instance.EmptyTool_Wash(true, -1f, 0f, -1f, -1f, TaskVariables.VarTypes.NeedleRinsePos);
                                }
                                // Unlike the syringe and vortex branches, this one does not check
                                // asp_volume_left, so it runs after every fill of a split volume.
                                if ((TaskData.mixType == "Magnetic Stirrer") && (TaskData.mixMethod.ToUpper() == "EACH DISPENSE"))
                                {
                                    mag_stirrer?.Stir(task, mag_stir);

                                    if (CommandBase.ActiveTool.ToolVolume > 0)
                                        WashCommands.Instance.EmptyTool_Wash(true, -1f, 0f, -1f, -1f, TaskVariables.VarTypes.NeedleRinsePos);
                                }
                            }
                        }
                    }

                    // Mixes at the final dispense position.
                    if ((TaskData.mixType.ToUpper() == "SYRINGE MIX") && (TaskData.mixMethod.ToUpper() == "END OF TASK") && EndOfTask.IsEndOfTask(task, task.OutputDeckGroup))
                        LH_BaseProcedure.Instance.SyringeMixAll(task, task.InputDeckGroup, task.OutputDeckGroup, CommandBase.taskVariables, task.PiercerPos.Dispense);

                    if ((TaskData.mixType == "Vortex Mix") && (TaskData.mixMethod.ToUpper() == "END OF TASK") && EndOfTask.IsEndOfTask(task, task.InputDeckGroup))
                        LH_BaseProcedure.Instance.VortexMix(task);

                    if ((TaskData.mixType == "Magnetic Stirrer") && (TaskData.mixMethod.ToUpper() == "END OF TASK") && EndOfTask.IsEndOfTask(task, task.InputDeckGroup))
                        mag_stirrer?.Stir(task, mag_stir);


                    // Counts one completed pass of the task for the run timers.
                    WFRunTimers.AddCompleted();
                    
                    //'---------- Task Repeat Comment ----------
                    if (task.TaskType == EnumTaskType.GROUP)
                        task.Description(string .Format("/endtask/[Repeat task {0} for all the selected/used {1}s in Group {2}]", task.GroupNo + 1, task.OutputGroupID, task.OutputGroupIndex));
                    else if (task.IsLastTaskInGroup)
                        task.Description(string .Format("/endtask/[Repeat task {0}A to {0}{1} for all the selected/used {2}s in Group {3}]", task.GroupNo + 1, (char)(task.TaskNo + 1 + 64), task.OutputGroupID, task.OutputGroupIndex));
                    
                    // After a completed pass, control goes to the end-of-task path with the wash
                    // mode. That path decides what the task returns.
                    return EndOfTask.ProcessEndOfTask(task, task.InputDeckGroup, task.OutputDeckGroup, wash_mode, false, false);
                }

                return rt;
            }
            catch (Exception ex)
            {
                // The task name is prefixed to the message, and the original exception is kept as
                // the inner exception.
                throw new Exception(string .Format("[TASK:] {0}|{1}", task.Name, ex.Message), ex);
            }
            finally
            {
                // task.Exit runs on every path: the early returns, the Precheck return, normal
                // completion and exceptions.
                task.Exit();
            }
        }
    }
}
