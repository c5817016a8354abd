/*
 * Shared helpers for SPE tasks: they register post-task tool-wash variables on a task, replace a
 * used cartridge, handle the attached subtool and run a two-pass dip wash. Each method takes the
 * task or deck group it acts on. Each also reads global state from CommandBase, such as the
 * process mode, the active subtool, whether a needle is inserted and the task tool. The work
 * itself goes to the singleton command classes, mainly LH_SPEed and WashCommands.
 */
using System;

using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Tasks.Common;


using daltaRa.Tasks.SPE_Base;

namespace daltaRa.Tasks.SPEed.Common
{
    public static class SPEed_Common
    {
        public static void LoadTaskWashVariables(WFTaskBaseSPE task)
        {
            // Wash variables are added only when the task tool washes after the task; otherwise
            // the task gets none. The wash volume added below defaults to the task's Volume tool
            // variable, so that entry must already exist in ToolVariables when this runs. Its
            // range is 0 to the tool class's maximum volume. Wash cycles are bounded 0 to 50 and
            // default to the task's Cycles default.
            if (CommandBase.TaskTool.WashType == EnumWashType.TOOL_WASH_POST_TASK)
            {
                //Tool Wash Settings
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashSettings, EnumDataType.BOOL, "Tool Wash Settings", EnumVarName.ToolWashMode, 4.0M));

