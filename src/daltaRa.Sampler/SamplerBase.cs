/*
 * Sends text commands to the sampler instrument over a serial port and reads framed replies,
 * resending, re-reading or reconnecting according to the completion code in each reply. The
 * SendCommand_Command overloads all end in the six-argument version. It makes callers take turns
 * through the m_sendingCommand and m_secondaryThreadIsWaiting flags, sends under a static lock and
 * reads through ReadResponse, which waits on its own serialPortIsBeingRead flag.
 * SendConnect_Command repeats this loop with its own flag and a smaller empty-reply limit.
 * INVALID_COMMAND and FAULT_DETECTED replies lead to ShowShutDownError, which logs the error,
 * records an aborted workflow event and ends the process. The Show… helpers fire modal deck and
 * accessory messages and return the reply from Msg.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.IO.Ports;
using System.Linq;
using System.Windows.Forms;

// Custom namespaces
using daltaRa.Common;
using static daltaRa.Common.WF_RUN_TIME;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.CSPopup;
using daltaRa.Common.CommandLogs;
using daltaRa.Database.WorkflowReports;
using daltaRa.Data;

namespace daltaRa.Sampler
{
    public class SamplerBase : IDisposable
    {
        /// <summary>
        /// Static, so it is shared by every SamplerBase instance. SendCommand_Command holds it
        /// around each send-then-read pair, so one caller's reply is not read in the middle of
        /// another caller's send.
        /// </summary>
        private static readonly Object _object = new Object();
        #region PRIVATE VARIABLES

        /// <summary>
        /// Static flag read by the three-argument SendCommand_Command. While it is true, a
        /// re-entrant call sends its command directly and clears the flag, instead of running the
        /// simulation-mode check again.
        /// </summary>
        private static bool recursiveCall = false;
        /// <summary>
        /// ReadResponse treats the buffer as one complete reply once it starts with SOM and ends
        /// with EOM. GetFirmwareInfo writes the same two values as raw bytes 2 and 3 around its
        /// frame.
        /// </summary>
        private char EOM = (Char)0x03;
        private char SOM = (Char)0x02;
        eTimer et = new eTimer();
        /// <summary>
        /// Used only by Wait. Each unsuccessful read adds this value to Wait's elapsed count.
        /// </summary>
        private int m_responsePollTime = 200; // milliseconds

        private object m_syncRoot = new object();
        /// <summary>
        /// Limit that Wait compares against the sum of poll intervals. It is not applied to the
        /// serial port itself.
        /// </summary>
        private int m_timeout = 1000; // milliseconds

        protected string m_currentCommand; //added for command logs, this stores the most recent command issued

        /// <summary>
        /// Gets/sets the amount of time (in milliseconds) that passes between checking
        /// the serial port for a response.
        /// <note>If the time between checking is too short there may be performance 
        /// issues</note>
        /// </summary>
        /// 
        public int ResponsePollTime
        {
            get
            {
                return m_responsePollTime;
            }
            set
            {
                m_responsePollTime = value;
            }
        }

        /// <summary>
        /// Gets or sets the serial port object used to communicate with the
        /// sampler instrument.
        /// </summary>
        public const string K_CATEGORY_COMMS = "Serial Port";
        /// <summary>
        /// ReadResponse checks IsOpen through this property, while the other methods use the
        /// m_serialPort field directly. Both refer to the same object. If it is null, ReadResponse
        /// fails and reports "[SAMPLER:]Read response timed out".
        /// </summary>
        [Category(K_CATEGORY_COMMS)]
        public SamplerSerialPort SerialPort
        {
            get
            {
                return m_serialPort;
            }
            set
            {
                m_serialPort = value;
            }
        }

        public object SyncRoot
        {
            get
            {
                return m_syncRoot;
            }
        }

        /// <summary>
        /// Gets or sets the amount of time (in milliseconds) that passes between sending
        /// a command and receiving a completion code before an exception is thrown.
        /// </summary>
        public int Timeout
        {
            get
            {
                return m_timeout;
            }
            set
            {
                m_timeout = value;
            }
        }
        #endregion

        /// <summary>
        /// Busy flag for ReadResponse. A second reader sleeps in 5 ms steps until the first
        /// reader's finally block clears it, so only one read drains the port at a time.
        /// </summary>
        bool serialPortIsBeingRead = false;
        protected bool m_doingInit = false;
        protected bool m_doingPartialInit = false;
        protected SamplerSerialPort m_serialPort;
        private CompletionCode mLastError = CompletionCode.SUCCESS;

        /// <summary>
        /// Reset to 0 at the start of every SendCommand_Command and SendConnect_Command call, and
        /// incremented once per reconnect attempt. Because it is public, it keeps its last value
        /// after the call returns.
        /// </summary>
        public int ReconnectCounter = 0;
        System.Diagnostics.Stopwatch ReconnectTimer = new System.Diagnostics.Stopwatch();

        /// <summary>
        /// Receives the IN, EMPTY_RESPONSE, RECONNECT, DC_VOLTAGE, exception and SHUTDOWN_ERROR
        /// entries written by this class.
        /// </summary>
        public CommandLogsService CommandLogsService = new CommandLogsService();

        public CompletionCode LastError
        {
            get { return mLastError; }
        }

        /// <summary>
        /// True while a SendCommand_Command call owns the port. It is cleared on success, on
        /// several error codes and always in finally.
        /// </summary>
        protected bool m_sendingCommand;
        /// <summary>
        /// Set by a caller that found m_sendingCommand true and is waiting for it. Any later caller
        /// first waits for this flag to clear, so at most one caller waits on m_sendingCommand at a
        /// time.
        /// </summary>
        protected bool m_secondaryThreadIsWaiting;

        /// <summary>
        /// Turn-taking flag for SendConnect_Command only. It is separate from m_sendingCommand.
        /// </summary>
        protected bool m_sendingConnectCommand;

        protected bool m_gettingStatus;

        public event EventHandler<SamplerResponseEventArgs> CommandError;
        /// <summary>
        /// Raised only when SendCommand_Command or SendConnect_Command gets SUCCESS. The handler
        /// receives the full command string and the response.
        /// </summary>
        public event EventHandler<SamplerResponseEventArgs> CommandResponse;

        /// <summary>
        /// Holds the command letter (the text before the first comma) of the most recent
        /// SendCommand_Command call.
        /// </summary>
        string lastCmd = "";

        /// <summary>
        /// True here and not changed in this class. It makes the send methods use the NEW_COMMS__
        /// constants instead of the caller's EmptyResponses argument and
        /// AppGlobals.maxReconnectAttempts.
        /// </summary>
        private bool m_useNewComms = true;

        /// <summary>
        /// Used only by ShowShutDownError to record and save the aborted-workflow report event.
        /// </summary>
        IWorkflowReportsService _workflowReportsService;

        public SamplerBase()
        {
            _workflowReportsService = new WorkflowReportsService();
        }
        #region IDisposable Members

        /// <summary>
        /// Runs the virtual Dispose(true) and then suppresses finalization. This follows the
        /// standard .NET dispose pattern.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Empty in this class. A derived class can override it to release what it owns when
        /// disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Sends cmd with exceptionOnError true and addToQueue true, through the simulation-mode
        /// check in the three-argument overload.
        /// </summary>
        public SamplerResponse SendCommand_Command(string cmd)
        {
            return SendCommand_Command(cmd, true, true);
        }

        /// <summary>
        /// Before sending cmd, it pushes a pending simulation-mode change to the instrument once.
        /// It then sends cmd with a delay of 5 and an empty-reply limit of 10. Any exception from
        /// the simulation-mode step is swallowed, so cmd is still sent.
        /// </summary>
        public SamplerResponse SendCommand_Command(string cmd, bool exceptionOnError, bool addToQueue = true)
        {
            try
            {
                // SimModeChanged is cleared only after the EEPROM check (and the "y" command, if
                // needed) finishes without throwing. A failure here leaves it set, so the next
                // call tries again.
                if (CommonSettings.SimModeChanged)
                {
                    if (recursiveCall)
                    {
                        // Re-entrant path. A call made while the outer call is inside the
                        // simulation-mode block goes straight to the six-argument send and resets
                        // the flag.
                        SamplerResponse sresp = SendCommand_Command(cmd, exceptionOnError, 5, 10, true, false);
                        recursiveCall = false;
                        return sresp;
                    }
                    else
                    {
                        // The flag is raised before the EEPROM read. Any SendCommand_Command call
                        // that happens during the read takes the re-entrant branch instead of
                        // repeating this block.
                        recursiveCall = true;
                        // Check to see if the Set Mode parameter is enabled.
                        if (daltaRaSampler.Instance.ReadEEPROM_asInt(21) == 1)
                        {
                            // For example, with SimulationMode true and EEPROM value 21 equal to
                            // 1, the command sent is "y,1".
                            string strSimMode = CommonSettings.SimulationMode ? "1" : "0";
                            SendCommand_Command(string.Format("{0},{1}", "y", strSimMode), true, 5, 10, addToQueue, false);
                        }
                        CommonSettings.SimModeChanged = false;
                        recursiveCall = false;
                    }
                }
            }
            catch
            {
            }
            // Reached whether the simulation-mode block succeeded, threw or was skipped. The final
            // send always passes addToQueue as true, whatever value the caller gave.
            return SendCommand_Command(cmd, exceptionOnError, 5, 10, true, false);
        }

        /// <summary>
        /// errMsg and matSpan are joined into the format string itself, so any brace characters in
        /// them are read as placeholders by string.Format. The return value is whatever
        /// Msg.GetStringReply gives after the message is fired.
        /// </summary>
        public string ShowAccessoryOverRackLargerThanVortexMixerError(bool fromWorkflow, string errMsg, string matSpan)
        {
            // fromWorkflow picks the last words. With true, the text ends "or click 'Cancel' to
            // abort workflow."; with false, it ends "abort.".
            string msg = string.Format(errMsg +
                "\nRack must be " + matSpan + " pins wide or less.\nPlease replace with a valid rack then click 'Ok' to rescan\n or click 'Cancel' to abort" +
                "{0}", fromWorkflow ? " workflow." : ".");

            // The message is followed by a comma and the labels Cancel|Ok. The same layout is used
            // by every Show… method that reads a reply.
            string param = string.Format("{0},Cancel|Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        /// <summary>
        /// Same layout as the rack-width message. errMsg is also part of the format string here, so
        /// the same brace rule applies.
        /// </summary>
        public string ShowVortexAccessoryBayInstallationError(bool fromWorkflow, string errMsg)
        {
            string msg = string.Format(errMsg +
                "\nPlease move the Vortex Mixer then click 'Ok' to rescan\n or click 'Cancel' to abort" +
                "{0}", fromWorkflow ? " workflow." : ".");

            string param = string.Format("{0},Cancel|Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        /// <summary>
        /// For example, bay1 = 2 and bay2 = 3 give "Vortex Mixers at deck position 2 and 3 are too
        /// close."
        /// </summary>
        public string ShowVortexMixerAccessoryInstallationError(int bay1, int bay2, bool fromWorkflow)
        {
            string msg = string.Format("A Spare deck position must be left between Vortex Mixers." +
                "\nVortex Mixers at deck position {0} and {1} are too close." +
                "\nMove one Vortex Mixer then click 'Ok' to rescan\n or click 'Cancel' to abort" +
                "{2}", bay1, bay2, fromWorkflow ? " workflow." : ".");

            string param = string.Format("{0},Cancel|Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        public string ShowVortexMixerAccessoryInstallationErrorNextToRack(int bay1, int bay2, bool fromWorkflow)
        {
            // The placeholders are swapped: bay1 fills the Rack position and bay2 the Vortex Mixer
            // position. For example, bay1 = 4 and bay2 = 5 give "Vortex Mixer at deck position 5
            // and Rack at Position 4".
            string msg = string.Format("A Spare deck position must be left between a Vortex Mixer and a Rack." +
                "\nVortex Mixer at deck position {1} and Rack at Position {0} are too close." +
                "\nMove Vortex Mixer or Rack then click 'Ok' to rescan\n or click 'Cancel' to abort" +
                "{2}", bay1, bay2, fromWorkflow ? " workflow." : ".");

            string param = string.Format("{0},Cancel|Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        public string ShowMissingRackOnVortexMixerError(string missingRackDescriptionAndIndex = "")
        {
            string msg = "";

            // The argument must be "description|index" with a zero-based index, which is shown
            // plus one. For example, "Tube Rack|2" reports deck position 3. A missing '|' throws
            // IndexOutOfRangeException, a non-numeric index throws FormatException, and null fails
            // on Length. An empty string gives the generic message.
            if (missingRackDescriptionAndIndex.Length > 0)
            {
                msg = string.Format("Failed to find a \"{0}\" on Vortex Mixer at deck position {1}.\nAdd the correct rack then click 'Ok' to rescan\n or click 'Cancel' to abort workflow.",
                missingRackDescriptionAndIndex.Split('|')[0], Convert.ToInt16(missingRackDescriptionAndIndex.Split('|')[1]) + 1);
            }
            else
            {
                msg = string.Format("Failed to find a rack on Vortex Mixer.\nAdd the correct rack then click 'Ok' to rescan\n or click 'Cancel' to abort workflow.");
            }

            string param = string.Format("{0},Cancel|Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        /// <summary>
        /// Offers only Ok and still returns the reply from Msg.
        /// </summary>
        public string ShowShakerIndexMisMatch()
        {
            string msg = string.Format("A Vortex Mix task in the workflow has a rack to shake that is not on a Vortex Mixer.\n" +
                           "Workflow will abort.\n" +
                           "Check that any Vortex Mix tasks have the correct output.");

            string param = string.Format("{0},Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        public string ShowIncompatibleSubRackOnVortexMixerError_RunMode(string accDesc)
        {
            // Commas are removed from accDesc before it is placed in the comma-separated message
            // parameter.
            string msg = string.Format(
                "Invalid Rack found on Vortex Mixer '{0}'.\nAdd the correct rack then click 'Ok' to rescan\n or click 'Cancel' to abort workflow.", accDesc.Replace(",", ""));

            string param = string.Format("{0},Cancel|Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        public string ShowMissingSubRackOnShakerError_RunMode(string accDesc)
        {
            // Commas are removed from accDesc here too, as in the invalid-rack message.
            string msg = string.Format("Vortex Mixer '{0}' is missing a rack.\nAdd the correct rack then click 'Ok' to rescan\nor click 'Cancel' to abort workflow.", accDesc.Replace(",", ""));

            string param = string.Format("{0},Cancel|Ok", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        /// <summary>
        /// The bumper-fault, fault-clearance and forced-park messages all go to ExitApp and show no
        /// text of their own. An empty string is returned only if ExitApp returns.
        /// </summary>
        public string ShowBumperFaultMessage()
        {
            ExitApp();
            return "";
        }

        public void ShowFaultClearanceError()
        {
            ExitApp();
        }

        /// <summary>
        /// Displays an error message and exits the software if the park was forced.
        /// </summary>
        public void ShowForcedParkMessage()
        {
            ExitApp();
        }

        /// <summary>
        /// Fires the OK-only message and returns at once. Unlike the Cancel/OK helpers, it does not
        /// read a reply from Msg.
        /// </summary>
        public void ShowBadToolReadMessage()
        {
            string msg = "Some tools were not read correctly." +
                         "\nBackground processes can effect communication performance." +
                         "\nPlease shutdown any background processes and ensure " +
                         "that only the daltaRa software is running." +
                         "\n\nPress OK to continue...";

            string param = string.Format("{0},OK", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
        }

        /// <summary>
        /// Like ShowBadToolReadMessage, it fires an OK-only message and does not read a reply.
        /// </summary>
        public void ShowCorruptFRIDToolReadMessage()
        {
            string msg = "Error while reading Tool RFID Tag" +
                         "\n\nThe current Tool being scanned may have a corrupt RFID tag." +
                         "\nContact Tech Support if the problem persists." +
                         "\n\nPress OK to continue.";

            string param = string.Format("{0},OK", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
        }

        public string ShowRFIDErrorMessage()
        {
            string msg = "Problem reading rack RFID.\n\nPress OK to scan again or Cancel to abort.";

            string param = string.Format("{0},Cancel|OK", msg);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ModalMessageCommand, param);
            return Msg.GetStringReply();
        }

        /// <summary>
        /// ExitApp runs first. ClearCurrentFault(true) then decides the next step: false leads to
        /// ShowFaultClearanceError and true leads to ShowForcedParkMessage, and both of those call
        /// ExitApp.
        /// </summary>
        public void HandleBumperFault()
        {
            ExitApp();
            if (!daltaRaSampler.Instance.ClearCurrentFault(true))
            {
                ShowFaultClearanceError();
            }
            else
            {
                ShowForcedParkMessage();
            }
        }

        /// <summary>
        /// Issues the accessory stop command before the shutdown dialog is shown.
        /// </summary>
        private void ExitApp()
        {
            StopRunningAccessories();
            Helpers.ShowShutdownDialog();
        }

        /// <summary>
        /// Builds the "S,&lt;whichPCB&gt;" command, frames it by hand and makes up to two attempts.
        /// It returns the reply message on SUCCESS, a fixed text if the port is closed or not
        /// connected, the exception text if anything throws, and "Fail Count:2" when both attempts
        /// fail.
        /// </summary>
        public string GetFirmwareInfo(int whichPCB)
        {
            StringBuilder cmdToSend = new StringBuilder();
            cmdToSend.AppendFormat("{0},{1}",
                                "S",
                                whichPCB);

            string cmd = cmdToSend.ToString();

            MemoryStream ms = null;

            SamplerResponse response_a = null;
            int retries = 0;
            try
            {
                do
                {

                    // Checked on each attempt, so a port that closes between attempts ends the
                    // loop with this message.
                    if (m_serialPort == null || !m_serialPort.IsOpen)
                    {
                        return "Serial Port Closed";
                    }


                    if (!daltaRaSampler.Instance.IsConnected)
                    {
                        return "Serial Port Open but not connected";
                    }

                    // Discards any bytes already waiting, so ReadResponse sees only the reply to
                    // this frame.
                    SamplerSerialPort.Instance.ReadExisting();

                    // The size is only the starting capacity. BinaryWriter writes each char in its
                    // default UTF-8 encoding, so ASCII characters take one byte each. For whichPCB
                    // = 1 the frame is 2 ',' 'S' ',' '1' ',' 3, which is 7 bytes.
                    ms = new MemoryStream((cmd.Length + 10));
                    BinaryWriter bw = new BinaryWriter(ms);

                    bw.Write((byte)2);
                    bw.Write(',');

                    for (int i = 0; i < cmd.Length; i++)
                    {
                        bw.Write(cmd[i]);
                    }

                    bw.Write(',');
                    bw.Write((byte)3);

                    // GetBuffer returns the whole underlying array, which can be longer than what
                    // was written. Position gives the true frame length to send.
                    int numBytes = (int)ms.Position;
                    byte[] buf = ms.GetBuffer();

                    // Sets a 500 ms write timeout on the shared port instance. The setting stays
                    // in place after this method returns.
                    SamplerSerialPort.Instance.WriteTimeout = 500;
                    SamplerSerialPort.Instance.Write(buf, 0, numBytes);

                    response_a = ReadResponse();

                    if (response_a.CompletionCode == CompletionCode.SUCCESS)
                    {
                        return response_a.Message;
                    }

                    retries++;
                }
                while (retries < 2);
            }
            catch (Exception ex)
            {
                return string.Format("[EXCEPTION] GetFirmwareInfo(): {0}", ex.Message);
            }
            finally
            {
                // The finally block disposes the stream on every path, including the early returns
                // inside the loop.
                if (ms != null)
                {
                    ms.Dispose();
                    ms = null;
                }
            }

            if (retries > 0)
            {
                return string.Format("Fail Count:{0}", retries.ToString());
            }

            return string.Empty;
        }

        #endregion

        #region Protected virtual methods

        /// <summary>
        /// Core send loop. It waits its turn, then repeats send-or-read under _object until a reply
        /// code ends the call. Empty replies lead to a resend, a reconnect or a "No Comms"
        /// exception. INVALID_STATE is retried and then polled until the instrument is idle.
        /// INVALID_COMMAND and FAULT_DETECTED shut the program down. Other failures are either read
        /// again or returned, depending on exceptionOnError.
        /// </summary>
        public SamplerResponse SendCommand_Command(string cmd, bool exceptionOnError, int delay, int EmptyResponses = 10, bool addToQueue = true, bool asAccessory = false)
        {
            SamplerResponse response = null;
            // When validateVolumes is set, nothing is sent and a SUCCESS response with an empty
            // message is returned.
            if (AppGlobals.validateVolumes)
            {
                response = new SamplerResponse("");
                response.CompletionCode = CompletionCode.SUCCESS;
                return response;
            }

            bool resend = true;

            // With m_useNewComms true, the limits are 3 reconnect attempts, a resend every 3 empty
            // replies, and reconnect or failure after more than 5 empty replies.
            int MaxReconnectAttempts = m_useNewComms ? NEW_COMMS__MAX_RECONNECT_ATTEMPS : AppGlobals.maxReconnectAttempts;
            ReconnectCounter = 0;
            int MaxResends = m_useNewComms ? NEW_COMMS__MAX_RESENDS : EmptyResponses;

            int timoutWithNoComms = m_useNewComms ? NEW_COMMS__MAX_EMPTY_RESPONSES : 30;

            bool noCommsError = false;

            // ReConnect is called with this flag set. The first call made while it is set skips
            // the waiting and consumes the flag. A nested call on the same thread would otherwise
            // wait forever, because the outer call still has m_sendingCommand set to true.
            if (AppGlobals.recursiveCallForSendCommand)
            {
                AppGlobals.recursiveCallForSendCommand = false;
            }
            else
            {
                // Turn-taking works in two steps. A second caller that finds m_sendingCommand set
                // raises m_secondaryThreadIsWaiting and waits. A third caller waits first on that
                // flag until the second caller clears it. With addToQueue false, a busy port
                // returns null instead of waiting.
                if (m_secondaryThreadIsWaiting)
                {
                    if (addToQueue == false)
                    {
                        return null;
                    }

                    while (m_secondaryThreadIsWaiting == true)
                    {
                        System.Threading.Thread.Sleep(5);
                    }

                }

                if (m_sendingCommand)
                {
                    if (addToQueue == false)
                    {
                        return null;
                    }

                    m_secondaryThreadIsWaiting = true;
                    while (m_sendingCommand == true)
                    {
                        System.Threading.Thread.Sleep(5);
                    }
                }
            }

            try
            {
                // Clearing m_secondaryThreadIsWaiting here releases the next caller, which then
                // waits on m_sendingCommand.
                m_sendingCommand = true;
                m_secondaryThreadIsWaiting = false;

                // Keeps only the command letter. For example, "x,1,2" gives "x".
                lastCmd = cmd.Split(Seperators.Comma)[0];
                string command_a = cmd.Split(Seperators.Comma)[0];

                resend = true;

                // These counters start again on every call. They count replies within this call
                // only.
                int emptyResponses = 0;
                int invalidStateResponses = 0;

                do
                {
                    if (m_serialPort == null)
                    {
                        return null;
                    }

                    // For the "x" command, a SENSORS_ARE_TOUCHING reply makes the next pass send
                    // the command again instead of only reading.
                    if (response != null && response.CompletionCode == CompletionCode.SENSORS_ARE_TOUCHING && command_a == "x")
                    {
                        resend = true;
                    }

                    // The send and the read happen under one lock. resend is cleared, so later
                    // passes only read unless a branch sets it again.
                    lock (_object)
                    {
                        if (resend == true)
                        {
                            m_serialPort.SendCommand(cmd);
                        }

                        resend = false;
                        response = ReadResponse();
                    }

                    // ReadResponse returns null when the port is closed. That null goes back to
                    // the caller at once.
                    if (response == null) { return null; }
                    // CANCEL_COMMAND is returned as it is, without raising CommandResponse.
                    if (response != null && response.CompletionCode == CompletionCode.CANCEL_COMMAND)
                    {
                        return response;
                    }

                    // For accessory commands, INVALID_COMMAND_OPTION and INSTRUMENT_COM_ERROR are
                    // turned into CANCEL_COMMAND. This returns before the empty-reply and shutdown
                    // branches can run.
                    if (asAccessory == true)
                    {
                        if (response.CompletionCode == CompletionCode.INVALID_COMMAND_OPTION || response.CompletionCode == CompletionCode.INSTRUMENT_COM_ERROR)
                        {
                            response.CompletionCode = CompletionCode.CANCEL_COMMAND;
                            return response;
                        }
                    }

                    // INSTRUMENT_COM_ERROR counts as an empty reply, except for "x". For "x" it
                    // falls through to the generic non-success branch.
                    if (response == null || (response.CompletionCode == CompletionCode.INSTRUMENT_COM_ERROR && command_a != "x"))
                    {
                        if (asAccessory == true)
                        {
                            response.CompletionCode = CompletionCode.CANCEL_COMMAND;
                            return response;
                        }

                        emptyResponses += 1;

                        CommandLogsService.AddCommandLogEvent("EMPTY_RESPONSE", string.Empty, string.Format("Empty Response: {0}  Command = {1}", emptyResponses, cmd), string.Empty);

                        if (m_useNewComms)
                        {
                            // Trace with the constants: empty replies 1 and 2 only read again, the
                            // 3rd resends, and replies 4 to 6 only read. The 6th is more than 5,
                            // so the code then reconnects or throws.
                            if (emptyResponses < NEW_COMMS__MAX_EMPTY_RESPONSES && emptyResponses % MaxResends == 0)
                            { resend = true; }
                        }
                        else
                        {
                            // In the older mode, every empty reply after EmptyResponses causes a
                            // resend. With 10, that starts at the 11th, and giving up comes after
                            // the 30th.
                            if (emptyResponses > MaxResends)
                            { resend = true; }
                        }

                        if (emptyResponses > timoutWithNoComms)
                        {
                            // When reconnection is not allowed, the code sets noCommsError and
                            // throws. The catch block then re-throws that message unchanged.
                            if (daltaRaSampler.Instance.AllowReconnect)
                            {
                                // Marks the instrument as disconnected and reconnecting, and
                                // clears the port number before the status is shown in the
                                // interface.
                                daltaRaSampler.Instance.IsConnected = false;

                                daltaRaSampler.Instance.ConnectedPortNumber = -1;

                                daltaRaSampler.Instance.Reconnecting = true;

                                wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowConnectedStatus);

                                wfGraphicRouter.FireCommand(EnumGraphicCommandID.ActiveFormMainBarShowName,
                                    string.Format("1"));

                                et.eSleep(100);

                                // ReConnect's result decides each pass. A value above 0 means
                                // connected, so the code resets the count and breaks. -1 is logged
                                // and retried. -2 aborts as powered off. Any other value is
                                // retried without logging. Three -1 results lead to a fourth pass
                                // where the counter is 4, and it throws "[ABORTED:]".
                                while (true)
                                {
                                    ReconnectCounter++;

                                    if (ReconnectCounter > MaxReconnectAttempts)
                                    {
                                        daltaRaSampler.Instance.Reconnecting = false;

                                        daltaRaSampler.Instance.IsConnected = false;
                                        throw new Exception("[ABORTED:]");
                                    }

                                    AppGlobals.recursiveCallForSendCommand = true;
                                    int reconnectReturnValue = daltaRaSampler.Instance.ReConnect();

                                    if (reconnectReturnValue > 0)
                                    {
                                        // After a successful reconnect, the empty-reply count
                                        // restarts and the outer loop goes on reading.
                                        emptyResponses = 0;

                                        daltaRaSampler.Instance.Reconnecting = false;

                                        daltaRaSampler.Instance.IsConnected = true;

                                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowConnectedStatus);
                                        break;
                                    }
                                    else
                                    {
                                        if (reconnectReturnValue == -1)
                                        {
                                            emptyResponses = 0;

                                            daltaRaSampler.Instance.IsConnected = false;

                                            CommandLogsService.AddCommandLogEvent("RECONNECT", string.Empty, string.Format("Reconnection attempt {0} failed: ",
                                                ReconnectCounter), string.Empty);
                                        }
                                        else if (reconnectReturnValue == -2)
                                        {
                                            daltaRaSampler.Instance.Reconnecting = false;

                                            daltaRaSampler.Instance.IsConnected = false;

                                            throw new Exception("[ABORTED:] Instrument powered off");
                                        }

                                        et.eSleep(200);
                                    }
                                }
                            }
                            else
                            {
                                noCommsError = true;
                                throw new Exception("[SAMPLER:]No Comms: Could not get a response from the daltaRa Workstation");
                            }

                        }
                    }

                    else if (response.CompletionCode == CompletionCode.SUCCESS)
                    {
                        // The busy flag is cleared before CommandResponse handlers run. A handler
                        // can therefore send its own command without waiting on this call.
                        m_sendingCommand = false;
                        FireCommandResponse(cmd, response);
                        return response;
                    }

                    else if (response.CompletionCode == CompletionCode.INVALID_STATE)
                    {
                        // The first INVALID_STATE only reads again. From the second one on, each
                        // INVALID_STATE either returns, when ignoreInvalidState is set, or polls
                        // GetStatus every 50 ms until IDLE. A FAULT state or a failure fault
                        // during polling aborts the instrument and shuts down.
                        m_sendingCommand = false;
                        invalidStateResponses += 1;

                        if (invalidStateResponses >= 2)
                        {
                            SysDebug.WriteDebug("############################ INVALID STATE ############################");

                            if (AppGlobals.ignoreInvalidState == true)
                            {
                                return response;
                            }

                            for (var currentState = daltaRaSampler.Instance.GetStatus(daltaRaSampler.enumStatusDetection.None, false, true); currentState != EnumStateMachine.IDLE;
                                 currentState = daltaRaSampler.Instance.GetStatus(daltaRaSampler.enumStatusDetection.None, false, true))
                            {
                                if (currentState == EnumStateMachine.FAULT || daltaRaSampler.Instance.FailureFault != EnumFailureFault.FF_NONE)
                                {
                                    daltaRaSampler.Instance.Abort();

                                    string faultStatus = daltaRaSampler.Instance.MakeEasyToUnderstandErrorStatusString(daltaRaSampler.Instance.FailureFault);
                                    string errorStatus = CompletionCode.INVALID_STATE.ToString() + " and " + faultStatus;

                                    ShowShutDownError(errorStatus, cmd);
                                }
                                System.Threading.Thread.Sleep(50);
                            }
                        }
                    }
                    else if (response.CompletionCode == CompletionCode.INVALID_COMMAND)
                    {
                        // The instrument is aborted before ShowShutDownError, which ends in
                        // Environment.Exit(0). The return runs only if that call comes back.
                        m_sendingCommand = false;
                        daltaRaSampler.Instance.Abort();

                        ShowShutDownError(CompletionCode.INVALID_COMMAND.ToString(), cmd);

                        return response;
                    }
                    else if (response.CompletionCode == CompletionCode.FAULT_DETECTED)
                    {
                        // This branch has no return statement. It relies on ShowShutDownError
                        // ending the process.
                        m_sendingCommand = false;
                        daltaRaSampler.Instance.Abort();

                        ShowShutDownError(CompletionCode.FAULT_DETECTED.ToString() + " detected.", cmd);
                    }
                    else if (response.CompletionCode == CompletionCode.ANALYZER_FRAMING_ERROR)
                    {

                        // A framing error goes back to the caller whatever exceptionOnError is.
                        return response;
                    }
                    else if (response.CompletionCode != CompletionCode.SUCCESS)
                    {
                        // Despite its name, exceptionOnError true does not throw here. continue
                        // jumps to the loop test and the next pass reads again, or resends for "x"
                        // after SENSORS_ARE_TOUCHING. With false, the failing response is
                        // returned.
                        if (exceptionOnError)
                        {
                            continue;
                        }
                        else
                        {
                            return response;
                        }
                    }

                    else
                    {
                        if (command_a != null)
                        {
                            if (command_a == "U" || command_a == "Y" || command_a == "g")
                            {
                                resend = false;
                            }
                        }
                    }

                }
                while (response == null || response.CompletionCode != CompletionCode.SUCCESS);

                FireCommandResponse(cmd, response);
                return response;
            }
            catch (Exception excep)
            {
                // Every exception is logged first. Exceptions that
                // ExceptionHandler.IsAbortedException recognises from their message, such as the
                // "[ABORTED:]" reconnect failures, are re-thrown unchanged.
                CommandLogsService.AddCommandLogEvent("SEND_COMMAND_EXCEPTION", string.Empty, string.Format("EXCEPTION INFO: \n{0}", excep.ToString ()), string.Empty);

                if (ExceptionHandler.IsAbortedException(excep.Message))
                {
                    throw;
                }
                else
                {
                    // If the instrument is no longer connected, the code never builds the "failed"
                    // exception. The result is then either the Invalid Command exception or null.
                    if (!daltaRaSampler.Instance.IsConnected)
                        resend = false;

                    if (noCommsError)
                        throw new Exception(excep.Message);

                    if (response == null)
                    {
                        return null;
                    }

                    // resend is still true only when the failure happened before or while the send
                    // ran. The exception then carries both the command and the last reply text.
                    if (resend)
                    {
                        throw new Exception(string.Format("[SAMPLER:]Send Command: {0} failed|Response: {1}", cmd, response.Message));
                    }
                    else
                    {
                        if (response.CompletionCode == CompletionCode.INVALID_COMMAND || excep.Message == "Invalid Command")
                        {
                            throw new Exception(string.Format(
                                "[SAMPLER:]Send Command: {0} returned Invalid Command", cmd, Environment.NewLine));
                        }
                        else
                        {
                            return null;
                        }
                    }
                }
            }
            finally
            {
                // Always clears the busy flag, so any caller waiting at the top of this method can
                // go on, whatever way this call ends.
                m_sendingCommand = false;
            }

        }

        /// <summary>
        /// Stops accessories, logs the error with the call stack, writes the command log CSV and
        /// records an aborted workflow event. It then marks the run's failure reason, shows a
        /// blocking popup and ends the process with exit code 0.
        /// </summary>
        public void ShowShutDownError(string error, string commandSent)
        {
            StopRunningAccessories();

            SysDebug.WriteDebug(string.Format(
                "############################ {0} ############################",
                error
                ));
            string callStack = AppGlobals.GetCallStack();

            string strErrorInfo = string.Format("ERROR: {0}\nCOMMAND SENT: {1}\n CALL STACK:\n{2}", error, commandSent, callStack);
            // The log uses the upper-cased command letter. For example, "x,1" gives "X", and an
            // empty commandSent gives "".
            string command = commandSent.Length > 0 ? commandSent.Split(Seperators.Comma)[0].ToUpper() : "";
            CommandLogsService.AddCommandLogEvent("SHUTDOWN_ERROR", command, strErrorInfo, string.Empty);
            CommandLogsService.WriteToCommandLogsCSVFile(false);

            // The initializer's chained assignments also write to WorkflowRunTimeData. They set
            // WorkflowStatus to "Aborted", clear TaskProcedureAction and
            // TaskProcedureActionElement, and store the error details, so the shared run-time data
            // changes as well as the event.
            DbWorkflowReportEvent wfReportEvent = new DbWorkflowReportEvent
            {
                TimeStamp = DateTime.Now.ToUniversalTime().Ticks,
                WorkflowRunId = WorkflowRunTimeData.WorkflowRunID,
                WorkflowStatus = WorkflowRunTimeData.WorkflowStatus = "Aborted",
                WorkflowProcess = WorkflowRunTimeData.WorkflowProcess,
                TaskGroupIndex = WorkflowRunTimeData.TaskGroupIndex,
                TaskIndex = WorkflowRunTimeData.TaskIndexInTaskGroup,
                TaskName = WorkflowRunTimeData.TaskName,
                TaskProcedure = WorkflowRunTimeData.TaskProcedure,
                TaskProcedureAction = WorkflowRunTimeData.TaskProcedureAction = "",
                TaskProcedureActionElement = WorkflowRunTimeData.TaskProcedureActionElement = "",
                WorkflowReportEventDetails = WorkflowRunTimeData.WorkflowReportEventDetails = "ERROR: " + error,
            };
            _workflowReportsService.AddWFReportEvent(wfReportEvent);
            _workflowReportsService.SaveWFReportEvents();
            WFData.UofW.WfRun.UpdateWFRunFailureReason(WorkflowRunTimeData.WorkflowRunID, true);

            // Commas in the command are shown as colons. For example, "x,1,2" appears as "x:1:2".
            string errorMessage = string.Format("{0}\n\n COMMAND SENT: {1}" +
                                              "\n\n For safety reasons the software will be shutdown." +
                                              "\n Please restart the software and the daltaRa." +
                                              "\n Follow the Crash Recovery Procedure." +
                                              "\n If this error persists Please Contact Tech Support." +
                                              "\n\n Click OK to exit software.", error, (commandSent.Replace(',', ':')));

            // dialogReply is reset before the popup, so a reply left over from an earlier dialog
            // is not carried over.
            Msg.dialogReply = DialogResult.None;

            Helpers.ShowPopup_ThreadSafe(errorMessage, "Ok");
            Environment.Exit(0);
        }

        public static void StopRunningAccessories()
        {
            daltaRaSampler.Instance.WashPumpCommand(0, 0, 0, 0);
        }

        /// <summary>
        /// Connect-time send loop. It clears the input buffer once, then sends and reads until
        /// SUCCESS. Unlike SendCommand_Command, resend stays true, so every empty reply sends the
        /// command again. With the limit of 2, the sequence is send, empty, send, empty, and then
        /// "[ABORTED:]No Comms".
        /// </summary>
        public SamplerResponse SendConnect_Command(string cmd, bool exceptionOnError = false, int MaxEmptyResponses = 10)
        {
            SamplerResponse response = null;
            bool noCommsError = false;
            bool resend = true;
            ReconnectCounter = 0;
            int maxEmptyResponses = m_useNewComms ? NEW_COMMS__MAX_EMPTY_RESPONSES_FOR_CONNECT_COMMAND : MaxEmptyResponses;

            // Callers wait in 5 ms sleeps for an earlier connect to finish. There is no addToQueue
            // option, so the caller always waits.
            if (m_sendingConnectCommand)
            {
                while (m_sendingConnectCommand == true)
                {
                    System.Threading.Thread.Sleep(5);
                }
            }

            m_sendingConnectCommand = true;
            try
            {
                string command = cmd.Split(Seperators.Comma)[0];

                resend = true;
                int emptyResponses = 0;
                int invalidStateResponses = 0;

                // Calls ReadResponse in clear-buffer mode, which discards any pending bytes before
                // the first send.
                ReadResponse(true);

                do
                {
                    if (resend)
                    {
                        m_serialPort.SendCommand(cmd);
                    }
                    response = null;

                    response = ReadResponse();

                    // Each empty or INSTRUMENT_COM_ERROR reply is counted and logged as "n of
                    // max". Reaching the limit throws an IOException, which the catch turns into
                    // the "[ABORTED:]No Comms" exception.
                    if (response == null || response.CompletionCode == CompletionCode.INSTRUMENT_COM_ERROR)
                    {
                        emptyResponses += 1;

                        CommandLogsService.AddCommandLogEvent("EMPTY_RESPONSE", string.Empty, string.Format("Empty Response: {0} of {1}", emptyResponses, maxEmptyResponses), string.Empty);

                        et.eSleep(50);

                        if (emptyResponses >= maxEmptyResponses)
                        {
                            noCommsError = true;
                            throw new IOException();
                        }
                    }

                    else if (response.CompletionCode == CompletionCode.SUCCESS)
                    {
                        m_sendingConnectCommand = false;

                        FireCommandResponse(cmd, response);

                        return response;
                    }

                    else if (response.CompletionCode == CompletionCode.INVALID_STATE)
                    {
                        // The first INVALID_STATE sends again, because resend is still true. The
                        // second is returned to the caller.
                        invalidStateResponses += 1;

                        if (invalidStateResponses >= 2)
                        {
                            return response;
                        }
                    }
                    else if (response.CompletionCode != CompletionCode.SUCCESS)
                    {
                        // Any other non-success code is returned at once, with no retry.
                        return response;
                    }
                    else
                    {
                        if (command != null)
                        {
                            if (command == "U" || command == "Y" || command == "g")
                            {
                                resend = false;
                            }
                        }
                    }

                }
                while (response == null || response.CompletionCode != CompletionCode.SUCCESS);

                FireCommandResponse(cmd, response);

                return response;
            }
            catch
            {
                if (noCommsError)
                    throw new Exception("[ABORTED:]No Comms: Could not get a response from the daltaRa Workstation");

                if (resend)
                {
                    throw new Exception(string.Format("[SAMPLER:]Send Command: {0} failed {1}Response: {2}", cmd, Environment.NewLine, response.Message));
                }
                else
                {
                    return null;
                }

            }
            finally
            {
                m_sendingConnectCommand = false;
            }

        }

        /// <summary>
        /// Waits for any other read to finish, then polls the port up to 200 times and appends
        /// whatever arrives. It stops once the buffer is framed by SOM and EOM. A timeout returns a
        /// response built from whatever partial or empty text was read.
        /// </summary>
        public SamplerResponse ReadResponse(bool clearBufferMode = false)
        {
            while (serialPortIsBeingRead == true)
            {
                System.Threading.Thread.Sleep(5);
            }

            serialPortIsBeingRead = true;
            try
            {
                // A closed port returns null. SendCommand_Command passes that null back to its
                // caller.
                if (!SerialPort.IsOpen)
                {
                    serialPortIsBeingRead = false;
                    return null;
                }

                string readBuf = string.Empty;

                // Clear-buffer mode discards pending bytes and returns a response built from the
                // empty string.
                if (clearBufferMode)
                {
                    if (m_serialPort.BytesToRead > 0)
                    {
                        m_serialPort.ReadExisting();
                    }

                    serialPortIsBeingRead = false;
                    return new SamplerResponse(readBuf);
                }

                for (int i = 0; i < 200; i++)//1sec
                {
                    if (m_serialPort.BytesToRead > 0)
                    {
                        var nextRead = m_serialPort.ReadExisting();
                        readBuf += nextRead;

                        if (!string.IsNullOrEmpty(readBuf) && readBuf.Last().Equals(EOM) && readBuf.First().Equals(SOM))
                        {
                            // The cycle count is logged with the reply, which shows how many polls
                            // it took to arrive.
                            CommandLogsService.AddCommandLogEvent("IN", string.Empty, readBuf, string.Format("({0} cycles)", i + 1));

                            if (daltaRaSampler.PowerSource != daltaRaSampler.PowerType.Battery)//adding DC voltage to commandlogs if a battery is used
                            {
                                break;
                            }
                            CommandLogsService.AddCommandLogEvent("DC_VOLTAGE", string.Empty, string.Format("DC Voltage: {0}", daltaRaSampler.Instance.batteryVoltage), string.Empty);
                            break;
                        }
                    }

                    et.eSleep(5);
                }

                // If two frames arrived together and are back to back, only the last one is kept.
                // For example, SOM a EOM SOM b EOM becomes SOM b EOM. Because there are at least
                // two SOMs, the last one is never at index 0, so the check of the character before
                // it stays within range.
                if (readBuf.Count(c => c.Equals(SOM)) > 1
                    && readBuf[readBuf.LastIndexOf(SOM) - 1].Equals(EOM)
                    && readBuf.Last().Equals(EOM))
                {
                    readBuf = readBuf.Substring(readBuf.LastIndexOf(SOM));
                }

                return new SamplerResponse(readBuf);
            }
            catch (Exception excep)
            {
                CommandLogsService.AddCommandLogEvent("READ_RESPONSE_EXCEPTION", string.Empty, string.Format("EXCEPTION INFO: \n{0}", excep.ToString()), string.Empty);

                // A closed-port exception returns null. Any other exception is replaced by a
                // "[SAMPLER:]Read response timed out" exception.
                if (excep.Message.Contains("The port is closed"))
                {
                    return null;
                }
                else
                {
                    throw new Exception("[SAMPLER:]Read response timed out");
                }
            }
            finally
            {
                serialPortIsBeingRead = false;
            }

        }

        /// <summary>
        /// Wraps cmd for aux port intCommPort. For example, port 2 with "RD" sends "c,1,2,RD". It
        /// goes through the one-argument SendCommand_Command, so the queueing and simulation-mode
        /// steps apply. It returns null for a missing or closed port and for any non-SUCCESS reply.
        /// </summary>
        public SamplerResponse SendAuxCommand(int intCommPort, string cmd)
        {
            if (m_serialPort == null)
            {
                return null;
            }
            else if (m_serialPort.IsOpen == false)
            {
                return null;
            }

            SamplerResponse response_a = null;

            response_a = SendCommand_Command(string.Format("{0},1,{1},{2}",
                                                "c",
                                                intCommPort,
                                                cmd));

            if (response_a == null || response_a.CompletionCode != CompletionCode.SUCCESS)
            {
                return null;
            }

            return response_a;
        }

        /// <summary>
        /// Reads aux port data up to 40 times and stops once the text ends with CR LF. It then
        /// compares all of the text with expectedReply exactly. expectedReply must therefore
        /// include the trailing CR LF when one was received, or the result is INVALID_STATUS.
        /// </summary>
        public CompletionCode ReadAuxResponse(int intCommPort, string expectedReply)
        {
            string sb = string.Empty;

            string readTimestamp = null;

            int intCount = 0;

            string strDelimiter = new string(new char[] { (char)13, (char)10 });
            for (int i = 0; i < 40; i++)
            {
                var nextRead = daltaRaSampler.Instance.AuxRead(intCommPort);

                sb += nextRead?.ToString();

                TimeLog.TimeStamp(readTimestamp, "... " + sb);

                if (!string.IsNullOrEmpty(sb) && sb.EndsWith(strDelimiter))
                {
                    break;
                }

                et.eSleep(50);
            }

            SamplerResponse response = new SamplerResponse(sb);
            if (sb == expectedReply)
            {
                readTimestamp = DateTime.Now.ToString("HH:mm:ss.fff");
                TimeLog.TimeStamp(readTimestamp, "# ," + intCount + " attempts, " + sb);
                return CompletionCode.SUCCESS;
            }

            else
            {
                readTimestamp = DateTime.Now.ToString("HH:mm:ss.fff");
                TimeLog.TimeStamp(readTimestamp, "# " + sb);
                return CompletionCode.INVALID_STATUS;
            }
        }
        #endregion

        #region Public virtual methods
        /// <summary>
        /// Reads replies until one is SUCCESS or the summed poll intervals pass m_timeout. With 200
        /// and 1000, the count after each failure is 200, 400 … 1200, so there are 6 reads before
        /// OPERATION_TIMED_OUT. A null from ReadResponse (closed port) is not handled here.
        /// </summary>
        public virtual CompletionCode Wait()
        {
            CompletionCode code = CompletionCode.SUCCESS;
            int count = 0;
            do
            {
                code = ReadResponse().CompletionCode;
                if (code != CompletionCode.SUCCESS)
                {
                    et.eSleep(m_responsePollTime);
                    count += m_responsePollTime;
                }
                else
                {
                    break;
                }
            } while (count <= m_timeout);

            if (count > m_timeout)
            {
                code = CompletionCode.OPERATION_TIMED_OUT;
            }

            return code;
        }

        /// <summary>
        /// The first comma field must be exactly one character, or Convert.ToChar throws. Letters D
        /// to O and t map to a move name. For example, "I,100" logs "MOVE X". P, Q and R pass the
        /// range test but clear IsMoveCommand. Letters outside the range leave IsMoveCommand
        /// unchanged.
        /// </summary>
        public void WriteTimeLog(string timestamp, string cmd, DateTime moveTime)
        {
            string[] splitCommand = cmd.Split(Seperators.Comma);
            char moveCommand = Convert.ToChar(splitCommand[0]);
            if (moveCommand >= 'D' && moveCommand <= 'R'
                || moveCommand == 't')
            {
                string move;
                switch (splitCommand[0])
                {
                    case "D":
                        move = "STEP X";
                        break;
                    case "E":
                        move = "STEP Y";
                        break;
                    case "F":
                        move = "STEP Z";
                        break;
                    case "G":
                        move = "STEP P";
                        break;
                    case "H":
                        move = "STEP F";
                        break;
                    case "I":
                        move = "MOVE X";
                        break;
                    case "J":
                        move = "MOVE Y";
                        break;
                    case "K":
                        move = "MOVE Z";
                        break;
                    case "L":
                        move = "MOVE P";
                        break;
                    case "M":
                        move = "MOVE F";
                        break;
                    case "N":
                        move = "MOVE XY";
                        break;
                    case "O":
                        move = "MOVE XYZ";
                        break;
                    case "t":
                        move = "MOVE FZ";
                        break;
                    default:
                        move = null;
                        break;
                }
                if (move != null)
                {
                    daltaRaSampler.Instance.IsMoveCommand = true;
                    daltaRaSampler.Instance.MoveStartTime = moveTime;
                    TimeLog.TimeLogStamp(timestamp, move, cmd);
                }
                else
                {
                    daltaRaSampler.Instance.IsMoveCommand = false;
                }
            }
        }
        #endregion

        #region Private methods
        private void FireCommandError(string command, SamplerResponse response)
        {
            SamplerResponseEventArgs args = new SamplerResponseEventArgs(command, response);
            if (CommandError != null)
            {
                CommandError(this, args);
            }
        }

        /// <summary>
        /// Builds the event arguments and raises CommandResponse only when at least one handler is
        /// attached.
        /// </summary>
        private void FireCommandResponse(string command, SamplerResponse response)
        {
            SamplerResponseEventArgs args = new SamplerResponseEventArgs(command, response);
            if (CommandResponse != null)
            {
                CommandResponse(this, args);
            }
        }
        #endregion

        #region Command Log reconnect
        /// <summary>
        /// Used in place of the caller's and AppGlobals limits whenever m_useNewComms is true. They
        /// set the reconnect attempts, the resend interval, the empty-reply limit for commands and
        /// the empty-reply limit for connect commands.
        /// </summary>
        const int NEW_COMMS__MAX_RECONNECT_ATTEMPS = 3;
        const int NEW_COMMS__MAX_RESENDS = 3;
        const int NEW_COMMS__MAX_EMPTY_RESPONSES = 5;
        const int NEW_COMMS__MAX_EMPTY_RESPONSES_FOR_CONNECT_COMMAND = 2;
        #endregion
    }
}
