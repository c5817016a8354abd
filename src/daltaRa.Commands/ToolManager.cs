/*
 * Picks up and parks sampler tools through one shared ToolManager, sending each request to the
 * handler for the tool's type (syringe-style tips, gripper, SD, Luer or XT dispenser/washer).
 * Outside the Standard and WasherDirector process modes, pickup and park skip the hardware and
 * only update ActiveTool. Park positions must be 1 to 12; other values throw, except in
 * WasherDirector mode. The tool-change timer runs while each hardware command runs. The engagement
 * state is kept as a number in the "ActiveInfo_ToolEngaged" setting, and the user must release a
 * stuck tool by hand before the code carries on.
 */
using System;
using System.Runtime.CompilerServices;
using daltaRa.BusinessLayer;
using daltaRa.Common;
using static daltaRa.Common.ToolData;
using daltaRa.CSPopup;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using TelroLix.Core;
using System.Windows.Forms;

namespace daltaRa.Commands
{
    public class ToolManager: CommandBase, IDisposable
    {
        public wfDeckGroup m_DeckGroup;

        static ToolManager m_instance;
        /// <summary>
        /// Lazily created shared instance; both accessors are synchronized, so two threads cannot
        /// create two instances.
        /// </summary>
        public static ToolManager Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null) { m_instance = new ToolManager(); }
                // Set on every read, not only on creation, so each use of the manager marks it as
                // the active command.
                AppGlobals.MyActiveCommand = "ToolManager";
                return m_instance;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Any assignment, null included, disposes the current instance and clears it; the
                // value assigned is ignored and the next get builds a fresh manager.
                if (m_instance != null) { m_instance.Dispose(); m_instance = null; }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Dropping ActiveTool on dispose means a rebuilt manager starts with no tool
                // selected.
                ActiveTool = null;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Parks the active tool at its own park position, with checkWash set to true.
        /// </summary>
        public CompletionCode ParkController()
        {
            return ParkController(true);
        }

        public CompletionCode ParkController(bool checkWash, bool parkXChangeTool = true)
        {
            // With no tool selected this returns a warning code instead of throwing.
            if (ActiveTool == null) { return CompletionCode.Warning_DeviceNotSelected; }
            return ParkController(ActiveTool.ParkPosition, checkWash, parkXChangeTool);
        }

        public CompletionCode ParkController(int toolParkPosition, bool checkWash, bool parkXChangeTool = true)
        {
            if (ActiveTool == null) { return CompletionCode.Warning_DeviceNotSelected; }
            // DemoCompress returns success and keeps ActiveTool; every other mode except Standard
            // and WasherDirector forgets the tool without moving anything.
            if (ProcessMode == EnumProcessMode.DemoCompress) { return CompletionCode.Success; }
            else
                if ((ProcessMode != EnumProcessMode.Standard) && (ProcessMode != EnumProcessMode.WasherDirector))
                {
                    ActiveTool = null;
                    return CompletionCode.Success;
                }
            // Valid slots are 1 to 12; for example 0 or 13 throws in Standard mode but carries on
            // in WasherDirector mode.
            if ((toolParkPosition < 1 || toolParkPosition > 12))
            {
                if (ProcessMode != EnumProcessMode.WasherDirector)
                {
                    throw (new Exception(string.Format("Invalid Tool Position: {0}", toolParkPosition)));
                }
            }
            string ToolParkMessage = string.Format("Park the tool: {0}", ActiveTool.Name_SafeGet());
            Description(ToolParkMessage);
            GraphicStatus(ToolParkMessage);
            // A failed park throws instead of returning, so when this method returns after a park,
            // the code is always Success.
            var tp = ParkDirector(toolParkPosition, checkWash, parkXChangeTool);
            if (tp != CompletionCode.Success)
            {
                throw (new Exception("[SAMPLER:]Park Controller failed to correctly park the tool"));
            }
            CanPauseHere();
            return tp;
        }

