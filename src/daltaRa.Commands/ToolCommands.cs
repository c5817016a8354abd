/*
 * Drives the sampler's tool through its needle and piercer moves: inserting into a deck vial to
 * aspirate or dispense, withdrawing, parking the feet at a safe height, visiting the wash and
 * waste stations, and releasing the tool after a bumper fault. Most public methods do nothing
 * unless CommandBase.ProcessMode is Execute, and several add run-time estimates in Simulate
 * instead. Insertion paths compute depths, often through Get_NPPositions and
 * Calculate_NPPositions_APR22. They store those depths in ToolData and in
 * ActiveInfo_NeedleInsertLength / ActiveInfo_PiercerInsertLength, and set ActiveTool_DeckPos.
 * ExtractNeedle later reads the same lengths to pull back by those amounts and then resets them to
 * zero. Axis moves mostly go through MoveCommands.Instance.MultiMove, either directly or via
 * MoveFeet and DoMoveFeet, which turn a Set_feet mode into F, G and combined-insert arguments.
 */
using System;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Data;
using System.Threading;
using System.Diagnostics;
using static daltaRa.Sampler.AccessoryRead;
using System.Runtime.CompilerServices;

namespace daltaRa.Commands
{
    /// <summary>
    /// Provides tool commands. This class is a prototype for reusable tool commands. Note that some of the options for 
    /// the prototype commands will have default values for the tool so that it is not needed to specify options that are normally not tool specific
    /// </summary>
    public class ToolCommands : CommandBase, IDisposable
    {
        /// <summary>
        /// Lazily created singleton. It is built on the first read of Instance and dropped when
        /// Instance is assigned.
        /// </summary>
        static ToolCommands m_instance = null;
        /// <summary>
        /// Both accessors are marked Synchronized, so on this static property they lock on the type
        /// and two threads cannot create or dispose the instance at the same time. The setter
        /// ignores the assigned value: any assignment, even a non-null one, disposes the current
        /// instance and clears it, so the next read builds a fresh ToolCommands.
        /// </summary>
        public static ToolCommands Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get //gets the States singleton object
            {
                if (m_instance == null)
                {
                    m_instance = new ToolCommands();
                }

                // Runs on every read, not only on creation, so touching Instance from anywhere
                // marks this class as the active command in AppGlobals.
                AppGlobals.MyActiveCommand = "ToolCommands";

                return m_instance;
            }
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

        /// <summary>
        /// Last deck group the tool was sent to. It is overwritten by the private MoveToolTo and by
        /// Calculate_NPPositions_NEW whenever they receive a non-null group.
        /// </summary>
        public daltaRa.Sampler.wfDeckGroup m_DeckGroup = null;

        static wfDeckGroup lastDG = null;
        /// <summary>
        /// Cached G-to-F offset for the Normal_Safe foot position, shared by all instances because
        /// it is static. Calculate_NPPositions_APR22 fills it on first use. If the looked-up offset
        /// is itself 0, the lookup is repeated on every call.
        /// </summary>
        static float default_GTOF = 0;
        /// <summary>
        /// Foot position most recently passed to MoveFootToSafety(footMove, rotationPos, tool). The
        /// parameterless MoveFootToSafety reuses it, so it starts as Foot_G_Safe until some caller
        /// chooses otherwise.
        /// </summary>
        static EnumFootPosition m_footMove = EnumFootPosition.Foot_G_Safe;
        public float spaceAboveWashPort = 5.0f;
        /// <summary>
        /// ReleaseTool compares Msg.dialogMessage with the upper-case form of this text, so a
        /// dialog reply must arrive already upper-cased for the wait loop to be cancelled.
        /// </summary>
        public string releaseToolCancelMessage = "Cancel Release Tool";

        /// <summary>
        /// Thin wrapper over the base-class field m_Tool_PickupRetry. No validation is done, so
        /// negative values pass straight through.
        /// </summary>
        public int RetryCount
        {
            get { return m_Tool_PickupRetry; }
            set { m_Tool_PickupRetry = value; }
        }

        /// <summary>
        /// When true, a move IntoWash also drives the piercer down by the current feet separation
        /// before inserting the needle. When false, the recorded piercer insertion for the wash
        /// stays 0.
        /// </summary>
        public bool WashPiercerAndNeedle = false;

        /// <summary>
        /// Readiness callback signature. It receives this ToolCommands and the target deck group
        /// and returns false to hold the move.
        /// </summary>
        public delegate bool MethodPointer(object sender, wfDeckGroup dg);

        /// <summary>
        /// The private MoveToolTo picks one of these five events by the vortex mixer accessory
        /// address at the rack's bay (1 to 5). A false result makes that move return ReturnWarning
        /// without touching the axes. The matching event must have a subscriber before that path
        /// runs, because Invoke on a null delegate throws NullReferenceException.
        /// </summary>
        public event MethodPointer IsRackReady1;
        public event MethodPointer IsRackReady2;
        public event MethodPointer IsRackReady3;
        public event MethodPointer IsRackReady4;
        public event MethodPointer IsRackReady5;

        #region Constructor
        public const float ADAPTER_PLATE_HEIGHT = 3;

        /// <summary>
        /// When true, MoveFootToSafety for SPEed, Luer/pump and gripper tools returns before the F,
        /// G and R moves. For SPEed and Luer/pump tools, the Y move and the Z re-adjustment still
        /// happen first. For the gripper, it returns before anything moves.
        /// </summary>
        public bool SafeToMove_Optional { get { return m_safeToMove_Optional; } 
            set { m_safeToMove_Optional = value; } }
        private bool m_safeToMove_Optional = false;

        /// <summary>
        /// NotAssigned marks "not yet read". DefaultSafetyMode fills it from settings on first
        /// access and keeps it for the life of the instance.
        /// </summary>
        private EnumFootPosition m_defaultSafetyMode = EnumFootPosition.NotAssigned;

        #endregion

        #region Utility

        /// <summary>
        /// On managed disposal, only ActiveTool is cleared here before the base class cleans up.
        /// The Instance setter relies on this when it resets the singleton.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                ActiveTool = null;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Looks the parameter up by the active tool's class id and the given name, so ActiveTool
        /// must be set. The stored value goes through Convert.ToInt16 and is widened to int, so it
        /// must fit in a 16-bit integer or the conversion throws.
        /// </summary>
        public int ToolParameter(string name)
        {
            DbToolParameter param = SysData.UofW.ToolParameters.GetSingle(ActiveTool.ToolClassID, name);
            if (param != null)
            {
                return System.Convert.ToInt16(param.Value);
            }
            else
            {
                // A missing parameter yields -1, which callers cannot tell apart from a parameter
                // actually stored as -1.
                return -1;
            }
        }

        //Returns the feet to the last recorded safe position, used in recovery mode.
        public CompletionCode ExtractNeedle_RecoveryMode(bool forcePiercerExtraction = false, bool canPause = true,
            bool ForceAntiDrip = false)
        {
            // With no recorded safe foot position there is nothing to undo, so recovery reports
            // success without moving.
            if (ToolData.LastSafeMoveFootPosition == null)
                return CompletionCode.Success;

            float z = 0;
            float piercer = 0;
            float retract = 0;
            // LastSafeMoveFootPosition is written by MoveFootToSafety for long-needle, SPEed and
            // Luer/pump tools. Recovery drives F and G back to those recorded values.
            ToolData.FootPositions footPos = ToolData.LastSafeMoveFootPosition;
            
            piercer = footPos.fPos;      

            // Z is reduced by the distance between the recorded and current F positions; Math.Abs
            // ignores which one is larger. Example: mm_Z 50, mm_F 30, recorded fPos 40 gives z =
            // 50 - 10 = 40.
            z = TheSampler.mm_Z - Math.Abs(piercer - TheSampler.mm_F);

            retract = footPos.gPos;
            // One combined move sends Z, F and G together, all at Speed.Z, using the Smart foot
            // move mode.
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                z, Speed.Z,
                piercer, Speed.Z, -1,
                retract, Speed.Z, -1,
                -1000, -1000, -1,
                -1000, -1000, -1,
                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
            // Clearing the record makes a second recovery call a no-op. Zeroing both insert
            // lengths tells ExtractNeedle that nothing is inserted any more.
            ToolData.LastSafeMoveFootPosition = null;

            CommandBase.ActiveInfo_NeedleInsertLength = 0;
            CommandBase.ActiveInfo_PiercerInsertLength = 0;

            return CompletionCode.Success;
        }

        /// <summary>
        /// Entry point for withdrawing the needle and piercer from wherever they were inserted. It
        /// returns immediately when nothing is recorded as inserted. Luer_Connect tools are handed
        /// to LH_Luer. Otherwise it chooses ExtractNeedle_Normal or ExtractNeedle_PiercerFirst, and
        /// it counts a needle exchange in Usage after each extraction.
        /// </summary>
        public CompletionCode ExtractNeedle(bool forcePiercerExtraction = false, bool canPause = true, bool ForceAntiDrip = false, bool dontSkim = false)
        {
            WF_RUN_TIME.eStopWatch sw = new WF_RUN_TIME.eStopWatch("ExtractNeedle()", false);
            sw.Start();
            CompletionCode comp = CompletionCode.Success;
            // Real_Simulate and any other mode skip extraction entirely and leave the insert
            // lengths as they are.
            if (ProcessMode != EnumProcessMode.Execute && ProcessMode != EnumProcessMode.Simulate)
                return comp;

            // With no current tool there is no needle to withdraw, so the call succeeds without
            // action.
            if (CurrentTool() == null) return comp;


            // Simulation does not move anything. It only books the anti-drip time, adds twice the
            // anti-drip volume to the connected group and to the tool, and marks the needle as
            // withdrawn so later simulated steps see the right state.
            if (ProcessMode == EnumProcessMode.Simulate)
            {
                if (AntiDripCommands.Instance.AspirateAntiDripVolume)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.Tool_AntiDrip_2xMove, -1000f);

                    float extraTime = WF_RUN_TIME.FlowToTime(taskVariables.AntiDripAspirateFlowrate, taskVariables.AntiDripVolume);
                    WF_RUN_TIME.AddTime(EnumWFRunTime.Tool_AntiDrip, extraTime + taskVariables.AntiDripAspiratePause);
                    // The volume is doubled here and on the tool's AntiDripVolume. The comment
                    // below notes that the Sampler Controller reads the tool value.
                    AspirateCommands.Instance.UpdateVolumes(TaskData.AspDispType.PreAntiDrip, ActiveToolConnectedGroup, taskVariables.AntiDripVolume * 2);
                    ActiveTool.AntiDripVolume += taskVariables.AntiDripVolume * 2f; //This info will be used by Sampler Controller
                    AntiDripCommands.Instance.AspirateAntiDripVolume = false;
                }

                // Simulated extraction resets the same state a real one does, so a following
                // simulated insert starts from zero.
                ActiveInfo_NeedleInsertLength = 0;
                ActiveInfo_PiercerInsertLength = 0;
                NeedleInserted = false;
                return comp;
            }

            // Both lengths zero means nothing is inserted. The stopwatch is stopped so it does not
            // log a measurement for a move that never happened.
            if (ActiveInfo_PiercerInsertLength == 0 && ActiveInfo_NeedleInsertLength == 0)
            {
                sw.ForceStopInternal();
                return comp;
            }

            // Luer_Connect tools do their own extraction. The finally block stops timing, offers a
            // pause point and raises OnExecuted, even when Extract throws. No skim or piercer
            // logic applies on this path.
            if (CurrentTool().ToolClass.ToolType == ToolData.EnumToolType.Luer_Connect)
                try { return LH_Luer.Instance.Extract(); }
                finally { sw.ForceStopInternal(); CanPauseHere(); OnExecuted(); }


            // Skim height applies when dontSkim is false, and also whenever the tool is at deck
            // position 0 to 15, even if dontSkim is true.
            float skim = 0;
            if (dontSkim == false
                || (ActiveTool_DeckPos > -1 && ActiveTool_DeckPos < 16)) 
            skim = MultiDispense_SkimHeight;

            // z is where Z would be once the needle is fully out. Skim may not exceed it or go
            // below zero. Example: skim setting 10, mm_Z 30, needle insert 25 gives z = 5, so skim
            // = 5. With an insert of 35, z = -5, so skim is first set to -5 and then clamped to 0.
            float z = TheSampler.mm_Z - ActiveInfo_NeedleInsertLength;
            if (z < skim) skim = z;
            if (skim < 0) skim = 0;

            //skim should not be applied for wash port and waste station because the wash port and waste station is higher than the lowest tip of cap
            if (ActiveTool_DeckPos == -10 || ActiveTool_DeckPos == -11)
                skim = 0;


            // Without a connected group the vial is treated as capped. With one, only Capped2
            // counts as capped, so any other ObjCapped value takes the normal path below.
            bool NeedleCapped = true;
            if (ActiveToolConnectedGroup != null)
                NeedleCapped = (ActiveToolConnectedGroup.ObjCapped == EnumCapped.Capped2);
            CompletionCode extract = CompletionCode.UnknownFault;
            // Refreshes mm_G before it is compared with the top of the needle in the next test.
            daltaRaSampler.Instance.GetPosition(true);
            try
            {
                // The normal path is used when the piercer went deeper than the space between G
                // and the needle top, or when the vial is not capped; otherwise the piercer-first
                // path is used. Example: mm_G 40, ActiveTopOfNeedle 30 gives a space of 10; a
                // piercer insertion of 12 chooses Normal, while 8 chooses PiercerFirst if capped.
                if (ActiveInfo_PiercerInsertLength > (TheSampler.mm_G - ActiveTopOfNeedle() )|| ! NeedleCapped)
                {
                    extract = ExtractNeedle_Normal(forcePiercerExtraction, canPause, skim);
                }
                else
                    extract = ExtractNeedle_PiercerFirst(forcePiercerExtraction, canPause, skim);

                // Counted once per extraction that returns, whatever completion code it returned.
                Usage.Instance.AddValue(daltaRa.Sampler.Usage.Data.NeedleExchanges, 1);

                // Cleared before returning, so the finally block below sees the anti-drip flag
                // still set only when an exception left this try before this line.
                AntiDripCommands.Instance.AspirateAntiDripVolume = false;
                return extract;
            }
            catch (StoppedException ex)
            {
                // A StoppedException is rethrown as a new StoppedException with the same message,
                // so callers can still catch it by type. Any other exception becomes a plain
                // Exception carrying only the message.
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            finally
            {
                // Compares measured anti-drip time with its estimate, built from flow rate, volume
                // and pause, only in Execute mode and only while the anti-drip flag is still set.
                if (ProcessMode == EnumProcessMode.Execute && AntiDripCommands.Instance.AspirateAntiDripVolume)
                {
                    float extraTime = WF_RUN_TIME.FlowToTime(taskVariables.AntiDripAspirateFlowrate, taskVariables.AntiDripVolume)
                        + taskVariables.AntiDripAspiratePause;

                    sw.Manage_RealVsEstimate_Comparison("ExtractNeedle()-AntiDrip in ToolCommands.cs",
                        EnumWFRunTime.Tool_AntiDrip, extraTime);
                }
            }
        }

