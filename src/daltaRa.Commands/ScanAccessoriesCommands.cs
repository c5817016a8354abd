/*
 * Drives the sampler along the Y axis past the accessory positions, reads RFID tags on the way and
 * records each recognised accessory in a seven-entry slot list. StartAccessoryScan moves the head
 * into the read position, powers the scanner and then polls in a loop while the sampler travels to
 * the end Y. Each new tag is decoded by SetAccRFID, mapped to a slot by GetAccIndexFromYpos and
 * stored by UpdateRacks. The aborted flag and the thisRFID record are static, so AbortScan on any
 * instance stops the running loop. ResetAcc must run before UpdateRacks, because it loads the rack
 * class repository and builds the slot list that UpdateRacks indexes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using static daltaRa.Sampler.daltaRaSampler;

namespace daltaRa.Commands
{
    /// <summary> Scan Accessories command (class) </summary>
    public class ScanAccessoriesCommands : CommandBase, IDisposable
    {
        /// <summary>
        /// Slot list indexed by zero-based accessory position; ResetAcc fills it with seven null
        /// entries and ResetRacks with twenty-three.
        /// </summary>
        private List<DbRack> ScannedAcc = new List<DbRack>();

        /// <summary>
        /// Default X used only by Start_AccessoryScan when it forwards to the scan overloads.
        /// </summary>
        private float xPos = 20;

        // default Z  value for tests
        // equates to height of rack forks for pickup.
        private float zPos = 145;

        /// <summary>
        /// The constructor is public, so instances besides the singleton can exist, and they share
        /// the static fields below.
        /// </summary>
        public ScanAccessoriesCommands() { }

        // region Singleton Implementation internal variables

        private static RFID thisRFID = new RFID();

        /// <summary>
        /// Static, so the speed of the last started scan is seen by every instance; UpdateRacks
        /// reuses it to reissue the scan move.
        /// </summary>
        private static float scanSpeed = 0;

        /// <summary>
        /// Loaded by ResetAcc or ResetRacks; UpdateRacks looks up classes through RackClassRep
        /// rather than this list.
        /// </summary>
        private List<DbRackClass> rackClasses;
        /// <summary>
        /// Set by ResetAcc, so UpdateRacks depends on a scan having started first.
        /// </summary>
        private DbRackClassRepository RackClassRep;
        private DbRackRepository RackRep;

        /// <summary>
        /// Scan start and end are stored so UpdateRacks can reissue the same move after an
        /// unidentified tag.
        /// </summary>
        private float scanStart_Y = 0;
        private float scanEnd_Y = 0;
        /// <summary>
        /// Y where the current tag was first seen; -1000 is the sentinel for "no tag being
        /// tracked".
        /// </summary>
        private float rackDetect_Y = 0;





        #region local variables

        /// <summary>
        /// Static so that AbortScan, called on any instance, is seen by the scan loop of the
        /// running one.
        /// </summary>
        private static bool aborted = false;

        /// <summary>
        /// Last RFID response; in offset mode it is not refreshed, and the rackDetect_Y sentinel
        /// check is what keeps the stale value from being treated as a new tag.
        /// </summary>
        private SamplerResponse sr;

        #endregion

        #region Singleton Implementation


        /// <summary>
        /// Created lazily by the Instance getter and discarded by any assignment to Instance.
        /// </summary>
        private static ScanAccessoriesCommands m_instance = null;

        /// <summary>
        /// Gets or sets the instance static property of class ScanAccessoriesCommands.
        /// </summary>
        /// <value>
        /// The  instance static property of class ScanAccessoriesCommands .
        /// </value>
        public static ScanAccessoriesCommands Instance
        {
            // Synchronized so that two threads cannot both see null and create two instances.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (ScanAccessoriesCommands.m_instance == null)
                {
                    ScanAccessoriesCommands.m_instance = new ScanAccessoriesCommands();

                }
                // Runs on every get, not only on creation, so reading Instance also marks this as
                // the active command.
                AppGlobals.MyActiveCommand = "ScanRacksCommands";
                return ScanAccessoriesCommands.m_instance;
            }


            // The assigned value is ignored; any assignment, even of a new object, disposes and
            // clears the current instance, so the next get builds a fresh one.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (ScanAccessoriesCommands.m_instance != null)
                {
                    ScanAccessoriesCommands.m_instance.Dispose();
                    ScanAccessoriesCommands.m_instance = null;
                }
            }
        }
        #endregion el Singleton Implementation instance block





        /// <summary>
        /// Stops the sampler and raises the static abort flag, which the scan loop checks both at
        /// the top of each pass and in its exit condition.
        /// </summary>
        public void AbortScan()
        {
            Msg.dialogMessage = "SCAN.ABORTED";
            daltaRaSampler.Instance.Abort(1);
            daltaRaSampler.Instance.GetPosition();
            // Set after the sampler calls, so the loop may run one more pass before it sees the
            // flag.
            aborted = true;
        }


        /// <summary>
        /// Reads the scan speed from settings by comms type and starts a scan with the default X
        /// and Z fields.
        /// </summary>
        public void Start_AccessoryScan()
        {
            float pierceOffset = 0;
            // Wired uses the setting as is and wireless uses the setting minus 10, so a setting of
            // 50 gives 40; any other comms type leaves 0. The value is passed as the scan speed
            // argument.
            if (Comms.CommsType == Comms.EnumCommsType.daltaRa200Wired)
            {
                pierceOffset = Convert.ToSingle(SysData.UofW.Settings.GetSingle("Rack_Scan_Speed").SingleValue);
            }
            else if (Comms.CommsType == Comms.EnumCommsType.daltaRa200Wireless)
            {
                pierceOffset = Convert.ToSingle(SysData.UofW.Settings.GetSingle("Rack_Scan_Speed").SingleValue) - 10;
            }

            // Three float arguments select the overload taking (Xpos, zPos, scanSpeed), not the
            // five-argument one.
            StartAccessoryScan(xPos, zPos, pierceOffset);

        }

        /// <summary>
        /// Fixes the scan span to Y -33 through 300 and forwards; note that the five-argument
        /// overload takes zPos last.
        /// </summary>
        public void StartAccessoryScan(float Xpos = 20, float zPos = 145, float scanSpeed = 50)
        {
            float scanStartY = -33;
            float scanEndY = 300;
            StartAccessoryScan(Xpos, scanStartY, scanEndY, scanSpeed, zPos);
        }


        /// <summary>
        /// Runs the whole scan only in RUNONLINE mode; in other modes it only resets the scan
        /// graphic, enables foot rotation and sets the description.
        /// </summary>
        public void StartAccessoryScan(float Xpos, float scanStartY, float scanEndY, float speed, float zPos)
        {
            scanStart_Y = scanStartY;
            scanEnd_Y = scanEndY;
            scanSpeed = speed;
            // Z targets for the second and third axes during the read move, and the storage Z used
            // while moving to standby.
            float z_Start = 100;
            float storageZheight = 90;

            Graphic(EnumGraphicCommandID.MC_ENABLESCAN, new string[] { "0" });
            daltaRaSampler.Instance.FootRotateEnable(true);
            Description("Scan the deck for installed racks.");

            if (ProcessMode == EnumProcessMode.RUNONLINE)
            {
                #region Connect and Home
                // connect to sampler
                daltaRaSampler.Instance.Connect();

                // Initialization is skipped when the sampler already reports itself initialized.
                if (!daltaRaSampler.Instance.IsInitialized)
                {
                    daltaRaSampler.Instance.Initialize();
                }
                #endregion

                #region Scan for accessories

                try
                {
                    GraphicStatus("Scanning the Racks...");

                    if (ProcessMode != EnumProcessMode.RUNONLINE) { return; }
                    // Cleared before the setup moves, so an abort requested during them is kept.
                    aborted = false;
                    // Rebuilds the seven empty slots and reloads rack classes; UpdateRacks relies
                    // on both.
                    ResetAcc();

                    daltaRaSampler.Instance.GetPosition(true);
                    // Calibration is off for the whole scan; the finally block turns it back on
                    // whether the scan succeeds, aborts or throws.
                    Calibration.Instance.ApplyCalibration = false;
                    // init pipette
                    MoveCommands.Instance.MultiMove(smNewZ: 0, smSpeedZ: Speed.Z, Foot: daltaRaSampler.FootMoveMode.MOVEONLYZ_FAST);

                    // move pipette to standby position
                    MoveCommands.Instance.MultiMove(Xpos, Speed.X, 0, Speed.Y,
                        storageZ: storageZheight, storageRotate: Speed.R,
                        Foot: daltaRaSampler.FootMoveMode.MOVEONLYZ_FAST);

                    // go to the scan start position
                    MoveCommands.Instance.MultiMove(smNewY: scanStart_Y, smSpeedY: Speed.Y, Foot: daltaRaSampler.FootMoveMode.MOVEONLYZ_FAST);



                    // move to the RFID read zpos
                    MoveCommands.Instance.MultiMove(smNewZ: zPos, smSpeedZ: Speed.Z,
                        fcNewZ: z_Start, fcSpeedZ: Speed.Z,
                        pcNewZ: z_Start - MaxPiercerProtrusion(), pcSpeedZ: Speed.Z,
                        Foot: daltaRaSampler.FootMoveMode.MOVEONLYZ_FAST);

                    // Foot rotation stays off during the read pass and is re-enabled after the
                    // loop.
                    daltaRaSampler.Instance.FootRotateEnable(false);


                    // energise the RFID feature
                    daltaRaSampler.Instance.SetHardware((int)EnumHardware.Scanner, 1);
                    // The two responses read after unblocking the buffer are discarded, so a stale
                    // tag read before the scan is not taken as the first accessory.
                    RFID.Instance.BlockRFIDBuffer(false);
                    RFID.Instance.GetRFIDResponse();


                    RFID.Instance.GetRFIDResponse();

                    // init the sampler state machine to scaning
                    EnumStateMachine state = EnumStateMachine.INITIALISED;



                    // start the scan move
                    MoveCommands.Instance.MultiMove(smNewY: scanEnd_Y, smSpeedY: scanSpeed, Foot: daltaRaSampler.FootMoveMode.MOVEONLYZ_FAST, ignorerack_and_barcode: "None");

                    // The loop alternates between two modes: reading RFID until a tag appears,
                    // then only polling position until the head has moved 15 mm past the tag.
                    bool RackDetectSensorOffsetInUse = false;
                    rackDetect_Y = -1000;

                    // Scan graphic is on for the loop and switched off again once it ends.
                    Graphic(EnumGraphicCommandID.MC_ENABLESCAN, new string[] { "1" });
                    #region SCAN LOOP


                    // The loop keeps polling while the scan move runs; it stops when the sampler
                    // is idle, when aborted is set, or when Y reaches the end Y.
                    do
                    {
                        if (aborted)
                        {
                            break;
                        }
                        // In offset mode only the position is refreshed, so the same tag is not
                        // read again while the head is still over it.
                        if (RackDetectSensorOffsetInUse)
                        {
                            daltaRaSampler.Instance.GetPosition();

                        }
                        else
                        {
                            // read RFID, blocks here if no read. 50ms timeout potential issue when moving past RFIDs quickly.
                            sr = RFID.Instance.GetRFIDResponse();
                        }

                        // if not in offset mode and RFID detected - update rack and start RackDetectOffset Mode
                        if ((rackDetect_Y == -1000) && (sr != null) && (sr.Message != String.Empty))
                        {
                            // On a new tag: fetch the class response, record Y, decode and store
                            // the accessory, then switch to offset mode. For example, a tag first
                            // seen at Y 120 keeps offset mode on until Y passes 135.
                            sr = RFID.Instance.GetRFID_ClassID(50);
                            daltaRaSampler.Instance.GetPosition(false);
                            // on first RFID detection record the position
                            rackDetect_Y = daltaRaSampler.Instance.mm_Y;
                            // The result is not checked; an unidentified or unregistered tag still
                            // leads into offset mode.
                            SetAccRFID();    // add RFID to rack matrix.
                            RackDetectSensorOffsetInUse = true;
                        }



                        // if offset in use and sampler has moved more than 15mm in detected position, clear offset mode and clear RFID                                        
                        if (rackDetect_Y > -1000 && (daltaRaSampler.Instance.mm_Y > (rackDetect_Y + 15)))
                        {
                            // Leaving offset mode: the shared tag record is cleared, the sentinel
                            // is restored and one pending RFID response is read and discarded
                            // before reading resumes.
                            RackDetectSensorOffsetInUse = false;
                            thisRFID.Clear();
                            //add rack and reset for next instance of RFID
                            rackDetect_Y = -1000;
                            RFID.Instance.GetRFIDResponse();



                        }

                        // Status is taken with the offset flag so the sampler status call knows
                        // whether a tag is being tracked.
                        state = daltaRaSampler.Instance.GetStatus(daltaRaSampler.enumStatusDetection.INITIALISED, RackDetectSensorOffsetInUse, withMessaging: true);
                    }

                    // The exit test uses the scanEndY parameter, which equals scanEnd_Y set at the
                    // start of this method.
                    while (
                    (state != EnumStateMachine.IDLE) &&
                    (!aborted) &&
                    (Compare.IsNotSame(daltaRaSampler.Instance.mm_Y, scanEndY))
                    );
                    #endregion
                    // move sampler to neutral acceleration off position for racks.

                    MoveCommands.Instance.MultiMove(smNewZ: 0, smSpeedZ: Speed.Z, storageZ: 180, storageRotate: Speed.R, Foot: daltaRaSampler.FootMoveMode.MOVEONLYZ_FAST);
                    // After the loop, Z is raised to 0 with storage Z 180 before the graphic is
                    // reset and foot rotation is re-enabled.
                    Graphic(EnumGraphicCommandID.MC_ENABLESCAN, new string[] { "0" });
                    daltaRaSampler.Instance.FootRotateEnable(true);
                    daltaRaSampler.Instance.GetPosition(true);
                    // The return still runs the finally block, so calibration is restored and
                    // OnExecuted fires on success too.
                    return;
                }
                catch (StoppedException e)
                {
                    // A stop is passed on as a StoppedException with the same message, so callers
                    // can tell a stop from a failure.
                    throw new StoppedException(e.Message);
                }
                catch (Exception e)
                {
                    // Any other error is logged and rethrown wrapped with the prefix "Failed to
                    // Scan Racks".
                    SysDebug.WriteDebugInfo("StartRackScan" + e.Message);
                    Console.WriteLine(e.Message);
                    throw new Exception("Failed to Scan Racks ( " + e.Message + ")");
                }
                finally
                {
                    Calibration.Instance.ApplyCalibration = true;
                    OnExecuted();
                }
                #endregion
           
            }
        }

        

        /// <summary>
        /// Decodes the four-character class from sr.Message, fills thisRFID with position and slot
        /// index, and hands over to UpdateRacks, whose result it returns.
        /// </summary>
        bool SetAccRFID()
        {

            // An empty message ends here with false, and UpdateRacks is not called.
            if (sr.Message == String.Empty)
            {
                Console.WriteLine("Accessory RFID TAG: Class not found for Acc at pos {0} = index {1}", thisRFID.Pos, thisRFID.Index);
                return false;
            }


            // Message "0000AB12" gives class "AB12" (characters 4 to 7); "AB120000" gives "AB12"
            // (first four). A message neither starting nor ending with "0000" gets class "?" and
            // the sampler is sent command "C". When both ends are "0000", the first-branch rule is
            // used.
            if (!sr.Message.StartsWith("0000") && !sr.Message.EndsWith("0000"))
            {
                thisRFID.Class = "?";
                daltaRaSampler.Instance.SendCommand_Command("C");
            }
            else if (sr.Message.StartsWith("0000"))
            {
                thisRFID.Class = sr.Message.Substring(4, 4);
            }
            else if (sr.Message.EndsWith("0000"))
            {
                thisRFID.Class = sr.Message.Substring(0, 4);
            }
            // Every branch above sets a class, so this block runs for each non-empty message,
            // including "?".
            if (thisRFID.Class != String.Empty)
            {
                thisRFID.SerialNo = String.Empty;
                thisRFID.Pos = rackDetect_Y;
                // Slot index from the recorded Y; for Y 120 this is 2, and -1 when Y falls outside
                // all windows.
                thisRFID.Index = GetAccIndexFromYpos(thisRFID.Pos);
                if (CommonSettings.Write_To_Console)
                {
                    Console.WriteLine("RACK RFID TAG: Class {0} at pos {1} = index {2}", thisRFID.Class, thisRFID.Pos, thisRFID.Index);
                }
            }
            return UpdateRacks();
        }




        /// <summary>
        /// Resets the scanned racks from the installed accessories.
        /// </summary>
        private void ResetRacks()
        {
            // Builds twenty-three null slots (0 to 22) and then fills them from the stored
            // accessories; each stored Position must lie in 0 to 22 to index the list.
            RackClassRep = SysData.UofW.RackClasses;
            RackClassRep.GetAll();
            rackClasses = RackClassRep.GetAll().ToList();
            ScannedAcc.Clear();
            {
                for (int i = 0; i <= 22; i++)
                {
                    DbRack rr = DbRack.CreateNull(i);
                    ScannedAcc.Add(rr);
                }
            }

            foreach (DbAccessory r in SysData.UofW.Accessories.GetAll().ToList())
            {
                ScannedAcc[r.Position].RackID = r.AccessoryID;
                ScannedAcc[r.Position].ClassID = r.ClassID;
                ScannedAcc[r.Position].Position = r.Position;
                ScannedAcc[r.Position].Index = r.Position;
                ScannedAcc[r.Position].IsUsedByWorkflow = false;
                ScannedAcc[r.Position].IsInstalled = true;
            }
        }

        /// <summary>
        /// Unlike ResetRacks, it builds only seven empty slots (0 to 6) and copies nothing from the
        /// stored accessories.
        /// </summary>
        private void ResetAcc()
        {
            RackClassRep = SysData.UofW.RackClasses;
            RackClassRep.GetAll();
            rackClasses = RackClassRep.GetAll().ToList();
            ScannedAcc.Clear();
            {
                for (int i = 0; i <= 6; i++)
                {
                    DbRack rr = DbRack.CreateNull(i);
                    ScannedAcc.Add(rr);
                }
            }
        }


        /// <summary>
        /// Applies thisRFID to the slot list and returns true when the tag was handled, either as
        /// unidentified or as a registered class at a valid index.
        /// </summary>
        bool UpdateRacks()
        {

            bool found = false;
            // Evaluated before the "?" test; it only matters for the second branch.
            bool isRegistered = RackClassRep.Contains(thisRFID.Class);
            if (thisRFID.Class == "?")
            {
                SysDebug.WriteDebugError(String.Format("The rack type at position {0} is not registered.", thisRFID.Index));
                found = true;
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.wfMESSAGEBOX, String.Format("Accessory at position {0} could not be idenified.,Help|OK", thisRFID.Index));

                // Msg.dialogMessage holds the reply to the message box, so "Help" leads to a
                // second box.
                if (Msg.dialogMessage.ToUpper()=="HELP")
                {
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.wfMESSAGEBOX, "Download Accessory Information");
                }
                // Reissues the scan move to the stored end Y at the stored speed so the pass
                // continues after the prompt.
                MoveCommands.Instance.MultiMove(smNewY: scanEnd_Y, smSpeedY: scanSpeed, Foot: daltaRaSampler.FootMoveMode.MOVEONLYZ_FAST, ignorerack_and_barcode: "None");
            }

            else if (isRegistered && thisRFID.Index > 0)
            {
                // Index is 1-based from GetAccIndexFromYpos, while ScannedAcc is 0-based. An index
                // of -1 does not reach here, but any index above 7 falls outside the seven entries
                // ResetAcc creates, so that case indexes past the list.
                int arrayPos = thisRFID.Index - 1;
                ScannedAcc[arrayPos].ClassID = thisRFID.Class;
                // Index 3 with class "AB12" gives arrayPos 2 and RackID "AB12-2".
                ScannedAcc[arrayPos].RackID = String.Format("{0}-{1}", ScannedAcc[arrayPos].ClassID, arrayPos);
                // zero offset as sampler uses 0 based array
                ScannedAcc[arrayPos].Position = arrayPos;
                ScannedAcc[arrayPos].IsInstalled = true;
                // Marks the class as available and saves the change at once, then copies the class
                // default object height into the slot.
                DbRackClass rc = RackClassRep.GetSingle(ScannedAcc[arrayPos].ClassID);
                rc.Rack_IsAvailable = true;
                RackClassRep.SaveChanges();
                ScannedAcc[arrayPos].ObjHeight = rc.DefaultObjectHeight;
                // This flag indicates that the rack is placed in the rack positions of the sampler,
                // but this does not mean it is used by a specific workflow. This is set to true
                // when this workflow command refreshes the rackmatrix of the sampler.
                ScannedAcc[arrayPos].IsUsedByWorkflow = true;

                // The display gets the zero-based slot, matching arrayPos.
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.ptlUpdateAccessoryDisplay, String.Format("{0},{1}", thisRFID.Index - 1, thisRFID.Class));
                found = true;

                // Fire the SoundBuzzer command here.
                // This will only be fired when any rack is found.
                daltaRaSampler.Instance.SoundBuzzer((int)daltaRaSampler.BuzzerFrequency.Frequency1200);
            }
            else
            {
                // Reached for an unregistered class or an index of -1 or 0; nothing is stored and
                // the result is false.
                Console.Write("?????");
            }
            return found;
        }

        /// <summary>
        /// Saves the scanned racks to the database table:RACKS.
        /// </summary>
        private void SaveUpdatedAcc()
        {
            // Clean up 
            RackRep = SysData.UofW.Racks;
            // Every existing row is removed first, so the table ends up holding exactly the
            // current slot list, null entries included.
            RackRep.DeleteAll();

            // Save Racks
            foreach (DbRack r in ScannedAcc)
            {
                // Changes are saved after each add rather than once at the end.
                RackRep.Add(r);
                RackRep.SaveChanges();
            }
            RackRep = null;
    
            GraphicStatus("Rack Scan Completed");
        }









        /// <summary>
        /// Maps a sampler Y to a 1-based slot between 1 and 16, or -1 when no window contains it.
        /// </summary>
        public int GetAccIndexFromYpos(float ypos)
        {
            // Removes a fixed offset of 38.9 before the window test, so raw Y 120 becomes 81.1.
            ypos = ypos - 38.9f;
            float dummy1 = 0; float dummy2 = 0.0f;
            // Window x runs from 55x - 27 - 54.99 to 55x - 27, exclusive at both ends: x=1 is
            // -26.99 to 28, x=2 is 28.01 to 83, so 81.1 gives 2.
            for (int x = 1; x < 17; x++)
            {
                dummy2 = (x * 55) - 27;
                dummy1 = dummy2 - 54.99f;
                if (ypos > dummy1 && ypos < dummy2) { return x; }
            }
            // Also returned for values on a window edge or in the 0.01 gap between windows, such
            // as exactly 28.
            return -1;
        }
    }
}
