/*
 * Drives vortex mixer accessory cards through AccessoryBase sends: a run sends acceleration, speed
 * and run time as one-letter commands, then the go command, and starts a one-second timer that
 * polls the card and reports when mixing ends. Each send passes through a retry layer that waits
 * out a METHOD_IN_USE reply and resends on a bad completion code. Status reads go through
 * VortexMixerStatus, which can re-initialise the card or ask the operator to Retry or Cancel.
 * Static fields (the demo shaking table, the stop and lost-comms flags, two re-entry guards) are
 * shared by every instance. The target address, ports and timer are per instance, and Vortex sets
 * them before WaitForRackReady, the timer or Home read them. StartHome detects the expected number
 * of cards at consecutive addresses and initialises each one; demo mode skips hardware and tracks
 * progress in the shaking table instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Timers;
using System.Windows.Forms;

using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Commands;
using daltaRa.Common;
using static daltaRa.Common.AccData;
using daltaRa.CSPopup;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.PresentationLayer.Debug;
using daltaRa.PresentationLayer.Models;
using EnumAuditEventLabel = daltaRa.BusinessLayer.AuditTrails.EnumAuditEventLabel;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;


namespace daltaRa.Accessories
{
    /// <summary>
    /// Vortex Mixer controller card
    /// </summary>
    public class VortexMixerAccessory : AccessoryBase, IDisposable
    {
        /// <summary>
        /// Zero-based rack index shared by all instances; SetDeckPosition stores the 1-based bay it
        /// is given minus one, and RPMRangeValid reads the rack at this index.
        /// </summary>
        public static int deckPosition = 0;
        /// <summary>
        /// Set once the five IsRackReady delegates are attached to ToolCommands, so a second
        /// instance built with setDelegates does not attach them again.
        /// </summary>
        public static bool haveSetMethodPointer = false;
        /// <summary>
        /// Heading used in the cancel cause and the StoppedException text that ShowCommsError
        /// produces when the operator cancels.
        /// </summary>
        public const string COMMS_ERROR_HEADING = "Vortex Mixer Communications Error";
        /// <summary>
        /// End-of-message character; GetVortexMixerFirmwareVersion splits the reply on the same
        /// character to drop what follows the version text.
        /// </summary>
        private char[] trimEom = { '\u0004' };
        /// <summary>
        /// Filled from the current rack class each time RPMRangeValid runs; zero in any of them
        /// makes that check fail.
        /// </summary>
        private int minRpm, recRpm, maxRpm;
        /// <summary>
        /// Watchdog created by SetVortexTimer and released by StopVortexTimer; AbortVortex only
        /// sends the abort command while this is non-null.
        /// </summary>
        private System.Timers.Timer VortexIdleTimer;
        /// <summary>
        /// Address of the card that is being driven; Vortex, StartHome and the timer callback
        /// overwrite it, and Home, WaitForRackReady and VortexIdleCheck read the value left there.
        /// </summary>
        private int accessoryAddress = 1;
        private int digitalPortIn = 1;
        private int digitalPortOut = 1;
        /// <summary>
        /// Run length in seconds, stored by Vortex on every call, whether demo or hardware.
        /// </summary>
        public int VortexTime;//set in vortex works for both demo & normal mode

        /// <summary>
        /// Moment the current run should end, set by Vortex as now plus the run seconds; GetTimeRem
        /// counts down to it.
        /// </summary>
        public DateTime targettime = DateTime.Now;
        /// <summary>
        /// Last remaining-seconds value from GetTimeRem; the demo branch of VortexIdleCheck treats
        /// zero or less as the end of the run, and a stop request forces it to zero.
        /// </summary>
        int TotalRemSec = -1;

        /// <summary>
        /// Timer period in milliseconds, so the watchdog ticks about once per second.
        /// </summary>
        private int VortexMixerIdleCheckInterval = 1000;

        /// <summary>
        /// GetVortexMixerState builds these values from a status reply as the third character minus
        /// '0'; UNKNOWN and SAMPLER_RESPONSE_NULL are set here in code for an unreadable or missing
        /// reply.
        /// </summary>
        public enum VORTEX_MIXER_STATE
        {
            UNINITIALISED = 5,
            IDLE = 6,
            BUSY = 7,
            FAULT = 8,
            INITIALISE = 9,
            /// <summary>
            /// Value 10 arrives as ':' in the reply, the character after '9'; Vortex and
            /// WaitForRackReady treat it as still mixing.
            /// </summary>
            RUN_VORTEX_MIXER = 10,
            ABORT = 15,
            UNKNOWN = 99,
            SAMPLER_RESPONSE_NULL = 100
        }

        /// <summary>
        /// Set false when Vortex starts a run; when it is true, the next watchdog tick aborts every
        /// running mixer and then clears it.
        /// </summary>
        public static bool workflowStopped = false;

        /// <summary>
        /// Set by ShowCommsError when the operator cancels; the watchdog then stops without
        /// rescheduling. START_A_SESSION clears it for the next run.
        /// </summary>
        public static bool workflowEndedDueToLostComms = false;

        /// <summary>
        /// Each command string starts with one of these letters; SendVortexMixerCommand passes that
        /// first letter to GetCompletionCode.
        /// </summary>
        public struct CmdID
        {
            public const char SET_ACCEL = 'A';
            public const char GO = 'G';
            public const char GET_HARDWARE = 'H';
            public const char SPINDLE_LOCK = 'L';
            public const char SET_SPEED = 'S';
            public const char SET_RUN_TIME = 'T';
            public const char ABORT = 'X';
        }

        /// <summary>
        /// Status query letter; GetVortexMixerState accepts a reply only when its second character
        /// equals this letter.
        /// </summary>
        public const char GET_STATUS = 'Q';

        /// <summary>
        /// Demo-mode progress per mixer, because no hardware is polled in demo mode.
        /// </summary>
        public enum DemoVortexMixerState
        {
            Nothing,
            Shaking,
            FinishedShaking
        }

        /// <summary>
        /// Indexed by accessory address, so six slots cover addresses 0 to 5; VortexIdleCheck moves
        /// a slot to Shaking and then FinishedShaking.
        /// </summary>
        public static DemoVortexMixerState[] DemoVortexing = new DemoVortexMixerState[6];

        /// <summary>
        /// Static re-entry guard: a StopVortexTimer call made while another is running returns at
        /// once without touching the timer.
        /// </summary>
        private static bool stopVortexTimerInUse = false;
        /// <summary>
        /// Static re-entry guard shared by all instances: while one status read is in progress, any
        /// other caller gets BUSY back at once instead of a second bus query.
        /// </summary>
        private static bool VortexStatus_methodInUse = false;

        /// <summary>
        /// Builds an instance without attaching the rack-ready delegates.
        /// </summary>
        public VortexMixerAccessory() { }
        public VortexMixerAccessory(bool setDelegates)
        {
            // Attaches the five delegates only once per process; any later constructor call finds
            // haveSetMethodPointer set and attaches nothing.
            if (setDelegates && !haveSetMethodPointer)
            {
                ToolCommands.Instance.IsRackReady1 += IsRackReady1;
                ToolCommands.Instance.IsRackReady2 += IsRackReady2;
                ToolCommands.Instance.IsRackReady3 += IsRackReady3;
                ToolCommands.Instance.IsRackReady4 += IsRackReady4;
                ToolCommands.Instance.IsRackReady5 += IsRackReady5;
                haveSetMethodPointer = true;
            }
        }

        /// <summary>
        /// This function represents a delegate that is added to the list of _Aux Write functions 
        /// that the system KNOWS are DONE when they have finished rattling the rack of tubes.
        /// </summary>
        public bool IsRackReady1(object sender, wfDeckGroup dg)
        {
            // The bay of the deck group's current rack gives the accessory address, and this call
            // waits for that card. IsRackReady2 to IsRackReady5 do the same, so the system can
            // attach one handler per rack slot.
            return WaitForRackReady(AppGlobals.VortexMixer.GetAccessoryAddressByBay(dg.CurrentRack.Position), dg);
        }
        public bool IsRackReady2(object sender, wfDeckGroup dg)
        {
            return WaitForRackReady(AppGlobals.VortexMixer.GetAccessoryAddressByBay(dg.CurrentRack.Position), dg);
        }
        public bool IsRackReady3(object sender, wfDeckGroup dg)
        {
            return WaitForRackReady(AppGlobals.VortexMixer.GetAccessoryAddressByBay(dg.CurrentRack.Position), dg);
        }
        public bool IsRackReady4(object sender, wfDeckGroup dg)
        {
            return WaitForRackReady(AppGlobals.VortexMixer.GetAccessoryAddressByBay(dg.CurrentRack.Position), dg);
        }
        public bool IsRackReady5(object sender, wfDeckGroup dg)
        {
            return WaitForRackReady(AppGlobals.VortexMixer.GetAccessoryAddressByBay(dg.CurrentRack.Position), dg);
        }

        /// <summary>
        /// Passes straight through to VortexMixerBase for the list of setup variables.
        /// </summary>
        public List<wfTaskVariable> SetupVariables()
        {
            return VortexMixerBase.LoadSetupVariables();
        }

        /// <summary>
        /// Loads the accessory variables into the given task through VortexMixerBase.
        /// </summary>
        public void LoadSetUpVariables(wfTaskBase task)
        {
            VortexMixerBase.LoadAccVariables(task);
        }

        /// <summary>
        /// Because VortexMixer acc is not passed to task until we have a task.. and we need the deckgroup description in the task..
        /// </summary>
        /// <param name="dg">since ver 2.0 if (forManual) ... this param is switched off</param>
        /// <param name="forManual">added 2.0 to ammend description</param>
        /// <returns>string containing the description to use in the Tasks Appointed..</returns>
        public string DG_Description(wfDeckGroup dg = null, bool forManual = false)
        {
            if (forManual) return ""; //add in ver 2.0 to avoid interruption of script with nonsense descriptions in DebugWin.. in manual

            // Any other call gets the same fixed text, whatever deck group is passed in.
            return "Vortex Mixer";
        }

        /// <summary>
        /// The Vortex accessory encapsulates incorrect deckgroups in a workflow.. isn't validated..
        /// </summary>
        public string ValidateAcc(wfTaskBase task, wfDeckGroup deckGroup, string groupType)
        {
            // An empty string is returned for every task and deck group, so this check never
            // rejects one.
            return "";
        }

        public void CheckVortexMixerVars(wfTaskBase task)
        {

        }

        /// <summary>
        /// Scans from index 1, matching the 1-based accessory addresses used to index
        /// DemoVortexing; returns true at the first slot still in Shaking.
        /// </summary>
        public static bool AnyVortexMixersStillShaking()
        {

            for (int bayNum = 1; bayNum != DemoVortexing.Count(); bayNum++)
            {
                if (DemoVortexing[bayNum] == DemoVortexMixerState.Shaking) { return true; }
            }

            return false;
        }

        /// <summary>
        /// Clears every demo slot, index 0 included, plus the lost-comms flag; workflowStopped is
        /// left as it is.
        /// </summary>
        public static void ResetAnyStaticVarsSoWeAreReadyForNextRun()
        {
            for (int bayNum = 0; bayNum != DemoVortexing.Count(); bayNum++)
            {
                DemoVortexing[bayNum] = DemoVortexMixerState.Nothing;
            }

            workflowEndedDueToLostComms = false;
        }

        /// <summary>
        /// Called by name at the start of a workflow run (AccessoryBase.AccCommand with
        /// VortexMixerCommands.START_A_SESSION): the mixers start the run with nothing left from the
        /// last one. True lets the run go on.
        /// </summary>
        public bool START_A_SESSION()
        {
            ResetAnyStaticVarsSoWeAreReadyForNextRun();
            return true;
        }

        // The other VortexMixerCommands the Vortex Mix task and the liquid-handling mix send by
        // name: the mixer's methods below under those names. The bay is the rack position + 1.

        public bool CHECK_CONNECTION(int accAddress)
        {
            // True only when one status read, with no prompts, gives IDLE. VortexMixerStatus
            // returns IDLE directly in demo or manual mode, so this is true there too.
            return InIdle(accAddress);
        }

        public bool COM_OPEN()
        {
            // The connection is opened by detecting and initialising the cards; false means the
            // operator cancelled.
            return StartHome();
        }

        public void SET_BAY_LED_LOCATION(string bay)
        {
            // The bay string is 1-based; for example "3" stores deckPosition 2.
            SetDeckPosition(bay);
        }

        public void SetActiveBay(string bay)
        {
            // Same conversion as SET_BAY_LED_LOCATION, under the name the other callers use.
            SetDeckPosition(bay);
        }

        public CompletionCode SHAKER(int accel, int speed, int seconds, bool waitForCompletion, int accAddress)
        {
            // Same as VortexMix: both names run one mixing cycle through Vortex with the same
            // arguments.
            return Vortex(accel, speed, seconds, waitForCompletion, accAddress);
        }

        public CompletionCode VortexMix(int accel, int speed, int seconds, bool waitForCompletion, int accAddress)
        {
            return Vortex(accel, speed, seconds, waitForCompletion, accAddress);
        }

        /// <summary>
        /// Demo mode has no card to ask, so it gives an empty version; UseSpeedCompensation returns
        /// before it would parse that.
        /// </summary>
        public string GetVortexMixerFirmwareVersion(int accAddress)
        {
            if (Mode.IsDemo)
            {
                return "";
            }

            try
            {
                string ret = string.Empty;

                //declare timeout count and counter.. at 20 and 1 respectively
                int timeoutC = 20;
                // Up to 20 reads: the post-increment check lets the counter reach 21 only when all
                // 20 replies were empty or held "~ERROR", and that case throws below.
                int timeoutCtr = 1;
                do
                {
                    ret = AccessoryBase.GetFirmwareVersion(accAddress, digitalPortOut, digitalPortIn);
                    // A non-empty reply without "~ERROR" ends the retries, leaving the counter at
                    // 20 or less so no exception is thrown.
                    if ((ret != string.Empty) && (!ret.Contains("~ERROR"))) break;
                    SysDebug.WriteDebugInfo("Bad response when getting Vortex Mixer firmware version. AccAddress: " + accAddress.ToString() + ". Retry number: " + timeoutCtr.ToString() + ". Vortex Mixer Firmware value: " + ret);

                    // Short pause before the next read so the card has time to answer again.
                    Thread.Sleep(50);
                } while (timeoutCtr++ < timeoutC);
                if (timeoutCtr > timeoutC)
                {
                    throw new Exception("Vortex Mixer Firmware value: " + ret);
                }

                // The text before the end-of-message character is split on '-' into major and
                // minor; for example a reply of "1-3" followed by that character gives major 1 and
                // minor 3. A reply without a '-' throws here and ends in the catch below.
                int outputMajor = Convert.ToInt32(ret.Split('\u0004')[0].Split('-')[0]);
                int outputMinor = Convert.ToInt32(ret.Split('\u0004')[0].Split('-')[1]);

                // Returned as "major.minor", e.g. "1.3"; UseSpeedCompensation splits this form on
                // '.'.
                return string.Format("{0}.{1}", outputMajor, outputMinor);

            }
            catch (Exception ex)
            {
                // Every failure, the retry timeout included, is logged in full and rethrown with
                // only this general message.
                string errMsg = "Error while getting Vortex Mixer firmware version.";
                SysDebug.WriteDebugError(errMsg + "\n Exception: " + ex.ToString());
                throw new Exception(errMsg);
            }
        }


        /// <summary>
        /// True when the card's firmware is at or below both limits (major 1 or less and minor 3 or
        /// less): "1.3" gives true and "1.4" gives false. Demo mode never compensates.
        /// </summary>
        private bool UseSpeedCompensation(int accAddress)
        {
            if (Mode.IsDemo)
            {
                return false;
            }

            string fmwareVersion = "";

            try
            {
                // Uses the version cached for this address if there is one; an empty entry is
                // fetched from the card, and the fetched value is used for this call only.
                fmwareVersion = AppGlobals.VortexMixer.firmwareVersion[accAddress];
                if (fmwareVersion == "")
                    fmwareVersion = GetVortexMixerFirmwareVersion(accAddress);

                // Expects the "major.minor" form; a version without a '.' throws and is reported
                // through the catch below.
                int major = Convert.ToInt32(fmwareVersion.Split('.')[0]);
                int minor = Convert.ToInt32(fmwareVersion.Split('.')[1]);

                return (major <= 1 && minor <= 3);
                
            }
            catch (Exception ex)
            {
                string errMsg = "Error while checking Vortex Mixer firmware version - " + ex.Message;
                SysDebug.WriteDebugError(errMsg + "\n AccAddress: " + accAddress.ToString() + ". Vortex Mixer Firmware value: " + fmwareVersion);
                throw new Exception(errMsg);
            }
        }

        /// <summary>
        /// Starts one mixing cycle on accAddress and, when waitForCompletion is set, blocks until
        /// the card stops reporting RUN_VORTEX_MIXER or BUSY. Returns ABORT if a command still
        /// fails after its retry, and OK otherwise; any exception comes back as a CommandException.
        /// </summary>
        public CompletionCode Vortex(int accel, int speed, int seconds, bool waitForCompletion, int accAddress)
        {
            try
            {
                //Set variables for WaitForRackReady
                VortexTime = seconds;
                // WaitForRackReady reads this flag later to decide whether to wait even when the
                // deck group does not match the bay.
                Status.WaitForDone = waitForCompletion;
                // Stores the target address in the field the watchdog and WaitForRackReady use, so
                // a later call to Vortex retargets them.
                accessoryAddress = accAddress;

                // Clears any earlier stop request, so the new timer does not abort this run on its
                // first tick.
                workflowStopped = false;
                COMPLETION_CODE scc = COMPLETION_CODE.OK;

                // Speed compensation maps the requested speed through a fixed line and adds the
                // difference back. Worked example with speed 1000: 900/2400 = 0.375, times 4.19 is
                // 1.571, divided by 4.9 is 0.3207, times 2438 is 781.8, plus 62 gives 843.8; the
                // adjustment is 156.2, so 1157 is sent.
                if (UseSpeedCompensation(accAddress))
                {
                    //**********************
                    int speedAdj = speed;
                    float y1 = 100, y2 = 2500;
                    float x1 = 62, x2 = 4.29F;
                    float speedActual = ((0.1F + (speedAdj - y1) / (y2 - y1) * (x2 - 0.1F) - 0.1F) / 4.9F * (y2 - x1)) + x1;
                    float adjustment = (float)(speedAdj - speedActual);

                    // Rounded up and capped. A request of 2500 maps to about 2146.7, the
                    // adjustment is 353.3, and 2854 is capped to 2400.
                    speed = (int)Math.Ceiling(speedAdj + adjustment);
                    if (speed > 2400) speed = 2400;
                    //*********************

                    AuditTrailsModel.ReportAction("System", "Vortex Speed Compensation", EnumAuditEventLabel.VORTEX_MIXER.ToString(), speedAdj, speed);
                }

                // The card type is looked up only in hardware mode; a "4 Pin" card has
                // MoveFootAwayFromMixer called before the go command, and other types call it
                // after.
                string accType = "";
                bool shouldMoveFootOut = false;
                if (!Mode.IsDemo)
                {
                    accType = AppGlobals.VortexMixer.GetVortexType(AppGlobals.VortexMixer.GetClassByAccessoryAddress(accessoryAddress));
                    shouldMoveFootOut = accType == "4 Pin";
                }

                if (!Mode.IsDemo)
                {
                    // Sends, for example, "A2" for acceleration 2. SendVortexMixerCommand already
                    // makes up to five attempts, so with the one retry after RETRY_SLEEP_MAX each
                    // setting gets up to ten before HandleWriteError returns ABORT.
                    if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn, string.Format("{0}{1}", CmdID.SET_ACCEL, accel))) != COMPLETION_CODE.OK)
                    {
                        //First attempt failed so sleep for RETRY_SLEEP_MAX and call again
                        Thread.Sleep(RETRY_SLEEP_MAX);

                        if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn, string.Format("{0}{1}", CmdID.SET_ACCEL, accel))) != COMPLETION_CODE.OK)
                            return (HandleWriteError(scc, string.Format("{0}{1}{2} [SET_ACCEL]", accessoryAddress, CmdID.SET_ACCEL, accel)));
                    }

                    // Speed goes out after any compensation, e.g. "S1157".
                    if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn, string.Format("{0}{1}", CmdID.SET_SPEED, speed))) != COMPLETION_CODE.OK)
                    {
                        //First attempt failed so sleep for RETRY_SLEEP_MAX and call again
                        Thread.Sleep(RETRY_SLEEP_MAX);

                        if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn, string.Format("{0}{1}", CmdID.SET_SPEED, speed))) != COMPLETION_CODE.OK)
                            return (HandleWriteError(scc, string.Format("{0}{1}{2} [SET_SPEED]", accessoryAddress, CmdID.SET_SPEED, speed)));
                    }
                    
                    // Run time goes in whole seconds, e.g. "T30" for a 30 second run.
                    if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn,string.Format("{0}{1}", CmdID.SET_RUN_TIME, seconds))) != COMPLETION_CODE.OK)
                    {
                        //First attempt failed so sleep for RETRY_SLEEP_MAX and call again
                        Thread.Sleep(RETRY_SLEEP_MAX);

                        if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn, string.Format("{0}{1}", CmdID.SET_RUN_TIME, seconds))) != COMPLETION_CODE.OK)
                            return (HandleWriteError(scc, string.Format("{0}{1}{2} [SET_RUN_TIME]", accessoryAddress, CmdID.SET_RUN_TIME, seconds)));
                    }

                    //add as ver 2.0 initial transition of FootForce - ramped from shaky performance of acc..
                    if (shouldMoveFootOut)
                    {
                        // Done before the go command so the call happens before the card starts
                        // moving.
                        MoveFootAwayFromMixer(seconds, accType);
                    }

                    // The go command is sent last, after acceleration, speed and time are all
                    // accepted; if any earlier step returns ABORT, the card is never started.
                    if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn, CmdID.GO.ToString())) != COMPLETION_CODE.OK)
                    {
                        //First attempt failed so sleep for RETRY_SLEEP_MAX and call again
                        Thread.Sleep(RETRY_SLEEP_MAX);

                        if ((scc = SendVortexMixerCommand(accessoryAddress, digitalPortOut, digitalPortIn, CmdID.GO.ToString())) != COMPLETION_CODE.OK)
                            return (HandleWriteError(scc, string.Format("{0}{1}{2} [GO]", accessoryAddress, CmdID.GO, "")));
                    }
                }

                //*************************************
                targettime = DateTime.Now.AddSeconds(seconds);
                //****
                AppGlobals.VortexMixer.running[accessoryAddress] = 1; //must be before SetVortexTimer() starts
                // Demo runs start the timer too, since its ticks are what move DemoVortexing to
                // Shaking and then FinishedShaking.
                SetVortexTimer(); //run the shake timer which checks for vortexing variables
                //*************************************


                //****************
                //AUDIT NEW
                string eventValue = "Time: " + seconds.ToString() + "s, Speed: " + speed.ToString() + "RPM, Acceleration Time: " + accel.ToString() + "s, Wait For Completion: " + waitForCompletion.ToString();
                // Adds a start-of-mixing event to the workflow report with the settings used,
                // whether or not the call waits.
                CommandBase.AddWFReportEvent(TaskProcedureAction.StartVortexMixing, "Vortex Mixer " + accessoryAddress.ToString(), eventValue);
                //**************

                if (waitForCompletion)
                {
                    //add as ver 2.0 initial transition of FootForce - ramped from shaky performance of acc..
                    if (Mode.IsDemo)
                    {
                        // Cards that were not handled before the go command (demo, or any type
                        // other than "4 Pin") have MoveFootAwayFromMixer called here instead, but
                        // only when waiting.
                        MoveFootAwayFromMixer(seconds, "2 Pin");
                    }
                    else if (!shouldMoveFootOut)
                    {
                        MoveFootAwayFromMixer(seconds, "2 Pin");
                    }

                    if (Mode.IsDemo)
                    {
                        // Demo wait: checks once a second until the timer marks this address
                        // FinishedShaking.
                        do
                        {
                            Thread.Sleep(1000);
                        }
                        while (DemoVortexing[accessoryAddress] != DemoVortexMixerState.FinishedShaking);
                    }
                    else
                    {
                        VORTEX_MIXER_STATE ss;
                        do
                        {
                            Thread.Sleep(1000);
                            // BUSY keeps the loop going too; this includes the BUSY that
                            // VortexMixerStatus returns while the watchdog's own status read holds
                            // its re-entry guard.
                            ss = VortexMixerStatus(accessoryAddress, digitalPortOut, digitalPortIn, checkForErrorsAndDisplayMessage: true);

                        }
                        while (ss == VORTEX_MIXER_STATE.RUN_VORTEX_MIXER || ss == VORTEX_MIXER_STATE.BUSY);

                        if(seconds > 590) //since 10 mins = 600 seconds
                        {
                            // Applied only after waited-for hardware runs longer than 590 seconds.
                            SetLowPowerModeForFGRP(-2);
                        }
                    }
                }


                return CompletionCode.OK;
            }
            catch (Exception ex)
            {
                string errMsg = "Error while controlling the Vortex Mixer - " + ex.Message;
                SysDebug.WriteDebugError(errMsg + "\n Exception: " + ex.ToString());
                // The full exception is logged, and the caller gets a CommandException that
                // carries only the message.
                throw new CommandException(errMsg);
            }
        }

        /// <summary>
        /// Sends the abort only while this instance has an idle timer; with no timer nothing is
        /// sent and true is returned. After three more attempts 20 ms apart, each through the
        /// retrying sender, a failure is logged and false is returned.
        /// </summary>
        public bool AbortVortex(int accAddress)
        {
            bool ranAbort = true;

            if (VortexIdleTimer != null)
            {
                try
                {
                    if (!Mode.IsDemo)
                    {
                        COMPLETION_CODE scc;
                        if ((scc = SendVortexMixerCommand(accAddress, digitalPortOut, digitalPortIn, CmdID.ABORT.ToString())) != COMPLETION_CODE.OK)
                        {
                            // Three more tries; each SendVortexMixerCommand call can resend up to
                            // five times by itself.
                            int attempts = 3;
                            //First attempt failed so sleep for 20, try 3 more times and break out if one is ok
                            do
                            {
                                Thread.Sleep(20);
                                if ((scc = SendVortexMixerCommand(accAddress, digitalPortOut, digitalPortIn, CmdID.ABORT.ToString())) == COMPLETION_CODE.OK)
                                {
                                    break;
                                }
                            } while (--attempts > 0);
                            // Only a failure on the last try reaches HandleWriteError; its ABORT
                            // result is dropped here and ranAbort carries the outcome.
                            if (scc != COMPLETION_CODE.OK)
                            {
                                ranAbort = false;
                                HandleWriteError(accAddress, scc);
                            }
                        }
                    }
                    
                    //******
                    //AUDIT NEW
                    string eventValue = "";
                    // The report event and the timer release happen whether or not the abort got
                    // through.
                    CommandBase.AddWFReportEvent(TaskProcedureAction.AbortVortexMixing, "Vortex Mixer " + accAddress.ToString(), eventValue);
                    //******

                    StopVortexTimer();
                }
                catch (Exception ex)
                {
                    throw new CommandException("Error while controlling the Vortex Mixer - " + ex.Message);
                }

            }

            // False only when every abort attempt failed.
            return ranAbort;
        }

        /// <summary>
        /// Aborts every address marked running (1) and marks it -1 when the abort got through. A
        /// failed abort leaves the mark at 1.
        /// </summary>
        public void AbortRunningVortexMixers()
        {
            int totalVortexMixersInstalled = AppGlobals.VortexMixer.running.Count();
            // Index 0 is skipped, since accessory addresses start at 1.
            for (int i = 1; i != totalVortexMixersInstalled; i++)
            {
                // AbortVortex sends only while an idle-check timer exists and releases it, so
                // each running mixer is given one.
                if (AppGlobals.VortexMixer.running[i] == 1)
                    VortexIdleTimer = new System.Timers.Timer();
                if ((AppGlobals.VortexMixer.running[i] == 1) && (AbortVortex(i))) //Only if running
                {
                    AppGlobals.VortexMixer.running[i] = -1;
                }
            }
        }

        /// <summary>
        /// Lists the non-accessory rack classes of the tube rack type that span at most four
        /// positions.
        /// </summary>
        public List<DbRackClass> CompatibleRacks()
        {
            var list = new List<DbRackClass>();
            foreach (DbRackClass dbRack in SysData.UofW.RackClasses.GetAll())
            {
                //db v112 updating grid racks to minMatSpan=1, maxMatSpan=12, racks are all = 1; 4 is in use..
                if (!dbRack.IsAccessory && dbRack.IsType(_STR.Cat("RACK", "TUBE")) && dbRack.MatSpan <= 4) list.Add(dbRack);
            }
            return list;
        }

        public void SetDeckPosition(string deckPos)
        {
            try
            {
                // Stores the bay minus one, e.g. "1" becomes 0. The catch logs the error and tries
                // the same conversion once more, so a value that still fails throws out of this
                // method.
                deckPosition = new eVal(deckPos).ToInt16() - 1;
            }
            catch (Exception e)
            {
                DebugHelper.WriteException("SetDeckPosition() Exception:\n" + e.Message);
                deckPosition = new eVal(deckPos).ToInt16() - 1;
            }
        }

        /// <summary>
        /// Parses both port strings. Like SetDeckPosition, each catch logs and then parses again,
        /// so a value that still fails throws from inside the catch.
        /// </summary>
        public void SetDigitalIOPorts(string InPort, string outPort)
        {
            try
            {
                digitalPortIn = new eVal(InPort).ToInt32();
            }
            catch (Exception e)
            {
                DebugHelper.WriteException("SetDigitalIOPorts() Exception A:\n" + e.Message);
                digitalPortIn = new eVal(InPort).ToInt32();
            }
            try
            {
                digitalPortOut = new eVal(outPort).ToInt32();
            }
            catch (Exception e)
            {
                DebugHelper.WriteException("SetDigitalIOPorts() Exception B:\n" + e.Message);
                digitalPortOut = new eVal(outPort).ToInt32();
            }
        }

        /// <summary>
        /// Sets the ports used by every later command and status read of this instance.
        /// </summary>
        public void SetDigitalIOPorts(int InPort, int outPort)
        {
            digitalPortIn = InPort;
            digitalPortOut = outPort;
        }

        /// <summary>
        /// Logs the failed command text and returns ABORT; the caller returns that code, and
        /// nothing is thrown.
        /// </summary>
        private CompletionCode HandleWriteError(COMPLETION_CODE scc, string command)
        {
            string strOverlay = string.Format("Error: Write {1} to Vortex Mix failed!   RetVal={0}", scc.ToString(), command);

            DebugHelper.WriteDebugError(strOverlay);
            Console.WriteLine(strOverlay);

            return CompletionCode.ABORT;
        }

        /// <summary>
        /// Same as above, but the log names the card by its serial and bay, looked up from the
        /// address.
        /// </summary>
        private CompletionCode HandleWriteError(int accessoryAddress, COMPLETION_CODE scc)
        {
            string strOverlay = string.Format("Error: Write to Vortex Mixer(serial:{0}) at rack position {1} failed!   RetVal={2}", AppGlobals.VortexMixer.GetSerialByAccessoryAddress(accessoryAddress), AppGlobals.VortexMixer.GetBayNumFromAccessoryAddress(accessoryAddress).ToString(), scc.ToString());

            DebugHelper.WriteDebugError(strOverlay);
            Console.WriteLine(strOverlay);

            return CompletionCode.ABORT;
        }

        /// <summary>
        /// Reads the limits for the rack at deckPosition. False, with a log line, when any limit is
        /// zero or rpm lies outside minimum to mechanical maximum: with 200 to 2500, 3000 fails and
        /// 1500 passes.
        /// </summary>
        private bool RPMRangeValid(float rpm)
        {
            string rackClassID = DeckData.gWFRacks[deckPosition].ClassID;

            minRpm = Convert.ToInt32(SysData.UofW.RackClasses.GetSingle(rackClassID).MinimumRpm);
            recRpm = Convert.ToInt32(SysData.UofW.RackClasses.GetSingle(rackClassID).RecommendedRpm);
            maxRpm = Convert.ToInt32(SysData.UofW.RackClasses.GetSingle(rackClassID).MechanicalMaxRpm);

            if (minRpm == 0 || maxRpm == 0 || recRpm == 0)
            {
                string strOverlay = string.Format("Data missing for rack:{0}  ...Rpm data missing!", rackClassID);

                DebugHelper.WriteDebugError(strOverlay);
                Console.WriteLine(strOverlay);

                return false;
            }
            if (rpm < minRpm || rpm > maxRpm)
            {
                string strOverlay = string.Format("_{0} Shake()   {1}    Error:'Speed'(rpm) setting must be between {2} and {3} was {4}.", "7505", COMPLETION_CODE.SPEED_OUT_OF_RANGE.ToString(), minRpm, maxRpm, Convert.ToInt32(rpm));
                DebugHelper.WriteDebugError(strOverlay);
                Console.WriteLine(strOverlay);

                return false;
            }
            return true;
        }

        /// <summary>
        /// Sends one command and returns its completion code: first it waits out METHOD_IN_USE
        /// replies 20 ms apart, then on a bad code it resends every 30 ms until OK or five attempts
        /// in all.
        /// </summary>
        private COMPLETION_CODE SendVortexMixerCommand(int accessoryAddress, int digitalPortOut, int digitalPortIn, string command, string expectedResponse = "")
        {
            int attempts = 1;
            COMPLETION_CODE scc;

            SamplerResponse sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, command);
            // A null response is replaced with DEFAULT_RESPONSE, so the METHOD_IN_USE check never
            // works on a null buffer.
            string response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
            // No limit is set on this wait; it lasts as long as the bus keeps answering
            // METHOD_IN_USE.
            if (response == METHOD_IN_USE)
            {
                do
                {
                    Thread.Sleep(20);
                    sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, command);
                    response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                } while (response == METHOD_IN_USE);
            }
            // The completion code is read for the command's first letter, e.g. 'S' for "S1157".
            scc = GetCompletionCode(sr, command[0].ToString());

            if (scc != COMPLETION_CODE.OK)
            {
                DebugHelper.WriteDebugError(string.Format("_7505 AuxWrite() to Vortex Mixer failed!   Command:{0}   RetVal={1}   Attempts:{2}", command, scc.ToString(), attempts));
                // attempts goes from 2 to 5, so a failing command is sent five times, with any
                // busy-wait repeats added on top.
                do
                {
                    ++attempts;
                    Thread.Sleep(30);
                    sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, command);
                    response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                    if (response == METHOD_IN_USE)
                    {
                        do
                        {
                            Thread.Sleep(20);
                            sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, command);
                            response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                        } while (response == METHOD_IN_USE);
                    }
                    scc = GetCompletionCode(sr, command[0].ToString());
                    if (scc != COMPLETION_CODE.OK)
                        DebugHelper.WriteDebugError(string.Format("_7505 AuxWrite() to Vortex Mixer failed!   Command:{0}   RetVal={1}   Attempts:{2}", command, scc.ToString(), attempts));
                } while (scc != COMPLETION_CODE.OK && attempts < 5);

                // The code from the last attempt is returned, so the caller sees why the command
                // finally failed.
                return scc;
            }
            else
                return scc;
        }

        /// <summary>
        /// Returns false only if a user cancels.
        /// Detects the expected number of vortex mixers and initialises each one found.
        /// </summary>
        /// <returns></returns>
        public bool StartHome()
        {
            // Demo mode, and workflows that need no mixers, go on without touching hardware.
            if (Mode.IsDemo)
            {
                return true;
            }

            if (AppGlobals.VortexMixer.Count() == 0)
            {
                return true;
            }

            // Addresses are probed from 1 upward, and detection stops at the first address whose
            // read fails, so the cards found are always a run of consecutive addresses starting at
            // 1.
            List<Int16> addressesFound = new List<Int16>();

            //do while not all acc have been found..
            int addressFoundCounter = 0;
            while (true)
            {
                //initialise counters to find all mixers.. this is called again if not all acc found..
                for (short addressLoop = 1; addressLoop < AppGlobals.VortexMixer.MaxVortexMixers() + 1; addressLoop++)
                {
                    // An EEPROM read is the presence check; a reply starting with "~" is taken as
                    // no card at this address.
                    string res = AccessoryBase.ReadEEPROM(45, addressLoop, 1, 1, 1, 3);
                    if (res.StartsWith("~"))
                    {
                        break;
                    }
                    addressesFound.Add(addressLoop);

                    //if not all found, it will still be 0 and loop again..
                    if (++addressFoundCounter == AppGlobals.VortexMixer.Count()) break; //Should now ready to go
                }


                // With fewer cards than the workflow needs, the operator is asked to Retry or
                // Cancel. For example, when 2 are needed and only address 1 answers, the message
                // says "Only 1 Found".
                if (addressFoundCounter != AppGlobals.VortexMixer.Count())
                {
                    CommandBase.Graphic(EnumGraphicCommandID.BufferRack, new string[] { "0" });
                    Thread.Sleep(50);

                    string wasAreVerbs = AppGlobals.VortexMixer.Count() > 1 ? "Vortex Mixers are" : "Vortex Mixer is";
                    string foundMsgPart = addressFoundCounter >= 1 ? "Only " + addressFoundCounter.ToString() + " Found" : "None found";
                    // The text after the last comma, "Retry|Cancel", gives the button labels for
                    // the question.
                    string notInitMsg = string.Format("{1} {2} required by this workflow. {3}.{0}Check if Vortex Mixer is connected and switched on.{0}Check the communications cables.{0}{0}Click 'Retry' to try again or{0}'Cancel' to abort the workflow.,Retry|Cancel", System.Environment.NewLine, AppGlobals.VortexMixer.Count(), wasAreVerbs, foundMsgPart);

                    //Show MsgBox with retry -> return false on cancel
                    Msg.dialogReply = DialogResult.None;
                    // The reply is cleared before the question is raised, so an earlier answer
                    // does not end the wait.
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.YesNoQuestion, notInitMsg);
                    // Checks the string reply every 40 ms; there is no timeout, so the thread
                    // stays here until the operator answers.
                    while (true) //wait for reply
                    {
                        Thread.Sleep(40);
                        if (Msg.GetStringReply() == "Retry")
                        {
                            break;
                        }
                        if (Msg.GetStringReply() == "Cancel")
                        {
                            Msg.dialogMessage = "";
                            // Sets the cause reported for the cancelled workflow.
                            CommandBase.IsCancelledMsg = "Cause: Vortex Mixer is not Initialising.";

                            return false; //user wants to cancel
                        }
                    }

                    Thread.Sleep(50);
                    CommandBase.Graphic(EnumGraphicCommandID.BufferRack, new string[] { string.Format("{0},{1}", 1, "Detecting Vortex Mixers...") });

                    // Counters are reset so the next pass detects again from address 1.
                    addressFoundCounter = 0;
                    addressesFound.Clear();

                    //Let all mixers initialise as much as possible before next detect loop.
                    Thread.Sleep(500);
                }
                else break;
            }

            // Each found card gets an 'I' command. When it does not reply OK, the operator is
            // asked again, and 'I' is resent every 0.75 s until it replies OK or the operator
            // cancels.
            for (int addressLoop = 0; addressLoop != addressFoundCounter; addressLoop++)
            {
                // The field is overwritten per card, so afterwards it holds the last address
                // initialised, which Home uses.
                accessoryAddress = addressesFound[addressLoop];
                try
                {
                    // Init returns the VortexMixer State, with 5 meaning ,'not initialised' or ‘in faulted state'
                    SamplerResponse sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, 'I'.ToString());
                    string response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                    if (response == METHOD_IN_USE)
                    {
                        do
                        {
                            Thread.Sleep(20);
                            sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, 'I'.ToString());
                            response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                        } while (response == METHOD_IN_USE);
                    }

                    // A null reply counts as a failure as well as a non-OK code.
                    if (sr == null || sr.CompletionCode != CompletionCode.OK)
                    {
                        int attempts = 0;
                        DebugHelper.WriteDebugError(string.Format("_7505 Vortex Mixer Initialisation failed!   Command:{0}   RetVal={1}   Attempts:{2}", 'I'.ToString(), sr == null ? "?" : sr.CompletionCode.ToString(), attempts + 1));

                        do
                        {
                            Thread.Sleep(750); //try init every 0.75 sec

                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.BufferRack, "0");

                            string notInitMsg = string.Format("Vortex Mixer is not Initialising.{0}Check if Vortex Mixer is connected and switched on.{0}Check the communications cables.{0}{0}Click 'Retry' to try again or{0}'Cancel' to abort the workflow.,Retry|Cancel", System.Environment.NewLine);
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.YesNoQuestion, notInitMsg);
                            // The reply is read once right after the question is raised; Cancel
                            // ends StartHome with false, and any other value goes straight on to
                            // another 'I'.
                            if (Msg.GetStringReply() == "Cancel")
                            {
                                Msg.dialogMessage = "";
                                CommandBase.IsCancelledMsg = "Cause: Vortex Mixer is not Initialising.";

                                return false;
                            }
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.BufferRack, "1" + ", " + "Initialising Vortex Mixer...");

                            sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, 'I'.ToString());
                            response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                            if (response == METHOD_IN_USE)
                            {
                                do
                                {
                                    Thread.Sleep(20);
                                    sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, 'I'.ToString());
                                    response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                                } while (response == METHOD_IN_USE);
                            }
                        } while (sr == null || sr.CompletionCode != CompletionCode.OK);

                        Thread.Sleep(500);//give it chance to spin up before next round
                    }
                }
                finally
                {
                    // The buffer-rack graphic is cleared for each card, even when the loop exits
                    // by return or exception.
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.BufferRack, "0");
                }
            }

            return true;
        }

        /// <summary>
        /// Sends 'I' to the address left in the accessoryAddress field and waits with
        /// WaitForRackReady after each send. OK on the first non-null reply; ABORT after four null
        /// replies 100 ms apart.
        /// </summary>
        public CompletionCode Home()
        {
            if (Mode.IsDemo)
            {
                return CompletionCode.OK;
            }

            if (AppGlobals.VortexMixer.Count() == 0)
            {
                return CompletionCode.OK;
            }


            // Counts sends; the check at the end of the loop stops it after four.
            int attempt = 0;
            SamplerResponse sr = null;
            do
            {
                // Init returns the VortexMixer State, with 5 meaning ,'not initialised' or ‘in faulted state'
                sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, 'I'.ToString());
                string response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                if (response == METHOD_IN_USE)
                {
                    do
                    {
                        Thread.Sleep(20);
                        sr = SendAccessoryCommand(accessoryAddress, digitalPortOut, digitalPortIn, 'I'.ToString());
                        response = new string(sr != null ? sr.Buffer : DEFAULT_RESPONSE);
                    } while (response == METHOD_IN_USE);
                }

                // Wait a tick if Init command failed...
                if (!WaitForRackReady(accessoryAddress))
                {
                    // Not homed..
                    return CompletionCode.ABORT;
                }

                // Any non-null reply counts as homed, whatever completion code it carries.
                if (sr != null)
                {
                    return CompletionCode.OK;
                }

                Thread.Sleep(100);//give it chance to home
            }
            while (++attempt < 4);// 4 tries...

            return CompletionCode.ABORT;
        }

        public bool InIdle(int accessoryAddress)
        {
            if (VortexMixerStatus(accessoryAddress, digitalPortOut, digitalPortIn, checkForErrorsAndDisplayMessage: false) == VORTEX_MIXER_STATE.IDLE)
                return true;

            return false;
        }

        /// <summary>
        /// Turns the third message character into a code. Digits '0' to '9' give their value, which
        /// is outside both valid ranges, so they come back as _RESPONSE; any other character gives
        /// its character code, so code 98 stays 98.
        /// </summary>
        private COMPLETION_CODE GetCompletionCode(SamplerResponse sr, string retCmd)
        {
            if (sr == null) return COMPLETION_CODE._CS_NULL; //100

            char cc = sr.Message[2];
            int retVal = (cc > 47 && cc < 58) ? Convert.ToInt16(cc.ToString()) : Convert.ToInt16(cc);

            if (ValidCompletionCode(retVal)) return (COMPLETION_CODE)retVal;

            return COMPLETION_CODE._RESPONSE; //98
        }

        bool ValidCompletionCode(int state)
        {
            // Valid codes are 20 to 26 and 96 to 100; anything else is reported as a bad response
            // by GetCompletionCode.
            return ((state >= 20 && state <= 26) ||
                (state >= 96 && state <= 100));
        }

        /// <summary>
        /// Blocks until the card reports IDLE and marks it -1 in running; it returns true on every
        /// path that does not throw. Manual mode returns at once.
        /// </summary>
        public bool WaitForRackReady(int accessoryAddress, wfDeckGroup dg = null)
        {
            // The watchdog is stopped first, so its status reads do not run at the same time as
            // the polling here.
            StopVortexTimer();

            if (CommandBase.ProcessMode != EnumProcessMode.MANUAL)
            {
                bool atCorrectBay = false;
                bool usingCorrectAcc = false;

                // Checks that a mixer is fitted at the rack's bay and that the rack is the class
                // that goes with it.
                if (dg != null)
                {
                    atCorrectBay = AppGlobals.VortexMixer.IsInstalledAtBay(dg.CurrentRack.Position);
                    usingCorrectAcc = dg.CurrentRack.ClassID == AppGlobals.VortexMixer.GetOverRackClassID(dg.CurrentRack.Position);
                }
                // With no deck group, a matching bay and rack, or a pending WaitForDone from
                // Vortex, it waits; otherwise it returns true without polling.
                if (dg == null || (atCorrectBay && usingCorrectAcc) || Status.WaitForDone) //dg == null is TOOL::Vortexing Setup..
                {
                    if (Mode.IsDemo)
                    {
                        Thread.Sleep(500);
                        // A demo slot still at Nothing means no demo run was started, so there is
                        // nothing to wait for.
                        if (DemoVortexing[accessoryAddress] == DemoVortexMixerState.Nothing)
                        {
                            Status.WaitForDone = false;
                            return true;
                        } //Initial setting
                        // Waits until the demo slot reads FinishedShaking, checking every 40 ms;
                        // only VortexIdleCheck writes that state.
                        while (DemoVortexing[accessoryAddress] != DemoVortexMixerState.FinishedShaking)
                        {
                            Thread.Sleep(40);
                        }
                        Thread.Sleep(500);
                        Status.WaitForDone = false;
                        AppGlobals.VortexMixer.running[accessoryAddress] = -1;
                        return true;
                    }

                    VORTEX_MIXER_STATE ss = VORTEX_MIXER_STATE.UNKNOWN;
                    bool ranOnce = false;

                    // Polls every 40 ms with prompts enabled, with no upper limit; a cancelled
                    // prompt leaves this loop by exception.
                    while (true)
                    {
                        ss = VortexMixerStatus(accessoryAddress, digitalPortOut, digitalPortIn, checkForErrorsAndDisplayMessage: true);
                        if (ss == VORTEX_MIXER_STATE.IDLE)
                        {
                            // Marked -1 so that AbortRunningVortexMixers skips this card.
                            AppGlobals.VortexMixer.running[accessoryAddress] = -1;
                            break;
                        }
                        else if (ss == VORTEX_MIXER_STATE.RUN_VORTEX_MIXER)
                        {
                            // Records that the card was seen mixing, which adds a 500 ms pause
                            // after it goes idle.
                            ranOnce = true;
                        }

                        Thread.Sleep(40);
                    }

                    //To make sure that the running vortex mixer has actually started, otherwise just assume the next workflow is quick and the mixer didn't have time to start.
                    if (ranOnce)
                    {
                        Thread.Sleep(500);
                    }
                    // Cleared so that a later call with a deck group that does not match does not
                    // wait again.
                    Status.WaitForDone = false;
                }
            }
            return true;
        }

        /// <summary>
        /// Whole seconds left before targettime, cut toward zero and negative once it has passed;
        /// for a target 29.6 s away the result is "29".
        /// </summary>
        private string GetTimeRem()
        {
            TotalRemSec = -1;
            TotalRemSec = (int)(this.targettime - DateTime.Now).TotalSeconds;
            return string.Format("{0}", TotalRemSec);
        }

        /// <summary>
        /// Starts the 'Vortex Mixer' attached/running watchdog.. running once per second.
        /// </summary>
        private void SetVortexTimer()
        {
            // The old timer is released first, so only one watchdog ticks for this instance.
            StopVortexTimer();

            VortexIdleTimer = new System.Timers.Timer();
            VortexIdleTimer.Elapsed += VortexIdleCheck;
            // Each tick stops this timer, and VortexIdleCheck starts a new one when it needs
            // another tick, so ticks never overlap.
            VortexIdleTimer.Interval = VortexMixerIdleCheckInterval;
            VortexIdleTimer.Enabled = true;
            VortexIdleTimer.Start();
        }

        /// <summary>
        /// Stops and releases the idle check timer.
        /// </summary>
        private void StopVortexTimer()
        {
            // Another thread already clearing the timer is left to finish; this call does nothing.
            if (stopVortexTimerInUse)
                return;
            try
            {
                stopVortexTimerInUse = true;
                
                if (VortexIdleTimer != null)
                {
                    VortexIdleTimer.Stop();
                    // The reference is dropped after Stop; AbortVortex checks for null to see
                    // whether a run is being watched.
                    VortexIdleTimer = null;
                }
            }
            finally
            {
                stopVortexTimerInUse = false;
            }
        }

        /// <summary>
        /// Timer to check the Vortex Mixer elements while it's attached and running..
        /// </summary>
        private void VortexIdleCheck(Object sender, EventArgs e)
        {
            // Stops itself first, then starts a new timer at the end only if the run should still
            // be watched.
            StopVortexTimer();

            //update time remaining
            CommandBase.Graphic(EnumGraphicCommandID.Tool_euutvortexshake, new string[] { "1", GetTimeRem(), accessoryAddress.ToString() });

            // While the system is waiting on another done or state, the card is not polled this
            // tick, and the next tick is scheduled.
            if (AppGlobals.WaitingForDone || AppGlobals.WaitingForState)
            {
                SetVortexTimer();
                return;
            }

            try
            {
                // A stop request forces the remaining time to zero and aborts all running mixers
                // before the check below.
                if (workflowStopped)
                {
                    TotalRemSec = 0;
                    workflowStopped = false;
                    AbortRunningVortexMixers();
                }
                if (Mode.IsDemo)
                {
                    // Uses the TotalRemSec that GetTimeRem set above for the graphic; at zero or
                    // below the demo run is done.
                    if (TotalRemSec <= 0)
                    {
                        StopVortexTimer();
                        // Moving this slot to FinishedShaking releases the demo waits in Vortex
                        // and WaitForRackReady.
                        DemoVortexing[accessoryAddress] = DemoVortexMixerState.FinishedShaking;
                        CommandBase.Graphic(EnumGraphicCommandID.Tool_euutvortexshake, new string[] { "0", "0", accessoryAddress.ToString() });
                        Status.WaitForDone = false;

                        //***************
                        CommandBase.AddWFReportEvent(TaskProcedureAction.StopVortexMixing, "Vortex Mixer " + accessoryAddress.ToString(), "");
                        //***************
                        return;
                    }
                    else DemoVortexing[accessoryAddress] = DemoVortexMixerState.Shaking;
                }
                else
                {
                    // Real mode ends the watch at the first IDLE status, clears WaitForDone and
                    // reports the end of mixing; addToQueue is false for this read.
                    if (VortexMixerStatus(accessoryAddress, digitalPortOut, digitalPortIn, addToQueue: false, checkForErrorsAndDisplayMessage: true) == VORTEX_MIXER_STATE.IDLE)
                    {
                        StopVortexTimer();
                        CommandBase.Graphic(EnumGraphicCommandID.Tool_euutvortexshake, new string[] { "0", "0", accessoryAddress.ToString() });
                        Status.WaitForDone = false;

                        //***************
                        CommandBase.AddWFReportEvent(TaskProcedureAction.StopVortexMixing, "Vortex Mixer " + accessoryAddress.ToString(), "");
                        //***************

                        return;
                    }
                }
            }
            catch (Exception ee)
            {
                // Errors are written to the console, and the tick continues to the lost-comms
                // check below.
                Console.WriteLine(ee.StackTrace);
            }

            // After a cancelled comms prompt the watch ends here, and the flag is cleared.
            if (workflowEndedDueToLostComms)
            {
                workflowEndedDueToLostComms = false;
                return;
            }

            SetVortexTimer();
            return;
        }

        /// <summary>
        /// A status read with prompts enabled; it sends an initialise only when the card reports
        /// UNINITIALISED, through VortexMixerStatus.
        /// </summary>
        public VORTEX_MIXER_STATE Init(int accAddress, int portOut, int portIn)
        {
            return VortexMixerStatus(accAddress, portOut, portIn, checkForErrorsAndDisplayMessage: true);
        }

        /// <summary>
        /// Reads one status value for accAddress. With checkForErrorsAndDisplayMessage false it
        /// does a single read and returns its state. With it true, the loop re-initialises an
        /// UNINITIALISED card, waits out INITIALISE, and re-reads or prompts on repeated faults
        /// until it has a state to return.
        /// </summary>
        public VORTEX_MIXER_STATE VortexMixerStatus(int accAddress, int portOut, int portIn, bool addToQueue = true, bool checkForErrorsAndDisplayMessage = true)
        {
            // The existing comment covers manual mode; demo mode returns IDLE as well, so both
            // skip the bus entirely.
            if (Mode.IsDemo || CommandBase.ProcessMode == EnumProcessMode.MANUAL)//If we are in manual then return immediately as vortex mixer wont be shaking.
            {
                return VORTEX_MIXER_STATE.IDLE;
            }

            // A second caller while a read is in progress gets BUSY; loops that treat BUSY as
            // still running simply poll again.
            if (VortexStatus_methodInUse)
            {
                return VORTEX_MIXER_STATE.BUSY;
            }

            VortexStatus_methodInUse = true;

            try
            {
                // Stands in for a null reply's buffer so the METHOD_IN_USE comparison still gets a
                // string.
                char[] nonchar = { (char)(' ') };

                SamplerResponse sr = null;
                string response = "";

                //these 3 count the faults of each kind..
                int faultyTimeoutCount = 0, unknownTimeoutCount = 0, nullTimeoutCount = 0;
                // ErrorTracking result for the current read: 0 means usable, 1 means a fault to
                // retry, 2 means a fault limit was passed.
                int errorsAndWarnings = 0;

                // This override text is used for the UNINITIALISED and INITIALISE prompts; the
                // fault-limit prompt uses ShowCommsError's default text.
                string lostCommsMsg = string.Format("Vortex Mixer Initialisation Error.{0}{0}Click 'Retry' to try again or{0}'Cancel' to abort the workflow.,Retry|Cancel", System.Environment.NewLine);
                // Each continue re-reads the status; the condition is the same flag, so only the
                // error-checking path ever repeats.
                do
                {
                    sr = AccessoryBase.GetStatus(accAddress, portOut, portIn);
                    response = new string(sr != null ? sr.Buffer : nonchar);
                    // Waits out METHOD_IN_USE at 50 ms intervals, with no limit.
                    if (response == METHOD_IN_USE)
                    {
                        do
                        {
                            Thread.Sleep(50);
                            sr = AccessoryBase.GetStatus(accAddress, portOut, portIn);
                            response = new string(sr != null ? sr.Buffer : nonchar);
                        } while (response == METHOD_IN_USE);
                    }
                    
                    if (checkForErrorsAndDisplayMessage)
                    {
                        VORTEX_MIXER_STATE ss = GetVortexMixerState(sr, GET_STATUS.ToString());

                        if (ss == VORTEX_MIXER_STATE.UNINITIALISED)
                        {
                            // A successful initialise sends the loop back for a fresh status read.
                            if (AccessoryBase.Initialise(accAddress, portOut, portIn, false) == COMPLETION_CODE.OK)
                            {
                                continue;
                            }
                            else
                            {
                                // ShowCommsError either returns true on Retry or throws on Cancel,
                                // so a failed initialise always ends in either a re-read with the
                                // counters reset or an exception.
                                if (ShowCommsError(ss, lostCommsMsg))
                                {
                                    //10-6-14: reset error counters.. now that retry occured..
                                    nullTimeoutCount = unknownTimeoutCount = faultyTimeoutCount = 0;
                                    continue;
                                }
                            }
                        }

                        // The card is still initialising: it is polled every 100 ms, and after 70
                        // polls, about 7 seconds, the operator is asked to retry.
                        if (ss == VORTEX_MIXER_STATE.INITIALISE)
                        {
                            int idleLoopCount = 0;
                            bool breakAndContinue = false; //for occurence of ShowCommsError() Case.. -> continue in outer while()
                            do
                            {
                                // The count goes above 70 before the prompt is shown, and a Retry
                                // resets it and restarts the outer loop.
                                if (++idleLoopCount > 70 && ShowCommsError(ss, lostCommsMsg))
                                {
                                    //10-6-14: reset error counters -> retry -> ok = good
                                    nullTimeoutCount = unknownTimeoutCount = faultyTimeoutCount = idleLoopCount = 0;
                                    breakAndContinue = true;
                                    break;
                                }
                                Thread.Sleep(100);
                                sr = AccessoryBase.GetStatus(accAddress, portOut, portIn);
                                response = new string(sr != null ? sr.Buffer : nonchar);
                                ss = GetVortexMixerState(sr, GET_STATUS.ToString());

                            } while (ss == VORTEX_MIXER_STATE.INITIALISE);

                            if (breakAndContinue)
                            {
                                continue;
                            }
                        }

                        // At most four faults of one kind are tolerated; the fifth FAULT, UNKNOWN
                        // or null reply gives 2 and a prompt. Each kind is counted on its own, so
                        // four of each still gives 1.
                        errorsAndWarnings = ErrorTracking(ss, 4, ref faultyTimeoutCount, ref unknownTimeoutCount, ref nullTimeoutCount);
                        switch (errorsAndWarnings)
                        {
                            // After Retry the counters are reset and the status is read again.
                            case 2: //ok we're at maximum warnings..
                                {
                                    if (ShowCommsError(ss))
                                    {
                                        //10-6-14: reset error counters.. now that retry occured..
                                        nullTimeoutCount = unknownTimeoutCount = faultyTimeoutCount = 0;
                                        continue;
                                    }
                                    break;
                                }
                            // A fault still under the limit: wait 50 ms and read again.
                            case 1:
                                {
                                    Thread.Sleep(50);
                                    continue;
                                }
                            default:
                                {
                                    break;
                                }
                        }

                        // A usable state (result 0) or a prompt that did not continue ends the
                        // loop.
                        break;
                    }
                    else break;
                } while (checkForErrorsAndDisplayMessage);

                // The state is parsed again from the last reply, so the value returned matches the
                // final read.
                return GetVortexMixerState(sr, GET_STATUS.ToString());
            }
            catch (Exception e)
            {
                // Anything thrown inside, the StoppedException from a cancelled prompt included,
                // leaves as a plain Exception with its message added.
                throw new Exception("Error: _7505 -> VortexMixerStatus() - " + e.Message);
            }
            finally
            {
                // The guard is released on every exit path, so later callers are not stuck getting
                // BUSY.
                VortexStatus_methodInUse = false;
            }
        }

        /// <summary>
        /// Adds the current state to its own counter and returns 1 for FAULT, UNKNOWN or a null
        /// reply, and 0 for any other state. It returns 2 when any single counter is above
        /// maxAllowableFaults, even on a reading that counted nothing.
        /// </summary>
        int ErrorTracking(VORTEX_MIXER_STATE state, int maxAllowableFaults, ref int faultCount, ref int unknownCount, ref int nullCount)
        {
            int errorsAndWarnings = 0;

            if (state == VORTEX_MIXER_STATE.FAULT)
            {
                ++faultCount;
                errorsAndWarnings = 1;
            }
            if (state == VORTEX_MIXER_STATE.UNKNOWN)
            {
                ++unknownCount;
                errorsAndWarnings = 1;
            }
            if (state == VORTEX_MIXER_STATE.SAMPLER_RESPONSE_NULL)
            {
                ++nullCount;
                errorsAndWarnings = 1;
            }

            // Compared one counter at a time: with a limit of 4, a fifth FAULT gives 2, but 4
            // faults plus 4 unknowns do not.
            if (faultCount > maxAllowableFaults || unknownCount > maxAllowableFaults || nullCount > maxAllowableFaults)
            {
                errorsAndWarnings = 2;
            }

            return errorsAndWarnings;
        }

        /// <summary>
        /// A null response gives SAMPLER_RESPONSE_NULL. Otherwise the message must be longer than
        /// two characters and its second character must match retCmd; the third character minus '0'
        /// gives the state, e.g. "?Q6" gives IDLE (6). Any other message gives UNKNOWN.
        /// </summary>
        public VORTEX_MIXER_STATE GetVortexMixerState(SamplerResponse sr, string retCmd)
        {
            if (sr == null)
            {
                return VORTEX_MIXER_STATE.SAMPLER_RESPONSE_NULL;
            }

            if (sr.Message.Length > 2)
            {
                if (retCmd == sr.Message[1].ToString())
                {
                    const int peekOffset = (int)'0';
                    // Offsetting by '0' lets states above 9 arrive as the characters after '9':
                    // ':' gives 10 and '?' gives 15.
                    int retVal = sr.Message[2] - peekOffset;
                    // Values that are not enum members, e.g. 3 from '3', become UNKNOWN.
                    if (ValidVortexMixerState(retVal)) return (VORTEX_MIXER_STATE)retVal;

                    return VORTEX_MIXER_STATE.UNKNOWN;
                }
            }

            return VORTEX_MIXER_STATE.UNKNOWN;
        }

        public bool ValidVortexMixerState(int state)
        {
            // Accepts exactly the nine values of VORTEX_MIXER_STATE.
            return (state == (int)VORTEX_MIXER_STATE.UNINITIALISED ||
                state == (int)VORTEX_MIXER_STATE.IDLE ||
                state == (int)VORTEX_MIXER_STATE.BUSY ||
                state == (int)VORTEX_MIXER_STATE.FAULT ||
                state == (int)VORTEX_MIXER_STATE.INITIALISE ||
                state == (int)VORTEX_MIXER_STATE.RUN_VORTEX_MIXER ||
                state == (int)VORTEX_MIXER_STATE.ABORT ||
                state == (int)VORTEX_MIXER_STATE.UNKNOWN ||
                state == (int)VORTEX_MIXER_STATE.SAMPLER_RESPONSE_NULL);
        }

        /// <summary>
        /// Asks the operator to Retry or Cancel and waits for the answer. Retry returns true;
        /// Cancel marks the workflow as ended by lost comms and throws StoppedException, so this
        /// method never returns false.
        /// </summary>
        private bool ShowCommsError(VORTEX_MIXER_STATE ss, string overrideMsg = "")
        {
            // With no UI callback registered there is no one to ask, so it throws at once.
            if (wfGraphicRouter.CallbackSet())
            {
                string notInitMsg = string.Format("Vortex Mixer Communications Error.{0}{0}Check if Vortex Mixer is connected and switched on.{0}Check the communications cables.{0}{0}Click 'Retry' to try again or{0}'Cancel' to abort the workflow.,Retry|Cancel", Environment.NewLine);
                // A non-empty override text replaces the default message.
                if (overrideMsg.Length > 0)
                    notInitMsg = overrideMsg;

                //Show MsgBox with retry -> throw on cancel
                Msg.dialogReply = DialogResult.None;
                // The reply is reset before the question is raised, so a Retry from an earlier
                // prompt cannot end this wait.
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.YesNoQuestion, notInitMsg);
                while (true) //wait for reply
                {
                    // Checks the dialog result every 50 ms with no timeout.
                    Thread.Sleep(50);
                    if (Msg.dialogReply == DialogResult.Cancel)
                    {
                        Msg.dialogMessage = "";
                        CommandBase.IsCancelledMsg = string.Format("Cause: {1}[STATE:{0}]", ss.ToString(), COMMS_ERROR_HEADING);

                        // Set before throwing so the watchdog, on its next pass, stops instead of
                        // rescheduling.
                        workflowEndedDueToLostComms = true;

                        throw new StoppedException(string.Format("{0}: Lost comms during run[STATE:{1}]", COMMS_ERROR_HEADING, ss.ToString()));
                    }
                    if (Msg.dialogReply == DialogResult.Retry) break;
                }

                return true;
            }
            else
            {
                // The console line depends on the setting; the exception below is thrown either
                // way.
                if (CommonSettings.Write_To_Console)
                    Console.WriteLine("ShowCommsError() -> wfGraphicRouter Event Handler not set![STATE:" + ss.ToString() + "]");

                throw new StoppedException("ShowCommsError() -> wfGraphicRouter Event Handler not set![STATE:" + ss.ToString() + "]");
            }
        }
    }
}