        /// <summary>
        /// Withdraws the needle and piercer along their insertion path. It can first aspirate a
        /// pending anti-drip volume from inside the vial. On Execute it always zeroes both
        /// ActiveInfo lengths, whether or not the moves succeeded. The bumper stays disabled during
        /// the moves and is re-enabled in the finally block.
        /// </summary>
        public CompletionCode ExtractNeedle_Normal(bool forcePiercerExtraction = false, bool canPause = true, float skim = 0.0F)
        {
            CanPauseAfterThis(Status.Sys_Mode.Homemode);
            CompletionCode comp = CompletionCode.Success;
            // Outside Execute nothing moves, and the insert lengths are left for the caller
            // (ExtractNeedle handles Simulate itself).
            if (ProcessMode != EnumProcessMode.Execute)
                return comp;


            try
            {

                // The bumper is disabled so that contact during withdrawal does not raise a fault.
                // The finally block re-enables it even when a move throws.
                TheSampler.Active_Bumper(false);

                // When DontRecess is set and SafeNeedleRecess is positive, the piercer retraction
                // is shortened by that recess. Example: piercer insert 12 and recess 3 give a
                // piercer withdrawal of 9.
                float dontRecess = 0.0F; //to force the foot G to get out of the clean tip zone during the dispense.
                if (DontRecess && SafeNeedleRecess > 0) dontRecess = SafeNeedleRecess;

                // A pending anti-drip aspiration happens while the needle is still in the vial.
                // The tube top is re-read, and the aspirate depth is computed as already-in-vial.
                // Passing -1002f makes Calculate_NPPositions_APR22 size that depth as needle
                // length below the cap plus the needle extend.
                if (AntiDripCommands.Instance.AspirateAntiDripVolume)
                {
                    TubeCommands.Instance.SetTubeTop(ActiveToolConnectedGroup, false, 0);
                    float tubeHeightForAntiDrip = TubeCommands.Instance.ReturnTubeTop(ActiveToolConnectedGroup, false);
                    NPPos aspPosForAntiDrip = Get_NPPositions(EnumToolPosition.Asp, ActiveToolConnectedGroup, -1000f, -1002f, tubeHeightForAntiDrip, true);
                    // The needle is brought up to the aspirate depth only when it currently sits
                    // deeper than that depth. MoveNeedleInsideVial then moves by the difference.
                    // Example: current 30 and aspirate depth 20 give a 10 withdrawal.
                    if (aspPosForAntiDrip.FZMoveToInsertNeedle < ActiveInfo_NeedleInsertLength)
                    {
                        MoveNeedleInsideVial(EnumToolPosition.Asp, ActiveToolConnectedGroup, -1000f, -1002f, 0, ActiveInfo_NeedleInsertLength);
                    }
                    // Calls AspirateAntiDrip twice, first with true and then with false.
                    AntiDripCommands.Instance.AspirateAntiDrip(true);
                    AntiDripCommands.Instance.AspirateAntiDrip(false);
                }

                // The new FZ move withdraws needle and piercer in one Mode13 call. Mode13 passes
                // the needle length as a positive combined value along with the skim height. The
                // lengths are zeroed right after it, and the position is refreshed so later code
                // reads real axis values.
                if (CommonSettings.UseNewFZMove)
                {
                    comp = MoveFeet(Set_feet.Mode13, NOT_MOVING,
                        ActiveInfo_PiercerInsertLength - dontRecess,
                        ActiveInfo_NeedleInsertLength, NOT_MOVING,
                        skim);

                    ActiveInfo_PiercerInsertLength = 0;
                    ActiveInfo_NeedleInsertLength = 0;

                    TheSampler.GetPosition(true);//record the real position
                }
                else
                {
                    // The legacy path withdraws the piercer first (Mode7) when it was inserted or
                    // when forcePiercerExtraction asks for it. It then withdraws the needle
                    // (Mode5). The single | evaluates both operands, which has no side effect
                    // here. The returned code is that of the last move issued.
                    if (ActiveInfo_PiercerInsertLength > 0 | forcePiercerExtraction)
                        comp = MoveFeet(Set_feet.Mode7, ActiveInfo_PiercerInsertLength - dontRecess, SPEED_NOT_SPECIFIED, 0);


                    // Zeroed even when the piercer move was skipped or failed. The next
                    // ExtractNeedle call therefore returns early unless some other code records a
                    // new insertion.
                    ActiveInfo_PiercerInsertLength = 0;

                    if (ActiveInfo_NeedleInsertLength > 0)
                        comp = MoveFeet(Set_feet.Mode5, ActiveInfo_NeedleInsertLength, SPEED_NOT_SPECIFIED, 0);


                    ActiveInfo_NeedleInsertLength = 0;
                }

                // canPause lets callers such as MoveToolToFrontOfWash(canPause: false) withdraw
                // without offering a pause point.
                if (canPause)
                    CanPauseHere();

                return comp;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                // The stack trace goes to the console before the exception is rethrown as a new
                // Exception carrying only the message.
                Console.WriteLine(ex.StackTrace);
                throw new Exception(ex.Message);
            }
            finally
            {
				// Bumper state is checked before the bumper is re-armed. If the sampler has passed
				// its abnormal-trigger limit, a workflow exception is raised. Re-arming happens
				// last, after that check.
				daltaRaSampler.Instance.CheckBumperCleared(100); //Clear the G feet

                if (daltaRaSampler.Instance.ExceededMaxAbnormalBumperTriggerLimit)
                {
                    SetWorkflowException(String.Format("Abnormal bumper signal has been detected. Please Contact Tech Support."));
                }

                TheSampler.Active_Bumper(true);
            }
        }

