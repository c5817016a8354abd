/*
 * Moves a syringe-type liquid-handling tool through its whole cycle on the sampler. It engages the
 * tool from a numbered rack slot, parks it again, primes it, syringe-mixes tubes, empties leftover
 * liquid to waste, a tube or a port, and washes or rinses it. Each command chains MultiMove calls
 * with the ToolCommands, WashCommands, AspirateCommands, DispenseCommands and TubeCommands
 * singletons around shared state such as ActiveTool, TaskTool, ActiveTool_DeckPos and
 * ActiveTool_ParkPos, so a successful pickup has to come before priming, mixing, washing or
 * parking. Priming, mixing, washing and rinsing act only when ProcessMode is Simulation or
 * SimulationLevel2 and otherwise return success at once, while SimulationLevel2 replaces pickup
 * and park motion with recorded timings. Abort exceptions are rethrown carrying only their
 * message; other errors are logged and wrapped with a command or procedure prefix.
 */
using System;
using daltaRa.BusinessLayer;
using daltaRa.Common;
using static daltaRa.Common.TaskData;
using static daltaRa.Common.ToolData;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using System.Runtime.CompilerServices;

namespace daltaRa.Commands
{
    /// <summary>
    /// This class implements a set of primitive functions/commands that may be used to construct a dynamic experimental protocol.
    /// Each LH command can be thought of as an assembly language instruction called by a higher-level language experiment/workflow script.
    /// </summary>
    public class LH_Syringe : CommandBase, IDisposable
    {
        #region variables

        /// <summary>
        /// Every method below that takes a TaskVariables parameter names it tv, which hides this
        /// field inside that method, so those bodies read their argument and not this field.
        /// </summary>
        public TaskVariables tv;                                    //  copy of sequence variables

        public wfDeckGroup m_TubeGroup = null;                      //  ref to the current pickup-tube

        #region Singleton Vars

        /// <summary>
        /// Created on the first read of Instance, and disposed and set back to null whenever
        /// Instance is assigned.
        /// </summary>
        static LH_Syringe m_instance;                               //  singleton instance reference

        #endregion
        /// <summary>
        /// Cap for every do-while ToolAction retry loop in this class. A loop repeats only while
        /// ToolAction returns ERR_TOOL_ERROR and attempts is still below RETRIES, so with the value
        /// 1 each loop body runs exactly once.
        /// </summary>
        const int RETRIES = 1;

        #endregion

        #region Singleton

        /// <summary>
        /// Class constructor
        /// </summary>
        public LH_Syringe()
        {
        }

        /// <summary>
        /// The only point of access for the Singleton instance of this class
        /// </summary>
        public static LH_Syringe Instance
        {
            // Synchronized on a static accessor locks on the type, so two threads reading Instance
            // for the first time cannot create two objects.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (LH_Syringe.m_instance == null)
                {
                    LH_Syringe.m_instance = new LH_Syringe();
                }
                // Every read of Instance writes this string into AppGlobals.MyActiveCommand, not
                // only the read that creates the object.
                AppGlobals.MyActiveCommand = "LH_Syringe_Tool";
                return (LH_Syringe.m_instance);
            }

