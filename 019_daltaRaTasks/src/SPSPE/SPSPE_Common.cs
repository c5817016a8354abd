namespace daltaRa.Tasks.SPSPE
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
{
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    using System;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    using TelroLix.Core;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    using daltaRa.Accessories;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    using daltaRa.Database;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    using daltaRa.Data;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    using daltaRa.Tasks.Common;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
			using daltaRa.Common;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
			using static daltaRa.Common.ToolData;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
			using daltaRa.Sampler;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
			using daltaRa.Commands;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
			using daltaRa.Tasks.SPE_Base;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
			using daltaRa.Tasks.LH;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    public static class SPSPE_Common
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        #region variables
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The VAR name pre dispense volume default.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static float PRE_DISPENSE_VOLUME_DEFAULT = 0;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        #endregion
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        #region methods
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        #region public methods
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The load task wash and rinse variables.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task">
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The task.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static void LoadTaskWashAndRinseVariables(wfTaskBase task)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // General Tool Wash Data
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_GROUP, EnumDataType.Group, "Tool Wash Settings",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumVarName.TOOL_WASH_METHOD, 4.0m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_METHOD,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.String,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Tool Wash Method",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "AUTO|ALWAYS|NEVER",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "AUTO",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.1m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // The wash source list starts with the fixed wash station and rinse needle, followed
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // by the tube and port deck groups found on the deck.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_STATION,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Dropdown,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Wash tool using",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "WASH STATION|RINSE NEEDLE|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LI_PORT"), null, false),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "WASH STATION",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.1m,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  withLogic: true));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // The waste list starts with the fixed waste station, followed by the tube and port
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // output deck groups.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASTE_STATION,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Dropdown,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Wash waste to",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT"), null, false),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "WASTE STATION",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.1m,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  withLogic: true));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.NEEDLE_PRE_RINSE_TIME, EnumDataType.Integer, "Needle pre-rinse time in Wash Station", 0f, 360f, 0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                height: 4.3m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.NEEDLE_RINSE_TIME, EnumDataType.Integer, "Needle Rinse Time", 0f, 360f, 0, "Sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                height: 4.3m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Tool wash volume may be up to the tool's maximum, and its default is the tool volume
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // value read from the tool variables.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_VOLUME,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Tool Wash Volume",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  CommandBase.TaskTool.ToolClass.MaxVolume,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.ToolVariables[EnumVarName.TOOL_VOLUME].IntegerValue,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "µL",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_ASPIRATE_FLOWRATE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Tool Wash Aspirate Flowrate",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MIN),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MAX),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.VALUE),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "µL/sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_ASPIRATE_PAUSE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Wash Aspirate Pause",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.MIN),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.MAX),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashAspiratePause"),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.4m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Note that the upper bound is read from the aspirate flowrate default, not the
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // dispense one.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_DISPENSE_FLOWRATE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  1, // Must be greater than zero to prevent division by zero
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Tool Wash Dispense Flowrate",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.MIN),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MAX),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.VALUE),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "µL/sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.4m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_DISPENSE_PAUSE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Wash Dispense Pause",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.MIN),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.MAX),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.VALUE),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.4m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Wash cycles range from 0 to 50.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.TOOL_WASH_CYCLES,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Integer,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Tool Wash Cycles",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  50,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultInt(EnumVarName.MaxTOOL_WASH_CYCLES),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  string.Empty,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 4.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The load task piercer wash variables.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task">
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The task.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static void LoadTaskPiercerWashVariables(wfTaskBase task)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Piercer Wash Data (optional display)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            float maxDryVolume = CommandBase.TaskTool.ToolClass.MaxVolume * 3;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (maxDryVolume > 5000)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                maxDryVolume = 5000;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            switch (task.ToolType)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // Aspirator and injector tools have no piercer, so these tools get no piercer wash
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // variables.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                case EnumToolType.ASPIRATOR:
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                case EnumToolType.SYRINGE_INJECTOR:
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                case EnumToolType.XT_ASPIRATOR:
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    break;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                default:
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASH,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          EnumDataType.String,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          "Wash piercer after tool wash",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          "YES|NO",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          "NO",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          height: 4.5m,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          withLogic: true));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASH_VOLUME,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          "Piercer wash volume",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          CommandBase.TaskTool.ToolClass.MaxVolume,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          task.DefaultSingle("PiercerWashVolume", wfTaskBase.DefaultValue.VALUE),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          "µL",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          height: 4.5m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASH_CYCLES, EnumDataType.Integer, "Piercer Wash Cycles", 0, 50, task.DefaultSingle("PiercerWashCycles", wfTaskBase.DefaultValue.VALUE),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          height: 4.5m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_DRY_VOLUME,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          "Piercer air dry volume",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          maxDryVolume,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          task.DefaultSingle("PiercerDryVolume", wfTaskBase.DefaultValue.VALUE),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          "µL",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                          height: 4.5m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    break;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The load task prime variables.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task">
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The task.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static void LoadTaskPrimeVariables(wfTaskBase task)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Prime variables
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_GROUP, EnumDataType.Group, "Prime Settings",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumVarName.PRIME_TYPE, 5.0m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_TYPE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.String,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Type",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "AUTO|ALWAYS|NEVER",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "AUTO",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.1m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_METHOD,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.String,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Method",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  wfTaskBase.GetDefaultPrimeMethodOptions(),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "TO TUBE",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.1m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            string primeDest = "Dispense first Prime volume to";
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // The label depends on the prime method already added above, so PRIME_METHOD must be
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // added before this line. With TO WASTE every prime volume goes to one place;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // otherwise only the first one does.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (task.Variables[EnumVarName.PRIME_METHOD].Value == "TO WASTE")
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                primeDest = "Dispense Prime volume to";
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_TO_STATION,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Dropdown,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  primeDest,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "WASTE STATION|" + CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", "LO_PORT"), null, false),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "WASTE STATION",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.1m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_VOLUME,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Volume",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  CommandBase.TaskTool.ToolClass.MaxVolume,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("PrimeVolume"),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "µL",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // The prime flowrates have a lower limit of 1, so a rate of zero can never be set.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_ASPIRATE_FLOWRATE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Aspirate Flowrate",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  1f,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.MAX),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("PrimeAspirateFlowrate", wfTaskBase.DefaultValue.VALUE),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "µL/sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_ASPIRATE_PAUSE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Aspirate Pause",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  360,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("PrimeAspiratePause"),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_DISPENSE_FLOWRATE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Dispense Flowrate",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  1f,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("PrimeDispenseFlowrate", wfTaskBase.DefaultValue.MAX),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultSingle("PrimeDispenseFlowrate"),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "µL/sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_DISPENSE_PAUSE,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Number,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Dispense Pause",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  360,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultInt("PrimeDispensePause"),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Sec",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.PRIME_CYCLES,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  EnumDataType.Integer,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  "Prime Cycles",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  0,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  50,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  task.DefaultInt("PrimeCycles"),
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  string.Empty,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                  height: 5.2m));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // The re-fill prime cycle default comes from system settings and the allowed range is
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // 0 to 5.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            task.Variables.Add(new wfTaskVariable(EnumVarName.INTERMEDIATE_PRIME_CYCLES, EnumDataType.Integer, "Prime Cycles when re-filling",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                0, 5, (int)SysData.UofW.Settings.GetSingle("Intermediate_PrimeCycles").IntegerValue, height: 5.2m, withLogic: true));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// Adjust Dispense options based on needle length
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task">the task to work with</param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="variableName">Variable Name</param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="washStationName">name of the wash station</param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static void AdjustDispenseOptionsBySPENeedleLength(WFTaskBaseSPE task, EnumVarName variableName, string washStationName = "TO WASH STATION")
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Nothing to adjust when the variable is absent or no cartridge group is set; this
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // also keeps the helpers below from reading a null group.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (!(task.Variables.Contains(variableName.ToString()) && null != task.SPECartridgeGroup))
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                return;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            bool manualCartridgeTypeEntry = false;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (SysData.UofW.Settings.Contains("UseManualSPECartridgeEntry"))
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                manualCartridgeTypeEntry = SysData.UofW.Settings.GetSingle("UseManualSPECartridgeEntry").BoolValue;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // With manual cartridge entry the cartridge type decides; otherwise the subtool length
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // does, and anything longer than 79 hides the wash-station option. A length of 0
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // (nothing known) keeps the option.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (manualCartridgeTypeEntry ? CartridgeTypeInterferesWithDeckObjects(task) : (GetSubToolLength(task) > 79))
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // Needle length exceeds the limit
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // Hide wash option
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                task.Variables[variableName].Data.RemoveAll((dispenseOpt) => dispenseOpt == washStationName);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (task.Variables[variableName].Value == washStationName)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // reset selected option to default
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.Variables[variableName].Value = "*";
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // Wash option not in the list?  Add it.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (!task.Variables[variableName].Data.Contains(washStationName))
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // Inserted at the front so the wash station is again the first choice, as when
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // the list was built.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.Variables[variableName].Data.Insert(0, washStationName);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        private static bool CartridgeTypeInterferesWithDeckObjects(WFTaskBaseSPE task)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // A type id of -1 means no cartridge type is set, so the wash station stays allowed.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Only the first deck object of the group is checked.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (task.SPECartridgeGroup.DeckObjects[0].CartridgeTypeId == -1) //Cartridge Type was already -1...
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                return false;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            CartridgeTypes ct = new CartridgeTypes();
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            return !ct.IsAllowedToUseWashStation(task.SPECartridgeGroup.DeckObjects[0].CartridgeTypeId);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        private static float GetSubToolLength(WFTaskBaseSPE task)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            //
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Check the current object for Length data then check the subtool to determine the length
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            //
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            float subToolLength = 0;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // The deck object's own length wins; the installed subtool class is used only when the
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // object reports no positive length. With neither, the length is 0.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (task.SPECartridgeGroup.CurrentDeckObj.ObjLength > 0)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                subToolLength = task.SPECartridgeGroup.CurrentDeckObj.ObjLength;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            else if (task.SPECartridgeGroup.CurrentRack.InstalledSubTool != string.Empty)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                subToolLength = SysData.UofW.SubToolClasses.GetSingle(task.SPECartridgeGroup.CurrentRack.InstalledSubTool).SubToolLength;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            return subToolLength;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// Attempts to park the dispense subtool within the task.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// The SPE cartridge is disengaged from the dispenser on an XT tool, otherwise LH will put the SPE back in the rack.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task"></param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static CompletionCode ParkSPSPECartridge(WFTaskBaseSPE task)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Parking moves hardware, so outside the two run modes it reports success without
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // doing anything.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (CommandBase.ProcessMode != EnumProcessMode.NORMAL_PIXL && CommandBase.ProcessMode != EnumProcessMode.PIXL_PRIME_TEST)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                return CompletionCode.SUCCESS;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            //put subtool back
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (CommandBase.ActiveInfo_SubToolClassID != "0000")
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Dispense)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // An XT cartridge tool disengages the cartridge in place; other tools return
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // it to the rack.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    throw new Exception("Error while trying to park the subtool. There is an unexpected subtool attached to the tool.");
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                throw new Exception("Error while trying to park the subtool. No subtool attached to park.");
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            return CompletionCode.SUCCESS;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// Performs Tool Wash (only when needed) or Needle Rinse in needed.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task"></param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static void Wash(WFTaskBaseSPE task)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // First call only asks whether a wash is due; any result other than SUCCESS means no
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // wash is needed and the method ends quietly.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (WashCommands.Instance.WashController(EnumToolWash.WASH_NOW, task.AuxDeckGroup, _returnPosition: true, getWashStatusOnly: true) != CompletionCode.SUCCESS)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                return;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // The real wash runs only after the status check; a failure now stops the step,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // because the tool would stay unwashed.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (WashCommands.Instance.WashController(EnumToolWash.WASH_NOW, task.AuxDeckGroup, _returnPosition: true) != CompletionCode.SUCCESS)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                throw new Exception("Error while trying to wash the tool.");
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// Performs priming
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task"></param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="refillingSyringe"></param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="getPrimeStatusOnly"></param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <returns></returns>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static bool Prime(WFTaskBaseSPE task, bool refillingSyringe, bool getPrimeStatusOnly = false)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // A prime volume of zero or less means priming is off, so the controller is never
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // called.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (CommandBase.taskVariables.PrimeVolume <= 0)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                return false;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (PrimeCommands.Instance.PrimeController(refillingSyringe, task.AuxDeckGroup, CommandBase.PrimeTo_DeckGroup, getPrimeStatusOnly) != CompletionCode.SUCCESS)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // In status-only mode a non-success result just means no prime is due; in a real
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // run it is an error.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (getPrimeStatusOnly)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    return false;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    throw new Exception("Error while trying to prime the tool.");
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // True means a prime was due (status-only mode) or was performed.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            return true;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// Controls the "selection" of next position (needle probing or tube probing) and 
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// attaches necessary subtool (dispense or aspirate). Will attempt to put current 
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// subtool back before doing that if needed.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// </summary>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="task"></param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        /// <param name="dispenseOption"></param>
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        public static void ManageDispenseSubTool(WFTaskBaseSPE task, string dispenseOption)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            //put subtool back
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (CommandBase.ActiveInfo_SubToolClassID != "0000")
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Aspirate)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // The station name keeps only the text before the first colon, so a value such
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // as "A:1" parks at "A".
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    Ac_ASPNeedle.AccCommand(null, "ParkAspirationNeedle", Rack_Info.AccNeedleStation.Split(':')[0]);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                else if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Dispense)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // When the group may advance to the next object, the dispense cartridge is
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // always released before moving on, whatever the dispense option.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    if (task.SPECartridgeGroup.AllowSetNextObject)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                            XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                            LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    else if (dispenseOption == "IN RACK" && task.SPECartridgeGroup.DeckObjects[task.SPECartridgeGroup.CurrentObjIndex].SubToolStatus != SubToolStatus.INSTALLED)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                            XT_Dispenser.Instance.DisengageSPECartridge(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                            LH_Luer.Instance.ReplaceSPEInRack(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                        return;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // Any subtool other than the aspirate or dispense one stops the step, since
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    // parking it here could leave the wrong part on the tool.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    throw new Exception(string.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtools ID are: {1} or {2}",
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                     CommandBase.ActiveInfo_SubToolClassID,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                     task.SubtoolClassID_Aspirate,
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                                                     task.SubtoolClassID_Dispense));
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (task.SPECartridgeGroup.AllowSetNextObject)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // The next index is taken from the current one, so CurrentObjIndex must point at
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // the cartridge just handled for the touch-off check to test the right object.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                int next = TubeCommands.Instance.GetNextFoundIndex(task.SPECartridgeGroup, task.SPECartridgeGroup.CurrentObjIndex);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // Non-touched off pipette tip after next object and module loop will be bad! Only touch off needle if next obj height is not known.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (task.SPECartridgeGroup.DeckObjects[next].ObjFound != wfObj.EnumObjFound.YES ||
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.SPECartridgeGroup.DeckObjects[next].ObjHeight < 0)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.PerformWorkflowRunCartridgeTouchOff(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                else//need to go to the needle or tube in the deck group
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    TubeCommands.Instance.GotoNextObject(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                TubeCommands.Instance.GotoCurrentObject(task.SPECartridgeGroup, true);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            //
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // Auto select will set the current object to a new tube which would throw us off
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // on the touch off assessment so the base name should only be used in SPE Dry which does not have
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // auto select enabled and therefore would not change the CurrentObjected (i.e. no risk of pipette tip 
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            // being in the wrong place).
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                //
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (task.BaseName == "spSPE Dry")
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // Re-checks the current object after the move, because the dry step does not
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                // auto-select and the current object cannot have changed under it.
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                int objIndex = task.SPECartridgeGroup.CurrentObjIndex;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (task.SPECartridgeGroup.DeckObjects[objIndex].ObjFound != wfObj.EnumObjFound.YES ||
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.SPECartridgeGroup.DeckObjects[objIndex].ObjHeight < 0)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    task.PerformWorkflowRunCartridgeTouchOff(task.SPECartridgeGroup);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            if (dispenseOption == "IN RACK")
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                float needleFound = 0;
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XT_SPE_CARTRIDGE)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    XT_Dispenser.Instance.EngageSPECartridge_XT_DispenserLuer(task.SPECartridgeGroup, ref needleFound);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    LH_Luer.Instance.EngageSPECartridge(task.SPECartridgeGroup, ref needleFound);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            else
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                //tube has already been touched off so no more problem so just pickupSPE that tube
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                if (LH_Luer.Instance.PickupSPE(task.SPECartridgeGroup) == CompletionCode.MTP_SPE_ERROR_NEEDLE_NOT_FOUND)
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                {
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    string subToolName = AppGlobals.GetSubToolDescription(CommandBase.ActiveInfo_SubToolClassID);
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                    throw new StoppedException("Needle Tip Touch Off Probe error. " + subToolName + " needle tip not detected.");
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
                }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
            }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        #endregion
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;

using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
        #endregion
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
    }
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
}
using Ac_ASPNeedle = daltaRa.Accessories.AccessoryBase;
