/*
 * Static helpers build and maintain the variable list of a dispenser-style liquid-handling task
 * that is passed in as a parameter; the class keeps no state of its own. LoadTaskVariables runs
 * only while the task's reload flag is set. It adds grouped variables for basic flow rates and
 * pauses, post wash, purge, advanced and anti-drip settings, and mixing. Many of their bounds and
 * defaults come from the tool's variables or the task's stored defaults. AdjustVariables shows or
 * hides dependent variables and rebuilds the wash and waste port lists from the deck groups
 * present at that moment. HideWashVars switches the whole wash group at once, and AdjustVariables
 * reads WashTo and WashType directly, so both rely on LoadTaskVariables having added them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroLix.Core;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using daltaRa.Commands;
using daltaRa.Accessories;

namespace daltaRa.Tasks.LH
{
    /// <summary>
    /// This class defines the variables, TIP Wash and Purge variables, mix variables.
    /// </summary>
    public class XT_Dispenser_BaseProcedure : wfTaskBase, IDbXmlPersist
    {
        #region Constructor

        /// <summary>
        /// Class Constructor.
        /// </summary>
        public XT_Dispenser_BaseProcedure()
        {

        }

        #endregion

        #region Public methods exposed at this level

        // <summary>
        /// Load Variables
        /// </summary>
        public static void LoadTaskVariables(wfTaskBase task, DbTool tool)
        {
            // The flag is cleared at the end of this method, so later calls add nothing until
            // something sets it again and variables are not added twice.
            if (!task.Reloadvariables)
                return;

            // BaseClass is set first because the prime method and prime target lists below are
            // built from it, and AdjustVariables later passes it to AdjustTask.Variables.
            task.BaseClass = "XT_Dispenser_BaseProcedure";
            // The tool's maximum volume becomes the upper bound of the wash volume.
            float MaxVolume = tool.ToolClass.MaxVolume;

            // This fixed 150 is used below only as the upper limit of the dispense needle
            // position.
            float MaxAspirateVolume = 150;

            // Group "Options"
            task.Variables.Add(new wfTaskVariable("Parameters", EnumDataType.Vargroup, "Basic Settings", EnumVarName.None, 2.0m));
            // Basic flow rates and pauses copy low, high and default from the matching tool
            // variables, so the tool sets their range. The trailing decimal places each variable
            // after the group header with the same whole number: 2 basic, 3 purge, 4 post wash, 5
            // advanced, 6 mix.
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspirateFlowrate, EnumDataType.Int, "Aspirate Flowrate",
                                task.ToolVariables[EnumVarName.Aspflowrate].SingleLow,
                                task.ToolVariables[EnumVarName.Aspflowrate].SingleHigh, task.ToolVariables[EnumVarName.Aspflowrate].SingleValue, "µL/sec", 2.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspiratePause, EnumDataType.Int, "Aspirate Pause",
                                task.ToolVariables[EnumVarName.AspPausesec].SingleLow,
                                task.ToolVariables[EnumVarName.AspPausesec].SingleHigh, task.ToolVariables[EnumVarName.AspPausesec].SingleValue, "Sec", 2.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.AddFlowrate, EnumDataType.Int, "Dispense Flowrate",
                                task.ToolVariables[EnumVarName.Disflowrate].SingleLow, task.ToolVariables[EnumVarName.Disflowrate].SingleHigh,
                                task.ToolVariables[EnumVarName.Disflowrate].SingleValue, "µL/sec", 2.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.AddPausesec, EnumDataType.Int, "Dispense Pause",
                                task.ToolVariables[EnumVarName.DisPausesec].SingleLow, task.ToolVariables[EnumVarName.DisPausesec].SingleHigh,
                                task.ToolVariables[EnumVarName.DisPausesec].SingleValue, "Sec", 2.2m));

            // Group Post Wash 
            task.Variables.Add(new wfTaskVariable(EnumVarName.PostWashSettings, EnumDataType.Vargroup, "Post Wash Settings", EnumVarName.WashType, 4.0m));
            // Tool Wash starts OFF; its value decides, here and in AdjustVariables, whether the
            // other wash variables are hidden.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashType, EnumDataType.List, "Tool Wash", @"ON|OFF", "OFF", "", 4.1m));
            // The first wash port list is WASH STATION plus the tube groups, with * as the value;
            // AdjustVariables replaces it with DNI_PORT groups when wash is ON.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashTo, EnumDataType.ListSelect, "Wash Port", @"WASH STATION|" + CommandBase.GetDeckGroupListByObjectType("TUBE", null), "*", "", 4.1m, true));
            // Wash waste can go to the waste station or to tube, NIO_PORT or NO_PORT groups;
            // AdjustVariables rebuilds this same list from the current deck groups.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WasteTo, EnumDataType.ListSelect, "Wash waste to",
             @"WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "NIO_PORT", "NO_PORT"), null), "*", "", 4.1m, false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashVolume, EnumDataType.Int, "Tool Wash Volume", 0.0f, MaxVolume, 5000, "µL", 4.4m));
            // Wash flow rates and pauses take minimum, maximum and default from the stored prime
            // defaults rather than from the tool variables.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashAspirateFlowrate, EnumDataType.Int, 2, "Tool Wash Aspirate Flowrate", task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Min), task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Max), task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Def), "µL/sec", 4.4m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashAspirateSec, EnumDataType.Int, "Wash Aspirate Pause", task.DefaultSingle("PrimeAspiratePause", DefaultValue.Min), task.DefaultSingle("PrimeAspiratePause", DefaultValue.Max), task.DefaultSingle("PrimeAspiratePause", DefaultValue.Def), "Sec", 4.4m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashDispenseFlowrate, EnumDataType.Int, 1, "Tool Wash Dispense Flowrate", task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Min), task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Max),
                                                                 task.DefaultSingle("PrimeDispenseFlowrate"), "µL/sec", 4.4m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashDispenseSec, EnumDataType.Int, "Wash Dispense Pause", task.DefaultSingle("PrimeDispensePause", DefaultValue.Min), task.DefaultSingle("PrimeDispensePause", DefaultValue.Max), task.DefaultSingle("PrimeDispensePause", DefaultValue.Def), "Sec", 4.4m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashCycles, EnumDataType.Byte, "Tool Wash Cycles", 0.0f, 50.0f, 3, "", 4.4m));

            // Needle rinse time sits in the wash group at 4.3 and is hidden and shown together
            // with the other wash entries.
            task.Variables.Add(new wfTaskVariable(EnumVarName.RinseTime, EnumDataType.Byte, "Needle Rinse Time", 0.0f, 360.0f, 3, "Sec", 4.3m));

            // WashType was just added as OFF, so on a first load the wash variables start hidden.
            HideWashVars(task, task.Variables[EnumVarName.WashType].Value == "OFF" ? true : false);

            //Purge Settings
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeGroup, EnumDataType.Vargroup, "Purge Settings", EnumVarName.None, 3.0m));
            // Prime type defaults to AUTO, and the prime method and target choices come from the
            // BaseClass set above.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeType, EnumDataType.List, "Prime Type", "AUTO|ALWAYS|NEVER", "AUTO", "", 3.2m, true));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeMethod, EnumDataType.List, "Prime Method", GetDefaultPrimeMethodOptions(task.BaseClass), "TO WASTE", "", 3.2m, true));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeTo, EnumDataType.ListSelect, "Dispense purged liquid to", GetDefaultPrimeWasteGroupCompatibleList(task.BaseClass), "WASTE STATION", "", 3.2m, true));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeVolume, EnumDataType.Int, "Dispenser Purge Volume", task.DefaultSingle("PrimeVolume", DefaultValue.Min), task.DefaultSingle("PrimeVolume", DefaultValue.Max), task.DefaultSingle("PrimeVolume", DefaultValue.Def), "µL", 3.3m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspirateFlowrate, EnumDataType.Int, "Dispenser Purge Aspirate Flowrate", task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Min), task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Max), task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Def), "µL/sec", 3.3m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspirateSec, EnumDataType.Int, "Dispenser Purge Aspirate Pause", task.DefaultSingle("PrimeAspiratePause", DefaultValue.Min), task.DefaultSingle("PrimeAspiratePause", DefaultValue.Max), task.DefaultSingle("PrimeAspiratePause", DefaultValue.Def), "Sec", 3.3m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAddFlowrate, EnumDataType.Int, "Dispenser Purge Dispense Flowrate", task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Min), task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Max), task.DefaultSingle("PrimeDispenseFlowrate"), "µL/sec", 3.3m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAddPausesec, EnumDataType.Int, "Dispenser Purge Dispense Pause", task.DefaultSingle("PrimeDispensePause", DefaultValue.Min), task.DefaultSingle("PrimeDispensePause", DefaultValue.Max), task.DefaultSingle("PrimeDispensePause", DefaultValue.Def), "Sec", 3.3m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeCycles, EnumDataType.Byte, "Dispenser Purge Cycles", task.DefaultSingle("PrimeCycles", DefaultValue.Min), task.DefaultSingle("PrimeCycles", DefaultValue.Max), task.DefaultSingle("PrimeCycles", DefaultValue.Def), "", 3.3m));

            // Group "Advanced Options"
            task.Variables.Add(new wfTaskVariable("ParametersAdv", EnumDataType.Vargroup, "Advanced Settings", EnumVarName.None, 5.0m));
            // Single-aliquot aspiration defaults to No and dispensing only to previously dispensed
            // tubes to Yes.
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspirateSingle, EnumDataType.List, "Aspirate only single aliquots", "Yes|No", "No", "", 5.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.AddToPrevious, EnumDataType.List, "Dispense only to previously dispensed tubes", "Yes|No", "Yes", "", 5.2m));

            // Needle position runs from 1 to MaxAspirateVolume (150) mm below the cap, with the
            // Default_AutoDispensePos system setting as its default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.AutoDispPos, EnumDataType.Byte, "Dispense Needle Position <AutoB>", 1,
                                            MaxAspirateVolume, SysData.UofW.Settings.GetSingle("Default_AutoDispensePos").Value,
                                            "mm below cap", 5.2m));

            // Anti-drip starts enabled; its volume, aspirate flow rate and pause take range and
            // default from the tool's anti-drip variables.
            task.Variables.Add(new wfTaskVariable(EnumVarName.EnableAntiDripProcedure, EnumDataType.List, "Enable Anti-Drip Procedure", "YES|NO", "YES", "", 5.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.AntiDripVolume, EnumDataType.Int, "Anti-Drip Volume",
                task.ToolVariables[EnumVarName.AntiDripVolume].SingleLow,
                task.ToolVariables[EnumVarName.AntiDripVolume].SingleHigh, task.ToolVariables[EnumVarName.AntiDripVolume].SingleValue, "µL", 5.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.AntiDripAspirateFlowrate, EnumDataType.Int, "Anti-Drip Aspirate Flowrate",
                task.ToolVariables[EnumVarName.AntiDripAspirateFlowrate].SingleLow,
                task.ToolVariables[EnumVarName.AntiDripAspirateFlowrate].SingleHigh, task.ToolVariables[EnumVarName.AntiDripAspirateFlowrate].SingleValue, "µL/sec", 5.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.AntiDripAspiratePause, EnumDataType.Int, "Anti-Drip Aspirate Pause",
                task.ToolVariables[EnumVarName.AntiDripAspiratePause].SingleLow,
                task.ToolVariables[EnumVarName.AntiDripAspiratePause].SingleHigh, task.ToolVariables[EnumVarName.AntiDripAspiratePause].SingleValue, "Sec", 5.2m));

            // Group "Mix Options"
            task.Variables.Add(new wfTaskVariable("MixParameters", EnumDataType.Vargroup, "Mix Settings", EnumVarName.MixType, 6.0m));
            // The mix mode list opens the mix group at 6.1, followed by vortex options at 6.1 and
            // magnetic stirrer options at 6.2.
            CreateMixModeList(task, 6.1m, false);

            Shake.VortexMix.LoadMixOptionsVariables(task, 6.1m);
            Shake.MagneticStirrer.LoadMixOptionsVariables(task, 6.2m);

            // Cleared only after every variable is added, so the guard at the top skips all of
            // them on later calls.
            task.Reloadvariables = false;

        }

        /// <summary>
        /// Adjust Variables list
        /// </summary>
        /// <returns></returns>
        public static void AdjustVariables(wfTaskBase task)
        {
            try
            {
                if (task.Variables == null || task.Variables.Count == 0)
                    return;

                // PrimeMode is hidden by default and shown only for an EPPENDORF output group; any
                // other output group forces its value to NEVER and leaves it hidden, and with no
                // output group it stays hidden with its value unchanged.
                if (task.Variables.Contains(EnumVarName.PrimeMode))
                {
                    task.Variables[EnumVarName.PrimeMode].IsHidden = true;
                    //Hide Prime method Only if the dest. liquid type is not supported by dispenser
                    if (task.OutputDeckGroup != null)
                    {
                        if (task.OutputDeckGroup.IsType("EPPENDORF"))
                            task.Variables[EnumVarName.PrimeMode].IsHidden = false;
                        else
                            task.Variables[EnumVarName.PrimeMode].Value = "NEVER";
                    }
                }
                // The generic adjustment for this BaseClass runs before the steps below, so the
                // visibility they set for anti-drip and wash variables is what remains.
                AdjustTask.Variables(task, task.BaseClass);

                // When AntiDripEnable exists it is always shown, and its volume and flow rate are
                // shown only while it is YES.
                if (task.Variables.Contains(EnumVarName.AntiDripEnable))
                {
                    task.Variables[EnumVarName.AntiDripEnable].IsHidden = false;
                    if (task.Variables[EnumVarName.AntiDripEnable].Value == "YES")
                    {
                        task.Variables[EnumVarName.AntiDripVol].IsHidden = false;
                        task.Variables[EnumVarName.AntiDripFlowrate].IsHidden = false;
                    }
                    else
                    {
                        task.Variables[EnumVarName.AntiDripVol].IsHidden = true;
                        task.Variables[EnumVarName.AntiDripFlowrate].IsHidden = true;
                    }

                }

                // RINSE NEEDLE is taken out of the wash port choices whenever it appears.
                if (task.Variables[EnumVarName.WashTo].Data.Contains("RINSE NEEDLE"))
                    task.Variables[EnumVarName.WashTo].Data.Remove("RINSE NEEDLE");

                // Wash variables are hidden for OFF and shown for any other value; this also sets
                // WasteTo, which the ON branch below may hide again.
                if (task.Variables.Contains(EnumVarName.WashType))
                {
                    HideWashVars(task, task.Variables[EnumVarName.WashType].Value == "OFF" ? true : false);
                }
                // The port lists are rebuilt only while wash is ON; with OFF they keep their
                // previous contents.
                if (task.Variables[EnumVarName.WashType].Value == "ON")
                {

                    if (task.Variables.Contains(EnumVarName.WashTo)) //Hide the WashWasteTo groups if wash group = WASH_STATION
                    {
                        // Example: with WashTo set to WASH STATION, WasteTo is hidden and its list
                        // left as is; with a deck group chosen, WasteTo shows and its list is
                        // refreshed next.
                        task.Variables[EnumVarName.WasteTo].IsHidden = task.Variables[EnumVarName.WashTo].Value == "WASH STATION" ? true : false;
                    }
                    if (task.Variables.Contains(EnumVarName.WasteTo) && !task.Variables[EnumVarName.WasteTo].IsHidden)
                    {
                        task.Variables[EnumVarName.WasteTo].ListData = @"WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "NIO_PORT", "NO_PORT"), null); ;
                    }
                    if (task.Variables.Contains(EnumVarName.WashTo) && !task.Variables[EnumVarName.WashTo].IsHidden)
                    {
                        // The wash port list is rebuilt from WASH STATION and the DNI_PORT groups that work with the
                        // task's tool, and the auxiliary (source) group is then removed from it.
                        List<string> deckGroups = CommandBase.GetDeckGroupListByTool(task.DeckGroups, task.ToolClassID);
                        task.Variables[EnumVarName.WashTo].ListData = @"WASH STATION|" + CommandBase.GetDeckGroupListByObjectType("DNI_PORT", deckGroups);
                        // Entries equal to the source group's short string are removed, so the
                        // source group cannot be chosen as the wash port.
                        if (task.AuxDeckGroup != null)
                            task.Variables[EnumVarName.WashTo].Data.RemoveAll(d => d == task.AuxDeckGroup.ToShortString());

                        // A saved choice missing from the rebuilt list, such as a port group
                        // removed from the deck, falls back to *; * itself is kept.
                        string s = task.Variables[EnumVarName.WashTo].Value;
                        if (!task.Variables[EnumVarName.WashTo].Data.Contains(s) && s != "*")
                            task.Variables[EnumVarName.WashTo].Value = "*";
                        // If no entries remain, the list data becomes a message telling the user
                        // to create a port group in Deck Display.
                        if (task.Variables[EnumVarName.WashTo].Data.Count == 0)
                            task.Variables[EnumVarName.WashTo].ListData = "//No compatible Probe Dispenser Port Group.\nGo to Deck Display to create one.";
                    }
                }

            }
            catch (Exception ex)
            {
                // Any exception during adjustment is reported through the task's Error method and
                // not rethrown, so the variables may be left partly adjusted.
                task.Error(ex.Message);
            }
        }

        /// <summary>
        /// Enable/Disable flag (IsHidden) for Tip Wash variables.
        /// </summary>
        /// <param name="task"></param>
        /// <param name="hide"></param>
        /// <returns></returns>
        static void HideWashVars(wfTaskBase task, bool hide)
        {
            // Sets one hidden flag on the nine wash-related variables and leaves WashType visible
            // so wash can be turned back on; each is looked up directly, so all nine must already
            // exist.
            task.Variables[EnumVarName.WashTo].IsHidden = hide;
            task.Variables[EnumVarName.WasteTo].IsHidden = hide;
            task.Variables[EnumVarName.WashVolume].IsHidden = hide;
            task.Variables[EnumVarName.WashAspirateFlowrate].IsHidden = hide;
            task.Variables[EnumVarName.WashAspirateSec].IsHidden = hide;
            task.Variables[EnumVarName.WashDispenseFlowrate].IsHidden = hide;
            task.Variables[EnumVarName.WashDispenseSec].IsHidden = hide;
            task.Variables[EnumVarName.WashCycles].IsHidden = hide;
            task.Variables[EnumVarName.RinseTime].IsHidden = hide;
        }

        #endregion
    }
}
