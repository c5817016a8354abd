/*
 * Recovers the sampler and its engaged tool after a stopped workflow, a crash, a bumper hit or a
 * step loss, through one lazily created instance. The recovery methods read the stored
 * "ActiveInfo_" settings (tool serial, park position, piercer and needle insert lengths) to learn
 * which tool was engaged and where. They then extract the needle, empty or wash the tool, park it
 * and lock the system. DoCrashRecovery hands over to DoRecovery when the sampler is already
 * initialised, and first sets AppGlobals.stoppedFromScan, which DoRecovery requires. When an
 * automatic path cannot finish, ResetDB clears the engaged-tool settings so the tool can be
 * released by hand, and can block on a dialog until the user answers OK.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;

using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using TelroLix.Core;


namespace daltaRa.Commands
{
    /// <summary>
    /// Recovery state such as ActiveTool, ProcessMode and the insert lengths is not declared here;
    /// it comes from inherited members, and the Mode and AppGlobals flags are shared with the rest
    /// of the program.
    /// </summary>
    public class SysRecovery : CommandBase, IDisposable
    {
        //Singleton
        private static SysRecovery m_instance;
        public SysRecovery()
        {
            
        }
        /// <summary>
        /// Implementation of singleton pattern
        /// </summary>
        public static SysRecovery Instance
        {
            // Synchronized on a static accessor locks on the type, so concurrent first reads still
            // create a single instance. Every read, not only the first, also sets
            // AppGlobals.MyActiveCommand to "SysRecovery".
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new SysRecovery();
                }
                AppGlobals.MyActiveCommand = "SysRecovery";
                return m_instance;
            }

            // The assigned value is ignored: any assignment disposes the current instance and
            // clears it, so the next read of Instance builds a new one.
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
        /// Returns true only when control reaches the end; every early exit goes through
        /// PrepareForManualRecovery, which returns false. parkSyringe gates extracting, emptying
        /// and parking the tool, and parkSystem gates the final lock.
        /// </summary>
        public bool DoBasicRecoveryFromStoppedWorkflow(bool parkSyringe, bool parkSystem)
        {
            SetActiveToolFromDB();
            // The tool is found by the serial number stored in settings; theTool is null when no
            // tool matches, which skips the whole park block below.
            var theTool = SysData.UofW.Tools.GetSingle(SysData.UofW.Settings.GetSingle("ActiveInfo_ToolSerialNo").Value);


            // A negative stored park position is replaced further down by the tool's own
            // ParkPosition.
            int toolParkPos = SysData.UofW.Settings.GetSingle("ActiveInfo_ToolParkPos").IntegerValue;
            try
            {
                // A null reply to the probe command starts a reconnect, and a negative Connect
                // result counts as failure. Both that failure and any exception pass haveComms as
                // false, so the wash pump is not driven over a dead link.
                if (daltaRaSampler.Instance.SendConnect_Command("U") == null)
                {
                    if (daltaRaSampler.Instance.Connect(true) < 0)
                        return PrepareForManualRecovery(theTool, false);
                }
            }
            catch
            {
                return PrepareForManualRecovery(theTool, false);
            }

            // Checked again after the probe, because a reconnect can return without error and
            // still leave the sampler disconnected.
            if (!daltaRaSampler.Instance.IsConnected)
                return PrepareForManualRecovery(theTool, false);

            if (parkSyringe)
            {
                if (ActiveTool != null)
                {
                    // Only PiercerWithNeedle, Piercer and SPEed tools go on to automatic parking;
                    // Holder and every other type go straight to manual recovery.
                    switch (ActiveTool.ToolClass.ToolType)
                    {
                        case ToolData.EnumToolType.PiercerWithNeedle:
                        case ToolData.EnumToolType.Piercer:
                        case ToolData.EnumToolType.SPEed:
                            break;
                        case ToolData.EnumToolType.Holder:
                            return PrepareForManualRecovery(theTool);
                        default:
                            return PrepareForManualRecovery(theTool);
                    }
                }

                // When ActiveTool is null the type check above is skipped, but the stored tool is
                // still extracted and parked if one is found.
                if (theTool != null)
                {
                    if (toolParkPos < 0)
                        toolParkPos = theTool.ParkPosition;
                    // Example: a stored park position of -1 with a tool ParkPosition of 3 gives 3,
                    // and parking goes ahead. A result of 0, or an empty serial number, skips
                    // extraction and parking.
                    if (theTool.SerialNo != string.Empty && toolParkPos > 0)
                    {
                        try
                        {
                            eVal pi = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_PiercerInsert").Value));
                            pi.ToFloat();
                        }
                        catch (Exception ex)
                        {
                            Common.SysDebug.WriteException("DoBasicRecoveryFromStoppedWorkflow() Exception A:\n" + ex.Message);

                            eVal pi = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_PiercerInsert").Value));
                            pi.ToFloat();
                        }

                        try
                        {
                            eVal ni = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_NeedleInsert").Value));
                            ni.ToFloat();
                        }
                        catch (Exception ex)
                        {
                            Common.SysDebug.WriteException("DoBasicRecoveryFromStoppedWorkflow() Exception B:\n" + ex.Message);

                            eVal ni = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_NeedleInsert").Value));
                            ni.ToFloat();
                        }

                        // The needle is extracted before any emptying wash or park move is issued.
                        ToolCommands.Instance.ExtractNeedle(false, enumMoveBackToSafety.moveAfterPierce.Yes);
                        // The emptying wash runs only when the stored tool volume is above zero; a
                        // tool recorded as empty goes straight to parking.
                        if (theTool.ToolVolume > (float)0.00)
                        {
                            try
                            {
                                try
                                {
                                    eVal fr = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispenseFlowrate", false).Value);

                                    fr.ToFloat();
                                }
                                catch (Exception ex)
                                {
                                    Common.SysDebug.WriteException("DoBasicRecoveryFromStoppedWorkflow() Exception C:\n" + ex.Message);

                                    eVal fr = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispenseFlowrate", false).Value);

                                    fr.ToFloat();
                                }

                                try
                                {
                                    eVal tp = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispensePause", false).Value);
                                    tp.ToFloat();
                                }
                                catch (Exception ex)
                                {
                                    Common.SysDebug.WriteException("DoBasicRecoveryFromStoppedWorkflow() Exception D:\n" + ex.Message);

                                    eVal tp = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispensePause", false).Value);
                                    tp.ToFloat();
                                }

                                // A non-success result from the emptying wash, like an exception
                                // from any step in this block, ends in manual recovery.
                                CompletionCode cc = WashCommands.Instance.EmptyTool_Wash(); 
                                if (cc != CompletionCode.Success)
                                {
                                    return PrepareForManualRecovery(theTool);
                                }

                            }
                            catch
                            {
                                return PrepareForManualRecovery(theTool);
                            }
                        }
                        // Parks on the wash source when either a wash source or a wash waste is
                        // set.
                        bool parkOnSource = (WashSource != null || WashWaste != null);
                        var res2 = ToolManager.Instance.ParkController(parkOnSource);
                        // preRunState goes back to IDLE before the park result is checked, so it
                        // is IDLE even when parking failed.
                        Status.preRunState = Status.enumPreRunState.preRunState_IDLE;
                        if (res2 != CompletionCode.Success)
                        {
                            return PrepareForManualRecovery(theTool);
                        }
                    }
                }
            }

            // Reached whether or not parkSyringe was set. The last argument is true only in batch
            // mode.
            daltaRaSampler.Instance.WashPumpTimer(-1000, -1000, -1000, ProcessMode == EnumProcessMode.BATCH_MODE);
            if (parkSystem)
            {
                LockCommands.Instance.LockSystem();
            }
            return true;
        }
        /// <summary>
        /// Returns false on every path, including when the cleanup itself throws, so callers can
        /// return its result directly. ResetDB is called without its dialog here.
        /// </summary>
        private bool PrepareForManualRecovery(DbTool tool, bool haveComms = true)
        {
            try
            {
                if (haveComms)
                {
                    // Skipped when the caller has lost the connection to the sampler.
                    daltaRaSampler.Instance.WashPumpTimer(-1000, -1000, -1000, ProcessMode == EnumProcessMode.BATCH_MODE);
                }
                if (tool != null)
                {
                    ResetDB(tool,false);
                }
            }
            catch
            {
                return false;
            }

            return false;
        }

        /// <summary>
        /// Returns true without doing anything unless AppGlobals.stoppedFromScan is set. Otherwise
        /// it returns true only when it reaches the final lock; a swallowed exception or the Holder
        /// case gives false. The finally block clears the flag, so a second call does nothing until
        /// the flag is set again.
        /// </summary>
        public bool DoRecovery(string recoveryMsg = "")
        {
            bool fres = false;
            if (!AppGlobals.stoppedFromScan)
                return true;
            try
            {
                // Set inside the try so that the finally block clears it on every exit, including
                // the early returns below.
                Mode.Recovery = true;

                // This is an exact match on the whole message, unlike the Contains checks further
                // down; any other wording falls through to full recovery.
                if (recoveryMsg == "[ABORTED:] User cancelled Bumper/Obstruction clearance message after starting a workflow.")
                    return true;
                if (recoveryMsg == AppGlobals.COMMS_INTERRUPTED_MSG)
                    return true;

                SetActiveToolFromDB();
                Paused = false;

                // A forced SPEed deck position with no active tool needs no axis moves or parking,
                // only the lock.
                if (ActiveTool_DeckPos == (int)eDeckPositions.forcedSPEed && ActiveTool == null)
                {
                    LockCommands.Instance.LockSystem();

                    return true;
                }

                // The axis moves below are skipped when recoveryMsg or Msg.dialogMessage matches
                // any of these stop reasons. Note that two of the checks read the dialog text
                // rather than recoveryMsg.
                if (!recoveryMsg.Contains("Possible needle blockage") &&
                        !recoveryMsg.Contains(AppGlobals.BARCODE_DILEMA_MSG[0]) &&
                                !Msg.dialogMessage.Contains("STOPPED") &&
                                    !recoveryMsg.Contains("[ABORTED:]") &&
                                        !Msg.dialogMessage.Contains("SCAN.ABORTED") &&
                                            !recoveryMsg.Contains("An unexpected height has been reported for this rack.") &&
                                                !recoveryMsg.Contains("Failed to detect any tubes in deck group"))
                {
                    // A sub-tool deck position with no sub-tool class uses the recovery-mode
                    // needle extraction instead of the axis sequence.
                    if (ActiveTool_DeckPos == (int)eDeckPositions.subTool && ActiveSubToolClass == null)
                    {
                        ToolCommands.Instance.ExtractNeedle_RecoveryMode(false, enumMoveBackToSafety.moveAfterPierce.Yes, false);
                    }
                    else
                    {
                        if (ActiveTool_DeckPos != (int)eDeckPositions.forcedSPEed && ActiveTool == null)
                        {
                            // The Y move is issued only when mm_Y is negative. If the move throws,
                            // the foot axis is initialised instead.
                            if (daltaRaSampler.Instance.mm_Y < 0)
                            {
                                try
                                {
                                    MoveCommands.Instance.MultiMove(
                                        (float)-1000.0, (float)-1000.0, 0,
                                        daltaRa.Common.Speed.Y,
                                        (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, -1,
                                        (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1,
                                        (float)-1000.0, 0, (float)-1000.0, 0, "All", daltaRaSampler.FootMoveMode.Wait);
                                }
                                catch
                                {
                                    daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.FootInit);
                                }

                            }

                            // This is an exact float comparison, so any Z reading other than 5.0,
                            // however close, triggers the move passing 5 at Speed.Z. If that move
                            // throws, the turntable is initialised instead.
                            if (daltaRaSampler.Instance.mm_Z != (float)5.0)
                            {
                                try
                                {
                                    MoveCommands.Instance.MultiMove((float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, 5,
                                        daltaRa.Common.Speed.Z,
                                        (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1,
                                        (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1,
                                        (float)-1000.0, 0, (float)-1000.0, 0, "All", daltaRaSampler.FootMoveMode.Wait);
                                }
                                catch
                                {
                                    daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.TurnTableInit);
                                }

                            }

                            try
                            {
                                // X is initialised before the X move only when the sampler reports
                                // that it is not initialised.
                                if (!daltaRaSampler.Instance.IsInitialized)
                                    daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.XAxisInit);

                                MoveCommands.Instance.MultiMove(0, daltaRa.Common.Speed.X,
                                    (float)-1000.0, (float)-1000.0, 5,
                                    daltaRa.Common.Speed.Z,
                                    (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1,
                                    (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1,
                                    (float)-1000.0, 0, (float)-1000.0, 0, "All", daltaRaSampler.FootMoveMode.Wait);

                            }
                            catch
                            {
                                // If the X move fails, the turntable is initialised first and then
                                // X, in that order.
                                daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.TurnTableInit);

                                daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.XAxisInit);
                            }



                        }
                        else if (ActiveTool == null)
                        {
                            daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.FootInit);
                            daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.TurnTableInit);
                            daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.XAxisInit);
                        }
                    }
                }

                // Looked up again, because the moves above do not touch the settings and this
                // lookup is needed even when they were skipped.
                var theTool = SysData.UofW.Tools.GetSingle(SysData.UofW.Settings.GetSingle("ActiveInfo_ToolSerialNo").Value);


                if (ActiveTool != null)
                {

                    // Cannula joins the piercer and SPEed types that go on to parking. A Holder
                    // stops the pump, clears the stored tool with the dialog shown and returns
                    // false, while the finally block still clears the flags.
                    switch (ActiveTool.ToolClass.ToolType)
                    {
                        case ToolData.EnumToolType.PiercerWithNeedle:
                        case ToolData.EnumToolType.Piercer:
                        case ToolData.EnumToolType.Cannula:
                        case ToolData.EnumToolType.SPEed:
                            break;
                        case ToolData.EnumToolType.Holder:
                            daltaRaSampler.Instance.WashPumpTimer(-1000, -1000, -1000, ProcessMode == EnumProcessMode.BATCH_MODE);
                            ResetDB(theTool);

                            return fres = false;
                        default:
                            break;
                    }
                }

                // The same fallback as in the basic recovery: a negative stored position takes the
                // tool's ParkPosition, and 0 or an empty serial skips extraction and parking.
                int toolParkPos = SysData.UofW.Settings.GetSingle("ActiveInfo_ToolParkPos").IntegerValue;

                if (theTool != null)
                {
                    if (toolParkPos < 0)
                        toolParkPos = theTool.ParkPosition;
                    if (theTool.SerialNo != string.Empty && toolParkPos > 0)
                    {
                        try
                        {
                            eVal pi = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_PiercerInsert").Value));
                            pi.ToFloat();
                        }
                        catch (Exception ex)
                        {
                            Common.SysDebug.WriteException("DoRecovery() Exception A:\n" + ex.Message);

                            eVal pi = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_PiercerInsert").Value));
                            pi.ToFloat();
                        }

                        try
                        {
                            eVal ni = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_NeedleInsert").Value));
                            ni.ToFloat();
                        }
                        catch (Exception ex)
                        {
                            Common.SysDebug.WriteException("DoRecovery() Exception B:\n" + ex.Message);

                            eVal ni = new eVal((SysData.UofW.Settings.GetSingle("ActiveInfo_NeedleInsert").Value));
                            ni.ToFloat();
                        }

                        ToolCommands.Instance.ExtractNeedle(false, enumMoveBackToSafety.moveAfterPierce.Yes);
                        // The emptying wash runs only when the stored volume is positive.
                        if (theTool.ToolVolume > (float)0.00)
                        {
                            try
                            {
                                try
                                {
                                    eVal fr = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispenseFlowrate", false).Value);

                                    fr.ToFloat();
                                }
                                catch (Exception ex)
                                {
                                    Common.SysDebug.WriteException("DoRecovery() Exception C:\n" + ex.Message);

                                    eVal fr = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispenseFlowrate", false).Value);

                                    fr.ToFloat();
                                }

                                try
                                {
                                    eVal tp = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispensePause", false).Value);
                                    tp.ToFloat();
                                }
                                catch (Exception ex)
                                {
                                    Common.SysDebug.WriteException("DoRecovery() Exception D:\n" + ex.Message);

                                    eVal tp = new eVal(ActiveTool.ToolClass.GetParameter("DefaultWashDispensePause", false).Value);
                                    tp.ToFloat();
                                }

                                WashCommands.Instance.EmptyTool_Wash();

                            }
                            catch
                            {
                                // Any exception from the wash block clears the stored tool, shows
                                // the manual-release dialog and returns false, skipping the park
                                // and lock.
                                ResetDB(SysData.UofW.Tools.GetSingle(SysData.UofW.Settings.GetSingle("ActiveInfo_ToolSerialNo").Value));
                                return false;
                            }
                        }
                        // Parks on the wash source when either a wash source or a wash waste is
                        // set.
                        bool parkOnSource = (WashSource != null || WashWaste != null);
                        ToolManager.Instance.ParkController(parkOnSource);
                        Status.preRunState = Status.enumPreRunState.preRunState_IDLE;
                    }
                }

                // fres becomes true only here, after the pump timer and the lock have both run
                // without throwing.
                daltaRaSampler.Instance.WashPumpTimer(-1000, -1000, -1000, ProcessMode == EnumProcessMode.BATCH_MODE);
                LockCommands.Instance.LockSystem();
                fres = true;
            }
            catch
            {
            }
            finally
            {
                // Runs after every exit from the try, including a swallowed exception, so the next
                // call needs stoppedFromScan set again before it does anything.
                AppGlobals.stoppedFromScan = false;
                Common.Mode.Recovery = false;
            }

            return fres;
        }
        /// <summary>
        /// Marks the system as having no engaged tool. It sets both insert lengths to "0", clears
        /// the tool serial number and sets the tool volume to 0, then returns preRunState to IDLE.
        /// With showMsg it posts a dialog and polls every 50 ms until the reply reads "OK",
        /// blocking the calling thread.
        /// </summary>
        private void ResetDB(DbTool tool, bool showMsg = true)
        {
            try
            {
                DbSetting pInsert = SysData.UofW.Settings.GetSingle("ActiveInfo_PiercerInsert");
                DbSetting nInsert = SysData.UofW.Settings.GetSingle("ActiveInfo_NeedleInsert");
                DbSetting toolSN = SysData.UofW.Settings.GetSingle("ActiveInfo_ToolSerialNo");
                pInsert.Value = "0";
                nInsert.Value = "0";
                toolSN.Value = "";
                tool.ToolVolume = 0;
                // Only the settings repository is saved here; the other values are changed on the
                // objects the repository returned.
                SysData.UofW.Settings.SaveChanges();
                Status.preRunState = Status.enumPreRunState.preRunState_IDLE;

                if (showMsg)
                {
                    string msg = "System Recovery failed\nYou will need to perform a manual tool release( Settings->Release Tool )to remove the engaged tool\nIf the tool release fails you will need to shut down the daltaRa software\nand the Sample Preparation Work Station then restart and try the Tool Release again\n,OK";

                    Graphic(EnumGraphicCommandID.ShowMsgDialogQuery, new string[] { msg });
                    do
                    {
                        Thread.Sleep(50);
                    }
                    while (Msg.dialogReply.ToString() != "OK");
                }
            }
            catch
            {
                // If the repository path throws, the same resets are written as direct SQL on a
                // fresh connection. The tool row is matched by serial number through the {0}
                // argument, and the dialog text here asks for a full restart instead.
                System.Data.Common.DbConnection con;

                con = (new daltaRaDatabase()).Open();

                DbDataContext dc = new DbDataContext(con);

                dc.ExecuteCommand("UPDATE Settings SET Value = '' WHERE SettingID = 'ActiveInfo_ToolSerialNo';");
                dc.ExecuteCommand("UPDATE Settings SET Value = 0 WHERE SettingID = 'ActiveInfo_PiercerInsert';");
                dc.ExecuteCommand("UPDATE Settings SET Value = 0 WHERE SettingID = 'ActiveInfo_NeedleInsert';");
                dc.ExecuteCommand("UPDATE Tools SET ToolVolume = 0 WHERE SerialNo = {0};", tool.SerialNo);

                con.Close();

                Status.preRunState = Status.enumPreRunState.preRunState_IDLE;

                if (showMsg)
                {
                    string msg = "System Recovery failed\nThe daltaRa software and Sample Preparation Work Station need to be shut down then restarted\nIf a tool is engaged you will need to perform a manual tool release once restarted,OK";

                    Graphic(EnumGraphicCommandID.ShowMsgDialogQuery, new string[] { msg });
                    do
                    {
                        Thread.Sleep(50);
                    }
                    while (Msg.dialogReply.ToString() != "OK");
                }
            }
        }

        /// <summary>
        /// Rebuilds the engaged-tool state from the stored settings and switches ProcessMode to
        /// crash recovery. When the sampler is already initialised it delegates to DoRecovery.
        /// Otherwise it reconnects, extracts, washes and parks. It returns true only when an active
        /// tool was recovered; every normal exit locks the system and marks the sampler
        /// uninitialised.
        /// </summary>
        public bool DoCrashRecovery()
        {
            bool retVal = false;
            DbSetting ds = new DbSetting();
            var dsr = SysData.UofW.Settings;
            string toolSN = dsr.GetSingle("ActiveInfo_ToolSerialNo").Value;
            int toolParkPos = dsr.GetSingle("ActiveInfo_ToolParkPos").IntegerValue;
            int deckPos = dsr.GetSingle("ActiveInfo_DeckPos").IntegerValue;
            // These stored insert lengths decide below whether the needle must be extracted.
            ActiveInfo_PiercerInsertLength = dsr.GetSingle("ActiveInfo_PiercerInsert").SingleValue;
            ActiveInfo_NeedleInsertLength = dsr.GetSingle("ActiveInfo_NeedleInsert").SingleValue;

            ProcessMode = EnumProcessMode.CRASH_RECOVERY_MODE;
            // ActiveTool is reloaded only when a serial number is stored. Example: a stored park
            // position of 0 or -2 is raised to 1 before it is assigned.
            if (toolSN != string.Empty)
            {
                if (toolParkPos < 1)
                    toolParkPos = 1;
                ActiveTool_ParkPos = toolParkPos;
                ActiveTool = SysData.UofW.Tools.GetSingle(toolSN);
            }

            // If the sampler is already initialised, the recovery after a stop is used instead:
            // the crash stopped the run.
            if (daltaRaSampler.Instance.IsInitialized)
            {
                // DoRecovery returns at once unless this flag is set.
                AppGlobals.stoppedFromScan = true;
                return DoRecovery();
            }


            // Without an active tool no motion is attempted, and the method falls through to lock,
            // mark uninitialised and return false.
            if (ActiveTool != null)
            {
                Common.Mode.CrashRecovery = true;

                daltaRaSampler.Instance.Connect(false);
                Calibration.Instance.LoadCalibData(false, false, true);

                // The position is read only after the reconnect and the calibration load, so later
                // moves start from a fresh reading.
                daltaRaSampler.Instance.GetPosition(true);

                // The tool is marked as not washed, so the wash run below treats it as needing a
                // wash.
                ActiveTool.WashState = EnumWashState.wsStatus_NotWashed;
                MoveCommands.Instance.SetPots(13, 13, 8, 20, true);

                // The initialisation state is read again after the reconnect. An uninitialised
                // sampler ends the method with an exception that this method does not catch.
                bool fullInit = daltaRaSampler.Instance.IsInitialized;
                if (fullInit)
                {
                    // Extraction is skipped only when both stored insert lengths are exactly 0.
                    if (ActiveInfo_PiercerInsertLength != 0 || ActiveInfo_NeedleInsertLength != 0)
                    {
                        ToolCommands.Instance.ExtractNeedle(false, enumMoveBackToSafety.moveAfterPierce.Yes);
                    }
                }
                else
                {
                    throw new Exception("System is attempting an unexpected automatic recovery. Please contact Tech Support.");
                }
                WashCommands.Instance.WashDirector(false, null, null);
                if (toolParkPos != -2)
                {
                    // The two true arguments select this park overload with the stored position,
                    // unlike the boolean-only overloads used elsewhere.
                    ToolManager.Instance.ParkController(toolParkPos, true, true);
                }

                if (!fullInit)
                {
                    daltaRaSampler.AxisInit initType = daltaRaSampler.AxisInit.HomeAll;
                    if (daltaRa.Common.Mode.IsDemo)
                    {
                        initType = daltaRaSampler.AxisInit.HomeChassisTT;
                    }
                    else
                        initType = daltaRaSampler.AxisInit.All;
                    daltaRaSampler.Instance.Initialize(initType);
                }
                retVal = true;
            }


            // Runs whether or not a tool was recovered. SetUnInit leaves the sampler marked
            // uninitialised after the lock.
            Common.Mode.CrashRecovery = false;

            LockCommands.Instance.LockSystem();
            daltaRaSampler.Instance.SetUnInit();
            return retVal;
        }
        /// <summary>
        /// Reconnects, reloads calibration and clears the current fault. It then either recovers
        /// the active tool, with an optional park and full initialisation, or only initialises all
        /// axes when there is no tool. Every normal return gives true; the owner argument is not
        /// read.
        /// </summary>
        public bool DoBumperRecovery(Object owner, bool andPark)
        {
            daltaRaSampler.Instance.Connect(false);
            Calibration.Instance.LoadCalibData(false, false, true);

            daltaRaSampler.Instance.ClearCurrentFault(true);

            bool retVal = false;
            if (ActiveTool != null)
            {

                Common.Mode.CrashRecovery = true;

                // Foot rotation is disabled before the needle extraction; InitFromCrash turns it
                // back on as its first step.
                daltaRaSampler.Instance.FootRotateEnable(false);

                // Here the insert lengths are compared with -1, so a stored length of 0 still
                // triggers extraction.
                if (ActiveInfo_PiercerInsertLength != -1 || ActiveInfo_NeedleInsertLength != -1)
                {
                    ToolCommands.Instance.ExtractNeedle(false, enumMoveBackToSafety.moveAfterPierce.Yes);
                }

                InitFromCrash();

                ActiveTool.WashState = EnumWashState.wsStatus_NotWashed;

                WashCommands.Instance.WashDirector(false, null, null);
                if (andPark)
                {
                    // Parks at the inherited ActiveTool_ParkPos, then runs a full axis
                    // initialisation only on this park path.
                    int pos = ActiveTool_ParkPos;
                    ToolManager.Instance.ParkController(pos, true, true);
                    daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.All);
                }
                retVal = true;
            }
            else
            {
                daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.All);
                retVal = true;
            }

            Common.Mode.CrashRecovery = false;
            return retVal;


        }
        /// <summary>
        /// Use the homing codes to perform safe moves.
        /// </summary>
        private void InitFromCrash()
        {
            // Foot rotation is re-enabled before the turntable and foot-rotation homing. The
            // position is refreshed after each step so that the next step starts from a current
            // reading. The order is turntable, foot rotation, the SecretSquirrel move, the foot to
            // safety, the foot, then X.
            daltaRaSampler.Instance.FootRotateEnable(true);
            daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.TurnTableInit);
            daltaRaSampler.Instance.GetPosition(true);
            daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.FootRotFindarm);
            daltaRaSampler.Instance.GetPosition(true);
            daltaRaSampler.Instance.SecretSquirrel((float)-1000.0, (float)-1000.0, (float)-1000.0, 17, 5, 0, (float)-1000.0);
            daltaRaSampler.Instance.GetPosition(true);
            ToolCommands.Instance.MoveFootToSafety();
            daltaRaSampler.Instance.GetPosition(true);
            daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.FootInit);
            daltaRaSampler.Instance.GetPosition(true);
            daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.XAxisInit);
            daltaRaSampler.Instance.GetPosition(true);
            daltaRaSampler.Instance.SecretSquirrel((float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0);
            daltaRaSampler.Instance.GetStatus(true);
        }


        /// <summary>
        /// Returns true only when no fault was read and the last move result was Success. Otherwise
        /// it shows a blocking dialog, parks, stops the pump and locks, and returns false.
        /// </summary>
        public bool RecoverFromSteploss()
        {
            daltaRaSampler.Instance.ClearCurrentFault(true);
            // Extraction is skipped only when both inherited insert lengths are 0.
            if (ActiveInfo_PiercerInsertLength != 0 || ActiveInfo_NeedleInsertLength != 0)
            {
                ToolCommands.Instance.ExtractNeedle(false, enumMoveBackToSafety.moveAfterPierce.Yes);
            }

            CompletionCode res = CompletionCode.Success;
            EnumFailureFault fault = EnumFailureFault.NoFault;

            Mode.Recovery = true;
            // When the multi-move below completes without throwing, its result replaces this one.
            // When it throws, res keeps the MoveToolToWaste result and the sampler fault is read
            // instead.
            res = ToolCommands.Instance.MoveToolToWaste(true, 2, true);
            try
            {
                res = MoveCommands.Instance.MultiMove((float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, (float)-1000.0, -1,
                        (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1, (float)70, 1, -1, (float)-1000.0, 0, (float)-1000.0, 0, "All", daltaRaSampler.FootMoveMode.Wait);
            }
            catch
            {
                // The fault is read only when the move throws; otherwise it stays NoFault.
                fault = daltaRaSampler.Instance.GetFault();
            }

            if (fault == EnumFailureFault.CollaborativeForce)
            {
                // The needle is extracted again and the Y and Z move is issued only when the
                // collaborative-force fault clears; the fault value itself stays set, so the
                // blocked handling below still runs.
                if (daltaRaSampler.Instance.ClearCurrentFault(true))
                {
                    ToolCommands.Instance.ExtractNeedle(false, enumMoveBackToSafety.moveAfterPierce.Yes);

                    MoveCommands.Instance.MultiMove((float)-1000.0, (float)-1000.0, 0,
                            daltaRa.Common.Speed.Y,
                            0,
                            daltaRa.Common.Speed.Z,
                            (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, (float)-1000.0, -1,
                            (float)-1000.0, (float)-1000.0, -1, (float)-1000.0, 0, (float)-1000.0, 0, "All", daltaRaSampler.FootMoveMode.Wait);
                }
            }

            // Either a fault or a non-success move result leads into the blocked-tool handling.
            if (fault != EnumFailureFault.NoFault || res != CompletionCode.Success)
            {
                try
                {
                    daltaRaSampler.Instance.WashPumpTimer(0, 0, 0, ProcessMode == EnumProcessMode.BATCH_MODE);
                    string deckpos = ActiveInfo_SubToolRackPos.ToString();
                    Common.SysDebug.WriteDebugError("Workflow stopped. SPEed cartridge from Position " + deckpos + " appears to be blocked.");
                    string msgString = "Tool or attached sub tool appears to be blocked. Workflow has been stopped and daltaRa will now be parked. \nPress Ok to replace syringe and park.";

                    string msg = string.Format("{0},OK", msgString);

                    // The reply is reset before the dialog is posted, so the poll waits for a new
                    // OK rather than one left by an earlier dialog.
                    daltaRa.Common.Msg.dialogReply = DialogResult.None;
                    Graphic(EnumGraphicCommandID.ShowMsgDialogQuery, new string[] { msg });
                    do
                    {
                        Thread.Sleep(50);
                    } while (daltaRa.Common.Msg.dialogReply != DialogResult.OK);
                    Mode.Recovery = true;
                    // With a sub-tool class set, the LH_SPEed recovery runs before the tool is
                    // parked; both branches then stop the pump and lock the system.
                    if (ActiveSubToolClass != null)
                    {
                        LH_SPEed.Instance.DoRecovery();
                        ToolManager.Instance.ParkController(false,true);

                        daltaRaSampler.Instance.WashPumpTimer(0, 0, 0, ProcessMode == EnumProcessMode.BATCH_MODE);
                        LockCommands.Instance.LockSystem();
                    }
                    else
                    {
                        res = ToolManager.Instance.ParkController(false,true);

                        daltaRaSampler.Instance.WashPumpTimer(0, 0, 0, ProcessMode == EnumProcessMode.BATCH_MODE);
                        LockCommands.Instance.LockSystem();
                    }
                    Mode.Recovery = false;
                }
                catch
                {
                    // Errors during the blocked handling are swallowed; the recovery flag is still
                    // cleared and the method returns false.
                    Mode.Recovery = false;
                }
                return false; // indicate that symtom of step loss experienced
            }
            Mode.Recovery = false;
            return true; // indicate no problems
        }

    }
}