            // Assigning any value, null included, disposes the current instance and clears the
            // reference. The assigned value is not stored, so the next read of Instance builds a
            // fresh object.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (LH_Syringe.m_instance != null)
                {
                    LH_Syringe.m_instance.Dispose();
                    LH_Syringe.m_instance = null;
                }
            }
        }

        #endregion

        #region command methods

        /// <summary>
        /// Pickup command, pickup the tool from the Tool Holder
        /// </summary>
        /// <param name="toolPosition"></param>
        /// <returns></returns>
        public CompletionCode PickupCommand(int toolPosition)
        {
            // The ToolPickupVersion setting picks the sequence: 1 runs PickupCommand_V1, 2 runs
            // PickupCommand_V2, and any other value falls back to V1. The setting is fetched again
            // for the second comparison.
            if (SysData.UofW.Settings.GetSingle("ToolPickupVersion").IntegerValue == 1)
                return PickupCommand_V1(toolPosition);
            else if (SysData.UofW.Settings.GetSingle("ToolPickupVersion").IntegerValue == 2)
                return PickupCommand_V2(toolPosition);
            else
                return PickupCommand_V1(toolPosition);
        }
        /// <summary>
        /// Pickup command version 1, pickup the tool from the Tool Holder
        /// </summary>
        /// <param name="toolPosition"></param>
        /// <returns></returns>

        public CompletionCode PickupCommand_V1(int toolPosition)
        {
            CompletionCode returnCode = CompletionCode.CMD_SUCCESS;
            // SimulationLevel2 skips all motion. The task tool becomes the active tool with a
            // volume of 0, and WashController is called with EnumToolWash.None before success is
            // returned, so later commands see an engaged, empty tool.
            if (ProcessMode == EnumProcessMode.SimulationLevel2)
            {
                ActiveTool = TaskTool;
                ActiveTool.ToolVolume = 0;
                WashCommands.Instance.WashController(ToolData.EnumToolWash.None, null, false, false, false, null);
                return returnCode;
            }
            int counter = 0;
            try
            {
                Graphic(EnumGraphicCommandID.ShowMSG, new string[] { TaskTool.SerialNo, "Engaging" });
                // Calibration stays off for the whole pickup and is switched back on in the
                // finally block, so every way out of the method, exceptions included, restores it.
                Calibration.Instance.ApplyCalibration = false;
                InitCalibratedPositions();
                Graphic(EnumGraphicCommandID.LogString, new string[] { });

                counter++;
                GraphicStatus(string.Format("Engaging the '{0}' tool from tool rack position {1}", TaskTool.Name_SafeGet(), TaskTool.ParkPosition));

                // First sends Z to m_Tool_PrePickup_Z. The following move sets the Y target to 0
                // only when the sampler reports a negative mm_Y, so Y is cleared before the
                // sideways travel to the slot.
                MoveCommands.Instance.MultiMove(Dont_Set,Dont_Set, Dont_Set,Dont_Set, m_Tool_PrePickup_Z, Speed.Z, Dont_Set,Dont_Set,pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set,Dont_Set,DEFAULT_R_BRAKE,Dont_Set,Dont_Set,DEFAULT_X_BRAKE,Dont_Set,Dont_Set,DEFAULT_Y_BRAKE,Dont_Set, 0, Dont_Set, 0);

                if (TheSampler.mm_Y < 0)
                {
                    MoveCommands.Instance.MultiMove(Dont_Set,Dont_Set, 0,Speed.Y, Dont_Set,Dont_Set,Dont_Set,Dont_Set,pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set,Dont_Set,DEFAULT_R_BRAKE,Dont_Set,Dont_Set,DEFAULT_X_BRAKE,Dont_Set,Dont_Set,DEFAULT_Y_BRAKE,Dont_Set, 0, Dont_Set, 0);
                }
                CanPauseHere();
                CanPauseAfterThis(Status.Sys_Mode.WASH);

                // The slot X is linear in the slot index: with m_Tool_First_X 10, m_Tool_Spacing_X
                // 20 and toolPosition 3, x = 10 + 3 × 20 = 70. g is the task tool's needle-tip
                // height less m_Foot_NeedleEngage, and the later moves place the feet relative to
                // it.
                float x = m_Tool_First_X + toolPosition * m_Tool_Spacing_X;
                float g = ActiveTipOfNeedle(TaskTool) - m_Foot_NeedleEngage;
                returnCode = CompletionCode.CMD_SUCCESS;

                // sideways move to the required tool and move foot down to ensure no interference with needles above the required tool.
                int attempts = 0;
                // Each pass moves X to the slot with the Y target at 0, F to g + 1, G to g - 13
                // and R to m_Foot_Disengaged_R, then calls ToolAction. The pass repeats under the
                // RETRIES rule.
                do
                {
                    ++attempts;

                    MoveCommands.Instance.MultiMove(x, Speed.X,0, Speed.Y, Dont_Set,Dont_Set, g + 1, Speed.F,pickup_siring_pickup_xstepper_guardVLevelNum, g - 13, Speed.G,pickup_siring_pickup_rstepper_guardVLevelNum, m_Foot_Disengaged_R, Speed.R,pickup_siring_pickup_xstepper_guardVLevelNum,Dont_Set,Dont_Set,DEFAULT_X_BRAKE,Dont_Set, 0, Dont_Set, 0);

                    returnCode = ToolCommands.Instance.ToolAction(TaskTool);
                } while (returnCode == CompletionCode.ERR_TOOL_ERROR && attempts < RETRIES);

                // With the feet placed, Y goes to m_Tool_Pickup_Y while the plunger slot goes to
                // m_Plunger_PreEngage_P at speed 40, so the plunger is already at its pre-engage
                // position when Y arrives at the pickup position.
                MoveCommands.Instance.MultiMove(Dont_Set,Dont_Set, m_Tool_Pickup_Y, Speed.Y, Dont_Set,Dont_Set,Dont_Set,Dont_Set,pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set,Dont_Set,DEFAULT_R_BRAKE,Dont_Set,Dont_Set,DEFAULT_X_BRAKE, m_Plunger_PreEngage_P, 40, pickup_siring_pickup_pstepper_guardVLevelNum, Dont_Set, 0, Dont_Set, 0);

                // The deck position is set to ParkTool before the coupling opens. The coupling is
                // closed again only after Z has moved to m_Tool_Pickup_Z + 1.5, so it stays open
                // during that Z move.
                ActiveTool_DeckPos = (int)DeckObjectPos.ParkTool;
                ToolCommands.Instance.OpenCoupling(TaskTool);

                CanPauseAfterThis(Status.Sys_Mode.AFTER_WASH);
                MoveCommands.Instance.MultiMove(Dont_Set,Dont_Set, Dont_Set,Dont_Set, m_Tool_Pickup_Z + 1.5f, Dont_Set, Dont_Set,Dont_Set,pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set,Dont_Set,DEFAULT_R_BRAKE,Dont_Set,Dont_Set,DEFAULT_X_BRAKE,Dont_Set,Dont_Set,DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                ToolCommands.Instance.CloseCoupling(TaskTool);
                Graphic(EnumGraphicCommandID.HideMSG, new string[] { string.Format("{0},{1},{2}", toolPosition, TaskTool.SerialNo, 70) });

                // Sets G to g + 1 and R to m_Foot_NeedlePickup_R with no R speed given. The guard
                // arguments in this call are -1 rather than the pickup guard values.
                MoveCommands.Instance.MultiMove(Dont_Set,Dont_Set,Dont_Set,Dont_Set, Dont_Set,Dont_Set,Dont_Set,Dont_Set,-1,
                    g + 1, Speed.G, -1,
                    m_Foot_NeedlePickup_R, Dont_Set, -1,
                    Dont_Set,Dont_Set,DEFAULT_X_BRAKE,
                    Dont_Set, 0, Dont_Set, 0);

                returnCode = CompletionCode.CMD_SUCCESS;
                attempts = 0;
                // Extraction pass: Z goes to m_Tool_Extract_Z while F and G both go to g, then
                // ToolAction runs under the same retry rule as the approach loop.
                do
                {
                    ++attempts;

                    MoveCommands.Instance.MultiMove(Dont_Set,Dont_Set, Dont_Set,Dont_Set, m_Tool_Extract_Z, Dont_Set, g, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum, g, Speed.G,pickup_siring_pickup_rstepper_guardVLevelNum, Dont_Set,Dont_Set,pickup_siring_pickup_xstepper_guardVLevelNum,Dont_Set,Dont_Set,DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);

                    returnCode = ToolCommands.Instance.ToolAction(TaskTool);
                } while (returnCode == CompletionCode.ERR_TOOL_ERROR && attempts < RETRIES);

                // CheckTool_Pickup decides success or failure. checkTool is passed by reference,
                // and V1 does not read it afterwards.
                int checkTool = 0;                  //success
                if (TheSampler.CheckTool_Pickup(ref checkTool))
                {
                    /// This is the actual success!!!! ///
                    ActiveTool_ParkPos = toolPosition;
                    if (TaskTool.SerialNo.StartsWith("#"))
                    {
                        ActiveTool = ToolAtPos(toolPosition);
                    }

                    if (ActiveTool == null)
                    {
                        ActiveTool = TaskTool;
                    }
                    else
                    {
                        ActiveTool = TaskTool;
                    }

                    // Zeroes the recorded piercer and needle insert lengths so that later moves
                    // start from a freshly engaged tool with nothing counted as inserted.
                    ActiveInfo_PiercerInsertLength = 0;
                    ActiveInfo_NeedleInsertLength = 0;

                    // The tool is marked not primed, its exchange-cycle count goes up, and the
                    // record is saved to SysData.UofW before any plunger motion, so the count is
                    // kept even if a later step throws.
                    ActiveTool.ToolInitPrimed = false;
                    ActiveTool.ExchangeCyclesIncrement();
                    ActiveTool.SaveChanges(SysData.UofW);

                    Graphic(EnumGraphicCommandID.ShowMSG, new string[] { TaskTool.SerialNo, "Using" });

                    //Dispense half of volume to get rid of large bubbles from the syringe. (UNLESS Small Tool. (<5,000))
                    if (TaskTool.ToolClass.MaxVolume > 5000)
                    {
                        // Only tool classes with MaxVolume above 5000 get the
                        // PlungerAction(TaskTool, 5, 30, 1) call. Every tool is then homed and its
                        // ToolVolume set to 0 and saved, so a successful pickup always leaves an
                        // empty volume count.
                        ToolCommands.Instance.PlungerAction(TaskTool, 5, 30, 1);
                    }

                    ToolCommands.Instance.PlungerHome(TaskTool);
                    ActiveTool.ToolVolume = 0;
                    ActiveTool.SaveChanges(SysData.UofW);

                    // Brings the Y target to 0 and aligns R to m_Foot_Aligned_R at speed 5. Once
                    // this move is done the deck position is reset to Undefined, because the tool
                    // is no longer at the rack.
                    MoveCommands.Instance.MultiMove(Dont_Set,Dont_Set, 0,Speed.Y, Dont_Set,Dont_Set,Dont_Set,Dont_Set,pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set,Dont_Set,DEFAULT_R_BRAKE, m_Foot_Aligned_R,5,DEFAULT_B_BRAKE,Dont_Set,Dont_Set,DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                    ActiveTool_DeckPos = (int)DeckObjectPos.Undefined;

                    daltaRaDateTime dt = new daltaRaDateTime();
                    // LastUsed holds UTC ticks obtained by parsing the daltaRaDateTime standard
                    // date string, so its precision is only what that string carries.
                    ActiveTool.LastUsed = DateTime.Parse(dt.GetStandardDateString(false)).ToUniversalTime().Ticks;
                    ActiveTool.SaveChanges(SysData.UofW);
                    Graphic(EnumGraphicCommandID.LogStringEnd, new string[] { });
                    ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.up);
                    CanPauseHere();
                    WashCommands.Instance.WashController(ToolData.EnumToolWash.None, null, false, false, false, null);

                    return CompletionCode.CMD_SUCCESS;
                }
                else //   TheSampler.CheckTool_Pickup is FALSE
                {
                    // V1 failure branch. The operator is asked through a Yes/No dialogue, and only
                    // an OK reply runs the removal moves and clears the active-tool fields. With
                    // either reply the sampler is marked uninitialised and an exception is thrown,
                    // which the catch below wraps.
                    SysDebug.WriteDebug(string.Format("Failed to correctly engage the tool: {0} at tool position {1}", TaskTool.Name_SafeGet(), toolPosition));

                    string cn = string.Format("Failed to correctly engage the tool: {0} at tool position {1}" + Environment.NewLine +
                        "Press OK to remove tool" + "," + "Cancel|OK", TaskTool.Name_SafeGet(), toolPosition);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageShow_DialogueYesNo, cn);
                    if (Msg.dialogReply == System.Windows.Forms.DialogResult.OK)
                    {
                        // Removal sequence: F and G go to 90, R goes to 65, then the coupling
                        // opens, Z goes to m_Tool_Park_Z with ToolAction retried, the coupling
                        // closes, and Z and Y both return to 0. V2 runs the same moves between its
                        // attempts and after its last one.
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, 90, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum,
                            90, Speed.G, pickup_siring_pickup_rstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                            Dont_Set, Dont_Set, pickup_siring_pickup_rstepper_guardVLevelNum, 65, Speed.R, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                        // Adding retries to code below
                        returnCode = CompletionCode.CMD_SUCCESS;
                        attempts = 0;
                        do
                        {
                            ++attempts;
                            TheSampler.OpenCoupling(true);
                            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_Park_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                            returnCode = ToolCommands.Instance.ToolAction(TaskTool);
                        } while (returnCode == CompletionCode.ERR_TOOL_ERROR && attempts < RETRIES);
                        ToolCommands.Instance.CloseCoupling(TaskTool);
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, 0, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                            Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                            Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        ActiveTool_ParkPos = -1;
                        ActiveTool = null;
                        ActiveTool_DeckPos = (int)DeckObjectPos.Undefined;
                        ActiveInfo_PiercerInsertLength = 0;
                        ActiveInfo_NeedleInsertLength = 0;
                        // Unlock System to reset tool check flags. Needs unlock and relock of system.
                        LockCommands.Instance.LockSystem();
                    }

                    TheSampler.SetUnInit();

                    throw new Exception(string.Format("[SAMPLER:]Failed to correctly engage the tool: {0}", TaskTool.Name_SafeGet()));
                }
            }
            catch (Exception ex)
            {
                // Abort exceptions are rethrown as a new Exception carrying only the original
                // message, so IsAbortedException still matches at the next level up. Any other
                // error is logged and wrapped by ExceptionHandler.AddException with the pickup
                // prefix.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message);

                SysDebug.WriteDebugInfo("Pickup command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]LH Tool Pickup Command failed"));
            }
            finally
            {
                // Runs on success and on failure: one more pause point, calibration switched back
                // on, then OnExecuted.
                CanPauseHere();
                Calibration.Instance.ApplyCalibration = true;
                OnExecuted();
            }


        }


        /// <summary>
        /// Pickup command version 2, pickup the tool from the Tool Holder
        /// </summary>
        /// <param name="toolPosition"></param>
        /// <returns></returns>

        public CompletionCode PickupCommand_V2(int toolPosition)
        {
            // The stopwatch starts before the simulation shortcut. Only the finally block compares
            // it against an estimate, and only in Simulation mode while a tool is still active.
            WF_RUN_TIME.eStopWatch sw = new WF_RUN_TIME.eStopWatch("PickupCommand_V2()-LH_SYRINGE", false);
            sw.Start();

            CompletionCode returnCode = CompletionCode.CMD_SUCCESS;
            if (ProcessMode == EnumProcessMode.SimulationLevel2)
            {
                ActiveTool = TaskTool;
                ActiveTool.ToolVolume = 0;

                // SimulationLevel2 records a simulated pickup time instead of moving. The time
                // entry is chosen by whether the tool class has a needle (NeedleLength above 0),
                // and -1000 is passed unchanged.
                if (SysData.UofW.ToolClasses.GetSingle(ActiveTool.ToolClassID).NeedleLength > 0)
                    WF_RUN_TIME.AddTime(EnumWFRunTime.SimDur_wf_ToolPickup_has_ndl, -1000);
                else
                    WF_RUN_TIME.AddTime(EnumWFRunTime.SimDur_wf_ToolPickup_no_ndl, -1000);

                WashCommands.Instance.WashController(ToolData.EnumToolWash.None, null, false, false, false, null);
                return returnCode;
            }
            // Tool_Attempt_Counter drives the outer loop, which makes at most five full engage
            // attempts (counter values 0 to 4). Success returns from inside the loop. Leaving the
            // loop any other way falls through to the final removal and throw.
            int counter = 0, Tool_Attempt_Counter=0;
            try
            {
                do
                {
                    Graphic(EnumGraphicCommandID.ShowMSG, new string[] { TaskTool.SerialNo, "Engaging" });
                    Calibration.Instance.ApplyCalibration = false;
                    InitCalibratedPositions();
                    // Needle_Pickup_OffsetZ is read again on every attempt, because the clamp
                    // below may lower the value used in that attempt.
                    var guardOffset = SysData.UofW.Settings.GetSingle("Needle_Pickup_OffsetZ").SingleValue;
                    Graphic(EnumGraphicCommandID.LogString, new string[] { });

                    counter++;
                    GraphicStatus(string.Format("Engaging the '{0}' tool from tool rack position {1}", TaskTool.Name_SafeGet(), TaskTool.ParkPosition));

                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_PrePickup_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                    if (TheSampler.mm_Y < 0)
                    {
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    }
                    CanPauseHere();

                    float x = m_Tool_First_X + toolPosition * m_Tool_Spacing_X;
                    // Unlike V1, the foot engage height comes from the Foot_NeedleEngage setting
                    // and 2 is added to it. With a tip height of 70 and a setting of 12, g = 70 -
                    // 12 + 2 = 60.
                    float footNeedleEngage = SysData.UofW.Settings.GetSingle("Foot_NeedleEngage").SingleValue;
                    const float NeedleEngageAdaptation = 2;
                    float g = ActiveTipOfNeedle(TaskTool) - footNeedleEngage + NeedleEngageAdaptation;    // pickup appears to need to decend slightly further..?

                    // Clamps the guard offset so that g + guardOffset never exceeds maxPos_F. With
                    // g 80, guardOffset 15 and maxPos_F 90, the offset becomes 10 and the F target
                    // is exactly 90. If g itself is above maxPos_F, the offset turns negative.
                    if (( g + guardOffset ) > maxPos_F)
                    {
                        guardOffset = maxPos_F - g;
                    }

                    returnCode = CompletionCode.CMD_SUCCESS;

                    // sideways move to the required tool and move foot down to ensure no interference with needles above the required tool.
                    int attempts = 0;
                    CanPauseHere();
                    CanPauseAfterThis(Status.Sys_Mode.WASH);
                    const float moveXextra2Z = 17;
                    // Each approach pass first moves X to the slot and Y to 0 in their own
                    // MultiMove. It then sets F to g + guardOffset, G to 17 less than that and R
                    // to disengaged, and calls ToolAction under the RETRIES rule.
                    do
                    {
                        ++attempts;

                        MoveCommands.Instance.MultiMove(x, Speed.X, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, g + guardOffset, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum, g + guardOffset - moveXextra2Z, Speed.G, pickup_siring_pickup_rstepper_guardVLevelNum, m_Foot_Disengaged_R, Speed.R, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);


                        returnCode = ToolCommands.Instance.ToolAction(TaskTool);
                    } while (returnCode == CompletionCode.ERR_TOOL_ERROR && attempts < RETRIES);

                    const float extendXYaxis = 2.5f;
                    const float subtractXYaxis = 1;
                    const float horizonatCorrection = 0.35f;
                    // The Y target is m_Tool_Pickup_Y shifted by 2.5 - 1 - 0.35 = +1.15. It moves
                    // together with the plunger pre-engage position at speed 40.
                    float newYPos = m_Tool_Pickup_Y + extendXYaxis - subtractXYaxis - horizonatCorrection;

                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, newYPos, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, m_Plunger_PreEngage_P, 40, pickup_siring_pickup_pstepper_guardVLevelNum, Dont_Set, 0, Dont_Set, 0);

                    // The engagement state is ENGAGING_TOOL while the coupling is open and the
                    // engage moves run. It becomes ENGAGED_TOOL before the coupling closes. The
                    // removal paths later set DISENGAGED_TOOL.
                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.ENGAGING_TOOL);

                    ActiveTool_DeckPos = (int)DeckObjectPos.ParkTool;
                    ToolCommands.Instance.OpenCoupling(TaskTool);

                    const float moveZpostPickupExtrePull = 1.5f;
                    const float backOffZforChipCollisionOnInitialY = 1.5f;
                    // Engage moves in order: Z to m_Tool_Pickup_Z + 1.5 - guardOffset; G to g +
                    // guardOffset with R at 25; F and G to g + guardOffset - 1.5; R to
                    // m_Foot_NeedlePickup_R. Last, Y goes to m_Tool_Pickup_Y + 1.5, Z to
                    // m_Tool_Pickup_Z + 1.5, and F and G to g - 1.5, with the G pair also using
                    // Speed.F.
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_Pickup_Z + moveZpostPickupExtrePull - guardOffset, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, -1, g + guardOffset, Speed.G, -1, 25, Speed.R, -1, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, g + guardOffset - moveZpostPickupExtrePull, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum, g + guardOffset - moveZpostPickupExtrePull, Speed.G, pickup_siring_pickup_rstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_pickup_rstepper_guardVLevelNum, m_Foot_NeedlePickup_R, Speed.R, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, m_Tool_Pickup_Y + backOffZforChipCollisionOnInitialY, Speed.Y, m_Tool_Pickup_Z + moveZpostPickupExtrePull, Speed.Z, g - moveZpostPickupExtrePull, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum, g - moveZpostPickupExtrePull, Speed.F, pickup_siring_pickup_rstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);


                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.ENGAGED_TOOL);
                    ToolCommands.Instance.CloseCoupling(TaskTool);
                    Graphic(EnumGraphicCommandID.HideMSG, new string[] { string.Format("{0},{1},{2}", toolPosition, TaskTool.SerialNo, 70) });

                    returnCode = CompletionCode.CMD_SUCCESS;
                    attempts = 0;
                    do
                    {
                        ++attempts;

                        // This extraction pass moves only Z to m_Tool_Extract_Z. V1's extraction
                        // pass also repositions F and G at this point.
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_Extract_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        returnCode = ToolCommands.Instance.ToolAction(TaskTool);
                    } while (returnCode == CompletionCode.ERR_TOOL_ERROR && attempts < RETRIES);

                    int checkTool = 0;              //success
                    if (TheSampler.CheckTool_Pickup(ref checkTool))
                    {
                        /// This is the actual success!!!! ///
                        ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.ENGAGED_TOOL);
                        ActiveTool_ParkPos = toolPosition;
                        if (TaskTool.SerialNo.StartsWith("#"))
                        {
                            ActiveTool = ToolAtPos(toolPosition);
                        }

                        // ActiveTool is replaced by TaskTool only when it is still null here.
                        // Otherwise it keeps the ToolAtPos result or whatever value it already
                        // held.
                        if (ActiveTool == null)
                        {
                            ActiveTool = TaskTool;
                        }

                        ActiveInfo_PiercerInsertLength = 0;
                        ActiveInfo_NeedleInsertLength = 0;

                        ActiveTool.ToolInitPrimed = false;
                        ActiveTool.ExchangeCyclesIncrement();
                        ActiveTool.SaveChanges(SysData.UofW);

                        Graphic(EnumGraphicCommandID.ShowMSG, new string[] { TaskTool.SerialNo, "Using" });

                        //Dispense half of volume to get rid of large bubbles from the syringe. (UNLESS Small Tool. (<5,000))
                        if (TaskTool.ToolClass.MaxVolume > 5000)
                        {
                            ToolCommands.Instance.PlungerAction(TaskTool, 5, 30, 1);
                        }
                        ToolCommands.Instance.PlungerHome(TaskTool);
                        // ProVolumeFreeSyringilet tool classes get the extra plunger moves of
                        // DoPTFE_FREEMovesForPickup after homing, before the volume is zeroed and
                        // saved.
                        if (daltaRa.Database.UofW.UofWork.ToolClasses.GetSingle(TaskTool.ToolClassID).CustomToolType == ToolData.EnumToolCustomType.ProVolumeFreeSyringilet)
                        {
                            DoPTFE_FREEMovesForPickup();
                        }
                        ActiveTool.ToolVolume = 0;
                        ActiveTool.SaveChanges(SysData.UofW);

                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, m_Foot_Aligned_R, 5, DEFAULT_B_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        ActiveTool_DeckPos = (int)DeckObjectPos.Undefined;

                        daltaRaDateTime dt = new daltaRaDateTime();
                        ActiveTool.LastUsed = DateTime.Parse(dt.GetStandardDateString(false)).ToUniversalTime().Ticks;
                        ActiveTool.SaveChanges(SysData.UofW);
                        Graphic(EnumGraphicCommandID.LogStringEnd, new string[] { });
                        ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.up);
                        // After the foot is moved to safety, V2 also sends Z to 0 before the final
                        // pause point, then runs the None wash step and records a PickupTool
                        // report event.
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, 0, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        CanPauseHere();
                        WashCommands.Instance.WashController(ToolData.EnumToolWash.None, null, false, false, false, null);
                        // The report text reads ActiveTool, which by this point holds the engaged
                        // tool.
                        string typDesNam = "ToolName: " + ActiveTool.Name + ", ToolSerialNumber: " + ActiveTool.SerialNo;
                        AddWFReportEvent(BusinessLayer.WorkflowReports.TaskProcedureAction.PickupTool, typDesNam, "");

                        return CompletionCode.CMD_SUCCESS;
                    }
                    else
                    {
                        // Attempts 1 to 4 either stop retrying at once, when CheckTool_Pickup
                        // wrote back a value above -150, or run the removal moves and loop again.
                        // checkTool restarts at 0 on each attempt, so if CheckTool_Pickup leaves
                        // it unchanged the loop stops. The fifth attempt only logs a final
                        // failure.
                        if (Tool_Attempt_Counter < 4)
                        {
                            if (checkTool > -150)
                            {
                                SysDebug.WriteDebug(string.Format("Tool Pickup failed attempt number:{0} CheckTool:{1}  [TOOL:{2} POSITION:{3}]", Tool_Attempt_Counter + 1, checkTool, TaskTool.Name_SafeGet(), toolPosition));
                                break;
                            }

                            SysDebug.WriteDebug(string.Format("Tool Pickup failed attempt number:{0}  [TOOL:{1} POSITION:{2}]", Tool_Attempt_Counter + 1, TaskTool.Name, toolPosition));

                            //Remove tool//

                            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, 90, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum,
                             90, Speed.G, pickup_siring_pickup_rstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                            Dont_Set, Dont_Set, pickup_siring_pickup_rstepper_guardVLevelNum, 65, Speed.R, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);

                            // This removal mirrors the V1 dialogue path but needs no operator
                            // reply and calls ToolAction only once. It ends with DISENGAGED_TOOL
                            // and the deck position at ParkTool before the next attempt.
                            returnCode = CompletionCode.CMD_SUCCESS; 
                            TheSampler.OpenCoupling(true);

                            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_Park_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                            returnCode = ToolCommands.Instance.ToolAction(TaskTool);

                            ToolCommands.Instance.CloseCoupling(TaskTool);
                            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, 0, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                            ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.DISENGAGED_TOOL);
                            ActiveTool_DeckPos = (int)DeckObjectPos.ParkTool;
                        }
                        else
                        {
                            SysDebug.WriteDebug(string.Format("Tool Pickup failed attempt number:{0} Final Failure!  [TOOL:{1} POSITION:{2}]", Tool_Attempt_Counter + 1, TaskTool.Name, toolPosition));

                        }
                    }
                } while ( ++Tool_Attempt_Counter < 5);

                // Reached when retrying has stopped without success. The tool is removed once
                // more, all active-tool fields are cleared, the system is locked, the sampler is
                // marked uninitialised, and an exception is thrown for the catch to wrap.
                ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.DISENGAGED_TOOL);
                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, 90, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum,
                 90, Speed.G, pickup_siring_pickup_rstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                Dont_Set, Dont_Set, pickup_siring_pickup_rstepper_guardVLevelNum, 65, Speed.R, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);


                TheSampler.OpenCoupling(true);
                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_Park_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                    Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                ToolCommands.Instance.ToolAction(TaskTool);
                ToolCommands.Instance.CloseCoupling(TaskTool);
                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, 0, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                    Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                    Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                ActiveTool_ParkPos = -1;
                ActiveTool = null;
                ActiveTool_DeckPos = (int)DeckObjectPos.Undefined;
                ActiveInfo_PiercerInsertLength = 0;
                ActiveInfo_NeedleInsertLength = 0;
                // Unlock System to reset tool check flags. Needs unlock and relock of system.
                LockCommands.Instance.LockSystem();
                TheSampler.SetUnInit();

                throw new Exception(string.Format("[SAMPLER:]Failed to correctly engage the tool: {0}", TaskTool.Name_SafeGet()));
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                {
                    throw new Exception(ex.Message);
                }

                SysDebug.WriteDebugInfo("Pickup command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]LH Tool Pickup Command failed"));
            }
            finally
            {
                #region wf Timings

                // The timing comparison needs ActiveTool to read the needle flag. A failed pickup
                // sets ActiveTool to null, so no comparison is made in that case.
                if (ProcessMode == EnumProcessMode.Simulation && ActiveTool != null)
                {
                    bool hasNeedle = SysData.UofW.ToolClasses.GetSingle(ActiveTool.ToolClassID).NeedleLength > 0;
                    string midCommandInfo = string.Format("PickupCommand_V2() in LH_Syringe.cs {0}", (hasNeedle ? "Has Needle" : "   "));
                    sw.Manage_RealVsEstimate_Comparison(midCommandInfo, (hasNeedle) ? EnumWFRunTime.SimDur_wf_ToolPickup_has_ndl : EnumWFRunTime.SimDur_wf_ToolPickup_no_ndl);
                }

                #endregion

                CanPauseHere();
                Calibration.Instance.ApplyCalibration = true;
                OnExecuted();
            }

        }

        /// <summary>
        /// Reads the plunger position once, before any motion. P moves 4 below it and back at speed
        /// 0.5, the plunger is homed, then P moves 50 below the original reading and back at speed
        /// 3. Because pos is read before PlungerHome, the later targets are relative to the
        /// pre-home reading: with mm_P at 100 they are 96, 100, home, 50 and 100.
        /// </summary>
        public void DoPTFE_FREEMovesForPickup()
        {
            float pos = TheSampler.mm_P;
            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, pos - 4, 0.5f, pickup_siring_pickup_pstepper_guardVLevelNum, Dont_Set, 0, Dont_Set, 0);
            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, pos, 0.5f, pickup_siring_pickup_pstepper_guardVLevelNum, Dont_Set, 0, Dont_Set, 0);
            ToolCommands.Instance.PlungerHome(TaskTool);
            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, pos-50, 3, pickup_siring_pickup_pstepper_guardVLevelNum, Dont_Set, 0, Dont_Set, 0);
            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, pos, 3, pickup_siring_pickup_pstepper_guardVLevelNum, Dont_Set, 0, Dont_Set, 0);
        }

        /// <summary>
        /// Park command, park the current tool on the Tool Holder
        /// </summary>
        /// <param name="toolPosition"></param>
        /// <param name="checkWash">whether to wash the tool or not</param>
        /// <returns></returns>
        public CompletionCode ParkCommand(int toolPosition, bool checkWash = true)
        {
            // The active tool is stored on the stopwatch before anything else, so the finally
            // block can still read its needle flag after ActiveTool has been cleared.
            WF_RUN_TIME.eStopWatch sw = new WF_RUN_TIME.eStopWatch("ParkCommand()-LH_SYRINGE", false);
            sw.Start(); 
            sw.m_extraInfo = ActiveTool;

            CompletionCode returnCode = CompletionCode.CMD_SUCCESS;
            int counter = 0;

            // ActiveTool must already be set, because it is used here outside the try. An
            // exception raised before the try, including the wash failure below, propagates
            // without the catch's wrapping and without the finally's OnExecuted.
            Graphic(EnumGraphicCommandID.ShowMSG, new string[] { ActiveTool.SerialNo, "Parking" });
            InitCalibratedPositions();
            CanPauseHere();


            // When checkWash is false the outbound wash is skipped, returnCode stays CMD_SUCCESS
            // and the check below passes. Residual volume is dispensed to waste either way.
            if (checkWash)
            {
                returnCode = WashCommands.Instance.WashController(ToolData.EnumToolWash.Out, null, true, false, false, null);
            }
            if (returnCode != CompletionCode.CMD_SUCCESS)
            {
                throw new Exception(string.Format("[COMMAND:]Failed to wash tool {0} before parking", ActiveTool));
            }

            ResidualVolumeCommands.Instance.DispenseResidualVolume(); // default WASTE

            // SimulationLevel2 stops after washing and emptying. It records a simulated park time
            // chosen by needle presence and clears ActiveTool, leaving ActiveTool_ParkPos and the
            // deck position as they were.
            if (ProcessMode == EnumProcessMode.SimulationLevel2)
            {
                if (SysData.UofW.ToolClasses.GetSingle(ActiveTool.ToolClassID).NeedleLength > 0)
                    WF_RUN_TIME.AddTime(EnumWFRunTime.SimDur_wf_ToolPark_has_ndl, -1000);
                else
                    WF_RUN_TIME.AddTime(EnumWFRunTime.SimDur_wf_ToolPark_no_ndl, -1000);
                ActiveTool = null;
                return returnCode;
            }

            // Calibration is turned off only from this point, after the wash and residual
            // dispense. The finally block that turns it back on covers only the try that follows.
            Calibration.Instance.ApplyCalibration = false;

            try
            {
                counter++;
                GraphicStatus(string.Format("Parking the '{0}' tool at tool rack position {1}", ActiveTool.Name_SafeGet(), toolPosition));

                // y holds Optimized_Zpos for the park deck position and is passed as the Z target.
                // When mm_Y is negative, the same move also brings the Y target to 0.
                float y = Optimized_Zpos((int)DeckObjectPos.ParkTool);
                if (TheSampler.mm_Y < 0)
                {
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, y, Speed.Z, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                }
                else
                {
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, y, Speed.Z, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                }
                CanPauseHere();

                float x = m_Tool_First_X + toolPosition * m_Tool_Spacing_X;

                Graphic(EnumGraphicCommandID.LogString, new string[] { });

                // fp.gOffset from the up-mode foot positions keeps F and G apart by the same
                // spacing during the approach. newFootPos is the needle-tip height less
                // m_Foot_NeedleEngage less 4, and G goes to newFootPos - fp.gOffset.
                ToolData.FootPositions fp = GetFootPositions(EnumFootPosition.up);

                float g = ActiveTipOfNeedle(ActiveTool);

                const float moveFootGB4 = 4;

                float newFootPos = g - m_Foot_NeedleEngage - moveFootGB4;


                // Synchronised Z is off for the travel to the slot and the two rack moves, and is
                // switched back on right after them, before the lift calculation.
                MoveCommands.UseSynchronisedZ = false;

                MoveCommands.Instance.MultiMove(x, Speed.X, 0, Speed.Y, y, Speed.Z, newFootPos,
                Speed.F, pickup_siring_park_xstepper_guardVLevelNum, newFootPos - fp.gOffset, Speed.F, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                CanPauseHere();

                CanPauseAfterThis(Status.Sys_Mode.WASH);

                // Move into Syringe Rack and Down to syringe park position.

                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_Park_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                // Move into Syringe Rack and Down to syringe park position.
                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, m_Tool_Park_Y + m_Tool_Park_Y_Backoff, Speed.Z * 0.5f, m_Tool_Park_Z, Speed.Z, newFootPos, Speed.F, pickup_siring_park_xstepper_guardVLevelNum, newFootPos, Speed.G, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                MoveCommands.UseSynchronisedZ = true;

                // Lift worked example: zUp_parkCollision is 5, or 12 under crash recovery, so
                // presafeFL is 13 or 20. With maxPos_F 100 and g 90, unsafeFL is 10, which is
                // below 13, so g becomes 100. With g 80, unsafeFL is 20, so g becomes 93 (or 100
                // under crash recovery).
                float zUp_parkCollision = 5; //  5 measured + recovery adds 7
                if (Mode.CrashRecovery)
                    zUp_parkCollision += 7;
                float unsafeFL = maxPos_F - g;

                float unsafeFL_buffer = 2;

                float presafeFL = zUp_parkCollision + 8;

                // A margin under 2 between g and maxPos_F makes parking stop with a
                // CommandException before the coupling is opened.
                if (unsafeFL < unsafeFL_buffer)
                {
                    throw new CommandException(string.Format("Failed to correctly park the tool: {0}", TaskTool.Name_SafeGet()));
                }


                if (presafeFL <= unsafeFL)
                    g += presafeFL;
                else
                    g += unsafeFL;


                CompletionCode returnCodeToolClose = CompletionCode.CMD_SUCCESS;

                int attempts = 0;
                // Opens the coupling and calls ToolAction with the active tool under the RETRIES
                // rule. The coupling stays open until the success or failure branch closes it.
                do
                {
                    ++attempts;
                    ToolCommands.Instance.OpenCoupling(ActiveTool);
                    returnCodeToolClose = ToolCommands.Instance.ToolAction(ActiveTool);
                } while (returnCodeToolClose == CompletionCode.ERR_TOOL_ERROR && attempts < RETRIES);

                // check tool is after toolholder

                if (TheSampler.CheckTool_Park() || Mode.CrashRecovery)
                {
                    //success tool has been docked correctly

                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.DISENGAGED_TOOL);

                    ToolCommands.Instance.CloseCoupling(ActiveTool);

                    // On success the Y target returns to m_Tool_Park_Y, without the
                    // m_Tool_Park_Y_Backoff that was added on the way in.
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, m_Tool_Park_Y, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);


                    // Long-needle classes set F and G to the lifted g, disengage R, set G to g -
                    // fp.gOffset at 30% of Speed.F, and then send Z to m_Tool_PrePickup_Z.
                    if (ActiveTool.ToolClass.HasLongNeedle())
                    {
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, g, Speed.F, pickup_siring_park_xstepper_guardVLevelNum, g, Speed.F, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);//  Added as long LH tools (IVD) need the disengage angle

                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, m_Foot_Disengaged_R, Speed.R, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        // Z move down  to syringe 
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, g - fp.gOffset, Speed.F * 0.3f, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);


                        //  Z move
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_PrePickup_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    }
                    else // normal tool
                    {
                        // extractNeedleHeight is how far Z currently sits from m_Tool_PrePickup_Z,
                        // and g is shifted by m_Tool_Park_Z - m_Tool_PrePickup_Z. With mm_Z 60,
                        // pre-pickup Z 20, park Z 55 and g 93: extractNeedleHeight is 40, g
                        // becomes 128, and F and G go to 88.
                        float extractNeedleHeight = TheSampler.mm_Z - m_Tool_PrePickup_Z;
                        g = g + m_Tool_Park_Z - m_Tool_PrePickup_Z;
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, g - extractNeedleHeight, Speed.F, pickup_siring_park_xstepper_guardVLevelNum, g - extractNeedleHeight, Speed.F, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, extractNeedleHeight, 0, 60, 0);

                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, m_Foot_Disengaged_R, Speed.R, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);

                        // Z move down  to syringe 
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, TheSampler.mm_G - fp.gOffset, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    }
                    // Sets the F and G speeds back to Speed.F, since the long-needle path moved G
                    // at 30% of it and the normal path moved G with no speed given.
                    MoveCommands.Instance.SetSpeeds(Dont_Set, Dont_Set, Dont_Set, Speed.F, Speed.F, Dont_Set, Dont_Set);
                    Graphic(EnumGraphicCommandID.HideParkMSG, new string[] { string.Format("{0}", toolPosition) });
                    Graphic(EnumGraphicCommandID.ShowMSG, new string[] { "NoTool", "" });

                    // Tool class "0005" gets ParkPlungerPushMove followed by a Z move to
                    // m_Tool_PrePickup_Z before the active-tool fields are cleared.
                    if (ActiveTool.ToolClassID == "0005") //  Added as gecko parking needs an extra move to reset embedded arm for fram for new tool changes
                    {
                        MoveCommands.Instance.ParkPlungerPushMove();
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_PrePickup_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    }

                    // The report text is built before ActiveTool is cleared below, because it
                    // reads the tool's name and serial number.
                    string typDesNam = "ToolName: " + ActiveTool.Name + ", ToolSerialNumber: " + ActiveTool.SerialNo;

                    ActiveTool_ParkPos = -1;
                    ActiveTool = null;
                    ActiveTool_DeckPos = (int)DeckObjectPos.Undefined;
                    ActiveInfo_PiercerInsertLength = 0;
                    ActiveInfo_NeedleInsertLength = 0;

                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    // Under crash recovery, a last Z move to 20 follows the Y move to 0.
                    if (Mode.CrashRecovery)
                    {
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, 20, Speed.Z, Dont_Set, Dont_Set, pickup_siring_park_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    }

                    CanPauseHere();
                    AddWFReportEvent(BusinessLayer.WorkflowReports.TaskProcedureAction.ParkTool, typDesNam, "");
                    return returnCode;
                }
                else
                {
                    // Park failure branch. The dialogue text offers a retry, and the removal moves
                    // below run whatever the reply. Afterwards the state is set to ENGAGED_TOOL,
                    // the active-tool fields are cleared, the sampler is marked uninitialised, and
                    // a CommandException is thrown for the catch to wrap with the park prefix.
                    SysDebug.WriteDebug(string.Format("Failed to correctly disengage the tool: {0} at tool position {1}", TaskTool.Name, toolPosition));

                    string cn = string.Format("Failed to correctly park the tool: {0} at tool position {1}" + Environment.NewLine +
                        "Press OK to retry removing the tool.", ActiveTool.Name_SafeGet(), toolPosition);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageShow_DialogueYesNo, cn);

                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, 90, Speed.F, pickup_siring_pickup_xstepper_guardVLevelNum,
                    90, Speed.G, pickup_siring_pickup_rstepper_guardVLevelNum, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                    Dont_Set, Dont_Set, pickup_siring_pickup_rstepper_guardVLevelNum, 65, Speed.R, pickup_siring_pickup_xstepper_guardVLevelNum, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    returnCodeToolClose = CompletionCode.CMD_SUCCESS; // Adding retries to code below
                    attempts = 0;
                    do
                    {
                        ++attempts;
                        TheSampler.OpenCoupling(true);
                        MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, m_Tool_Park_Z, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                                    Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                        returnCodeToolClose = ToolCommands.Instance.ToolAction(ActiveTool);
                    } while (returnCodeToolClose == CompletionCode.ERR_TOOL_ERROR && attempts < RETRIES);
                    ToolCommands.Instance.CloseCoupling(ActiveTool);
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, 0, Speed.Z, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                        Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);
                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, Dont_Set, Dont_Set, Dont_Set, Dont_Set, pickup_siring_pickup_xstepper_guardVLevelNum,
                        Dont_Set, Dont_Set, DEFAULT_R_BRAKE, Dont_Set, Dont_Set, DEFAULT_X_BRAKE, Dont_Set, Dont_Set, DEFAULT_Y_BRAKE, Dont_Set, 0, Dont_Set, 0);

                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.ENGAGED_TOOL);
                    ActiveTool_ParkPos = -1;
                    ActiveTool = null;
                    ActiveTool_DeckPos = (int)DeckObjectPos.Undefined;
                    ActiveInfo_PiercerInsertLength = 0;
                    ActiveInfo_NeedleInsertLength = 0;
                    CanPauseHere();

                    TheSampler.SetUnInit();

                    throw new CommandException(string.Format("Failed to correctly park the tool: {0}", TaskTool.Name_SafeGet()));
                }
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message);

                SysDebug.WriteDebugInfo("Park command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]LH Tool Park Command failed"));
            }
            finally
            {
                // Simulation timing reads the tool stored on the stopwatch at entry, because
                // ActiveTool may be null by now. Calibration is restored here on every exit from
                // the try.
                if (ProcessMode == EnumProcessMode.Simulation)
                {
                    bool hasNeedle = SysData.UofW.ToolClasses.GetSingle(((DbTool)(object)sw.m_extraInfo).ToolClassID).NeedleLength > 0;
                    string midCommandInfo = string.Format("ParkCommand() {0} in LH_Syringe.cs", (hasNeedle ? "Has Needle" : "   "));
                    sw.Manage_RealVsEstimate_Comparison(midCommandInfo, (hasNeedle) ? EnumWFRunTime.SimDur_wf_ToolPark_has_ndl : EnumWFRunTime.SimDur_wf_ToolPark_no_ndl);
                }
                Calibration.Instance.ApplyCalibration = true;
                OnExecuted();
            }

        }
        public CompletionCode PrimeCommand(wfDeckGroup primeSourceGroup, wfDeckGroup primeOutputGroup, TaskVariables tv, int primeCyclesForRefills, bool refillingSyringe)
        {
            CompletionCode returnCode = CompletionCode.CMD_SUCCESS;

            // The two description lines are written only for a normal prime. Refill primes skip
            // them but still run the cycles below.
            if (!refillingSyringe)
            {
                Description(String.Format("Prime the tool {0} times with {1} µL of {2} from {3}", tv.PrimeCycles, tv.PrimeVolume, LiquidID, primeSourceGroup.GroupIndex));
                Description(String.Format("/info/(Prime Aspirate flowrate: {0} µL/sec, Prime Dispense flowrate: {1} µL/sec , Prime Aspirate Pause: {2} sec, Prime Dispense Pause {3} sec)", tv.PrimeAspirateFlowrate, tv.PrimeDispenseFlowrate, tv.PrimeAspiratePause, tv.PrimeDispensePause));
            }

            // Outside Simulation and SimulationLevel2 the method returns CMD_SUCCESS at this
            // point, after the descriptions, without moving or calling OnExecuting.
            if (ProcessMode != EnumProcessMode.Simulation && ProcessMode != EnumProcessMode.SimulationLevel2)
                return returnCode;

            OnExecuting();

            try
            {
                // validate arguments
                if (tv.PrimeMethod != "TO TUBE" && tv.PrimeMethod != "TO TUBE (First to Waste)" && tv.PrimeMethod != "TO WASTE")
                    throw new Exception("The prime method selected is not supported.");
                int primeCycles; 
                // A refill uses primeCyclesForRefills and a normal prime uses tv.PrimeCycles. A
                // negative count throws, and zero returns success before anything is emptied.
                if (refillingSyringe)
                    primeCycles = primeCyclesForRefills;
                else
                    primeCycles = tv.PrimeCycles;

                if (primeCycles < 0) throw new Exception("Unknown error occured in Prime Cycles Settings. Please Contact Tech Support");

                if (primeCycles == 0) return returnCode;
                // empty residual volume
                if (primeCyclesForRefills > 0 || tv.PrimeType.ToUpper() == "ALWAYS")  // everytime
                {
                    if (ActiveTool.ToolVolume > 0)
                    {
                        if (ActiveTool.PrevUsed_Group == primeSourceGroup.GroupIndex && tv.PrimeMethod == "TO TUBE")
                            DispenseCommands.Instance.Dispense(AspDispType.DispensBackToSource, primeSourceGroup, ActiveTool.ToolVolume, tv.PrimeDispenseFlowrate, tv.PrimeDispensePause, 1, true, true, false, 0);
                        else
                            ResidualVolumeCommands.Instance.DispenseResidualVolume();  // default is TO WASTE
                    }
                }


                // The Prime_ToTube_NeedleInsert setting maps AUTO LOW to -1001 and AUTO or AUTO
                // HIGH to -1002. Any other text keeps the initial -1001.
                float waste_NeedleInsert = -1001;
                string waste_needle_position = SysData.UofW.Settings.GetSingle("Prime_ToTube_NeedleInsert").Value.ToUpper();
                if (waste_needle_position == "AUTO LOW") waste_NeedleInsert = -1001;
                else if (waste_needle_position == "AUTO HIGH" || waste_needle_position == "AUTO") waste_NeedleInsert = -1002;
                // The dispense rate, pause and needle and piercer positions are written into the
                // shared CommandBase.taskVariables before the cycles start, so any later command
                // reading those fields sees these prime values.
                CommandBase.taskVariables.CustomFlowrate = tv.PrimeDispenseFlowrate;
                CommandBase.taskVariables.CustomPause = tv.PrimeDispensePause;
                CommandBase.taskVariables.CustomNeedlePos = waste_NeedleInsert;
                CommandBase.taskVariables.CustomPiercerPos = Dont_Set;
                float needleInsertPos = DEFAULT_NEEDLE_TIP_RINSE_INSERT;

                // Liquid goes back to the source when the method is TO TUBE or when the source and
                // output groups are the same object; otherwise each cycle dispenses to the output
                // group.
                bool noDispenseToWaste = tv.PrimeMethod == "TO TUBE" || primeSourceGroup == primeOutputGroup;

                for (int primeIndex = 0; primeIndex < primeCycles; primeIndex++)
                {
                    if (primeCycles > 1)
                        GraphicStatus(string.Format("Priming tool with {3} x {0} µL of {1} from {2}  ({3} of {4} primes)", tv.PrimeVolume, LiquidID, primeSourceGroup.TubeID(), primeIndex + 1, primeCycles));
                    else
                        GraphicStatus(string.Format("Priming tool with {0} µL of {1} from {2}", tv.PrimeVolume, LiquidID, primeSourceGroup.TubeID()));

                    // For TO TUBE (First to Waste), the first cycle of a normal prime goes to
                    // waste and later cycles return to the source. A refill never goes to waste.
                    // For example, with 3 cycles the flags are false, true, true.
                    if (tv.PrimeMethod == "TO TUBE (First to Waste)")
                        noDispenseToWaste = primeIndex > 0 | refillingSyringe;

                    // to the prime position
                    bool isToolConnectedToSource = (ActiveTool).ConnectedGroupIndex == primeSourceGroup.GroupIndex;
                    // Reconnects to the source when a waste-bound cycle finds the tool not
                    // connected to the source group, or when a source-bound cycle finds the needle
                    // not inserted. Otherwise the existing connection is reused.
                    if ((!noDispenseToWaste && !isToolConnectedToSource) || (noDispenseToWaste && !NeedleInserted))
                    {
                        LH_Luer.Instance.ManageWashAndPrimeSubTool(primeSourceGroup);
                        TubeCommands.Instance.GotoCurrentObject(primeSourceGroup);
                        TubeCommands.Instance.ConnectToObject(EnumToolPosition.START, primeSourceGroup, tv.PiercerMode.Aspirate, tv.AspiratePos);  // to prime tubeconnect to vial bottom asap
                    }

                    // aspirate
                    AspirateCommands.Instance.Aspirate(AspDispType.FromPrimeSourceGroup, primeSourceGroup, tv.PrimeVolume, 0, tv.PrimeAspirateFlowrate, tv.PrimeAspiratePause, 0, true, true, 0);

                    // dispense
                    if (noDispenseToWaste)  // prime to tube for LH swab
                    {
                        // Only the source-bound dispense sets returnCode. The waste path below
                        // ignores the result of DispenseToWasteGroup.
                        returnCode = DispenseCommands.Instance.Dispense(AspDispType.DispensBackToSource, primeSourceGroup, tv.PrimeVolume, tv.PrimeDispenseFlowrate, tv.PrimeDispensePause, 1, true, true, false, 0);
                    }
                    else  // prime to waste
                    {
                        // The waste path disconnects from the source, prepares the sub-tool for
                        // the output group, and dispenses there with the default needle-tip rinse
                        // insert.
                        TubeCommands.Instance.DisconnectFromObject(primeSourceGroup);
                        LH_Luer.Instance.ManageWashAndPrimeSubTool(primeOutputGroup);
                        DispenseCommands.Instance.DispenseToWasteGroup(primeOutputGroup, tv.PrimeVolume, needleInsertPos, AspDispType.ToWaste_BeforeSyringeMix, 5);
                    }
                }

                // goes back to the prime tube
                if (!noDispenseToWaste)  // not a prime to tube
                {
                    // Runs only when the last cycle went to waste, and reconnects to the source.
                    // With TO TUBE (First to Waste) and a single normal cycle, that lone cycle
                    // went to waste, so the reconnect happens.
                    LH_Luer.Instance.ManageWashAndPrimeSubTool(primeSourceGroup);
                    TubeCommands.Instance.GotoCurrentObject(primeSourceGroup);
                    TubeCommands.Instance.ConnectToObject(EnumToolPosition.START, primeSourceGroup, tv.PiercerMode.Aspirate, tv.AspiratePos);
                }
                return returnCode;
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message);

                SysDebug.WriteDebugInfo("Prime procedure failed - " + ex.Message);
                // Errors that are not aborts are logged and rethrown as "[PROCEDURE:] Prime|"
                // followed by the original message. OnExecuted runs either way.
                throw new Exception(string.Format("[PROCEDURE:] {0}|{1}", "Prime", ex.Message));
            }
            finally
            {
                OnExecuted();
            }
        }
        public void EmptyToolToWasteWithNeedleTipRinse(float vol = -1)
        {
            // The needle is extracted first. The volume -1 is passed on, so EmptyTool_Syringe
            // empties the tool's whole recorded volume with a 5-second rinse at the default
            // needle-tip rinse insert.
            ToolCommands.Instance.ExtractNeedle();
            float needleInsertPos = DEFAULT_NEEDLE_TIP_RINSE_INSERT;
            EmptyTool_Syringe(true, 5, needleInsertPos, vol);
        }

        public CompletionCode EmptyToolToWaste_WithTipRinse(TaskVariables tv, wfDeckGroup tg, float needle_Insert = -1)
        {
            // An empty tool returns success at once, with no needle extraction and no return move.
            if (ActiveTool.ToolVolume == 0) return CompletionCode.CMD_SUCCESS;
            EmptyToolToWasteWithNeedleTipRinse();
            ToolCommands.Instance.ExtractNeedle(); 

            // to return tube
            if (tg != null)
            {
                float needle_Insert_P = needle_Insert;
                // Only -1 triggers the Prime_ToTube_NeedleInsert lookup; any other value,
                // including the -1001 default of ResidualVolume_Dispense, is used as given. A
                // setting text other than AUTO LOW, AUTO or AUTO HIGH leaves -1.
                if (needle_Insert_P == -1)
                {
                    string waste_needle_position = SysData.UofW.Settings.GetSingle("Prime_ToTube_NeedleInsert").Value.ToUpper();
                    if (waste_needle_position == "AUTO LOW") needle_Insert_P = -1001;
                    else if (waste_needle_position == "AUTO HIGH" || waste_needle_position == "AUTO") needle_Insert_P = -1002;
                }
                // With a return group, the head goes back to that group's current rack position at
                // an optimised Z height and the tool is brought to the START position with the
                // aspirate piercer mode.
                float z_Pos = Optimized_Zpos(tg.CurrentRack.Position);

                TubeCommands.Instance.GotoCommand(tg.CurrentRack, tg.CurrentPosIndex, z_Pos);
                ToolCommands.Instance.MoveToolTo(EnumToolPosition.START, tg, tv.PiercerMode.Aspirate, needle_Insert_P);
            }
            return CompletionCode.CMD_SUCCESS;
        }

        public CompletionCode EmptyToolToTube(TaskVariables tv, wfDeckGroup tg, wfDeckGroup DispenseToDeckGroup, float waste_NeedleInsert = -1, float needle_Insert = -1, float flowrate = -1, float pause = -1)
        {
            // The needle is extracted before the empty-tool check, so it is withdrawn even when
            // nothing is dispensed. Flowrate and pause given as -1 take the prime dispense values
            // from tv.
            ToolCommands.Instance.ExtractNeedle();

            if (flowrate == -1)
                flowrate = tv.PrimeDispenseFlowrate;
            if (pause == -1)
                pause = tv.PrimeDispensePause;

            if (ActiveTool.ToolVolume == 0) return CompletionCode.CMD_SUCCESS;
            // Volume tracking happens only for racks whose MaxTubeVolume is not -1, and it is
            // given the full tool volume before the dispense itself.
            if (DispenseToDeckGroup.CurrentRack.MaxTubeVolume > -1)
            {
                TubeCommands.Instance.TrackVolumeInDispense(DispenseToDeckGroup, ActiveTool.ToolVolume);
            }
            // move to go to position
            string waste_needle_position = SysData.UofW.Settings.GetSingle("Prime_ToTube_NeedleInsert").Value.ToUpper();
            // The waste insert follows the same -1 rule and setting mapping as the return insert
            // below. The setting is read once and reused for both.
            float wasteNeedlePos_A = waste_NeedleInsert;
            if (wasteNeedlePos_A == -1)
            {
                if (waste_needle_position == "AUTO LOW") wasteNeedlePos_A = -1001;
                else if (waste_needle_position == "AUTO HIGH" || waste_needle_position == "AUTO") wasteNeedlePos_A = -1002;
            }
            // A non-blocking move to the target object is followed by the tool moving to BOTTOM at
            // the resolved insert, and the whole tool volume is then dispensed back into that
            // group.
            TubeCommands.Instance.GotoSetup(DispenseToDeckGroup, DispenseToDeckGroup.CurrentObjIndex, daltaRaSampler.MoveMode.NonBlocking, false);
            ToolCommands.Instance.MoveToolTo(EnumToolPosition.BOTTOM, DispenseToDeckGroup, Dont_Set, wasteNeedlePos_A);
            // to prime
            DispenseCommands.Instance.Dispense(AspDispType.DispensBackToSource, DispenseToDeckGroup, ActiveTool.ToolVolume, flowrate, pause, 1, true, true, false, 0);

            ToolCommands.Instance.ExtractNeedle();

            // to return position
            if (tg != null)
            {
                float needle_Insert_P = needle_Insert;
                if (needle_Insert_P == -1)
                {
                    if (waste_needle_position == "AUTO LOW") needle_Insert_P = -1001;
                    else if (waste_needle_position == "AUTO HIGH" || waste_needle_position == "AUTO") needle_Insert_P = -1002;
                }

                float z_Pos = Optimized_Zpos(tg.CurrentRack.Position);
                TubeCommands.Instance.GotoCommand(tg.CurrentRack, tg.CurrentPosIndex, z_Pos);

                ToolCommands.Instance.MoveToolTo(EnumToolPosition.START, tg, tv.PiercerMode.Aspirate, needle_Insert_P);
            }
            return CompletionCode.CMD_SUCCESS;
        }

        public CompletionCode EmptyToolToPort(TaskVariables tv, wfDeckGroup tg, wfDeckGroup DispenseToDeckGroup, float needle_Insert = -1, float flowrate = -1, float pause = -1)
        {
            // The needle is extracted and the -1 flowrate and pause defaults applied before the
            // empty check, as in EmptyToolToTube.
            ToolCommands.Instance.ExtractNeedle();

            if (flowrate == -1)
                flowrate = tv.PrimeDispenseFlowrate;
            if (pause == -1)
                pause = tv.PrimeDispensePause;

            if (ActiveTool.ToolVolume == 0) return CompletionCode.CMD_SUCCESS;
            // Racks that fail isPortType("", true) throw before any motion. A failed GotoSetup
            // reports the port number as StartPos + 1 and returns ERR_SYSTEM_UNKNOWN_ERROR without
            // dispensing.
            if (!DispenseToDeckGroup.CurrentRack.isPortType("", true))
            {
                throw new Exception(string.Format("The deck group {0} where trying to dispense is not a valid PORT.", DispenseToDeckGroup.Name));
            }

            // move to go to position
            if ( TubeCommands.Instance.GotoSetup(DispenseToDeckGroup, DispenseToDeckGroup.CurrentObjIndex, daltaRaSampler.MoveMode.NonBlocking, false) != CompletionCode.CMD_SUCCESS)
            {
                Error(string.Format("Error moving to port {0} of {1}", DispenseToDeckGroup.StartPos + 1, DispenseToDeckGroup.Name));
                return CompletionCode.ERR_SYSTEM_UNKNOWN_ERROR;
            }
            PortsCommands.Instance.ConnectToPort(DispenseToDeckGroup);
            DispenseCommands.Instance.Dispense(AspDispType.DispensBackToSource, DispenseToDeckGroup, ActiveTool.ToolVolume, flowrate, pause, 1, true, true, false, 0);
            ToolCommands.Instance.ExtractNeedle();

            // to return position
            if (tg != null)
            {
                float needle_Insert_P = needle_Insert;
                // Unlike the tube path, a return insert of -1 becomes -1001 directly, without
                // reading the Prime_ToTube_NeedleInsert setting.
                if (needle_Insert_P == -1)
                {
                    needle_Insert_P = -1001;
                }

                float z_Pos = Optimized_Zpos(tg.CurrentRack.Position);

                TubeCommands.Instance.GotoCommand(tg.CurrentRack, tg.CurrentPosIndex, z_Pos);
                ToolCommands.Instance.MoveToolTo(EnumToolPosition.START, tg, tv.PiercerMode.Aspirate, needle_Insert_P);

            }
            return CompletionCode.CMD_SUCCESS;
        }

        public CompletionCode ResidualVolume_Dispense(TaskVariables tv, wfDeckGroup dispenseToGroup, wfDeckGroup currentGroup,
            float wasteNeedlePos = -1001, float needlePos = -1001)
        {
            // Chooses the destination by group: null goes to waste with a tip rinse, a TUBE rack
            // goes to that tube, and a needle-port rack goes to that port. Any other rack type
            // returns success without moving or dispensing.
            if (dispenseToGroup == null)
            {
                return EmptyToolToWaste_WithTipRinse(tv, currentGroup, needlePos);
            }
            else if (dispenseToGroup.CurrentRack.IsType("TUBE"))
            {
                return EmptyToolToTube(tv, currentGroup, dispenseToGroup, wasteNeedlePos, needlePos);
            }
            else if (dispenseToGroup.CurrentRack.IsType(SMPORT.GetNeedlePorts()))
            {
                return EmptyToolToPort(tv, currentGroup, dispenseToGroup, needlePos);
            }
            return CompletionCode.CMD_SUCCESS;
        }


        /// <summary>
        /// MixAll command, syringe mixing all tube of a group
        /// </summary>
        /// <param name="ag"></param>
        /// <param name="og"></param>
        /// <param name="tv"></param>
        /// <param name="piercerPos"></param>
        /// <returns></returns>
        public CompletionCode DoSyringeMixAll(wfDeckGroup ag, wfDeckGroup og, TaskVariables tv, float piercerPos)
        {
            // Only objects with ObjFound F_OK are mixed. A piercer wash runs before each one while
            // the tool is not fully washed. A failed move returns ERR_TOOL_ERROR at once, leaving
            // the remaining tubes unmixed.
            for (int i = 0; i < og.ValidationCount; i++)
            {
                //do not syringemix dummy tube
                if (og.DeckObjects[i].ObjFound == wfObj.EnumObjFound.F_OK)
                {
                    if (ActiveTool.WashState != EnumWashState.FullyWashed) WashCommands.Instance.WashController(ToolData.EnumToolWash.Piercer, ag, false, false, false, null);
                    if (TubeCommands.Instance.GotoNextObject(og, true, i) != CompletionCode.CMD_SUCCESS)
                    {
                        return CompletionCode.ERR_TOOL_ERROR;
                    }
                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.BOTTOM, og, piercerPos, tv.SyringeMixNeedleInsert);
                    // The aspirate and dispense positions are both tv.SyringeMixNeedleInsert, so
                    // DoSyringeMix skips its between-position needle moves for these calls.
                    DoSyringeMix(og, tv, piercerPos, tv.SyringeMixNeedleInsert, tv.SyringeMixNeedleInsert);
                }
            }
            return CompletionCode.CMD_SUCCESS;
        }

        /// <summary>
        /// Do a Syringe Mix
        /// </summary>
        /// <returns></returns>
        public CompletionCode DoSyringeMix(wfDeckGroup og, TaskVariables tv, float piercerPos, float aspiratePos, float dispensePos)
        {
            CompletionCode returnCode = CompletionCode.CMD_SUCCESS;
            // Outside Simulation and SimulationLevel2 the mix returns success straight away.
            // Otherwise the current TaskProcedure text is saved here and restored in the finally
            // block.
            if (ProcessMode != EnumProcessMode.Simulation && ProcessMode != EnumProcessMode.SimulationLevel2) return returnCode;
            string workflowProcedureBackup = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "Syringe Mix";

            OnExecuting();

            try
            {
                // Each cycle aspirates and dispenses tv.SyringeMixVolume. When the aspirate and
                // dispense positions differ, the needle moves to the dispense position before
                // dispensing and back to the aspirate position afterwards.
                for (int i = 0; i < tv.SyringeMixCycles; i++)
                {
                    GraphicStatus(string.Format("Mixing the liquid in tube {0} of Deck Group{1} using {2} x {3} µL aspirate and dispense cycles", og.CurrentObjIndex + 1, og.GroupIndex, tv.SyringeMixCycles, tv.SyringeMixVolume));

                    AspirateCommands.Instance.Aspirate(AspDispType.FromGroup, og, tv.SyringeMixVolume, 0, tv.SyringeMixAspirateFlowrate, tv.SyringeMixAspiratePause, 0, true, true, 0);

                    if (aspiratePos != dispensePos)
                    {
                        ToolCommands.Instance.MoveNeedleInsideVial(EnumToolPosition.BOTTOM, og, piercerPos, aspiratePos, dispensePos);
                    }
                    DispenseCommands.Instance.Dispense(AspDispType.FromGroup, og, tv.SyringeMixVolume, tv.SyringeMixDispenseFlowrate, tv.SyringeMixDispensePause, 1, true, true, false, 0);
                    if (aspiratePos != dispensePos)
                    {
                        ToolCommands.Instance.MoveNeedleInsideVial(EnumToolPosition.START, og, piercerPos, aspiratePos, dispensePos);
                    }
                }
                ToolCommands.Instance.ExtractNeedle();
                // PrevUsed_Group is recorded after the needle comes out. PrimeCommand compares it
                // with the prime source to decide whether leftover liquid can go back to that
                // source.
                ActiveTool.PrevUsed_Group = og.GroupIndex;
                return returnCode;
            }
            catch (Exception ex)
            {
                workflowProcedureBackup = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
                SysDebug.WriteDebugInfo("Syringe Mix command failed - " + ex.Message);
                throw new Exception(string.Format("[PROCEDURE:] {0}|{1}", "Syringe Mix", ex.Message));
            }
            finally
            {
                OnExecuted();
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = workflowProcedureBackup;
            }
        }

        /// <summary>
        /// Wash Procedure command, wash the tool
        /// </summary>
        /// <param name="washVolume"></param>
        /// <param name="washAspirateFlowrate"></param>
        /// <param name="washDispenseFlowrate"></param>
        /// <param name="washCycles"></param>
        /// <param name="washPause"></param>
        /// <returns></returns>
        public CompletionCode WashCommand(float washVolume, float washAspirateFlowrate, float washDispenseFlowrate, int washCycles, float washPause)
        {
            string[] scriptStr = new string[3] { string.Empty, string.Empty, string.Empty };
            string description;
            // The description depends on the wash method: WASH STATION gets its own wording; a
            // method equal to WashWaste names only the source; any other method names both source
            // and waste.
            if (taskVariables.WashMethod == "WASH STATION")
            {
                scriptStr[0] = string.Format("Wash the tool {0} x {1} uL at the 'Wash Station'", washCycles, washVolume);
            }
            else if (taskVariables.WashMethod == taskVariables.WashWaste)
            {
                scriptStr[0] = string.Format("Wash the tool {0} x {1} uL from '{2}'", washCycles, washVolume, MyString.GetSplit(0, taskVariables.WashMethod, ":"));
            }
            else
            {
                scriptStr[0] = string.Format("Wash the tool {0} x {1} uL from '{2}' to '{3}'", washCycles, washVolume, MyString.GetSplit(0, taskVariables.WashMethod, ":"), MyString.GetSplit(0, taskVariables.WashWaste, ":"));
            }

            // The piercer-wash part is added only when PiercerWash is set with a positive volume,
            // and the dry part only within that case.
            if (taskVariables.PiercerWash && taskVariables.PiercerWashVolume > 0)
            {
                scriptStr[1] = string.Format(", with {0} x {1} uL piercer wash", taskVariables.PiercerWashCycles, taskVariables.PiercerWashVolume);
                if (taskVariables.PiercerDryVolume > 0)
                {
                    scriptStr[2] = string.Format(" and {0} µL piercer dry", taskVariables.PiercerDryVolume);
                }
            }

            description = string.Format("{0}{1}{2}", scriptStr[0], scriptStr[1], scriptStr[2]);
            Description(description);
            Description(String.Format("/info/(Wash aspirate flowrate: {0} uL/sec, Wash dispense flowrate {1} uL/sec)", washAspirateFlowrate, washDispenseFlowrate));

            // Outside Simulation and SimulationLevel2 the tool is only marked FullyWashed. The
            // numeric parameters feed just the description, since Execute_WashProcedure reads its
            // volumes and rates from taskVariables.
            if (ProcessMode != EnumProcessMode.Simulation && ProcessMode != EnumProcessMode.SimulationLevel2)
            {
                WashCommands.Instance.SetWashedState(EnumWashState.FullyWashed);
                return CompletionCode.CMD_SUCCESS;
            }

            CanPauseAfterThis(Status.Sys_Mode.AFTER_WASH);

            ToolCommands.Instance.ExtractNeedle();
            CanPauseAfterThis(Status.Sys_Mode.WASH);

            /// Dispense the residual volume to the waste other than the syringemix is set to true.
            ResidualVolumeCommands.Instance.DispenseResidualVolume(); // default WASTE


            return Execute_WashProcedure(taskVariables, WashSource, WashWaste);
        }

        public CompletionCode EmptyTool_Syringe(bool andConnect, float rinseSeconds = 0, float needleRinseInsert = -1, float volume = -1, TaskVariables.VarTypes varType = TaskVariables.VarTypes.e_Wash, float piercerWashVol = 0)
        {
            CompletionCode returnCode = CompletionCode.CMD_SUCCESS;
            TaskVariables taskVars = taskVariables;
            wfDeckGroup washSrc = WashSource;
            wfDeckGroup washWaste = WashWaste;
            // A volume of -1 means the tool's whole recorded volume, and a resulting 0 returns
            // success without any motion.
            if (volume == -1) volume = ActiveTool.ToolVolume;
            if (volume == 0) // nothing to wash
            {
                return CompletionCode.CMD_SUCCESS;
            }

            // When WashType is not NEVER, RINSE NEEDLE, WASH STATION or WashInWashStation use the
            // wash station waste. Otherwise a port or tube waste group is used. If none of these
            // apply and washWaste is null, nothing is dispensed and CMD_SUCCESS is returned.
            if (taskVars.WashType != "NEVER")
            {
                if (taskVars.WashMethod.ToUpper() == "RINSE NEEDLE")
                {
                    returnCode = WashCommands.Instance.DoWasteToWaste(rinseSeconds, needleRinseInsert, volume, false, varType);
                    ToolCommands.Instance.MoveToolToFrontOfWash();
                }

                else if (taskVars.WashMethod.ToUpper() == "WASH STATION" || WashInWashStation)  // at the end widget takes care of it.
                {
                    returnCode = WashCommands.Instance.DoWasteToWaste(rinseSeconds, needleRinseInsert, volume, false, varType);
                    ToolCommands.Instance.MoveToolToFrontOfWash();
                }

                else if (washWaste != null)
                {
                    if (washWaste.IsType(SMPORT.GetNeedlePorts() + SMPORT.GetSPEedPorts()))
                    {
                        returnCode = WashCommands.Instance.GotoPortAndDispenseWash(andConnect, volume, varType);
                    }
                    else if (washWaste.IsType("TUBE"))
                    {
                        returnCode = WashCommands.Instance.GotoTubeAndDispenseWash(andConnect, volume, varType);
                    }
                }
            }
            else if (washWaste != null)
            {
                if (washWaste.IsType(SMPORT.GetNeedlePorts() + SMPORT.GetSPEedPorts()))
                {
                    returnCode = WashCommands.Instance.GotoPortAndDispenseWash(andConnect, volume, varType);
                }
                else if (washWaste.IsType("TUBE"))
                {
                    returnCode = WashCommands.Instance.GotoTubeAndDispenseWash(andConnect, volume, varType);
                }

            }
            else  // at the end widget takes care of it.
            {
                returnCode = WashCommands.Instance.DoWasteToWaste(rinseSeconds, needleRinseInsert, volume, false, varType);
                ToolCommands.Instance.MoveToolToFrontOfWash();
            }
            return returnCode;
        }

        public CompletionCode Execute_WashProcedure(TaskVariables tv, wfDeckGroup washSource, wfDeckGroup washWaste)
        {
            try
            {
                CompletionCode returnCode = CompletionCode.CMD_SUCCESS;
                string description = string.Empty;
                int srcHolderIndex = 1;

                bool isSubToolCompatible = false;

                // Leftover liquid is emptied first, with the sub-tool preparation chosen by tool
                // type. LH_TELVIMEX_Syringe needs no preparation, and any other tool type throws
                // before anything moves.
                if (ActiveTool.ToolVolume > 0)
                {
                    if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.LH_Syringe)
                    {
                        LH_Luer.Instance.ManageWashAndPrimeSubTool(WashWaste);
                        isSubToolCompatible = true;
                    }
                    else if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.LH_SPEedMetal_Syringe)
                    {
                        LH_SPEed.Instance.ManageWashAndPrimeSubTool(WashWaste);
                        isSubToolCompatible = true;
                    }
                    else if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.LH_TELVIMEX_Syringe)
                    {
                        isSubToolCompatible = true;
                    }
                    else
                    {
                        isSubToolCompatible = false;
                        throw new Exception($"Unexpected tool attached: (Tool Type: {ActiveTool.ToolClass.ToolType}).");
                    }

                    if (isSubToolCompatible)
                    {
                        Description("Empty tool");
                        // The destination for the leftover liquid is the wash station (a plain
                        // waste-to-waste when ForExtraWashes is set), a TUBE rack at insert -1001,
                        // or a needle or Luer port at tv.DispensePos. A non-success result ends
                        // the procedure here.
                        if (WashInWashStation || WashWaste == null)
                        {
                            if (ForExtraWashes)
                            {
                                returnCode = WashCommands.Instance.DoWasteToWaste(0, -1, -1, false, TaskVariables.VarTypes.e_Wash);

                            }
                            else
                            {
                                returnCode = EmptyToolToWaste_WithTipRinse(tv, null, -1);
                            }
                        }
                        else if (WashWaste.CurrentRack.IsType("TUBE"))
                        {
                            returnCode = EmptyToolToTube(tv, null, WashWaste, -1001, -1, tv.WashDispenseFlowrate, tv.WashDispensePause);
                        }
                        else if (WashWaste.CurrentRack.IsType(SMPORT.GetNeedlePorts() + SMPORT.GetLuerPorts()))
                        {
                            returnCode = EmptyToolToPort(tv, null, WashWaste, tv.DispensePos, tv.WashDispenseFlowrate, tv.WashDispensePause);
                        }
                        if (returnCode != CompletionCode.CMD_SUCCESS) return returnCode;
                    }
                }
                // A pre-rinse runs only when PreRinseTime is positive and the tool's wash type is
                // not Never.
                if (tv.PreRinseTime > 0 && ActiveTool.WashType != EnumWashType.Never)
                {
                    LH_Luer.Instance.ManageWashAndPrimeSubTool(null);
                    WashCommands.Instance.Rinse(tv.PreRinseTime);
                }

                // either wash in wash station using solvent or main wash
                if (tv.WashMethod.ToUpper() == "WASH STATION" || (tv.WashMethod == "" && WashInWashStation && !AspirateFromGroupDispenseToWashStation))
                {
                    LH_Luer.Instance.ManageWashAndPrimeSubTool(null);
                    WashCommand_WashStation(tv.WashVolume, tv.WashAspirateFlowrate, tv.WashDispenseFlowrate, tv.WashCycles, tv.WashAspiratePause, tv.WashDispensePause);
                }
                else if (tv.WashMethod.ToUpper() == "RINSE NEEDLE")
                {
                    LH_Luer.Instance.ManageWashAndPrimeSubTool(null);
                    RinseCommand(tv.RinseTime, true);
                }
                else
                {
                    description = WashCommands.Instance.CreateStatusDescription(tv, washSource, washWaste);
                    // When the source and waste are the same deck object and the wash is not in
                    // the station, the tool connects once to that port or tube and DoWashCycles
                    // runs every cycle there.
                    if (!WashInWashStation && washSource.CurrentDeckObj == washWaste.CurrentDeckObj)
                    {
                        //if same tube is both washsource and washwaste, it is assumed that it is SingleWash from within a tube
                        LH_Luer.Instance.ManageWashAndPrimeSubTool(washSource);
                        WashCommands.Instance.SetWashTubeTopAndDeadVolume(washSource);

                        if (washSource.IsType(SMPORT.GetNeedlePorts() + "LTUBE"))
                        {
                            returnCode = WashCommands.Instance.ConnectToWashPort(1, true, TaskVariables.VarTypes.e_WashSource);
                        }
                        else if (washSource.IsType("TUBE"))
                        {
                            returnCode = WashCommands.Instance.ConnectToWashTube(1, true, TaskVariables.VarTypes.e_WashSource);
                        }
                        WashCommands.Instance.DoWashCycles(tv, false, description);
                    }
                    else
                    {
                        // Otherwise each cycle aspirates tv.WashVolume from an input port or tube
                        // and dispenses it to the wash station, an output port or a tube. An
                        // incompatible group type on either side throws, which the catch wraps as
                        // a Tool Wash error.
                        for (int i = 0; i < tv.WashCycles; i++)
                        {
                            #region AspirateFromWashSource
                            /* safe ourself in case the widget does not override the tves of tv */
                            float vo = tv.WashVolume;
                            Graphic(EnumGraphicCommandID.WFStatusString, new string[] { string.Format("{0} ({1} of {2} washes)", description, i + 1, tv.WashCycles) });

                            LH_Luer.Instance.ManageWashAndPrimeSubTool(washSource);
                            WashCommands.Instance.SetWashTubeTopAndDeadVolume(washSource);

                            if (washSource.IsType(SMPORT.GetAllInputPorts()))
                            {
                                returnCode = WashCommands.Instance.GotoPortAndAspirateWash(srcHolderIndex, true, vo, TaskVariables.VarTypes.e_WashSource);
                                ActiveTool.PrevUsed_Group = washSource.GroupIndex;
                            }
                            else if (washSource.IsType("TUBE"))
                            {
                                returnCode = WashCommands.Instance.GotoTubeAndAspirateWash(srcHolderIndex, true, vo, TaskVariables.VarTypes.e_WashSource);
                                ActiveTool.PrevUsed_Group = washSource.GroupIndex;
                            }
                            else throw new Exception("The Wash Source group type is not compatible with the Wash Procedure.");
                            #endregion

                            #region DispenseToWashOutput

                            LH_Luer.Instance.ManageWashAndPrimeSubTool(washWaste);
                            if (WashInWashStation && AspirateFromGroupDispenseToWashStation)
                            {
                                returnCode = WashCommands.Instance.DoWasteToWaste(0, -1, vo, false, TaskVariables.VarTypes.e_Wash);
                            }
                            else if (washWaste.IsType(SMPORT.GetAllOutputPorts()))
                            {
                                WashCommands.Instance.GotoPortAndDispenseWash(true, vo, TaskVariables.VarTypes.e_Wash);
                            }
                            else if (washWaste.IsType("TUBE"))
                            {
                                WashCommands.Instance.GotoTubeAndDispenseWash(true, vo, TaskVariables.VarTypes.e_Wash);
                            }
                            else throw new Exception("The Wash Output (Waste) group type is not compatible with the Wash Procedure.");
                            #endregion
                        }

                        // if only 1 isolated vail in group - workflow of tv.syringe mix
                        if (!WashInWashStation && washSource.IsType("TUBE") && washWaste.IsType("TUBE"))
                        {
                            WashCommands.Instance.DoPiercerWashInTube();
                        }
                    }
                }
                // The washed state and the final needle extraction come only after every branch
                // above has finished without throwing.
                WashCommands.Instance.SetWashedState(EnumWashState.FullyWashed);
                // at the end!
                ToolCommands.Instance.ExtractNeedle(); 
                return CompletionCode.CMD_SUCCESS;
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message);
                throw new Exception(string.Format("[PROCEDURE:] {0}|{1}", "Tool Wash", ex.Message));
            }
        }


        #endregion

        #region local command methods

        /// <summary>
        /// Wash command, wash the current tool in the Wash Station
        /// </summary>
        /// <param name="washVolume"></param>
        /// <param name="washAspirateFlowrate"></param>
        /// <param name="washDispenseFlowrate"></param>
        /// <param name="washCycles"></param>
        /// <param name="washAspiratePause"></param>
        /// <param name="washDispensePause"></param>
        /// <returns></returns>
        private CompletionCode WashCommand_WashStation(float washVolume, float washAspirateFlowrate, float washDispenseFlowrate, int washCycles, float washAspiratePause, float washDispensePause)
        {
            float retractFootZ = 0;
            float retractFootF = 0;
            float retractFootG = 0;

            OnExecuting();

            try
            {
                // A tool class whose wash type is Never returns ERR_COMMAND_ARGUMENT after
                // reporting an error. Outside Simulation and SimulationLevel2 the method returns
                // success. OnExecuted still runs in both cases.
                if (ActiveTool.ToolClass.WashType == EnumWashType.Never)
                {
                    Error(string.Format("Rinse not allowed on tool '{0}'", ActiveTool.Name_SafeGet()));
                    return CompletionCode.ERR_COMMAND_ARGUMENT;
                }
                if (ProcessMode != EnumProcessMode.Simulation && ProcessMode != EnumProcessMode.SimulationLevel2)
                {
                    return CompletionCode.CMD_SUCCESS;
                }

                CanPauseAfterThis(Status.Sys_Mode.AFTER_WASH);

                ToolCommands.Instance.ExtractNeedle();
                CanPauseAfterThis(Status.Sys_Mode.WASH);

                // The foot-to-safety and front-of-wash moves are skipped when the tool already
                // sits at MixObject or MixSPEePosition.
                if (ActiveTool_DeckPos != (int)DeckObjectPos.MixObject &&  ActiveTool_DeckPos != (int)DeckObjectPos.MixSPEePosition)
                    ToolCommands.Instance.MoveFootToSafety();
                TheSampler.WashPumpTimer(0, 0, 0, ProcessMode == EnumProcessMode.SimulationLevel1);

                if (ActiveTool_DeckPos != (int)DeckObjectPos.MixObject && ActiveTool_DeckPos != (int)DeckObjectPos.MixSPEePosition)
                    ToolCommands.Instance.MoveToolToFrontOfWash();

                // Z, F and G are remembered after reaching the front of the wash, and are restored
                // when a piercer wash runs with no dry step.
                retractFootZ = TheSampler.mm_Z;
                retractFootF = TheSampler.mm_F;
                retractFootG = TheSampler.mm_G;

                //If there is residual solutions in the tool, dispense it in the waste at X stepper after tool move towards the washstation			
                if (ActiveTool.ToolVolume > 0)
                {
                    WashCommands.Instance.EmptyTool_Wash(false, -1);
                }

                // The tool goes into the wash with a needle depth of mm_G - ActiveTopOfNeedle() -
                // 1, and the deck position becomes MixObject once the pump is started.
                ToolCommands.Instance.MoveToolToWash(true, TheSampler.mm_G - ActiveTopOfNeedle() - 1, false);
                TheSampler.WashPump(ActiveTool, -1, -1, -1000, ProcessMode == EnumProcessMode.SimulationLevel1, false);
                ActiveTool_DeckPos = (int)DeckObjectPos.MixObject;
                // With a RINSE NEEDLE method the plunger only pauses for RinseTime and the tool is
                // marked Primed; otherwise washCycles aspirate and dispense cycles run at the
                // station.
                if (taskVariables.WashMethod == "RINSE NEEDLE")
                {
                    PlungerPause(taskVariables.RinseTime);
                    WashCommands.Instance.SetWashedState(EnumWashState.Primed);
                }
                else
                {
                    for (int i = 0; i < washCycles; i++)
                    {
                        Graphic(EnumGraphicCommandID.WFStatusString, new string[] { string.Format("Washing tool with {0} uL at the Wash Station ({1} of {2} washes)", washVolume, i + 1, washCycles) });
                        WashCommands.Instance.WashAspDisp(washVolume, washAspirateFlowrate, washDispenseFlowrate, washAspiratePause, washDispensePause);
                    }
                    if (taskVariables.PiercerWash && taskVariables.PiercerWashVolume > 0)
                    {
                        TheSampler.WashPump(ActiveTool, -1, -1, -1000, ProcessMode == EnumProcessMode.SimulationLevel1, false);
                        float distToRetract = Math.Abs(TheSampler.mm_F - TheSampler.mm_G - 2);    // 2 is to account needle later extention 
                        ToolCommands.Instance.MoveFeet(Set_feet.Z, distToRetract, Speed.FZ);
                        float totalPiercerLength = SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue;
                        const float upperAdditionalWasteLength = 5;
                        const float lowerAdditionalWasteLength = 5;
                        // ntop is the absolute distance from G to the tip less 10: with a tip of
                        // 60 and mm_G 30 it is |60 - 10 - 30| = 20. piercerTipOfNeedle adds the
                        // Total_PiercerLength setting plus 2 to the tip.
                        float ntop = Math.Abs(ActiveTipOfNeedle() - upperAdditionalWasteLength - lowerAdditionalWasteLength - TheSampler.mm_G);
                        float piercerTipOfNeedle = ActiveTipOfNeedle() + totalPiercerLength + 2;
                        float nbottom = Math.Abs(TheSampler.mm_G - piercerTipOfNeedle);
                        float mIntermediate = ntop;
                        float stepMax = ActiveTool.ToolClass.MaxVolume;
                        float stepMin = 0;
                        float wholeWashVol_remaining = taskVariables.PiercerWashVolume;
                        const int minWashes = 0;
                        int washCount = taskVariables.PiercerWashCycles - 1;
                        // Each piercer wash is split into passes of at most MaxVolume. With
                        // PiercerWashVolume 2500 and MaxVolume 1000 there are 3 passes of 1000,
                        // 1000 and 500.
                        int numPasses = (int)Math.Ceiling(taskVariables.PiercerWashVolume / ActiveTool.ToolClass.MaxVolume);

                        // Do Piercer wahs as much as used defined 
                        for (int washesCounter = minWashes; washesCounter <= washCount; washesCounter++)
                        {
                            Graphic(EnumGraphicCommandID.WFStatusString, new string[] { string.Format("Washing piercer with {0} uL at the Wash Station ({1} of {2} washes)", taskVariables.PiercerWashVolume, washesCounter + 1, washCount + 1) });

                            wholeWashVol_remaining = taskVariables.PiercerWashVolume;
                            for (int splitWashesCount = 1; splitWashesCount <= numPasses; splitWashesCount++)
                            {
                                if (wholeWashVol_remaining > stepMax)
                                {
                                    stepMin = stepMax;

                                }
                                else
                                {
                                    stepMin = wholeWashVol_remaining;
                                }
                                wholeWashVol_remaining -= stepMin;

                                AspirateCommands.Instance.Aspirate(AspDispType.ToPiercerWash, null, stepMin, 0, washAspirateFlowrate, 0, 0, true, true, 0);
                                ToolCommands.Instance.MoveFeet(Set_feet.Tip, mIntermediate, Speed.FZ);
                                DispenseCommands.Instance.Dispense(AspDispType.ToPiercerWash, null, stepMin, washDispenseFlowrate, 0, 1, true, true, false, 0);

                                // go back to last piercer wash position if num of passes is greater than 1
                                if (washesCounter != washCount || splitWashesCount != numPasses)
                                {
                                    float backToPosZ = Math.Abs(TheSampler.mm_G - piercerTipOfNeedle);
                                    ToolCommands.Instance.MoveFeet(Set_feet.Mix, mIntermediate, Speed.FZ);
                                }
                            }
                        }

                        // dry the piercer
                        if (taskVariables.PiercerDryVolume > 0)
                        {
                            Graphic(EnumGraphicCommandID.WFStatusString, new string[] { string.Format("Drying piercer with {0} uL", taskVariables.PiercerDryVolume) });

                            float backToPosZ = Math.Abs(TheSampler.mm_G - piercerTipOfNeedle);
                            // Dry passes use the tool class's DefaultDispenseFlowrate High value.
                            // The retract distance is |G - |tip - piercer length - 5||: with a tip
                            // of 60, a piercer length of 20 and mm_G 30, it is |30 - 35| = 5.
                            int numPassesDrywash = (int)Math.Ceiling(taskVariables.PiercerDryVolume / ActiveTool.ToolClass.MaxVolume);
                            const int distToDry = 5;
                            float dryfingerFlowRate = System.Convert.ToSingle(ActiveTool.ToolClass.GetParameter("DefaultDispenseFlowrate").High);
                            float distToRetractDry = Math.Abs(ActiveTipOfNeedle() - totalPiercerLength - distToDry);  //moving feet relative to ActiveTipofNeedle()
                            distToRetractDry = Math.Abs(TheSampler.mm_G - distToRetractDry);
                            wholeWashVol_remaining = taskVariables.PiercerDryVolume;
                            for (int drypassesCounter = 1; drypassesCounter <= numPassesDrywash; drypassesCounter++)
                            {
                                if (wholeWashVol_remaining > stepMax)
                                {
                                    stepMin = stepMax;
                                }
                                else
                                {
                                    stepMin = wholeWashVol_remaining;
                                }
                                wholeWashVol_remaining -= stepMin;


                                // Each dry pass sends Z to 15, shifts F and G by minus the retract
                                // distance, aspirates, shifts them back by the same amount, and
                                // dispenses. After the last pass the feet go to the Mix position
                                // 18, then Z is reduced by 15 and F increased by 15.
                                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, 15, Speed.Z, TheSampler.mm_F - distToRetractDry, Speed.F,
                                    -1, TheSampler.mm_G - distToRetractDry, Speed.G, -1, Dont_Set, Dont_Set, -1, Dont_Set, Dont_Set, -1, Dont_Set, 0, Dont_Set, 0);
                                AspirateCommands.Instance.Aspirate(AspDispType.ToPiercerDry, null, stepMin, 0, dryfingerFlowRate, 0, 0, true, true, 0);
                                MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, Dont_Set, TheSampler.mm_F + distToRetractDry, Speed.F,
                                    -1, TheSampler.mm_G + distToRetractDry, Speed.G, -1, Dont_Set, Dont_Set, -1, Dont_Set, Dont_Set, -1, Dont_Set, 0, Dont_Set, 0);
                                DispenseCommands.Instance.Dispense(AspDispType.ToPiercerDry, null, stepMin, dryfingerFlowRate, 0, 1, true, true, false, 0);
                                if (drypassesCounter == numPassesDrywash)
                                {
                                    ToolCommands.Instance.MoveFeet(Set_feet.Mix, 18, Speed.Z);
                                    MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, TheSampler.mm_Z - 15, Speed.Z, TheSampler.mm_F + 15, Speed.Z, -1,
                                        Dont_Set, Dont_Set, -1, Dont_Set, Dont_Set, -1, Dont_Set, Dont_Set, -1, Dont_Set, 0, Dont_Set, 0);
                                }
                            }
                        }
                        else
                        {
                            // With no dry volume, the tool is marked FullyWashed, Z, F and G
                            // return to the values remembered before the wash, and the foot is
                            // moved to safety.
                            WashCommands.Instance.SetWashedState(EnumWashState.FullyWashed);
                            MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, Dont_Set, Dont_Set, retractFootZ, Speed.FZ, retractFootF, Speed.FZ * 0.5f,
                                -1, retractFootG, Speed.G * 0.5f, -1, Dont_Set, Dont_Set, -1, Dont_Set, Dont_Set, -1, Dont_Set, 0, Dont_Set, 0);
                            ToolCommands.Instance.MoveFootToSafety();
                        }
                    }
                    else
                    {
                        ToolCommands.Instance.ExtractNeedle(false, false);
                        WashCommands.Instance.SetWashedState(EnumWashState.FullyWashed);
                    }
                }

                // The final move lines Z up with the up-mode foot: with mm_F 40, fp.fPos 30 and
                // mm_Z 5, zParkPos is 5 + 10 = 15. A negative result is adjusted through
                // F_INIT.Z_Adjust_2 before Y goes to 0.
                TheSampler.WashPumps_AutoShutdown(ActiveTool, ProcessMode == EnumProcessMode.SimulationLevel1);
                daltaRa.Common.ToolData.FootPositions fp = new daltaRa.Common.ToolData.FootPositions();
                fp = GetFootPositions(Common.EnumFootPosition.up);
                float zAdjust = TheSampler.mm_F - fp.fPos;
                float zParkPos = TheSampler.mm_Z + zAdjust;

                if (zParkPos < 0)
                    AppGlobals.F_INIT.Z_Adjust_2(Calibration.Instance.F_Init_um, ref zParkPos);

                // Final Move
                CompletionCode zReturnCode = MoveCommands.Instance.MultiMove(Dont_Set, Dont_Set, 0, Speed.Y, zParkPos, Speed.Z, fp.fPos, Speed.Z, -1, fp.gPos, Speed.Z, -1, Dont_Set, Dont_Set, -1, Dont_Set, Dont_Set, -1, Dont_Set, 0, Dont_Set, 0);
                fp = null;

                // The foot-to-safety move is skipped only for an LH_SPEedMetal_Syringe with the
                // aspirate sub-tool class "0702". The method returns the final MultiMove's
                // completion code.
                if (!(ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.LH_SPEedMetal_Syringe && SubToolClassID_ASPIRATE == "0702"))
                    ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.up);

                ActiveTool_DeckPos = (int)DeckObjectPos.Undefined;
                CanPauseAfterThis(Status.Sys_Mode.AFTER_WASH);
                return zReturnCode;
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message);

                SysDebug.WriteDebugInfo("Tool Wash in Wash Station failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "Error while trying to wash the tool in the Wash Station."));

            }
            finally
            {
                OnExecuted();
            }
        }

        /// <summary>
        /// Rinse command, wash the tool without solution
        /// </summary>
        /// <returns></returns>
        public CompletionCode RinseCommand(float seconds, bool withMoveToWash)
        {
            CompletionCode returnCode = CompletionCode.CMD_SUCCESS;
            // Zero seconds returns before any description. Outside Simulation and SimulationLevel2
            // only the description is written.
            if (seconds == 0) return returnCode;

            Description(string.Format("Rinse tool for {0} Secs", seconds));
            if (ProcessMode != EnumProcessMode.Simulation && ProcessMode != EnumProcessMode.SimulationLevel2)
            {
                return returnCode;
            }
            WF_RUN_TIME.eStopWatch sw = null;

            string workflowProcedureBackup = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "Rinse Tool";

            OnExecuting();

            try
            {
                // Tools whose class wash type is Never get an error and ERR_COMMAND_ARGUMENT. The
                // finally block still restores the saved TaskProcedure text.
                if (ActiveTool.ToolClass.WashType == EnumWashType.Never)
                {
                    Error(string.Format("Rinse not allowed on tool '{0}'", ActiveTool.Name_SafeGet()));
                    return CompletionCode.ERR_COMMAND_ARGUMENT;
                }

                // When the tool must move to the wash, it first goes to the front of the wash
                // unless it is already at a mix position, and it extracts the needle when it is at
                // MixSPEePosition.
                if (withMoveToWash)
                {
                    if (ActiveTool_DeckPos != (int)DeckObjectPos.MixObject && ActiveTool_DeckPos != (int)DeckObjectPos.MixSPEePosition)
                        ToolCommands.Instance.MoveToolToFrontOfWash();
                    if (ActiveTool_DeckPos == (int)DeckObjectPos.MixSPEePosition)     
                        ToolCommands.Instance.ExtractNeedle();        
                    returnCode = ToolCommands.Instance.MoveToolToWash(true, TheSampler.mm_G - ActiveTopOfNeedle() - 1, false);
                    ActiveTool_DeckPos = (int)DeckObjectPos.MixObject;
                }
                TheSampler.WashPump(ActiveTool, -1, -1, -1000, ProcessMode == EnumProcessMode.SimulationLevel1, false);
                PlungerPause(seconds);
                // SimulationLevel2 adds a simulated rinse time. In Simulation, the stopwatch
                // starts only after the pause, so it times the extraction, pump shutdown and moves
                // back to the deck.
                if (ProcessMode == EnumProcessMode.SimulationLevel2)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.SimDur_wf_Rinse, -1000);
                }
                else if (ProcessMode == EnumProcessMode.Simulation)  //  WF_Simulate_TimeMode
                {
                    sw = new WF_RUN_TIME.eStopWatch("RinseCommand()-LH_Syringe", false);
                    sw.Start();
                }
                returnCode = ToolCommands.Instance.ExtractNeedle();

                TheSampler.WashPumps_AutoShutdown(ActiveTool, ProcessMode == EnumProcessMode.SimulationLevel1);

                ToolCommands.Instance.MoveFromWashToDeck();
                returnCode = ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.up);

                WashCommands.Instance.SetWashedState(EnumWashState.Primed);

                if (ProcessMode == EnumProcessMode.Simulation)  //  WF_Simulate_TimeMode
                {
                    // ForceStopInternal's result is kept in m_extraInfo, and the finally block
                    // compares it against the estimate only when it is a double.
                    sw.m_extraInfo = sw.ForceStopInternal(); // Timing while rinsing
                }

                return returnCode;
            }
            catch (Exception ex)
            {
                workflowProcedureBackup = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
                SysDebug.WriteDebugInfo("Rinse procedure failed - " + ex.Message);
                throw new Exception(string.Format("[PROCEDURE:] {0}|{1}", "Rinse Needle", ex.Message));
            }
            finally
            {
                OnExecuted();
                if (ProcessMode == EnumProcessMode.Simulation && sw != null && sw.m_extraInfo is double)  //  WF_Simulate_TimeMode
                {
                    double usebleRunTime = (double)sw.m_extraInfo;
                    sw.Stop(sw.Make_RealVsEstimate_ComparisonString("RinseCommand() in LH_Syringe.cs [Rinse]", (double)WF_RUN_TIME.GetProcessTime(EnumWFRunTime.SimDur_wf_Rinse), usebleRunTime), usebleRunTime);
                }
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = workflowProcedureBackup;
            }
        }

        /// <summary>
        /// Determine syringe step position from input volume
        /// </summary>
        /// <param name="volume"></param>
        /// <param name="tool"></param>
        /// <returns></returns>
        public int AbsoluteStepPosition(float volume, DbTool tool = null)
        {
            try
            {
                if (tool == null)
                {
                    tool = ActiveTool;
                }

                int target;

                // query sampler actual position/
                TheSampler.GetPosition(true);
                // Target steps are the current plunger steps less the steps for the volume, so an
                // aspiration (positive volume) lowers the target and a dispense raises it. If
                // ConvertVolumeToSteps(100) gave 2000 at 10000 steps, the target would be 8000.
                target = (int)(TheSampler.PositionPSteps - tool.ConvertVolumeToSteps(volume));

                // calc minimum Syringe position.
                int maxTarget = (int)(TheSampler.PlungerHomePos - tool.ConvertVolumeToSteps((float)tool.ToolClass.MaxVolume) * 1.1);

                //Ensure that dispense or aspirate steps are in range, otherwise process still goes on.
                if (target > (int)tool.PlungerHome && volume < 0)
                {
                    Error(string.Format("A {0} µL dispense is greater than the current volume in the tool ", volume));
                    target = (int)tool.PlungerHome;
                }

                if (target < maxTarget && volume > 0)
                {
                    Error(string.Format("A {0} µL aspiration volume will exceed the maximum tool volume of {1} µL", volume, tool.ToolClass.MaxVolume));
                    target = maxTarget;
                }

                // limit hardware to maximum travel allowed for syringe.
                // setting maximum volume to 13780
                if (target > 13780)
                {
                    target = 13780;
                }

                if (target < 0)
                {
                    target = 0;
                }


                return target;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Absolute Step Position command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]LH Absolute Step Position Command failed"));
            }
        }

        public daltaRa.Common.ToolData.FootPositions GetFootPositions(daltaRa.Common.EnumFootPosition footMode = daltaRa.Common.EnumFootPosition.NotAssigned, float rotationPos = -1, DbTool tool = null)
        {
            try
            {
                daltaRa.Common.ToolData.FootPositions FootPositions = new daltaRa.Common.ToolData.FootPositions();
                // With no tool passed and no current tool, the present axis positions are returned
                // with a gOffset of the foot thickness plus SafeNeedleRecess, ignoring DontRecess.
                if (tool == null) tool = CurrentTool();
                if (tool == null)
                {
                    FootPositions.fPos = TheSampler.mm_F;
                    FootPositions.gPos = TheSampler.mm_G;
                    FootPositions.rPos = TheSampler.mm_R;
                    FootPositions.zPos = TheSampler.mm_ZSet;
                    FootPositions.gOffset = ActualFeetThickness() + SafeNeedleRecess;
                    return FootPositions;
                }

                float safeNeedleRecess = SafeNeedleRecess;
                if (DontRecess) safeNeedleRecess = 0;

                // Only the up mode fills in positions. Any other mode returns a fresh
                // FootPositions with its default values. A rotationPos of -1 means
                // m_Foot_Aligned_R.
                if (footMode == daltaRa.Common.EnumFootPosition.up)
                {
                    if
                    (rotationPos == -1)
                    {
                        rotationPos = m_Foot_Aligned_R;
                    }

                    float totalPiercerLength = SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue;
                    // Tools shorter in total than defaultToolLength keep G at 0. Otherwise G sits
                    // below the needle tip by the piercer length plus Needle_Piercer_Extend. The
                    // tip height comes from the parameterless ActiveTipOfNeedle(), while the
                    // length check uses the tool argument.
                    if ((tool.ToolClass.ToolLength + tool.ToolClass.NeedleLength) < defaultToolLength)
                    {
                        FootPositions.gPos = 0;
                    }
                    else
                    {
                        FootPositions.gPos = ActiveTipOfNeedle() - totalPiercerLength - Needle_Piercer_Extend;
                    }
                    // Calculate the negative of this to be +ve
                    float needleOffset_tot = 0;
                    if ( Needle_Piercer_Extend < 0)
                    {
                        needleOffset_tot = Math.Abs(Needle_Piercer_Extend);
                    }

                    // A negative extend is added back as a positive offset. With a tip of 60, a
                    // piercer length of 20, an extend of -3, a thickness of 5 and a recess of 1:
                    // gPos = 43, fPos = 60 + 3 - 5 + 1 = 59, and gOffset = 16.
                    FootPositions.fPos = ActiveTipOfNeedle() + needleOffset_tot - ActualFeetThickness() + safeNeedleRecess;

                    FootPositions.gOffset = FootPositions.fPos - FootPositions.gPos;

                    FootPositions.rPos = rotationPos;
                }

                return FootPositions;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Get Foot Position command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]LH Get Foot Position Command failed"));
            }
        }
        #endregion

    }
}
