/*
 * Drives a deck sweep that finds tools parked on the rack, reads each tool's RFID tag and records
 * the rack position of the tools it accepts. A caller takes the singleton from Instance, runs
 * ScanToolsCommand_init to cache tool classes, tools and rack settings, then calls StartToolScan.
 * StartToolScan moves the foot to the start position, drives the deck toward the end position and
 * polls the sampler until it goes idle or the deck arrives. Each detection becomes a rack index,
 * is read through ReadToolCommonRFIDResponse and is checked in UpdateTools, which may rewrite the
 * tag's lock flag and reports to the UI through graphic commands. Static fields carry state
 * between these steps, including the shared thisRFID record, the scanned-tool lists and the abort
 * flags, and every move handles bumper faults with the same clear-and-retry pattern.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using System.Runtime.CompilerServices;
using TelroLix.Core;
using static daltaRa.Common.ToolData;
using static daltaRa.Database.UofW;
using daltaRa.BusinessLayer.AuditTrails;

namespace daltaRa.Commands
{
    /// <summary>
    /// Kept as a process-wide singleton; most of its state is static, so even separate instances
    /// share the tool caches, the RFID record and the abort flags.
    /// </summary>
    public class ScanToolsCommands : CommandBase, IDisposable
    {
        /// <summary>
        /// Filled by ScanToolsCommand_init and searched by GetToolID; null until init has run.
        /// </summary>
        private static List<DbToolClass> ToolClasses = null;
        /// <summary>
        /// Tool classes and serial numbers of tools accepted during scans. This class only appends
        /// to them, so they grow from scan to scan, and the syringe calibration checks read them.
        /// </summary>
        public static List<String> scannedTools = new List<string>();
        public static List<String> scannedToolIDs = new List<string>();
        /// <summary>
        /// Stays empty unless SetScanWithLock is given a non-null list.
        /// </summary>
        private List<ToolInfo> toolsToLock = new List<ToolInfo>();
        string lockToWFName = string.Empty;
        AuditTrailsService _auditTrailsService = new AuditTrailsService();
        /// <summary>
        /// Rack indexes to read again once the sweep ends. ReScan overwrites an entry with 0 when
        /// its read returns 1, and treats any non-zero entry left over as a failed scan.
        /// </summary>
        private static List<int> reTestList = new List<int>();
        private static DbToolRepository ToolRepository = null;
        /// <summary>
        /// Snapshot of all tools taken in ScanToolsCommand_init; ResetTools marks each one as not
        /// parked and saves through ToolRepository.
        /// </summary>
        private static IEnumerable<DbTool> tools = null;
        private static DbToolClassRepository ToolClassRepository = null;
        private float scanStart_X = 0f;
        private float scanEnd_X = 0f;
        /// <summary>
        /// Deck X where the current tool was detected, or -1 while no detection is latched; the
        /// scan loop releases the latch once the deck is more than 15 mm past this point.
        /// </summary>
        private float toolDetect_X = 0f;
        /// <summary>
        /// One record shared by the scan loop, ReadToolCommonRFIDResponse, UpdateTools,
        /// HandleToolNotRegistered and ReScan: the caller sets Index, the read fills Part1 and
        /// Part2, and UpdateTools parses SerialNo, locked and Class from the agreed tag.
        /// </summary>
        private static RFID thisRFID = new RFID();
        /// <summary>
        /// Set by ReScan when a retested index still fails; when it is true after a completed
        /// sweep, StartToolScan fires GetDeckScan_22 before saving.
        /// </summary>
        private bool scanFailed = false;
        /// <summary>
        /// Rack geometry read from the Tool_First_X and Tool_Spacing_X settings during init; ReScan
        /// and UpdateTools turn a rack index into an X target with these two values.
        /// </summary>
        private float ToolFirstX = 0f;
        private float ToolSpacing_X = 0f;
        private static float xShift = 0f;
        /// <summary>
        /// Worked out in init from scanSpeed and xShift.
        /// </summary>
        private static float timingDelay = 0f;
        private static float scanSpeed = 0f;
        /// <summary>
        /// Set by AbortScan and cleared just before the detection loop; checked at the top of every
        /// loop pass and again before ReScan and before saving.
        /// </summary>
        private static bool aborted = false;
        private static ScanToolsCommands m_instance = null;

        public ScanToolsCommands() {}

        public static ScanToolsCommands Instance
        {
            // Synchronized on a static accessor locks on the type, so concurrent first calls
            // create only one instance.
            [MethodImpl(MethodImplOptions.Synchronized)]  //- ThreadSafe
            get
            {
                if (m_instance == null)
                    m_instance = new ScanToolsCommands();

                // Runs on every get, not only when the instance is created, so merely reading
                // Instance marks this command as the active one.
                AppGlobals.MyActiveCommand = "ScanToolsCommands_B";

                return m_instance;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]  //- ThreadSafe
            set
            {
                // The assigned value is ignored: any assignment, even of a new object, disposes
                // the current instance and leaves the next get to create a fresh one.
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Must run before StartToolScan, ResetTools and GetToolID, which rely on the repositories,
        /// caches and rack settings stored here; it also hides the scan picture and clears the
        /// aborted flag.
        /// </summary>
        public void ScanToolsCommand_init()
        {
            ScanToolsCommands.Graphic(EnumGraphicCommandID.SetToolScanPictureVisibility_12, new string[] { "0" });
            aborted = false;
            ToolClassRepository = SysData.UofW.ToolClasses;
            ToolClasses = ToolClassRepository.SelectAll().ToList();
            ToolRepository = SysData.UofW.Tools;
            tools = ToolRepository.GetAll();
            scanSpeed = 30;
            xShift = 21;
            // With scanSpeed 30 and xShift 21 this is 1200 / 21, about 57.14. The scanSpeed set
            // here is replaced by whatever speed StartToolScan is given later.
            timingDelay = (40 * scanSpeed) / xShift;
            ToolFirstX = SysData.UofW.Settings.GetSingle("Tool_First_X").SingleValue;
            ToolSpacing_X = SysData.UofW.Settings.GetSingle("Tool_Spacing_X").SingleValue;
        }

        /// <summary>
        /// Raised by the scan loop's fault branch, and settable from outside, to make the next loop
        /// pass call AbortScan and leave the loop.
        /// </summary>
        public static bool abortedByUser = false;

        /// <summary>
        /// Stops sampler motion, re-reads the position and raises aborted, which ends the detection
        /// loop and skips ReScan and saving. Because SCAN.ABORTED is not one of the markers tested
        /// in BumperFaultHandledByWorkflowRun, that check returns false afterwards unless the
        /// message is changed elsewhere.
        /// </summary>
        public void AbortScan()
        {
            Msg.dialogMessage = "SCAN.ABORTED";
            daltaRaSampler.Instance.Abort();
            // snap back the current X,Y,Z,F values by reading current position from a motor
            daltaRaSampler.Instance.GetPosition();
            aborted = true;
        }

        /// <summary>
        /// Stores the workflow name and tool list together; a null list leaves both earlier values
        /// in place.
        /// </summary>
        public void SetScanWithLock(string wfName, List<ToolInfo> tools_ToLock)
        {
            if(tools_ToLock != null)
            {
                toolsToLock = tools_ToLock;
                lockToWFName = wfName;
            }
        }

        private delegate void CleanupCallback();
        /// <summary>
        /// Sweeps the default range from X 155 to X 675 at the speed held in the Tool_Scan_Speed
        /// setting.
        /// </summary>
        public void StartToolScan(object sender)
        {
            float scanStartX = 155;
            float scanEndX = 675;
            StartToolScan(scanStartX, scanEndX,
                SysData.UofW.Settings.GetSingle("Tool_Scan_Speed").SingleValue, sender);
        }

        /// <summary>
        /// Order matters: the sampler is connected, calibration loaded, any active tool recovered
        /// and the sampler initialised before OnExecuting. Then the parked tools are reset, the
        /// foot is raised and moved to the start, the deck is started and detections are handled in
        /// the polling loop. Every exit from the try block, including its inner return, goes
        /// through the finally that restores calibration and calls OnExecuted.
        /// </summary>
        public void StartToolScan(float scanStartX, float scanEndX, float speed, object sender)
        {
            scanStart_X = scanStartX;
            scanEnd_X = scanEndX;
            scanSpeed = speed;

            Description("Scan the deck for installed tools.");

            // This return comes before OnExecuting, so no OnExecuted follows, though the range and
            // speed have already been stored in the fields.
            if (ProcessMode != EnumProcessMode.NORMAL)
                return;

            SysDebug.WriteDebugInfo("Started Tool Scan");
            _auditTrailsService.AddAuditEvent("Tools", EnumAuditEventLabel.SCAN_TOOLS.ToString());

            daltaRaSampler.Instance.Connect(false, false, false);
            // A zero rack Y offset triggers a calibration load; bufferPosMin below is built from
            // this offset.
            if (Calibration.Instance.ToolRackOffset_Y == 0)
                Calibration.Instance.LoadCalibData(false, false, true);
            if (CommandBase.ActiveTool != null && ScanToolsCommands.ActiveTool != null)
                SysRecovery.Instance.DoRecovery("");
            if (!daltaRaSampler.Instance.IsInitialized)
                daltaRaSampler.Instance.Initialize();
            RFID.Instance.BlockRFIDBuffer(false);
            daltaRaSampler.Instance.SetHardware(12, 0);

            // Paired with OnExecuted in the finally block.
            OnExecuting();

            WF_RUN_TIME.eStopWatch estop = new WF_RUN_TIME.eStopWatch("StartToolScan()", true);
            estop.Start();
            try
            {
                RFID.Instance.GetCoilFrequency("Start Tool Scan");
                GraphicStatus("Scanning the Tools...");

                // Unlike the first mode check, this return runs the finally block, so OnExecuted
                // and the timing log still happen.
                if (ProcessMode != EnumProcessMode.NORMAL)
                    return;

                // Marks every cached tool as not parked and saves, so only tools found on this
                // sweep end up with a park position; the retest list left by an earlier scan is
                // cleared with it.
                ResetTools();
                ScanToolsCommands.reTestList.Clear();

                // read current position from a motor
                daltaRaSampler.Instance.GetPosition(true);
            
                // fix an issue: if the current Y position of the deck axis is zero (deck on rack), the robot foot could crush when it goes down
                // so we need to move up the robot foot Z axis to a safe level before moving the deck axes                        
                float ZpositionSafeY0 = 0;
                // Example: a Y setpoint of 0 sends Z to 70 in the first move; any positive
                // setpoint leaves the Z argument at 0.
                if(daltaRaSampler.Instance.mm_YSet <= 0)                
                    ZpositionSafeY0 = 70;
                
                // Calibration stays off for the whole scan and is switched back on in the finally
                // block, whatever the outcome.
                Calibration.Instance.ApplyCalibration = false;
                FootPositions footOffset = new FootPositions();
                footOffset = LH_Syringe.Instance.GetFootPositions();
                // Despite its name, true here means the scan may go on; every path that aborts the
                // scan sets it false, and each later stage runs only while it is still true.
                bool IsBumperException = true;
                try
                {
                    // Sets the Z, F and G targets with their speeds; the G target is 21 minus the
                    // syringe foot's gOffset, so an offset of 3 gives 18.
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, ZpositionSafeY0, Speed.Z, 21.0f, Speed.F, -1, 21.0f - footOffset.gOffset, Speed.G, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);
                } 
                catch (Exception ex)
                {   
                    // Non-bumper exceptions propagate to the outer catch, which rethrows them as
                    // StoppedException. Bumper faults follow the pattern repeated for each move:
                    // if a workflow run already handles the fault, nothing is shown and the scan
                    // continues; a Cancel reply or a failed clear aborts; a cleared fault retries
                    // the same move once.
                    if (!ExceptionHandler.IsBumperException(ex.Message))
                        throw;
                    if(!this.BumperFaultHandledByWorkflowRun())
                    {
                        if (daltaRaSampler.Instance.ShowBumperFaultMessage() != "Cancel")
                        {
                            bool faultCleared = daltaRaSampler.Instance.ClearCurrentFault();
                            if (!faultCleared)
                            {
                                daltaRaSampler.Instance.ShowFaultClearanceError();
                                IsBumperException = false;
                                AbortScan();
                            }
                            else
                            {
                                try
                                {
                                    // A second bumper fault on the retry is not offered to the
                                    // user again; HandleBumperFault takes over and the scan
                                    // aborts.
                                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, ZpositionSafeY0, Speed.Z, 21.0f, Speed.F, -1, 21.0f - footOffset.gOffset, Speed.G, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);
                                }
                                catch(Exception ex2)
                                {
                                    if (!ExceptionHandler.IsBumperException(ex2.Message))
                                        throw;
                                    //to handle exceptions where the process should be aborted and no further messages displayed
                                    daltaRaSampler.Instance.HandleBumperFault();
                                    IsBumperException = false;
                                    AbortScan();
                                }
                            }
                        }
                        else
                        {
                            IsBumperException = false;
                            AbortScan();
                        }
                    }
                }

                EnumStateMachine statusResponse = 0;
                SamplerResponse RFID_Response = null;

                if (IsBumperException)
                {   //move foot over scanner start position, deck starts moving at start of scan               
                    // Example: a rack offset of 100 and a Tool_Scan_Y_Offset of 1.2 give 100 +
                    // 28.8 + 1.2 = 130 for the Y target.
                    float bufferPosMin =
                        Calibration.Instance.ToolRackOffset_Y + 28.8F +
                        SysData.UofW.Settings.GetSingle("Tool_Scan_Y_Offset").SingleValue;

                    try
                    {
                        // Sends X to the sweep start, Y to bufferPosMin, Z to the Tool_Scan_Z
                        // setting and R to m_Foot_Aligned_R plus 180 in one move.
                        MoveCommands.Instance.MultiMove(scanStart_X,
                            Speed.X, bufferPosMin, Speed.Y,
                            SysData.UofW.Settings.GetSingle("Tool_Scan_Z").SingleValue,
                            Speed.Z, -1000, -1000, -1, -1000, -1000, -1, m_Foot_Aligned_R + 180.0f, Speed.R,
                            -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);
                    }
                    catch(Exception ex)
                    {
                        // Same clear-and-retry handling as the first move.
                        if(!BumperFaultHandledByWorkflowRun())
                        {
                            if(!ExceptionHandler.IsBumperException(ex.Message))
                                throw;
                            if(daltaRaSampler.Instance.ShowBumperFaultMessage() != "Cancel")
                            {
                                if(!daltaRaSampler.Instance.ClearCurrentFault())
                                {
                                    daltaRaSampler.Instance.ShowFaultClearanceError();
                                    IsBumperException = false;
                                    AbortScan();
                                }
                                else
                                {
                                    try
                                    {
                                        MoveCommands.Instance.MultiMove(scanStart_X,
                                            Speed.X, bufferPosMin, Speed.Y,
                                            SysData.UofW.Settings.GetSingle("Tool_Scan_Z").SingleValue,
                                            Speed.Z, -1000, -1000, -1, -1000, -1000, -1, m_Foot_Aligned_R + 180.0f, Speed.R,
                                            -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);
                                    }
                                    catch(Exception ex2)
                                    {
                                        if(!ExceptionHandler.IsBumperException(ex2.Message))
                                            throw;
                                        //to handle exceptions where the process should be aborted and no further messages displayed
                                        daltaRaSampler.Instance.HandleBumperFault();
                                        IsBumperException = false;
                                        AbortScan();
                                    }
                                }
                            }
                            else
                            {
                                IsBumperException = false;
                                AbortScan();
                            }
                        }
                    }
                }

                statusResponse = EnumStateMachine.BUSY;
                RFID_Response = null;
                if (IsBumperException)
                {
                    // The RFID buffer is read out before BlockRFIDBuffer(true) is set; the result
                    // of ClearRFIDBuffer is not checked, so the sweep starts even if the expected
                    // stop responses were not seen.
                    ClearRFIDBuffer(ref RFID_Response);                        
                    RFID.Instance.BlockRFIDBuffer(true);
                    //move the deck towards the scan end position
                    try
                    {
                        // Drives X toward scanEnd_X at scanSpeed. The loop below polls while the
                        // deck travels, and this move is restarted with the same target after a
                        // tag read or a fault recovery has stopped the deck.
                        MoveCommands.Instance.MultiMove(scanEnd_X,
                            scanSpeed, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "None", daltaRaSampler.FootMoveMode.NORMAL);
                    }
                    catch(Exception ex)
                    {
                        if(!BumperFaultHandledByWorkflowRun())
                        {
                            if(!ExceptionHandler.IsBumperException(ex.Message))
                                throw;
                            if(daltaRaSampler.Instance.ShowBumperFaultMessage() != "Cancel")
                            {
                                if(!daltaRaSampler.Instance.ClearCurrentFault())
                                {
                                    daltaRaSampler.Instance.ShowFaultClearanceError();
                                    IsBumperException = false;
                                    AbortScan();
                                }
                                else
                                {
                                    try
                                    {
                                        MoveCommands.Instance.MultiMove(scanEnd_X,
                                            scanSpeed, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "None", daltaRaSampler.FootMoveMode.NORMAL);
                                    }
                                    catch(Exception ex2)
                                    {
                                        if(!ExceptionHandler.IsBumperException(ex2.Message))
                                            throw;
                                        //to handle exceptions where the process should be aborted and no further messages displayed
                                        daltaRaSampler.Instance.HandleBumperFault();
                                        IsBumperException = false;
                                        AbortScan();
                                    }
                                }
                            }
                            else
                            {
                                IsBumperException = false;
                                AbortScan();
                            }
                        }
                    }
                }

                if (IsBumperException)
                {
                    // Both abort flags are cleared just before polling, so a leftover abort from
                    // an earlier scan does not end this one at the first pass.
                    aborted = false;
                    abortedByUser = false;

                    bool toolDetected = false;
                    // -1 means no tool is latched, and thisRFID is cleared so no tag data from an
                    // earlier scan carries over.
                    toolDetect_X = -1;
                    thisRFID.Clear();
                    ScanToolsCommands.Graphic( EnumGraphicCommandID.SetToolScanPictureVisibility_12, new string[] { "1" } );
                    
                    bool isDuplicatedTool = true;
                    bool isDuplicatedRFIDCode = false;

                    // One pass every 50 ms: check the abort flags, read status and fault, latch a
                    // new detection or release the old one, then run fault recovery if needed. The
                    // loop ends when the status is IDLE or the deck X matches scanEndX by
                    // Compare.IsNotSame, on abort, or when index 12 is read.
                    do
                    {
                        // A user abort, or a fault branch that set abortedByUser, is consumed
                        // here: the flag is reset, AbortScan runs and the loop is left.
                        if(abortedByUser)
                        {
                            abortedByUser = false;
                            AbortScan();
                            break;
                        }
                        if(aborted)
                            break;

                        // The current toolDetected value is passed on each poll, so after a
                        // detection the sampler is queried with true until the latch is released.
                        statusResponse = daltaRaSampler.Instance.GetStatus((
                            daltaRaSampler.enumStatusDetection.LIQUID_JET |
                            daltaRaSampler.enumStatusDetection.TIP_COVER), toolDetected);
                        EnumFailureFault faultState = daltaRaSampler.Instance.GetFault();
                        
                        // only look for tools while no bumper fault or error is reported
                        if(faultState != EnumFailureFault.BUMPER_OR_DRIVE_LIMIT &&
                            statusResponse != EnumStateMachine.ERROR)
                        {
                            if(statusResponse == EnumStateMachine.BUSY)
                            {
                                Console.WriteLine("Getting Status BUSY.....");
                            }
                            // A detection is acted on only while none is latched, so a tool that
                            // stays in view across several polls is read only once.
                            if(toolDetect_X == -1 && statusResponse == EnumStateMachine.TOOLSREADY)
                            {
                                if(isDuplicatedTool)
                                    daltaRaSampler.Instance.Brake();

                                daltaRaSampler.Instance.GetPosition();
                                toolDetect_X = daltaRaSampler.Instance.mm_X;
                                // The X read after braking becomes a rack index through
                                // GetToolIndexFromXpos; for example X 370 gives (370 − 90) / 40 =
                                // 7.
                                thisRFID.Index = (int)GetToolIndexFromXpos(toolDetect_X);
                                if(CommonSettings.Write_To_Console)
                                    Console.WriteLine(string.Format("HED detected at {0} = index {1}",
                                        toolDetect_X, thisRFID.Index));

                                if(isDuplicatedTool)
                                {   
                                    // A single read attempt comes first: 1 or 0 means a tag was
                                    // agreed, -1 a sort-fail from the reader, -2 no agreed tag.
                                    int responseCode = ReadToolCommonRFIDResponse(false, false);

                                    isDuplicatedRFIDCode = (responseCode == -1);    // tool duplicated

                                    // For an unreadable tag the deck is moved to the index's X at
                                    // a tenth of the scan speed and the read is retried with
                                    // maximum retries.
                                    if(responseCode == -2)      // couldn't read the RFID tag
                                    {
                                        isDuplicatedRFIDCode = false;
                                        // Example: index 3 gives 3 × 39.75 + 100 = 219.25.
                                        float xTarg = (float)((thisRFID.Index * 39.75) + 100);
                                        MoveCommands.Instance.MultiMove(xTarg,
                                            scanSpeed * 0.1F, -1000, -1000, -1000, -1000, -1000, -1000,
                                            -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0,
                                            "All", daltaRaSampler.FootMoveMode.NORMAL);
                                        // Up to five attempts; a result of 1 or 0 stops early,
                                        // while -1 and -2 try again. The progress text is shown
                                        // after each failed attempt and counts from 1, so the
                                        // fifth failure shows "Attempts: 5 of 5".
                                        int RetryReadCount = 5;
                                        do
                                        {
                                            responseCode = ReadToolCommonRFIDResponse(true, false);
                                            if(responseCode != -2 && responseCode != -1)
                                                break;
                                            int attempt = (5 - RetryReadCount) + 1;
                                            ScanToolsCommands.Graphic(EnumGraphicCommandID.UroTestProcessing_58,
                                                new string[] {"1,Reading Tool RFID. Attempts: " + attempt.ToString() + " of " + 5.ToString()});
                                        } while(--RetryReadCount > 0);
                                        // The progress overlay is hidden whatever the outcome; a
                                        // final -2 then shows the corrupt-tag message, and a final
                                        // -1 sets the duplicate flag that triggers the recovery
                                        // below.
                                        ScanToolsCommands.Graphic(EnumGraphicCommandID.UroTestProcessing_58, new string[] { "0" });
                                        isDuplicatedRFIDCode = (responseCode == -1);    // tool duplicated
                                                                            
                                        if(responseCode == -2)      // couldn't read the RFID tag
                                        {
                                            daltaRaSampler.Instance.ShowCorruptFRIDToolReadMessage();
                                        }
                                    }

                                    if(!isDuplicatedRFIDCode)
                                    {
                                        // Index 12 ends the sweep at once without restarting the
                                        // deck, and the code after the loop runs as for a
                                        // completed sweep.
                                        if(thisRFID.Index == 12)
                                            break;
                                        try
                                        {
                                            // Restarts travel toward scanEnd_X after the brake; a
                                            // bumper exception here becomes the fault state, so
                                            // the recovery block later in this same pass deals
                                            // with it.
                                            MoveCommands.Instance.MultiMove(scanEnd_X,
                                                scanSpeed, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "None", daltaRaSampler.FootMoveMode.NORMAL);
                                        }
                                        catch(Exception ex)
                                        {
                                            if(ExceptionHandler.IsBumperException(ex.Message))
                                                faultState = EnumFailureFault.BUMPER_OR_DRIVE_LIMIT;
                                            else
                                                throw;
                                        }
                                    }
                                }
                                else
                                {
                                    reTestList.Add(thisRFID.Index);
                                }
                                // Holds the latch until the deck has moved past the detection
                                // point.
                                toolDetected = true;
                            }
                            if(toolDetect_X > -1)
                            {
                                // Example: a tool latched at X 370 is released once X exceeds 385;
                                // the buffer read there is kept in RFID_Response, and an
                                // ERROR_SORT_FAIL in it triggers the recovery below.
                                if(daltaRaSampler.Instance.mm_X > toolDetect_X + 15)
                                {
                                    toolDetected = false; //reset detection.
                                    toolDetect_X = -1;
                                    RFID_Response = RFID.Instance.GetRFIDResponse(); // Clear buffer. False positives apparently being caused by random events, beam passing the tool.
                                    ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", "RFID BUFFER CLEARED 2", "");
                                }
                            }
                        }

                        // Recovery covers three cases: a duplicate read, a sort-fail in the
                        // buffered response, and a bumper or drive-limit fault. If a workflow run
                        // already handles the fault, this pass only resets the duplicate flag and
                        // waits.
                        if(isDuplicatedRFIDCode
                            || (RFID_Response != null && RFID_Response.CompletionCode == CompletionCode.ERROR_SORT_FAIL)
                                || faultState == EnumFailureFault.BUMPER_OR_DRIVE_LIMIT
                        )
                        {
                            isDuplicatedRFIDCode = false;
                            if(!BumperFaultHandledByWorkflowRun())
                            {
                                if(daltaRaSampler.Instance.ShowBumperFaultMessage() != "Cancel")
                                {
                                    bool faultCleared = daltaRaSampler.Instance.ClearCurrentFault();
                                    if(!faultCleared)
                                    {
                                        daltaRaSampler.Instance.ShowFaultClearanceError();
                                        abortedByUser = true;
                                        // In a do-while, continue jumps to the loop condition: if
                                        // the deck is already idle or at the end, the loop exits
                                        // without reaching the abort check at the top; otherwise
                                        // the next pass calls AbortScan.
                                        continue;
                                    }
                                    else
                                    {   // recover from blockage where deck does not continue to move past point where tool was 
                                        // detected and duplicate tool ID/index entries
                                        try
                                        {
                                        // Sends X back to the sweep start, discards everything
                                        // found so far through ResetScan, then drives the deck
                                        // toward the end again, so the whole rack is scanned
                                        // afresh.
                                        MoveCommands.Instance.MultiMove(scanStart_X,
                                            Speed.X, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);

                                            ResetScan(ref toolDetect_X, ref RFID_Response);

                                            MoveCommands.Instance.MultiMove(scanEnd_X,
                                                scanSpeed, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "None", daltaRaSampler.FootMoveMode.NORMAL);
                                        }
                                        catch(Exception ex)
                                        {
                                            if(ExceptionHandler.IsBumperException(ex.Message))
                                            {
                                                daltaRaSampler.Instance.HandleBumperFault();
                                                abortedByUser = true;
                                                continue;
                                            }
                                            else
                                                throw;
                                        }
                                        // The status is read again after the restart, so the loop
                                        // condition tests a value taken after the new move began.
                                        statusResponse = daltaRaSampler.Instance.GetStatus((
                                            daltaRaSampler.enumStatusDetection.LIQUID_JET |
                                            daltaRaSampler.enumStatusDetection.TIP_COVER), toolDetected, true);
                                    }
                                }
                                else
                                {
                                    // After Cancel the fault is still cleared, with an error shown
                                    // if that fails, and the scan is aborted through
                                    // abortedByUser.
                                    if(!daltaRaSampler.Instance.ClearCurrentFault())
                                        daltaRaSampler.Instance.ShowFaultClearanceError();
                                    abortedByUser = true;
                                    continue;
                                }
                            }
                        }
                        // Poll interval between status reads.
                        Thread.Sleep(50);
                    } while (statusResponse != EnumStateMachine.IDLE
                        && Compare.IsNotSame(daltaRaSampler.Instance.mm_X, scanEndX));

                    // Hides the scan picture on every way out of the loop, aborts included.
                    ScanToolsCommands.Graphic( EnumGraphicCommandID.SetToolScanPictureVisibility_12, new string[] { "0" } );
                    if(!aborted)
                    {
                        // Suspect indexes are read again before anything is saved; aborted is
                        // tested again afterwards, and only then are the park positions set by
                        // UpdateTools written by SaveUpdatedTools.
                        if(reTestList.Count != 0)
                            ReScan();
                        if(!aborted)
                        {
                            if(scanFailed)
                                wfGraphicRouter.FireCommand(EnumGraphicCommandID.GetDeckScan_22);
                            SaveUpdatedTools();
                        }
                    }
                }
                // Refreshes the position after the scan on both completed and aborted paths, but
                // not when an exception escapes the try block.
                daltaRaSampler.Instance.GetPosition();
                Thread.Sleep( 100 );
            }
            catch(Exception ex)
            {
                // Bumper problems, recognised by the exception message or by the sampler fault
                // state, end the scan through AbortScan without rethrowing; anything else is
                // logged and rethrown as StoppedException carrying the message.
                EnumFailureFault fault = daltaRaSampler.Instance.GetFault();
                if(ExceptionHandler.IsBumperException(ex.Message) || fault == EnumFailureFault.BUMPER_OR_DRIVE_LIMIT)
                {
                    daltaRaSampler.Instance.HandleBumperFault();
                    AbortScan();
                }
                else
                {
                    SysDebug.WriteDebugInfo("Scan Tools - " + ex.Message);
                    ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", ex.Message, "");
                    throw new StoppedException("Failed to Scan Tools ( " + ex.Message + ")");
                }
            }
            finally
            {
                // Runs on every exit after the first mode check, exceptions included: logs the
                // coil frequency, turns calibration back on, calls OnExecuted and compares the
                // measured time with the estimate.
                RFID.Instance.GetCoilFrequency("  End Tool Scan");
                Calibration.Instance.ApplyCalibration = true;

                OnExecuted();
                double timeUsed = estop.ForceStopInternal(); // get this before logging results
                estop.Stop(estop.Make_RealVsEstimate_ComparisonString("StartToolScan() in ScanToolCommands.cs", WF_RUN_TIME.GetToolScanTime(), timeUsed), 0);
            }
        }

        /// <summary>
        /// Used by the loop's recovery to throw away everything found so far: park positions,
        /// retest list, latched X and tag data. A second buffer clear is tried when the first one
        /// does not see both stop responses.
        /// </summary>
        private void ResetScan(ref float toolDetectX, ref SamplerResponse sr)
        {
            ResetTools();
            ScanToolsCommands.reTestList.Clear();

            toolDetectX = -1;
            thisRFID.Clear();

            if(ClearRFIDBuffer(ref sr) != 0)
                ClearRFIDBuffer(ref sr);
        }


        /// <summary>
        /// Drains the RFID buffer in two rounds, each expecting a response with AXIS_STOP_COMMAND;
        /// a round reads once and, if that fails, waits 100 ms and reads again. It returns 1 or 2
        /// for the round that failed and 0 when both succeed, and sr is left holding the last
        /// response read.
        /// </summary>
        private int ClearRFIDBuffer(ref SamplerResponse sr)
        {
            sr = daltaRa.Sampler.RFID.Instance.GetRFIDResponse();

            if(sr != null && sr.CompletionCode == CompletionCode.AXIS_STOP_COMMAND)
                ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", "RFID BUFFER CLEARED 1", "");
            else
            {
                Thread.Sleep( 100 );
                sr = daltaRa.Sampler.RFID.Instance.GetRFIDResponse();
                if(sr != null && sr.CompletionCode == CompletionCode.AXIS_STOP_COMMAND)
                    ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", "RFID BUFFER CLEARED 1", "");
                else
                    return 1;
            }

            // The second round starts only after the first one has seen its stop response.
            Thread.Sleep(100);
            sr = daltaRa.Sampler.RFID.Instance.GetRFIDResponse();

            if(sr != null && sr.CompletionCode == CompletionCode.AXIS_STOP_COMMAND)
                ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", "RFID BUFFER CLEARED 2", "");
            else
            {
                Thread.Sleep(100); 
                sr = daltaRa.Sampler.RFID.Instance.GetRFIDResponse();
                if(sr != null && sr.CompletionCode == CompletionCode.AXIS_STOP_COMMAND)
                    ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", "RFID BUFFER CLEARED 2", "");
                else
                    return 2;
            }
            return 0;
        }
        
        /// <summary>
        /// Reads the tool RFID, returning 1 if a valid tool identifier has been read and the tool added, 
        /// 0 if the tool was not added, -1 if the tool is duplicated and 
        /// -2 if it cannot be read or the read failed resulting in invalid data / error.
        /// </summary>
        /// <param name="useMaxRetries">Indicates if maximum retries should be attempted or only 1 attempt</param>
        /// <param name="rewritingTag">Indicates that the lock value of the tag should be returned
        /// instead of updating the tools.</param>
        /// <returns>1 if valid tool identifier read and tool added, 0 if the tool was not added, -1 if the tool is duplicated 
        /// and -2 if it cannot be read or failed resulting in invalid data / error
        /// If rewritingTag is set to true, this will instead return the tool_locked value on success</returns>
        private int ReadToolCommonRFIDResponse(bool useMaxRetries = false, bool rewritingTag = false)
        {
            // Up to three reads of the RB05/RB06 pair; each good pair is stored in tags, and from
            // the second read on ReturnDuplicatTag looks for agreement among the reads so far.
            int retries = 3;
            string[] tags = new string[retries];
            string duplicatedTag = string.Empty;
            int tagIteration = 0;

            try
            {
                Thread.Sleep(50);
                SamplerResponse RB005_Response = null;
                SamplerResponse RB006_Response = null;
                for (; tagIteration < retries; tagIteration++)
                {
                    RB005_Response= null;
                    RB006_Response = null;
                    int timeout = 50; // time between each tag read

                    RB005_Response = RFID.Instance.GetValidRFIDResponse("RB05", useMaxRetries, timeout);
                    RB006_Response = RFID.Instance.GetValidRFIDResponse("RB06", useMaxRetries, timeout);
                    // A pair counts only when both responses exist and both messages are
                    // non-empty; otherwise that attempt leaves its slot in tags empty and the loop
                    // moves on.
                    if (RB005_Response != null && RB006_Response != null && RB005_Response.Message != string.Empty && RB006_Response.Message != string.Empty)
                    {
                        // A sort-fail completion code on RB05 returns -1 at once, without
                        // comparing any reads.
                        if (RB005_Response.CompletionCode == CompletionCode.ERROR_SORT_FAIL)
                            return -1;
                        else
                        {
                            thisRFID.Part1 = RB005_Response.Message;
                            thisRFID.Part2 = RB006_Response.Message;
                            // The tag is the two messages joined; UpdateTools later takes
                            // characters 0–3 as the class, 4–5 as the lock flag and 6–15 as the
                            // serial field.
                            tags[tagIteration] = thisRFID.Part1 + thisRFID.Part2;
                            if(CommonSettings.Write_To_Console)
                                Console.WriteLine(string.Format("Tool RFID Tag read {0} = {1}", tagIteration, tags[tagIteration]));

                            // Agreement is sought only once there are at least two reads, so a
                            // single good read is never enough to accept a tag.
                            if (tagIteration > 0)
                                duplicatedTag = RFID.Instance.ReturnDuplicatTag(tags);
                            if (duplicatedTag != string.Empty) //if so we break out.
                                break;
                        }
                    }
                }
                // With rewritingTag the two lock characters are returned as a number, so "01"
                // gives 1; if no agreeing tag was found, Substring throws on the empty string and
                // the catch returns -2.
                if(rewritingTag)
                {
                    return Convert.ToInt16(duplicatedTag.Substring(4,2));
                }
                else
                {
                    if(duplicatedTag == string.Empty)
                        return -2;
                    else
                    {
                        // UpdateTools decides whether the tool is accepted; only accepted tools
                        // are appended to the static scanned lists that the calibration checks
                        // read.
                        bool tool_Added = UpdateTools(duplicatedTag) ? true : false;
                        if(tool_Added == true)
                        {
                            ScanToolsCommands.scannedTools.Add(thisRFID.Class);
                            ScanToolsCommands.scannedToolIDs.Add(thisRFID.SerialNo);
                        }
                        return tool_Added ? 1 : 0;
                    }
                }
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Scan Tools (Read RFID) - " + ex.Message);
                ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", "Scan Tools (Read RFID) - " + ex.Message, "");
                // An exception before any tag agreed counts as unreadable (-2); once a tag has
                // agreed it counts as not added (0).
                if(duplicatedTag == string.Empty)
                    return -2;
                else
                    return 0;
            }
        }

        /// <summary>
        /// Expiry takes precedence: "TOOL_EXPIRED" if any scanned tool of a class used in the
        /// active workflow has expired, otherwise "PLUNGER_LENGTH_WARNING" if any is flagged,
        /// otherwise an empty string. Outside a workflow run nothing is checked.
        /// </summary>
        public string ValidateSyringeCalibration(bool runningWF, List<DbTool> toolsUsedInActiveWF)
        {
            if(!runningWF)
                return "";

            // error if any syringe tools used in active wf are expired
            if(Instance.SyringeCalibrationExpiredTools(ScanToolsCommands.scannedToolIDs,
                toolsUsedInActiveWF).Count() > 0)
                return "TOOL_EXPIRED";

            // warning if calibration factor is not normal and accuracy is outside tolerance
            if(Instance.SyringeCalibrationPlungerLengthWarning(ScanToolsCommands.scannedToolIDs,
                toolsUsedInActiveWF).Count() > 0)
                return "PLUNGER_LENGTH_WARNING";

            return "";
        }

        /// <summary>
        /// Matches by tool class: a scanned tool is checked when its class appears among the active
        /// workflow's tools, even if that exact serial number is not among them.
        /// </summary>
        public List<string> SyringeCalibrationExpiredTools(List<string> scannedToolsList,
            List<DbTool> toolsInActiveWF)
        {
            List<string> expiredTools = new List<string>();

            if(scannedToolsList.Count() > 0)
            {
                List<string> toolIDsInActiveWorkflow = toolsInActiveWF.
                    Select(t => t.ToolClassID).ToList();

                foreach(string serialNo in scannedToolsList)
                {
                    DbTool tool = UofWork.Tools.GetSingle(serialNo);
                    if(tool != null && toolIDsInActiveWorkflow.Contains(tool.ToolClassID))
                    {
                        if(tool.ConformanceExpiryRequired)
                        {
                            // Expiry is held in DateTime ticks; 0 means no expiry is set, and a
                            // tool counts as expired from the moment the current time reaches that
                            // tick count.
                            if(tool.ConformanceExpiry > 0 && DateTime.Now.Ticks >= tool.ConformanceExpiry)
                                expiredTools.Add(tool.ToolClass.Description + " - SN:" + tool.SerialNo);
                        }
                    }
                }
            }
            return expiredTools;
        }

        /// <summary>
        /// Unlike the expiry check, this matches the DbTool objects themselves through
        /// List.Contains, and its guard tests the static scannedTools list rather than the list
        /// passed in.
        /// </summary>
        public List<string> SyringeCalibrationPlungerLengthWarning(
            List<string> scannedToolsList, List<DbTool> toolsInActiveWF)
        {
            List<string> plungerLengthWarning = new List<string>();
                        
            if(ScanToolsCommands.scannedTools.Count() > 0)
            {
                foreach(string serialNo in scannedToolsList)
                {
                    DbTool tool = UofWork.Tools.GetSingle(serialNo);
                    if(tool != null && toolsInActiveWF.Contains(tool))
                    {
                        // A correction factor of exactly 1 skips the check; otherwise the accuracy
                        // computed from target and measured volume is compared with the class
                        // limit, and only a value above it gives a warning.
                        if(tool.CalibrationCorrectionFactor != 1)
                        {
                            if(DbTool.CalculateCalibrationAccuracy(
                                tool.CalibrationTargetVolume, tool.CalibrationMeasuredVolume) > tool.ToolClass.CalibrationAccuracy)
                            {
                                plungerLengthWarning.Add(tool.ToolClass.Description + " - SN:" + tool.SerialNo);
                            }
                        }
                    }
                }
            }
            return plungerLengthWarning;
        }

        /// <summary>
        /// Identifies if the tool is registered for use and also if there is a 
        /// duplicated serial number already in the database.
        /// </summary>
        /// <param name="RFIDData">The RFID data read from the tool tag</param>
        private bool UpdateTools(String RFIDData)
        {

            // Returns true only when the tag parses, its class exists, the serial is registered
            // under the same class and the lock handling ends with code 0 or 1, or when an
            // unregistered generic tool is sent for registration. Rejections show a message;
            // exceptions are logged and give false.
            try
            {
                String ExistingClass = string.Empty;
                bool toolRegistered = false;

                if(CommonSettings.Write_To_Console)
                    Console.WriteLine(string.Format("Duplicate Tool RFID is {0}", RFIDData));

                // A tag shorter than 16 characters makes Substring throw, which the catch turns
                // into false.
                thisRFID.SerialNo = thisRFID.ParseSerialNo(RFIDData.Substring(6, 10));
                if(CommonSettings.Write_To_Console)
                    Console.WriteLine(string.Format("Tool RFID at pos {0} is {1}", thisRFID.Index, thisRFID.SerialNo));
                bool isSerialNoValid = RFID.Instance.IsValidSerialNoFormat(thisRFID.SerialNo, "");
                thisRFID.locked = RFIDData.Substring(4, 2);
                thisRFID.Class = RFIDData.Substring(0, 4);
                bool toolClassExists = SysData.UofW.ToolClasses.Contains(thisRFID.Class);
                bool isClassFormatValid = RFID.Instance.IsValidClassFormat(thisRFID.Class);
                isSerialNoValid = RFID.Instance.IsValidSerialNoFormat(thisRFID.SerialNo, thisRFID.Class);

                // generic tool check, allows serial no starting with 0000 only if the tool class is generic
                if(thisRFID.SerialNo.StartsWith("0000") && !SysData.UofW.ToolClasses.GetSingle(thisRFID.Class).IsGeneric)
                    isSerialNoValid = false;

                // Generic tools, whose serial starts with 0000, are stored under "#" plus the
                // class, so class "ABCD" maps to "#ABCD" and every generic tool of one class
                // shares that entry.
                string toolKey = thisRFID.SerialNo;
                if(thisRFID.SerialNo.StartsWith("0000"))
                    toolKey = "#" + thisRFID.Class;

                bool toolExists = SysData.UofW.Tools.Contains(toolKey);

                if(toolExists)
                    toolRegistered = SysData.UofW.Tools.GetSingle(toolKey).IsRegistered;

                // The checks run in this order: serial format, class format, class known. Each
                // failure shows a message naming the rack index and returns false before anything
                // is written.
                if(!isSerialNoValid)
                {
                    string message1 = string.Format("The RFID tag on the tool at position {1} may be corrupted.{0}" +
                        "Contact Tech Support for assistance", Environment.NewLine, thisRFID.Index);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxOutstand_55,
                        string.Format("{0},OK,The RFID tag has a Serial Number with an incorrect format)", message1));
                    return false;
                }
                if(!isClassFormatValid)
                {
                	string message1 = string.Format( "The RFID tag on the tool at position {1} may be corrupted.{0}" + 
                			"Contact Tech Support for assistance", Environment.NewLine, thisRFID.Index);
                	wfGraphicRouter.FireCommand( EnumGraphicCommandID.MessageBoxOutstand_55,
                			string.Format( "{0},OK,The RFID tag has a Tool Class with an incorrect format)", message1 ) );
                	return false;
                }
                if(!toolClassExists)
                {
                	string message = string.Format("Tool Not Supported{0}{0}The tool at position {1} (Tool Class {2}) is not " +
                	"supported in this software version.{0}After the scan has completed please remove the tool from the " +
                	"Tool Rack.{0}{0}For more information please contact Tech Support.{0}" + 
                	"Press Ok to continue.", Environment.NewLine, thisRFID.Index, thisRFID.Class);
                	wfGraphicRouter.FireCommand(
                	    EnumGraphicCommandID.MessageBoxOutstand_55,
                	    string.Format("{0},Ok",message));                
                	return false;
                }

                if(toolExists)
                {
                    ExistingClass = SysData.UofW.Tools.GetSingle(toolKey).ToolClassID;
                    // A serial already registered under another class is rejected with a message
                    // naming the class that holds it.
                    if(ExistingClass != thisRFID.Class) //two toolclasses contain the same serial number! Something must be done!
                    {
                        string toolClass = "";
                        DbToolClass dbToolClass = SysData.UofW.ToolClasses.GetSingle(ExistingClass);
                        if(dbToolClass != null)
                            toolClass = dbToolClass.Description; 

                        String message1 = string.Format("Tool Serial Number Already Exists{0}{0}The serial number for the " +
                        "tool at position {1}{0} is already registered against a {2} - Tool Class {3}.{0}{0}The tool's RFID " +
                        "tag requires recoding.{0}Please contact Tech Support for assistance.{0}{0}" +
                        "After the Tool Scan is complete please remove the tool from the " +
                        "Tool Rack.{0}Press Ok to continue.", 
                        Environment.NewLine, thisRFID.Index, toolClass, ExistingClass);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxOutstand_55,
                            string.Format("{0},Ok", message1));

                        return false;
                    }
                    // An unregistered tool is reported through HandleToolNotRegistered, which may
                    // also store a replacement for it.
                    if(!toolRegistered)
                    {
                        HandleToolNotRegistered();
                        return false;
                    }
                    String dText = SysData.UofW.ToolClasses.GetSingle(thisRFID.Class).Description;
                    DbTool thisTool = SysData.UofW.Tools.GetSingle(toolKey);
                    // Only tools that get this far receive a park position; tools rejected earlier
                    // keep the -1 set by ResetTools.
                    thisTool.ParkPosition = thisRFID.Index;
                    // Example: with Tool_First_X 100 and Tool_Spacing_X 40, index 2 gives 100 + 80
                    // + 7 = 187.
                    float xrackPos = ToolFirstX + (thisRFID.Index * ToolSpacing_X) + 7;
                    int rtnValue = -1;

                    // Outcome codes: 0 or 1 accept the tool, 2 and 3 mean a tag rewrite failed,
                    // and -1 remains when the lock flag is neither "01" nor "00".
                    if(thisRFID.locked == "01") //tool is NOT supposed to be locked
                    {
                        //un-locks the RFID tag if LockedTo is set but not prefixed with L:
                        if(thisTool.LockedTo != string.Empty && !thisTool.LockedTo.StartsWith("L:"))
                        {
                            //move to tool index (x)
                            MoveCommands.Instance.MultiMove(xrackPos,
                                Speed.X, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);
                            // With flag "01" and a LockedTo value that is set but not prefixed
                            // "L:", the foot is moved over the tool and the tag is rewritten with
                            // flag "00"; success gives 0, failure 3 with a message. Any other
                            // LockedTo gives 1.
                            if(!daltaRa.Sampler.RFID.Instance.WriteToolRFID(thisTool.ToolClassID, "00", thisTool.SerialNo, 5))
                            {   //failed to unlock RFID tag
                                string message1 = string.Format("The {1} at position {2} with Serial No. {3} is no " +
                                    "longer locked to any workflows but could not be un-locked correctly{0}" +
                                    "Please rescan the tool", Environment.NewLine, dText, thisRFID.Index, toolKey);
                                string message2 = "Contact your local daltaRa representative if it fails to un-lock correctly on the second attempt.";
                                wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxOutstand_55,
                                    string.Format("{0},OK,{1},{2}", message1, message2, 10000));
                                rtnValue = 3;
                            }
                            else
                            {   //successfully unlocked tag
                                //report back to workflow outputs which will determine if a lock to tool popup is required.
                                rtnValue = 0;
                            }
                        }
                        else
                            rtnValue = 1;
                    }
                    else if(thisRFID.locked == "00") // deemed locked, move in for locking process if necessary.
                    {
                        /* on a previous scan which the tool was locked to a Pre-Use Workflow, it's LockedTo was
                           prepended with a "P:" and not updated to "L:". Now that it has been locked to the workflow,
                           repend it with "L:".
                         */
                        if(thisTool.LockedTo != string.Empty && thisTool.LockedTo.StartsWith("P"))
                        {   //move to tool index (x)
                            MoveCommands.Instance.MultiMove(xrackPos,
                                Speed.X, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);
                            // With flag "00" and LockedTo starting with "P", the tag is rewritten
                            // with flag "01"; success turns the "P:" prefix into "L:" and saves it
                            // (code 1), failure gives code 2 with a message. Otherwise the code is
                            // 0.
                            if(!daltaRa.Sampler.RFID.Instance.WriteToolRFID(thisTool.ToolClassID, "01", thisTool.SerialNo, 5))
                            {   //failed to lock RFID tag
                                string message1 = string.Format("The {1} at position {2} with Serial No. {3} is " +
                                    "locked to workflows but could not be locked correctly{0}" +
                                    "Please rescan the tool", Environment.NewLine, dText, thisRFID.Index, toolKey);
                                string message2 = "Contact your local daltaRa representative if it fails to lock on the second attempt.";
                                wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxOutstand_55,
                                    string.Format("{0},OK,{1},{2}", message1, message2, 10000));
                                rtnValue = 2;
                            }
                            else
                            {   //successfully locked tag, prepend "L:"
                                thisTool.LockedTo = thisTool.LockedTo.Replace("P:", "L:");
                                SysData.UofW.Tools.SaveChanges();
                                rtnValue = 1;
                            }
                        }
                        else
                            rtnValue = 0;
                    }

                    // The resource message carries index, key, class and outcome code, and the
                    // registration is written to the audit trail even when the outcome is a failed
                    // rewrite.
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.AddNewResourceToList_13,
                        string.Format("{0},{1},{2},{3}", thisRFID.Index, toolKey, thisRFID.Class, rtnValue.ToString()));
                    new AuditTrailsService().ReportAction("Register", "Tool Resources",
                        EnumAuditEventLabel.REGISTER_TOOL_BY_SCAN.ToString(),
                        new object[]{SysData.UofW.ToolClasses.GetSingle(thisRFID.Class).Description.ToString(),
                            toolKey.ToString()});

                    // Accepted tools also sound the buzzer.
                    if(rtnValue == 0 || rtnValue == 1)
                    {
                        daltaRaSampler.Instance.SoundBuzzer(50);
                        return true; // send true back to workflow commands
                    }
                    return false; //send false back to wf commands

                }
                else
                {
                    // A tool unknown to the database whose tag flag is "01" gets a caution message
                    // and is not accepted.
                    if(thisRFID.locked == "01" && SysData.UofW.Tools.Contains(toolKey) == false)
                    {
                        string message = "Tool";
                        if(toolClassExists)
                            message = SysData.UofW.ToolClasses.GetSingle(thisRFID.Class).Description;
                        // This is only a warning.  If the tool is truly locked, it will be caught at the next validation and the user
                        // can recover the tool at that point.
                        string message1 = string.Format("CAUTION:{0}The {1} at position {2} with Serial No. {3} is locked and" +
                            " can only be used with the tablet the tool was previously registered.{0}"+
                            "This tool should be removed from the tool rack and not used.", Environment.NewLine, message, thisRFID.Index, toolKey);
                        string message2 = "This can occur if the tool was locked on another daltaRa Workstation";
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxOutstand_55,
                            string.Format("{0},OK,{1},{2}", message1, message2, 10000));
                        return false; //pop this up and user is left to do something with it, send false back to workflow commands. 
                    }
                    else // Check if tool is generic, register if so.
                    {
                        // An unknown generic tool is offered for registration through
                        // LockToWorkflow_15 and accepted; an unknown non-generic tool is logged,
                        // added as a placeholder and rejected.
                        if(thisRFID.SerialNo.StartsWith("0000"))
                        {
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.UroTestProcessing_58, "1, Registering Generic Tool");
                            
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.LockToWorkflow_15,
                                string.Format("{0},{1}", thisRFID.Class, thisRFID.Index));
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.UroTestProcessing_58, "0");
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.AddNewResourceToList_13,
                                string.Format("{0},{1},{2}", thisRFID.Index, toolKey, thisRFID.Class));
                            return true; //send true back to workflow commands.
                        }
                        else
                        {
                            SysDebug.WriteDebugError(string.Format("The tool with Serial No '{0}' at position {1} is not registered.", toolKey, thisRFID.Index));
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.AddPlaceholderToList_14,
                                string.Format("{0},{1},{2}", thisRFID.Index, toolKey, thisRFID.Class));
                            // below is to listen for the LockToWorkflow_15 command
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.AddNewResourceToList_13,
                                string.Format("{0},{1},{2}", thisRFID.Index, toolKey, thisRFID.Class));
                            return false;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                
                // Any exception during parsing, lookups, moves or tag writes is logged and treated
                // as not accepted.
                SysDebug.WriteDebugInfo("Scan Tools (Read RFID) - " + ex.Message);
                ScanToolsCommands.CommandLogsService.AddCommandLogEvent("SCAN_TOOLS", "", "Scan Tools (Read RFID) - " + ex.Message, "");
                return false;
            }
        }

        /// <summary>
        /// Looks the tool up by the plain serial number in thisRFID. Without a stored replacement,
        /// the "#" plus class entry of the same class becomes its replacement; if no such entry
        /// exists, a message without a replacement is shown and it returns. Otherwise the message
        /// names the replacement's name and serial number.
        /// </summary>
        private void HandleToolNotRegistered()
        {
            DbTool thisTool = SysData.UofW.Tools.GetSingle(thisRFID.SerialNo);
            string ReplaceSerialNo = (thisTool.Replacement == null) ? string.Empty : thisTool.Replacement;
            string message1 = string.Format("The {1} at position {2} is no longer registered for use.{0}" +
                "In most cases, a syringe with the same volume could be used instead of this tool.",
                Environment.NewLine, thisTool.Name_SafeGet(), thisRFID.Index);
            if (ReplaceSerialNo == string.Empty)
            {
                //check and see if there is a default substitute (serialno 0) and if so replace
                string key = "#" + SysData.UofW.Tools.GetSingle(thisRFID.SerialNo).ToolClassID;
                DbTool substituteTool = SysData.UofW.Tools.GetSingle(key);
                if (substituteTool != null)
                {
                    ReplaceSerialNo = thisTool.Replacement = substituteTool.SerialNo;
                    // fix for crash: if this tool is called by multiple workflows (e.g. WF1 and AWF5) it only needs to be replaced once
                    if(SysData.UofW.Tools.HasChanges)
                        SysData.UofW.Tools.SaveChanges();
                }
                else
                {
                    wfGraphicRouter.FireCommand(
                        EnumGraphicCommandID.MessageBoxOutstand_55, string.Format("{0}", message1));
                    return;
                }
            }
            if (ReplaceSerialNo.Length > 0)
            {               
                message1 = string.Format("The {1} at position {2} is no longer registered for use.{0}" +
                   "It's replacement {3} (Serial No. {4}) should be used instead of this tool.",
                    Environment.NewLine, thisTool.Name_SafeGet(), thisRFID.Index, 
                    SysData.UofW.Tools.GetSingle(ReplaceSerialNo).Name_SafeGet(),
                    SysData.UofW.Tools.GetSingle(ReplaceSerialNo).SerialNo);
            }
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxOutstand_55, 
                string.Format("{0}", message1));
        }
        
        /// <summary>
        /// Look through the reTestList to locate any unscanned
        /// tools and handle them accordingly.
        /// </summary>
        private void ReScan()
        {
            // Exceptions are swallowed here, so a failed move or read leaves the remaining entries
            // unchecked and scanFailed unchanged.
            try
            {
                // Test suspect tools...
                float scanToolX = 0;
                // Walks the list from the end, moving X at speed 300 to ToolFirstX + index ×
                // ToolSpacing_X for each entry; index 4 with settings 100 and 40 gives 260.
                for(int i = ScanToolsCommands.reTestList.Count - 1; i > -1; i--)
                {
                    thisRFID.Clear();
                    thisRFID.Index = ScanToolsCommands.reTestList[i];
                    scanToolX = ToolFirstX + (ScanToolsCommands.reTestList[i] * ToolSpacing_X);// move to correct spot for RFID reader
                    MoveCommands.Instance.MultiMove(scanToolX,
                        300.0F, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1,
                        -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.NORMAL);
                    toolDetect_X = scanToolX; //probably overkill as cannot see up top
                    // The buffer is read and discarded before the 200 ms wait, so the read that
                    // follows starts from fresh responses.
                    daltaRa.Sampler.RFID.Instance.GetRFIDResponse();
                    Thread.Sleep( 200 ); //wait for accurate read
                    // Only a result of 1 clears an entry; 0 (tool rejected), -1 and -2 leave it in
                    // place and mark the scan as failed below.
                    if(ReadToolCommonRFIDResponse(false, false /*rewritingTag*/) == 1)
                        ScanToolsCommands.reTestList[i] = 0; //remove from list if read a success
                }
                for(int i = 0; i < ScanToolsCommands.reTestList.Count; i++)
                {
                    if(ScanToolsCommands.reTestList[i] != 0) // if any iteration has failed to remove from workflow view AND UI.
                        scanFailed = true;
                }
            }
            catch
            {
            }
        }

        // Set the ParkPosition to -1 to indicate the tool is not detected 
        // at the start of the scan.
        private void ResetTools()
        {
            // Sets park position -1 on every cached tool; UpdateTools then sets it for the tools
            // found, and SaveUpdatedTools persists the result.
            foreach( DbTool tool in tools )
                tool.ParkPosition = -1;

            ToolRepository.SaveChanges();
        }

        /// <summary>
        /// Writes the park positions and other tool changes gathered during the sweep.
        /// </summary>
        private void SaveUpdatedTools()
        {
            SysDebug.WriteDebugInfo("Saving Scanned Tools - START");
            ToolRepository.SaveChanges();
            SysDebug.WriteDebugInfo("Saving Scanned Tools - END");
        }

        /// <summary>
        /// Linear search of the classes cached by ScanToolsCommand_init; returns the matching
        /// description or an empty string, so init has to have run first.
        /// </summary>
        public string GetToolID(string ToolClass)
        {
            for(int k = 0; k < ToolClasses.Count(); k++)
            {
                if(ToolClasses[k].ToolClassID == ToolClass)
                    return ToolClasses[k].Description;
            }

            return string.Empty;
        }

        /// <summary>
        /// Uses the fixed values 90 and 40 rather than the Tool_First_X and Tool_Spacing_X settings
        /// used elsewhere in this class.
        /// </summary>
        public int GetToolIndexFromXpos(float xpos)
        {   //Weird loss of precision when using double here? float used instead.
            // X 0 returns index 0 without any calculation.
            if(xpos == 0)
                return 0;
            
            float toolFirstPos = 90; 
            float toolSpacing = 40;
            // Examples: X 190 gives 2.5, fraction .5, index 2; X 205 gives 2.875, fraction .875
            // above .75, index 3; X 210 gives exactly 3.
            float divPos = (xpos - toolFirstPos) / toolSpacing; // get the key
            int intPos = (int) divPos;
            // returns true value + .8 if deck mm_X moved from start, then HED detected, so add a single 
            // when this is going to round the Tool index by accounting for traveled distance.
            if( (divPos % 1) > .75 )
                intPos++;

            SysDebug.WriteDebug(string.Format("Tool pos X: {0}, Raw Index: {1}, Mod value: {2}, Calculated Index: {3}", 
                (xpos - toolFirstPos), divPos, divPos % 1, intPos));
            if(CommonSettings.Write_To_Console)
                Console.WriteLine(string.Format("Tool pos X: {0}, Raw Index: {1}, Mod value: {2}, Calculated Index: {3}",
                    (xpos - toolFirstPos), divPos, divPos % 1, intPos));
            
            return intPos;
        }
        /// <summary>
        /// True when Msg.dialogMessage holds one of three markers; the scan's fault handlers then
        /// show nothing and take no action of their own.
        /// </summary>
        private bool BumperFaultHandledByWorkflowRun()
        {
            string dialogMessage = Msg.dialogMessage;
            if(dialogMessage == "AlreadyHandledBumperFault" ||
                dialogMessage == "SCAN.ABORTED_AlreadyHandledBumperFault" ||
                dialogMessage == "WaitingForBumperFaultReply")
                return true;
            return false;
        }
    }
}