        /// <summary>
        /// Pulls the piercer (G foot) back first and then withdraws the needle. ExtractNeedle uses
        /// it for capped vials where the piercer is still within the needle span. The bumper
        /// handling matches ExtractNeedle_Normal. Unlike the legacy branch of the normal path, the
        /// legacy branch here zeroes each length only after its move returns Success.
        /// </summary>
        public CompletionCode ExtractNeedle_PiercerFirst(bool forcePiercerExtraction = false, bool canPause = true, float skim = 0)
        {
            CanPauseAfterThis(Status.Sys_Mode.Homemode);
            CompletionCode comp = CompletionCode.Success;
            if (ProcessMode != EnumProcessMode.Execute)
                return comp;

            try
            {

                // Same bumper bracket as ExtractNeedle_Normal: disabled here, re-enabled in the
                // finally block.
                TheSampler.Active_Bumper(false);

                float dontRecess = 0.0F; //to force the foot G to get out of the clean tip zone during the dispense.
                if (DontRecess && SafeNeedleRecess > 0) dontRecess = SafeNeedleRecess;

                // The new FZ move uses Mode14. G first goes to mm_G minus the piercer insertion
                // and recess, and then a combined withdrawal of the needle runs. Mode14 sends 0
                // for the piercer part, so the piercer length argument only reaches the debug
                // string in MoveFeet.
                if (CommonSettings.UseNewFZMove)
                {
                    comp = MoveFeet(Set_feet.Mode14, TheSampler.mm_G - ActiveInfo_PiercerInsertLength - dontRecess,
                        ActiveInfo_PiercerInsertLength - dontRecess,
                        ActiveInfo_NeedleInsertLength, NOT_MOVING,
                        skim);


                    // Both lengths are cleared regardless of the returned completion code.
                    ActiveInfo_PiercerInsertLength = 0;
                    ActiveInfo_NeedleInsertLength = 0;
                }
                else
                {
                    // Refreshes mm_G before it is used to compute the target for G alone.
                    TheSampler.GetPosition(true);
                    // G is pulled back by the piercer insertion minus any recess. Example: mm_G
                    // 40, piercer 12, recess 0 gives gPosition 28. F later starts from the same
                    // value.
                    float gPosition = TheSampler.mm_G - ActiveInfo_PiercerInsertLength - dontRecess;
                    float fPosition = gPosition;

                    // Only G moves here, at Speed.G. F, Z and the other axes are left unchanged.
                    if (ActiveInfo_PiercerInsertLength > 0 | forcePiercerExtraction)
                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                        -1000, -1000, -1000, -1000,
                        -1, gPosition, Speed.G,
                        -1, -1000, -1000, -1,
                        -1000, -1000, -1,
                        -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                    if (comp == CompletionCode.Success)
                        ActiveInfo_PiercerInsertLength = 0;


                    // The needle is withdrawn by its insertion plus gPosition in Mode5. Example:
                    // needle 20 and gPosition 28 give a withdrawal of 48. A total of zero or less
                    // skips the move and keeps the previous completion code.
                    float fPosDownNeedle = ActiveInfo_NeedleInsertLength + fPosition;
                    if (fPosDownNeedle > 0)
                        comp = MoveFeet(Set_feet.Mode5, fPosDownNeedle, SPEED_NOT_SPECIFIED, 0);

                    if (comp == CompletionCode.Success)
                        ActiveInfo_NeedleInsertLength = 0;
                }
                if (canPause)
                    CanPauseHere();

                return comp;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.StackTrace);
                throw new Exception(ex.Message);
            }
            finally
            {
				// Same post-move bumper check and re-arm as in ExtractNeedle_Normal.
				daltaRaSampler.Instance.CheckBumperCleared(100); //Clear the G feet

                if (daltaRaSampler.Instance.ExceededMaxAbnormalBumperTriggerLimit)
                {
                    SetWorkflowException(String.Format("Abnormal bumper signal has been detected. Please Contact Tech Support."));
                }


                TheSampler.Active_Bumper(true);

            }
        }

        //This method clear bumper faults and returnes the sampler to manual control.
        public bool ReleaseTool()
        {
            // Raised for the whole release and cleared in the finally block, on success, on cancel
            // or on any exception.
            AppGlobals.BumperVars.manuallyReleasingTool = true;
            try
            {
                // First clears the current fault and checks the bumper. The abnormal-trigger check
                // can raise a workflow exception; the catch below turns any exception into a false
                // return.
                daltaRaSampler.Instance.ClearCurrentFault(true);
                daltaRaSampler.Instance.CheckBumperCleared(100);
                if (daltaRaSampler.Instance.ExceededMaxAbnormalBumperTriggerLimit)
                {
                    SetWorkflowException(String.Format("Abnormal bumper signal has been detected. Please Contact Tech Support."));
                }

                // With the bumper armed, the loop below can tell when the operator has physically
                // freed the tool, because the reported fault goes away.
                daltaRaSampler.Instance.Active_Bumper(true);

                // Clears the tube-approach flags so a fault left over from a tube approach is not
                // treated as a tube detection while the tool is released.
                daltaRaSampler.Instance.MovingToTube = false;
                daltaRaSampler.Instance.DetectingTubeHeight = false;
                Stopwatch watch = new Stopwatch();
                watch.Start();
                int lastTime = 0;


                // Polls once per elapsed whole second. Each poll beeps, sounds the buzzer for 100
                // and reads status. The loop has no time limit: it ends only when GetFault reports
                // NoFault or when the cancel dialog message arrives.
                while (true)
                {
                    int newTime = (int)watch.Elapsed.TotalSeconds;
                    if (newTime > lastTime)
                    {
                        Console.Beep();
                        daltaRaSampler.Instance.SoundBuzzer(100);
                        lastTime = newTime;
                        daltaRaSampler.Instance.GetStatus();
                        // While a fault is still present, a dialog reply equal to the upper-cased
                        // cancel text aborts the release. The message is cleared first so it
                        // cannot cancel a later release.
                        if (daltaRaSampler.Instance.GetFault(false) != EnumFailureFault.NoFault)
                        {
                            if (Msg.dialogMessage == releaseToolCancelMessage.ToUpper())
                            {
                                Msg.dialogMessage = "";
                                return false;
                            }
                        }
                        else
                            break;
                    }
                }
                // Fault cleared: the bumper is disabled and the fault cleared again, then the
                // coupling is opened, the plunger action runs and the coupling is closed. The
                // sampler is then marked uninitialised and the tool not engaged.
                watch = null;
                TheSampler.Active_Bumper(false);
                TheSampler.ClearCurrentFault(true);
                // ProcessMode is forced to Execute because PlungerAction returns without moving in
                // any other mode. The caller's mode is restored after the coupling sequence.
                daltaRa.Common.EnumProcessMode curMode = CommandBase.ProcessMode;
                CommandBase.ProcessMode = EnumProcessMode.Execute;
                TheSampler.GetStatus();
                TheSampler.OpenCoupling(true);
                // ToolAction runs PlungerAction at speed 30 with one back step in mode 1, while
                // the coupling is open.
                this.ToolAction(CommandBase.ActiveTool);
                TheSampler.OpenCoupling(false);
                TheSampler.SetUnInit();

                ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Not_Engaged);

                CommandBase.ProcessMode = curMode;
                // After release no tool is active, so ExtractNeedle, MoveFootToSafety and similar
                // calls no longer act on the old tool.
                ActiveTool = null;

                ActiveTool_ParkPos = -1; // cannot park again

                return true;
            }
            catch (Exception)
            {
                // Any failure during release, including a workflow exception from the bumper
                // check, is reported as false rather than thrown.
                return false;
            }
            finally
            {
                // Runs on every exit, including cancel, so the bumper is left armed and the
                // manual-release flag is cleared.
                daltaRaSampler.Instance.Active_Bumper(true);

                AppGlobals.BumperVars.manuallyReleasingTool = false;
            }


        }
        #endregion

        #region Move Tool To Predefined Locations
        /// <summary>
        /// Convenience overload that passes needleInsert -1, which the IntoWash case replaces with
        /// a computed depth. It returns before forwarding outside Execute, so the Simulate time
        /// entries in the forwarded overload are not recorded through this path.
        /// </summary>
        public CompletionCode MoveToolTo(EnumToolPosition toolPosition)
        {
            CompletionCode comp = CompletionCode.Success;
            if (ProcessMode != EnumProcessMode.Execute)
                return comp;


            // An int argument cannot convert to wfDeckGroup, so this call binds to the
            // (toolPosition, float needleInsert) overload.
            int zComp = -1;
            comp = MoveToolTo(toolPosition, zComp);


            return comp;
        }


        /// <summary>
        /// Moves the tool to a fixed station: Ready1 (Z only), IntoWash, SpeedSyringeTipWash or
        /// IntoWaste. Each case records ActiveTool_DeckPos and the ActiveInfo insert lengths for
        /// ExtractNeedle. Any other position goes to Error.
        /// </summary>
        public CompletionCode MoveToolTo(EnumToolPosition toolPosition, float needleInsert = -1f)
        {
            CompletionCode comp = CompletionCode.Success;
            WF_RUN_TIME.eStopWatch sw3 = null;
            WF_RUN_TIME.eStopWatch sw2 = null;
            // In Simulate only the two wash moves book time estimates. No other position adds a
            // time entry here.
            if (ProcessMode == EnumProcessMode.Simulate && toolPosition == EnumToolPosition.IntoWash)
                WF_RUN_TIME.AddTime(EnumWFRunTime.MoveToolTo_Wash_Ext, -1000f);
            if (ProcessMode == EnumProcessMode.Simulate && toolPosition == EnumToolPosition.SpeedSyringeTipWash)
                WF_RUN_TIME.AddTime(EnumWFRunTime.MoveToolTo_WashTip_Ext, -1000f);


            if (ProcessMode != EnumProcessMode.Execute)
                return comp;

            float footHeight = 0;
            // footClearance is the R target for IntoWaste. moveZToManipHeight is subtracted from
            // footHeight to give the Z pre-position for the SPEed tip-wash and waste moves.
            float footClearance = 45f;
            float speedSyringeMaxProtrudeReverse = 0;
            float moveZToManipHeight = 20f;
            float bottomOfneedle = 0;
            try
            {
                switch (toolPosition) 
                {
                    // Ready1 drives only Z to 0. F, G and R stay where they are, and the deck
                    // position and insert lengths are not updated.
                    case EnumToolPosition.Ready1:
                        footHeight = 0;
                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                        footHeight, Speed.Z,
                        -1000, -1000, -1,
                        -1000, -1000, -1,
                        -1000, -1000, -1,
                        -1000, -1000, -1,
                        -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        break;

                    // Wash insertion: make the feet safe, bring Z to the wash foot height, move
                    // over the wash port with F and G adjusted, optionally insert the piercer,
                    // then insert the needle.
                    case EnumToolPosition.IntoWash:

                        if (ProcessMode == EnumProcessMode.Execute)
                        {
                            sw2 = new WF_RUN_TIME.eStopWatch("MoveToolTo()-ToolCommands.cs [IntoWash]", false);
                            sw2.Start();
                        }
                        CanPauseAfterThis(Status.Sys_Mode.Homemode);
                        // Feet go to Normal_Safe only when the tool is not already at the wash
                        // port, whether it arrived with or without permission.
                        if (ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_PermissionToMove && ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_NoPermission)
                            comp = MoveFootToSafety(EnumFootPosition.Normal_Safe);

                        // Foot height above the wash port. Example: BasePos 200, wash height 50,
                        // |offset| 5 and mm_F 60 give 85. Negative results are clamped to 0.
                        footHeight = DeckInfo.BasePos - m_Wash_Height - Math.Abs(m_Wash_Foot_Offset) - TheSampler.mm_F;
                        
                        if (footHeight < 0)
                            footHeight = 0;

                        // Z is brought to footHeight first, but only when its set point is beyond
                        // that value. A smaller set point is left alone.
                        if ((TheSampler.mm_ZSet > footHeight))
                            comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                            footHeight, Speed.Z,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        // AdjustFeet_ForWash returns how far F and G must be raised so the feet
                        // clear the wash; the move below subtracts it from both.
                        bottomOfneedle = AdjustFeet_ForWash();

                        // Only this MultiMove depends on the condition. The piercer and needle
                        // insertion steps below run whether or not the tool was already at the
                        // wash port.
                        if(ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_PermissionToMove)
                        comp = MoveCommands.Instance.MultiMove(
                            -1000, -1000,
                            m_Wash_Y, Speed.Y,
                            footHeight, Speed.Z,
                            TheSampler.mm_F - bottomOfneedle, Speed.Z, -1,
                            TheSampler.mm_G - bottomOfneedle, Speed.Z, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                                // With WashPiercerAndNeedle set, the piercer goes down by the
                                // current feet separation in Mode6, which passes the amount as a
                                // negative combined value with Normal foot mode.
                                if (WashPiercerAndNeedle)
                                {
                                    ToolData.FZGMoveToInsertPiercer = (daltaRaSampler.Instance.FeetSeparation());
                                    comp = MoveFeet(Set_feet.Mode6, ToolData.FZGMoveToInsertPiercer
                                    , Speed.FZ, 0);
                                }
                                else
                                    ToolData.FZGMoveToInsertPiercer = 0;

                                // A needleInsert of -1 means "compute it": the distance from one
                                // below G to the top of the needle. Example: mm_G 40 and
                                // ActiveTopOfNeedle 30 give |40 - 1 - 30| = 9.
                                if (needleInsert == -1f)
                                    needleInsert = Math.Abs(TheSampler.mm_G - 1 - ActiveTopOfNeedle());

                                // Mode4 inserts the needle by that depth. The depth is then stored
                                // so that ExtractNeedle later withdraws the same amount.
                                ToolData.FZMoveToInsertNeedle = needleInsert;
                                comp = MoveFeet(Set_feet.Mode4, ToolData.FZMoveToInsertNeedle
                                    , Speed.FZ, 0);
                                // Marks the tool as at the wash port with permission to move, and
                                // records the insertions for later extraction.
                                ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_PermissionToMove;
                                ActiveInfo_NeedleInsertLength = ToolData.FZMoveToInsertNeedle;
                                ActiveInfo_PiercerInsertLength = ToolData.FZGMoveToInsertPiercer;
                                CanPauseHere();

                        break;

                    // Tip wash for a SPEed syringe without a sub-tool. The feet are made safe and
                    // the tool is brought over the wash with R at the tool-clear position. F and G
                    // are set for the syringe tip, and the needle is inserted by the distance from
                    // current Z to the height given by Z_At_ToolTipAboveDeck.
                    case EnumToolPosition.SpeedSyringeTipWash:
                        if (ProcessMode == EnumProcessMode.Execute && toolPosition == EnumToolPosition.SpeedSyringeTipWash)
                        {
                            sw3 = new WF_RUN_TIME.eStopWatch("MoveToolTo()-ToolCommands.cs [SpeedSyringeTipWash]", false);
                            sw3.Start();
                        }
                        CanPauseAfterThis(Status.Sys_Mode.Homemode);
                        // The approach moves below run only when the tool is not already at the
                        // wash port with permission. The F/G positioning further down runs in both
                        // cases.
                        if (ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_PermissionToMove)
                        {
                            // When R is above 1, MoveFootToSafety also swings R to the tool-clear
                            // value; otherwise it passes -1 for rotation.
                            if (TheSampler.mm_R > 1)
                                comp = MoveFootToSafety(DefaultSafetyMode, CommandBase.m_Foot_Tool_Clear_R);
                            else
                                comp = MoveFootToSafety(DefaultSafetyMode);
  
                            // Foot height accounts for the needle tip and the foot thickness,
                            // unlike IntoWash, which subtracts mm_F. Z is pre-positioned 20 short
                            // of this height.
                            footHeight = DeckInfo.BasePos - m_Wash_Height - Math.Abs(m_Wash_Foot_SPEedOffset) - ActiveTipOfNeedle()
                                + ActualFeetThickness();


                            if ((TheSampler.mm_ZSet > (footHeight - moveZToManipHeight)))
                                comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                footHeight - moveZToManipHeight, Speed.Z,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                            // Lateral move to the wash X with Y at 0 and R at the tool-clear
                            // position. Z and the feet are not moved here.
                            MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                                0, Speed.Y,
                                -1000, -1000,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                m_Foot_Tool_Clear_R, Speed.R, -1,
                                -1000, -1000, -1,
                                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                        }


                            float extraX = 2; //This is to accommodate for a syringe with cap on it.
                            // F target is the needle tip minus the foot thickness plus the cap
                            // allowance, and G sits below F by the maximum piercer protrusion.
                            // Example: tip 60, thickness 4, allowance 2 give F 58; a protrusion of
                            // 10 gives G 48.
                            speedSyringeMaxProtrudeReverse = ActiveTipOfNeedle() - ActualFeetThickness() + extraX;

                            comp = MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                                m_Wash_Y, Speed.Y,
                                -1000, -1000,
                                speedSyringeMaxProtrudeReverse, Speed.Z, -1,
                                speedSyringeMaxProtrudeReverse - MaxPiercerProtrusion(), Speed.Z, -1,
                                m_Foot_Tool_Clear_R, Speed.R, -1,
                                -1000, -1000, -1,
                                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);



                        // Needle depth is the absolute distance between current Z and the Z at
                        // which the tool tip would sit at wash height plus the SPEed offset.
                        ToolData.FZMoveToInsertNeedle = Math.Abs(
                            Z_At_ToolTipAboveDeck(
                                m_Wash_Height + Math.Abs(m_Wash_Foot_SPEedOffset), true)
                            - daltaRaSampler.Instance.mm_Z);


                        // Instance.MoveFeet is the singleton, not necessarily this object. Both
                        // normally refer to the same instance.
                        comp = Instance.MoveFeet(Set_feet.Mode4, ToolData.FZMoveToInsertNeedle
                    , Speed.FZ, 0);
                        // The piercer is recorded as 0 because only the needle is inserted in this
                        // case.
                        ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_PermissionToMove;
                        ActiveInfo_NeedleInsertLength = ToolData.FZMoveToInsertNeedle;
                        ActiveInfo_PiercerInsertLength = 0;

                        CanPauseHere();

                        break;

                    // Waste approach: make the feet safe with the default safety mode,
                    // pre-position Z, move to the wash X with Y at 0, then in one move go to the
                    // waste Y with Z, F, G and R (R to footClearance) set.
                    case EnumToolPosition.IntoWaste:
                        CanPauseAfterThis(Status.Sys_Mode.Homemode);

                        comp = MoveFootToSafety(DefaultSafetyMode);

                        // Same tip-based foot height as the SPEed tip wash. Here the F target has
                        // no extra cap allowance.
                        footHeight = DeckInfo.BasePos - m_Wash_Height - Math.Abs(m_Wash_Foot_SPEedOffset) - ActiveTipOfNeedle()
                           + ActualFeetThickness();

                        speedSyringeMaxProtrudeReverse = ActiveTipOfNeedle() - ActualFeetThickness();

                        // Z is moved first only when its set point is beyond footHeight minus the
                        // pre-position offset.
                        if ((TheSampler.mm_ZSet > (footHeight - moveZToManipHeight)))
                            comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                            footHeight - moveZToManipHeight, Speed.Z,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                            0, Speed.Y,
                            -1000, -1000,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        // The final positioning leaves the needle outside any vial, so the insert
                        // lengths below are set to zero.
                        comp = MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                                 m_Waste_Y, Speed.Y,
                                 footHeight, Speed.Z,
                                 speedSyringeMaxProtrudeReverse, Speed.Z, -1,
                                 speedSyringeMaxProtrudeReverse - MaxPiercerProtrusion(), Speed.Z, -1,
                                 footClearance, Speed.R, -1,
                                 -1000, -1000, -1,
                                 -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);


                        // Records WashPort_PermissionToMove for this case. MoveToolToWaste records
                        // WashPort_NoPermission, and other methods branch on that difference.
                        ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_PermissionToMove;
                        ActiveInfo_NeedleInsertLength = 0;
                        ActiveInfo_PiercerInsertLength = 0;

                        CanPauseHere();

                        break;

                    // Any other position reports an error through Error, and comp keeps its
                    // current value.
                    default:
                        Error(string.Format("Illegal Command: MoveToolTo with these parameters for Move to Top only"));                        
                        break;
                }
                return comp;
            }
            finally
            {
                // Each stopwatch exists only when Execute created it for its own case, so each
                // comparison runs only for the case that started it. OnExecuted is raised on every
                // exit, including errors.
                if (toolPosition == EnumToolPosition.IntoWash && sw2 != null)
                    sw2.Manage_RealVsEstimate_Comparison("MoveToolToFrontOfWash() in ToolCommands.cs", EnumWFRunTime.MoveToolTo_Wash_Ext);
                if (toolPosition == EnumToolPosition.SpeedSyringeTipWash && sw3 != null)
                    sw3.Manage_RealVsEstimate_Comparison("MoveToolToFrontOfWash() in ToolCommands.cs", EnumWFRunTime.MoveToolTo_WashTip_Ext);
                
                OnExecuted();
            }
        }

        #endregion

        #region Move Tool with Specific Target
        /// <summary>
        /// Returns how much F and G must be raised for the foot to clear the wash port. That is the
        /// magnitude of a negative foot-to-wash distance, but only when it is smaller than the gap
        /// between G and the needle top; otherwise it returns 0.
        /// </summary>
        public float AdjustFeet_ForWash()
        {
            // Example: BasePos 200, mm_Z 100, mm_F 60, wash height 40 and offset 5 give -5. With
            // mm_G 40 and needle top 30 the gap is 10 > 5, so 5 is returned. With a gap of 4, 0 is
            // returned. The offset is used signed here, while the caller uses its absolute value.
            float footWashFootLowValue = (DeckInfo.BasePos - daltaRaSampler.Instance.mm_Z - TheSampler.mm_F - m_Wash_Height - m_Wash_Foot_Offset);

            if (footWashFootLowValue < 0 && (TheSampler.mm_G - ActiveTopOfNeedle()) > Math.Abs(footWashFootLowValue))
            {
                return Math.Abs(footWashFootLowValue);
            }

            return 0;
        }

        /// <summary>
        /// Moves a needle that is already in the vial between the aspirate and dispense depths by
        /// only the difference, then records the new depth as the needle insertion. The caller must
        /// be at the other depth, because the move is relative. When the two depths are equal, no
        /// move is issued. The Get_NPPositions calls also refresh the cached Asp_Positions and
        /// Disp_Positions.
        /// </summary>
        public CompletionCode MoveNeedleInsideVial(EnumToolPosition toolPosition, wfDeckGroup og, float piercerPos, 
            float aspiratePos, float dispensePos, float dispenseNeedleInsert = 0)
        {
            WF_RUN_TIME.eStopWatch sw1 = null;
            if (ProcessMode == EnumProcessMode.Execute)
            {
                sw1 = new WF_RUN_TIME.eStopWatch("MoveNeedleInsideVial() in ToolCommands.cs", false);
                sw1.Start();
            }
            try
            {

                CompletionCode comp = CompletionCode.Success;
                // The tube top is re-read before computing depths, and both depths use
                // AlreadyInVial so that no prep foot separation is added.
                TubeCommands.Instance.SetTubeTop(og, false, 0);
                float tubeHeight = TubeCommands.Instance.ReturnTubeTop(og, false);

                float asp_needleBase = Get_NPPositions(EnumToolPosition.Asp, og, piercerPos, aspiratePos, tubeHeight, true).FZMoveToInsertNeedle;

                // A positive dispenseNeedleInsert (ExtractNeedle_Normal passes the current
                // insertion) is used as the dispense depth instead of computing one.
                float disp_needleBase;
                if (dispenseNeedleInsert > 0)
                    disp_needleBase = dispenseNeedleInsert;
                else
                    disp_needleBase = Get_NPPositions(EnumToolPosition.Disp, og, piercerPos, dispensePos, tubeHeight, true).FZMoveToInsertNeedle;

                // Mode4 sends -|diff| (deeper) and Mode5 sends +|diff| (shallower), so only the
                // branch choice sets the direction. Example: asp 20 and disp 12: toward Asp, Mode4
                // by 8; toward Disp, Mode5 by 8.
                float diff = asp_needleBase - disp_needleBase;
                float speed = Speed.FZ;
                //decide which syringe to move
                if (toolPosition == EnumToolPosition.Asp)
                {
                    if (asp_needleBase > disp_needleBase)
                        comp = Instance.DoMoveFeet(Set_feet.Mode4, diff, speed, 0);

                    if (asp_needleBase < disp_needleBase)
                        comp = Instance.DoMoveFeet(Set_feet.Mode5, diff, speed, 0);

                    // Records the absolute aspirate depth, not the difference. ExtractNeedle then
                    // withdraws the full depth.
                    ActiveInfo_NeedleInsertLength = asp_needleBase;
                }
                if (toolPosition == EnumToolPosition.Disp)
               {
                    if (asp_needleBase > disp_needleBase)
                        comp = Instance.DoMoveFeet(Set_feet.Mode5, diff, speed, 0);

                    if (asp_needleBase < disp_needleBase)
                        comp = Instance.DoMoveFeet(Set_feet.Mode4, diff, speed, 0);

                    ActiveInfo_NeedleInsertLength = disp_needleBase;

                }

                return comp;
            }
            finally
            {
                // Timing is compared against the Tool_AntiDrip_2xMove estimate, because the
                // anti-drip path in ExtractNeedle_Normal calls this method.
                if (ProcessMode == EnumProcessMode.Execute && sw1 != null)
                    sw1.Manage_RealVsEstimate_Comparison("MoveNeedleInsideVial() in ToolCommands.cs", EnumWFRunTime.Tool_AntiDrip_2xMove);
            }
        }


        /// <summary>
        /// Public entry for aspirate or dispense insertion into a deck group. Simulate only books
        /// time and marks the needle as inserted. Execute waits for the pre- or post-reaction time,
        /// then forwards to the private overload with the pierce mode read from settings. Positions
        /// other than Asp and Disp return Success without moving.
        /// </summary>
        public CompletionCode MoveToolTo(EnumToolPosition toolPosition, wfDeckGroup tg, float piercerInsert = -1000f,
            float needleInsert = -1001f)
        {
            WF_RUN_TIME.eStopWatch sw1 = null;
            if (ProcessMode == EnumProcessMode.Execute)
            {
                sw1 = new WF_RUN_TIME.eStopWatch("MoveToolTo()-ToolCommands.cs", false);
                sw1.Start();
            }

            CompletionCode comp = CompletionCode.Success;

            try
            {

                // In simulation NeedleInserted is set before SetToolConnectedGroup, because that
                // method only records the group while NeedleInserted is true.
                if (ProcessMode == EnumProcessMode.Simulate)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.MoveToolTo_Disp_Asp, -1000f);
                    NeedleInserted = true;
                    SetToolConnectedGroup(tg);
                    return comp;
                }

                // Real_Simulate makes sure the group has a valid current object index and then
                // returns without moving.
                if (ProcessMode != EnumProcessMode.Execute && ProcessMode != EnumProcessMode.Simulate)
                {
                    // tg is dereferenced here without a null check, so Real_Simulate callers must
                    // pass a group.
                    if (ProcessMode == EnumProcessMode.Real_Simulate && tg.CurrentObjIndex < 0)
                        tg.CurrentObjIndex = 0;
                    return comp;
                }


                switch (toolPosition)
                {

                    case EnumToolPosition.Asp:

                        // The reaction wait applies only with a group. Without one, the private
                        // overload below throws ArgumentNullException.
                        if (tg != null)
                            if (WaitUntil(tg.CurrentDeckObj, TaskData.React.Pre))
                                PauseSystem_Timer("Pausing for minimum reaction time before aspirating");

                        // The third argument is an EnumPierceMode, which does not convert to
                        // float, so this binds to the private overload. The aspirate mode comes
                        // from the Aspirate_Pierce_Mode setting.
                        comp = MoveToolTo(toolPosition, tg,
                            (EnumPierceMode)SysData.UofW.Settings.GetSingle("Aspirate_Pierce_Mode").IntegerValue, piercerInsert,
                            needleInsert);
                        break;

                    case EnumToolPosition.Disp:

                        if (tg != null)
                            if (WaitUntil(tg.CurrentDeckObj, TaskData.React.Post))
                                PauseSystem_Timer("Pausing for minimum reaction time before dispensing");

                        // Dispense uses the Dispense_Pierce_Mode setting and waits for the
                        // post-reaction time instead.
                        comp = MoveToolTo(toolPosition, tg, (EnumPierceMode)SysData.UofW.Settings.GetSingle("Dispense_Pierce_Mode").IntegerValue,
                            piercerInsert, needleInsert);
                        break;
                }

                return comp;
            }
            finally
            {
                if(ProcessMode == EnumProcessMode.Execute && sw1 != null)
                    sw1.Manage_RealVsEstimate_Comparison("MoveToolTo() in ToolCommands.cs [" + toolPosition.ToString() + "]",
                        EnumWFRunTime.MoveToolTo_Disp_Asp); 
            }
        }

        /// <summary>
        /// Does the real aspirate/dispense approach. It first checks that stirrer, vortex and
        /// heater accessories are ready. Luer tools are handed to LH_Luer. Otherwise Z comes down
        /// to the vial with the bumper watched, the real tube top is re-measured if the bumper
        /// fired, and DoAspirateDispenseMove then inserts piercer and needle to the depths computed
        /// by Get_NPPositions.
        /// </summary>
        private CompletionCode MoveToolTo(EnumToolPosition toolPosition, wfDeckGroup dg
            , EnumPierceMode Mode, float piercerInsert = -1000f, float needleInsert = -1000f)
        {
            // A null group cannot be inserted into, so this fails fast with ArgumentNullException
            // rather than faulting on a rack lookup.
            if (dg == null)
            {
                throw new ArgumentNullException("dg", "The tube group the system is trying to connect to is null or undefined. Ensure the deck group is properly initialized before attempting tool operations.");
            }

            // The stopwatch is started here; the main try's finally block stops it.
            WF_RUN_TIME.eStopWatch sw1 = new WF_RUN_TIME.eStopWatch("MoveToolTo() " + toolPosition.ToString() + " - ToolCommands.cs",false);
            sw1.Start();
            CompletionCode comp = CompletionCode.Success;

            if (ProcessMode != EnumProcessMode.Execute)
                return comp;

            // Handle tasks for the stirrer
            if (dg.CurrentRack.IsType("STIRRER"))
            {
                if (StirrerIsRequiredByWorkflow)
                    new MagneticStirrerComms().WaitForIdle(false);
            }
            else
            {
                // The vortex check runs when a mixer sits at the rack's bay or when
                // Status.WaitForDone is set. Addresses outside 1 to 5 skip the readiness test and
                // the move continues.
                if (AppGlobals.VortexMixer.IsInstalledAtBay(dg.CurrentRack.Position) || Status.WaitForDone)
                {
                    int vAddress = AppGlobals.VortexMixer.GetAccessoryAddressByBay(dg.CurrentRack.Position);
                    bool isReady = false;

                    if (vAddress > 0 && vAddress < 6)
                    {
                        switch (vAddress)
                        {
                            case 1:
                                isReady = IsRackReady1.Invoke(this, dg);
                                break;
                            case 2:
                                isReady = IsRackReady2.Invoke(this, dg);
                                break;
                            case 3:
                                isReady = IsRackReady3.Invoke(this, dg);
                                break;
                            case 4:
                                isReady = IsRackReady4.Invoke(this, dg);
                                break;
                            case 5:
                                isReady = IsRackReady5.Invoke(this, dg);
                                break;
                        }

                        // A rack that is not ready returns ReturnWarning with no movement. The
                        // caller decides whether to retry.
                        if (!isReady)
                        {
                            return CompletionCode.ReturnWarning;
                        }
                    }
                }
            }

            // With heater waiting enabled, a TEMPCONTROL rack that is not ready also returns
            // ReturnWarning without moving.
            if (Status.WaitForHeater)
            {
                if (dg.CurrentRack.IsType("TEMPCONTROL"))
                {
                    if (HeaterCooler7720.WaitForRackReady(dg) == false)
                    {
                        return CompletionCode.ReturnWarning;
                    }
                }
            }

            // Luer_Lock or Luer_Connect tools with no sub-tool class are engaged by LH_Luer
            // instead of being inserted. A pause point and OnExecuted follow in every case.
            if ((CurrentTool().ToolClass.ToolType == ToolData.EnumToolType.Luer_Lock || CurrentTool().ToolClass.ToolType == ToolData.EnumToolType.Luer_Connect)
                && ActiveSubToolClass == null)
                try { return LH_Luer.Instance.Engage(dg); }
            finally { CanPauseHere(); OnExecuted(); }


            try
            {
                DbRack rack = null;
                DbRackClass rs = null;
                float syrHolder_TubeTop = 0;
                float dispFoot_TubeFoot = 0;
                // The foot-to-tube offset defaults to 2 and is replaced by the rack class's
                // DefaultNeedleOffset when that is above -1.
                float needleOffset = 2;
                if (dg != null)
                {
                    // Remembers the group and reads the rack for the current object. The tube top
                    // is re-read so the approach height reflects the current object.
                    m_DeckGroup = dg;
                    rack = TubeCommands.Instance.Get_DB_Rack(dg, dg.CurrentObjIndex);
                    rs = rack.RackClass;

                    TubeCommands.Instance.SetTubeTop(dg, false, 0);
                    syrHolder_TubeTop = TubeCommands.Instance.ReturnTubeTop(dg, false);

                    var cappedStatus = dg.ObjCapped;

                    if (rs.DefaultNeedleOffset > -1)
                        needleOffset = rs.DefaultNeedleOffset;
                }
                
                // Only Asp and Disp are supported; anything else throws after the finally block
                // has stopped the timer.
                if (toolPosition == EnumToolPosition.Asp || toolPosition == EnumToolPosition.Disp)
                {

                    // A negative current object index is forced to 0 before indexing DeckObjects.
                    if (dg.CurrentObjIndex < 0) dg.CurrentObjIndex = 0;
                    
                    // A per-object height above DONT_MODIFY (for example one stored by an earlier
                    // bumper touch below) overrides the rack's tube top.
                    float tempHolderHeight = syrHolder_TubeTop;
                    if (dg.DeckObjects[dg.CurrentObjIndex].ObjHeight > DONT_MODIFY)
                        tempHolderHeight = dg.DeckObjects[dg.CurrentObjIndex].ObjHeight;

                    // MovingToTube tells the sampler that a bumper hit during this descent is a
                    // tube contact. It is cleared again in the inner finally block.
                    this.TheSampler.MovingToTube = true;

                    // If R is at the aligned position and nothing is inserted, the feet are first
                    // moved to Normal_Safe before descending.
                    if (daltaRaSampler.Instance.mm_R == m_Foot_Aligned_R
                        && ActiveInfo_NeedleInsertLength == 0
                        && ActiveInfo_PiercerInsertLength == 0)
                    {
                        comp = MoveFootToSafety(EnumFootPosition.Normal_Safe);
                    }
                    CanPauseAfterThis(Status.Sys_Mode.Homemode);

                    float vialOffset = 0;
                    try
                    {
                        // Z target for the foot. Example: BasePos 200, height 50, offset 2, mm_F
                        // 60 give 88. MoveToTargetZ receives this value before vialOffset is
                        // added.
                        dispFoot_TubeFoot = DeckInfo.BasePos - tempHolderHeight - Math.Abs(needleOffset) - TheSampler.mm_F;
                        daltaRaSampler.Instance.MoveToTargetZ = dispFoot_TubeFoot;
                        float accessoryHeight = Accessories.Instance.GetHeightOffsetForRack(rack);
                        // vialOffset is how far the stored height exceeds the rack's default
                        // object height plus any accessory height, clamped by GetVialHeightOffset.
                        vialOffset = GetVialHeightOffset(Math.Abs(needleOffset), tempHolderHeight, rack.DefaultObjectHeight + accessoryHeight);
                        dispFoot_TubeFoot += vialOffset;

                        // X moves only when the tube X differs from the current X set point.
                        // Either way Z descends at 40% of Speed.Z so a bumper contact stays
                        // gentle.
                        TubePos tubePos = TubeCommands.Instance.GetTubePos(rack, dg.CurrentPosIndex);
                        if (Compare.IsNotSame(tubePos.Xpos, daltaRaSampler.Instance.mm_XSet))
                            comp = MoveCommands.Instance.MultiMove(tubePos.Xpos, Speed.X, -1000, -1000,
                                dispFoot_TubeFoot, Speed.Z * 0.4f,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                        else
                            comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                dispFoot_TubeFoot, Speed.Z * 0.4f,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        //the bumper was hit on the way down, find the real top of the tube
                        if (daltaRaSampler.Instance.BumperFaultBypassed)
                        {
                            // The bypass flag is consumed here, and the bumper fault is counted in
                            // Usage. After that the bumper is disabled and the fault is
                            // force-cleared so that Z can move again.
                            daltaRaSampler.Instance.BumperFaultBypassed = false;
                            Usage.Instance.AddValue(daltaRa.Sampler.Usage.Data.BumperBypassed, 1);
                            TheSampler.Active_Bumper(false);
                            TheSampler.ForceClearCurrentFault(20);
                            TheSampler.GetPosition(true);
                            daltaRaSampler.Instance.GetPosition(true);

                            // The current Z is converted through Cal_Z. The touched tube height is
                            // the deck base minus that value minus F.
                            float calibratedZ = Calibration.Instance.Cal_Z(daltaRaSampler.Instance.mm_Z, -1, false);
                            float touchedTubeHeight = DeckInfo.BasePos - calibratedZ - daltaRaSampler.Instance.mm_F;

                            // Backs Z off to 5 below the calibrated contact at half speed, then
                            // re-arms the bumper and checks it before probing again.
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                calibratedZ - 5, Speed.Z * 0.5f,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                            TheSampler.Active_Bumper(true);
                            daltaRaSampler.Instance.CheckBumperCleared(100);
                            if (daltaRaSampler.Instance.ExceededMaxAbnormalBumperTriggerLimit)
                            {
                                SetWorkflowException(String.Format("Abnormal bumper signal has been detected. Please Contact Tech Support."));
                            }

                            // The second approach runs with IgnoreBumperFault and DetectingTube
                            // set. It creeps to 1 past the calibrated contact at speed 2 so the
                            // tube top can be found again.
                            daltaRaSampler.Instance.IgnoreBumperFault = true;
                            daltaRaSampler.Instance.DetectingTube = true;

                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                calibratedZ + 1, 2,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, -1000, -1,
                                -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                            Usage.Instance.AddValue(daltaRa.Sampler.Usage.Data.BumperBypassed, 1);

                            // If the bumper fired again during the creep, the measured height is
                            // taken as the new object height. It is written into DeckObjects so
                            // later approaches to this object use it. The flags and fault are then
                            // cleared.
                            if (daltaRaSampler.Instance.BumperFaultBypassed)
                            {
                                daltaRaSampler.Instance.BumperFaultBypassed = false;
                                daltaRaSampler.Instance.DetectingTube = true;
                                daltaRaSampler.Instance.Active_Bumper(false);
                                daltaRaSampler.Instance.GetPosition(false);

                                // Example: BasePos 200, calibrated Z 88 and mm_F 60 give a touched
                                // height of 52.
                                touchedTubeHeight = DeckInfo.BasePos - Calibration.Instance.Cal_Z(daltaRaSampler.Instance.mm_Z, -1, false) - daltaRaSampler.Instance.mm_F;

                                if (CommonSettings.Write_To_Console)
                                    Console.WriteLine(" #######   Raw Z: {0}, Real Z: {1},  CalTubeHeight: {2}", daltaRaSampler.Instance.mm_Z,
                                        Calibration.Instance.Cal_Z(daltaRaSampler.Instance.mm_Z, -1, false), touchedTubeHeight);

                                daltaRaSampler.Instance.DetectingTube = false;
                                Usage.Instance.AddValue(daltaRa.Sampler.Usage.Data.BumperBypassed, 1);
                                daltaRaSampler.Instance.ClearCurrentFault(true);

                                tempHolderHeight = touchedTubeHeight;
                                dg.DeckObjects[dg.CurrentObjIndex].ObjHeight = tempHolderHeight;
                                if (rs.DefaultNeedleOffset > -1)
                                    needleOffset = rs.DefaultNeedleOffset;
                                // vialOffset is recomputed against the measured height, using the
                                // same rack default height plus accessory height as before.
                                vialOffset = GetVialHeightOffset(Math.Abs(needleOffset), tempHolderHeight, rack.DefaultObjectHeight + accessoryHeight);

                                // Final Z target. Example: BasePos 200, height 52, vialOffset 1,
                                // mm_F 60, |offset| 2 give 200 - 51 - 60 - 2 = 87.
                                comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                    DeckInfo.BasePos - (tempHolderHeight - vialOffset) - daltaRaSampler.Instance.mm_F - Math.Abs(needleOffset), Speed.Z,
                                    -1000, -1000, -1,
                                    -1000, -1000, -1,
                                    -1000, -1000, -1,
                                    -1000, -1000, -1,
                                    -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                            }
                        }
                    }
                    finally
                    {
                        // Always clears the tube-approach state, even when the descent throws, so
                        // later moves are not treated as tube contacts.
                        daltaRaSampler.Instance.MovingToTube = false;
                        daltaRaSampler.Instance.MoveToTargetZ = 0;
                        daltaRaSampler.Instance.BumperFaultBypassed = false;
                    }

                    // Depths are computed against the tube height reduced by vialOffset, and
                    // copied into ToolData before the insertion.
                    var positions = Get_NPPositions(toolPosition, dg, piercerInsert, needleInsert, tempHolderHeight - vialOffset);
                    ToolData.FZGMoveToInsertPiercer = positions.FZGMoveToInsertPiercer;
                    ToolData.FZMoveToInsertNeedle = positions.FZMoveToInsertNeedle;
                    ToolData.NeedleInsertLengthBelowCap = positions.NeedleInsertLengthBelowCap;
                    // A piercer argument of -1003f forces the no-cap pierce mode, whatever the
                    // settings-derived Mode says.
                    if (piercerInsert == -1003f)
                        Mode = EnumPierceMode.NeedleInVialDoesntHasCap;

                    return DoAspirateDispenseMove(ToolData.FZGMoveToInsertPiercer, ToolData.FZMoveToInsertNeedle, dg, Mode);

                }
                else
                {
                    throw new System.Exception(String.Format("The specified mode: {0} is not supported."
                        , toolPosition));
                }
            }
            finally
            {
                // Stops timing, offers a pause point and raises OnExecuted on every path out of
                // the approach.
                sw1.ForceStopInternal();

                CanPauseHere();

                OnExecuted();
            }
        }
        
        /// <summary>
        /// Returns how much the touched tube height exceeds the data height, clamped to between 0
        /// and footToTubeOffset plus the VialPenetrationBumperBuffer setting. A difference above
        /// that limit is logged before being clamped.
        /// </summary>
        public float GetVialHeightOffset(float footToTubeOffset, float touchedTubeHeight, float dataTubeHeight)
        {
            float heightDifference = SysData.UofW.Settings.GetSingle("VialPenetrationBumperBuffer").SingleValue;

            // Example: offset 2 and buffer 3 give a limit of 5. Touched 58 vs data 50 gives 8,
            // which is logged and then returned as 5. Touched 48 returns 0.
            float thresholdDifference = footToTubeOffset + heightDifference;
            float diff = touchedTubeHeight - dataTubeHeight;
            if (diff > thresholdDifference)
            {
                SysDebug.WriteDebugInfo("Critical Vial height offset " + diff.ToString());
            }
            if (diff <= 0)
            {
                diff = 0;
            }
            if (diff > thresholdDifference)
            {
                diff = thresholdDifference;
            }

            return diff;
        }

        /// <summary>
        /// This overload always takes its pierce mode from Dispense_Pierce_Mode, even when used for
        /// aspiration.
        /// </summary>
        public CompletionCode DoAspirateDispenseMove(float piercerInsertLength, float needleInsertLength
            , wfDeckGroup dg = null)
        {
           return DoAspirateDispenseMove(piercerInsertLength, needleInsertLength, dg
               , (EnumPierceMode)SysData.UofW.Settings.GetSingle("Dispense_Pierce_Mode").IntegerValue);
        }

        /// <summary>
        /// Inserts the piercer and needle into a vial whose top the foot is already at, using the
        /// requested lengths and pierce mode. It has separate paths for uncapped vials, long
        /// needles in capped vials, the new FZ move and the legacy per-mode moves. It records the
        /// resulting ActiveInfo lengths. Any exception is rewrapped, and the finally block
        /// re-enables Z calibration and records the connected group.
        /// </summary>
        public CompletionCode DoAspirateDispenseMove(float piercerInsertLength, float needleInsertlength
            , wfDeckGroup dg, EnumPierceMode Mode)
        {
            CompletionCode comp = CompletionCode.Success;
            try
            {

                // The bumper is disabled so that contact with the cap or vial during insertion
                // does not fault, and the current fault is cleared before moving.
                TheSampler.Active_Bumper(false);

				daltaRaSampler.Instance.ClearCurrentFault(true);

                // The requested lengths are copied into ToolData, which the branches below read
                // and may adjust.
                ToolData.FZGMoveToInsertPiercer = piercerInsertLength;
                ToolData.FZMoveToInsertNeedle = needleInsertlength;


                float tubeTop = 0;
                float z = 0;
                float fPosition = 0;
                float arrowMaintainTip = 0;
                float Recess = 0;
                float capThickness = 0;
                float piercerTipabovecap = 0;
                // speed 2 is used for the slow stepwise Z moves in the no-cap and long-needle
                // paths.
                int speed = 2; //This is the speed for moving the needle in steps**

                CanPauseAfterThis(Status.Sys_Mode.Homemode);
                // Cap and offset figures come only from a given group. Without one, tubeTop,
                // capThickness, piercerTipabovecap and Recess all stay 0.
                if (dg != null)
                {

                    var cappedStatus = dg.ObjCapped;
                    DbRack rack = TubeCommands.Instance.Get_DB_Rack(dg, dg.CurrentObjIndex);

                    var rackClass= rack.RackClass;
                    TubeCommands.Instance.SetTubeTop(dg, false, 0);
                    tubeTop = TubeCommands.Instance.ReturnTubeTop(dg, false);

                    capThickness = rackClass.DefaultCapThickness;
                    piercerTipabovecap = rackClass.DefaultNeedleOffset;


                    // Recess is the safe needle recess plus the needle offset plus 70% of the cap
                    // thickness. Example: recess 3, offset 2, cap 4 give 2.8, so Recess = 7.8.
                    arrowMaintainTip = capThickness * 0.7f;
                    
                    Recess = SafeNeedleRecess + piercerTipabovecap + arrowMaintainTip;

                    if (Mode == EnumPierceMode.NeedleInVialDoesntHasCap)
                    {
                        ToolData.FZMoveToInsertNeedle = needleInsertlength;
                    }
                }

                // No-cap path: insert the needle by Recess, lift both feet to a level tied to
                // needle tip and piercer length, then send the rest of the requested needle
                // insertion down with Z. Z is stopped at the vial limit and any remainder goes
                // through a needle move. The piercer is recorded as 0.
                if (Mode == EnumPierceMode.NeedleInVialDoesntHasCap)
                {
                    float gPosition = daltaRaSampler.Instance.mm_G;
                    // The current F-G gap is kept so the feet can be moved together without
                    // changing their spacing.
                    float feetGap = daltaRaSampler.Instance.mm_F - gPosition;

                    // Mode4 sends -|Recess|, so the needle goes in by Recess whatever the sign of
                    // the value passed.
                    comp = MoveFeet(Set_feet.Mode4, Recess, Speed.FZ);
                    ActiveInfo_NeedleInsertLength = Recess;
                    var zError = 0f;
                    // Long-needle tools use a 15 margin and others use 20 below the needle tip
                    // minus the total piercer length.
                    if (ActiveTool.ToolClass.HasLongNeedle())
                        zError = ActiveTipOfNeedle() - SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue - 15;
                    else
                        zError = ActiveTipOfNeedle() - SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue - 20;

                    // F goes to zError plus the gap and G to zError, both at Speed.F, so the gap
                    // is preserved.
                    comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 
                            -1000, -1000,
                            zError + feetGap, Speed.F, -1,
                            zError, Speed.F, -1,
                            -1000, -1000, -1,
                            -1000, -1000, -1,
                            -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                    // needleInDish is the remaining needle insertion after Recess. sz is how far Z
                    // can still go before the foot reaches the tube top plus offset, allowing for
                    // the current piercer protrusion.
                    var needleInDish = needleInsertlength - Recess;
                    var sz = DeckInfo.BasePos - (tubeTop + piercerTipabovecap) - daltaRaSampler.Instance.mm_F - CurrentPiercerProtrusion() - daltaRaSampler.Instance.mm_Z;
                    // Example: request 20 and Recess 7.8 give 12.2 still to go. With sz 10, Z goes
                    // down 10 and the last 2.2 goes through the needle move; with sz 15, Z takes
                    // all 12.2.
                    if (needleInDish > sz)
                    {
                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 
                            daltaRaSampler.Instance.mm_Z + sz, speed, -1000, -1000, -1,
                                        -1000, -1000, -1, 
                                        -1000, -1000, -1, 
                                        -1000, -1000, -1, 
                                        -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        ActiveInfo_NeedleInsertLength += sz;

                        // After the capped Z move, G is re-set to F minus the original gap, with F
                        // read after the Z move.
                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                            -1000, -1000, -1000, -1000, -1,
                            daltaRaSampler.Instance.mm_F - feetGap, Speed.G, -1,
                                        -1000, -1000, -1,
                                        -1000, -1000, -1,
                                        -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        // The remainder is passed negated, but Mode4 applies -|pos| anyway, so it
                        // is always an insertion at speed 70.
                        var limitNeedleInDish = needleInDish - sz;
                        comp = MoveFeet(Set_feet.Mode4, -1 * limitNeedleInDish, 70, 0);

                        ActiveInfo_NeedleInsertLength += limitNeedleInDish;
                    }

                    else
                    {
                        // Z alone takes the whole remainder at speed 2, and the needle length
                        // grows by the same amount.
                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 
                            daltaRaSampler.Instance.mm_Z + needleInDish, speed, -1000, -1000, -1,
                                            -1000, -1000, -1, 
                                            -1000, -1000, -1,
                                            -1000, -1000, -1,
                                            -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);


                        ActiveInfo_NeedleInsertLength += needleInDish;

                        // Afterwards F is re-set to the tube top plus offset relative to the new
                        // Z, and G follows at the original gap.
                        var fCurPos = DeckInfo.BasePos - tubeTop - daltaRaSampler.Instance.mm_Z - piercerTipabovecap;
                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, fCurPos,
                            Speed.F, -1, fCurPos - feetGap, Speed.G, -1, -1000, -1000, -1,
                                -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    // In the no-cap path the needle only goes in with Z, so the piercer is
                    // recorded as not inserted.
                    ActiveInfo_PiercerInsertLength = 0;

                    return comp;
                }
                else
                {
                    // Long needle into a capped vial: needle in by Recess, feet lifted, Z lowered
                    // by the piercer length less Recess (capped by the vial limit), feet re-set,
                    // then a Mode12 move for the rest of both lengths.
                    if (ActiveTool.ToolClass.HasLongNeedle() && capThickness > 0)
                    {
                        float gPos = daltaRaSampler.Instance.mm_G;
                        float fPos = daltaRaSampler.Instance.mm_F;

                        // F and G are read before any move. The later F target is derived from
                        // this starting F, not from the position after the Z move.
                        float g_GtoftoNew = fPos - gPos;
                        // A Recess of 0 (no group) still issues the Mode4 call, with a zero
                        // length.
                        comp = MoveFeet(Set_feet.Mode4, -1*Recess, 70);
                        ActiveInfo_NeedleInsertLength = Recess;

                        // Long needles always use the 15 margin here.
                        var zError = ActiveTipOfNeedle() - SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue - 15;

                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 
                            -1000, -1000,
                            zError + g_GtoftoNew, Speed.F, -1,
                            zError, Speed.F, -1,
                                        -1000, -1000, -1,
                                        -1000, -1000, -1,
                                        -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                     
                        // Example: piercer 15 and Recess 7.8 give zDown 7.2, below a limit of 20.
                        // The needle length becomes 15, and the starting F of 60 becomes an F
                        // target of 45.
                        float zDown = ToolData.FZGMoveToInsertPiercer - Recess;
                        float zDestination = DeckInfo.BasePos - (tubeTop + piercerTipabovecap) - daltaRaSampler.Instance.mm_F - CurrentPiercerProtrusion() - daltaRaSampler.Instance.mm_Z;
                        if (zDown > zDestination)
                            zDown = zDestination;
                        // Z moves from its set point, not its reported position, by zDown at speed
                        // 2.
                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                                        daltaRaSampler.Instance.mm_ZSet + zDown, speed,
                                                        -1000, -1000, -1,
                                                        -1000, -1000, -1,
                                                        -1000, -1000, -1,
                                                        -1000, -1000, -1,
                                                        -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        ActiveInfo_NeedleInsertLength += zDown;
                        fPos -= ActiveInfo_NeedleInsertLength;

                        comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                                        -1000, -1000,
                                                        fPos, Speed.F, -1,
                                                        fPos - g_GtoftoNew, Speed.G, -1,
                                                        -1000, -1000, -1,
                                                        -1000, -1000, -1,
                                                        -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        fPosition = ToolData.FZGMoveToInsertPiercer;
                        // Mode12 finishes the piercer by its full length and the needle by what is
                        // still left. Example: needle 39 less 15 already in gives 24. Then the
                        // totals are recorded.
                        comp = MoveFeet(Set_feet.Mode12, NOT_MOVING,
                            ToolData.FZGMoveToInsertPiercer,
                            ToolData.FZMoveToInsertNeedle - ActiveInfo_NeedleInsertLength, NOT_MOVING);
                        ActiveInfo_PiercerInsertLength = ToolData.FZGMoveToInsertPiercer;
                        ActiveInfo_NeedleInsertLength = ToolData.FZMoveToInsertNeedle;

                        return comp;
                    }

                    // New FZ move: one Mode12 call inserts both lengths, and both are recorded as
                    // requested.
                    if (CommonSettings.UseNewFZMove)
                    {
                        comp = MoveFeet(Set_feet.Mode12, NOT_MOVING,
                            ToolData.FZGMoveToInsertPiercer,
                            ToolData.FZMoveToInsertNeedle, NOT_MOVING);
                        ActiveInfo_PiercerInsertLength = ToolData.FZGMoveToInsertPiercer;
                        ActiveInfo_NeedleInsertLength = ToolData.FZMoveToInsertNeedle;

                        return comp;
                    }

                    // Legacy path. The CapFirst piercer speed is 70, or 25 for long needles;
                    // capped long needles have already returned above, so 25 applies only when
                    // capThickness is 0.
                    float extraSpeed = 70;
                    if (ActiveTool.ToolClass.HasLongNeedle())
                     extraSpeed = 25;
                    switch (Mode)
                    {

                        // Only for piercing the cap
                        case EnumPierceMode.CapOnly:
                            // CapOnly sets G to F minus m_Foot_PiercerLength plus the piercer
                            // length. MoveFeet Mode3 skips the move when that target is below 0,
                            // more than 20 below F, or above F.
                            fPosition = TheSampler.mm_F - m_Foot_PiercerLength
                                        + ToolData.FZGMoveToInsertPiercer;


                            comp = MoveFeet(Set_feet.Mode3, fPosition,
                                 SPEED_NOT_SPECIFIED);

                            break;

                        case EnumPierceMode.CapFirst:
                            // CapFirst pushes the piercer in by its length first, with Mode6
                            // (negative combined value, Normal foot mode).
                            fPosition = ToolData.FZGMoveToInsertPiercer;
                            comp = MoveFeet(Set_feet.Mode6, Math.Abs(fPosition),extraSpeed);

                            break;

                        case EnumPierceMode.TowardsSideFirst:
                            // TowardsSideFirst lowers Z so that the foot sits Recess above the
                            // tube top. Other modes do no pre-move here.
                            z = DeckInfo.BasePos - tubeTop - Math.Abs(Recess) - TheSampler.mm_F;

                            comp = MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                    z, Speed.Z, -1000, -1000, -1,
                                    -1000, -1000, -1,
                                    -1000, -1000, -1,
                                    -1000, -1000, -1,
                                    -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                            break;
                    }

                    // The piercer length is recorded before the needle move, so it is already set
                    // if the needle move throws.
                    ActiveInfo_PiercerInsertLength = ToolData.FZGMoveToInsertPiercer;

                    // The needle then goes in by its full length in Mode4 at speed 70.
                    comp = MoveFeet(Set_feet.Mode4, Math.Abs(ToolData.FZMoveToInsertNeedle),
                         70);
                    ActiveInfo_NeedleInsertLength = ToolData.FZMoveToInsertNeedle;

                    return comp;
                }
            }
            catch (Exception ex)
            {
                // Every exception, including StoppedException, is logged and rethrown as a plain
                // Exception whose message is built by ExceptionHandler.AddException.
                SysDebug.WriteDebugInfo("Response Read failed - " + ex.Message);
                throw new System.Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Sampler Response Read failed"));
            }
            finally
            {
                // Runs even on failure. Z calibration is switched back on, the group is recorded
                // as connected (only if NeedleInserted is set), and a pause point is offered.
                Calibration.Instance.ApplyCalibration_Z = true;
                SetToolConnectedGroup(dg); //Sets the group that the tool is connected to
                CanPauseHere();
            }
        }

		/// <summary>
        /// This method moves the foot away from the top of the tube which is specified by the
        /// distance 
        /// </summary>
        /// <param name="rack"></param>
        /// <param name="mm_aboveTube"></param>
        public CompletionCode MoveZ_forFootAboveTube(DbRack rack, float mm_aboveTube)
        {
            // Raises Z so the foot sits mm_aboveTube above the rack's object height plus needle
            // offset. It never lowers Z.
            CompletionCode comp = CompletionCode.Success;
            
            // Example: BasePos 200, ObjHeight 50, offset 2, above 5 and mm_F 60 give 83. A current
            // Z of 90 moves to 83; a current Z of 80 stays.
            float pos = DeckInfo.BasePos - (rack.ObjHeight  + rack.RackClass.DefaultNeedleOffset 
                + mm_aboveTube) - daltaRaSampler.Instance.mm_F;

            if (daltaRaSampler.Instance.mm_Z > pos)
            {
                comp= MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                    pos, Speed.Z,
                    -1000, -1000, -1,
                    -1000, -1000, -1,
                    -1000, -1000, -1,
                               -1000, -1000, -1,
                    -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                // The bumper is re-armed only when the move happened. Otherwise its state is left
                // unchanged.
                TheSampler.Active_Bumper(true);
            }

            return comp;
        }

        /// <summary>
        /// Computes positions for Asp or Disp and caches them in Asp_Positions or Disp_Positions
        /// for later readers. Any other position returns null, and callers reading
        /// FZMoveToInsertNeedle from it would throw.
        /// </summary>
        public NPPos Get_NPPositions(EnumToolPosition toolPosition, wfDeckGroup dg, float piercerInsert, float needleInsert, float tubeHeight, bool AlreadyInVial = false)
        { 
            switch(toolPosition)
            {
                case EnumToolPosition.Asp:
                    Asp_Positions = Calculate_NPPositions_NEW(toolPosition, dg, piercerInsert, needleInsert, tubeHeight, AlreadyInVial);
                    return Asp_Positions;

                case EnumToolPosition.Disp:
                    Disp_Positions = Calculate_NPPositions_NEW(toolPosition, dg, piercerInsert, needleInsert, tubeHeight, AlreadyInVial);
                    return Disp_Positions;
            }

            return null;
        }

        /// <summary>
        /// Fills in the rack and tube top, then delegates to Calculate_NPPositions_APR22. dg must
        /// be non-null, because the APR22 calculation reads the rack and the group without checks.
        /// </summary>
        public NPPos Calculate_NPPositions_NEW(EnumToolPosition toolPosition, wfDeckGroup dg, float piercerInsert, float needleInsert, float tubeHeight, bool AlreadyInVial = false)
        {
            DbRack rack = null;
            float syrHolder_TubeTop = tubeHeight;

            if (dg != null)
            {
                m_DeckGroup = dg;
                rack = TubeCommands.Instance.Get_DB_Rack(dg, dg.CurrentObjIndex);

                // A tubeHeight of 0 means "not supplied", so the tube top is read from the group.
                // Any non-zero value is used as given.
                if (syrHolder_TubeTop == 0)
                {
                    TubeCommands.Instance.SetTubeTop(dg, false, 0);
                    syrHolder_TubeTop = TubeCommands.Instance.ReturnTubeTop(dg, false);
                }
            }
            return Calculate_NPPositions_APR22(toolPosition, dg, rack, syrHolder_TubeTop, piercerInsert, needleInsert, -1, AlreadyInVial);
        }

        /// <summary>
        /// Computes the piercer movement, the needle depth below the cap, the total needle
        /// insertion and the tip-to-tube-base distance. Inputs are settings, the rack class and the
        /// current foot separation. Worked example used below: cap 3, RackTopAboveTubeValue 1,
        /// needle offset 2, piercer length 40, foot thickness 4, pierce depth 25, extend 2, recess
        /// 3, feet separation 12, tube top 50, TubeOffsetZ 5, needle-to-base 10, tolerance 1,
        /// clearance 2, tool length 60.
        /// </summary>
        public NPPos Calculate_NPPositions_APR22(EnumToolPosition toolPosition, wfDeckGroup deckGroup, DbRack rack, float tubeTop, float piercerInsert, float needleInsert, float needle_Length = -1, bool AlreadyInVial = false)
        {
            float bottomOfTube = rack.RackTopAboveTubeValue;
            var ret = new NPPos();
            DbRackClass rs = rack.RackClass;                                                    //target object - tip, plate, or tube

            float tool_ToBase_Clearance = SysData.UofW.Settings.GetSingle("Tool_ToFoot_Clearance").SingleValue;      //amount of distance from tool and deck
            float tool_ToBase_Tolerance = SysData.UofW.Settings.GetSingle("ToolToleranceBuffer").SingleValue;        //amount of distance needed from bottom of flag to tube
            float footThickness = ActualFeetThickness();
            float needle_Piercer_Extend = SysData.UofW.Settings.GetSingle("Needle_Piercer_Extend").SingleValue;      // amount of needle that can protrude out of piercer

            // A rack-class needle extend other than DONT_MODIFY replaces the global
            // Needle_Piercer_Extend setting.
            if (rs.DefaultNeedleExtend != DONT_MODIFY)
            {
                needle_Piercer_Extend = rs.DefaultNeedleExtend;
            }

            float needleSafeRecess = SafeNeedleRecess;                            // distance from bottom of tube to top of tip
            float needleOffset = rs.DefaultNeedleOffset;                            // offset from needle tip to pipette tip when inserted against cap

            float needleBaseToTipDistance = deckGroup.GetNeedleToBaseOffset(rs);

            float piercer_TotalLength = SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue;
            // The rack top above the tube is added to the cap thickness. Example: 3 + 1 = 4.
            float capThickness = rs.DefaultCapThickness + bottomOfTube;
            // The tool length comes from CurrentNeedleLength unless a needle_Length other than -1
            // is passed in.
            float toolLength = CurrentNeedleLength("0000", true);                                 //pipette tool lengths
            if (needle_Length != -1)
            {
                toolLength = needle_Length;
            }

            float safeMaxPierceDepth = rs.DefaultPierceDepth;

            //apply offset for accessory
            float mHeight = Accessories.Instance.GetHeightOffsetForRack(rack);
            // Only simulation adds the accessory height to tubeTop here. In Execute the caller's
            // tube height is used as given.
            if (ProcessMode == EnumProcessMode.Simulate)
            {
                tubeTop = tubeTop + mHeight;
            }

            // Distance from the bottom of the tool to the tube top. Example: offset 2 + cap 4 = 6.
            // The nominal tube offset also includes the accessory height (5 + 0 in the example).
            float bottomOfToolToT = needleOffset + capThickness;
            float nominalTubeOffsetZ = rack.TubeOffsetZ + mHeight;

            // Space below the tip: piercer length minus foot thickness minus that distance.
            // Example: 40 - 4 - 6 = 30.
            float tubeBottomToTip = piercer_TotalLength - footThickness - bottomOfToolToT;

            float needleLengthBelowCap;
            // A rack pierce depth of -1 means no needle length below the cap. Otherwise the depth
            // is the smaller of the space below the tip and the rack's pierce depth (25 in the
            // example).
            if (safeMaxPierceDepth == -1)
            {
                needleLengthBelowCap = 0;
            }
            else
            {
                needleLengthBelowCap = tubeBottomToTip;
                if (safeMaxPierceDepth < tubeBottomToTip)
                    needleLengthBelowCap = safeMaxPierceDepth;

                // A non-negative needleInsert caps the below-cap length so that it plus the extend
                // does not exceed the request. Example: request 20 makes it 20 - 2 = 18.
                if (needleInsert >= 0 && needleLengthBelowCap + needle_Piercer_Extend > needleInsert)
                {
                    needleLengthBelowCap = needleInsert - needle_Piercer_Extend;
                }
            }

            // In Execute, calibration is reloaded and the position refreshed so FeetSeparation
            // below reads current values.
            if (ProcessMode == EnumProcessMode.Execute)
            {
                Calibration.Instance.LoadCalibData(false, false, true);
                daltaRaSampler.Instance.GetPosition(false);	//G - gsteps, F - fsteps
            }

            float footSeparationAtPrepPosition;
            float tipAboveCapAtPrepPosition;
            // Foot safe height: 40 + 3 + 2 - 4 = 41 in the example.
            float footSafeHeight = piercer_TotalLength + needleSafeRecess + needle_Piercer_Extend - footThickness;

            // The Normal_Safe G offset is fetched from LH_SPEed when the task tool is a SPEed
            // syringe and from LH_Syringe otherwise. It is cached for all later calls, including
            // simulated ones.
            if (default_GTOF == 0)
            {
                if (TaskTool != null && TaskTool.ToolClass.ToolType == ToolData.EnumToolType.SPEedSyringe)
                {
                    default_GTOF = LH_SPEed.Instance.GetFootPositions(EnumFootPosition.Normal_Safe, -1, null).gOffset;
                }
                else
                {
                    default_GTOF = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.Normal_Safe, -1, null).gOffset;
                }
            }

            // Not yet in the vial: the prep separation is the live feet separation in Execute, or
            // the cached default otherwise. Tip above cap is 41 - 25 - 6 - 3 - 2 = 5, so the foot
            // movement is 12 - 5 = 7.
            if (!AlreadyInVial)
            {
                if (ProcessMode == EnumProcessMode.Execute)
                {
                    footSeparationAtPrepPosition = daltaRaSampler.Instance.FeetSeparation();
                }
                else
                {
                    footSeparationAtPrepPosition = default_GTOF;
                }

                tipAboveCapAtPrepPosition = footSafeHeight - needleLengthBelowCap - bottomOfToolToT - needleSafeRecess - needle_Piercer_Extend;
            }
            else
            {
                // Already in the vial: both values are 0, so the foot movement and the resulting
                // piercer move are 0 (unless -1003f also forces 0).
                footSeparationAtPrepPosition = 0;
                tipAboveCapAtPrepPosition = footSeparationAtPrepPosition;
            }

            var footMovement = footSeparationAtPrepPosition - tipAboveCapAtPrepPosition;

            // Depth allowed before the tool meets the tube base. Example: 50 - 4 - (5 + 10 + 1) =
            // 30.
            var waveGuideNeedleToBaseOffset = tubeTop - capThickness - (nominalTubeOffsetZ + needleBaseToTipDistance + tool_ToBase_Tolerance);

            // Depth allowed by the tool's own length. Example: 60 - (2 + 4 + 2 + 4) - 5 = 43. The
            // no-cap sentinel -1003f lowers it further by the foot safe height (43 - 41 = 2).
            float maxNeedleInsert = toolLength - (tool_ToBase_Clearance + footThickness + needleOffset + capThickness) - tipAboveCapAtPrepPosition;

            if (piercerInsert == -1003f)
            {
                maxNeedleInsert -= footSafeHeight;
            }

            #region Set Needle Length
            // A needleInsert of -1000f is turned into -1001f for Asp and -1002f for other
            // positions.
            float insert = needleInsert;
            if (toolPosition == EnumToolPosition.Asp)
            {
                if (insert == -1000f)
                    insert = -1001f;
            }
            else
            {
                if (insert == -1000f)
                    insert = -1002f;
            }

            // -1001f picks the smaller of the two limits. Example: min(43, 30) = 30.
            if (insert == -1001f)
            {
                if (maxNeedleInsert > waveGuideNeedleToBaseOffset)
                    insert = waveGuideNeedleToBaseOffset;
                else
                    insert = maxNeedleInsert;
            }
            else if (insert == -1002f)
            {
                // -1002f uses the below-cap length plus the extend. Example: 25 + 2 = 27.
                insert = needleLengthBelowCap + needle_Piercer_Extend;
            }

            // Every depth, whether requested or derived, is then capped by both limits. A request
            // of 35 becomes 30 in the example.
            if (insert > waveGuideNeedleToBaseOffset)
                insert = waveGuideNeedleToBaseOffset;
            if (insert > maxNeedleInsert)
                insert = maxNeedleInsert;

            ret.NeedleInsertLengthBelowCap = insert;
            #endregion

            #region Set Piercer Length
            // -1003f means no piercer movement. Otherwise the foot movement is used, reduced by
            // 0.05 when not already in the vial (7 - 0.05 = 6.95 in the example).
            if (piercerInsert == -1003f)
            {
                ret.FZGMoveToInsertPiercer = 0;
            }
            else if (!AlreadyInVial)
            {
                ret.FZGMoveToInsertPiercer = footMovement - 0.05f;
            }
            else
            {
                ret.FZGMoveToInsertPiercer = footMovement;
            }
            #endregion

            // Total needle insertion is the below-cap depth plus the tool-to-tube distance plus
            // the recess. Example: Asp 30 + 6 + 3 = 39, Disp 27 + 6 + 3 = 36.
            ret.FZMoveToInsertNeedle = ret.NeedleInsertLengthBelowCap + bottomOfToolToT + needleSafeRecess;

            // The piercer movement may not exceed the total needle insertion, so the piercer never
            // leads the needle.
            if (ret.FZGMoveToInsertPiercer > Math.Abs(ret.FZMoveToInsertNeedle))
                ret.FZGMoveToInsertPiercer = ret.FZMoveToInsertNeedle;

            // Tip-to-tube-base distance. Example: Asp 30 - 30 + 10 + 1 = 11, Disp 30 - 27 + 11 =
            // 14.
            ret.NeedleTipToTubeBase = waveGuideNeedleToBaseOffset - insert + needleBaseToTipDistance + tool_ToBase_Tolerance;

            return ret;
        }

        #endregion

        #region Move Tool to have fFeet / gFeet behind safety cover. 
        /// <summary>
        /// This procedure will calculate the position of both F and G feet such that they are
        /// positioned in front of the needle, but behind manipulator sideCover.
        /// This is used by Utilities prior to homing, so it will use the needleLength defaults.
        /// </summary>
        public void MoveFootToTopOfneedle()
        {
            // F target is the needle top plus the current feet separation. MoveFeet Mode0 drops
            // the move when that target is above maxPos_F or below the separation, and otherwise
            // sends F and G together.
            float fTarget = ActiveTopOfNeedle() + daltaRaSampler.Instance.FeetSeparation();

            Instance.MoveFeet(Set_feet.Mode0, fTarget,
                Speed.F);

            // Finishes with the parameterless overload, which reuses the last recorded foot
            // position mode.
            MoveFootToSafety();
        }

        /// <summary>
        /// Moves the feet to safety using the last requested foot position.
        /// </summary>
        public CompletionCode MoveFootToSafety()
        {
            // Reuses m_footMove, so the result depends on the last mode any caller asked for.
            return MoveFootToSafety(m_footMove);
        }

        /// <summary>
        /// Moves the feet to safety using the given foot position.
        /// </summary>
        public CompletionCode MoveFootToSafety(EnumFootPosition footMove)
        {
            // rotationPos -1 tells the detailed overload to use its own default rotation where it
            // has one.
            return MoveFootToSafety(footMove, -1);
        }

        /// <summary>
        /// Parks F, G and R for the active tool type. Picker (no tool) and long-needle tools use
        /// fixed or LH_Syringe positions. SPEed, Luer/pump and gripper tools get their own
        /// positions and move order. Other tool types, and Luer/pump tools with a sub-tool class,
        /// move nothing and return Success.
        /// </summary>
        public CompletionCode MoveFootToSafety(EnumFootPosition footMove, float rotationPos, DbTool activeTool = null)
        {
            CompletionCode comp = CompletionCode.Success;

            if (activeTool == null)
            {
                activeTool = ActiveTool;
            }

            // The mode is recorded before the ProcessMode check, so even a simulated call changes
            // what the parameterless overload uses next.
            m_footMove = footMove;
            if (ProcessMode != EnumProcessMode.Execute)
                return comp;

            // A tool counts as long-needle when there is no tool (picker case), or when the tool
            // class or active sub-tool class has a needle length above 25.
            bool ActiveTool_Is_LongNeedleTool = false;

            if (activeTool == null)
            {
                //the picker case....
                ActiveTool_Is_LongNeedleTool = true;
            }
            else
            {
                if (activeTool.ToolClass.NeedleLength > 25.0f)
                    ActiveTool_Is_LongNeedleTool = true;

                if (ActiveSubToolClass != null)
                    if (ActiveSubToolClass.NeedleLength > 25.0f)
                        ActiveTool_Is_LongNeedleTool = true;
            }

            if (ActiveSubToolClass != null)
                if (ActiveSubToolClass.NeedleLength > 25.0f)
                    ActiveTool_Is_LongNeedleTool = true;

            float fPosMove = 0;
            float gPosMove = 0;

            ToolData.FootPositions footPos = new ToolData.FootPositions();

            // OnExecuting is paired with OnExecuted in the finally block on every return path.
            OnExecuting();

            try
            {
                // Picker case: R goes to the aligned position, or to rotationPos when one is
                // given. The feet are then placed at fixed heights.
                if (activeTool == null)
                {
                    if (rotationPos == -1)
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING,
                        NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1, m_Foot_Aligned_R, Speed.R, -1,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                        0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }
                    else
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING,
                        NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1, rotationPos, Speed.R, -1,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                        0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    // F is 85 minus the foot thickness, and G is lower by the maximum piercer
                    // protrusion and the safe recess. Example: thickness 4 gives F 81; protrusion
                    // 10 and recess 3 give G 68.
                    fPosMove = 85f - ActualFeetThickness();
                    gPosMove = fPosMove - MaxPiercerProtrusion() - SafeNeedleRecess;

                    //Makes sure that the Y is moved to zero before moving the feet
                    if (daltaRaSampler.Instance.mm_Y < 0)
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, 0, Speed.Y,
                        NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                        0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    //Re-adjust safeMoveToZ if below bottom of Deck
                    ReAdjustSafeToMove_Z(fPosMove, gPosMove);

                    // The Y and Z adjustments above come first so that the feet move with the tool
                    // clear of the deck.
                    comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING,
                    NOT_MOVING, NOT_MOVING, NOT_MOVING, fPosMove, Speed.F, -1,
                    gPosMove, Speed.G, -1,
                    NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                    NOT_MOVING, 0, NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                    
                    return comp;
                }

                // Long-needle tools always use LH_Syringe Normal_Safe positions, whatever footMove
                // was requested. The result is stored for ExtractNeedle_RecoveryMode.
                if (ActiveTool_Is_LongNeedleTool)
                {
                    footPos = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.Normal_Safe, rotationPos, activeTool);
                    ToolData.LastSafeMoveFootPosition = footPos;

                    //Always move Y to zero - in this situation to stop possible issue when tool is too long
                    if (daltaRaSampler.Instance.mm_Y < 0)
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, 0, Speed.Y, NOT_MOVING, NOT_MOVING,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                        0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    //Re-adjust safeMoveToZ if below bottom of Deck
                    ReAdjustSafeToMove_Z(footPos.fPos, footPos.gPos);

                    var fOffset = ActualFeetThickness();
                    // F and G move together, G also at Speed.F, before R is turned.
                    comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                    NOT_MOVING, NOT_MOVING, footPos.fPos, Speed.F, -1, footPos.gPos, Speed.F, -1,
                    NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                    NOT_MOVING, 0, NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                    // R is sent on its own to the recorded rotation, with NOT_MOVING passed as its
                    // speed.
                    comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                    NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                    footPos.rPos, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                    0, "All", daltaRaSampler.FootMoveMode.Smart);

                    // Only this branch clears the insert lengths, and only when the final R move
                    // succeeds.
                    if (comp == CompletionCode.Success)
                    {
                        ActiveInfo_PiercerInsertLength = 0;
                        ActiveInfo_NeedleInsertLength = 0;
                    }


                    return comp;
                }

                // SPEed syringe without a sub-tool. Normal_Safe uses rotation 0. Any other
                // requested mode uses DefaultSafetyMode with the given rotation, not the requested
                // mode itself.
                if ((activeTool.ToolClass.ToolType == ToolData.EnumToolType.SPEedSyringe) && (ActiveSubToolClass == null))
                {
                    if (footMove == EnumFootPosition.Normal_Safe)
                    {
                        footPos = LH_SPEed.Instance.GetFootPositions(EnumFootPosition.Normal_Safe, 0, null);
                    }
                    else
                    {
                        footPos = LH_SPEed.Instance.GetFootPositions(DefaultSafetyMode, rotationPos , null);
                    }

                    // Always move Y to zero - in this situation to stop possible issue when tool is too long
                    if (daltaRaSampler.Instance.mm_Y < 0)
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, 0, Speed.Y, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    //Re-adjust safeMoveToZ if below bottom of Deck
                    ReAdjustSafeToMove_Z(footPos.fPos, footPos.gPos);

                    // Reading-only mode ends here, after the Y and Z adjustments but before F, G
                    // or R move.
                    if (SafeToMove_Optional)
                    {
                        return comp; //just reading values..
                    }

                    // Normal_Safe turns R first only when it is below the target, then moves F and
                    // G at speed 30, then sets R again. Foot_G_Safe turns R and then moves F and
                    // G. Any other mode moves nothing more and leaves LastSafeMoveFootPosition
                    // unchanged.
                    if (footMove == EnumFootPosition.Normal_Safe)
                    {
                        ToolData.LastSafeMoveFootPosition = footPos;

                        if (daltaRaSampler.Instance.mm_R < footPos.rPos)
                        {
                            comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                                NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                0, "All", daltaRaSampler.FootMoveMode.Smart);
                        }


                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, footPos.fPos, 30, -1, footPos.gPos, 30, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);

                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);

                    }
                    else if (footMove == EnumFootPosition.Foot_G_Safe)
                    {
                        ToolData.LastSafeMoveFootPosition = footPos;

                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);

                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, footPos.fPos, 30, -1, footPos.gPos, 30, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    return comp;
                }

                // Luer lock, Luer connect and syringe pump tools, only when no sub-tool class is
                // active. With a sub-tool class, execution falls through without moving anything.
                if (activeTool.ToolClass.ToolType == ToolData.EnumToolType.Luer_Lock 
                    || activeTool.ToolClass.ToolType == ToolData.EnumToolType.Luer_Connect
                    || activeTool.ToolClass.ToolType == ToolData.EnumToolType.SyringePump 
                    )
                {
                    if (ActiveSubToolClass == null)
                    {
                        // Normal_Safe uses rotation 0, Foot_G_Safe rotation -1, and every other
                        // mode the default safety mode with the given rotation. All go through
                        // GetFootPositions, which picks the LH_Luer helper by tool type.
                        if (footMove == EnumFootPosition.Normal_Safe)
                        {
                            footPos = GetFootPositions(EnumFootPosition.Normal_Safe, 0, null);
                        }
                        else if (footMove == EnumFootPosition.Foot_G_Safe)
                        {
                            footPos = GetFootPositions(EnumFootPosition.Foot_G_Safe, -1, null);

                        }
                        else 
                        {
                            footPos = GetFootPositions(DefaultSafetyMode, rotationPos, null);
                        }

                        // Always move Y to zero - in this situation to stop possible issue when tool is too long
                        if (daltaRaSampler.Instance.mm_Y < 0)
                        {
                            comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, 0, Speed.Y, NOT_MOVING, NOT_MOVING,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                0, "All", daltaRaSampler.FootMoveMode.Smart);
                        }

                        //Re-adjust safeMoveToZ if below bottom of Deck
                        ReAdjustSafeToMove_Z(footPos.fPos, footPos.gPos);

                        if (SafeToMove_Optional)
                        {
                            return comp; //just reading values..
                        }

                        if (footMove == EnumFootPosition.Normal_Safe)
                        {
                            ToolData.LastSafeMoveFootPosition = footPos;

                            // When G is at or above its target, R goes straight to the target.
                            // Otherwise R first swings to the Foot_Luer_Clear_R setting before the
                            // feet move, and is set to the target afterwards.
                            if (daltaRaSampler.Instance.mm_G >= footPos.gPos)
                            {
                                comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                                    NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                                    NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                    0, "All", daltaRaSampler.FootMoveMode.Smart);
                            }
                            else
                            {
                                // rotate R away from tube to avoid bumping into tube....
                                comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                                    NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, SysData.UofW.Settings.GetSingle("Foot_Luer_Clear_R").SingleValue, Speed.R, -1,
                                    NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                    0, "All", daltaRaSampler.FootMoveMode.Smart);
                            }

                            comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                                NOT_MOVING, NOT_MOVING, footPos.fPos, 30, -1, footPos.gPos, 30, -1, NOT_MOVING, NOT_MOVING, -1,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                0, "All", daltaRaSampler.FootMoveMode.Smart);

                            comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                                NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                0, "All", daltaRaSampler.FootMoveMode.Smart);

                        }
                        else if (footMove == EnumFootPosition.Foot_G_Safe)
                        {
                            // Foot_G_Safe records the position, turns R, then moves F and G at
                            // speed 30. Other modes move nothing here.
                            ToolData.LastSafeMoveFootPosition = footPos;

                            comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                                NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                0, "All", daltaRaSampler.FootMoveMode.Smart);

                            comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                                NOT_MOVING, NOT_MOVING, footPos.fPos, 30, -1, footPos.gPos, 30, -1, NOT_MOVING, NOT_MOVING, -1,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                0, "All", daltaRaSampler.FootMoveMode.Smart);
                        }
                        return comp;
                    }
                }

                // Gripper: reading-only mode returns before any lookup or move. Normal_Safe uses
                // TM_Gripper_Tool positions with Y and Z adjusted first.
                if (activeTool.ToolClass.ToolType == ToolData.EnumToolType.TM_Gripper)
                {
                    if (SafeToMove_Optional)
                    {
                        return comp; //just reading values..
                    }

                    if (footMove == EnumFootPosition.Normal_Safe)
                    {
                        footPos = TM_Gripper_Tool.Instance.GetFootPositions(EnumFootPosition.Normal_Safe, rotationPos, null);

                        // Always move Y to zero - in this situation to stop possible issue when tool is too long
                        if (daltaRaSampler.Instance.mm_Y < 0)
                        {
                            comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, 0, Speed.Y, NOT_MOVING, NOT_MOVING,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                                0, "All", daltaRaSampler.FootMoveMode.Smart);
                        }

                        //Re-adjust safeMoveToZ if below bottom of Deck
                        ReAdjustSafeToMove_Z(footPos.fPos, footPos.gPos);

                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, footPos.fPos, 30, -1, footPos.gPos, 30, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);

                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }
                    else if (footMove == EnumFootPosition.Foot_G_Safe)
                    {
                        // For Foot_G_Safe, footPos is still the new FootPositions built at the top
                        // of this method, so R is sent to whatever rPos that object holds.
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, footPos.rPos, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);

                        //clears the foot from any possible blockage
                        gPosMove = ActiveBottomOfTool() + 1;
                        fPosMove = gPosMove + MaxPiercerProtrusion();

                        // The feet end with G at 0 and F at MaxPiercerProtrusion(). The Z
                        // re-adjustment uses these same values.
                        gPosMove = 0;
                        fPosMove = gPosMove + MaxPiercerProtrusion();

                        //Re-adjust safeMoveToZ if below bottom of Deck
                        ReAdjustSafeToMove_Z(fPosMove, gPosMove);

                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING, fPosMove, 30, -1, gPosMove, 30, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }
                }
            }
            finally
            {
                OnExecuted();
            }

            // Reached by tool types that no branch handles, and by the gripper after its moves;
            // comp is Success unless a gripper move changed it.
            return comp;
        }

        /// <summary>
        /// Returns the Normal_Safe G offset for the tool (the active tool by default). A tool type
        /// without a GetFootPositions helper yields null and makes this call throw.
        /// </summary>
        public float DefaultFeetSeperation(DbTool tool = null)
        {
            if(tool == null)
            {
                tool = ActiveTool;
            }

            var ft = new ToolData.FootPositions();

            return GetFootPositions(EnumFootPosition.Normal_Safe, -1, tool).gOffset;
        }

        /// <summary>
        /// Chooses the foot-position helper by tool type. With no tool, the Syringe helper is used
        /// (picker case). SyringePump and Luer_Lock share LH_Luer, while Luer_Connect uses
        /// LH_Luer.Connect. Any other type returns null.
        /// </summary>
        public ToolData.FootPositions GetFootPositions(EnumFootPosition footMode, float rotationPos = -1, DbTool tool = null)
        {
            if(tool == null)
            {
                tool = ActiveTool;
            }

            ToolData.EnumToolType tooltype = ToolData.EnumToolType.Common;
            if (tool != null)
            {
                tooltype = tool.ToolClass.ToolType;
            }
            else
            {
                tooltype = ToolData.EnumToolType.Syringe;//the picker case....
            }


            switch (tooltype)
            {
                case ToolData.EnumToolType.Syringe:
                    return LH_Syringe.Instance.GetFootPositions(footMode, rotationPos, tool);

                case ToolData.EnumToolType.SPEedSyringe:
                    return LH_SPEed.Instance.GetFootPositions(footMode, rotationPos, tool);

                case ToolData.EnumToolType.SyringePump:
                case ToolData.EnumToolType.Luer_Lock:
                    return LH_Luer.Instance.GetFootPositions(footMode, rotationPos, tool);

                case ToolData.EnumToolType.Luer_Connect:
                    return LH_Luer.Connect.Instance.GetFootPositions(footMode, rotationPos, tool);

                case ToolData.EnumToolType.TM_Gripper:
                    return TM_Gripper_Tool.Instance.GetFootPositions(footMode, rotationPos, tool);

                default:
                    return null;
            }
        }

        /// <summary>
        /// Raises Z, if needed, so a foot at fpos clears the current rack's object height plus the
        /// needle offset. Only deck positions 0 to 15 outside the listed special locations have a
        /// reference height. It returns the Z used, or -1 when no reference exists or no move is
        /// needed. With valueOnly it returns that Z without moving.
        /// </summary>
        public float ReAdjustSafeToMove_Z(float fpos, float gPos, bool valueOnly = false)
        {
            float tubeTopReference = 0;

            switch (ActiveTool_DeckPos)
            {
                case (int)EnumToolLocation.Carrier3:
                case (int)EnumToolLocation.Carrier4:
                case (int)EnumToolLocation.TubeMovement:
                case (int)EnumToolLocation.WashPort_NoPermission:
                case (int)EnumToolLocation.WashPort_PermissionToMove:
                    break;

                default:
                    if (ActiveTool_DeckPos > -1 && ActiveTool_DeckPos <= 15)
                    {
                        tubeTopReference = CurrentRackObjHeight();
                    }
                    break;
            }

            if (tubeTopReference > 0)
            {
                float fDestination = fpos;

                // Example: BasePos 200, object height 50, fpos 140, offset 2 give newZPos 8. A
                // current Z of 20 is above it, so Z moves to 8.
                float newZPos = DeckInfo.BasePos - tubeTopReference - fDestination - ActiveRack.RackClass.DefaultNeedleOffset;

                // Below -3 the foot cannot clear the tube at any Z, so a CommandException stops
                // the move. Between -3 and 0 the value is clamped to 0. Exactly -3 passes both
                // tests and is used as is.
                if (newZPos < -3)
                {
                    throw new CommandException("Could not safely move the tool");
                }

                if (newZPos < 0 && newZPos > -3)
                {
                    newZPos = 0;
                }

                // Z is never lowered here; it moves only when it is currently greater than the
                // computed value.
                if (Compare.IsGreaterThan(daltaRaSampler.Instance.mm_Z, newZPos))
                {
                    if (valueOnly)
                        return newZPos;
                    MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            newZPos, Speed.Z, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, 0, NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                    return newZPos;

                }
            }
            return -1;
        }

        /// <summary>
        /// Parsed once from Default_Tool_Safety_Mode and cached. A setting text that names no
        /// EnumFootPosition member makes Enum.Parse throw ArgumentException.
        /// </summary>
        public EnumFootPosition DefaultSafetyMode
        {
            get
            {
                if (m_defaultSafetyMode == EnumFootPosition.NotAssigned)
                {
                    m_defaultSafetyMode = (EnumFootPosition)Enum.Parse(typeof(EnumFootPosition), SysData.UofW.Settings.GetSingle("Default_Tool_Safety_Mode").Value);
                }
                return m_defaultSafetyMode;
            }
        }
        #endregion
        #region Move Feet to Specified Position
        /// <summary>
        /// Moves the G foot and the feet by the given piercer and needle insert lengths
        /// </summary>
        /// <param name="setting"></param>
        /// <param name="preG"></param>
        /// <param name="piercerInsert"></param>
        /// <param name="needleInsert"></param>
        /// <returns></returns>
        public CompletionCode MoveFeet(Set_feet setting, float preG, float piercerInsert, float needleInsert, float Pmove, float skimHeight = 0)
        {
            // Combined needle/piercer move for Mode12 (insert, needle sent as -|needle|), Mode13
            // (withdraw, needle sent as +|needle|) and Mode14 (withdraw, piercer sent as 0). preG
            // and Pmove are passed through as axis targets, and skimHeight goes with the combined
            // move. Other settings return Success without moving. There is no ProcessMode check in
            // this overload.
            float inserting = Math.Abs(needleInsert);
            string debug = string.Empty;
            // The position is refreshed before the move, even though nothing here reads it.
            daltaRaSampler.Instance.GetPosition(true);
            float piercers = piercerInsert;

            CompletionCode comp = CompletionCode.Success;

            switch (setting)
            {
                case Set_feet.Mode12:
                    {
                        piercers = piercerInsert;

                        // The piercer length is made positive unless it is NOT_MOVING, so a
                        // NOT_MOVING marker reaches MultiMove unchanged. Example for Mode12:
                        // needle 39, piercer 6.95 gives (-39, 6.95).
                        if (piercers != NOT_MOVING)
                            piercers = Math.Abs(piercerInsert);

                        debug = string.Format("{0}, {1}, {2}, {3}, {4}", preG, -1 * inserting, piercers, Pmove, skimHeight);
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,           //x
                            NOT_MOVING, NOT_MOVING,           //y
                            NOT_MOVING, NOT_MOVING,           //z
                            NOT_MOVING, NOT_MOVING, -1,       //f
                            preG, NOT_MOVING, -1,             //g
                            NOT_MOVING, NOT_MOVING, -1,       //r
                            Pmove, NOT_MOVING, -1,
                            -1 * inserting, piercers, Speed.FZ, skimHeight,
                            "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    break;

                case Set_feet.Mode13:
                    {
                        piercers = piercerInsert;

                        if (piercers != NOT_MOVING)
                            piercers = Math.Abs(piercerInsert);

                        debug = string.Format("{0}, {1}, {2}, {3}, {4}", preG, inserting, piercers, Pmove, skimHeight);
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,           //x
                            NOT_MOVING, NOT_MOVING,           //y
                            NOT_MOVING, NOT_MOVING,           //z
                            NOT_MOVING, NOT_MOVING, -1,       //f
                            preG, NOT_MOVING, -1,             //g
                            NOT_MOVING, NOT_MOVING, -1,       //r
                            Pmove, NOT_MOVING, -1,
                            inserting, piercers, Speed.FZ, skimHeight,
                            "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    break;

                case Set_feet.Mode14:
                    {
                        debug = string.Format("{0}, {1}, {2}, {3}, {4}", preG, inserting, piercerInsert, Pmove, skimHeight);
                        // Mode14 always sends 0 for the piercer part, so the piercerInsert
                        // argument only appears in the debug string.
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,           //x
                            NOT_MOVING, NOT_MOVING,           //y
                            NOT_MOVING, NOT_MOVING,           //z
                            NOT_MOVING, NOT_MOVING, -1,       //f
                            preG, NOT_MOVING, -1,             //g
                            NOT_MOVING, NOT_MOVING, -1,       //r
                            Pmove, NOT_MOVING, -1,
                            inserting, 0, Speed.FZ, skimHeight,
                            "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    break;
            }

            return comp;
        }

        /// <summary>
        /// Shorthand that keeps the range checks of the next overload (forceMove false).
        /// </summary>
        public CompletionCode MoveFeet(Set_feet setting, float pos, float speed, float skimHeight = 0)
        {
            return MoveFeet(setting, pos, speed, false, skimHeight);
        }

        /// <summary>
        /// Normal MoveFeet function
        /// </summary>
        /// <param name="setting"></param>
        /// <param name="pos"></param>
        /// <param name="speed"></param>
        /// <param name="forceMove"></param>
        /// <param name="skimHeight"></param>
        /// <returns></returns>
        public CompletionCode MoveFeet(Set_feet setting, float pos, float speed, bool forceMove
            , float skimHeight = 0)
        {
            // Range-checked front end to DoMoveFeet. For Mode0 to Mode3 an out-of-range target is
            // silently skipped and Success is returned, unless forceMove is set. Every other
            // setting is passed straight through.
            CompletionCode comp = CompletionCode.Success;

            // Outside Execute nothing moves and Success is returned, so simulated callers never
            // see range failures.
            if (ProcessMode != EnumProcessMode.Execute)
                return comp;

            switch (setting)
            {
                // Mode0 (F and G together) is allowed between the current feet separation and
                // maxPos_F.
                case Set_feet.Mode0:

                    if (forceMove || ((!Compare.IsGreaterThan(pos, maxPos_F))
                        && (!Compare.IsLessThan(pos, TheSampler.FeetSeparation()))))
                    {
                        comp = DoMoveFeet(Set_feet.Mode0, pos, speed, skimHeight);

                    }

                    break;

                // Mode1 checks against mm_G instead of the separation, and is then sent as Mode0,
                // so both feet move.
                case Set_feet.Mode1:
                    if (forceMove || ((!Compare.IsGreaterThan(pos, maxPos_F))
                        && (!Compare.IsLessThan(pos, TheSampler.mm_G))))
                    {
                        comp = DoMoveFeet(Set_feet.Mode0, pos, speed, skimHeight);
                      
                    }

                    break;

                // Mode2 (F only) is allowed from PositionGSteps up to 20 above the current G.
                case Set_feet.Mode2:
                    if (forceMove ||((!Compare.IsGreaterThan(pos, TheSampler.mm_G + 20)) 
                        && (!Compare.IsLessThan(pos, TheSampler.PositionGSteps))))
                    {
                        comp = DoMoveFeet(Set_feet.Mode2, pos, speed, skimHeight);
                        
                    }

                    break;

                // Mode3 (G only) must be non-negative and within 20 below the current F. Example:
                // F 60 allows 40 to 60.
                case Set_feet.Mode3:
                    if (forceMove ||((!Compare.IsLessThan(pos,0)) 
                        && (!Compare.IsLessThan(pos, TheSampler.mm_F - 20)) 
                        && (!Compare.IsGreaterThan(pos, TheSampler.mm_F))))
                    {
                        comp = DoMoveFeet(Set_feet.Mode3, pos, speed, skimHeight);
                      
                    }

                    break;

                default:
                    comp = DoMoveFeet(setting, pos, speed, skimHeight);
                    break;
            }

            return comp;
        }

        /// <summary>
        /// Sends the foot move for the given setting
        /// </summary>
        /// <param name="setting"></param>
        /// <param name="pos"></param>
        /// <param name="speed"></param>
        /// <param name="skimHeight"></param>
        public CompletionCode DoMoveFeet(Set_feet setting, float pos, float speed, float skimHeight = 0)
        {
            // Turns a Set_feet mode into one MultiMove. Mode0 moves F and G to pos, Mode2 F only,
            // Mode3 G only. Mode10 sets F to the current G, and Mode11 sets G to the current F.
            // Modes 4, 6 and 8 send -|pos| and 5, 7 and 9 +|pos| as the combined insert value,
            // with Smart, Normal and Zonly foot modes in pairs. Unlisted settings do nothing and
            // return Success.
            CompletionCode comp = CompletionCode.Success;

            if (ProcessMode != EnumProcessMode.Execute)
                return comp;

            // A SPEED_NOT_SPECIFIED speed is replaced by Speed.FZ.
            if (speed == SPEED_NOT_SPECIFIED)
                speed = Speed.FZ;

            // Rounded to two decimals with Math.Round's default midpoint handling. Example: 7.8049
            // becomes 7.8.
            pos = (float)Math.Round(pos, 2); // 2 decimals

            switch (setting)
            {
                case Set_feet.Mode0:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            pos, speed,
                            -1, pos, speed, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING,
                            0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                        break;
                    }

                case Set_feet.Mode2:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            pos, speed,
                            -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING,
                            0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                        break;
                    }

                case Set_feet.Mode3:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            -1, pos, speed, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING,
                            0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                        break;
                    }

                // Mode10 ignores pos and aligns F with the current G.
                case Set_feet.Mode10:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                           NOT_MOVING, NOT_MOVING,
                           NOT_MOVING, NOT_MOVING,
                           TheSampler.mm_G, speed,
                           -1, NOT_MOVING, NOT_MOVING, -1,
                           NOT_MOVING, NOT_MOVING, -1,
                           NOT_MOVING, NOT_MOVING, -1, NOT_MOVING,
                           0, NOT_MOVING,
                           0, "All", daltaRaSampler.FootMoveMode.Smart);
                        break;
                    }

                // Mode11 ignores pos and aligns G with the current F, passing NOT_MOVING as G's
                // speed.
                case Set_feet.Mode11:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, speed,
                            -1, TheSampler.mm_F, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING,
                            0, NOT_MOVING,
                            0, "All", daltaRaSampler.FootMoveMode.Smart);
                        break;
                    }

                // The sign comes from the mode, not from pos: Mode4 always sends a negative value,
                // whatever sign the caller passed.
                case Set_feet.Mode4:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            -1 * Math.Abs(pos), 0, speed, skimHeight, "All", daltaRaSampler.FootMoveMode.Smart);
                    }
                    break;

                case Set_feet.Mode5:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                           NOT_MOVING, NOT_MOVING,
                           NOT_MOVING, NOT_MOVING,
                           NOT_MOVING, NOT_MOVING,
                           -1, NOT_MOVING, NOT_MOVING, -1,
                           NOT_MOVING, NOT_MOVING, -1,
                           NOT_MOVING, NOT_MOVING, -1,
                           Math.Abs(pos), 0, speed, skimHeight, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    break;

                case Set_feet.Mode6:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            -1 * Math.Abs(pos), 0, speed, skimHeight, "All", daltaRaSampler.FootMoveMode.Normal);
                        break;
                    }

                case Set_feet.Mode7:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            Math.Abs(pos), 0, speed, skimHeight, "All", daltaRaSampler.FootMoveMode.Normal);
                        break;
                    }

                case Set_feet.Mode8:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            -1 * Math.Abs(pos), 0, speed, skimHeight, "All", daltaRaSampler.FootMoveMode.Zonly);
                        break;
                    }

                case Set_feet.Mode9:
                    {
                        comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            NOT_MOVING, NOT_MOVING,
                            -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1,
                            Math.Abs(pos), 0, speed, skimHeight, "All", daltaRaSampler.FootMoveMode.Zonly);
                        break;
                    }

            }

            return comp;
        }

        /// <summary>
        /// F minus G, reported as exactly 0 when Compare.IsSame treats the two as equal.
        /// </summary>
        private float InterFootSpace()
        {
            if (Compare.IsSame(TheSampler.mm_F, TheSampler.mm_G))
                return 0;

            return (TheSampler.mm_F - TheSampler.mm_G);
        }

        #endregion

        #region StirShake Commands
        public void Stir(int stirTime)
        {
            // The description is recorded in every mode; only Execute actually waits.
            Description(string.Format("Stir for {0} Secs", stirTime));

            if (ProcessMode != EnumProcessMode.Execute)
                return;

            // stirTime is passed straight to the base Sleep; nothing here drives a stirrer.
            Sleep(stirTime);
        }

        #endregion

        #region Tube Commands
        /// <summary>
        /// Detects a tube by moving Z with tube detection, ensuring that tubes with chamfered
        /// openings are safely detected.
        /// </summary>
        /// <param name="rack"></param>
        /// <returns></returns>
        public bool DetectTube(DbRack rack, Int32 speed, Boolean forcedDetect)
        {
            // Outside Execute, or when detection is disabled and not forced, the tube is reported
            // as present without moving.
            if (ProcessMode != EnumProcessMode.Execute)
                return true;

            //Only Detect Tube If Enabled -OR- Calibration Force Detect Requested
            if (SysData.UofW.Settings.GetSingle("EnableTubeDetection").BoolValue || forcedDetect == true)
            {

                try
                {
                    float tubeHeight = rack.ObjHeight;
                    // G target is the deck base minus the object height minus F, and F's
                    // destination is further by the rack's TubeDetectOffset. Example: 200 - 50 -
                    // 60 = 90, and an offset of 5 gives 85.
                    float gTarget = DeckInfo.BasePos - tubeHeight - TheSampler.mm_F;
                    float fDest = gTarget - Math.Abs(rack.RackClass.TubeDetectOffset);
                    // The result of MoveZWithTubeDetection is returned as is, and OnExecuted
                    // follows in the finally block.
                    bool detected = MoveCommands.Instance.MoveZWithTubeDetection(fDest, Speed.Z, gTarget);
                    return detected;
                }
                finally
                {
                    OnExecuted();
                }
            }
            return true;
        }
        #endregion
        #region Lateral to Special Location
        /// <summary>
        /// Brings the tool in front of the wash port: withdraws any inserted needle, raises Z to
        /// the optimised wash height, moves to the wash X with Y at 0, and optionally parks the
        /// feet in Foot_G_Safe. It returns immediately when already at FrontOfWash.
        /// </summary>
        public CompletionCode MoveToolToFrontOfWash(bool moveZ = true, bool forcedMove = false, bool canPause = true, bool moveFootToSafety = true)
        {
            // Skip routine if already there
            if (ActiveTool_DeckPos == (int)EnumToolLocation.FrontOfWash)
                return CompletionCode.Success;

            // The needle is withdrawn before the ProcessMode check, so a simulated call still
            // books its extraction.
            if (canPause == false)
                ExtractNeedle(false, false, false, false);
            else
                ExtractNeedle(false, true, false, false);

            WF_RUN_TIME.eStopWatch sw1 = null;
            if (ProcessMode == EnumProcessMode.Execute)
            {
                sw1 = new WF_RUN_TIME.eStopWatch("MoveToolToFrontOfWash()-ToolCommands.cs", false);
                sw1.Start();
            }
            if (ProcessMode == EnumProcessMode.Simulate)
                WF_RUN_TIME.AddTime(EnumWFRunTime.MoveToolTo_WashOrWaste, -1000f);

            if (ProcessMode != EnumProcessMode.Execute)
                return CompletionCode.Success;

            try
            {


                float z = TheSampler.mm_Z;
                // Z is raised to the optimised wash-port height only when moveZ is set and the
                // tool is not already at the wash port with permission. In crash recovery Z goes
                // to 0 instead.
                if (moveZ == true && ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_PermissionToMove)
                {
                    z = Optimized_Zpos((int)EnumToolLocation.WashPort_PermissionToMove, true, false, -1f);

                    float endZPos = z;
                    if (Mode.CrashRecovery == true)
                        endZPos = 0;

                    // Z moves only when it is currently greater than the optimised height.
                    if (TheSampler.mm_Z > z)
                        MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                            endZPos, Speed.Z, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                            NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                }


                bool needle_shorter_then_safeNeedle_length = false;
                // The foot-to-wash distance is derived from z, the current F and the Wash_Height
                // setting. A z at or below 0 with that distance under Wash_Foot_Offset counts as a
                // needle too short for the safe length.
                float zPos = DeckInfo.BasePos - z - daltaRaSampler.Instance.mm_F - SysData.UofW.Settings.GetSingle("Wash_Height").SingleValue;
                if (z <= 0 && zPos < SysData.UofW.Settings.GetSingle("Wash_Foot_Offset").SingleValue)
                    needle_shorter_then_safeNeedle_length = true;

                // Short needle: the lateral move also pulls F and G back by SafeNeedleRecess.
                if (needle_shorter_then_safeNeedle_length)
                {

                    MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                        0, Speed.Y, NOT_MOVING, NOT_MOVING, daltaRaSampler.Instance.mm_F - SafeNeedleRecess, Speed.F, -1,
                       daltaRaSampler.Instance.mm_G - SafeNeedleRecess, Speed.G, -1, NOT_MOVING, NOT_MOVING, -1,
                       NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                        NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                }
                else if (Mode.CrashRecovery)
                {
                    // Crash recovery moves laterally first and then brings Z to the optimised
                    // height, having raised it to 0 earlier.
                    MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                       0, Speed.Y, NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1,
                      NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                      NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                       NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                    MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                        z, Speed.Z, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                        NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                }
                else
                    MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                        0, Speed.Y, z, Speed.Z, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                        NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                // Recorded as FrontOfWash; a second call then returns at the top without moving.
                ActiveTool_DeckPos = (int)EnumToolLocation.FrontOfWash;

                if (moveFootToSafety == true)
                    MoveFootToSafety(EnumFootPosition.Foot_G_Safe);

                return CompletionCode.Success;
            }
            finally
            {
                if(sw1!= null)
                    sw1.Manage_RealVsEstimate_Comparison("MoveToolToFrontOfWash() in ToolCommands.cs", EnumWFRunTime.MoveToolTo_WashOrWaste);
                
            }
        }

		
        /// <summary>
        /// Allowed only from the waste position (WashPort_NoPermission); otherwise it throws. The
        /// needle is withdrawn, X and Y move to the wash, and the tool is recorded as at the wash
        /// with permission. There is no ProcessMode check here.
        /// </summary>
        public void MoveToolFromWasteToWash()
        {
            if (ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_NoPermission)
                throw new System.Exception("Failed to move from Waste to Wash positions. The current position expected is Waste Station.");

            ExtractNeedle(false, true, false, false);


            MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                m_Wash_Y, Speed.Y, NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING, -1,
                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

            ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_PermissionToMove;
        }

        /// <summary>
        /// Moves Y to 0 and the feet to LH_Syringe's Normal_Safe positions whatever the tool type,
        /// with G also at Speed.F. There is no ProcessMode check.
        /// </summary>
        public CompletionCode MoveFromWashToDeck()
        {            
            ToolData.FootPositions pos = new ToolData.FootPositions();

            pos = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.Normal_Safe, -1, null);

            CompletionCode comp = MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING,
                0, Speed.Y,
                NOT_MOVING, NOT_MOVING,
                pos.fPos, Speed.F,-1,
                pos.gPos, Speed.F, -1,
                NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                NOT_MOVING, 0, NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

            pos = null;
            return comp;
        }

        /// <summary>
        /// Goes to the wash port and optionally inserts. Unless already at a wash-port position, it
        /// passes through MoveToolToFrontOfWash, which also withdraws the needle. The lateral move
        /// is skipped for SPEed syringes without a sub-tool, because SpeedSyringeTipWash makes its
        /// own approach. Insertion is delegated to MoveToolTo with IntoWash or SpeedSyringeTipWash.
        /// </summary>
        public CompletionCode MoveToolToWash(bool andInsert,float needleInsert = -1f,
            bool isSpeedSyringe = false)
        {
            WF_RUN_TIME.eStopWatch sw1 = null;
            try
            {
                // The optimised Z is computed before the front-of-wash move and is used for the
                // lateral move below.
                float z = Optimized_Zpos((int)EnumToolLocation.WashPort_PermissionToMove, true, false, -1f);

                if (ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_PermissionToMove
                    && ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_NoPermission)
                {
                    MoveToolToFrontOfWash();
                }

                if ((isSpeedSyringe == false || ActiveSubToolClass != null))
                {
                    if (ProcessMode == EnumProcessMode.Simulate)
                        WF_RUN_TIME.AddTime(EnumWFRunTime.MoveToolToWash, -1000f);
                    if (ProcessMode == EnumProcessMode.Execute)
                    {
                        sw1 = new WF_RUN_TIME.eStopWatch("MoveToolToWash()-ToolCommands.cs", false);
                        sw1.Start();
                    }

                    MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                        m_Wash_Y, Speed.Y,
                        z, Speed.Z,
                        NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, NOT_MOVING, -1,
                        NOT_MOVING, 0,
                        NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                    ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_PermissionToMove;

                    // The stop result is kept in m_extraInfo. The finally block uses it for the
                    // comparison only when it is a double.
                    if (ProcessMode == EnumProcessMode.Execute)
                        sw1.m_extraInfo = sw1.ForceStopInternal();
                }

                // needleInsert reaches MoveToolTo, where -1 (the default) asks IntoWash to compute
                // the depth.
                if (andInsert)
                {
                    if (isSpeedSyringe == true && ActiveSubToolClass == null)
                        Instance.MoveToolTo(EnumToolPosition.SpeedSyringeTipWash, needleInsert);
                    else
                        Instance.MoveToolTo(EnumToolPosition.IntoWash, needleInsert);

                }

                ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_PermissionToMove;

                return CompletionCode.Success;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                // Aborted exceptions are rethrown unchanged with throw. Others are logged and
                // wrapped in a CommandException that keeps the original as inner exception.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw;

                SysDebug.WriteDebugInfo("Move tool to wash - " + ex.Message);
                throw new CommandException("LH Move Tool To Wash Command - " + ex.Message, ex);
            }
            finally
            {
                OnExecuted();
                if (ProcessMode == EnumProcessMode.Execute && sw1 != null && sw1.m_extraInfo is double)
                    sw1.Stop(sw1.Make_RealVsEstimate_ComparisonString("MoveToolToWash() in ToolCommands.cs", (double)WF_RUN_TIME.MOVE_TOOL_TO_WASH, (double)sw1.m_extraInfo), 0);
            }
        }

        /// <summary>
        /// Moves the tool to the waste station and optionally inserts the needle
        /// </summary>
        public CompletionCode MoveToolToWaste(bool andInsert,
            float needleInsert = -1f,
             bool pumpOn = false)
        {
            // Goes to the waste station and optionally inserts. Unless already there, it withdraws
            // the needle, raises Z to the optimised wash height, and moves to the wash X with Y at
            // 0 (skipped when already at the wash), then to the waste Y. Insertion uses a Mode12
            // move with the piercer equal to the needle depth.
            WF_RUN_TIME.eStopWatch sw1 = null;
            if (ProcessMode == EnumProcessMode.Execute)
            {
                sw1 = new WF_RUN_TIME.eStopWatch("MoveToolToWaste()-ToolCommands.cs", false);
                sw1.Start();
            }

            // Simulate only books the time estimate; no state changes.
            if (ProcessMode == EnumProcessMode.Simulate)
                WF_RUN_TIME.AddTime(EnumWFRunTime.MoveToolToWaste, -1000f);

            if (ProcessMode != EnumProcessMode.Execute)
                return CompletionCode.Success;

            try
            {

                if (ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_NoPermission)
                {
                    Instance.ExtractNeedle(false, true, false, false);
                    float z = Optimized_Zpos((int)EnumToolLocation.WashPort_PermissionToMove, true, false, -1f);

                    if (ActiveTool_DeckPos != (int)EnumToolLocation.WashPort_PermissionToMove)
                    {
                        MoveCommands.Instance.MultiMove(NOT_MOVING, NOT_MOVING, NOT_MOVING, NOT_MOVING,
                         z, Speed.Z, NOT_MOVING, NOT_MOVING, -1,
                         NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                         NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                         NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);

                        MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X,
                            0, Speed.Y, z, Speed.Z, NOT_MOVING, NOT_MOVING,
                            -1, NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                            NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                            NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                    }

                    MoveCommands.Instance.MultiMove(m_Wash_X, Speed.X, m_Waste_Y, Speed.Y, z, Speed.Z, NOT_MOVING, NOT_MOVING, -1,
                       NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, NOT_MOVING, -1,
                       NOT_MOVING, NOT_MOVING, -1, NOT_MOVING, 0,
                       NOT_MOVING, 0, "All", daltaRaSampler.FootMoveMode.Smart);
                }
                if (andInsert)
                {
                    // The wash pump runs before insertion only when pumpOn is set.
                    if (pumpOn)
                    {
                        daltaRaSampler.Instance.WashPump(ActiveTool
                        , 0, 100, 0, ProcessMode == EnumProcessMode.Real_Simulate, false);
                    }

                    float minimumInsertLength;

                    // Syringe pumps insert nothing (minimum 0 and needleInsert forced to 0). Other
                    // tools insert at least 4, so the default -1 becomes 4.
                    if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.SyringePump)
                    {
                        minimumInsertLength = 0;

                        needleInsert = 0;
                    }
                    else
                    {
                        minimumInsertLength = 4f;
                    }

                    if (needleInsert < minimumInsertLength)
                        needleInsert = minimumInsertLength;

                    ToolData.FZMoveToInsertNeedle = needleInsert;

                    // The piercer is set to the needle depth, so both go in together through
                    // Mode12 and are recorded for ExtractNeedle.
                    ToolData.FZGMoveToInsertPiercer = ToolData.FZMoveToInsertNeedle;

                    MoveFeet(Set_feet.Mode12, NOT_MOVING,
                        ToolData.FZGMoveToInsertPiercer,
                        ToolData.FZMoveToInsertNeedle, NOT_MOVING);
                    // The deck position is written here and again after the if, so it is
                    // WashPort_NoPermission whether or not anything was inserted.
                    ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_NoPermission;

                    ActiveInfo_NeedleInsertLength = ToolData.FZMoveToInsertNeedle;
                    ActiveInfo_PiercerInsertLength = ToolData.FZGMoveToInsertPiercer;

                    CanPauseHere();
                }

                ActiveTool_DeckPos = (int)EnumToolLocation.WashPort_NoPermission;

                return CompletionCode.Success;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Move tool to waste - " + ex.Message);
                throw new CommandException("LH Move Tool To Waste Command - " + ex.Message, ex);
            }

            finally
            {
                // This timing is compared against the MoveToolTo_Disp_Asp estimate.
                if (ProcessMode == EnumProcessMode.Execute && sw1 != null)
                    sw1.Manage_RealVsEstimate_Comparison("MoveToolToWaste() in ToolCommands.cs", EnumWFRunTime.MoveToolTo_Disp_Asp);

                OnExecuted();
            }
        }
        #endregion

        #region Dispense and Aspirate Commands

        /// <summary>
        /// Plunger action at speed 30 with one back step in mode 1. ReleaseTool runs it while the
        /// coupling is open.
        /// </summary>
        public CompletionCode ToolAction(DbTool tool)
        {
            OnExecuting();
            try
            {
                return PlungerAction(tool, 30f, 1, 1);
            }
            finally { OnExecuted(); }
        }

        public CompletionCode PlungerHome(DbTool tool)
        {
            OnExecuting();

            try
            {
                // The PlungerHome_BackSteps setting is divided by the microstep factor and
                // truncated to int. PlungerAction then multiplies it back, so a setting that is
                // not a whole multiple of the factor loses its remainder.
                float pressTheBackMicrosteps = (SysData.UofW.Settings.GetSingle("PlungerHome_BackSteps").IntegerValue / DriveSystems.microstep_P);
                return PlungerAction(tool, 5f, (int)pressTheBackMicrosteps, 0);
            }
            finally { OnExecuted(); }
        }

        /// <summary>
        /// Homes the plunger. Success increments the tool's plunger cycles and saves the tool data.
        /// ReturnWarning is returned without counting. Any other code throws. Outside Execute it
        /// returns Success without moving.
        /// </summary>
        public CompletionCode PlungerAction(DbTool tool, float speed, int backfullSteps, int mode)
        {
            OnExecuting();
            CompletionCode comp = CompletionCode.Success;

            try
            {
                if (ProcessMode != EnumProcessMode.Execute)
                    return CompletionCode.Success;

                // Converts full back steps to microsteps for HomePlunger. Example: 25 steps with a
                // factor of 16 give 400.
                float backfull_Plunger_fullsteps = backfullSteps * DriveSystems.microstep_P;

                comp = daltaRa.Sampler.daltaRaSampler.Instance.HomePlunger(speed, backfull_Plunger_fullsteps, mode);

                // With a null tool, success is returned without counting.
                if (comp == CompletionCode.Success)
                {
                    if (tool != null)
                    {
                        tool.PlungerCyclesIncrement();
                        SysData.UofW.Tools.SaveChanges();
                    }

                    return comp;
                }

                //certain tools, like the gripper, consider
                //a warning a normal situation
                if (comp == CompletionCode.ReturnWarning)
                {
                    return comp;
                }

                throw new System.Exception("[SAMPLER:]Failed to perform PlungerHome procedure");

            }
            finally { OnExecuted(); }
        }

        /// <summary>
        /// Opens the coupling of the active tool.
        /// </summary>
        public void OpenCoupling()
        {
            OpenCoupling(ActiveTool);
        }
        /// <summary>
        /// Opens the coupling and waits 300 ms. The Tool argument is not read.
        /// </summary>
        public void OpenCoupling(DbTool Tool)
        {

            if (ProcessMode != EnumProcessMode.Execute)
                return;

            TheSampler.OpenCoupling(true);
            Thread.Sleep(300);


        }

        /// <summary>
        /// Closes the coupling of the active tool.
        /// </summary>
        public void CloseCoupling()
        {
            CloseCoupling(ActiveTool);
        }

        /// <summary>
        /// Closes the coupling, waits 300 ms, then counts an exchange cycle on Tool and saves it,
        /// so Tool must be non-null.
        /// </summary>
        public void CloseCoupling(DbTool Tool)
        {
            if (ProcessMode != EnumProcessMode.Execute)
                return;

            TheSampler.OpenCoupling(false);
            Thread.Sleep(300);

            Tool.ExchangeCyclesIncrement();
            Tool.SaveChanges(SysData.UofW);

        }

        /// <summary>
        /// Records which deck group the inserted tool is in, on ActiveToolConnectedGroup and on the
        /// tool's ConnectedGroupIndex. A null group clears both, with -1 as the index.
        /// </summary>
        public void SetToolConnectedGroup(wfDeckGroup deckGroup)
        {
            // Nothing is recorded unless NeedleInserted is true. ActiveTool must be set whenever
            // it is, because its index is written without a null check.
            if (NeedleInserted)
            {
                if (deckGroup != null)
                {
                    ActiveToolConnectedGroup = deckGroup;
                    ActiveTool.ConnectedGroupIndex = deckGroup.GroupIndex;
                }
                else
                {
                    ActiveToolConnectedGroup = null;
                    ActiveTool.ConnectedGroupIndex = -1;
                }
            }

        }
        #endregion

    }
}
