/*
 * Builds the shared settings and run-time steps used by the SPE tasks in this namespace. The Load
 * methods add grouped, user-editable variables to a task: tool wash, piercer wash and prime
 * settings. Each variable gets a range and a default, taken from the task's defaults, the tool
 * class or system settings. AdjustDispenseOptionsBySPENeedleLength then adds or removes the
 * wash-station choice in a dispense dropdown, based on the cartridge type or subtool length.
 * During a run, Wash, Prime, ParkSPSPECartridge and ManageDispenseSubTool read the active subtool
 * state in CommandBase and drive the wash, prime, XT dispenser or LH luer commands.
 */
namespace daltaRa.Tasks.SPSPE
{
    using System;
    using TelroLix.Core;
    using daltaRa.Accessories;
    using daltaRa.Database;
    using daltaRa.Data;
    using daltaRa.Tasks.Common;
			using daltaRa.Common;
			using static daltaRa.Common.ToolData;
			using daltaRa.Sampler;
			using daltaRa.Commands;
			using daltaRa.Tasks.SPE_Base;
			using daltaRa.Tasks.LH;
    using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    public static class SPSPE_Common
    {
        #region variables
        /// <summary>
        /// The VAR name pre dispense volume default.
        /// </summary>
        public static float PRE_DISPENSE_VOLUME_DEFAULT = 0;


        #endregion

        #region methods

        #region public methods
        /// <summary>
        /// The load task wash and rinse variables.
        /// </summary>
        /// <param name="task">
        /// The task.
        /// </param>
        public static void LoadTaskWashAndRinseVariables(wfTaskBase task)
        {
            // General Tool Wash Data
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_GROUP, EnumDataType.Group, "Tool Wash Settings",
                                                  EnumVarName.TOOL_WASH_METHOD, 4.0m));
            // The group entry above points to this variable and uses height 4.0; its member
            // variables use heights 4.1 to 4.4, which keeps them under that group.
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_METHOD,
                                                  EnumDataType.String,
                                                  "Tool Wash Method",
                                                  "AUTO|ALWAYS|NEVER",
                                                  "AUTO",
                                                  height: 4.1m));
            // The dropdown starts with two fixed choices, then the deck groups holding TUBE or
            // LI_PORT objects; withLogic marks it as a variable whose change triggers task logic.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_STATION,
                                                  EnumDataType.Dropdown,
                                                  "Wash tool using",
                                                  "WASH STATION|RINSE NEEDLE|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LI_PORT"), null, false),
                                                  "WASH STATION",
                                                  height: 4.1m,
                                                  withLogic: true));
            // Waste choices list the fixed waste station first, then deck groups of TUBE or
            // LO_PORT objects, so the wash waste can go to a tube or outlet port instead.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASTE_STATION,
                                                  EnumDataType.Dropdown,
                                                  "Wash waste to",
                                                  "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT"), null, false),
                                                  "WASTE STATION",
                                                  height: 4.1m,
                                                  withLogic: true));
            // Both rinse times are whole seconds in the range 0 to 360 and default to 0.
            task.Variables.Add(new wfTaskVariable(EnumVarName.NEEDLE_PRE_RINSE_TIME, EnumDataType.Integer, "Needle pre-rinse time in Wash Station", 0f, 360f, 0,
                height: 4.3m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.NEEDLE_RINSE_TIME, EnumDataType.Integer, "Needle Rinse Time", 0f, 360f, 0, "Sec",
                height: 4.3m));

            // The range is capped at the current task tool's maximum volume, and the default is
            // the integer value of the task's tool volume variable, so the default wash is one
            // full tool volume.
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_VOLUME,
                                                  EnumDataType.Number,
                                                  "Tool Wash Volume",
                                                  0,
                                                  CommandBase.TaskTool.ToolClass.MaxVolume,
                                                  task.ToolVariables[EnumVarName.TOOL_VOLUME].IntegerValue,
                                                  "µL",
                                                  height: 4.2m));
            // Min, max and default come from the task's "WashAspirateFlowrate" defaults, so the
            // allowed range follows the task defaults rather than fixed numbers.
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_ASPIRATE_FLOWRATE,
                                                  EnumDataType.Number,
                                                  "Tool Wash Aspirate Flowrate",
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MIN),
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MAX),
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.VALUE),
                                                  "µL/sec",
                                                  height: 4.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_ASPIRATE_PAUSE,
                                                  EnumDataType.Number,
                                                  "Wash Aspirate Pause",
                                                  task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.MIN),
                                                  task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.MAX),
                                                  task.DefaultSingle("WashAspiratePause"),
                                                  "Sec",
                                                  height: 4.4m));
            // The extra numeric argument sits before the label, unlike the neighbouring calls,
            // which selects a different wfTaskVariable constructor overload.
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_DISPENSE_FLOWRATE,
                                                  EnumDataType.Number,
                                                  1, // Must be greater than zero to prevent division by zero
                                                  "Tool Wash Dispense Flowrate",
                                                  task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.MIN),
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MAX),
                                                  task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.VALUE),
                                                  "µL/sec",
                                                  height: 4.4m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_DISPENSE_PAUSE,
                                                  EnumDataType.Number,
                                                  "Wash Dispense Pause",
                                                  task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.MIN),
                                                  task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.MAX),
                                                  task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.VALUE),
                                                  "Sec",
                                                  height: 4.4m));
            // Cycles are limited to 0 to 50; the default comes from the task's MaxTOOL_WASH_CYCLES
            // entry.
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_CYCLES,
                                                  EnumDataType.Integer,
                                                  "Tool Wash Cycles",
                                                  0,
                                                  50,
                                                  task.DefaultInt(EnumVarName.MaxTOOL_WASH_CYCLES),
                                                  string.Empty,
                                                  height: 4.2m));

        }

        /// <summary>
        /// The load task piercer wash variables.
        /// </summary>
        /// <param name="task">
        /// The task.
        /// </param>
        public static void LoadTaskPiercerWashVariables(wfTaskBase task)
        {
            // Piercer Wash Data (optional display)
            float maxDryVolume = CommandBase.TaskTool.ToolClass.MaxVolume * 3;
            if (maxDryVolume > 5000)
            {
                maxDryVolume = 5000;
            }

            // Aspirator, syringe injector and XT aspirator tools get none of the piercer
            // variables; every other tool type gets all four.
            switch (task.ToolType)
            {
                case EnumToolType.ASPIRATOR:
                case EnumToolType.SYRINGE_INJECTOR:
                case EnumToolType.XT_ASPIRATOR:
                    break;
                default:
                    // The YES/NO choice defaults to NO and has withLogic set, so changing it can
                    // trigger task logic.
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASH,
                                                          EnumDataType.String,
                                                          "Wash piercer after tool wash",
                                                          "YES|NO",
                                                          "NO",
                                                          height: 4.5m,
                                                          withLogic: true));
                    // The piercer wash volume may not exceed one tool volume, unlike the dry
                    // volume, which uses the larger clamped limit.
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASH_VOLUME,
                                                          EnumDataType.Number,
                                                          "Piercer wash volume",
                                                          0,
                                                          CommandBase.TaskTool.ToolClass.MaxVolume,
                                                          task.DefaultSingle("PiercerWashVolume", wfTaskBase.DefaultValue.VALUE),
                                                          "µL",
                                                          height: 4.5m));
                    // Piercer cycles use the same 0 to 50 range as the tool wash cycles; the
                    // default comes from the task's "PiercerWashCycles" value.
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASH_CYCLES, EnumDataType.Integer, "Piercer Wash Cycles", 0, 50, task.DefaultSingle("PiercerWashCycles", wfTaskBase.DefaultValue.VALUE),
                                                          height: 4.5m));
                    // maxDryVolume, computed above, is the upper bound here.
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_DRY_VOLUME,
                                                          EnumDataType.Number,
                                                          "Piercer air dry volume",
                                                          0,
                                                          maxDryVolume,
                                                          task.DefaultSingle("PiercerDryVolume", wfTaskBase.DefaultValue.VALUE),
                                                          "µL",
                                                          height: 4.5m));
                    break;
            }
        }

        /// <summary>
        /// The load task prime variables.
        /// </summary>
        /// <param name="task">
        /// The task.
        /// </param>
        public static void LoadTaskPrimeVariables(wfTaskBase task)
        {
            // Prime variables
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_GROUP, EnumDataType.Group, "Prime Settings",
                                                  EnumVarName.PRIME_TYPE, 5.0m));
            // Prime settings form their own group at height 5.0, with members at 5.1 and 5.2.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_TYPE,
                                                  EnumDataType.String,
                                                  "Prime Type",
                                                  "AUTO|ALWAYS|NEVER",
                                                  "AUTO",
                                                  height: 5.1m));
            // The method options come from wfTaskBase, with "TO TUBE" as the default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_METHOD,
                                                  EnumDataType.String,
                                                  "Prime Method",
                                                  wfTaskBase.GetDefaultPrimeMethodOptions(),
                                                  "TO TUBE",
                                                  height: 5.1m));

            string primeDest = "Dispense first Prime volume to";
            // The label for the destination depends on the Prime Method value just stored: with
            // "TO WASTE" the whole prime volume goes to the station, otherwise only the first
            // volume does.
            if (task.Variables[EnumVarName.PRIME_METHOD].Value == "TO WASTE")
            {
                primeDest = "Dispense Prime volume to";
            }

            // Destination choices are the waste station followed by deck groups of TUBE or LO_PORT
            // objects, the same list as the wash waste dropdown.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_TO_STATION,
                                                  EnumDataType.Dropdown,
                                                  primeDest,
                                                  "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT"), null, false),
                                                  "WASTE STATION",
                                                  height: 5.1m));
            // Prime volume ranges from 0 to one tool volume. Prime returns false without priming
            // when the run-time prime volume is 0 or less.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_VOLUME,
                                                  EnumDataType.Number,
                                                  "Prime Volume",
                                                  0,
                                                  CommandBase.TaskTool.ToolClass.MaxVolume,
                                                  task.DefaultSingle("PrimeVolume"),
                                                  "µL",
                                                  height: 5.2m));
            // Both prime flowrates have a fixed minimum of 1 µL/sec instead of a default-derived
            // minimum; their maximum and default come from the task defaults.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_ASPIRATE_FLOWRATE,
                                                  EnumDataType.Number,
                                                  "Prime Aspirate Flowrate",
                                                  1f,
                                                  task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.MAX),
                                                  task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.VALUE),
                                                  "µL/sec",
                                                  height: 5.2m));
            // Both prime pauses are fixed at 0 to 360 seconds.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_ASPIRATE_PAUSE,
                                                  EnumDataType.Number,
                                                  "Prime Aspirate Pause",
                                                  0,
                                                  360,
                                                  task.DefaultSingle("PrimeAspiratePause"),
                                                  "Sec",
                                                  height: 5.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_DISPENSE_FLOWRATE,
                                                  EnumDataType.Number,
                                                  "Prime Dispense Flowrate",
                                                  1f,
                                                  task.DefaultSingle("PrimeDispenseFlowrate", wfTaskBase.DefaultValue.MAX),
                                                  task.DefaultSingle("PrimeDispenseFlowrate"),
                                                  "µL/sec",
                                                  height: 5.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_DISPENSE_PAUSE,
                                                  EnumDataType.Number,
                                                  "Prime Dispense Pause",
                                                  0,
                                                  360,
                                                  task.DefaultInt("PrimeDispensePause"),
                                                  "Sec",
                                                  height: 5.2m));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_CYCLES,
                                                  EnumDataType.Integer,
                                                  "Prime Cycles",
                                                  0,
                                                  50,
                                                  task.DefaultInt("PrimeCycles"),
                                                  string.Empty,
                                                  height: 5.2m));
            // The refill cycle count is limited to 0 to 5, and its default is read from the system
            // setting "Intermediate_PrimeCycles". withLogic is set so a change can trigger task
            // logic.
            task.Variables.Add(new wfTaskVariable(EnumVarName.INTERMEDIATE_PRIME_CYCLES, EnumDataType.Integer, "Prime Cycles when re-filling",
                0, 5, (int)SysData.UofW.Settings.GetSingle("Intermediate_PrimeCycles").IntegerValue, height: 5.2m, withLogic: true));
        }

        /// <summary>
        /// Adjust Dispense options based on needle length
        /// </summary>
        /// <param name="task">the task to work with</param>
        /// <param name="variableName">Variable Name</param>
        /// <param name="washStationName">name of the wash station</param>
        public static void AdjustDispenseOptionsBySPENeedleLength(WFTaskBaseSPE task, EnumVarName variableName, string washStationName = "TO WASH STATION")
        {
            // Does nothing when the task lacks the named variable or has no SPE cartridge group,
            // because every check below needs both.
            if (!(task.Variables.Contains(variableName.ToString()) && null != task.SPECartridgeGroup))
            {
                return;
            }

            bool manualCartridgeTypeEntry = false;
            // The manual-entry mode stays off when the setting key is absent.
            if (SysData.UofW.Settings.Contains("UseManualSPECartridgeEntry"))
                manualCartridgeTypeEntry = SysData.UofW.Settings.GetSingle("UseManualSPECartridgeEntry").BoolValue;

            // In manual-entry mode the decision uses the cartridge type's wash-station permission;
            // otherwise it uses the subtool length. For example, a length of 80 removes the wash
            // option, while 79 or 0 keeps it.
            if (manualCartridgeTypeEntry ? CartridgeTypeInterferesWithDeckObjects(task) : (GetSubToolLength(task) > 79))
            {
                // Needle length exceeds the limit
                // Hide wash option
                task.Variables[variableName].Data.RemoveAll((dispenseOpt) => dispenseOpt == washStationName);
                // After removing the choice, a selected value that no longer exists in the list is
                // replaced with "*".
                if (task.Variables[variableName].Value == washStationName)
                {
                    // reset selected option to default
                    task.Variables[variableName].Value = "*";
                }
            }
            else
            {
                // Wash option not in the list?  Add it.
                if (!task.Variables[variableName].Data.Contains(washStationName))
                {
                    // The choice is inserted at index 0, so it reappears at the top of the list;
                    // the Contains check stops it from being added twice on repeated calls.
                    task.Variables[variableName].Data.Insert(0, washStationName);
                }
            }
        }
        /// <summary>
        /// Only the first deck object's cartridge type is checked. A type id of -1 counts as no
        /// interference, so the wash option is kept.
        /// </summary>
        private static bool CartridgeTypeInterferesWithDeckObjects(WFTaskBaseSPE task)
        {
            if (task.SPECartridgeGroup.DeckObjects[0].CartridgeTypeId == -1) //Cartridge Type was already -1...
                return false;
            // A new CartridgeTypes instance is built on each call to ask whether this type may use
            // the wash station; a disallowed type returns true and hides the option.
            CartridgeTypes ct = new CartridgeTypes();
            return !ct.IsAllowedToUseWashStation(task.SPECartridgeGroup.DeckObjects[0].CartridgeTypeId);
        }
        /// <summary>
        /// The current deck object's own length wins when positive. Otherwise the length of the
        /// subtool class installed in the current rack is used, and it stays 0 when neither is set.
        /// </summary>
        private static float GetSubToolLength(WFTaskBaseSPE task)
        {
            //
            // Check the current object for Length data then check the subtool to determine the length
            //
            float subToolLength = 0;
            if (task.SPECartridgeGroup.CurrentDeckObj.ObjLength > 0)
            {
                subToolLength = task.SPECartridgeGroup.CurrentDeckObj.ObjLength;
            }
            else if (task.SPECartridgeGroup.CurrentRack.InstalledSubTool != string.Empty)
            {
                subToolLength = SysData.UofW.SubToolClasses.GetSingle(task.SPECartridgeGroup.CurrentRack.InstalledSubTool).SubToolLength;
            }
            return subToolLength;
        }

        /// <summary>
        /// Attempts to park the dispense subtool within the task.
        /// The SPE cartridge is disengaged from the dispenser on an XT tool, otherwise LH will put the SPE back in the rack.
        /// </summary>
        /// <param name="task"></param>
        public static CompletionCode ParkSPSPECartridge(WFTaskBaseSPE task)
        {
            // Outside the NORMAL_PIXL and PIXL_PRIME_TEST process modes nothing is moved and
            // SUCCESS is returned, so callers in other modes are not stopped by the checks below.
            if (CommandBase.ProcessMode != EnumProcessMode.NORMAL_PIXL && CommandBase.ProcessMode != EnumProcessMode.PIXL_PRIME_TEST)
            {
                return CompletionCode.SUCCESS;
            }

            //put subtool back
            if (CommandBase.ActiveInfo_SubToolClassID != "0000")
            {
                // Only the task's dispense subtool may be parked here; any other attached subtool
                // throws instead of being returned to a rack.
                if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Dispense)
                {
                    // On an XT SPE cartridge tool the cartridge is disengaged from the dispenser;
                    // on other tools the LH luer puts it back in its rack.
                    if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
                    {
                        XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
                    }
                    else
                    {
                        LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
                    }
                }
                else
                {
                    // Whenever the method returns, it returns SUCCESS; every failure is reported
                    // by throwing.
                    throw new Exception("Error while trying to park the subtool. There is an unexpected subtool attached to the tool.");
                }
                
            }
            else
            {
                // Per this message, a subtool class id of "0000" means no subtool is attached, so
                // parking with nothing attached counts as an error.
                throw new Exception("Error while trying to park the subtool. No subtool attached to park.");
            }
            return CompletionCode.SUCCESS;
        }

        /// <summary>
        /// Performs Tool Wash (only when needed) or Needle Rinse in needed.
        /// </summary>
        /// <param name="task"></param>
        public static void Wash(WFTaskBaseSPE task)
        {
            // The first call only asks for wash status. Any result other than SUCCESS means no
            // wash is due, and the method returns without washing or raising an error.
            if (WashCommands.Instance.WashController(EnumToolWash.WASH_NOW, task.AuxDeckGroup, GetWashStatusOnly: true) != CompletionCode.SUCCESS)
            {
                return;
            }

            // The second call does the actual wash; a failure here throws instead of returning.
            if (WashCommands.Instance.WashController(EnumToolWash.WASH_NOW, task.AuxDeckGroup) != CompletionCode.SUCCESS)
            {
                throw new Exception("Error while trying to wash the tool.");
            }
        }

        /// <summary>
        /// Performs priming
        /// </summary>
        /// <param name="task"></param>
        /// <param name="refillingSyringe"></param>
        /// <param name="getPrimeStatusOnly"></param>
        /// <returns></returns>
        public static bool Prime(WFTaskBaseSPE task, bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            // A prime volume of 0 or less skips priming and returns false without calling the
            // prime controller.
            if (CommandBase.taskVariables.PrimeVolume <= 0)
            {
                return false;
            }

            // The prime goes to CommandBase.PrimeTo_DeckGroup; refillingSyringe is passed through
            // to the controller.
            if (PrimeCommands.Instance.PrimeController(refillingSyringe, task.AuxDeckGroup, CommandBase.PrimeTo_DeckGroup, getPrimeStatusOnly) != CompletionCode.SUCCESS)
            {
                // When only status is asked for, a non-SUCCESS result returns false; during a real
                // prime the same result throws. A true return means the controller reported
                // SUCCESS.
                if (getPrimeStatusOnly)
                {
                    return false;
                }
                else
                {
                    throw new Exception("Error while trying to prime the tool.");
                }
            }
            return true;
        }

        /// <summary>
        /// Controls the "selection" of next position (needle probing or tube probing) and 
        /// attaches necessary subtool (dispense or aspirate). Will attempt to put current 
        /// subtool back before doing that if needed.
        /// </summary>
        /// <param name="task"></param>
        /// <param name="dispenseOption"></param>
        public static void ManageDispenseSubTool(WFTaskBaseSPE task, string dispenseOption)
        {
            //put subtool back
            if (CommandBase.ActiveInfo_SubToolClassID != "0000")
            {
                // With the aspiration subtool attached, the needle is parked at the station named
                // by the text before the first ':' in Rack_Info.AccNeedleStation.
                if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Aspirate)
                {
                    Ac_ASPNeedle.AccCommand(null, "ParkAspirationNeedle", Rack_Info.AccNeedleStation.Split(':')[0]);
                }
                else if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Dispense)
                {
                    // With the dispense subtool attached, the cartridge is released when the group
                    // may move to a next object, or when the choice is IN RACK and the current
                    // object is not marked INSTALLED.
                    if (task.SPECartridgeGroup.AllowSetNextObject)
                    {
                        if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
                        {
                            XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
                        }
                        else
                        {
                            LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
                        }
                    }
                    else if (dispenseOption == "IN RACK" && task.SPECartridgeGroup.DeckObjects[task.SPECartridgeGroup.CurrentObjIndex].SubToolStatus != SubToolStatus.INSTALLED)
                    {
                        if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
                        {
                            XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
                        }
                        else
                        {
                            LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
                        }
                    }
                    else
                    {
                        // In every other case the attached dispense subtool stays in use and the
                        // method ends here, with no move, touch-off or engage.
                        return;
                    }
                }
                else
                {
                    // Any attached subtool that is neither the aspirate nor the dispense subtool
                    // stops the step, and the message lists the attached id and both expected ids.
                    throw new Exception(string.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtools ID are: {1} or {2}",
                                                     CommandBase.ActiveInfo_SubToolClassID,
                                                     task.SubtoolClassID_Aspirate,
                                                     task.SubtoolClassID_Dispense));
                }
            }

            // Groups that may advance look at the next found object; groups that may not advance
            // go back to the current object.
            if (task.SPECartridgeGroup.AllowSetNextObject)
            {
                // The next index is looked up starting from the current object index; the same
                // index is then used to check that object's found state and height.
                int next = TubeCommands.Instance.GetNextFoundIndex(task.SPECartridgeGroup, task.SPECartridgeGroup.CurrentObjIndex);

                // Non-touched off pipette tip after next object and module loop will be bad! Only touch off needle if next obj height is not known.
                if (task.SPECartridgeGroup.DeckObjects[next].ObjFound != wfObj.EnumObjFound.YES ||
                    task.SPECartridgeGroup.DeckObjects[next].ObjHeight < 0)
                {
                    // A touch-off run is done when the next object is not known to be found or its
                    // height is negative, so the cartridge height is measured instead of assumed.
                    task.PerformWorkflowRunCartridgeTouchOff(task.SPECartridgeGroup);
                }
                else//need to go to the needle or tube in the deck group
                {
                    // With a found object of known height, the group just moves to the next object
                    // without probing.
                    TubeCommands.Instance.GotoNextObject(task.SPECartridgeGroup);
                }
            }
            else
            {
                // Without advancing, the group returns to its current object, passing true to
                // GotoCurrentObject.
                TubeCommands.Instance.GotoCurrentObject(task.SPECartridgeGroup, true);
            }

            //
            // Auto select will set the current object to a new tube which would throw us off
            // on the touch off assessment so the base name should only be used in SPE Dry which does not have
            // auto select enabled and therefore would not change the CurrentObjected (i.e. no risk of pipette tip 
            // being in the wrong place).
                //
            if (task.BaseName == "spSPE Dry")
            {
                // For "spSPE Dry" the current object, already set by the moves above, is checked
                // again, and a touch-off runs when its found state or height is not known.
                int objIndex = task.SPECartridgeGroup.CurrentObjIndex;
                if (task.SPECartridgeGroup.DeckObjects[objIndex].ObjFound != wfObj.EnumObjFound.YES ||
                    task.SPECartridgeGroup.DeckObjects[objIndex].ObjHeight < 0)
                {
                    task.PerformWorkflowRunCartridgeTouchOff(task.SPECartridgeGroup);
                }
                
            }

            if (dispenseOption == "IN RACK")
            {
                // needleFound is passed by reference to both engage calls, but its value is not
                // read afterwards in this method.
                float needleFound = 0;
                // The IN RACK choice engages the cartridge where it sits: through the XT dispenser
                // luer on XT SPE cartridge tools, or through the LH luer otherwise.
                if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
                {
                    XT_Dispenser.Instance.EngageSPECartridge_XT_DispenserLuer(task.SPECartridgeGroup, ref needleFound);
                }
                else
                {
                    LH_Luer.Instance.EngageSPECartridge(task.SPECartridgeGroup, ref needleFound);
                }
            }
            else
            {
                //tube has already been touched off so no more problem so just pickupSPE that tube
                if (LH_Luer.Instance.PickupSPE(task.SPECartridgeGroup) == CompletionCode.MTP_SPE_ERROR_NEEDLE_NOT_FOUND)
                {
                    // The message names the subtool by the description of the active subtool class
                    // id.
                    string subToolName = AppGlobals.GetSubToolDescription(CommandBase.ActiveInfo_SubToolClassID);
                    // StoppedException is used here instead of the plain Exception thrown
                    // elsewhere in this class.
                    throw new StoppedException("Needle Tip Touch Off Probe error. " + subToolName + " needle tip not detected.");
                }
            }
        }


        #endregion

        #endregion
    }
}
