/*
 * Runs the probe dispenser accessory and its exchange tool on the sampler arm. It picks up and
 * parks the exchange tool and the probe, engages SPE cartridges, purges, washes and rinses, and
 * builds pump command strings for aspirate and dispense. One shared instance comes from Instance,
 * and pump calls go to ACCs[ActivePDIndex], so that static index must point into the list first.
 * PickupCommand calls PickUpXChangeTool and then PickupDispenserProbe, which opens the coupling
 * through OpenXChangeToolCoupling; ParkCommand washes, then calls ParkDispenserProbe and
 * ParkXChangeTool. Volumes are split by GetVolumeSeries and turned into absolute plunger steps by
 * AbsoluteStepPosition, while ProcessMode decides whether hardware moves or only bookkeeping and
 * time estimates run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using daltaRa.BusinessLayer;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Sampler;
using static daltaRa.Sampler.daltaRaSampler;
using TelroLix.Core;
using static daltaRa.Sampler.AccessoryRead;
using daltaRa.Data;
using System.Windows.Forms;
using daltaRa.BusinessLayer.WorkflowReports;

namespace daltaRa.Commands
{
    public class XT_Dispenser : CommandBase, IDisposable
    {
        // Index of the probe dispenser defined in accessories.
        public static int ActivePDIndex = -1;
        public static int PreviousPDIndex = -1;
        public static bool PDUsedInPreviousTask = false;
        public static bool PDUsedInAdjacentTasks = false;
        /// <summary>
        /// Static P position used to open the exchange-tool coupling. It starts equal to
        /// DEFAULT_P_POS_TO_OPEN_XCHANGETOOLCOUPLING_WITH_STEPLOSS, which OpenXChangeToolCoupling
        /// reads as not yet measured and replaces with the P position reached after a step loss.
        /// The value is therefore learned once per process and reused by later pickups and by
        /// ParkDispenserProbe.
        /// </summary>
        public static float pPosToOpenXChangeToolCoupling = 60f;
        public static wfDeckGroup lastUsedSource = null;
        /// <summary>
        /// Backing field for Instance. The setter disposes it and sets it back to null, so the next
        /// get builds a fresh object.
        /// </summary>
        private static XT_Dispenser m_instance = null;
        public wfDeckGroup m_TubeGroup;
        /// <summary>
        /// Static, so it is shared by all instances. AspirateDispense stores its split volumes
        /// here, and its finally block reads the count for the timing report.
        /// </summary>
        private static List<float> volSeries = new List<float>();
        private const int RETRIES = 1;

        // SPECIAL PROBE DISPENSER SYRINGE PORTS:
        // Description:
        // The 'I3' syringe port on the Probe Dispenser is called the 'Probe Port' or 'Engagement Port'
        // and is used to aspirate and dispense the Tool ONLY when the Tool has engaged the Probe.
        //
        // The 'I2' syringe port on the Probe Dispenser is called the 'Top Port' or 'Left Port'
        // and is used to aspirate and dispense the Tool when the Tool has not engaged the Probe.
        //
        // The 'I1' syringe port on the Probe Dispenser is called the 'Side Port' or 'Right Port'
        // and is also used to aspirate and dispense the Tool when the Tool has not engaged the Probe.
        public const string Probe = "I3";
        public const string TopPort = "I2";
        public const string SidePort = "I1";

        /// <summary>
        /// When set, DispenseCommand treats a dispense into a rack of type VAC as waste for the
        /// vacuum manifold and may start an extraction.
        /// </summary>
        public bool asSPE = false;
        /// <summary>
        /// Aspirate pauses and the dispense pause sent to the pump are clamped into this range in
        /// seconds, then written into pump command strings as milliseconds.
        /// </summary>
        public const float MinimumPause = 0.005f; //seconds
        public const float MaximumPause = 30f; //seconds
        /// <summary>
        /// Divisor in ConvertFlowRate_to_Hz: a flow rate is scaled by MaxVolume over this value to
        /// get the pump speed number.
        /// </summary>
        private const float MaxFlowrate = 4166.67f; //uL/s

        // Initialize with a fast Dispense flowrate for the Probe Dispenser's initial dispense.
        private const float InitPumpDispenseFlowrate = 450; //uL/s

        public const float DEFAULT_NEEDLE_INSERT_WASH_STATION = 5; //mm
        /// <summary>
        /// Same value as the starting pPosToOpenXChangeToolCoupling. Comparing against it tells
        /// OpenXChangeToolCoupling whether the opening position still has to be found by driving P
        /// into a step loss.
        /// </summary>
        public const float DEFAULT_P_POS_TO_OPEN_XCHANGETOOLCOUPLING_WITH_STEPLOSS = 60; // mm
        /// <summary>
        /// Created empty by the constructor; methods reach the active dispenser only as
        /// ACCs[ActivePDIndex].
        /// </summary>
        public List<ProbeDispenser> ACCs;
        /// <summary>
        /// Cache for DispensePauseSentToPump, recomputed from the setting on every read.
        /// </summary>
        private float m_dispensePauseSentToPump;

        /// <summary>
        /// Station geometry filled by CalcConstants from the accessory position before each probe
        /// pickup or park, together with preEngageZ and engageZ below.
        /// </summary>
        private float stationY;
        /// <summary>
        /// These initialisers read rack class "7716" from SysData when the instance is constructed,
        /// so the database must be loaded before the first Instance access. They give the station
        /// height and the X and Y offset of its object at index 2.
        /// </summary>
        private float stationZ = SysData.UofW.RackClasses.GetSingle("7716").DefaultObjectHeight;
        private float stationX = SysData.UofW.RackClasses.GetSingle("7716").Objects[2].X;
        private float stationOffsetY = SysData.UofW.RackClasses.GetSingle("7716").Objects[2].Y;
        private float preEngageZ;
        private float engageZ;
        /// <summary>
        /// Lateral pitch per accessory slot used by CalcConstants: slot 16 maps to stationOffsetY,
        /// and each slot after it adds 55 to Y.
        /// </summary>
        private float matWidth = 55f;
        /// <summary>
        /// preEngageZoffset is backed off when preEngageZ is computed, and engageDist is added on
        /// top of it. With these defaults engageZ therefore lies 19.5 beyond preEngageZ.
        /// </summary>
        private float preEngageZoffset = 5f;
        private float engageDist = 14.5f;
        /// <summary>
        /// Z to which ParkDispenserProbe lowers the arm before moving P to release the probe.
        /// </summary>
        private const float DROP_PROBE_Z_POS = 145;
        /// <summary>
        /// Plunger steps per unit of plunger length, used by PlungerCoefficient.
        /// </summary>
        private float mm_to_PSteps = 100f;
        private float m_plungerCoefficient = 0f;


        /// <summary>
        /// Errors passed to status and command calls. InitialiseProbeDispenser and InitialisePump
        /// compare against these two to decide on reinitialising.
        /// </summary>
        private List<ProbeDispenser.enumError> initErrorList = new List<ProbeDispenser.enumError>() { ProbeDispenser.enumError.InitialisationError, ProbeDispenser.enumError.HomeSwitchError };

        /// <summary>
        /// Read from settings at construction. OpenXChangeToolCoupling compares the measured P
        /// against it to decide whether the coupling really opened.
        /// </summary>
        private float P_POS_COUPLING_OPENED = SysData.UofW.Settings.GetSingle("PPosXChangeToolCouplingOpened").SingleValue; // > of this P position = coupling closed

        // static member to hold a reference to the instance of this class
        public static XT_Dispenser Instance
        {
            // Synchronized getter and setter, so two threads cannot both create an instance. Every
            // get also sets AppGlobals.MyActiveCommand to LH_Dispenser.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                    m_instance = new XT_Dispenser();
                AppGlobals.MyActiveCommand = "LH_Dispenser";
                return m_instance;
            }
            // The assigned value is ignored: any assignment disposes the current instance and
            // clears the field, so the next get builds a new one.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        public float DispensePauseSentToPump
        {
            get
            {
                // The setting is divided by 1000, clamped to MinimumPause..MaximumPause, then
                // multiplied back, so the result is a millisecond count between 5 and 30000.
                // Example: a setting of 2 becomes 0.002, is raised to 0.005 and returns 5; a
                // setting of 50000 becomes 50, is cut to 30 and returns 30000.
                m_dispensePauseSentToPump = SysData.UofW.Settings.GetSingle("ProbeDispenserDispensePauseSentToPump").SingleValue / 1000;
                if (m_dispensePauseSentToPump < MinimumPause)
                    m_dispensePauseSentToPump = MinimumPause;
                else if (m_dispensePauseSentToPump > MaximumPause)
                    m_dispensePauseSentToPump = MaximumPause;

                return m_dispensePauseSentToPump * 1000;
            }
        }

        #region Commands: (Init / Prime / Wash / Clean) & (Aspirate / Dispense)

        /// <summary>
        /// Only creates the empty accessory list; the field initialisers have already read station
        /// geometry and the coupling threshold from SysData.
        /// </summary>
        public XT_Dispenser()
        {
            ACCs = new List<ProbeDispenser>();
        }

        public int SourceGroupIndex
        {
            get
            {
                // The guard checks only for a non-negative index and a non-empty list, so
                // ActivePDIndex must also be below ACCs.Count. With no active dispenser the getter
                // returns -1 and the setter does nothing.
                if (ActivePDIndex >= 0 && ACCs.Count > 0)
                {
                    return ACCs[ActivePDIndex].sourceGroupIndex;
                }
                else
                { return -1; }
            }
            set
            {
                if (ActivePDIndex >= 0 && ACCs.Count > 0)
                {
                    ACCs[ActivePDIndex].sourceGroupIndex = value;
                }
            }
        }

        /// <summary>
        /// Skipped in SIMULATOR mode. The current source index is copied into
        /// lastUsedSourceGroupIndex first, so a later InitialiseProbeDispenser sees no source
        /// change and does not purge again because of this wash.
        /// </summary>
        public void DoPostWash(wfDeckGroup washSourceGroup, wfDeckGroup toDG)
        {
            if (ProcessMode == EnumProcessMode.SIMULATOR)
                return;

            ACCs[ActivePDIndex].lastUsedSourceGroupIndex = this.SourceGroupIndex;
            WashCommands.Instance.WashController(ToolData.EnumToolWash.PostWash, washSourceGroup, false, false, false, toDG);
        }

        public void InitialiseProbeDispenser(wfDeckGroup purgeSourceGroup)
        {
            if (ProcessMode == EnumProcessMode.SIMULATOR)
                return;

            ProbeDispenser.StatusReply currentStatus = null;
            // Status is read with the init-error list; the plunger step count taken from its Data
            // feeds the holds-steps-but-volume-zero test below.
            currentStatus = ACCs[ActivePDIndex].GetStatusReply(true, initErrorList);

            int plungerSteps = ACCs[ActivePDIndex].GetDispenserPlungerSteps(currentStatus.Data);

            // check the source group
            if (currentStatus.Error == ProbeDispenser.enumError.InitialisationError || currentStatus.Error == ProbeDispenser.enumError.HomeSwitchError
                || (plungerSteps > 0 && CommandBase.ActiveTool.ToolVolume == 0) || (SourceGroupIndex != ACCs[ActivePDIndex].lastUsedSourceGroupIndex))
            {
                // A purge runs when the pump reports an initialisation or home-switch error, when
                // the plunger still holds steps while the tool volume is recorded as zero, or when
                // the source group differs from the one last used. The index is stored before
                // purging, so the next call compares against this source.
                ACCs[ActivePDIndex].lastUsedSourceGroupIndex = this.SourceGroupIndex;
                PrimeCommands.Instance.PurgeController(currentStatus, purgeSourceGroup, CommandBase.PrimeTo_DeckGroup, false);
            }
        }

        public void WashCommand(wfDeckGroup purgeSourceGroup, wfDeckGroup purgeToDeckGroup, TaskVariables tv, bool isPostWash = false)
        {
            // Reads fresh status and runs PurgeCommand in post-wash mode, so the Wash values of tv
            // are used instead of the Prime values.
            ProbeDispenser.StatusReply currentStatus = ACCs[ActivePDIndex].GetStatusReply(true, initErrorList);
            PurgeCommand(currentStatus, purgeSourceGroup, purgeToDeckGroup, tv, true);
        }

        public void InitialisePump(ProbeDispenser.StatusReply currentStatus = null)
        {
            // Only NORMAL mode talks to the pump. Status is read without the init-error list when
            // the caller passes none. Reinitialising runs only for initialisation or home-switch
            // errors, and afterwards the tool volume is set to zero to match the reinitialised
            // pump.
            if (ProcessMode != EnumProcessMode.NORMAL)
                return;

            if (currentStatus == null)
                currentStatus = ACCs[ActivePDIndex].GetStatusReply(false, initErrorList);

            if (currentStatus.Error == ProbeDispenser.enumError.InitialisationError || currentStatus.Error == ProbeDispenser.enumError.HomeSwitchError)
            {
                try
                {
                    // Two fixed command strings are sent, then the call blocks until the pump is
                    // idle. Any failure is wrapped with an initialisation message.
                    ACCs[ActivePDIndex].SendCommand("k50K30", initErrorList);
                    ACCs[ActivePDIndex].SendCommand("Z0,0,3", null);
                    ACCs[ActivePDIndex].WaitForIdle(true);
                    CommandBase.ActiveTool.ToolVolume = 0;
                }
                catch (Exception ex)
                {
                    throw new Exception(ExceptionHandler.AddException(ex.Message, "Error while trying to initialise Probe Dispenser pump."));
                }
            }
        }

        public void SendAspirateDispenseCommand(string command, bool waitForIdle = true)
        {
            if (ProcessMode != EnumProcessMode.NORMAL)
                return;

            try
            {
                // The position is refreshed and the pump is waited idle before the new command, so
                // the command does not arrive while a previous move is still running. A short 20
                // ms sleep separates the update from the idle wait. With waitForIdle false the
                // call returns as soon as the command is sent.
                ACCs[ActivePDIndex].UpdatePosition();
                Thread.Sleep(20);
                ACCs[ActivePDIndex].WaitForIdle(true);
                ACCs[ActivePDIndex].SendCommand(command, null);
                if (waitForIdle)
                    ACCs[ActivePDIndex].WaitForIdle(true);
            }
            catch (Exception ex)
            {
                throw new Exception(ExceptionHandler.AddException(ex.Message,"Error while trying to Aspirate/Dispense with the Probe Dispenser."));
            }
        }

        public bool IsDispenserConnected(int port = -1)
        {
            if (ProcessMode == EnumProcessMode.SIMULATOR)
                return true;

            // SIMULATOR always counts as connected. Otherwise NotConnected and NotInitialized both
            // count as not connected, and any other status counts as connected.
            var status = ACCs[ActivePDIndex].GetStatusReply(false, null);
            if (status.Status == ProbeDispenser.enumStatus.NotConnected || status.Status == ProbeDispenser.enumStatus.NotInitialized)
            {
                return false;
            }

            return true;
        }
        #endregion

        #region Commands: (Pickup / Park) Tool & Full Cartridge (SPE)

        public CompletionCode PickupCommand(int toolPosition, bool parkXChangeTool)
        {
            // Times the whole pickup; the finally block compares the real time with the estimate.
            WF_RUN_TIME.eStopWatch pickupStopwatch = new WF_RUN_TIME.eStopWatch("PickupCommand()-DISPENSER", false);
            pickupStopwatch.Start();

            CompletionCode result = CompletionCode.SUCCESS;

            // POSTRUN only updates state: the task tool becomes active with zero volume and a
            // fixed -1000 entry is added to the run-time table. No motion happens.
            if (ProcessMode == EnumProcessMode.POSTRUN)
            {
                CommandBase.ActiveTool = CommandBase.TaskTool;
                CommandBase.ActiveTool.ToolVolume = 0;
                WF_RUN_TIME.AddTime(EnumWFRunTime.PickupCommand, -1000f);
                return result;
            }

            try
            {
                DbTool PickupTool = Accessories.Instance.GetXT_Tool();

                // The exchange tool is picked up only if it is not already active. The sensor
                // check below then decides success, except that parkXChangeTool false goes
                // straight to the success branch.
                if (ActiveTool != PickupTool)
                    PickUpXChangeTool(PickupTool, toolPosition);
                int sensor = 0;
                if (TheSampler.CheckTool_Pickup(ref sensor) || parkXChangeTool == false)
                {//pickup succeeded:

                    // Success branch: the exchange tool becomes active and engaged, its rack
                    // position is kept for parking, and the plunger is homed before the probe is
                    // fetched.
                    CommandBase.ActiveTool = PickupTool;
                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.ENGAGED);
                    CommandBase.ActiveTool_ParkPos = toolPosition;
                    ToolCommands.Instance.PlungerHome(CommandBase.ActiveTool);

                    if (parkXChangeTool == true)
                    {
                        // With parkXChangeTool true the arm first returns to Y 0, before the feet
                        // move and the probe pickup.
                        MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, 0, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                    }
                    ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Pickup, 0, null);
                    //engage cartidge..
                    Graphic(EnumGraphicCommandID.SamplerScreenShowCartridgeHighlight);
                    // Pause point before the probe pickup, reached with the exchange tool engaged
                    // but no probe fitted.
                    CommandBase.CanPauseHere();
                    PickupDispenserProbe();
                    return result;
                }
                else
                {//pickup failed:
                    // Failure branch: the state becomes disengaged and the user is asked whether
                    // to remove the tool. In every case the sampler is then marked uninitialised
                    // and an exception is thrown.
                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.DISENGAGED);
                    SysDebug.WriteDebug(string.Format("Failed to correctly engage the tool: {0} at tool position {1}", PickupTool.Name, toolPosition));

                    string msg = string.Format("Failed to correctly engage the tool: {0} at tool position {1}{2}Press OK to remove tool,Cancel|OK", PickupTool.Name_SafeGet(), toolPosition, Environment.NewLine);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.DisplayModalDialog, msg);
                    if (Msg.dialogReply == DialogResult.OK)
                    {//user has decided to remove the tool

                        // Removal moves the feet to fixed positions and rotates R, then relaxes
                        // the coupling at park Z to leave the tool in the rack.
                        MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, 13, Speed.F, -1, 0, Speed.G, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);//disengaged foot
                        MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, 65, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);


                        CompletionCode moveRes = CompletionCode.SUCCESS;
                        int jj = 0;
                        do
                        {
                            jj = jj + 1;
                            TheSampler.OpenCoupling(true);//relax for removing tool
                            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, m_Tool_Park_Z, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                            moveRes = ToolCommands.Instance.ToolAction(PickupTool);
                        } while (moveRes == CompletionCode.MOVE_EXTRACT_FAILED && jj < 1);

                        // The coupling is closed and the arm lifted to Z 0 and Y 0 before the
                        // active-tool fields are cleared and the system is locked, so the shared
                        // state no longer names a tool on the arm.
                        ToolCommands.Instance.CloseCoupling(PickupTool); //tighten

                        MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, 0, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                        MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, 0, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                        CommandBase.ActiveTool_ParkPos = -1;
                        CommandBase.ActiveTool = null;
                        CommandBase.ActiveTool_DeckPos = (int)DECK_POS.NON_EXIST;
                        CommandBase.ActiveInfo_PiercerInsertLength = 0;
                        CommandBase.ActiveInfo_NeedleInsertLength = 0;
                        LockCommands.Instance.LockSystem();
                    }

                    TheSampler.SetUnInit();
                    throw new Exception(string.Format("[SAMPLER:]Failed to correctly engage the tool: {0}", PickupTool.Name_SafeGet()));
                }
            }
            catch (Exception e)
            {
                // Aborted exceptions keep their original message so callers can still recognise
                // them; other errors get pickup context added.
                if (ExceptionHandler.IsAbortedException(e.Message))
                    throw new Exception(e.Message);

                SysDebug.WriteDebugInfo("Pickup command failed - " + e.Message);
                throw new Exception(ExceptionHandler.AddException(e.Message, "[COMMAND:]LH Tool Pickup Command failed"));
            }
            finally
            {
                // Runs on success and failure alike: the time report, a pause point, calibration
                // re-enabled (PickUpXChangeTool turns it off) and the executed notification.
                pickupStopwatch.Manage_RealVsEstimate_Comparison("PickupCommand() in XT_Dispenser.cs", EnumWFRunTime.PickupCommand, 0);
                CommandBase.CanPauseHere();
                Calibration.Instance.ApplyCalibration = true;
                CommandBase.OnExecuted();
            }
        }

        public void PickUpXChangeTool(DbTool XCHANGE_Tool, int toolPosition)
        {
            // Calibration stays off for the whole tool exchange; PickupCommand turns it back on in
            // its finally block.
            Calibration.Instance.ApplyCalibration = false;
            InitCalibratedPositions();

            Graphic(EnumGraphicCommandID.SamplerScreenShowRackHighlight, new string[0]);
            Graphic(EnumGraphicCommandID.DisplayActiveTool, new string[] { XCHANGE_Tool.SerialNo, "Engaging" });
            GraphicStatus(string.Format("Engaging the '{0}' tool from tool rack position {1}", XCHANGE_Tool.Name_SafeGet(), XCHANGE_Tool.ParkPosition));

            //move above tool pickup position.
            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, m_Tool_PrePickup_Z, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            // If the arm sits at negative Y, it is first brought to Y 0 at the pre-pickup Z.
            if (TheSampler.mm_Y < 0f)
            {
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, 0, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            }

            // CanPauseAfterThis(STOPPED) here and CanPauseAfterThis(NORMAL) after the coupling
            // opens bracket the push-in and coupling steps.
            CommandBase.CanPauseHere();
            CommandBase.CanPauseAfterThis(Status.Sys_Mode.STOPPED);
            // Rack X is the first X plus position times spacing. With first X 20, spacing 30 and
            // position 2, the tool sits at X 80.
            float toolx = CommandBase.m_Tool_First_X + toolPosition * CommandBase.m_Tool_Spacing_X;
            CommandBase.ActiveTipOfNeedle(XCHANGE_Tool);

            CompletionCode moveRes = CompletionCode.SUCCESS;
            int ii = 0;
            do
            {
                ii = ii + 1;
                // move to tool pickup position
                MoveCommands.Instance.MultiMove(toolx, Speed.X, 0, Speed.Y, Speed.MOVE, Speed.MOVE, 15, Speed.F, -1, 0, Speed.G, -1, 90, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                moveRes = ToolCommands.Instance.ToolAction(XCHANGE_Tool);
            } while (moveRes == CompletionCode.MOVE_EXTRACT_FAILED && ii < 1);

            // fast down over jump to zero foot to retain engagement
            // This is the key move.  It has the plunger in place, pushing agains the tool.
            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, CommandBase.m_Tool_Pickup_Y, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, m_Plunger_PreEngage_P, 40, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            // The pending-coupling state covers the gap between push-in and coupling lock. The
            // state becomes ENGAGED only after the seat lift, just before CloseCoupling.
            ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.ENGAGED_PENDING_COUPLING_LOCKED);
            CommandBase.ActiveTool_DeckPos = (int)TOOL_STATE.TOOL_STATE_ENGAGED;

            ToolCommands.Instance.OpenCoupling(XCHANGE_Tool);
            CommandBase.CanPauseAfterThis(Status.Sys_Mode.NORMAL);

            // pull up to seat plunger
            float seatLiftUp = 1.5f;
            // Lifts 1.5 above the pickup Z to seat the plunger before the coupling is closed.
            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, CommandBase.m_Tool_Pickup_Z + seatLiftUp, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.ENGAGED);
            ToolCommands.Instance.CloseCoupling(XCHANGE_Tool);

            Graphic(EnumGraphicCommandID.SamplerScreenUpdateArmCartridge, new string[] { string.Format("{0},{1},{2},{3}", -1, XCHANGE_Tool.SerialNo, 70, "Tool_0001") }); // position of cart irrelevant, since the engage is managed positionless

            //extract from tool rack
            moveRes = CompletionCode.SUCCESS;
            ii = 0;
            do
            {
                ii = ii + 1;
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, m_Tool_Extract_Z, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                moveRes = ToolCommands.Instance.ToolAction(XCHANGE_Tool);
            } while (moveRes == CompletionCode.MOVE_EXTRACT_FAILED && ii < 1);

            // Name and serial are written to the workflow report as a pickup event.
            string PickUpReportStr = "ToolName: " + XCHANGE_Tool.Name + ", ToolSerialNumber: " + XCHANGE_Tool.SerialNo;
            CommandBase.AddWFReportEvent(TaskProcedureAction.PickupTool, PickUpReportStr, "");
        }

        public CompletionCode ParkCommand(int toolPosition, bool parkXChangeTool = true)
        {
            WF_RUN_TIME.eStopWatch parkStopwatch = new WF_RUN_TIME.eStopWatch("ParkCommand()-DISPENSER", false);
            parkStopwatch.Start();

            CompletionCode result = CompletionCode.SUCCESS;

            // ActiveTool must be set here: its serial is shown first, and the washing below works
            // on it.
            Graphic(EnumGraphicCommandID.DisplayActiveTool, new string[] { CommandBase.ActiveTool.SerialNo, "Parking" });
            InitCalibratedPositions();
            CommandBase.CanPauseHere();

            // The tool is post-washed and, if it still holds liquid, emptied before parking. A
            // non-success from emptying stops the park with an exception.
            DoPostWash(CommandBase.WashSource, CommandBase.WashWaste);
            if (CommandBase.ActiveTool.ToolVolume > 0)
                result = WashCommands.Instance.EmptyTool_Wash(true, -1, 0, -1, -1, TaskVariables.VarTypes.Wash);

            if (result != CompletionCode.SUCCESS)
                throw new Exception(string.Format("[COMMAND:]Failed to wash tool {0} before parking", CommandBase.ActiveTool));

            // POSTRUN stops after the wash bookkeeping: the active tool is cleared and a fixed
            // -1000 run-time entry is added, with no motion.
            if (ProcessMode == EnumProcessMode.POSTRUN)
            {
                CommandBase.ActiveTool = null;
                WF_RUN_TIME.AddTime(EnumWFRunTime.ParkCommand, -1000f);
                return result;
            }

            Calibration.Instance.ApplyCalibration = false;
            try
            {
                // The probe is always released at its station first. A failure there becomes a
                // StoppedException, which the catch below wraps unless it is an abort.
                result = ParkDispenserProbe();
                if (result != CompletionCode.SUCCESS)
                    throw new StoppedException(string.Format("STOPPED {0}", "Probe Dispenser could not be parked correctly."));

                // With parkXChangeTool false, the exchange tool stays on the arm after the probe
                // is dropped.
                if (parkXChangeTool)
                {
                    GraphicStatus(string.Format("Parking the '{0}' tool at tool rack position {1}", CommandBase.ActiveTool.Name_SafeGet(), toolPosition));
                    ParkXChangeTool(toolPosition);
                }
                return CompletionCode.SUCCESS;
            }
            catch (Exception e)
            {
                if (ExceptionHandler.IsAbortedException(e.Message))
                    throw new Exception(e.Message);

                SysDebug.WriteDebugInfo("Park command failed - " + e.Message);
                throw new Exception(ExceptionHandler.AddException(e.Message, "[COMMAND:]Park Command failed"));
            }
            finally
            {
                parkStopwatch.Manage_RealVsEstimate_Comparison("ParkCommand() in XT_Dispenser.cs", EnumWFRunTime.ParkCommand, 0);
                Calibration.Instance.ApplyCalibration = true;
                CommandBase.OnExecuted();
            }
        }

        public void ParkXChangeTool(int toolPosition)
        {
            // Precondition: the active tool must be the exchange tool, so ParkDispenserProbe must
            // already have run.
            if (CommandBase.ActiveTool != Accessories.Instance.GetXT_Tool())
                throw new Exception("The active tool is not the XChange Tool. Please ensure the XChange Tool is the current engaged tool.");

            float toolx = CommandBase.m_Tool_First_X + toolPosition * CommandBase.m_Tool_Spacing_X;
            Graphic(EnumGraphicCommandID.SamplerScreenShowRackHighlight, new string[0]);

            // Travel happens at the optimized Z for an engaged tool. Synchronised Z is off for
            // these moves and turned back on before the coupling is opened.
            float safeZ = CommandBase.Optimized_Zpos((int)TOOL_STATE.TOOL_STATE_ENGAGED, true, false);
            MoveCommands.UseSynchronisedZ = false;
            MoveCommands.Instance.MultiMove(toolx, Speed.X, 0, Speed.Y, safeZ, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, CommandBase.m_Foot_Disengaged_R + 15, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            CommandBase.CanPauseHere();
            CommandBase.CanPauseAfterThis(Status.Sys_Mode.STOPPED);

            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, m_Tool_Park_Z, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            // Y moves to park Y plus back-off while Z stays at park Z.
            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, CommandBase.m_Tool_Park_Y + CommandBase.m_Tool_Park_Y_Backoff, Speed.Z * 0.5f, m_Tool_Park_Z, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            MoveCommands.UseSynchronisedZ = true;

            CompletionCode moveRes = CompletionCode.SUCCESS;
            int ii = 0;
            do
            {
                ii = ii + 1;
                ToolCommands.Instance.OpenCoupling(CommandBase.ActiveTool);
                moveRes = ToolCommands.Instance.ToolAction(CommandBase.ActiveTool);
            } while (moveRes == CompletionCode.MOVE_EXTRACT_FAILED && ii < 1);

            // A park sensor check or crash-recovery mode counts as success, so during crash
            // recovery the park completes without the sensor.
            if (TheSampler.CheckTool_Park() || Mode.CrashRecovery)
            {//park succeeded:
                ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.DISENGAGED);
                ToolCommands.Instance.CloseCoupling(CommandBase.ActiveTool);

                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, CommandBase.m_Tool_Park_Y, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                MoveCommands.Instance.ParkPlungerPushMove();
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, m_Tool_PrePickup_Z, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                Graphic(EnumGraphicCommandID.SamplerScreenUpdateToolParked, new string[] { string.Format("{0}", toolPosition) });
                Graphic(EnumGraphicCommandID.DisplayActiveTool, new string[] { "NoTool", "" });

                // Report text is built before ActiveTool is cleared, because the fields it reads
                // are gone afterwards.
                string ParkReportStr = "ToolName: " + CommandBase.ActiveTool.Name + ", ToolSerialNumber: " + CommandBase.ActiveTool.SerialNo;

                CommandBase.ActiveTool_ParkPos = -1;
                CommandBase.ActiveTool = null;
                CommandBase.ActiveTool_DeckPos = (int)DECK_POS.NON_EXIST;
                CommandBase.ActiveInfo_PiercerInsertLength = 0;
                CommandBase.ActiveInfo_NeedleInsertLength = 0;

                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, 0, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                // In crash recovery the arm is also lifted to Z 20 after reaching Y 0.
                if (Mode.CrashRecovery)
                {
                    MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, 20, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                }

                CommandBase.CanPauseHere();
                CommandBase.AddWFReportEvent(TaskProcedureAction.ParkTool, ParkReportStr, "");
                return;
            }

            //park failed:
            SysDebug.WriteDebug(string.Format("Failed to correctly engage the tool: {0} at tool position {1}", CommandBase.TaskTool.Name, toolPosition));
            // Failure path: a dialog is shown, the feet open and R rotates, and the coupling is
            // relaxed at park Z to leave the tool in the rack. The arm then withdraws, active-tool
            // state is cleared, the sampler is marked uninitialised and a CommandException ends
            // the call.
            string msg = string.Format("Failed to correctly park the tool: {0} at tool position {1}{2}Press OK to retry removing the tool.", CommandBase.ActiveTool.Name_SafeGet(), toolPosition, Environment.NewLine);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.DisplayModalDialog, msg);

            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, 90, Speed.F, -1, 90, Speed.G, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, 65, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

            ii = 0;
            do
            {
                ii = ii + 1;
                TheSampler.OpenCoupling(true);//relax for removing tool
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, m_Tool_Park_Z, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                moveRes = ToolCommands.Instance.ToolAction(CommandBase.ActiveTool);
            } while (moveRes == CompletionCode.MOVE_EXTRACT_FAILED && ii < 1);

            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, 0, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            ToolCommands.Instance.CloseCoupling(CommandBase.ActiveTool); //tighten
            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, 0, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

            CommandBase.ActiveTool_ParkPos = -1;
            CommandBase.ActiveTool = null;
            CommandBase.ActiveTool_DeckPos = (int)DECK_POS.NON_EXIST;
            CommandBase.ActiveInfo_PiercerInsertLength = 0;
            CommandBase.ActiveInfo_NeedleInsertLength = 0;
            CommandBase.CanPauseHere();

            TheSampler.SetUnInit();
            throw new CommandException(string.Format("Failed to correctly park the tool: {0}", CommandBase.TaskTool.Name_SafeGet()));
        }

        /// <summary>
        /// Fills the three station values from the accessory position through ref parameters;
        /// callers pass this instance's own fields.
        /// </summary>
        public void CalcConstants(float probePos, ref float stationY, ref float preEngageZ, ref float engageZ)
        {
            // Example: probePos 17 gives stationY = 55 + stationOffsetY, while probePos 16 gives
            // stationOffsetY itself. preEngageZ subtracts tool length, station height and the 5
            // offset from the base plus feet geometry. engageZ adds back the 5 and then 14.5, so
            // it lies 19.5 beyond preEngageZ.
            stationY = (probePos - 16) * matWidth + stationOffsetY;
            preEngageZ = DeckInfo.BasePos + DeckInfo.XCHANGEtoFootAtZero + CommandBase.ActualFeetThickness() - (CommandBase.ActiveTool.ToolClass.ToolLength + stationZ + preEngageZoffset);
            engageZ = preEngageZ + preEngageZoffset + engageDist;
        }

        public void PickupDispenserProbe()
        {
            try
            {
                // Only LuerConnect and XChangeLuer task tools can be fitted; any other type stops
                // before any motion.
                if (CommandBase.TaskTool.ToolClass.ToolType != ToolData.EnumToolType.LuerConnect && CommandBase.TaskTool.ToolClass.ToolType != ToolData.EnumToolType.XChangeLuer)
                {
                    throw new Exception(string.Format("Unexpected Task Tool. The Task Tool {0} is not supported for pickup.", CommandBase.TaskTool.ToolClassID));
                }

                ToolCommands.Instance.SafeToMove_Optional = false; // clears up the effect of the next few safety checks
                // A negative accessory position stops the pickup before motion. The same position
                // drives the screen highlight and CalcConstants.
                int position = ACCs[ActivePDIndex].probeDisepenserAccessoryPosition;
                if (position < 0)
                    throw new StoppedException(string.Format("STOPPED {0}", "Unexpected position value for the Probe Dispenser."));

                Graphic(EnumGraphicCommandID.SamplerScreenUpdateProbeDispenserPosition, new string[] { position.ToString() });
                CalcConstants(position, ref stationY, ref preEngageZ, ref engageZ);

                // The arm goes to the station X/Y at Z 50 with fixed feet and R before the
                // coupling is opened. It then drops to preEngageZ, and on to engageZ at a fifth of
                // Z speed.
                MoveCommands.Instance.MultiMove(stationX, Speed.X, stationY, Speed.Y, 50, Speed.Z, 13, Speed.F, -1, 0, Speed.G, -1, 55, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                // Must happen before descending, because OpenXChangeToolCoupling leaves P at the
                // measured opening position.
                OpenXChangeToolCoupling();

                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, preEngageZ, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, engageZ, Speed.Z * 0.2f, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                // The task tool becomes active only after engagement. The following P move to 70
                // at speed 5 and the later tip-of-needle lookups use it.
                CommandBase.ActiveTool = CommandBase.TaskTool;
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, 70, 5, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                // Reads the sampler position before the push-in depth is worked out.
                TheSampler.GetPosition(true);

                float extraNeedleLengthLuer = 0;
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.LuerConnect)
                    extraNeedleLengthLuer = 2; // this accounts for the length difference between a Luer Tool and a needle tool

                // stdTipOfNeedle is the tool's tip length less the Foot_NeedleEngage setting, plus
                // 2 for LuerConnect. pickupPushInDepth is base position less station height less
                // that value. Example: tip 100, setting 10 and LuerConnect give 92; with base 250
                // and station height 40 the push-in depth is 118.
                float stdTipOfNeedle = CommandBase.ActiveTipOfNeedle(CommandBase.ActiveTool, true) - SysData.UofW.Settings.GetSingle("Foot_NeedleEngage").SingleValue + extraNeedleLengthLuer;
                float pickupPushInDepth = DeckInfo.BasePos - stationZ - stdTipOfNeedle;

                Graphic(EnumGraphicCommandID.SamplerScreenUpdateArmCartridge, new string[] { string.Format("{0},{1},{2},{3}", -1, CommandBase.ActiveTool.SerialNo, 70, "Tool_" + CommandBase.ActiveTool.ToolClassID) }); // position of cart irrelevant, since the engage is managed positionless

                // LuerConnect moves both feet to the tip value at the push-in depth, turns R to
                // Foot_NeedlePickup_R and moves the feet to safety. XChangeLuer uses loosened foot
                // positions from LH_Luer instead.
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.LuerConnect)
                {
                    MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, pickupPushInDepth, Speed.Z, stdTipOfNeedle, Speed.Z, -1, stdTipOfNeedle, Speed.Z, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                    MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, SysData.UofW.Settings.GetSingle("Foot_NeedlePickup_R").SingleValue, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                    ToolCommands.Instance.MoveFootToSafety();
                }
                else if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XChangeLuer)
                {
                    ToolData.FootPositions probeArmPickUpPositions = LH_Luer.Connect.Instance.GetFootPositions(EnumFootPosition.Pickup, 55, CommandBase.ActiveTool);

                    MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, pickupPushInDepth, Speed.Z,
                        probeArmPickUpPositions.fPos, Speed.Z, -1,
                        probeArmPickUpPositions.gPos, Speed.Z, -1, // loosened feet for pickup
                        Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                }

                // Fresh probe: insert lengths are zeroed, priming is cleared, the exchange cycle
                // is counted, and the deck state is set to probe engaged. LastUsed is stored as
                // the UTC ticks of the parsed standard date before the tool record is saved.
                CommandBase.ActiveInfo_PiercerInsertLength = 0;
                CommandBase.ActiveInfo_NeedleInsertLength = 0;
                CommandBase.ActiveTool.ToolInitPrimed = false; // hasn't been aspirated with anything yet.
                CommandBase.ActiveTool.ExchangeCyclesIncrement();  // used tool exchange
                CommandBase.ActiveTool_DeckPos = (int)TOOL_STATE.TOOL_STATE_PROBE_ENGAGED;
                daltaRaDateTime dt = new daltaRaDateTime();
                CommandBase.ActiveTool.LastUsed = DateTime.Parse(dt.GetStandardDateString(false)).ToUniversalTime().Ticks;
                CommandBase.ActiveTool.SaveChanges(SysData.UofW);

                Graphic(EnumGraphicCommandID.DisplayActiveTool, new string[] { CommandBase.ActiveTool.SerialNo, "Using" });

                string PickUpReportStr = "ToolName: " + CommandBase.ActiveTool.Name + ", ToolSerialNumber: " + CommandBase.ActiveTool.SerialNo;
                CommandBase.AddWFReportEvent(TaskProcedureAction.PickupTool, PickUpReportStr, "");
            }
            catch (Exception e)
            {
                // Any failure, including the StoppedException for a bad position, is rethrown as a
                // plain Exception with pickup context.
                SysDebug.WriteDebugInfo("Pickup Probe failed - " + e.Message);
                throw new Exception(ExceptionHandler.AddException(e.Message, "Error while trying to pick up the Probe."));
            }
        }

        private void OpenXChangeToolCoupling()
        {
            // Up to three attempts. continue jumps to the while test, so each retry uses up one of
            // them.
            int retry = 3;
            do
            {
                try
                {
                    TheSampler.SendCommand_Command(String.Format("{0},{1}", "z", 2), false, true);  // relax
                    TheSampler.ShowBumpLED(false);
                    // P is driven toward pPosToOpenXChangeToolCoupling at speed 5. While that
                    // value still equals the default, a non-demo run throws right after the move,
                    // which lands in the catch below. There only a step-loss fault is accepted,
                    // and the P position reached is checked against the opened threshold.
                    MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, pPosToOpenXChangeToolCoupling, 5, 5, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

                    if (!Mode.IsDemo && pPosToOpenXChangeToolCoupling == DEFAULT_P_POS_TO_OPEN_XCHANGETOOLCOUPLING_WITH_STEPLOSS)
                    {
                        throw new Exception(@"Unexpected error while trying to open the coupling to engage the XChange Tool with the Probe. Please Contact Tech Support.");
                    }
                    break;
                }
                catch
                {
                    // The step loss is cleared from the fault state. If P is still above
                    // P_POS_COUPLING_OPENED another attempt is made; otherwise the coupling counts
                    // as open. Any other fault ends the pickup with an exception.
                    if (TheSampler.GetFault(false) == EnumFailureFault.StepLoss)  //for P: if the arm hits to a tool this number should be increased
                    {
                        TheSampler.ClearCurrentFault(true); //since we want to measure steploss and not count it as a fault!!!

                        if (TheSampler.mm_P > P_POS_COUPLING_OPENED)
                            continue;
                        else
                            break;
                    }
                    else
                    {
                        throw new Exception(@"Unexpected error while trying to open the coupling to engage the XChange Tool with the Probe. Steploss P not detected. Please Contact Tech Support.");
                    }
                }

            } while (--retry > 0);

            // After the attempts, P must be at or below the threshold outside demo mode; otherwise
            // an exception reports possible breakage.
            if (!Mode.IsDemo && TheSampler.mm_P > P_POS_COUPLING_OPENED)
            {
                throw new Exception(@"Unexpected error while trying to open the coupling to engage the XChange Tool with the Probe. Possible breakage of the XChange Tool. Please Contact Tech Support.");
            }

            TheSampler.SendCommand_Command(String.Format("{0},{1}", "z", 0), false, true); // re-tighten (normal)
            TheSampler.ShowBumpLED(true);

            // On the first opening, the P reached is stored in the static field, so later calls
            // move straight there without a step loss. P then backs out to 69 and returns to the
            // learned position at speed 5.
            if (pPosToOpenXChangeToolCoupling == DEFAULT_P_POS_TO_OPEN_XCHANGETOOLCOUPLING_WITH_STEPLOSS)
            {
                pPosToOpenXChangeToolCoupling = TheSampler.mm_P;
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, 69, 15, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, pPosToOpenXChangeToolCoupling, 5, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            }
        }

        public CompletionCode ParkDispenserProbe()
        {
            CompletionCode result = CompletionCode.SUCCESS;

            // A negative accessory position returns MOVE_EXTRACT_FAILED without moving, which
            // ParkCommand turns into a StoppedException.
            int position = ACCs[ActivePDIndex].probeDisepenserAccessoryPosition;
            if (position < 0)
                return CompletionCode.MOVE_EXTRACT_FAILED;

            Graphic(EnumGraphicCommandID.SamplerScreenUpdateProbeDispenserPosition, new string[] { position.ToString() });
            CalcConstants(position, ref stationY, ref preEngageZ, ref engageZ);

            // Safe travel Z for a probe-engaged tool, reduced by the maximum piercer protrusion,
            // is reached before the move to the station.
            float safeZ_ToMove_Y = Optimized_Zpos((int)TOOL_STATE.TOOL_STATE_PROBE_ENGAGED, true, false);
            safeZ_ToMove_Y -= MaxPiercerProtrusion();
            if (TheSampler.mm_Z > safeZ_ToMove_Y)
            {  // if we're higher than we need to be, lower the tool
                result = MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, safeZ_ToMove_Y, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            }

            result = MoveCommands.Instance.MultiMove(stationX, Speed.X, stationY, Speed.Y, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            CommandBase.CanPauseHere();

            // Drop sequence: the feet go to the tip of needle, R to disengaged, Z to
            // DROP_PROBE_Z_POS with fixed feet, then P to the learned coupling-open position to
            // release the probe.
            float stdTipOfNeedle = CommandBase.ActiveTipOfNeedle(CommandBase.ActiveTool, true);
            result = MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, stdTipOfNeedle, Speed.F, -1, stdTipOfNeedle, Speed.G, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            result = MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, CommandBase.m_Foot_Disengaged_R, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            result = MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, DROP_PROBE_Z_POS, Speed.Z, 15, Speed.F, -1, 0, Speed.G, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            result = MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, pPosToOpenXChangeToolCoupling, Speed.P, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

            // Report text is taken from the probe before ActiveTool switches back to the exchange
            // tool.
            string ParkReportStr = "ToolName: " + CommandBase.ActiveTool.Name + ", ToolSerialNumber: " + CommandBase.ActiveTool.SerialNo;
            CommandBase.ActiveTool = Accessories.Instance.GetXT_Tool();
            Graphic(EnumGraphicCommandID.SamplerScreenUpdateArmCartridge, new string[] { string.Format("{0},{1},{2},{3}", -1, CommandBase.ActiveTool.SerialNo, 70, "Tool_0001") }); // position of cart irrelevant, since the engage is managed positionless

            // The arm lifts to Z 50 and P returns to 70. The method returns the result of this
            // last move, because each move overwrites result.
            result = MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, 50, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            result = MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, 70, Speed.P, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

            CommandBase.ActiveTool_DeckPos = (int)TOOL_STATE.TOOL_STATE_PROBE_ENGAGED;
            // Sending -1 clears the dispenser position highlight on the screen.
            CommandBase.Graphic(EnumGraphicCommandID.SamplerScreenUpdateProbeDispenserPosition, new string[] { "-1" });

            CommandBase.AddWFReportEvent(TaskProcedureAction.ParkTool, ParkReportStr, "");

            return result;
        }

        public CompletionCode DisengageSPECartridge(wfDeckGroup dg)
        {
            CompletionCode result = CompletionCode.SUCCESS;

            // Target Z is the base position less the rack object height plus 65. Example: base 200
            // and object height 40 give 95. The arm moves only when its set Z is greater than that
            // value.
            float correctZPos = DeckInfo.BasePos - (dg.CurrentRack.ObjHeight + 65);
            if (ProcessMode == EnumProcessMode.POSTRUN)
            {
                // POSTRUN only records the sub-tool as disengaged, with no motion.
                CommandBase.UpdateActiveSubToolData("0000", dg, -1, SubToolStatus.Disengaged);
                return result;
            }

            if (TheSampler.mm_ZSet > correctZPos)
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, correctZPos, Speed.Z, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

            CommandBase.UpdateActiveSubToolData("0000", dg, -1, SubToolStatus.Disengaged);
            return result;
        }

        public void EngageSPECartridge_XT_DispenserLuer(wfDeckGroup dg, ref float subtoolTop)
        {

            Description(string.Format("Engage the next SPE cartridge from the SPE rack at position {0} to the tool", dg.StartPos));

            // Only NORMAL and POSTRUN proceed. POSTRUN stops after the object is chosen and the
            // engagement is recorded.
            if (CommandBase.ProcessMode != EnumProcessMode.NORMAL && CommandBase.ProcessMode != EnumProcessMode.POSTRUN)
                return;

            ToolData.FootPositions SPECartridgeEngageFootPositions = Instance.GetFootPositions(EnumFootPosition.Pickup, -1, CommandBase.ActiveTool); // find R position that accords to the specified foot mode

            // The group advances to its next object when sub-tool touch-off is disabled or no
            // object has been chosen yet; otherwise the current object is reused.
            if (CommandBase.WorkflowRunSubToolTouchOffEnabled == false || dg.CurrentObjIndex < 0)
            {
                dg.AllowSetNextObject = true;
                TubeCommands.Instance.GotoNextObject(dg);
            }

            int currentPos = 0;
            DbRack rackPos = null;
            // Maps the logical object index to a physical rack and position; the position is
            // stored in CurrentPosIndex and the rack position is recorded with the sub-tool.
            CommandBase.GetPhysicalTranslation(dg, dg.CurrentObjIndex, out rackPos, out currentPos);
            dg.CurrentPosIndex = currentPos;

            if (CommandBase.ProcessMode == EnumProcessMode.POSTRUN)
            {
                CommandBase.UpdateActiveSubToolData("0909", dg, rackPos.Position, SubToolStatus.Engaged);
                return;
            }

            subtoolTop = ((wfObj)dg.DeckObjects[dg.CurrentObjIndex]).ObjHeight;

            // Engagement length is the sum of the connector length of sub-tool class 0909, the
            // tool's end-to-connection length and its engagement deviation.
            float SubToolEngagementLength = SysData.UofW.SubToolClasses.GetSingle("0909").SubToolConnectorLength + CommandBase.ActiveTool.ToolClass.ToolEndToConnectionPointLength + CommandBase.ActiveTool.ToolClass.SubToolEngagementLengthDeviation;
            float LuerCompressionLength = SysData.UofW.Settings.GetSingle("Default_Luer_Compression").SingleValue;
            // Three descents follow. The first goes to Z less the engagement length at half speed,
            // with feet at 0 and R 55, where Z puts the tip 6 below the object top. The second
            // goes to Z itself at a tenth of speed, and the third goes deeper by engagement length
            // plus Luer compression. Example: top 50, engagement 8 and compression 1 give tip
            // targets 44 and then 41.
            float touchOffGap = -6;
            float Z = CommandBase.Z_At_ToolTipAboveDeck(subtoolTop + touchOffGap);
            float F = 0f;
            float G = 0f;
            TheSampler.FeetSeparation();

            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Z - SubToolEngagementLength, Speed.Z * 0.5F, F, Speed.F, -1, G, Speed.G, -1, 55, Speed.R, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Z, Speed.Z * 0.1F, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
            Z = CommandBase.Z_At_ToolTipAboveDeck(subtoolTop - SubToolEngagementLength - LuerCompressionLength);
            MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, Z, Speed.Z * 0.1F, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);

            CommandBase.UpdateActiveSubToolData("0909", dg, rackPos.Position, SubToolStatus.Engaged);
        }
        #endregion

        #region Commands: Prime / Wash / Clean

        public CompletionCode PurgeCommand(ProbeDispenser.StatusReply currentStatus, wfDeckGroup purgeSourceGroup, wfDeckGroup purgeToDeckGroup, TaskVariables tv, bool isPostWash = false)
        {
            CompletionCode result = CompletionCode.SUCCESS;

            // A positive rinse time rinses the tool before the purge.
            if (tv.RinseTime > 0)
                RinseCommand(tv.RinseTime, true);

            string stateStr = isPostWash ? "Wash" : "Purge";
            Description(string.Format(stateStr + " the Dispenser {0} times with {1} µL of {2} from {3}", isPostWash ? tv.WashCycles : tv.PrimeCycles, isPostWash ? tv.WashVolume : tv.PrimeVolume, LiquidID, purgeSourceGroup.Description));
            string stateStr2 = isPostWash ? "Wash" : "Prime";
            Description(string.Format("/info/(" + stateStr + " Aspirate flowrate: {0} µL/sec, " + stateStr2 + " Dispense flowrate: {1} µL/sec , " + stateStr2 + " Aspirate Pause: {2} sec, " + stateStr2 + " Dispense Pause {3} sec)", isPostWash ? tv.WashAspirateFlowrate : tv.PrimeAspirateFlowrate, isPostWash ? tv.WashDispenseFlowrate : tv.PrimeDispenseFlowrate, isPostWash ? tv.WashAspiratePause : tv.PrimeAspiratePause, isPostWash ? tv.WashDispensePause : tv.PrimeDispensePause));

            // Descriptions are written in every mode; only NORMAL and POSTRUN go on to move or
            // purge.
            if (ProcessMode != EnumProcessMode.NORMAL && ProcessMode != EnumProcessMode.POSTRUN)
                return result;

            OnExecuting();

            // A post-wash routes by tv.WashWaste and a purge by tv.PrimeFirstToMethod. The literal
            // WASTE STATION picks PurgeToWaste, a TUBE target group picks PurgeToTube, and
            // anything else is rejected.
            string tempo = isPostWash ? tv.WashWaste : tv.PrimeFirstToMethod;
            try
            {
                if (tempo == "WASTE STATION")
                {
                    result = PurgeToWaste(currentStatus, purgeSourceGroup, tv, isPostWash);
                }
                else if (purgeToDeckGroup != null && purgeToDeckGroup.IsType("TUBE"))
                {
                    result = PurgeToTube(currentStatus, purgeSourceGroup, purgeToDeckGroup, tv, isPostWash);
                }
                else
                {
                    throw new Exception("The rack used to purge the Probe Dispenser is not allowed.");
                }

                // A non-success result becomes a StoppedException, which the catch wraps as a
                // Prime procedure error.
                if (result != CompletionCode.SUCCESS)
                {
                    throw new StoppedException("#MSG# Dispenser could not be successfully completed");
                }

                // Only a post-wash marks the wash state as Primed.
                if (isPostWash)
                {
                    WashCommands.Instance.SetWashedState(EnumWashState.Primed);
                }

                return result;
            }
            catch (Exception e)
            {
                if (ExceptionHandler.IsAbortedException(e.Message))
                    throw new Exception(e.Message);

                SysDebug.WriteDebugInfo("Prime procedure failed - " + e.Message);
                throw new Exception(string.Format("[PROCEDURE:] {0}|{1}", "Prime", e.Message));
            }
            finally
            {
                OnExecuted();
            }
        }

        public CompletionCode PurgeToWaste(ProbeDispenser.StatusReply currentStatus, wfDeckGroup purgeSourceDeckGroup, TaskVariables tv, bool isPostWash = false)
        {
            CompletionCode result = CompletionCode.SUCCESS;

            // Wash values are used for a post-wash and Prime values otherwise. When priming, the
            // final rinse lasts 1 second instead of tv.RinseTime.
            float rinsingTime = isPostWash ? tv.RinseTime : 1;
            float dispenseVolume = isPostWash ? tv.WashVolume : tv.PrimeVolume;
            int primeCycles = isPostWash ? tv.WashCycles : tv.PrimeCycles;
            float dispensePause = isPostWash ? tv.WashDispensePause : tv.PrimeDispensePause;
            float aspiratePause = isPostWash ? tv.WashAspiratePause : tv.PrimeAspiratePause;
            float dispenseFlowrate = isPostWash ? tv.WashDispenseFlowrate : tv.PrimeDispenseFlowrate;
            float aspirateFlowrate = isPostWash ? tv.WashAspirateFlowrate : tv.PrimeAspirateFlowrate;
            string stateStr = isPostWash ? "Washing" : "Priming";

            try
            {
                // Move tool to waste:
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XChangeLuer)
                {
                    // XChangeLuer tools pass false as the last MoveToolToFrontOfWash flag; other
                    // tools pass true.
                    ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true, false);
                }
                else
                {
                    ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true, true);
                }
                ToolCommands.Instance.MoveToolToWaste(true, 5f);
                // The wash pump runs once the tool is at waste; the simulator flag comes from
                // ProcessMode.
                TheSampler.WashPump(CommandBase.ActiveTool, 50, 100, 0, ProcessMode == EnumProcessMode.SIMULATOR);
                // The pump is reinitialised if the status shows an init or home error, and it must
                // report initialised before any dispense.
                InitialisePump(currentStatus);
                if (!ACCs[ActivePDIndex].IsInit())
                {
                    throw new Exception("The Probe Dispenser could not be initialised.");
                }

                // ... expel the initial dead space up the needle ...
                DispenseCommands.Instance.Dispense(TaskData.AspDispType.PostWash, null, 0, InitPumpDispenseFlowrate, dispensePause, 1, true, true, false, 0, false, true);

                // ... and through the needle:
                for (int cycleNo = 0; cycleNo < primeCycles; cycleNo++)
                {
                    // Each cycle shows its progress, then aspirates and dispenses the full cycle
                    // volume with doFirstAspiration true. AspirateDispense ends each chunk with a
                    // dispense to step 0, so every cycle starts empty.
                    Graphic(EnumGraphicCommandID.DisplayOperationMode, new string[] { stateStr + " the Probe Dispenser with " + dispenseVolume + " µL from " + purgeSourceDeckGroup.Name + " (" + (cycleNo + 1) + " of " + primeCycles + " cycles)" });

                    AspirateDispense(TaskData.AspDispType.PostWash, purgeSourceDeckGroup, null, dispenseVolume, aspirateFlowrate, aspiratePause, dispenseFlowrate, dispensePause, true);
                }

                // XChangeLuer tools return before the final rinse; other tools rinse for
                // rinsingTime.
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XChangeLuer)
                {
                    // Do not rinse in this case
                    return result;
                }

                RinseCommand(rinsingTime, true);
            }
            catch (Exception e)
            {
                // Rethrown keeping only the message; PurgeCommand adds the procedure context.
                throw new Exception(e.Message);
            }
            return result;
        }

        public CompletionCode PurgeToTube(ProbeDispenser.StatusReply currentStatus, wfDeckGroup purgeSourceDeckGroup, wfDeckGroup purgeToDeckGroup, TaskVariables tv, bool isPostWash = false)
        {
            CompletionCode result = CompletionCode.SUCCESS;

            // XChangeLuer tools skip tube purging entirely and report success.
            if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XChangeLuer)
            {
                return result;
            }

            float dispenseVolume = isPostWash ? tv.WashVolume : tv.PrimeVolume;
            int primeCycles = isPostWash ? tv.WashCycles : tv.PrimeCycles;
            float dispensePause = isPostWash ? tv.WashDispensePause : tv.PrimeDispensePause;
            float aspiratePause = isPostWash ? tv.WashAspiratePause : tv.PrimeAspiratePause;
            float dispenseFlowrate = isPostWash ? tv.WashDispenseFlowrate : tv.PrimeDispenseFlowrate;
            float aspirateFlowrate = isPostWash ? tv.WashAspirateFlowrate : tv.PrimeAspirateFlowrate;

            try
            {
                // Prime from deck group.
                int currentPort = purgeSourceDeckGroup.StartPos;

                // A group with no current object starts at index 0. currentPort is the source
                // StartPos, which is passed to the separate aspirations below.
                if (purgeToDeckGroup.CurrentObjIndex < 0)
                    purgeToDeckGroup.CurrentObjIndex = 0;

                // volSub is the first chunk of the split volume, aspirated separately before each
                // AspirateDispense call. Example: MaxVolume 1000 and dispenseVolume 2100 give
                // chunks 1000, 550, 550, so volSub is 1000.
                float volSub = GetVolumeSeries(dispenseVolume)[0];

                for (int cycleNo = 0; cycleNo < primeCycles; cycleNo++)
                {
                    Graphic(EnumGraphicCommandID.DisplayOperationMode, new string[] { "Priming the Probe Dispenser with " + dispenseVolume + " µL from " + purgeSourceDeckGroup.Name + " (" + (cycleNo + 1) + " of " + primeCycles + " cycles)" });

                    // Cycle 0 first withdraws from any current target. TrackVolumeInDispense
                    // returning Current keeps the current tube; any other reply moves to the next
                    // tube.
                    if (cycleNo == 0)
                        DisconnectTarget();

                    string volumeInDispenseResult = TubeCommands.Instance.TrackVolumeInDispense(purgeToDeckGroup, dispenseVolume);

                    // From the second cycle on, the first chunk is aspirated here before the move
                    // to the target, because AspirateDispense below runs with doFirstAspiration
                    // false.
                    if (cycleNo > 0)
                    {
                        AspirateCommands.Instance.Aspirate(TaskData.AspDispType.Aspirate, purgeSourceDeckGroup, volSub, 0f, aspirateFlowrate, aspiratePause, 0f, true, true, 0f, currentPort, true);
                    }

                    if (volumeInDispenseResult == "Current")
                    {
                        TubeCommands.Instance.GotoCurrentObject(purgeToDeckGroup, false);
                    }
                    else
                    {
                        // Moving to a new tube requires leaving the old one. On cycle 0 the
                        // connection is made in the block below instead.
                        DisconnectTarget();
                        TubeCommands.Instance.GotoNextObject(purgeToDeckGroup, daltaRaSampler.MoveMode.MoveSafe, false, true, false);
                        if (cycleNo > 0)
                            ConnectToTarget(purgeToDeckGroup);
                    }

                    if (cycleNo == 0)
                    {
                        // Do an initial connection that will stay for the rest of the purge collection loops:
                        ConnectToTarget(purgeToDeckGroup);
                        // The pump is initialised only after the first connection and must report
                        // initialised before anything is dispensed into the tube.
                        InitialisePump(currentStatus);
                        if (!ACCs[ActivePDIndex].IsInit())
                        {
                            throw new Exception("The Probe Dispenser could not be initialised.");
                        }

                        // Then, serparately in 2 parts, do an initial dispense
                        //  plus a 1st aspiration for the first of all subsequent aspirate-dispense  loops:
                        DispenseCommands.Instance.Dispense(TaskData.AspDispType.TubeRacked, purgeToDeckGroup, 0, InitPumpDispenseFlowrate, dispensePause, 1, true, true, false, 0, false, true);
                        AspirateCommands.Instance.Aspirate(TaskData.AspDispType.Aspirate, purgeSourceDeckGroup, volSub, 0f, aspirateFlowrate, aspiratePause, 0f, true, true, 0f, currentPort, true);
                    }

                    // Every cycle then dispenses the first chunk and runs an aspirate-dispense
                    // pair for each further chunk.
                    AspirateDispense(TaskData.AspDispType.TubeRacked, purgeSourceDeckGroup, purgeToDeckGroup, dispenseVolume, aspirateFlowrate, aspiratePause, dispenseFlowrate, dispensePause, false);
                }

                // The needle is withdrawn once, after all cycles.
                ToolCommands.Instance.ExtractNeedle(false);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }

            // The result comes from the purge steps run here.
            return result;
        }

        public CompletionCode ConnectToTarget(wfDeckGroup purgeToDeckGroup, bool asLuer = false, float piecerPos = Speed.MOVE, float needlePos = Speed.MOVE)
        {
            // XChangeLuer tools, or callers passing asLuer, connect through the Luer engage.
            // Otherwise the needle moves to the aspirate position with the given piercer and
            // needle positions.
            if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XChangeLuer || asLuer)
            {
                return LH_Luer.Instance.Engage(purgeToDeckGroup);
            }
            else
            {
                return ToolCommands.Instance.MoveToolTo(EnumToolPosition.Aspirate, purgeToDeckGroup, piecerPos, needlePos);
            }
        }
        public CompletionCode DisconnectTarget(bool asLuer = false)
        {
            // Same tool-type choice as ConnectToTarget: a Luer extract or a needle extraction.
            if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XChangeLuer || asLuer)
            {
                return LH_Luer.Instance.Extract();
            }
            else
            {
                return ToolCommands.Instance.ExtractNeedle(false);
            }
        }
        public CompletionCode RinseCommand(float seconds, bool withMoveToWash)
        {
            CompletionCode result = CompletionCode.SUCCESS;

            // A zero duration returns at once, without even a wash-state change.
            if (seconds == 0)
                return result;

            WF_RUN_TIME.eStopWatch probeRinseStopwatch_Init = null;
            WF_RUN_TIME.eStopWatch probeRinseStopwatch_Rinse = null;

            CommandBase.Description(String.Format("Rinse tool for {0} Secs", seconds));

            // Outside NORMAL and POSTRUN the tool is marked rinsed without moving, so later
            // wash-state checks see a rinse.
            if (CommandBase.ProcessMode != EnumProcessMode.NORMAL && CommandBase.ProcessMode != EnumProcessMode.POSTRUN)
            {
                WashCommands.Instance.SetWashedState(EnumWashState.Rinsed);
                return result;
            }

            OnExecuting();
            try
            {
                if (withMoveToWash == true)
                {
                    // The tool is disconnected and brought to the front of the wash unless it is
                    // already at wash or waste. It is then moved into the wash from wherever it
                    // is, and the deck position is set to wash.
                    DisconnectTarget();

                    if (CommandBase.ActiveTool_DeckPos != (int)TOOL_STATE.TOOL_STATE_WASH && CommandBase.ActiveTool_DeckPos != (int)TOOL_STATE.TOOL_STATE_WASTE)
                    {
                        ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true, true);
                    }
                    if (CommandBase.ActiveTool_DeckPos == (int)TOOL_STATE.TOOL_STATE_WASTE)
                    {
                        ToolCommands.Instance.MoveToolFromWasteToWash();
                    }
                    else if (CommandBase.ActiveTool_DeckPos != (int)TOOL_STATE.TOOL_STATE_WASTE)
                    {
                        result = ToolCommands.Instance.MoveToolToWash(false);
                    }
                    CommandBase.ActiveTool_DeckPos = (int)TOOL_STATE.TOOL_STATE_WASH;
                }

                // POSTRUN adds a fixed -1000 move-time entry. NORMAL starts a stopwatch whose
                // elapsed time is stored in m_extraInfo once the insertion move ends.
                if (CommandBase.ProcessMode == EnumProcessMode.POSTRUN)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.RinseCommand_MovesInit, -1000f);
                }
                else if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                {
                    probeRinseStopwatch_Init = new WF_RUN_TIME.eStopWatch("RinseCommand()-XT_Dispenser [Moves]", false);
                    probeRinseStopwatch_Init.Start();
                }

                // G is the current G position less the top of needle, less 0.5. F is the wash foot
                // offset plus the safe recess, less 1. Example: offset 4 and recess 2 give F = 5,
                // so Z advances by 5 while the F foot moves by -5 and the G foot by -G.
                float G = TheSampler.mm_G - CommandBase.ActiveTopOfNeedle();
                G -= 0.5f;
                float zOffset = 1f;
                float F = SysData.UofW.Settings.GetSingle("Wash_Foot_Offset").SingleValue + CommandBase.SafeNeedleRecess - zOffset;  // insert needle just far enough in so we can still see the tip (1 mm max).

                // Quick loose Z position for the first few mm, forward after that to wash depth
                MoveCommands.Instance.MultiMove(Speed.MOVE, Speed.MOVE, Speed.MOVE, Speed.MOVE, TheSampler.mm_Z + F, Speed.FZ, TheSampler.mm_F - F, Speed.FZ, -1, TheSampler.mm_G - G, Speed.FZ, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, Speed.MOVE, -1, Speed.MOVE, 0, Speed.MOVE, 0, FEET_TYPE_TO_MOVE, FootMoveMode.MoveTouch);
                // Shared insert lengths are set from the same values: piercer F minus G, needle F.
                CommandBase.ActiveInfo_PiercerInsertLength = F - G;
                CommandBase.ActiveInfo_NeedleInsertLength = F;

                if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                    probeRinseStopwatch_Init.m_extraInfo = probeRinseStopwatch_Init.ForceStopInternal();

                // The wash pump starts, PlungerPause holds for the rinse time, and the wash pumps
                // shut down before the tool is pulled out, moved back to the deck and its feet
                // made safe.
                TheSampler.WashPump(CommandBase.ActiveTool, -1, -1, -1000, ProcessMode == EnumProcessMode.SIMULATOR);
                CommandBase.PlungerPause(seconds);
                if (CommandBase.ProcessMode == EnumProcessMode.POSTRUN)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.RinseCommand_PauseOnly, Speed.MOVE);
                }
                else if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                {
                    probeRinseStopwatch_Rinse = new WF_RUN_TIME.eStopWatch("RinseCommand()-XT_Dispenser [Rinse]", false);
                    probeRinseStopwatch_Rinse.Start();
                }

                TheSampler.WashPumps_AutoShutdown(CommandBase.ActiveTool, ProcessMode == EnumProcessMode.SIMULATOR);

                // Done, pull out
                result = DisconnectTarget();
                ToolCommands.Instance.MoveFromWashToDeck();
                result = ToolCommands.Instance.MoveFootToSafety(footMove: EnumFootPosition.Aspirate);
                WashCommands.Instance.SetWashedState(EnumWashState.Rinsed);

                if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                {
                    probeRinseStopwatch_Rinse.m_extraInfo = probeRinseStopwatch_Rinse.ForceStopInternal();
                }

                return result;
            }
            catch (Exception e)
            {
                SysDebug.WriteDebugInfo("Rinse procedure failed - " + e.Message);
                throw new Exception(String.Format("[PROCEDURE:] {0}|{1}", "Rinse Needle", e.Message));
            }
            finally
            {
                // Only NORMAL creates stopwatches. Each one holding a double elapsed time is
                // stopped with a real-versus-estimate string for its phase.
                if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                {
                    double realDuration_init = 0;
                    if (probeRinseStopwatch_Init != null && probeRinseStopwatch_Init.m_extraInfo is double)
                    {
                        realDuration_init = (double)probeRinseStopwatch_Init.m_extraInfo;
                        probeRinseStopwatch_Init.Stop(probeRinseStopwatch_Init.Make_RealVsEstimate_ComparisonString("RinseCommand() in XT_Dispenser.cs [Moves]", WF_RUN_TIME.GetProcessTime(EnumWFRunTime.RinseCommand_MovesInit), realDuration_init), realDuration_init);
                    }

                    if (probeRinseStopwatch_Rinse != null && probeRinseStopwatch_Rinse.m_extraInfo is double)
                    {
                        realDuration_init = (double)probeRinseStopwatch_Rinse.m_extraInfo;
                        probeRinseStopwatch_Rinse.Stop(probeRinseStopwatch_Rinse.Make_RealVsEstimate_ComparisonString("RinseCommand() in XT_Dispenser.cs [Rinse]", WF_RUN_TIME.GetProcessTime(EnumWFRunTime.RinseCommand_PauseOnly), realDuration_init), realDuration_init);
                    }
                }

                CommandBase.OnExecuted();
            }
        }

        #endregion

        #region Commands: Aspirate / Dispense

        public float PlungerCoefficient
        {
            get
            {
                // Steps per µL are 100 × PlungerLength / MaxVolume; plunger length 60 with
                // MaxVolume 1000 gives 6. With MaxVolume 0 or less the last computed value is
                // returned, which is 0 before any computation.
                if (CommandBase.ActiveTool.ToolClass.MaxVolume > 0)
                {
                    m_plungerCoefficient = mm_to_PSteps * CommandBase.ActiveTool.ToolClass.PlungerLength / CommandBase.ActiveTool.ToolClass.MaxVolume;
                }
                return m_plungerCoefficient;
            }
        }

        public int ConvertVolumeToSteps(float volume)// convert volume to pump steps
        {
            // The calibration factor is applied and the result truncated to int: 250 µL at 6 steps
            // per µL with factor 1.0 gives 1500 steps.
            return (int)(volume * PlungerCoefficient * CommandBase.ActiveTool.CalibrationCorrectionFactor);
        }

        public int ConvertFlowRate_to_Hz(float flowRate)
        {
            // The result is truncated. For MaxVolume 1000 at 450 µL/s the exact product lands a
            // hair below 108, so the cast gives 107.
            return (int)(flowRate * (CommandBase.ActiveTool.ToolClass.MaxVolume / MaxFlowrate));
        }

        public float ConvertVolumeTo_mm(float volume)
        {
            // Unlike the step conversion, this uses the class VolumeCoefficient, still scaled by
            // the calibration factor.
            return volume * CommandBase.ActiveTool.ToolClass.VolumeCoefficient * CommandBase.ActiveTool.CalibrationCorrectionFactor;
        }

        public VolData MaxAliquots(float[] aspVols, int startindex, wfDeckGroup dg, int aspPort)
        {
            // Counts how many aliquots from startindex fit into one full tool. An aliquot that
            // fits must be covered by the tube's available volume together with those already
            // counted; otherwise a StoppedException names the port. The first aliquot that does
            // not fit ends the count. Example: MaxVolume 1000 and aliquots 400, 400, 400 give 2
            // aliquots and 800 µL, needing at least 800 available.
            int alqCnt = aspVols.Count();
            float remainingToolCapaity = CommandBase.ActiveTool.ToolClass.MaxVolume;
            VolData data = new VolData();
            for (int alq = startindex; alq < alqCnt; alq++)
            {
                //The maximum tool volume must not be exceeded,
                //and the source must hold at least the volume to aspirate.

                if (remainingToolCapaity >= aspVols[alq] && dg.AvailableInTubeVolume(0) < data.totalVolume_Aliquots + aspVols[alq])
                    throw new StoppedException(string.Format("Insufficient volume in tube connected to port {0} of the probe dispenser", aspPort));

                if (remainingToolCapaity >= aspVols[alq])
                {
                    data.aliquots += 1;
                    data.totalVolume_Aliquots += aspVols[alq];
                    remainingToolCapaity -= aspVols[alq];
                }
                else
                {
                    break;
                }
            }
            return data;
        }

        public CompletionCode AspirateDispense(TaskData.AspDispType type, wfDeckGroup sourceGroup, wfDeckGroup targetGroup, float volume, float aspFlowrate, float aspPause, float dispFlowrate, float dispPause, bool doFirstAspiration = false)
        {
            float[] aspVolArr = new float[1];
            aspVolArr[0] = volume;
            // Single-volume form: wraps the volume in an array and uses index 0.
            return AspirateDispense(type, sourceGroup, targetGroup, aspVolArr, 0, aspFlowrate, aspPause, dispFlowrate, dispPause, doFirstAspiration);
        }

        public CompletionCode AspirateDispense(TaskData.AspDispType type, wfDeckGroup sourceGroup, wfDeckGroup outputGroup, float[] volumes, int index, float aspFlowrate, float aspPause, float dispFlowrate, float dispPause, bool doFirstAspiration = false)
        {
            WF_RUN_TIME.eStopWatch probeAspDispStopwatch = null;
            // In NORMAL mode a stopwatch times the whole call; m_extraInfo starts at 0 and later
            // holds the estimated pump time.
            if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
            {
                probeAspDispStopwatch = new WF_RUN_TIME.eStopWatch("AspirateDispense()-XT_Dispenser.cs [cycle = 0]", false);
                probeAspDispStopwatch.Start();
                probeAspDispStopwatch.m_extraInfo = (double)0; // store the cycletime here.............................
            }

            CompletionCode result = CompletionCode.SUCCESS;

            if (ProcessMode != EnumProcessMode.NORMAL && ProcessMode != EnumProcessMode.POSTRUN)
                return result;

            try
            {
                // A negative index is treated as 0. Only volumes[index] is used, split into chunks
                // by GetVolumeSeries.
                if (index < 0)
                    index = 0;

                volSeries = GetVolumeSeries(volumes[index]);
                if (volSeries.Count == 0)
                {
                    throw new Exception("Error while calculating the volume to aspirate/dispense.");
                }

                OnExecuting();

                // Flow rates are capped at the shared maxima only when those maxima are positive.
                if (CommandBase.AspMaxFlowrate > 0 && aspFlowrate > CommandBase.AspMaxFlowrate)
                    aspFlowrate = CommandBase.AspMaxFlowrate;

                if (CommandBase.DispMaxFlowrate > 0 && dispFlowrate > CommandBase.DispMaxFlowrate)
                    dispFlowrate = CommandBase.DispMaxFlowrate;

                float aspFreq = ConvertFlowRate_to_Hz(aspFlowrate);
                float dispFreq = ConvertFlowRate_to_Hz(dispFlowrate);

                string port = "";
                if (sourceGroup != null)
                {
                    // Source StartPos 0 aspirates through TopPort and 1 through SidePort; other
                    // values or a null source throw. Dispense always goes through the Probe port.
                    if (sourceGroup.StartPos == 0)
                    {
                        port = TopPort;
                    }
                    else if (sourceGroup.StartPos == 1)
                    {
                        port = SidePort;
                    }
                    else
                    {
                        throw new Exception("Invalid aspiration port.");
                    }
                }
                else
                {
                    throw new Exception("Unknown source group to aspirate/dispense.");
                }

                // Only the aspirate pause is clamped here; dispPause is used as given for the
                // final PlungerPause.
                if (aspPause < MinimumPause)
                {
                    aspPause = MinimumPause;
                }
                else if (aspPause > MaximumPause)
                {
                    aspPause = MaximumPause;
                }

                // Builds one string for the whole series. Chunk 0 gets an optional aspirate
                // segment and always a dispense to step 0. Later chunks are grouped by equal
                // volume: the first chunk of a run writes g plus an aspirate-dispense pair for
                // that volume. The last chunk of the run, or the one before a different volume,
                // writes G with the run length. Example: 1000, 1000, 550, 550 gives the chunk-0
                // segments, then g…G1 for 1000 and g…G2 for 550.
                string combCmd = "";
                int sameVolCounter = 0;
                float accumTele = 0;
                for (int i = 0; i < volSeries.Count; i++)
                {
                    if (i == 0)
                    {
                        if (doFirstAspiration == true)
                            combCmd += String.Format(@"{0}V{1}A{2}M{3}", port, aspFreq, AbsoluteStepPosition(volSeries[i], false), aspPause * 1000);
                        //We have left the dispense(without aspiration) preboost for first iteration in all cases, due to wash.xls, 

                        combCmd += String.Format(@"{0}V{1}A{2}M{3}", Probe, dispFreq, 0, DispensePauseSentToPump);
                    }
                    else
                    {
                        if (volSeries.Count > 1)
                        {
                            sameVolCounter++; // we do init to it ... 
                            if (sameVolCounter == 1) // we initialize the loop...
                            {
                                // Aspirate targets are absolute steps from zero
                                // (useCurrentPosition false), since every chunk follows a dispense
                                // to step 0.
                                combCmd += String.Format(@"g{0}V{1}A{2}M{3}{4}V{5}A{6}M{7}", port, aspFreq, AbsoluteStepPosition(volSeries[i], false), aspPause * 1000, Probe, dispFreq, 0, DispensePauseSentToPump);
                            }
                            if ((i + 1) < volSeries.Count && (volSeries[i] != volSeries[i + 1]) || i == (volSeries.Count - 1))
                            {
                                combCmd += String.Format(@"G{0}", sameVolCounter);
                                sameVolCounter = 0;
                            }
                        }
                    }
                }
                // The whole series goes out as one command, and the call waits for the pump to be
                // idle.
                SendAspirateDispenseCommand(combCmd);

                // This second pass walks the series for bookkeeping only. Volumes, plunger cycle
                // counts and the demo plunger position are updated per chunk; POSTRUN adds
                // estimated times to the run-time table, and NORMAL sums them into accumTele.
                accumTele = 0;
                for (int i = 0; i < volSeries.Count; i++)
                {
                    if (i == 0)
                    {
                        if (doFirstAspiration == true)
                        {
                            // DemoPlungerSteps follows each pump move: first the aspirate target,
                            // then the dispense target computed from the current position.
                            ACCs[ActivePDIndex].DemoPlungerSteps = AbsoluteStepPosition(volSeries[i], true);
                            AspirateCommands.Instance.UpdateVolumes(type, sourceGroup, volSeries[i]);
                            CommandBase.ActiveTool.PlungerCyclesIncrement();
                            if (CommandBase.ProcessMode == EnumProcessMode.POSTRUN)
                            {
                                WF_RUN_TIME.AddTime(EnumWFRunTime.AspirateCommand, WF_RUN_TIME.FlowToTime(aspFlowrate, volSeries[i]) + aspPause);
                            }
                            else if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                            {
                                accumTele = accumTele + WF_RUN_TIME.FlowToTime(aspFlowrate, volSeries[i]) + aspPause;
                            }
                        }
                        ACCs[ActivePDIndex].DemoPlungerSteps = AbsoluteStepPosition(-volSeries[i], true);
                        DispenseCommands.Instance.UpdateVolumes(type, outputGroup, CommandBase.ActiveTool, volSeries[i]);
                        CommandBase.ActiveTool.PlungerCyclesIncrement();
                        if (CommandBase.ProcessMode == EnumProcessMode.POSTRUN)
                        {
                            WF_RUN_TIME.AddTime(EnumWFRunTime.AspirateCommand, WF_RUN_TIME.FlowToTime(dispFlowrate, volSeries[i]) + dispPause);
                        }
                        else if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                        {
                            accumTele = accumTele + WF_RUN_TIME.FlowToTime(dispFlowrate, volSeries[i]) + dispPause;
                        }
                    }
                    else
                    {
                        ACCs[ActivePDIndex].DemoPlungerSteps = AbsoluteStepPosition(volSeries[i], true);
                        AspirateCommands.Instance.UpdateVolumes(type, sourceGroup, volSeries[i]);
                        CommandBase.ActiveTool.PlungerCyclesIncrement();
                        ACCs[ActivePDIndex].DemoPlungerSteps = AbsoluteStepPosition(-volSeries[i], true);
                        // For XChangeLuer tools, only chunk 0's dispense updates target volumes;
                        // later chunks update source volumes only.
                        if (CommandBase.ActiveTool.ToolClass.ToolType != ToolData.EnumToolType.XChangeLuer)
                        {
                            DispenseCommands.Instance.UpdateVolumes(type, outputGroup, CommandBase.ActiveTool, volSeries[i]);
                        }
                        CommandBase.ActiveTool.PlungerCyclesIncrement();
                        if (CommandBase.ProcessMode == EnumProcessMode.POSTRUN)
                        {
                            float totalRealTime = WF_RUN_TIME.FlowToTime(aspFlowrate, volSeries[i]) + aspPause + WF_RUN_TIME.FlowToTime(dispFlowrate, volSeries[i]) + dispPause;
                            WF_RUN_TIME.AddTime(EnumWFRunTime.AspirateCommand, totalRealTime);
                        }
                        else if (CommandBase.ProcessMode == EnumProcessMode.NORMAL)
                        {
                            accumTele = accumTele + WF_RUN_TIME.FlowToTime(aspFlowrate, volSeries[i]) + aspPause + WF_RUN_TIME.FlowToTime(dispFlowrate, volSeries[i]) + dispPause;
                        }
                    }
                }

                // accumTele replaces the initial 0 only when something was accumulated. In POSTRUN
                // the stopwatch is null and accumTele stays 0. The tool record is then saved once
                // for all chunks.
                if (accumTele > 0)
                    probeAspDispStopwatch.m_extraInfo = (double)accumTele;

                CommandBase.ActiveTool.SaveChanges(SysData.UofW);

                // An extra dispense pause runs after the pump command, and ProbeWash types then
                // set the anti-drip aspiration flag.
                if (dispPause > 0)
                {
                    CommandBase.PlungerPause(dispPause);
                }

                if (type == TaskData.AspDispType.ProbeWash)
                {
                    AntiDripCommands.Instance.AspirateAntiDripVolume = true;
                }
                return result;
            }
            catch (Exception e)
            {
                SysDebug.WriteDebugInfo("Aspirate/Dispense Command failed - " + e.Message);
                throw new Exception(ExceptionHandler.AddException(e.Message, "[COMMAND:] Aspirate/Dispense failed"));
            }
            finally
            {
                if (CommandBase.ProcessMode == EnumProcessMode.NORMAL && probeAspDispStopwatch != null)
                {
                    // The real cycle time and the accumulated estimate are logged together with
                    // the chunk count from the static volSeries.
                    double cycleTime = probeAspDispStopwatch.ForceStopInternal(); // This could be used to dynamically improve the estimation algorithms.
                    double aspDispTime = (double)probeAspDispStopwatch.m_extraInfo;
                    probeAspDispStopwatch.Stop(probeAspDispStopwatch.Make_RealVsEstimate_ComparisonString(String.Format("AspirateDispense() in XT_Dispenser.cs [cycles={0}]", volSeries.Count), aspDispTime, cycleTime), 0);
                }

                SysDebug.WriteDebugInfo("Aspirate/Dispense - OUT");

                CommandBase.OnExecuted();
            }
        }

        public List<float> GetVolumeSeries(float volume)
        {

            List<float> volumes = new List<float>();
            float remainingVolume = volume;
            int doses = 1;
            bool mustSplitTwo = false;

            // Splits a volume into chunks of at most MaxVolume. If at least three doses are needed
            // and the last remainder is under a sixth of MaxVolume, the last two chunks are
            // averaged. Examples with MaxVolume 1000: 2100 gives 1000, 550, 550; 1100 gives 1000,
            // 100, because the split needs ii > 1; 0 gives a single 0 chunk.
            if (remainingVolume > CommandBase.ActiveTool.ToolClass.MaxVolume)
                doses = (int)Math.Ceiling(Convert.ToSingle(remainingVolume) / CommandBase.ActiveTool.ToolClass.MaxVolume);
            for (int ii = 0; ii < doses; ii++)
            {
                if (remainingVolume >= CommandBase.ActiveTool.ToolClass.MaxVolume)
                {
                    volumes.Add((float)CommandBase.ActiveTool.ToolClass.MaxVolume);
                    remainingVolume -= (float)CommandBase.ActiveTool.ToolClass.MaxVolume;
                }
                else
                {
                    if (ii > 1 && remainingVolume < CommandBase.ActiveTool.ToolClass.MaxVolume / 6)
                    {
                        mustSplitTwo = true;
                    }
                    volumes.Add(remainingVolume);
                }
            }
            //the last and the second last dispense must be equal, if the remaining is less than max/6
            if (mustSplitTwo == true)
            {
                // Average of the last two chunks: (100 + 1000) × 0.5 = 550 in the 2100 example.
                float _SplitVol = (volumes[doses - 1] + volumes[doses - 2]) * 5F / 10F;
                volumes[doses - 1] = _SplitVol;
                volumes[doses - 2] = _SplitVol;
            }
            return volumes;
        }

        private void DemoAspDisp(float volume, int groupIndex, float flowRate, float MAxToolVol, bool waitForDone)
        {
            // Registers a background demo process and hands the pump parameters to the screen.
            // When waitForDone is set, it polls every 200 ms until the process is removed from the
            // list.
            BackgroundProcesses.AddBackgroundProcess(BackgroundProcesses.ActiveProcess.DemoAspDisp_Arg_Method);
            Graphic(EnumGraphicCommandID.PumpRunInfo, new string[] { String.Format("{0},{1},{2},{3},{4}", volume, groupIndex, flowRate, MAxToolVol, waitForDone.ToString()) });

            // wait until the background command has completed...
            if (waitForDone == true)
            {
                do { Thread.Sleep(200); } while (BackgroundProcesses.BackGroundProcesses.Contains(BackgroundProcesses.ActiveProcess.DemoAspDisp_Arg_Method));
            }
        }

        public CompletionCode AspirateCommand(TaskData.AspDispType type, wfDeckGroup tubeGroup, float aspirateVolume, float aspirateFlowrate, float aspiratePause, int aspiratePort, bool waitForCompletion)
        {
            ProbeDispenser.StatusReply currentStatus = new ProbeDispenser.StatusReply();

            // Outside NORMAL nothing is sent and the default completion code of a fresh
            // StatusReply is returned; volumes are not updated in that case.
            if (ProcessMode != EnumProcessMode.NORMAL)
            {
                return currentStatus.CompletionCode;
            }

            try
            {
                string port = "";

                // Port 0 is TopPort and 1 is SidePort; 2 is the Probe port only for VialRacked
                // aspirations. Anything else throws.
                if (aspiratePort == 0)
                {
                    port = TopPort;
                }
                else if (aspiratePort == 1)
                {
                    port = SidePort;
                }
                else if (type == TaskData.AspDispType.VialRacked && aspiratePort == 2)
                {
                    port = Probe;
                }
                else
                {
                    throw new Exception("Invalid aspiration port.");
                }

                // The target is the current plunger step count plus the volume in steps, clamped
                // to the tool range.
                int motorSteps = AbsoluteStepPosition(aspirateVolume);
                if (CommandBase.AspMaxFlowrate > 0 && aspirateFlowrate > CommandBase.AspMaxFlowrate)
                    aspirateFlowrate = CommandBase.AspMaxFlowrate;
                int aspFreq = ConvertFlowRate_to_Hz(aspirateFlowrate);

                string combCmd = "";

                if (aspiratePause < MinimumPause)
                {
                    aspiratePause = MinimumPause;
                }
                else if (aspiratePause > MaximumPause)
                {
                    aspiratePause = MaximumPause;
                }
                // Example: port 0, speed 108, target 1500 steps and a 0.5 s pause give
                // I2V108A1500M500.
                combCmd = String.Format(@"{0}V{1}A{2}M{3}", port, aspFreq, motorSteps, aspiratePause * 1000);

                SendAspirateDispenseCommand(combCmd, waitForCompletion);
                // After sending, the demo plunger position, source volumes and plunger cycle count
                // are updated and the tool record is saved.
                ACCs[ActivePDIndex].DemoPlungerSteps = motorSteps;

                AspirateCommands.Instance.UpdateVolumes(type, tubeGroup, aspirateVolume);
                CommandBase.ActiveTool.PlungerCyclesIncrement();
                CommandBase.ActiveTool.SaveChanges(SysData.UofW);
            }
            catch (Exception e)
            {
                // Rethrown as a plain Exception carrying only the message.
                throw new Exception(e.Message);
            }
            return currentStatus.CompletionCode;
        }

        public CompletionCode DispenseCommand(TaskData.AspDispType type, wfDeckGroup tubeGroup, float dispenseVolume, float dispenseFlowrate, float dispensePause, bool waitForCompletion = true)
        {
            ProbeDispenser.StatusReply currentStatus = new ProbeDispenser.StatusReply();

            if (ProcessMode != EnumProcessMode.NORMAL)
            {
                return currentStatus.CompletionCode;
            }

            try
            {
                // The target is the current step count minus the volume in steps. A zero volume is
                // forced to step 0, so a zero-volume dispense empties the syringe rather than
                // leaving the plunger where it is.
                int motorSteps = AbsoluteStepPosition(-dispenseVolume);
                if (dispenseVolume == 0f)
                {
                    motorSteps = 0;
                }

                // The status text names the tube when there is one; otherwise the prime method if
                // it is set and has no colon; otherwise just the volume.
                if (tubeGroup != null)
                {
                    CommandBase.GraphicStatus(String.Format("Dispensing {0} µL to {1}", dispenseVolume, tubeGroup.TubeID()));
                }
                else if (taskVariables.PrimeMethod != String.Empty && !taskVariables.PrimeMethod.Contains(':'))
                {
                    CommandBase.GraphicStatus(String.Format("Dispensing {0} µL to {1}", dispenseVolume, taskVariables.PrimeMethod));
                }
                else
                {
                    CommandBase.GraphicStatus(String.Format("Dispensing {0} µL", dispenseVolume));
                }

                if (CommandBase.DispMaxFlowrate > 0 && dispenseFlowrate > CommandBase.DispMaxFlowrate)
                    dispenseFlowrate = CommandBase.DispMaxFlowrate;

                float dispFreq = ConvertFlowRate_to_Hz(dispenseFlowrate);

                string combCmd = "";

                // Here the speed comes before the Probe port, unlike in the aspirate strings. The
                // pause is the clamped DispensePauseSentToPump in milliseconds.
                combCmd = String.Format(@"V{0}{1}A{2}M{3}", dispFreq, Probe, motorSteps, DispensePauseSentToPump);

                SendAspirateDispenseCommand(combCmd, waitForCompletion);
                ACCs[ActivePDIndex].DemoPlungerSteps = motorSteps;

                // For liquid-handling types with a tube, an active reaction timer sets the
                // object's ready time to now plus ReactionTime minutes; 5 gives 300 seconds.
                if (IsLHFunction(type) && tubeGroup != null)
                {
                    if (CommandBase.taskVariables.SetReactionAfter == TaskData.React.ReactionTimerOn && CommandBase.taskVariables.ReactionTime > 0)
                    {
                        TimeSpan ts = new TimeSpan(0, 0, 0, CommandBase.taskVariables.ReactionTime * 60);
                        tubeGroup.CurrentDeckObj.ReadyforDispense = DateTime.Now.Add(ts);
                    }
                }

                DispenseCommands.Instance.UpdateVolumes(type, tubeGroup, CommandBase.ActiveTool, dispenseVolume);
                CommandBase.ActiveTool.PlungerCyclesIncrement();

                CommandBase.ActiveTool.SaveChanges(SysData.UofW);

                if (dispensePause > 0)
                {
                    CommandBase.PlungerPause(dispensePause);
                }

                // With asSPE set, tubeGroup must not be null here. Dispensing into a VAC rack adds
                // the volume to the manifold waste tank and lets DoVacManExtraction decide whether
                // to extract.
                if (asSPE && tubeGroup.CurrentRack.IsType("VAC"))
                {
                    VacMan.Instance.WasteTankVolume += dispenseVolume;
                    this.DoVacManExtraction(); // It manages its own low volume condition.
                }
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
            return currentStatus.CompletionCode;
        }

        public int AbsoluteStepPosition(float volume, bool useCurrentPosition = true)
        {
            try
            {
                int steps = 0;

                // NOTE: for pre-run simulations, we can't have a call to the sampler:
                if (ProcessMode != EnumProcessMode.NORMAL)
                    return steps;

                // currentPos stays 0, so the lower bound is step 0 and maxSteps equals MaxVolume
                // in steps.
                int currentPos = 0;
                int position = 0;
                // With useCurrentPosition, the pump is waited idle and its plunger steps are read;
                // without it, the target is measured from step 0.
                if (useCurrentPosition)
                {
                    ProbeDispenser.StatusReply tempPos = ACCs[ActivePDIndex].WaitForIdle(true);
                    if (tempPos.Data != null)
                    {
                        position = ACCs[ActivePDIndex].GetDispenserPlungerSteps(tempPos.Data);
                    }
                    else
                    { position = ACCs[ActivePDIndex].GetDispenserPlungerSteps(null); }
                }
                // Example at 6 steps per µL and MaxVolume 1000 (6000 steps), starting from 3000: a
                // -400 µL dispense gives 600. A -600 µL dispense gives -600, which is passed to
                // Error and set to 0. An 800 µL aspiration gives 6600, which is passed to Error
                // and set to 6000.
                steps = position + ConvertVolumeToSteps(volume);
                var maxSteps = currentPos + ConvertVolumeToSteps(CommandBase.ActiveTool.ToolClass.MaxVolume);

                if (steps < currentPos && volume < 0) // Dispense can't exceed the volume of the tool.
                {
                    Error(String.Format("A {0} µL dispense is greater than the current volume in the tool ", volume));
                    steps = currentPos;
                }
                if (steps > maxSteps && volume > 0) // Makes no sense to (re-)aspirate to an amount greater than the maxTool volume amount.
                {
                    Error(String.Format("A {0} µL aspiration volume will exceed the maximum tool volume of {1} µL", volume, CommandBase.ActiveTool.ToolClass.MaxVolume));
                    steps = maxSteps;
                }
                // These final clamps keep any result within 0..maxSteps even when the reporting
                // conditions above did not match.
                if (steps > maxSteps)
                {
                    steps = maxSteps;
                }
                if (steps < 0)
                {
                    steps = 0;
                }
                return steps;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Absolute Step Position command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]LH Absolute Step Position Command failed"));
            }

        }

        #endregion

        #region Other Commands

        public ToolData.FootPositions GetFootPositions(EnumFootPosition footMode, float rotationPos = -1, DbTool tool = null)
        {
            try
            {
                ToolData.FootPositions fPos = new ToolData.FootPositions();

                // With no tool given, the current tool is used. If there is none, the live sampler
                // F, G, R and set Z are returned, with gOffset equal to feet thickness plus safe
                // recess.
                if (tool == null)
                {
                    tool = CommandBase.CurrentTool();
                }
                if (tool == null)
                {
                    fPos.fPos = TheSampler.mm_F;
                    fPos.gPos = TheSampler.mm_G;
                    fPos.rPos = TheSampler.mm_R;
                    fPos.zPos = TheSampler.mm_ZSet;
                    fPos.gOffset = (CommandBase.ActualFeetThickness() + CommandBase.SafeNeedleRecess);

                    return fPos;
                }

                // DontRecess removes the safe needle recess from fPos.
                float dontRecessNeedle = CommandBase.SafeNeedleRecess;
                if (CommandBase.DontRecess == true)
                    dontRecessNeedle = 0f;

                // Only Aspirate mode fills the positions from the tool; other modes return a
                // default FootPositions.
                if (footMode == EnumFootPosition.Aspirate)
                {
                    if (rotationPos == -1)
                    {
                        rotationPos = CommandBase.m_Foot_Aligned_R;
                    }

                    float totalPiercerLength = SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue;
                    // Needle_Piercer_Extend is normally positive, so we do this:
                    fPos.gPos = CommandBase.ActiveTipOfNeedle() - totalPiercerLength - CommandBase.Needle_Piercer_Extend;
                    // To save from encountering a steploss fault, we have to compressor the piercer with probe arm
                    // when needle extend becomes a negative value:
                    float excessNeedlePierceCompressionLength = 0f;// i.e. no compression unless needed:
                    // Example: tip 100, piercer 30 and extend 2 give gPos 68 and no compression.
                    // Extend -3 gives gPos 73 and compression 3, so with feet thickness 4 and
                    // recess 1 fPos is 100 and gOffset 27.
                    if (CommandBase.Needle_Piercer_Extend < 0)
                    {
                        excessNeedlePierceCompressionLength = Math.Abs(CommandBase.Needle_Piercer_Extend);
                    }
                    fPos.fPos = CommandBase.ActiveTipOfNeedle() + excessNeedlePierceCompressionLength - CommandBase.ActualFeetThickness() + dontRecessNeedle;
                    fPos.gOffset = fPos.fPos - fPos.gPos;
                    fPos.rPos = rotationPos;
                }

                return fPos;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Get Foot Position command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]LH Get Foot Position Command failed"));
            }

        }

        #endregion

        public void DoVacManExtraction(bool forced = false, int dutyCycle = 20, int timer_sec = 15)
        {
            // Extraction starts only once the waste tank volume reaches 10000, unless forced.
            if (VacMan.Instance.WasteTankVolume < 10000 && forced == false)
                return;

            // The manifold is told not to wait. Only when the timed extraction reports success is
            // the status set to started and a background process registered.
            SPEData.VacManifold.WaitForCompletion = false; //will run in background automatically

            object[] args = null;
            args = new object[] { dutyCycle, timer_sec };

            if (VacuumManifold.Instance.SetTimedExtraction( dutyCycle,  timer_sec) == Common.AccData.COMPLETION_CODE.RUN_SUCCESSFUL)
            {
                SPEData.VacManifold.Vacuum_Status = SPEData.VacManifold.enumVacStatus.ExtractionStarted;
                BackgroundProcesses.AddBackgroundProcess(BackgroundProcesses.ActiveProcess.VacMan_Extraction_Method);
            }
            
        }
    }
}
