/*
 * Defines the editable task settings for SPE workflow tasks and carries out the wash, prime and
 * subtool steps those tasks run. The Load methods add settings to task.Variables in wash, rinse,
 * piercer and prime groups. Each setting has a data type, a title, an option string or numeric
 * range, a default and a decimal group value: 4.x for washing and 5.x for priming. The runtime
 * helpers read shared static state in CommandBase, such as TaskTool, ProcessMode,
 * ActiveInfo_SubToolClassID and taskVariables. They hand the hardware work to singleton command
 * objects: LH_SPEed, LH_Luer, XT_Dispenser, WashCommands, PrimeCommands and TubeCommands. Failures
 * either come back as a CompletionCode, end the method early, or are thrown as exceptions,
 * depending on the method.
 */
using System;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.SPE_Base;

using TelroLix.Core;

using daltaRa.Sampler;
using daltaRa.Accessories;
using daltaRa.Database;
using CompCode = daltaRa.Common.CompletionCode;

namespace daltaRa.Tasks.SPEed.Common
{
    /// <summary>
    /// Holds no state of its own; every helper works only through the passed task and the static
    /// CommandBase members, so call order between helpers matters only through that shared state.
    /// </summary>
    public static class SPEmx_Common
    {
        /// <summary>
        /// Adds the tool wash settings only when the current task tool's WashType is Tool; for any
        /// other wash type the task's variable list is left unchanged. The caller must have filled
        /// task.ToolVariables with ToolSize first, because the wash volume default is read from it
        /// by key.
        /// </summary>
        public static void LoadTaskWashVariables(WFTaskBaseSPE task)
        {
            if (CommandBase.TaskTool.WashType == EnumWashType.Tool)
            {
                // The header entry is passed EnumVarName.WashType, the key of the first setting
                // added beneath it, and uses the whole group value 4.0 while its members use 4.1
                // and 4.2.
                task.Variables.Add(new wfTaskVariable(EnumVarName.header_washing,
                                                       EnumDataType.Header,
                                                       "Tool Wash Settings",
                                                       EnumVarName.WashType,
                                                       4.0M));
                // Options are one pipe-separated string. The default here is "ALWAYS", whereas
                // LoadTaskWashAndRinseVariables defaults the same setting to "AUTO".
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashType,
                                                       EnumDataType.STRING,
                                                       "Tool Wash mode", "AUTO|ALWAYS|NEVER",
                                                       "ALWAYS",
                                                       string.Empty,
                                                       4.1M));
                // The option list joins the fixed entry "WASH STATION" with the deck groups whose
                // object type is SI_PORT or SIO_PORT. The default is that fixed first entry, so it
                // is offered whatever the deck holds.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashStation,
                                                       EnumDataType.DECK_STRING,
                                                       "Tool Wash Source",
                                                       "WASH STATION" + "|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("SI_PORT", "SIO_PORT"), null, false),
                                                        "WASH STATION",
                                                        string.Empty,
                                                        4.1M));
                // The waste choices use the output port types SO_PORT or SIO_PORT, matching the
                // input types used for the wash source. Unlike the wash source, this setting is
                // created with withLogic set to true.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WasteStation,
                                                       EnumDataType.DECK_STRING,
                                                       "Wash waste to",
                                                        "WASTE STATION" + "|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("SO_PORT", "SIO_PORT"), null, false),
                                                        "WASTE STATION",
                                                        string.Empty,
                                                        4.1M,
                                                        withLogic: true));
                // The range runs from 0 to the tool class MaxVolume, and the default is the tool
                // size as a single; for example, a tool size of 100 gives a default wash of 100
                // µL.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashVolume,
                                                       EnumDataType.SINGLE,
                                                       "Tool Wash Volume",
                                                    0, CommandBase.TaskTool.ToolClass.MaxVolume,
                                                       task.ToolVariables[EnumVarName.ToolSize].SingleValue,
                                                       "µL", 4.2M));
                // The three DefaultSingle lookups fill the same three numeric argument positions
                // that WashVolume fills with 0, the maximum and the default. The third call omits
                // the mode argument, while the dispense pause below names UseDefaultValue.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashAspiratePause,
                                                       EnumDataType.SINGLE,
                                                       "Wash Aspirate Pause",
                                                       task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.UseSystemDefault),
                                                       task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.UsePrevValue),
                                                       task.DefaultSingle("WashAspiratePause"),
                                                       "Sec", 4.2M));
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashDispensePause,
                                                       EnumDataType.SINGLE,
                                                       "Wash Dispense Pause",
                                                       task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.UseSystemDefault),
                                                       task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.UsePrevValue),
                                                       task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.UseDefaultValue),
                                                       "Sec", 4.2M));
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashAspirateFlowrate,                                                       EnumDataType.SINGLE,
                                                       "Tool Wash Aspirate Flowrate",
                                                       task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.UseSystemDefault),
                                                       task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.UsePrevValue),
                                                       task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.UseDefaultValue),
                                                       "µL/sec", 4.2M));
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashDispenseFlowrate,
                                                       EnumDataType.SINGLE,
                                                       "Tool Wash Dispense Flowrate",
                                                       task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.UseSystemDefault),
                                                       task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.UsePrevValue),
                                                       task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.UseDefaultValue),
                                                       "µL/sec", 4.2M));
                // The cycle count is limited to 0 to 50. Its default is looked up under
                // ToolWashCycles, a different key from the WashCycles name the setting is stored
                // under.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WashCycles,
                                                       EnumDataType.INTEGER,
                                                       "Tool Wash Cycles",
                                                        0,50,
                                                        task.DefaultInt(EnumVarName.ToolWashCycles),
                                                        string.Empty, 4.2M));
            }

        }

        /// <summary>
        /// Adds the full wash-and-rinse group without checking the tool's wash type, unlike
        /// LoadTaskWashVariables, and accepts any wfTaskBase. The same precondition on
        /// ToolVariables holding ToolSize applies.
        /// </summary>
        public static void LoadTaskWashAndRinseVariables(wfTaskBase task)
        {
            task.Variables.Add(new wfTaskVariable(EnumVarName.header_washing,
                                                   EnumDataType.Header,
                                                   "Tool Wash Settings",
                                                   EnumVarName.WashType,
                                                   4.0M));
            // The wash method defaults to "AUTO" here, so the same WashType key can start with a
            // different value depending on which loader the task calls.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashType,
                                                   EnumDataType.STRING,
                                                   "Tool Wash Method",
                                                        "AUTO|ALWAYS|NEVER",
                                                   "AUTO",
                                                   string.Empty,
                                                   4.1M));
            // The option string is built in three parts: "WASH STATION", "RINSE NEEDLE", then deck
            // groups of type TUBE or LI_PORT. This lets a tube or liquid-in port serve as the wash
            // source. The default stays "WASH STATION".
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashStation,
                                                   EnumDataType.DECK_STRING,
                                                   "Wash tool using",
                                                        "WASH STATION|RINSE NEEDLE|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LI_PORT"), null, false),
                                                        "WASH STATION",
                                                        string.Empty,
                                                        4.1M,
                                                        withLogic: true));
            // The waste choices are "WASTE STATION" plus deck groups of type TUBE or LO_PORT,
            // mirroring the TUBE and LI_PORT sources above.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WasteStation,
                                                   EnumDataType.DECK_STRING,
                                                   "Wash waste to",
                                                    "WASTE STATION" + "|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT"), null, false),
                                                    "WASTE STATION",
                                                    string.Empty,
                                                    4.1M,
                                                        withLogic: true));
            // Both needle rinse times are integers from 0 to 360 with a default of 0. They share
            // their own group value 4.3; only the rinse time carries the "Sec" unit.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashPreRinseNeedleTime,
                                                       EnumDataType.INTEGER,
                                                       "Needle pre-rinse time in Wash Station",
                                                       0, 360,
                                                       0,
                                                       string.Empty,
                                                       4.3M));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashRinseNeedleTime,
                                                       EnumDataType.INTEGER,
                                                       "Needle Rinse Time",
                                                       0, 360,
                                                       0,
                                                       "Sec",
                                                       4.3M));
            // The default comes from the tool size's IntegerValue, whereas LoadTaskWashVariables
            // reads SingleValue for the same setting.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashVolume,
                                                   EnumDataType.SINGLE,
                                                   "Tool Wash Volume",
                                                   0, CommandBase.TaskTool.ToolClass.MaxVolume,
                                                   task.ToolVariables[EnumVarName.ToolSize].IntegerValue,
                                                   "µL", 4.2M));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashAspirateFlowrate,
                                                   EnumDataType.SINGLE,
                                                   "Tool Wash Aspirate Flowrate",
                                                   task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.UseSystemDefault),
                                                   task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.UsePrevValue),
                                                   task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.UseDefaultValue),
                                                   "µL/sec", 4.2M));
            // The aspirate pause and the dispense settings below use group value 4.4, placing them
            // after the 4.3 rinse times. The aspirate flow rate and cycles stay at 4.2.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashAspiratePause,
                                                   EnumDataType.SINGLE,
                                                   "Wash Aspirate Pause",
                                                   task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.UseSystemDefault),
                                                   task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.UsePrevValue),
                                                   task.DefaultSingle("WashAspiratePause"),
                                                   "Sec", 4.4M));
            // An extra argument of 1 comes before the title here, so this call passes a different
            // argument list from the WashAspirateFlowrate call above.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashDispenseFlowrate,
                                                   EnumDataType.SINGLE, 1,
                                                   "Tool Wash Dispense Flowrate",
                                                   task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.UseSystemDefault),
                                                   task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.UsePrevValue),
                                                   task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.UseDefaultValue),
                                                   "µL/sec", 4.4M));
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashDispensePause,
                                                   EnumDataType.SINGLE,
                                                   "Wash Dispense Pause",
                                                   task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.UseSystemDefault),
                                                   task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.UsePrevValue),
                                                   task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.UseDefaultValue),
                                                   "Sec", 4.4M));
            // The cycle count is 0 to 50, with its default under the ToolWashCycles key, the same
            // as in LoadTaskWashVariables.
            task.Variables.Add(new wfTaskVariable(EnumVarName.WashCycles,
                                                   EnumDataType.INTEGER,
                                                   "Tool Wash Cycles",
                                                    0, 50,
                                                    task.DefaultInt(EnumVarName.ToolWashCycles),
                                                    string.Empty, 4.2M));



        }
        /// <summary>
        /// Adds four piercer wash settings for every tool type except WelLabOutlet, WelLabInlet and
        /// VistaGuardOutlet, which get none.
        /// </summary>
        public static void LoadTaskPiercerWashVariables(wfTaskBase task)
        {
	        // The upper limit for the air dry volume is three times the tool's MaxVolume, capped
	        // at 5000. A MaxVolume of 1000 gives 3000, while 2500 gives 7500, which is cut to
	        // 5000. It is computed before the tool type check, so TaskTool.ToolClass must be set
	        // even for the excluded types.
	        float MaxDry = CommandBase.TaskTool.ToolClass.MaxVolume * 3;
	        if(MaxDry > 5000)
	        {
		        MaxDry = 5000;
	        }
            switch (task.ToolType)
            {
                // These three cases fall through to a single break, so those tools add no piercer
                // settings at all.
                case ToolData.EnumToolType.WelLabOutlet:
                case ToolData.EnumToolType.WelLabInlet:
                case ToolData.EnumToolType.VistaGuardOutlet:
                  break;
                default:
                    // The piercer wash choice defaults to "NO" and is created with withLogic set
                    // to true. All four piercer settings share group value 4.5.
                    task.Variables.Add(new wfTaskVariable(EnumVarName.WashPiercer,
                                                           EnumDataType.STRING,
                                                           "Wash piercer after tool wash", "YES|NO",
                                                           "NO",
                                                           string.Empty,
                                                           4.5M,
                                                           withLogic: true));
                    task.Variables.Add(new wfTaskVariable(EnumVarName.WashPiercerVolume,
                                                           EnumDataType.SINGLE,
                                                           "Piercer wash volume",
                                                           0, CommandBase.TaskTool.ToolClass.MaxVolume,
                                                           task.DefaultSingle("PiercerWashVolume", wfTaskBase.DefaultValue.UseDefaultValue),
                                                           "µL", 4.5M));
                    // This setting is typed INTEGER, but its default is read with DefaultSingle
                    // under the "PiercerWashCycles" key.
                    task.Variables.Add(new wfTaskVariable(EnumVarName.WashPiercerCycles,
                                                           EnumDataType.INTEGER,
                                                           "Piercer Wash Cycles",
                                                            0, 50,
                                                           task.DefaultSingle("PiercerWashCycles", wfTaskBase.DefaultValue.UseDefaultValue),
                                                            string.Empty,
                                                            4.5M));
                    // Unlike the piercer wash volume, which is capped at MaxVolume, the air dry
                    // volume is limited by the scaled MaxDry.
                    task.Variables.Add(new wfTaskVariable(EnumVarName.WashPiercerAirDryVolume,
                                                           EnumDataType.SINGLE,
                                                           "Piercer air dry volume",
                                                           0, MaxDry,
                                                           task.DefaultSingle("PiercerDryVolume", wfTaskBase.DefaultValue.UseDefaultValue),
                                                           "µL", 4.5M));
                    break;
            }
        }

        /// <summary>
        /// Adds the prime settings under group 5.x. The order of the Add calls matters here: the
        /// prime method must be added before the prime station, because the station's title is
        /// chosen from the method's value.
        /// </summary>
        public static void LoadTaskPrimeVariables(wfTaskBase task)
        {
            task.Variables.Add(new wfTaskVariable(EnumVarName.header_priming,
                                                   EnumDataType.Header,
                                                   "Prime Settings",
                                                   EnumVarName.PrimeType,
                                                   5.0M));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeType,
                                                    EnumDataType.STRING,
                                                    "Prime Type", "AUTO|ALWAYS|NEVER",
                                                    "AUTO",
                                                    string.Empty,
                                                    5.1M));

            // The method options come from wfTaskBase.GetDefaultPrimeMethodOptions called with an
            // empty string, and the default is "TO TUBE".
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeMethodSelection,
                                                   EnumDataType.STRING,
                                                   "Prime Method",
                                                   wfTaskBase.GetDefaultPrimeMethodOptions(""),
                                                   "TO TUBE",
                                                   string.Empty, 5.1M));
            // The title is fixed once, when this method runs, from the value the method setting
            // then holds. Only "TO WASTE" selects the single-volume wording; any other value,
            // including the "TO TUBE" default, keeps the "first Prime volume" wording.
            string primeStation_Title = "Dispense first Prime volume to";
            if (task.Variables[EnumVarName.PrimeMethodSelection].Value == "TO WASTE")
                primeStation_Title = "Dispense Prime volume to";
            // The prime destination offers "WASTE STATION" plus deck groups of type TUBE or
            // LO_PORT, the same set used for wash waste in LoadTaskWashAndRinseVariables.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeStation,
                                                   EnumDataType.DECK_STRING,
                                                   primeStation_Title,
                                                    "WASTE STATION" + "|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT"), null, false),
                                                    "WASTE STATION",
                                                    string.Empty,
                                                    5.1M));
            // The prime volume ranges from 0 to the tool class MaxVolume.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeVolume,
                                                   EnumDataType.SINGLE,
                                                   "Prime Volume",
                                                   0, CommandBase.TaskTool.ToolClass.MaxVolume,
                                                   task.DefaultSingle("PrimeVolume"),
                                                   "µL", 5.2M));
            // The flow rate settings pass a literal 1 first, then the previous-value and
            // default-value lookups, rather than the system-default lookup the wash flow rates
            // use.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeAspirateFlowrate,
                                                   EnumDataType.SINGLE,
                                                   "Prime Aspirate Flowrate",
                                                   1,
                                                   task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.UsePrevValue),
                                                   task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.UseDefaultValue),
                                                   "µL/sec", 5.2M));
            // This pause and the dispense pause below are stored under the plain AspiratePause and
            // DispensePause keys, not under prime-prefixed names. Their defaults are read under
            // "PrimeAspiratePause" and "PrimeDispensePause".
            task.Variables.Add(new wfTaskVariable(EnumVarName.AspiratePause,
                                                   EnumDataType.SINGLE,
                                                   "Prime Aspirate Pause",
                                                   0,360,
                                                   task.DefaultSingle("PrimeAspiratePause"),
                                                   "Sec", 5.2M));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeDispenseFlowrate,
                                                   EnumDataType.SINGLE,
                                                   "Prime Dispense Flowrate",
                                                   1,
                                                   task.DefaultSingle("PrimeDispenseFlowrate", wfTaskBase.DefaultValue.UsePrevValue),
                                                   task.DefaultSingle("PrimeDispenseFlowrate"),
                                                   "µL/sec", 5.2M));
            // The setting is typed SINGLE, but its default is read with DefaultInt.
            task.Variables.Add(new wfTaskVariable(EnumVarName.DispensePause,
                                                   EnumDataType.SINGLE,
                                                   "Prime Dispense Pause",
                                                   0, 360,
                                                   task.DefaultInt("PrimeDispensePause"),
                                                   "Sec", 5.2M));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeCycles,
                                                   EnumDataType.INTEGER,
                                                   "Prime Cycles",
                                                   0, 50,
                                                   task.DefaultInt("PrimeCycles"),
                                                   string.Empty, 5.2M));
            // Refill prime cycles are limited to 0 to 5. Their default comes from the system
            // setting "Intermediate_PrimeCycles" in SysData rather than from a task default, and
            // the setting is created with withLogic set to true.
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeCyclesRefill,
                                                   EnumDataType.INTEGER,
                                                   "Prime Cycles when re-filling",
                                                   0, 5,
                                                   SysData.UofW.Settings.GetSingle("Intermediate_PrimeCycles").IntegerValue,
                                                   string.Empty, 5.2M,
                                                        withLogic: true));
        }

        /// <summary>
        /// Returns Success at once, doing nothing, unless ProcessMode is RUN or SIMULATE_AND_RUN.
        /// Otherwise an accessory group is disconnected from its port and Success is returned,
        /// while a rack group is handed to LH_SPEed and that call's code is returned.
        /// </summary>
        public static CompletionCode ReplaceSPEed(wfDeckGroup sg)
        {
            CompletionCode compCode = CompletionCode.Success;
            if (CommandBase.ProcessMode != EnumProcessMode.SIMULATE_AND_RUN &&
                CommandBase.ProcessMode != EnumProcessMode.RUN)
            {
                return CompletionCode.Success;
            }
            if (sg.IsAccessory)
            {
                PortsCommands.Instance.DisconnectFromPort(sg);
            }
            else
            {
                compCode = LH_SPEed.Instance.ReplaceSPEedInRack(sg);
            }
            return compCode;
        }

        /// <summary>
        /// Gets the aspiration subtool ready before a wash. If no subtool is attached, marked by
        /// class ID "0000", it picks up the aspiration needle only for the SPEmxWashNeedle wash
        /// group with aspirate ID "0702", and returns in every other case. Any attached subtool
        /// other than the task's aspirate subtool throws.
        /// </summary>
        public static void ManageWashSubTool(WFTaskBaseSPE task)
        {
            if (CommandBase.ActiveInfo_SubToolClassID == "0000") // No Tool Inserted 
            {
                if (task.WashGroup == EnumGroupType.SPEmxWashNeedle &&
                    task.SubtoolClassID_Aspirate == "0702")
                {
                    // The active subtool ID is read again by the check below, so this pickup must
                    // leave it equal to SubtoolClassID_Aspirate; otherwise the method goes on to
                    // throw.
                    LH_SPEed.Instance.PickupAspirationNeedle(task.SPEmxAspirationNeedleGroup, true);
                }
                else
                {
                    return;
                }
            }
            if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Aspirate)
            {
                // The cartridge goes back to the rack only when the cartridge group allows moving
                // to a next object; otherwise the method returns with the subtool still attached.
                if (task.SPECartridgeGroup.AllowSetNextObject)
                {
                    if (CommandBase.NeedleInserted)
                    {
                        // When the needle is inserted, it is disconnected from the auxiliary deck
                        // group before the cartridge is returned to the rack.
                        TubeCommands.Instance.DisconnectFromObject(task.AuxDeckGroup);
                    }
                    LH_SPEed.Instance.ReplaceSPEedInRack(task.SPECartridgeGroup);
                }
                return;
            }
            else
            {
                throw new Exception("Unexpected subtool attached (subtool ID: " + CommandBase.ActiveInfo_SubToolClassID +
                    "). The expected subtool ID is: " + task.SubtoolClassID_Aspirate);
            }
        }

		/// <summary>
		/// Passes the cartridge group, the dispense subtool ID and the option straight to LH_SPEed,
		/// which does all the work.
		/// </summary>
		public static void ManageDispenseSubTool(WFTaskBaseSPE task, string dispenseOption)
		{
			LH_SPEed.Instance.ManageDispenseSubTool(task.SPECartridgeGroup, task.SubtoolClassID_Dispense, dispenseOption);
		}

        /// <summary>
        /// Washes the tool only when no subtool class is active. If the first wash call fails, the
        /// method returns quietly, skipping the move to safety. If the second call, made with the
        /// flag arguments false, true, false, fails, it throws.
        /// </summary>
        public static void Wash_SPEed(WFTaskBaseSPE task)
        {
			if (CommandBase.ActiveSubToolClass == null)
			{
				if (WashCommands.Instance.WashController(ToolData.EnumToolWash.Tool, task.AuxDeckGroup) != CompletionCode.Success) return;
				if (WashCommands.Instance.WashController(ToolData.EnumToolWash.Tool, task.AuxDeckGroup, false, true, false) != CompletionCode.Success)
				{
					throw new Exception("Error while trying to wash the tool.");
				}
			}

            // This runs after both washes succeed, or straight away when a subtool is attached.
            ToolCommands.Instance.MoveFootToSafety();
        }

        /// <summary>
        /// Works out the subtool length in order of preference: first the current deck object's
        /// ObjLength when it is positive, then the SubToolLength of the subtool class installed in
        /// the current rack, and otherwise 0. For example, an object length of 0 with an installed
        /// subtool name gives that class's length.
        /// </summary>
        private static float GetSubToolLength(WFTaskBaseSPE task)
        {
            float subToolLength = 0;
            if (task.SPECartridgeGroup.CurrentDeckObj.ObjLength > 0)
            {
                subToolLength = task.SPECartridgeGroup.CurrentDeckObj.ObjLength;
            }
            else if (task.SPECartridgeGroup.CurrentRack.InstalledSubTool != string.Empty)
            {
                subToolLength = SysData.UofW.SubToolClasses.GetSingle(
                    task.SPECartridgeGroup.CurrentRack.InstalledSubTool).SubToolLength;
            }
            return subToolLength;
        }

        /// <summary>
        /// Runs the same two-step tool wash as Wash_SPEed, but without checking for an active
        /// subtool and without moving the foot to safety afterwards.
        /// </summary>
        public static void Wash(WFTaskBaseSPE task, string SubtoolClassID_Aspirate)
        {
            if (WashCommands.Instance.WashController(ToolData.EnumToolWash.Tool, task.AuxDeckGroup) != CompletionCode.Success) return;
            if (WashCommands.Instance.WashController(ToolData.EnumToolWash.Tool, task.AuxDeckGroup, false, true, false) != CompletionCode.Success)
            {
                throw new Exception("Error while trying to wash the tool.");
            }
        }

        /// <summary>
        /// Returns TRUE if the Prime routine was run
        /// </summary>
        public static bool Prime(WFTaskBaseSPE task, bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            // Returns true only when the prime controller ran and reported Success.
            bool primed = false;
            // Priming is skipped when the task's PrimeVolume is 0 or less, and false is returned
            // without calling the controller. With a positive volume, a failure returns false when
            // only the status was requested and throws otherwise.
            if (CommandBase.taskVariables.PrimeVolume > 0)
            {
                if (PrimeCommands.Instance.PrimeController(refillingSyringe, task.AuxDeckGroup, CommandBase.PrimeTo_DeckGroup,
                                                        getPrimeStatusOnly) != CompletionCode.Success)
                {
                    if (getPrimeStatusOnly) return false;
                    throw new Exception("Error while trying to prime the tool.");
                }
                primed = true;
            }
            return primed;
        }

        /// <summary>
        /// Moves from whatever subtool is attached to a dispense position on an SPE cartridge.
        /// First it parks or releases the attached subtool. Then it moves to the next or current
        /// cartridge, running a touch-off when the position is unknown. Finally it either engages
        /// the cartridge in the rack or picks it up.
        /// </summary>
        public static void ManageDispenseSubTool_SPSPE(WFTaskBaseSPE task, string dispenseOption)
        {
            // When no subtool is attached, the release step is skipped and the method goes
            // straight to positioning.
            if (CommandBase.ActiveInfo_SubToolClassID != "0000")  // No Tool Inserted 
            {
                if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Aspirate)
                {
                    // The aspiration needle is parked at the station named by the text before the
                    // first colon in AccNeedleStation; for example, "A:3" gives "A".
                    AccessoryBase.AccCommand(null, "ParkAspirationNeedle", Rack_Info.AccNeedleStation.Split(':')[0]);
                }
                else if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Dispense)
                {
                    // A cartridge group that allows a next object always has its current cartridge
                    // released first. The release goes to XT_Dispenser when that is the active
                    // tool type, and to LH_Luer otherwise.
                    if (task.SPECartridgeGroup.AllowSetNextObject)
                    {
						if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XT_Dispenser)
							XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
						else
							LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
                    }
                    else if (dispenseOption == "IN RACK" && task.SPECartridgeGroup.DeckObjects[task.SPECartridgeGroup.CurrentObjIndex].SubToolStatus != SubToolStatus.Inserted)
                    {
						if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XT_Dispenser)
							XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
						else
							LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
                    }
                    else
                    {
                        // do nothing, tool already in the spot to be used
                        return;
                    }
                }
                else
                {
                    // Any attached subtool that is neither the aspirate nor the dispense subtool
                    // stops the method with an exception naming both expected IDs.
                    throw new Exception("Unexpected subtool attached (subtool ID: " + CommandBase.ActiveInfo_SubToolClassID +
                    "). The expected subtools ID are: " + task.SubtoolClassID_Aspirate + " or " + task.SubtoolClassID_Dispense);
                }
            }
            if (task.SPECartridgeGroup.AllowSetNextObject)
            {
                // The next found index starts from the current index. A touch-off replaces the
                // plain move when that cartridge is not marked Found or its height is negative,
                // meaning no height has been measured.
                int NextFoundIndex = TubeCommands.Instance.GetNextFoundIndex(task.SPECartridgeGroup, task.SPECartridgeGroup.CurrentObjIndex);
                if (task.SPECartridgeGroup.DeckObjects[NextFoundIndex].ObjFound != wfObj.EnumObjFound.Found ||
                    task.SPECartridgeGroup.DeckObjects[NextFoundIndex].ObjHeight < 0)
                {
                    task.PerformWorkflowRunCartridgeTouchOff(task.SPECartridgeGroup);
                }
                else
                {
                    TubeCommands.Instance.GotoNextObject(task.SPECartridgeGroup);
                }
            }
            else
            {
                // When the group does not allow a next object, the method returns to the current
                // cartridge.
                TubeCommands.Instance.GotoCurrentObject(task.SPECartridgeGroup);
            }

            // Only a task whose BaseName is exactly "spSPE Dry" checks the current cartridge again
            // and touches off when it is not found or has a negative height.
            if (task.BaseName == "spSPE Dry")
            {

                int curIndex = task.SPECartridgeGroup.CurrentObjIndex;
                if (task.SPECartridgeGroup.DeckObjects[curIndex].ObjFound != wfObj.EnumObjFound.Found ||
                    task.SPECartridgeGroup.DeckObjects[curIndex].ObjHeight < 0)
                {
                    task.PerformWorkflowRunCartridgeTouchOff(task.SPECartridgeGroup);
                }
            }
            // An in-rack dispense engages the cartridge where it stands, and the engage call
            // receives a length variable by reference. Any other option picks the cartridge up
            // with the Luer tool.
            if (dispenseOption == "IN RACK")
            {
                float subToolLength = 0;

				if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XT_Dispenser)
					XT_Dispenser.Instance.EngageSPECartridge_XT_DispenserLuer(task.SPECartridgeGroup, ref subToolLength);
				else
					LH_Luer.Instance.EngageSPECartridge(task.SPECartridgeGroup, ref subToolLength);
            }
            else
            {
                // Only NeedleTouchDetected is treated as an error here; any other completion code
                // from the pickup is left unchecked.
                CompCode compCode = LH_Luer.Instance.PickupSPE(task.SPECartridgeGroup);
                if (compCode == CompCode.NeedleTouchDetected)
                {
                    // The error message names the active subtool's description, looked up from its
                    // class ID, and StoppedException is raised instead of a plain Exception.
                    string subToolDescrip = AppGlobals.GetSubToolDescription(CommandBase.ActiveInfo_SubToolClassID);

                    throw new StoppedException("Needle Tip Touch Off Probe error. " + subToolDescrip + " needle tip not detected.");
                }
            }
        }

    }
}