        private CompletionCode ParkDirector(int toolPosition, bool checkWash, bool parkXChangeTool = true)
        {
            if ((ProcessMode != EnumProcessMode.Standard) && (ProcessMode != EnumProcessMode.WasherDirector)) { return CompletionCode.Success; }
            if ((toolPosition < 1 || toolPosition > 12))
            {
                if (ProcessMode != EnumProcessMode.WasherDirector)
                {
                    throw (new Exception(string.Format("Invalid Tool Position: {0}", toolPosition)));
                }
            }
            WFRunTimers.SetToolChangeTimerON(true);
            // Tool types not listed in the switch leave this default, so the park reports failure.
            CompletionCode tp = CompletionCode.Error_ToolManipFailed;
            switch (ActiveTool.ToolClass.ToolType)
            {
                case EnumToolType.LH_Syringe:
                case EnumToolType.DISPOSABLE_TIP: case EnumToolType.DISPOSABLE_SAMPLE_TIP: case EnumToolType.FINE_FIXED_TIP: case EnumToolType.MC384_50ul: case EnumToolType.MC384_150ul:
                    tp = LH_Syringe.Instance.ParkCommand(toolPosition, checkWash);
                    break;
                case EnumToolType.TM_Gripper:
                    tp = TM_Gripper_Tool.Instance.ParkCommand(toolPosition);
                    break;
                case EnumToolType.LH_SD:
                    tp = LH_SPEed.Instance.ParkCommand(toolPosition);
                    break;
                case EnumToolType.LH_Luer:
                case EnumToolType.LH_Luer_Rinse:
                    tp = LH_Luer.Instance.ParkCommand(toolPosition, true);
                    break;
                case EnumToolType.XT_Dispenser:
                case EnumToolType.XT_Washer:
                    tp = XT_Dispenser.Instance.ParkCommand(toolPosition, parkXChangeTool);
                    break;
            }
            // Only the park path clears the bar box from the graphic; pickup leaves it alone.
            Graphic(EnumGraphicCommandID.RemoveBarBoxFromGraphic, new string[] { });
            WFRunTimers.SetToolChangeTimerON(false);
            return tp;
        }

        /// <summary>
        /// Picks up the currently active tool, using its park position.
        /// </summary>
        public CompletionCode PickupController(bool parkXChangeTool)
        {
            return PickupController(ActiveTool, parkXChangeTool);
        }

        public CompletionCode PickupController(DbTool TaskTool, bool parkXChangeTool)
        {
            // Every tool type whose name starts with "XT" takes its park position from the
            // accessory's XT tool, not from its own record.
            if (TaskTool.ToolClass.ToolType.ToString().StartsWith("XT"))
            {
                TaskTool.ParkPosition = Accessories.Instance.GetXT_Tool().ParkPosition;
            }
            // A generic tool ("#" + class) stands for any tool of its class: it is taken up from
            // the slot the scan found one in (the pickup then looks the tool up by that slot).
            if (TaskTool.isGeneric && TaskTool.ParkPosition < 1)
                foreach (DbTool tool in SysData.UofW.Tools.GetAll())
                    if (tool.ToolClassID == TaskTool.ToolClassID && !tool.isGeneric && tool.ParkPosition > 0) { TaskTool.ParkPosition = tool.ParkPosition; break; }
            // If a generic tool finds no matching tool with a slot, its position stays below 1 and
            // the pickup throws unless the mode is WasherDirector.
            return PickupController(TaskTool.ParkPosition, parkXChangeTool);
        }

        /// <summary>
        /// The tool's name, serial number and type come from TaskTool; only the slot comes in as an
        /// argument.
        /// </summary>
        CompletionCode PickupController(int toolParkPosition, bool parkXChangeTool)
        {
            if ((ProcessMode != EnumProcessMode.Standard) && (ProcessMode != EnumProcessMode.WasherDirector))
            {
                // Outside the hardware modes the tool counts as picked up at once, with its volume
                // reset to zero.
                ActiveTool = TaskTool;
                ActiveTool.ToolVolume = 0.000f;
                return CompletionCode.Success;
            }
            Description("Pick up the tool: " + TaskTool.Name_SafeGet());
            Description("/info/(Tool Serial Number " + TaskTool.SerialNo + ")");

            CompletionCode tp = CompletionCode.Success;
            tp = PickupDirector(toolParkPosition, parkXChangeTool);
            // Any result other than Success, including a warning, comes back as
            // Error_ToolManipFailed.
            if (tp == CompletionCode.Success)
            {
                return tp;
            }
            return (CompletionCode.Error_ToolManipFailed);
        }

        /// <summary>
        /// Public path to a pickup by slot number, without the description messages or the mode
        /// handling of PickupController.
        /// </summary>
        public CompletionCode PickupDirector_Manual(int toolPosition, bool parkXChangeTool)
        {
            return PickupDirector(toolPosition, parkXChangeTool);
        }