                //Tool Wash Mode
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashMode, EnumDataType.ENUM, "Tool Wash mode", "AUTO|ALWAYS|NEVER", "ALWAYS", "", 4.1M, false));

                //Wash source
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashSource, EnumDataType.DECKGROUP, "Tool Wash Source", string.Format("WASH STATION|{0}", CommandBase.GetDeckGroupListByObjectType(_STR.Cat("SI_PORT", "SIO_PORT"))), "WASH STATION", "", 4.1M, false));

                //Waste Station
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashWasteStation, EnumDataType.DECKGROUP, "Wash waste to", string.Format("WASTE STATION|{0}", CommandBase.GetDeckGroupListByObjectType(_STR.Cat("SO_PORT", "SIO_PORT"))), "WASTE STATION", "", 4.1M, true));

                //Wash Volume
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashVolume, EnumDataType.SINGLE, "Tool Wash Volume", 0f, (float)CommandBase.TaskTool.ToolClass.MaxVolume, task.ToolVariables[EnumVarName.Volume].SingleValue, "µL", 4.2M));

                //Wash Aspirate Pause
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashAspirationPause, EnumDataType.SINGLE, "Wash Aspirate Pause", task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.MinValue), task.DefaultSingle("WashAspiratePause", wfTaskBase.DefaultValue.MaxValue), task.DefaultSingle("WashAspiratePause"), "Sec", 4.2M));

                //Wash Dispense Pause
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashDispensePause, EnumDataType.SINGLE, "Wash Dispense Pause", task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.MinValue), task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.MaxValue), task.DefaultSingle("WashDispensePause", wfTaskBase.DefaultValue.Value), "Sec", 4.2M));

                //Wash Flowrates
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashAspirationFlowrate, EnumDataType.SINGLE, "Tool Wash Aspirate Flowrate", task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MinValue), task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.MaxValue), task.DefaultSingle("WashAspirateFlowrate", wfTaskBase.DefaultValue.Value), "µL/sec", 4.2M));
                // Aspirate and dispense flow rates each take their minimum, maximum and default
                // from the task defaults under their own key.
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashDispenseFlowrate, EnumDataType.SINGLE, "Tool Wash Dispense Flowrate", task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.MinValue), task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.MaxValue), task.DefaultSingle("WashDispenseFlowrate", wfTaskBase.DefaultValue.Value), "µL/sec", 4.2M));


                //Tool Wash Cycles          
                task.Variables.Add(new daltaRa.Tasks.Common.wfTaskVariable(EnumVarName.ToolWashCycles, EnumDataType.INT, "Tool Wash Cycles", 0f, 50f, task.DefaultInt(EnumVarName.Cycles), "", 4.2M));
            }
        }

        public static CompletionCode ReplaceSPEed(wfDeckGroup sg)
        {
            // Stays Success on the accessory path, because the port disconnect's result is not
            // captured.
            CompletionCode enmCC = CompletionCode.Success;
            // Outside critical-section and manual mode nothing is replaced, yet the caller still
            // gets Success.
            if (CommandBase.ProcessMode != EnumProcessMode.CRITICAL_SECTION && CommandBase.ProcessMode != EnumProcessMode.MANUALMODE)
                return CompletionCode.Success;

            // Accessory groups are disconnected from their port instead of being returned to the
            // rack.
            if (sg.IsAccessory)
            {
                PortsCommands.Instance.DisconnectFromPort(sg);//SO port
            }
            else
                enmCC = LH_SPEed.Instance.ReplaceSPEedInRack(sg);

            return enmCC;
        }

        //=========================== STATE-LEVEL MANAGEMENT =======

        public static void ManageWashSubTool(WFTaskBaseSPE task)
        {


            // A class ID of "0000" is handled as no subtool attached. Only an SPEmx cartridge wash
            // group whose aspirate subtool is "0702" gets its aspiration needle picked up here.
            // Every other case returns without ejecting anything.
            if (CommandBase.ActiveInfo_SubToolClassID == "0000")
            {
                if (task.WashGroup == EnumGroupType.SPEmxCartridge && task.SubtoolClassID_Aspirate == "0702")
                    LH_SPEed.Instance.PickupAspirationNeedle(task.SPEmxAspirationNeedleGroup, true);
                else
                    return;
            }

            // This runs after a possible needle pickup, so it throws unless the active subtool now
            // matches the aspirate ID.
            if (CommandBase.ActiveInfo_SubToolClassID == task.SubtoolClassID_Aspirate)
            {

                //eject
                if (task.SPECartridgeGroup.AllowSetNextObject)//if NRND skip
                {
                    // When a needle is inserted, it is first disconnected from the auxiliary deck
                    // group so the cartridge is free before it goes back to the rack.
                    if (CommandBase.NeedleInserted)//Control
                        TubeCommands.Instance.DisconnectFromObject(task.AuxDeckGroup);

                    // The completion code of the replacement is ignored here, unlike in
                    // ReplaceSPEed.
                    LH_SPEed.Instance.ReplaceSPEedInRack(task.SPECartridgeGroup);


                }
            }
            else
            {
                throw new Exception(String.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtool ID is: {1}", CommandBase.ActiveInfo_SubToolClassID, task.SubtoolClassID_Aspirate));
            }
        }

        public static void ManageDispenseSubTool(WFTaskBaseSPE task, string dispenseOption)
        {
            // Passes the task's cartridge group and dispense subtool ID through unchanged with the
            // caller's option.
            LH_SPEed.Instance.ManageDispenseSubTool(task.SPECartridgeGroup, task.SubtoolClassID_Dispense, dispenseOption);
        }
        //===========================
        //wash control
        public static void Wash(WFTaskBaseSPE task)
        {
            CompletionCode cc = CompletionCode.Success;

            // The wash is skipped entirely while any subtool class is active.
            if (CommandBase.ActiveSubToolClass != null)
                return;
            // The two dip washes on the auxiliary deck group differ only in their last flag. A
            // failure in this first pass returns quietly.
            cc = WashCommands.Instance.WashController(ToolData.EnumToolWash.DIP, task.AuxDeckGroup, false, true, true);
            if (cc != CompletionCode.Success)
                return;

            // This second pass runs only after the first succeeds, and its failure throws instead
            // of returning.
            cc = WashCommands.Instance.WashController(ToolData.EnumToolWash.DIP, task.AuxDeckGroup, false, true, false);
            if (cc != CompletionCode.Success)
                throw new Exception("Error while trying to wash the tool.");

        }
        //======================= wash ===================
    }
}