        private CompletionCode PickupDirector(int toolPosition, bool parkXChangeTool)
        {
            if ((ProcessMode != EnumProcessMode.Standard) && (ProcessMode != EnumProcessMode.WasherDirector)) { return CompletionCode.Success; }
            if ((toolPosition < 1 || toolPosition > 12))
            {
                if (ProcessMode != EnumProcessMode.WasherDirector)
                {
                    // Shows the error to the user before throwing, so the run does not stop
                    // without a message.
                    Graphic(EnumGraphicCommandID.GuidedRespond, "Invalid Tool Position");                    
                    throw (new Exception(String.Format("Invalid Tool Position: {0}", toolPosition)));                    
                }                
            }
            WFRunTimers.SetToolChangeTimerON(true);
            CompletionCode tp = CompletionCode.Error_ToolManipFailed;
            // Dispatches on TaskTool's type; a type not listed gives Error_ToolManipFailed.
            switch (TaskTool.ToolClass.ToolType)
            {
                case EnumToolType.LH_Syringe:
                case EnumToolType.DISPOSABLE_TIP: case EnumToolType.DISPOSABLE_SAMPLE_TIP: case EnumToolType.FINE_FIXED_TIP: case EnumToolType.MC384_50ul: case EnumToolType.MC384_150ul:
                    tp = LH_Syringe.Instance.PickupCommand(toolPosition);
                    break;
                case EnumToolType.TM_Gripper:
                    tp = TM_Gripper_Tool.Instance.PickupCommand(toolPosition);
                    break;
                case EnumToolType.LH_SD:
                    tp = LH_SPEed.Instance.PickupCommand(toolPosition);
                    break;
                case EnumToolType.LH_Luer:
                case EnumToolType.LH_Luer_Rinse:
                    tp = LH_Luer.Instance.PickupCommand(toolPosition);
                    break;
                case EnumToolType.XT_Dispenser:
                case EnumToolType.XT_Washer:
                    tp = XT_Dispenser.Instance.PickupCommand(toolPosition, parkXChangeTool);
                    break;
            }
            WFRunTimers.SetToolChangeTimerON(false);
            return tp;
        }

        /// <summary>
        /// Stores the state as its integer value and saves it at once; demo mode always writes "0".
        /// </summary>
        public static void SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE state)
        {
            SysData.UofW.Settings.GetSingle("ActiveInfo_ToolEngaged").Value = Mode.IsDemo ? "0" : ((int)state).ToString();
            SysData.UofW.Settings.SaveChanges();
        }

        /// <summary>
        /// Returns true only when a tool is still engaged, or only partly engaged with the flag
        /// set, and in that case first waits for the user to confirm a manual release. Demo mode
        /// always returns false.
        /// </summary>
        public bool CheckToolEngaged(bool treatPartialEngagedAsEngaged = false)
        {
            if (!Mode.IsDemo)
            {
                // Convert.ToInt32 throws if the stored setting is not a number.
                var state = (SysSettings.TOOL_ENGAGEMENT_STATE)Convert.ToInt32(SysData.UofW.Settings.GetSingle("ActiveInfo_ToolEngaged").Value);

                // When Sys_Locked_Read(false) is true, a stored Engaged state is reset to
                // Released, both in the setting and locally, before the checks below.
                if (daltaRaSampler.Instance.Sys_Locked_Read(false) && state == SysSettings.TOOL_ENGAGEMENT_STATE.Engaged)
                {
                    SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Released);
                    state = SysSettings.TOOL_ENGAGEMENT_STATE.Released;
                }

                if (state == SysSettings.TOOL_ENGAGEMENT_STATE.Engaged)
                {
                    ShowMessage(AppGlobals.MANUAL_TOOL_RELEASE_GUIDE);
                    return true;
                }
                else if (treatPartialEngagedAsEngaged && state == SysSettings.TOOL_ENGAGEMENT_STATE.PartiallyEngaged)
                {
                    ShowMessage(AppGlobals.MANUAL_TOOL_RELEASE_GUIDE);
                    return true;
                }
                else if (state == SysSettings.TOOL_ENGAGEMENT_STATE.PartiallyEngaged)
                {
                    // Without the flag a partly engaged tool only warns the user, then is marked
                    // Released and reported as not engaged.
                    ShowMessage(AppGlobals.MANUAL_TOOL_RELEASE_GUIDE_PARTIALLY_ENGADED);
                    SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Released);
                    return false;
                }
            }

            return false;
        }

        private void ShowMessage(string msg)
        {
            string msgDesc = string.Format("{0}{1},OK", Environment.NewLine, msg);
            // The reply is reset first, so an OK left over from an earlier dialog cannot end the
            // wait at once.
            Msg.dialogReply = DialogResult.Cancel;
            Message(EnumGraphicCommandID.GuidedRespond, msgDesc);
            // Spins until something else sets the reply to OK; the thread does no other work until
            // then.
            do
            {
            }
            while (Msg.dialogReply.ToString() != "OK");
        }



    }
}
