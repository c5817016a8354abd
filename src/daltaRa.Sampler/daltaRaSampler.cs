/*
 * Drives the sample-processing workstation over a serial link through a single shared instance.
 * Methods build short comma-separated text commands, each a letter code plus parameters, and pass
 * them to the base class's SendCommand_Command or SendConnect_Command. They then parse the reply's
 * values, completion code, state, fault and I/O bytes. GetStatus is the central poll: it caches
 * state, fault, I/O bits, moving flags and positions in fields that the wait loops, tube and tool
 * detection, bumper recovery and UI events then read. Connecting runs Connect, then InitConnect,
 * then DoConnect, which checks firmware, EEPROM flags, demo mode and the 21 CFR workstation lock
 * before marking the link connected, and several of these paths end the process with
 * Environment.Exit after a dialog. Positions are held as raw step counts and converted to
 * millimetres on each read.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.Debug;
using daltaRa.CSPopup;
using daltaRa.Common;
using static daltaRa.Common.AccData;
using daltaRa.Common.CommandLogs;
using daltaRa.Common.Interfaces_C;
using static daltaRa.Common.SPEData;
using VacManifold = daltaRa.Common.SPEData.VacManifold;
using daltaRa.Data;
using daltaRa.Database;

namespace daltaRa.Sampler
{
    public class daltaRaSampler : SamplerBase, IDisposable
    {
        #region -- Enumerations --

        public enum DataMode
        {
            Normal,
            DetectTube
        }

        public enum MoveMode
        {
            None,
            Tube_Detect,
            Auto,
            // Names the commands use
            Preselect,
            NoPreSelect,
            FullScan,
            ignore,
            Normal,
            NonBlocking,
            Absolute,
            Clamp,
            MoveSafe,
            Safe,
            Single
        }

        /// <summary>
        /// GetStatus treats TubeDectect like the DetectingTube flag, and returns TOOLFOUND for
        /// ToolDetect when bit value 16 of the first I/O byte is set; the wait methods pass None.
        /// </summary>
        public enum enumStatusDetection
        {
            None,
            TubeDectect,
            ToolDetect,
            RackDetect,
            // Names the commands use
            INITIALISED,
            LIQUID_JET,
            Polled,
            TIP_COVER,
        }

        /// <summary>
        /// Initialize(int) casts a number straight to this enum, and InitializeCommand sends
        /// Convert.ToInt16(axis) for single-axis homing, so declaration order fixes the numbers on
        /// the wire: X is 1 and Y 2 (sent as "A,1" and "A,2"), Z 3, Feet 4, Rotate 5, P 6 (sent as
        /// "B,6"). The aliases carry the value of their target, so Home equals All and FootInit
        /// equals Feet. Inserting a member renumbers every member after it.
        /// </summary>
        public enum AxisInit
        {
            All,
            X,
            Y,
            Z,
            Feet,
            Rotate,
            P,
            PDrive,
            Main,
            WashPump,
            Demo,
            Auto,
            // Names the commands and screens use
            Piercer,
            RackDeckAdapter,
            HomeChassisTT,
            AllAxes = All,
            All_Axis = All,
            Home = All,
            HomeAll = All,
            Default = All,
            XAxisInit = X,
            FootInit = Feet,
            TurnTableInit = Rotate,
            FootRotFindarm = Rotate
        }

        public enum Calib
        {
            All,
            X,
            Y,
            Z,
            F,
            R
        }

        /// <summary>
        /// Buzzer sounds, as the time SoundBuzzer takes.
        /// </summary>
        public enum BuzzerFrequency
        {
            Frequency1200 = 1200
        }

        public enum EnumWait
        {
            WaitForCompletion,
            DontWaitForCompletion
        }

        /// <summary>
        /// GetStatus reads the battery voltage on every poll unless this is Never; Once is switched
        /// back to Never after a single reading, while Continuously keeps reading. Disabled and
        /// Battery are the same values as Never and Continuously.
        /// </summary>
        public enum sReadVoltage
        {
            Never,
            Once,
            Continuously,
            // Names the pages use: no reading on the DC supply, a steady reading on battery
            Disabled = Never,
            Battery = Continuously,

        }

        /// <summary>
        /// Results of RecoverBumperAfterAbnormalBumperTrigger: unknown in demo mode, when the
        /// bumper voltage is outside the recoverable band, or when the clear does not take; failed
        /// when the firmware check fails; successful when the fault clears.
        /// </summary>
        public enum EnumAbnormalBumperRecoveryStatus {
        
                successful,
                failed,
                unknown,
                FailedBecauseOfIncompatibleFirmwareVersion
            }

        /// <summary>
        /// SetFootMode sends (int)setting as the parameter of command "i", so member order is the
        /// wire encoding: Foot 0, Guide 1, Feet 2, Independent 3, None 4, Smart 5 and so on, with
        /// NORMAL an alias equal to Normal (11). SetPositions lets Foot and Feet carry the F axis
        /// along with an FZ move, and Guide and Feet carry G. Reordering members changes what the
        /// controller receives.
        /// </summary>
        public enum FootMoveMode
        {
            Foot,
            Guide,
            Feet,
            Independent,
            None,
            // Move modes the commands name
            Smart,
            nonlinear,
            MoveTouch,
            ConstrainedHoriz,
            NORMALSPEEDONBEAR,
            SetPos,
            Normal,
            Wait,
            MOVEONLYZ_FAST,
            Absolute,
            Optimized,
            Zonly,
            IgnoreProbesProhibits,
            InFocusholder,
            Auto,
            CentreOfRotate,
            NORMAL = Normal
        }

        /// <summary>
        /// The aliases power and DCPowerSupply equal DCPower, and BackUpBattery equals Battery, so
        /// a comparison against either name matches the same value. GetPowerSource gives DCPower in
        /// demo mode and Unknown on an exception.
        /// </summary>
        public enum PowerType
        {
            Unknown,
            DCPower,
            Battery,
            // Names the pages use
            power = DCPower,
            DCPowerSupply = DCPower,
            BackUpBattery = Battery
        }

        /// <summary>
        /// ProbeInstalled starts as unknown. Yes and No are aliases of confirmed_True and
        /// confirmed_False, so a test for Yes also matches confirmed_True.
        /// </summary>
        public enum ProbeInstall
        {
            unknown,
            reported_True,
            reported_False,
            confirmed_True,
            confirmed_False,
            // Names the calibration page uses
            Yes = confirmed_True,
            No = confirmed_False,
        }

        /// <summary>
        /// The values 0 to 12 double as zero-based field indexes into the comma-separated reply of
        /// command "T". GetHardware(EnumHardware) returns field (int)hardware, so BatteryVoltage
        /// (8) is the ninth field and BumperVoltage (9) the tenth. All (13) returns the whole reply
        /// instead. TouchOffProbe, Instrument_Voltage and BlockTemp carry the values of D1,
        /// BatteryVoltage and Temperature, and reordering the members shifts the field each one
        /// reads.
        /// </summary>
        public enum EnumHardware
        {
            XOpto,
            YOpto,
            ZOpto,
            D1,
            D2,
            D3,
            D4,
            VialVoltage,
            BatteryVoltage,
            BumperVoltage,
            PowerSource,
            Humidty,
            Temperature,
            All,
            None,
            Scanner,
            // The digital input the touch-off probe answers on
            TouchOffProbe = D1,
            Instrument_Voltage = BatteryVoltage,
            BlockTemp = Temperature
        }

        #endregion

        #region -- Properties,  Variables, Statics, etc --
        /// <summary>
        /// Because GetInstrumentSerialNumber substitutes this text for a non-numeric serial, two
        /// such devices record the same serial in ConnectionStatus and compare as equal.
        /// </summary>
        public const string DALTARA_VR = "daltaRa VR";
        /// <summary>Passes commands through to the RFID reader (CMDID.READWRITE_RFID).</summary>
        public const string PASSTHROUGH_COMMAND = "v";

        /// <summary>
        /// Records which device answered first and which answers now, for CheckConnectionStatus to
        /// decide whether a restart is needed. All state is static and starts as no port, first
        /// attempt and empty serials, so it survives replacement of the sampler Instance.
        /// </summary>
        public static class ConnectionStatus {
            private static string m_firstConnectionSerial = "";
            private static string m_currentConnectionSerial = "";
            private static bool m_isFirstConnectionAttempt = true;
            private static int m_currentConnectedComPort = -1;
            public static void Set_FirstConnectionSerial(string serial) {
                m_firstConnectionSerial = serial;
            }

            public static void Set_CurrentConnectionSerial(string serial) {
                m_currentConnectionSerial = serial;
            }

            public static void Set_IsFirstConnectionAttempt(bool _isFirstConnectionAttempt) {
                m_isFirstConnectionAttempt = _isFirstConnectionAttempt;
            }
            public static bool IsFirstConnectionAttempt() {
                return m_isFirstConnectionAttempt;
            }

            public static void Set_CurrentConnectedComPort(int comPort) { 
                m_currentConnectedComPort = comPort;
            }

            /// <summary>
            /// Returns true only when a port number has been recorded, the current serial differs
            /// from the first one, and the 21 CFR ignore flag is false. For example, first serial
            /// "A", current "B", port 4 and the flag false give true; equal serials, or a port
            /// still at -1, give false.
            /// </summary>
            public static bool RestartRequired() {
                // If port is not configured... by the connectionStatus object.. same as we leave security alone if no serial port has been identified
                if (m_currentConnectedComPort < 0) {
                        return false;
                    }
                    if (m_firstConnectionSerial == m_currentConnectionSerial) {
                        return false;
                    }
                if (m_ignore_21_CFR_Connection_Check_On_Update)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Created lazily by the Instance getter; any assignment to Instance disposes it and resets
        /// it to null, so the next read builds a fresh object.
        /// </summary>
        private static daltaRaSampler m_instance = null;
        /// <summary>
        /// The seven moving flags mirror the motor-status bits of the last status reply (see
        /// SetMovingMotors). AnyAxisMoving and the wait loops read them, and they are not refreshed
        /// until the next status poll.
        /// </summary>
        private bool m_movingX;
        private bool m_movingY;
        private bool m_movingZ;
        private bool m_movingF;
        private bool m_movingG;
        private bool m_movingR;
        private bool m_movingP;
        /// <summary>
        /// The position fields hold raw step counts from command "Y", or values written by
        /// SetPositions; the mm_ properties multiply them by the SamplerData step-to-mm factors on
        /// every read.
        /// </summary>
        private float m_positionP;
        private float m_positionX;
        private float m_positionY;
        private float m_positionZ;
        private float m_positionF;
        private float m_positionG;
        private float m_positionR;
        /// <summary>
        /// Last state reported by the controller, written by SetStatusDetails, TubeDetect and the
        /// validateVolumes shortcut in GetStatus. IsInitialized and others read this field after
        /// calling GetStatus, so a reentrant call that returned BUSY leaves the previous state in
        /// place.
        /// </summary>
        public EnumStateMachine sm;
        /// <summary>
        /// GetFault resets this to FF_NONE before sending "U", so a query that throws leaves
        /// FF_NONE rather than the previous fault.
        /// </summary>
        public EnumFailureFault FailureFault;
        public string m_status;
        private string m_completion;
        private string m_fault;
        /// <summary>
        /// Raw first I/O byte of the last status reply: GetStatus treats bit value 4 as tube
        /// detected and bit value 16 as tool found. TubeDetect updates only the string form, not
        /// this byte.
        /// </summary>
        private byte m_IOByte_1;
        private string m_IOByteStr_1;
        /// <summary>
        /// Bumper status from the last SetStatusDetails call; CheckBumperCleared polls GetStatus
        /// until this reads false.
        /// </summary>
        private bool m_IOByteStr_1_temp;
        private string m_IOByteStr_2;
        private string m_motors;
        public bool demoInit;
        /// <summary>
        /// Counts GetStatus calls that found a read already running; the sixth such call forcibly
        /// clears the in-progress flag and resets the count.
        /// </summary>
        private int statusBusyCounter;

        /// <summary>
        /// When either of these flags is set, GetStatus treats every poll as a detection poll, both
        /// for the tube bit and for the bumper-fault bypass. GetTubeHeight sets DetectingTubeHeight
        /// for the length of its command.
        /// </summary>
        public bool DetectingTube;
        public bool DetectingTubeHeight;
        public bool BumperFaultBypassed;
        /// <summary>
        /// Millimetres of slack below MoveToTargetZ: while MovingToTube, a bumper fault with
        /// calibrated Z above MoveToTargetZ - 2 counts as expected contact and is cleared instead
        /// of shutting down.
        /// </summary>
        private const float MOVING_TO_TUBE_BUMP_ERROR_BAND = 2;
        public const float OBJECT_HEIGHT_TOLERANCE = 4;

        /// <summary>
        /// Timers shared by the wait loops. WaitForState uses stopwatch_1 as its no-progress
        /// timeout and stopwatch_2 for its 200 ms pause; WaitForDone uses stopwatch_1 for the
        /// overall timeout and stopwatch_2 for the 1 s resend interval. Both are created in
        /// InitNew.
        /// </summary>
        private Stopwatch stopwatch_1;
        private Stopwatch stopwatch_2;

        private bool m_connecting;
        private float m_moveToTargetZ;
        private bool m_movingtoTube;
        /// <summary>
        /// Upper bound, in mm, on the object height implied by a bumper hit during tube detection:
        /// GetStatus bypasses the fault when BasePos - calibrated Z - mm_F is at or below this
        /// value.
        /// </summary>
        private float m_objectHeightHighLimit;
        public ProbeInstall ProbeInstalled = ProbeInstall.unknown;
        private sReadVoltage m_returnVoltage;
        private bool m_getPSpeed;
        /// <summary>
        /// Filled by CalibrationRead (cleared first, then filled in reply order and padded to 18
        /// entries when 16 arrive) and sent back comma-joined by CalibrationWrite; CalibrationData
        /// exposes the same list.
        /// </summary>
        private List<float> m_calibration = new List<float>();
        private eTimer et = new eTimer();
        private float m_plungerHomePos;
        private bool m_reconnecting;
        private bool m_IsConnected;
        /// <summary>
        /// Set from Comms.CommsType when DoConnect succeeds and reset to None by each close,
        /// release or dispose of the port.
        /// </summary>
        public Comms.EnumCommsType m_commsType = Comms.EnumCommsType.None;
        private bool m_doingFZMove;
        private string m_version = string.Empty;
        /// <summary>
        /// Runs while RecordTemp is positive. GetStatus resets it once ElapsedMilliseconds * 0.01
        /// reaches RecordTemp, so RecordTemp counts tenths of a second: a value of 50 expires after
        /// 5000 ms.
        /// </summary>
        private Stopwatch Stopwatch_recordTemp = new Stopwatch();
        /// <summary>
        /// These stopwatches total the running time of the wash (inlet), drain and tray pumps from
        /// a positive speed in WashPump until a stop or timer command. UpdateWashPumpTimers resets
        /// each one after adding its whole seconds to usage.
        /// </summary>
        private Stopwatch stopwatch_WashPump = new Stopwatch();
        private Stopwatch stopwatch_DrainPump = new Stopwatch();
        private Stopwatch stopwatch_TrayPump = new Stopwatch();

        private bool m_bumperFault;
        /// <summary>
        /// When true, RestartRequired returns false even after the connected serial changes.
        /// </summary>
        public static bool m_ignore_21_CFR_Connection_Check_On_Update = false;


        /// <summary>
        /// Settings key holding the allowed number of abnormal bumper recoveries;
        /// RecoverBumperAfterAbnormalBumperTrigger compares it with the count stored at EEPROM
        /// address 203.
        /// </summary>
        public static string ABNORMAL_BUMPER_TRIGGER_SETTINGID = "ABNORMAL_BUMPER_COUNT";
        public static daltaRa.BusinessLayer.Debug.DebugService debugService = new DebugService();
        private bool m_allowReconnect = true;
        private bool m_ignoreBumperFault;
        private static bool m_isSimulation = true;
        /// <summary>
        /// Port numbers are the n of "COMn", and -1 means none. DoConnect sets both on success, but
        /// DisConnect resets only the connected one, so ReConnect can retry the last port.
        /// </summary>
        private int m_connectedPortNumber = -1;
        private int m_lastConnectedPortNumber = -1;
        /// <summary>
        /// Latched true when the EEPROM abnormal-bumper count exceeds the configured maximum.
        /// RecoverBumperAfterAbnormalBumperTrigger only ever sets it, so clearing it is up to a
        /// caller.
        /// </summary>
        private bool m_exceededMaxAbnormalBumperTriggerLimit;

        /// <summary>
        /// Static lock that serialises RS232_Tx_Rx across threads, so one auxiliary-port exchange,
        /// including any reconnect dialog, finishes before another starts.
        /// </summary>
        private static readonly object lock_obj = new object();

        private int m_recordTemp;

        /// <summary>
        /// Counts consecutive null replies to the status poll. A successful reply resets it, and
        /// the twenty-first null in a row makes GetStatus throw.
        /// </summary>
        private int nullResponseCounter;
        /// <summary>
        /// Last fault-checking level sent by FaultChecking, except level 4, which ShowBumpLED uses
        /// only for the length of a bump wait.
        /// </summary>
        private static int currFaultChecking = 1;
        public float deckTemperature;
        public float batteryVoltage;
        public bool onPower;
        private FootMoveMode m_footMode = FootMoveMode.None;
        /// <summary>
        /// Initialised true, so the pump usage tracking in WashPump, WashPumpTimer and
        /// UpdateWashPumpTimers also runs in demo mode.
        /// </summary>
        private bool testpump = true;
        private string m_instrumentSerialNo = string.Empty;

        /// <summary>
        /// Static outcome of the last bumper-fault dialog;
        /// ShowBumperErrorMessageWithChoiceToContinue sets UserContinuedWorkflow or
        /// UserCancelledWorkflow.
        /// </summary>
        public static InBumperFaultState inBumperFaultState = InBumperFaultState.NoFault;
        public static bool bumperFaultDuringWFRun = false;
        public enum InBumperFaultState { NoFault,UserCancelledWorkflow, UserContinuedWorkflow, AxisInitFaultWhilePreparingToContinueWorkflow }

        private bool m_isMoveCommand = false;
        private DateTime m_moveStartTime;
        private static PowerType m_powerSource = PowerType.Unknown;
        /// <summary>
        /// Static tube-detect latch. It is set when the first I/O byte has bit value 4 during
        /// detection, or by the demo rack in TubeDetect, and cleared by SetDetectTube(0) or a demo
        /// miss. ObjDetected returns it.
        /// </summary>
        private static bool m_tubeDetected = false;

        #endregion

        #region -- Accessors --

        // new empty constructor used for sampler simulator etc

        public bool InitNew()
        {
            // Creates the two stopwatches the wait loops share. The private constructor calls
            // this, and calling it again swaps in fresh, stopped timers; the result is true in
            // every case.
            stopwatch_1 = new Stopwatch();
            stopwatch_2 = new Stopwatch();
            return true;
        }

        #region -- Hardware --
        public EnumHardware GetDigitalIOPort(int port)
        {
            // Maps digital inputs 1 to 4 onto D1 to D4, whose values 3 to 6 are also their field
            // indexes in the "T" reply; any other number gives None.
            switch (port)
            {
                case 1:
                    return EnumHardware.D1;
                case 2:
                    return EnumHardware.D2;
                case 3:
                    return EnumHardware.D3;
                case 4:
                    return EnumHardware.D4;
                default:
                    return EnumHardware.None;
            }
        }
        #endregion

        /// <summary>
        /// Both accessors are [MethodImpl(Synchronized)], which on a static property locks on the
        /// type, so two threads cannot create two instances. The setter ignores the assigned value:
        /// any assignment disposes the current object and clears the reference, and the next get
        /// builds a new one.
        /// </summary>
        public static daltaRaSampler Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get {
                if (m_instance == null)
                {
                    m_instance = new daltaRaSampler();
                }
                return m_instance;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Private, so Instance is the only way to obtain the object; it prepares the stopwatches
        /// through InitNew.
        /// </summary>
        private daltaRaSampler() {
           InitNew();
        }

        /// <summary>
        /// Casts AppGlobals.BaseForm on every read, so a base form that does not implement
        /// iShowConnect raises InvalidCastException. Connection code reads it only when showMsg is
        /// set.
        /// </summary>
        public static iShowConnect Base_Form
        {
            get
            {
                return (iShowConnect)AppGlobals.BaseForm;
            }
        }

        /// <summary>
        /// Drops the port reference without closing it and marks the link down; SerialPortDispose,
        /// by contrast, closes before dropping.
        /// </summary>
        public void ReleaseSerialPort() {
            m_serialPort = null;
            m_IsConnected = false;
            m_commsType = Comms.EnumCommsType.None;
        }

        #region -- Status/General --

        public bool Connecting
        {
            get { return m_connecting; }
            set { m_connecting = value; }
        }

        public bool AllowReconnect
        {
            get { return m_allowReconnect; }
            set { m_allowReconnect = value; }
        }

        /// <summary>
        /// Has the ElapsedEventArgs signature of a System.Timers.Timer Elapsed handler; it requests
        /// the BatteryVoltage field of the "T" reply and discards the result.
        /// </summary>
        private void MonitorBatteryVoltage(Object source, ElapsedEventArgs e)
        {
            GetHardware(EnumHardware.BatteryVoltage);
        }


        /// <summary>
        /// Closes the port but keeps the object, so DoConnect can reopen it under a new PortName,
        /// and clears the connected flag and comms type. Errors from Close are swallowed, and with
        /// no port object nothing changes.
        /// </summary>
        public void SerialPortClose()
        {
            try
            {
                if (m_serialPort != null)
                {
                    m_serialPort.Close();
                    m_IsConnected = false;
                    m_commsType = Comms.EnumCommsType.None;
                }
            }
            catch { }
        }

        /// <summary>
        /// Like SerialPortClose but also drops the port reference; InitConnect calls both and then
        /// takes SamplerSerialPort.Instance again.
        /// </summary>
        public void SerialPortDispose()
        {
            try
            {
                if (m_serialPort != null)
                {
                    m_serialPort.Close();
                    m_serialPort = null;
                    m_IsConnected = false;
                    m_commsType = Comms.EnumCommsType.None;
                }
            }
            catch { }
        }

        /// <summary>
        /// Subtracts the tool's needle length from a fixed 210; for example, a 50 mm needle gives
        /// 160.
        /// </summary>
        public static double Z_Base(DbTool tool)
        {
            return 210 - tool.ToolClass.NeedleLength;
        }

        /// <summary>
        /// Calibrated Z target, in mm, against which GetStatus judges a bumper fault while
        /// MovingToTube is set.
        /// </summary>
        public float MoveToTargetZ
        {
            get { return m_moveToTargetZ; }
            set { m_moveToTargetZ = value; }
        }

        public bool MovingToTube
        {
            get { return m_movingtoTube; }
            set { m_movingtoTube = value; }
        }

        public float ObjectHeightHighLimit
        {
            get { return m_objectHeightHighLimit; }
            set { m_objectHeightHighLimit = value; }
        }

        /// <summary>
        /// Write-only; GetStatus reads the backing field to decide whether each poll also queries
        /// the battery voltage.
        /// </summary>
        public sReadVoltage ReturnVoltage
        {
            set { m_returnVoltage = value; }
        }

        public bool GetPSpeed
        {
            get { return m_getPSpeed; }
            set { m_getPSpeed = value; }
        }

        /// <summary>
        /// Returns the live list, not a copy, so a caller that changes it also changes what
        /// CalibrationWrite sends.
        /// </summary>
        [Category("Calibration")]
        public List<float> CalibrationData
        {
            get { return m_calibration; }
            set { m_calibration = value; }
        }

        /// <summary>
        /// Every assignment is logged to the command log; the demo path of HomePlunger assigns a
        /// fixed value here.
        /// </summary>
        public float PlungerHomePos
        {
            get { return m_plungerHomePos; }
            set {
                m_plungerHomePos = value;
                CommandLogsService.AddCommandLogEvent("PLUNGER HOME", "", string.Format("PLUNGER HOME SET TO: {0}", m_plungerHomePos), "");
            }
        }

        public bool Reconnecting
        {
            get { return m_reconnecting; }
            set { m_reconnecting = value; }
        }

        [Category("Serial Port")]
        public bool IsConnected
        {
            get { return m_IsConnected; }
            set { m_IsConnected = value; }
        }

        /// <summary>
        /// With AppGlobals.validateVolumes it reports connected without any traffic. Otherwise it
        /// asks for the board 1 firmware version and sets IsConnected from whether one came back.
        /// Because GetVersionNumber also saves the FirmwareVersion setting, each read of this
        /// property writes to the settings store.
        /// </summary>
        [Category("Serial Port")]
        public bool IsConfirmedConnected
        {
            get
            {
                if (AppGlobals.validateVolumes)
                {
                    m_IsConnected = true;
                    return m_IsConnected;
                }

                if (GetVersionNumber(1) != string.Empty)
                {
                    m_IsConnected = true;
                }
                else
                {
                    m_IsConnected = false;
                }
                return m_IsConnected;
            }
        }

        [Category("Serial Port")]
        public Comms.EnumCommsType CommsType
        {
            get { return m_commsType; }
        }

        public static bool IsSimulation
        {
            get { return m_isSimulation; }
            set { m_isSimulation = value; }
        }

        public int ConnectedPortNumber
        {
            get { return m_connectedPortNumber; }
            set { m_connectedPortNumber = value; }
        }

        public int LastConnectedPortNumber
        {
            get { return m_lastConnectedPortNumber; }
            set { m_lastConnectedPortNumber = value; }
        }

        public bool MovingX
        {
            get { return m_movingX; }
            set { m_movingX = value; }
        }

        public bool MovingY
        {
            get { return m_movingY; }
            set { m_movingY = value; }
        }

        public bool MovingZ
        {
            get { return m_movingZ; }
            set { m_movingZ = value; }
        }

        public bool MovingF
        {
            get { return m_movingF; }
            set { m_movingF = value; }
        }

        public bool MovingG
        {
            get { return m_movingG; }
            set { m_movingG = value; }
        }

        public bool MovingR
        {
            get { return m_movingR; }
            set { m_movingR = value; }
        }

        public bool MovingP
        {
            get { return m_movingP; }
            set { m_movingP = value; }
        }

        public bool DoingFZMove
        {
            get { return m_doingFZMove; }
            set { m_doingFZMove = value; }
        }

        /// <summary>
        /// These read-only properties return raw step counts from the last position read; call
        /// GetPosition first for fresh values.
        /// </summary>
        [Category("Position")]
        [DisplayName("Position PSteps")]
        public float PositionPSteps
        {
            get { return m_positionP; }
        }

        [Category("Position")]
        [DisplayName("Position XSteps")]
        public float PositionXSteps
        {
            get { return m_positionX; }
        }

        [Category("Position")]
        [DisplayName("Position YSteps")]
        public float PositionYSteps
        {
            get { return m_positionY; }
        }

        [Category("Position")]
        [DisplayName("Position ZSteps")]
        public float PositionZSteps
        {
            get { return m_positionZ; }
        }

        [Category("Position")]
        [DisplayName("Position FSteps")]
        public float PositionFSteps
        {
            get { return m_positionF; }
        }

        [Category("Position")]
        [DisplayName("Position GSteps")]
        public float PositionGSteps
        {
            get { return m_positionG; }
        }

        [Category("Position")]
        [DisplayName("Position RSteps")]
        public float PositionRSteps
        {
            get { return m_positionR; }
        }

        [Category("Position")]
        [DisplayName("mm P")]
        public float mm_P
        {
            get { return m_positionP * SamplerData.PSteps_to_mm; }
        }

        /// <summary>
        /// Only X goes through ToPhysicalStepsX: when SamplerData.NewSystemType is false the step
        /// count is mirrored as 47250 - steps before scaling, so 250 steps becomes 47000.
        /// </summary>
        [Category("Position")]
        [DisplayName("mm X")]
        public float mm_X
        {
            get { return ToPhysicalStepsX(m_positionX) * SamplerData.XSteps_to_mm; }
        }

        [Category("Position")]
        [DisplayName("mm Y")]
        public float mm_Y
        {
            get { return m_positionY * SamplerData.YSteps_to_mm; }
        }

        [Category("Position")]
        [DisplayName("mm Z")]
        public float mm_Z
        {
            get { return m_positionZ * SamplerData.ZSteps_to_mm; }
        }

        [Category("Position")]
        [DisplayName("mm F")]
        public float mm_F
        {
            get { return m_positionF * SamplerData.FSteps_to_mm; }
        }

        /// <summary>
        /// G is scaled with the F axis factor FSteps_to_mm.
        /// </summary>
        [Category("Position")]
        [DisplayName("mm G")]
        public float mm_G
        {
            get { return m_positionG * SamplerData.FSteps_to_mm; }
        }

        /// <summary>
        /// Scaled by RSteps_to_degrees rather than by a millimetre factor.
        /// </summary>
        [Category("Position")]
        [DisplayName("mm R")]
        public float mm_R
        {
            get { return m_positionR * SamplerData.RSteps_to_degrees; }
        }

        #region -- Calibrated X, Y Z --

        /// <summary>
        /// Each of these three properties calls Cal_XYZ afresh on the current X, Y, Z and F in mm
        /// and picks element 0, 1 or 2, so reading all three runs three calibration calculations.
        /// </summary>
        public float mm_XSet
        {
            get { return Calibration.Instance.Cal_XYZ(mm_X, mm_Y, mm_Z, mm_F, -1, false, true)[0]; }
        }

        public float mm_YSet
        {
            get { return Calibration.Instance.Cal_XYZ(mm_X, mm_Y, mm_Z, mm_F, -1, false, true)[1]; }
        }

        public float mm_ZSet
        {
            get { return Calibration.Instance.Cal_XYZ(mm_X, mm_Y, mm_Z, mm_F, -1, false, true)[2]; }
        }

        #endregion

        public string Version
        {
            get { return m_version; }
        }

        public bool BumperTriggered
        {
            get { return m_bumperFault; }
            set { m_bumperFault = value; }
        }

        public bool IgnoreBumperFault
        {
            get { return m_ignoreBumperFault; }
            set { m_ignoreBumperFault = value; }
        }

        public bool ExceededMaxAbnormalBumperTriggerLimit
        {
            get { return m_exceededMaxAbnormalBumperTriggerLimit; }
            set { m_exceededMaxAbnormalBumperTriggerLimit = value; }
        }

        #region -- Records Temp --
        /// <summary>
        /// A positive value restarts Stopwatch_recordTemp; 0 or -1 stops it, and any other negative
        /// value leaves it as it was.
        /// </summary>
        public int RecordTemp
        {
            get { return m_recordTemp; }
            set
            {
                m_recordTemp = value;
                if (m_recordTemp > 0)
                {
                    Stopwatch_recordTemp.Restart();
                }
                else if (m_recordTemp == 0 || m_recordTemp == -1)
                {
                    Stopwatch_recordTemp.Stop();
                }
            }
        }
        #endregion
        #region -- Checks --

        #region -- Check Digital Values --
        /// <summary>
        /// Returns true for every bitNumber without contacting the controller.
        /// </summary>
        public bool DigitalRead(int bitNumber)
        {
            return true;
        }
        #endregion

        #endregion

        #region -- Comms --

        /// <summary>
        /// Holds lock_obj for the whole exchange. It sends cmd on the auxiliary port and collects
        /// AuxRead text every 50 ms, for up to ten reads, until the text ends with eom, then strips
        /// eom. With ignoreErrors that text is returned at once. Otherwise the reply must be
        /// non-empty, at least minRespLength long and finished with retryCount still at 1 or more.
        /// If it is not, RS232_TryToReconnect runs and the exchange repeats, so the method returns
        /// only on success or by an abort exception.
        /// </summary>
        public string RS232_Tx_Rx(int port, string cmd, string eom, int minRespLength, string calleeDesc, string msgOnError, bool printToConsole = false, bool ignoreErrors = false)
        {
            lock (lock_obj)
            {


                int retryCount = 10;
                string respStr = "";

                while (true)
                {
                    SendCmd(port, cmd, calleeDesc, printToConsole);

                    // Wait till we get a reply that matches the EOM characters or till 10 "waits" happen, which is 500ms if Sleep(50) is used
                    do
                    {
                        System.Threading.Thread.Sleep(50);
                        var samplerResp = this.AuxRead(port);
                        if (samplerResp != null)
                        {
                            respStr += samplerResp.Message;
                        }
                        retryCount--;
                    } while (retryCount > 0 && !respStr.EndsWith(eom));

                    // Replace removes eom wherever it occurs, not only at the end, so a reply that
                    // contains the marker mid-way is shortened as well.
                    respStr = respStr.Replace(eom, "");
                    if (ignoreErrors)
                    {
                        return respStr;
                    }
                    else if (respStr != string.Empty && respStr.Length >= minRespLength && retryCount >= 1)
                    {
                        break;
                    }
                    else
                    {
                        // The reconnect helper's own reply is not used: afterwards the buffers are
                        // reset and the outer loop sends cmd again.
                        RS232_TryToReconnect(port, cmd, eom, calleeDesc, msgOnError, printToConsole);
                        retryCount = 10;
                        respStr = "";
                    }
                }
                return respStr;

            }
        }

        /// <summary>
        /// This method will attempt to reconnect if there was an error reading a reply from the RS232 port.
        /// If no reply is read the user is shown the error message and the command is sent again.
        /// </summary>
        /// <param name="port"></param>
        /// <param name="cmd"></param>
        /// <param name="eom"></param>
        /// <param name="calleeDesc"></param>
        /// <param name="msgOnError"></param>
        /// <param name="printToConsole"></param>
        /// <returns></returns>
        private bool RS232_TryToReconnect(int port, string cmd, string eom, string calleeDesc, string msgOnError, bool printToConsole = false)
        {
            // Resends cmd and polls AuxRead up to ten times per round. A read ending with eom
            // returns true at once; otherwise non-empty pieces are joined until the joined text
            // ends with eom. After ten fruitless reads the user sees msgOnError and a new round
            // starts, so the method leaves only by returning true or through the abort exception
            // from ShowErrorMsg.
            int retryCount = 10;
            string fullReply = "";

            while (true)
            {
                SendCmd(port, cmd, calleeDesc, printToConsole);

                // Wait till we get a reply that matches the EOM characters or till 10 "waits" happen, which is 500ms if Sleep(50) is used
                do
                {
                    System.Threading.Thread.Sleep(50);
                    var samplerResp = this.AuxRead(port);
                    if (samplerResp.Message.EndsWith(eom))
                    {
                        PrintReplyToConsole(samplerResp, eom, printToConsole);
                        return true;
                    }
                    else if (samplerResp.Message != string.Empty)
                    {
                        // Any repeat of the text already held is cut from the new read before
                        // appending, which handles reads that return earlier text again: held "AB"
                        // and a new read "ABC" give "ABC".
                        fullReply = (fullReply != string.Empty) ? fullReply + samplerResp.Message.Replace(fullReply, "") : samplerResp.Message;
                        if (fullReply.EndsWith(eom))
                        {
                            PrintReplyToConsole(samplerResp, eom, printToConsole);
                            // This can happen, where the EOM is read native back after read returns... It will have this as part of the message.  We have to strip it off otherwise it will not break the outer while loop.
                            samplerResp.Message = fullReply;
                            return true;
                        }
                    }
                } while (--retryCount > 0);

                // If no EOM found show MsgBox to give the user some options to retry ...
                ShowErrorMsg(msgOnError, calleeDesc);
                retryCount = 10;
            }
        }
        /// <summary>
        /// Acts only when a graphic callback is registered. It posts msg, then sleeps in 50 ms
        /// steps until Msg.dialogReply is set or Msg.dialogMessage becomes non-empty, and an Abort
        /// reply throws, which ends the retry loops. Without a callback it returns at once and the
        /// caller simply tries again.
        /// </summary>
        private void ShowErrorMsg(string msg, string calleeDesc)
        {
            if (wfGraphicRouter.CallbackSet())
            {
                Msg.dialogReply = DialogResult.None;
                Msg.dialogMessage = "";
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowMessage, msg);
                while (Msg.dialogReply == DialogResult.None)
                {
                    if (Msg.dialogMessage != "")
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(50);
                }

                if (Msg.dialogReply == DialogResult.Abort)
                {
                    throw new Exception("Workflow Aborted by User due to failed communications with the " + calleeDesc + ".");
                }
            }
        }

        /// <summary>
        /// Replaces eom with the literal marker "[10]" so the terminator stays visible in the
        /// console line.
        /// </summary>
        private void PrintReplyToConsole(SamplerResponse sr, string eom, bool printToConsole)
        {
            if (printToConsole)
            {
                var replyToPrint = sr.Message.Replace(eom, "[10]");
                Console.WriteLine(string.Format("###### DISP REPLY: {0}  ", replyToPrint));
            }
        }

        /// <summary>
        /// Rejects an empty command, and in demo mode returns a SUCCESS response without sending.
        /// Otherwise it drains unread auxiliary input through ClearBuffer, so stale text cannot be
        /// taken for the reply, then writes cmd with a carriage return through AuxWrite.
        /// </summary>
        private SamplerResponse SendCmd(int port, string cmd, string calleeDesc, bool printToConsole = false)
        {
            if (cmd == string.Empty)
            {
                throw new Exception("Error while trying to send a command to the " + calleeDesc + ". The command cannot be empty.");
            }

            SamplerResponse newResponse = new SamplerResponse("");


            if (Mode.IsDemo == true)
            {
                newResponse.CompletionCode = CompletionCode.SUCCESS;
                return newResponse;
            }

            ClearBuffer(port);

            if (printToConsole)
            {
                Console.WriteLine(string.Format(calleeDesc + " CMD OUT: {0}", cmd));
            }
            newResponse = Instance.AuxWrite(port, cmd + "\r");
            return newResponse;
        }

        /// <summary>
        /// Clears the SerialPort buffer...
        /// </summary>
        /// <param name="port"></param>
        private void ClearBuffer(int port)
        {
            // Reads the auxiliary port repeatedly, discarding everything, until a read comes back
            // with an empty message.
            string tmpResp;
            do
            {
                tmpResp = Instance.AuxRead(port).Message;
            } while (tmpResp != string.Empty);
        }

        /// <summary>
        /// Sends "c, 0, port" and marks the response INVALID_AUX_RESPONSE when its buffer holds at
        /// least 6 bytes and the third is not the character 'c'.
        /// </summary>
        public SamplerResponse AuxRead(int IntCommPort)
        {
            string command = string.Format("{0}, 0, {1}", "c", IntCommPort);
            SamplerResponse response = SendCommand(command);
            if (response != null && response.Buffer != null && response.Buffer.Length >= 6 && response.Buffer[2].ToString() != "c")
            {
                response.CompletionCode = CompletionCode.INVALID_AUX_RESPONSE;
            }
            return response;
        }

        public SamplerResponse AuxWrite(int IntCommPort, string cmd)
        {
            cmd = cmd.Replace(',', '\u0007');
            string command = string.Format("{0}, 1, {1}, {2}", "c", IntCommPort, cmd);
            return SendCommand(command);
        }

        public SamplerResponse Accessory_Comms(int outPort, int inPort, int address, string command, bool addToQueue = true)
        {
            return SendCommand_Command(string.Format("{0},{1},{2},{3}{4}{5}", "M", outPort, inPort, address, command, '\u0004'), true, 5, 10, addToQueue, true);
        }

        #endregion

        /// <summary>
        /// Returns false in demo mode or when no connection can be made. Otherwise it reads EEPROM
        /// address 20 up to four times while the value is -1, and converts any other value to a
        /// boolean, where non-zero is true. A persistent -1, or any exception, is rethrown as a
        /// wrapped "Could not unlock" exception.
        /// </summary>
        public bool Sys_Locked_Read(bool demoModeOveride = false)
        {
            float lockedState = -2;
            int attempts = 0;
            try
            {
                if (Mode.IsDemo | demoModeOveride)
                {
                    return false;
                }
                // Connect(false, true, false) skips the bootloader wait; a result below 1 means no
                // port was connected.
                if (!IsConnected && Connect(false, true, false) < 1)
                {
                    return false;
                }
                do
                {
                    attempts++;
                    lockedState = ReadEEPROM_asFloat(20);
                    if (CommonSettings.Write_To_Console)
                    {
                        Console.WriteLine(string.Format("EEPROM Locked State: Attempt:{0} = {1}", attempts, lockedState));
                    }
                    et.eSleep(20);
                } while (lockedState == -1 && attempts < 4);

                if (lockedState == -1)
                {
                    throw new Exception();
                }
                return Convert.ToBoolean(lockedState);
            }
            catch (Exception ex)
            {
                debugService.WriteDebug("Could not unlock system. LockedState:" + Convert.ToBoolean(lockedState).ToString() + " Attempts:" + attempts.ToString());
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Could not unlock the system.|Switch the daltaRa off and on and try again"));
            }
        }

        /// <summary>
        /// Writes 1 or 0 to EEPROM address 20. WriteEEPROM checks each write by reading it back,
        /// and after a mismatch up to ten more writes follow. Demo mode reports success without
        /// writing.
        /// </summary>
        public bool Sys_Locked_Write(bool value)
        {
            if (Mode.IsDemo)
            {
                return true;
            }
            bool written = false;
            try
            {
                float lockedValue = 0;
                if (value)
                {
                    lockedValue = 1;
                }
                written = WriteEEPROM(20, lockedValue);
                if (written)
                {
                    return written;
                }

                int attempts = 0;
                do
                {
                    attempts++;
                    written = WriteEEPROM(20, lockedValue);
                } while (!written && attempts < 10);

                // This plain Exception is not a SamplerException, so the final bare catch turns it
                // into a false return; only a SamplerException from the write path is rethrown.
                if (!written)
                {
                    throw new Exception("[SAMPLER:]Failed to correctly write the locked status");
                }
                return written;
            }
            catch (SamplerException ex)
            {
                debugService.WriteDebugInfo("Failed to correctly write the locked status - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Failed to correctly write the locked status"));
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Refuses during volume validation unless workflows run without graphics. It sends "g" up
        /// to four times, and on success copies the reply values into m_calibration in order,
        /// storing 0 for empty fields and logging each one. A 16-value reply is padded with two
        /// zeros so that indexes 16 and 17 exist. Running out of attempts, or any error, is
        /// rethrown wrapped.
        /// </summary>
        public List<float> CalibrationRead()
        {
            if (AppGlobals.validateVolumes && App.Mode != UnitTestingVariables.runWFwoGraphics)
            {
                throw new Exception(string.Format("The calibration data is needed.{0} Please ensure the daltaRa is connected before validating the workflow{0} (OPTIONS-> CONNECT TO DALTARA),{0} then SAVE the workflow and OPEN it again.", Environment.NewLine));
            }

            try
            {
                m_calibration.Clear();
                int attempts = 0;
                SamplerResponse response = null;
                Stopwatch sw = new Stopwatch();
                do
                {
                    attempts++;
                    response = SendCommand("g");
                    if (response.CompletionCode == CompletionCode.SUCCESS)
                    {
                        sw.Restart();
                        do
                        {
                            if (response.Values != null)
                            {
                                sw.Stop();
                                for (int i = 0; i < response.Values.Length; i++)
                                {
                                    if (response.Values[i] != string.Empty)
                                    {
                                        m_calibration.Insert(i, Convert.ToSingle(response.Values[i]));
                                    }
                                    else
                                    {
                                        m_calibration.Insert(i, 0f);
                                    }
                                    CommandLogsService.AddCommandLogEvent("CALIBRATION DATA", "", m_calibration[i].ToString(), "");
                                }
                                if (response.Values.Length == 16)
                                {
                                    m_calibration.Insert(16, 0f);
                                    m_calibration.Insert(17, 0f);
                                }
                                return m_calibration;
                            }
                        } while (sw.ElapsedMilliseconds <= 2000);
                    }
                } while (response.CompletionCode != CompletionCode.SUCCESS && attempts <= 3);

                throw new Exception("[SAMPLER:]Calibration Data read failed - Timeout");
            }
            catch (Exception ex)
            {
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Calibration Data read failed - Exception"));
            }
        }

        /// <summary>
        /// Puts a comma after each value, including the last, so [1.5, 2, 0] becomes "1.5,2,0,".
        /// Values are formatted in the current culture, and the text goes out through
        /// WriteCalibString as command "f".
        /// </summary>
        public SamplerResponse CalibrationWrite()
        {
            try
            {
                StringBuilder calibSb = new StringBuilder();
                for (int i = 0; i < m_calibration.Count; i++)
                {
                    calibSb.Append(m_calibration[i]);
                    if (calibSb.Length != 0)
                    {
                        calibSb.Append(",");
                    }
                }
                return WriteCalibString(calibSb.ToString());
            }
            catch (Exception ex)
            {
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Calibration Write failed"));
            }
        }

        public SamplerResponse WriteCalibString(string calibData)
        {
            return SendCommand("f", calibData, true);
        }

        /// <summary>
        /// Polls GetStatus up to targetCount times (100 by default) until the cached bumper status
        /// reads clear. If the bumper is still active, RecoverBumperAfterAbnormalBumperTrigger gets
        /// one attempt, and any result other than successful throws.
        /// </summary>
        public void CheckBumperCleared(int targetCount = 100)
        {
            int count = 0;
            bool bumperActive = true;
            do
            {
                et.eSleep(50);
                GetStatus();
                bumperActive = m_IOByteStr_1_temp;
                count++;
            } while (bumperActive && count < targetCount);

            if (bumperActive && RecoverBumperAfterAbnormalBumperTrigger() != EnumAbnormalBumperRecoveryStatus.successful)
            {
                Console.WriteLine("BUMPER FAULT NOT CLEARED");
                SysDebug.WriteDebug("Bumper error not cleared correctly - Detecting Tube height");
                throw new Exception("[SAMPLER:] Bumper error not cleared correctly");
            }
        }

        /// <summary>
        /// Sends clear-fault "a" and re-reads status until the state is no longer FAULT, making
        /// numOfTries + 1 attempts because attempt runs from 0 to numOfTries. A non-SUCCESS reply
        /// makes SendCommand disconnect and throw, which ends the loop by exception rather than by
        /// retry.
        /// </summary>
        public bool ForceClearCurrentFault(int numOfTries = 20)
        {
            int attempt = -1;
            do
            {
                attempt++;
                if (SendCommand("a").CompletionCode == CompletionCode.SUCCESS)
                {
                    GetStatus();
                    if (sm != EnumStateMachine.FAULT)
                    {
                        return true;
                    }
                }
            } while (attempt < numOfTries);
            return false;
        }

        /// <summary>
        /// Demo mode returns unknown. A bumper voltage above 1.0 and up to 1.6 counts as an
        /// abnormal trigger that may be cleared. If the controller is in FAULT with firmware below
        /// the required version, the user is told and failed is returned. Otherwise "a,1" is sent,
        /// and if the state leaves FAULT the EEPROM count at address 203 is incremented (a negative
        /// count restarts at 1) and the UI LED turns green. Apart from that early return, the count
        /// is then compared with the setting to latch the limit flag.
        /// </summary>
        public EnumAbnormalBumperRecoveryStatus RecoverBumperAfterAbnormalBumperTrigger()
        {
            if (Mode.IsDemo)
            {
                return EnumAbnormalBumperRecoveryStatus.unknown;
            }

            GetStatus();
            EnumAbnormalBumperRecoveryStatus status = EnumAbnormalBumperRecoveryStatus.unknown;
            // The voltage is field 9 of the "T" reply, which is EnumHardware.BumperVoltage.
            float bumperVoltage = Convert.ToSingle(Instance.GetHardware(EnumHardware.BumperVoltage).ToString().Trim());

            if (bumperVoltage > 1d && bumperVoltage <= 1.6)
            {
                if (sm == EnumStateMachine.FAULT && !CheckCompatibleFirmwareVersion())
                {
                    Helpers.ShowPopup("Abnormal bumper trigger has been detected but cannot recover since the \ncurrent daltaRa Firmware Version is not compatible with the current daltaRa Software Version. \nPlease contact tech support.", "OK", false, 0);
                    return EnumAbnormalBumperRecoveryStatus.failed;
                }

                if (SendCommand("a", 1).CompletionCode == CompletionCode.SUCCESS)
                {
                    GetStatus();
                    if (sm != EnumStateMachine.FAULT)
                    {
                        int triggerCount = ReadEEPROM_asInt(203);
                        if (triggerCount < 0)
                        {
                            WriteAbnormalBumperTriggerCount(1);
                        }
                        else
                        {
                            WriteAbnormalBumperTriggerCount(triggerCount + 1);
                        }
                        status = EnumAbnormalBumperRecoveryStatus.successful;
                        FireGraphicLEDColour(SamplerData.LEDColors.Green, false);
                    }
                }
            }

            int currentCount = ReadEEPROM_asInt(203);
            int maxCount = Convert.ToInt32(daltaRa.Database.UofW.UofWork.Settings.GetSingle(ABNORMAL_BUMPER_TRIGGER_SETTINGID).Value);
            // A stored count of 5 against a setting of 4 latches the flag; equal values do not.
            if (currentCount > maxCount)
            {
                ExceededMaxAbnormalBumperTriggerLimit = true;
            }
            return status;
        }

        /// <summary>
        /// Compares the main and sub versions separately, and both must reach their minimum: main
        /// 160 with sub 181 passes, while main 200 with sub 100 fails.
        /// </summary>
        private bool CheckCompatibleFirmwareVersion()
        {
            int requiredMainVersion = 160;
            int requiredSubVersion = 181;
            if (requiredMainVersion <= AppGlobals.CURRENT_MAIN_FIRMWARE_VERSION && requiredSubVersion <= AppGlobals.CURRENT_SUB_FIRMWARE_VERSION)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends "a". With withCheck it polls status without positions and returns false if the
        /// state is still FAULT; without the check it returns true whatever the reply.
        /// </summary>
        public bool ClearCurrentFault(bool withCheck = true)
        {
            SendCommand("a");
            if (withCheck)
            {
                GetStatus(false);
                if (sm == EnumStateMachine.FAULT)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// True selects fault-checking level 1 and false selects level 3; FaultChecking(bool) below
        /// uses the same mapping.
        /// </summary>
        public void Active_Bumper(bool status)
        {
            if (status)
            {
                FaultChecking(1);
                return;
            }
            FaultChecking(3);
        }

        public void FaultChecking(bool status)
        {
            if (status)
            {
                FaultChecking(1);
                return;
            }
            FaultChecking(3);
        }

        /// <summary>
        /// Does nothing while disconnected. It sends fcStatus with "k" (forced to 0 in demo mode),
        /// shows the level in the UI, and stores it in currFaultChecking unless it is the temporary
        /// level 4.
        /// </summary>
        public void FaultChecking(int fcStatus)
        {
            if (!IsConnected)
            {
                return;
            }
            if (Mode.IsDemo)
            {
                fcStatus = 0;
            }
            SendCommand("k", fcStatus);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowFaultChecking, fcStatus.ToString());
            if (fcStatus != 4)
            {
                currFaultChecking = fcStatus;
            }
        }

        /// <summary>
        /// False sets level 4 for the length of a bump wait, and true restores level 1; WaitForBump
        /// calls it both ways.
        /// </summary>
        public void ShowBumpLED(bool status)
        {
            if (!status)
            {
                FaultChecking(4);
                return;
            }
            FaultChecking(1);
        }

        /// <summary>
        /// Returns true without measuring in demo mode or when the Check_Tool setting is off.
        /// Otherwise it reads the first value of command "O" and passes only readings strictly
        /// between -500 and -150: -200 passes, while -150 and -600 fail. The raw reading goes back
        /// through checkToolVal, which stays unchanged when the check is skipped.
        /// </summary>
        public bool CheckTool_Pickup(ref int checkToolVal)
        {
            if (Mode.IsDemo)
            {
                return true;
            }
            if (!SysData.UofW.Settings.GetSingle("Check_Tool").BoolValue)
            {
                return true;
            }

            bool passed = false;
            int toolVal = Convert.ToInt32(SendCommand("O").Values[0]);
            if (CommonSettings.Write_To_Console)
            {
                Console.WriteLine("CHECKTOOL: " + toolVal.ToString());
            }
            debugService.WriteDebug("CHECKTOOL: " + toolVal.ToString());

            if (toolVal < -150 && toolVal > -500)
            {
                passed = true;
                CommandLogsService.AddCommandLogEvent("CHECKTOOL", "", "Check Tool Pickup: PASSED", "");
            }
            else
            {
                passed = false;
                CommandLogsService.AddCommandLogEvent("CHECKTOOL", "", "Check Tool Pickup: FAILED", "");
            }
            checkToolVal = toolVal;
            return passed;
        }

        /// <summary>
        /// Same reading as CheckTool_Pickup, but the pass band is strictly between 50 and 500, so
        /// 120 passes and 50 fails; the reading is not returned.
        /// </summary>
        public bool CheckTool_Park()
        {
            if (Mode.IsDemo)
            {
                return true;
            }
            if (!SysData.UofW.Settings.GetSingle("Check_Tool").BoolValue)
            {
                return true;
            }

            bool passed = false;
            int toolVal = Convert.ToInt32(SendCommand("O").Values[0]);
            if (CommonSettings.Write_To_Console)
            {
                Console.WriteLine("CHECKTOOL: " + toolVal.ToString());
            }

            if (toolVal > 50 && toolVal < 500)
            {
                passed = true;
                CommandLogsService.AddCommandLogEvent("CHECKTOOL", "", "Check Tool Park: PASSED", "");
            }
            else
            {
                passed = false;
                CommandLogsService.AddCommandLogEvent("CHECKTOOL", "", "Check Tool Park: FAILED", "");
            }
            return passed;
        }

        public void Abort()
        {
            Abort(0);
        }

        public void Brake()
        {
            Abort(1);
        }

        /// <summary>
        /// Does nothing while disconnected. It sends "C" with abortType (0 from Abort, 1 from
        /// Brake), stopping at the first SUCCESS and sending at most five times. Every exception is
        /// swallowed, so callers get no sign of failure. SendCommand skips its disconnect for "C",
        /// so an abort cannot drop the link itself.
        /// </summary>
        public void Abort(int abortType)
        {
            if (!IsConnected)
            {
                return;
            }
            try
            {
                for (int i = 0; i < 5; i++)
                {
                    if (SendCommand("C", abortType).CompletionCode == CompletionCode.SUCCESS)
                    {
                        break;
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// The whole "H,mode" string is passed as the command id to the params overload, so it is
        /// also recorded as the current command.
        /// </summary>
        public void PositionMode(int mode)
        {
            SendCommand(string.Format("{0},{1}", "H", mode));
        }

        /// <summary>
        /// Under AppGlobals.validateVolumes no command is sent: if every axis is still zero, fixed
        /// positions are filled in, and true is returned. Otherwise "Y" must answer SUCCESS with at
        /// least seven values, taken as raw X, Y, Z, F, G, R and P steps in that order. Any
        /// exception, including an unparsable value, gives false, and a UI position message follows
        /// only with withMessaging and ShowGraphics.
        /// </summary>
        public bool GetPosition(bool withMessaging = true)
        {
            try
            {
                if (AppGlobals.validateVolumes)
                {
                    if (m_positionX == 0 && m_positionY == 0 && m_positionZ == 0 && m_positionF == 0 && m_positionG == 0 && m_positionR == 0 && m_positionP == 0)
                    {
                        m_positionX = 4333f;
                        m_positionY = 0f;
                        m_positionZ = 0f;
                        m_positionF = 14238f;
                        m_positionG = 11260f;
                        m_positionR = 0f;
                        m_positionP = 13780f;
                    }
                    return true;
                }

                SamplerResponse response = SendCommand("Y");
                if (response != null && response.Values != null && response.CompletionCode == CompletionCode.SUCCESS && response.Values.Length != 0)
                {
                    string[] values = response.Values;
                    if (values.Count() < 7)
                    {
                        return false;
                    }
                    m_positionX = Convert.ToSingle(values[0]);
                    m_positionY = Convert.ToSingle(values[1]);
                    m_positionZ = Convert.ToSingle(values[2]);
                    m_positionF = Convert.ToSingle(values[3]);
                    m_positionG = Convert.ToSingle(values[4]);
                    m_positionR = Convert.ToSingle(values[5]);
                    m_positionP = Convert.ToSingle(values[6]);

                    if (withMessaging && CommonSettings.ShowGraphics)
                    {
                        FireGraphicPositionMessage();
                    }
                    return true;
                }
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Updates the cached step positions from millimetre targets without moving anything; -1000
        /// for an axis keeps its current mm value. A non-sentinel FZ lowers Z by FZ and extends
        /// that change by Skim in the same direction. Foot or Feet mode also moves F by FZ, Guide
        /// or Feet mode moves G by FZ, and a positive FZG shifts G in the same sense as Z. For
        /// example, Z 50, FZ 10, Skim 2 in Foot mode gives Z 38 and raises F by 10.
        /// </summary>
        public void SetPositions(float X, float Y, float Z, float F, float G, float R, float P, float FZ, float FZG, float Skim, FootMoveMode FootMode)
        {
            X = (X == -1000) ? mm_X : X;
            Y = (Y == -1000) ? mm_Y : Y;
            Z = (Z == -1000) ? mm_Z : Z;
            F = (F == -1000) ? mm_F : F;
            G = (G == -1000) ? mm_G : G;
            R = (R == -1000) ? mm_R : R;
            P = (P == -1000) ? mm_P : P;

            if (FZ != -1000)
            {
                bool movingUp = FZ < 0;

                Z -= FZ;
                if (movingUp)
                {
                    Z += Skim;
                }
                else
                {
                    Z -= Skim;
                }

                if (FootMode == FootMoveMode.Foot || FootMode == FootMoveMode.Feet)
                {
                    F += FZ;
                }

                if (FZG > 0)
                {
                    if (movingUp)
                    {
                        G += FZG;
                    }
                    else
                    {
                        G -= FZG;
                    }
                }

                if (FootMode == FootMoveMode.Guide || FootMode == FootMoveMode.Feet)
                {
                    G += FZ;
                }
            }

            m_positionX = X / SamplerData.XSteps_to_mm;
            m_positionY = Y / SamplerData.YSteps_to_mm;
            m_positionZ = Z / SamplerData.ZSteps_to_mm;
            m_positionF = F / SamplerData.FSteps_to_mm;
            m_positionG = G / SamplerData.FSteps_to_mm;
            m_positionR = R / SamplerData.RSteps_to_degrees;
            m_positionP = P / SamplerData.PSteps_to_mm;
        }

        /// <summary>
        /// Sends "q" with dataType. A reply without the ",-9999," separator, or whichData -1,
        /// returns the whole text. Otherwise the text is split into sections on the separator and
        /// field whichData of section dataSection is returned: "1,2,-9999,3,4,5" with section 1 and
        /// index 2 gives "5". Errors return "Error reading Data".
        /// </summary>
        public string GetData(int whichData, int dataType = 0, int dataSection = 1)
        {
            try
            {
                string message = SendCommand("q", dataType).Message;
                if (!message.Contains("-9999"))
                {
                    return message;
                }

                string[] sections = message.Split(new string[] { ",-9999," }, StringSplitOptions.None);
                if (whichData == -1)
                {
                    return message;
                }

                string[] values = sections[dataSection].Split(new char[] { ',' });
                return (whichData > values.Length) ? "Error: index outside of array bounds." : values[whichData];
            }
            catch
            {
                return "Error reading Data";
            }
        }

        /// <summary>
        /// Uses the same "q" reply with dataType 0 and returns fields fromIndex to toIndex of
        /// section dataSection, each followed by a space: section "3,4,5" with indexes 0 to 1 gives
        /// "3 4 ".
        /// </summary>
        public string GetDataSpecific(int dataSection, int fromIndex, int toIndex)
        {
            try
            {
                string message = SendCommand("q", 0).Message;
                if (!message.Contains("-9999"))
                {
                    return message;
                }

                string[] values = message.Split(new string[] { ",-9999," }, StringSplitOptions.None)[dataSection].Split(new char[] { ',' });
                if (toIndex >= values.Length || fromIndex >= values.Length)
                {
                    return "Error: index outside of array bounds.";
                }

                string result = "";
                for (int i = fromIndex; i <= toIndex; i++)
                {
                    result = result + values[i] + " ";
                }
                return result;
            }
            catch
            {
                return "Error reading Data";
            }
        }

        /// <summary>
        /// Sends "U" and returns the fault decoded from the reply, storing it in FailureFault as
        /// well. With checkForNullResponse a null reply becomes FF_POSSIBLY_NO_COMMS. In every
        /// other failure the message goes to the console and FF_NONE is returned.
        /// </summary>
        public EnumFailureFault GetFault(bool checkForNullResponse = false)
        {
            FailureFault = EnumFailureFault.FF_NONE;
            try
            {
                SamplerResponse response = SendCommand("U");
                if (checkForNullResponse && response == null)
                {
                    FailureFault = EnumFailureFault.FF_POSSIBLY_NO_COMMS;
                    return FailureFault;
                }
                FailureFault = response.GetFailureFault();
                return FailureFault;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
            return FailureFault;
        }

        public EnumStateMachine GetStatus()
        {
            return GetStatus(enumStatusDetection.None, false, true);
        }

        public EnumStateMachine GetStatus(bool withPosition)
        {
            return GetStatus(enumStatusDetection.None, withPosition, true);
        }

        /// <summary>
        /// Under validateVolumes it reports IDLE without traffic, and a reentrant call returns BUSY
        /// at once. Otherwise it runs, in order: timer housekeeping, an optional battery read,
        /// optional positions, accessory reads, and then "U". A null reply counts toward the
        /// twenty-failure limit and gives NOCOMMS, as does a non-SUCCESS reply. A good reply
        /// updates the cached fields, handles serious faults, tube and tool detection and expected
        /// bumper hits, and returns the state.
        /// </summary>
        public EnumStateMachine GetStatus(enumStatusDetection detect, bool withPositions = false, bool withMessaging = true)
        {
            if (AppGlobals.validateVolumes)
            {
                sm = EnumStateMachine.IDLE;
                return sm;
            }

            if (m_gettingStatus)
            {
                statusBusyCounter++;
                if (statusBusyCounter > 5)
                {
                    statusBusyCounter = 0;
                    m_gettingStatus = false;
                }
                return EnumStateMachine.BUSY;
            }

            m_gettingStatus = true;
            try
            {
                // With RecordTemp 50 the stopwatch is reset once 5000 ms have passed (5000 * 0.01
                // = 50); Reset both zeroes and stops it.
                if (m_recordTemp > 0 && Stopwatch_recordTemp.ElapsedMilliseconds * 0.01 >= m_recordTemp)
                {
                    Stopwatch_recordTemp.Reset();
                }

                if (m_returnVoltage != sReadVoltage.Never)
                {
                    GetBatteryVoltage();
                    if (m_returnVoltage == sReadVoltage.Once)
                    {
                        m_returnVoltage = sReadVoltage.Never;
                    }
                }

                if (withPositions && !GetPosition(withMessaging))
                {
                    CommandLogsService.AddCommandLogEvent("GETPOSITION", "", "GetPosition failed", "");
                }

                CheckAccessories();

                SamplerResponse response = SendCommand("U");
                if (response == null)
                {
                    nullResponseCounter++;
                    // Exceeded only on the twenty-first consecutive null reply; one good reply
                    // resets the count.
                    if (nullResponseCounter > 20)
                    {
                        throw new Exception("[SAMPLER:]Communications failed while getting the system Status");
                    }
                    return EnumStateMachine.NOCOMMS;
                }

                if (response.CompletionCode != CompletionCode.SUCCESS)
                {
                    if (!CommonSettings.WaitForDone)
                    {
                        CommandLogsService.AddCommandLogEvent("GETSTATUS", "", string.Format("GetStatus response: {0})", response.CompletionCode.ToString()), "");
                    }
                }
                else
                {
                    nullResponseCounter = 0;
                    SetStatusDetails(response);

                    if (FailureFault != EnumFailureFault.FF_NONE)
                    {
                        // Step loss on X, Y, Z or R, a halt, an EEPROM read failure, the random
                        // test error and an init failure abort motion and raise a shutdown error.
                        // Step loss on F or G does so only outside an FZ move, because DoingFZMove
                        // excuses them.
                        if (FailureFault == EnumFailureFault.FF_STEPLOSS_X ||
                            FailureFault == EnumFailureFault.FF_STEPLOSS_Y ||
                            FailureFault == EnumFailureFault.FF_STEPLOSS_Z ||
                            FailureFault == EnumFailureFault.FF_STEPLOSS_R ||
                            FailureFault == EnumFailureFault.FF_HALT ||
                            FailureFault == EnumFailureFault.FF_FAIL_EEPROM_READ ||
                            FailureFault == EnumFailureFault.FF_RAND_ERROR ||
                            FailureFault == EnumFailureFault.FF_INIT_FAILURE ||
                            (!DoingFZMove && (FailureFault == EnumFailureFault.FF_STEPLOSS_F || FailureFault == EnumFailureFault.FF_STEPLOSS_G)))
                        {
                            Abort();
                            string errorMsg = MakeEasyToUnderstandErrorStatusString(FailureFault);
                            bool showShutdown = true;
                            // While the splash screen shows, the fault is first offered through
                            // Check_For_And_Handle_daltaRa_Errors; if the user answers there, the
                            // separate shutdown error is skipped.
                            if (AppGlobals.splashScreenShowing && Check_For_And_Handle_daltaRa_Errors(false))
                            {
                                showShutdown = false;
                            }
                            if (showShutdown)
                            {
                                ShowShutDownError(errorMsg, "U");
                            }
                        }
                    }

                    // Combines the detect argument with the two public flags, so a caller that
                    // sets DetectingTube gets detection on plain GetStatus() polls.
                    bool detecting = detect == enumStatusDetection.TubeDectect || DetectingTube || DetectingTubeHeight;
                    if (MovingToTube || detecting)
                    {
                        if (detecting)
                        {
                            // Bit value 4 of the first I/O byte signals the tube, and in demo mode
                            // every detecting poll counts as a hit.
                            if ((m_IOByte_1 & 4) == 4 || Mode.IsDemo)
                            {
                                m_gettingStatus = false;
                                m_tubeDetected = true;
                                Sound.Beep(16000, 75);
                            }
                        }

                        // A bumper fault during an expected approach is cleared rather than shut
                        // down. While MovingToTube it is cleared when calibrated Z is above
                        // MoveToTargetZ - 2, so a target of 80 with Z at 79 passes. During
                        // detection it is cleared when BasePos - calibrated Z - mm_F is at most
                        // ObjectHeightHighLimit, so 200 - 120 - 30 = 50 passes against a limit of
                        // 55.
                        if (FailureFault == EnumFailureFault.FF_BUMPER)
                        {
                            bool withinExpectedBand = false;
                            if (MovingToTube)
                            {
                                withinExpectedBand = Calibration.Instance.Cal_Z(mm_Z, -1, false) > MoveToTargetZ - MOVING_TO_TUBE_BUMP_ERROR_BAND;
                            }
                            else if (detecting)
                            {
                                float calZ = Calibration.Instance.Cal_Z(mm_Z, -1, false);
                                withinExpectedBand = DeckInfo.BasePos - calZ - mm_F <= ObjectHeightHighLimit;
                            }

                            if (withinExpectedBand)
                            {
                                IgnoreBumperFault = true;
                                ForceClearCurrentFault(20);
                                BumperFaultBypassed = true;
                            }
                            else
                            {
                                Helpers.ShowShutdownDialog();
                            }
                        }
                    }
                    else if (detect == enumStatusDetection.ToolDetect && (m_IOByte_1 & 16) == 16)
                    {
                        m_gettingStatus = false;
                        return EnumStateMachine.TOOLFOUND;
                    }

                    if (withMessaging)
                    {
                        FireGraphicStatusMessage(m_status, m_completion, m_fault, m_IOByteStr_1, m_IOByteStr_2, m_motors);
                    }
                    m_gettingStatus = false;
                    return sm;
                }
                return EnumStateMachine.NOCOMMS;
            }
            finally
            {
                m_gettingStatus = false;
            }
        }

        /// <summary>
        /// Runs on every status poll. It reads the vacuum while the manifold is Running or Monitor,
        /// and reads the heater-cooler temperature, status or both according to
        /// MonitorHeaterCooler.
        /// </summary>
        public void CheckAccessories()
        {
            if (VacManifold.Vacuum_Status == VacManifold.enumVacStatus.Running || VacManifold.Vacuum_Status == VacManifold.enumVacStatus.Monitor)
            {
                AccessoryRead.VacMan.Instance.ReadVacuum();
            }

            if (HeaterCooler.MonitorHeaterCooler != HeaterCooler.HCMonitor.None)
            {
                if (HeaterCooler.MonitorHeaterCooler == HeaterCooler.HCMonitor.Temperature || HeaterCooler.MonitorHeaterCooler == HeaterCooler.HCMonitor.Both)
                {
                    AccessoryRead.TempControl.Instance.ReadHeaterCoolerTemp(0);
                }
                if (HeaterCooler.MonitorHeaterCooler == HeaterCooler.HCMonitor.Status || HeaterCooler.MonitorHeaterCooler == HeaterCooler.HCMonitor.Both)
                {
                    AccessoryRead.TempControl.Instance.ReadHeaterCoolerStatus(0);
                }
            }
        }

        /// <summary>
        /// Copies every part of a status reply into the cached fields, including the name strings
        /// sent to the UI and the moving flags; the first assignment to sm is overwritten at once
        /// by the reply's state.
        /// </summary>
        private void SetStatusDetails(SamplerResponse response)
        {
            sm = EnumStateMachine.IDLE;
            sm = response.GetMachineState();
            m_status = Enum.GetName(typeof(EnumStateMachine), sm);
            FailureFault = response.GetFailureFault();
            m_completion = Enum.GetName(typeof(CompletionCode), response.CompletionCode);
            m_fault = Enum.GetName(typeof(EnumFailureFault), FailureFault);
            m_IOByte_1 = response.GetIOByte_1();
            m_IOByteStr_1 = response.GetIOStr_1();
            m_IOByteStr_1_temp = response.GetBumperStatus();
            m_IOByteStr_2 = response.GetIOStr_2();
            m_motors = response.MotorStatusByte();
            SetMovingMotors(response.GetMotorStatus());
        }

        #endregion

        /// <summary>
        /// Posts the message through the graphic router and blocks the calling thread in 50 ms
        /// sleeps until Msg.dialogReply changes, with no timeout. Without a registered callback
        /// nothing is shown and None is returned, which callers treat as no answer.
        /// </summary>
        private DialogResult Show_daltaRa_Error_Msg_And_Wait_For_User_Response(string errorTitle, string errorInfo)
        {
            Msg.dialogReply = DialogResult.None;
            string completeErrPopUpMessage = string.Format("{0}{2}{1}{2}Click 'Retry' to clear the fault and continue or 'Cancel' to abort,Retry|Cancel", errorTitle, errorInfo, Environment.NewLine);

            if (wfGraphicRouter.CallbackSet())
            {
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowMessage, completeErrPopUpMessage);

                do
                {
                    Thread.Sleep(50);
                } while (Msg.dialogReply == DialogResult.None);

                return Msg.dialogReply;
            }

            if (CommonSettings.Write_To_Console)
            {
                Console.WriteLine("Oh Dear! wfGraphicRouter Event Handler not set!");
            }
            return DialogResult.None;
        }

        /// <summary>
        /// Retry clears the controller fault and sends it to the uninitialised state; any other
        /// reply, Cancel included, goes to ExitApp.
        /// </summary>
        private void Handle_User_Error_Msg_Response()
        {
            if (Msg.dialogReply == DialogResult.Retry)
            {
                // Clear the Sampler Error
                daltaRaSampler.Instance.ClearCurrentFault();
                SetUnInit();
            }
            else
            {
                ExitApp();
            }
        }

        /// <summary>
        /// Queries the fault once. In bumper-only mode a bumper fault is offered to the user and
        /// any other fault ends the app. In the default mode faults numbered 1 to 14, plus
        /// FF_POSSIBLY_NO_COMMS, are offered, and other faults pass without action. Returns true
        /// only when a dialog was answered and handled.
        /// </summary>
        public bool Check_For_And_Handle_daltaRa_Errors(bool checkOnlyForBumperFaultAndExitAppIfAnyOtherFault = false)
        {
            EnumFailureFault fault = GetFault(false);

            if (checkOnlyForBumperFaultAndExitAppIfAnyOtherFault)
            {
                if (fault == EnumFailureFault.FF_BUMPER)
                {
                    if (Show_daltaRa_Error_Msg_And_Wait_For_User_Response("Bumper Fault", MakeEasyToUnderstandErrorStatusString(fault)) != DialogResult.None)
                    {
                        Handle_User_Error_Msg_Response();

                        return true;
                    }
                }
                else if (fault != EnumFailureFault.FF_NONE)
                {
                    ExitApp();
                }
            }
            else
            {
                if (fault != EnumFailureFault.FF_NONE)
                {
                    if ((int)fault >= 1 && (int)fault <= 14 || fault == EnumFailureFault.FF_POSSIBLY_NO_COMMS)
                    {
                        if (Show_daltaRa_Error_Msg_And_Wait_For_User_Response("System Error", MakeEasyToUnderstandErrorStatusString(fault)) != DialogResult.None)
                        {
                            Handle_User_Error_Msg_Response();

                            return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Step-loss messages take the axis letter from the third underscore-separated part of the
        /// enum name, so FF_STEPLOSS_P yields "P axis move".
        /// </summary>
        public string MakeEasyToUnderstandErrorStatusString(EnumFailureFault ff)
        {
            switch (ff)
            {
                case EnumFailureFault.FF_STEPLOSS_X:
                case EnumFailureFault.FF_STEPLOSS_Y:
                case EnumFailureFault.FF_STEPLOSS_Z:
                case EnumFailureFault.FF_STEPLOSS_P:
                case EnumFailureFault.FF_STEPLOSS_F:
                case EnumFailureFault.FF_STEPLOSS_G:
                case EnumFailureFault.FF_STEPLOSS_R:
                    return "Axis Movement Error. Steploss detected while executing " + ff.ToString().Split(new char[] { '_' })[2] + " axis move.";
                case EnumFailureFault.FF_BUMPER:
                    return "Bumper Error. Foot collided with obstacle. Clear the deck of any obstacles.";
                case EnumFailureFault.FF_HALT:
                    return "System Halted. Foreign object breached the System perimeter. Remove object.";
                case EnumFailureFault.FF_FAIL_EEPROM_READ:
                    return "EEPROM Read Error. Failed to read EEPROM.";
                case EnumFailureFault.FF_RAND_ERROR:
                    return "Random Error Generated. Random Error created to test error handling.";
                case EnumFailureFault.FF_INIT_FAILURE:
                    return "System Initialisation Error.\n A problem occurred while trying to Initialise the System.\n Please power cycle the system and retry.";
                case EnumFailureFault.FF_INIT_TOUCH_FAIL:
                    return "System Initialisation Error.\n A problem occurred while trying to touch the Tool Rack during Initialisation.\n Please recalibrate the system and try again.";
                case EnumFailureFault.FF_POSSIBLY_NO_COMMS:
                    return "Communications Error. A possible communications problem may have occurred.";
                case EnumFailureFault.FF_FAIL_CALIB_READ:
                    return "Calibration Read. While reading Calibration data a read error has occurred.";
                default:
                    return "Unknown Error detected. Contact Tech Support.";
            }
        }

        /// <summary>
        /// Stops running accessories before showing the shutdown dialog.
        /// </summary>
        public void ExitApp() {
            SamplerBase.StopRunningAccessories();
            Helpers.ShowShutdownDialog();
        }

        /// <summary>
        /// Blocks until the user answers the bumper dialog. OK records UserContinuedWorkflow,
        /// clears the fault, sends the controller to the uninitialised state and returns
        /// BUMPER_CONTINUE. Cancel calls ExitApp, records UserCancelledWorkflow and then holds this
        /// thread in an endless sleep loop, so the method does not return on that path.
        /// </summary>
        public EnumStateMachine ShowBumperErrorMessageWithChoiceToContinue()
        {
            string eMsg = string.Format("Bumper fault{0} Clear the deck of any obstacles{0}Click 'OK' to clear the fault and continue or 'Cancel' to close the application,OK|Cancel", Environment.NewLine);
            Msg.dialogReply = DialogResult.None;
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowMessage, eMsg);

            do
            {
                System.Threading.Thread.Sleep(50);
            } while (Msg.dialogReply == DialogResult.None);

            if (Msg.dialogReply == DialogResult.Cancel)
            {
                ExitApp();
                inBumperFaultState = InBumperFaultState.UserCancelledWorkflow;
                while (true)
                {
                    Thread.Sleep(50);
                }
            }

            // Clear the Sampler Error and put it back in IDLE..
            inBumperFaultState = InBumperFaultState.UserContinuedWorkflow;
            daltaRaSampler.Instance.ClearCurrentFault();
            daltaRaSampler.Instance.SetUnInit();
            return EnumStateMachine.BUMPER_CONTINUE;
        }

        /// <summary>
        /// Bit values 1, 2, 4, 8, 16, 32 and 64 map to X, Y, Z, F, G, R and P, so a byte of 0x05
        /// sets MovingX and MovingZ and clears the rest.
        /// </summary>
        public void SetMovingMotors(byte bt)
        {
            MovingX = SetMotorMove(bt, 1);
            MovingY = SetMotorMove(bt, 2);
            MovingZ = SetMotorMove(bt, 4);
            MovingF = SetMotorMove(bt, 8);
            MovingG = SetMotorMove(bt, 16);
            MovingR = SetMotorMove(bt, 32);
            MovingP = SetMotorMove(bt, 64);
        }

        private bool SetMotorMove(byte bt, int b)
        {
            if ((bt & b) == b)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reads only the singleton's cached flags, so the answer is as fresh as the last status
        /// reply.
        /// </summary>
        public static bool AnyAxisMoving()
        {
            if (Instance.MovingX) return true;
            if (Instance.MovingY) return true;
            if (Instance.MovingZ) return true;
            if (Instance.MovingF) return true;
            if (Instance.MovingG) return true;
            if (Instance.MovingR) return true;
            if (Instance.MovingP) return true;
            return false;
        }

        #region -- Commands --
        /// <summary>
        /// Switches detection off and then on at sensitivity, and polls "U" back to back until the
        /// tube bit (value 4) appears or maxMSec passes. It returns early, with detection left on,
        /// if the port is closed. In demo mode DemoRackFill decides the result instead. The last
        /// reply is then copied into the cached status fields and pushed to the UI; errors are
        /// logged and rethrown wrapped.
        /// </summary>
        public void TubeDetect(int sensitivity, int maxMSec)
        {
            SamplerResponse response = null;
            try
            {
                // Just to be sure turn off first, skip delay
                SetDetectTube(0);
                // Start Tube Detect
                SetDetectTube(sensitivity);

                System.Diagnostics.Stopwatch sw = new System.Diagnostics.Stopwatch();
                sw.Start();
                if (m_serialPort.IsOpen == false) { return; }
                do
                {
                     response = this.SendCommand("U");

                    // Check to see if tube was detected
                    if ((response.GetIOByte_1() & 4) == 4)
                    {
                        m_tubeDetected = true;
                        Sound.Beep(16000, 75);
                        break;
                    }
                } while (sw.ElapsedMilliseconds < maxMSec);
                sw.Stop();
                sw = null;
                if (Mode.IsDemo)
                {
                    if (DemoRackFill.TubeExists())
                    {
                        m_tubeDetected = true;
                        Sound.Beep(16000, 75);
                    }
                    else
                    {
                        m_tubeDetected = false;
                    }
                }

                // Unlike SetStatusDetails, this does not update the raw I/O byte, the bumper
                // status or the moving flags.
                sm = EnumStateMachine.IDLE;
                sm = response.GetMachineState();
                FailureFault = response.GetFailureFault();

                m_status = Enum.GetName(typeof(EnumStateMachine), sm);
                m_completion = Enum.GetName(typeof(CompletionCode), response.CompletionCode);
                m_fault = Enum.GetName(typeof(EnumFailureFault), FailureFault);
                m_IOByteStr_1 = response.GetIOStr_1();
                m_IOByteStr_2 = response.GetIOStr_2();
                m_motors = response.MotorStatusByte();
                FireGraphicStatusMessage(m_status, m_completion, m_fault, m_IOByteStr_1, m_IOByteStr_2, m_motors);
            }
            catch (Exception ex)
            {
                string compCodeAsStr = "";
                if (response != null) {
                    compCodeAsStr = GetCompletionCodeAsString(response.CompletionCode);
                }
                debugService.WriteDebugInfo("Error while detecting tube. \nCompletionCode:" + compCodeAsStr + " ...\n" + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error while detecting tube"));
            }
        }

        /// <summary>
        /// Demo mode picks 19, 20 or 21 (Random.Next excludes its upper bound) and scales by 0.1.
        /// Otherwise it sends "T,1" and parses field 8 of the reply; the value is also cached in
        /// deckTemperature, and errors are rethrown wrapped.
        /// </summary>
        public float GetDeckTeperature()
        {
            try
            {
                if (Mode.IsDemo)
                {
                    Random rando = new Random();
                    Int32 val = rando.Next(19, 22);
                    Console.WriteLine(string.Format("{0},  {1}", val, val * 0.1));
                    deckTemperature = Convert.ToSingle(val * 0.1);
                }
                else
                {
                    SamplerResponse response = this.SendCommand("T", 1);

                    if (response.Message != null)
                    {
                        string[] msg = response.Message.Split(new Char[] { ',' });
                        deckTemperature = Convert.ToSingle(msg[8]);
                    }
                }
                return deckTemperature;
            }
            catch (Exception ex)
            {
                debugService.WriteDebugInfo("Error Getting Hardware information - Deck Temperature" + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error retrieving Hardware information - Deck Temperature"));
            }
        }

        /// <summary>
        /// Demo mode returns random tenths from 13.9 to 14.2. Otherwise the voltage is zeroed,
        /// "T,0" is sent, field 8 becomes the voltage, and field 10 equal to "1" sets onPower. An
        /// empty or null reply leaves 0 and onPower unchanged.
        /// </summary>
        public float GetBatteryVoltage()
        {
            try
            {
                if (Mode.IsDemo)
                {
                    Random rando = new Random();
                    Int32 val = rando.Next(139, 143);
                    Console.WriteLine(string.Format("{0},  {1}", val, val * 0.1));
                    batteryVoltage = Convert.ToSingle(val * 0.1);
                }
                else
                {
                    batteryVoltage = 0;

                    SamplerResponse response = this.SendCommand("T", 0);

                    if (response != null && response.Message!=null &&  response.Message != string.Empty)
                    {
                        string[] msg = response.Message.Split(new Char[] { ',' });
                        batteryVoltage = Convert.ToSingle(msg[8]);

                        if (msg[10] == "1")
                        {
                            onPower = true;
                        }
                        else
                        {
                            onPower = false;
                        }
                    }


                }
                return batteryVoltage;
            }
            catch (Exception ex)
            {
                debugService.WriteDebugInfo("Error Getting Hardware information - Battery Voltage " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error retrieving Hardware information - Battery Voltage"));
            }
        }

        public  static  PowerType PowerSource
        {
            get {
                return m_powerSource;
            }
            set { m_powerSource = value; }
        }

        /// <summary>
        /// Refreshes status and then returns the static PowerSource value; demo mode returns
        /// DCPower and an exception returns Unknown.
        /// </summary>
        public PowerType GetPowerSource()
        {
            try
            {
                if (Mode.IsDemo)
                {
                    return PowerType.DCPower;
                }
                else
                {
                    GetStatus(false);
                    return PowerSource;

                }
            }
            catch (Exception ex)
            {
                debugService.WriteDebugWarning("Error Getting daltaRa Power Source - " + ex.Message);
                return PowerType.Unknown;
            }
        }

        /// <summary>
        /// Sends "T,port,state" and reports whether the reply was SUCCESS; demo mode returns true
        /// without sending.
        /// </summary>
        public bool GetHardware(int IO_Port, int state)
        {
            if (Mode.IsDemo)
            {
                return true;
            }
            return (this.SendCommand(string.Format("{0},{1},{2}", "T", IO_Port, state)).CompletionCode == CompletionCode.SUCCESS);
        }

        public String GetHardware(EnumHardware hardware)
        {
            return GetHardware((int)hardware);
        }

        /// <summary>
        /// Sends a bare "T" and returns field hardware_IO_port of the comma-split reply, or the
        /// whole reply for All (13). Null comes back when the reply has no message or anything
        /// throws, including an index past the last field. The field is printed only when the reply
        /// has exactly 13 fields and console output is on.
        /// </summary>
        public String GetHardware(int hardware_IO_port)
        {
            SamplerResponse response = null;

            try
            {
                response = this.SendCommand("T");


                if (response.Message != null)
                {
                    // if its for All.. return the whole string
                    if (hardware_IO_port == (int)(daltaRaSampler.EnumHardware.All))
                    {
                        return response.Message;
                    }

                    string[] msg = response.Message.Split(new Char[] { ',' });
                   
                    if (msg.Count() == (int) EnumHardware.All && CommonSettings.Write_To_Console) {
                        Console.WriteLine(msg[hardware_IO_port]);
                    }
                    return msg[hardware_IO_port];

                }
                return null;
            }
            catch (Exception ex)
            {
                debugService.WriteDebugWarning("Error Getting Hardware information. RESP_CODE:" + ((response == null) ? "resp=NULL" : GetCompletionCodeAsString(response.CompletionCode)) + " ...\n" + ex.Message);
                return null;
            }

        }

        #region -- IOIN_Status

        /// <summary>
        /// Compares the field text with the decimal form of state, so a field of "1" matches state
        /// 1 but "1.0" does not, and a null field does not match.
        /// </summary>
        public bool IO_In_Status(EnumHardware IO, int state)
        {            
            return GetHardware((int)IO) == state.ToString();
        }

        public bool IO_In_Status(int IO, int state)
        {
            return GetHardware(IO) == state.ToString();
        }
        #endregion

        /// <summary>
        /// Set to true to enable Simulation Mode on SP.  Do not use report mode command.
        /// </summary>
        /// <param name="status"></param>
        /// <returns></returns>
        public bool SimulationMode(bool status)
        {
            // "y,1" or "y,0" goes through the string overload, so a failed reply yields false
            // rather than a disconnect and an exception.
            string realState = "0";
            if (status)
            {
                realState = "1";
            }
            SamplerResponse response = this.SendCommand("y", realState);
            if (response.CompletionCode != CompletionCode.SUCCESS)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Demo mode sends the configured CommonSettings.SimulationMode; otherwise simulation is
        /// switched off, and any failure is rethrown with a reconnect hint.
        /// </summary>
        public void SetSimulationModeBasedOnDemoMode()
        {
            if (Mode.IsDemo)
            {
                SimulationMode(CommonSettings.SimulationMode);
            }
            else
            {
                try
                {
                    SimulationMode(false);
                }
                catch (Exception)
                {
                    throw new Exception("Possible Comms error. Try reconnecting to daltaRa. If problem persists restart software.");
                }
            }
        }

        public void ShutDown()
        {
            this.SendCommand("l");
        }

        /// <summary>
        /// "R,motor,1" enables the motor and "R,motor,0" disables it; false when the reply is not
        /// SUCCESS.
        /// </summary>
        public bool MotorEnable(int motor, bool status)
        {
            string realState = "0";
            if (status)
            {
                realState = "1";
            }
            SamplerResponse response = this.SendCommand("R", string.Format("{0},{1}", motor, realState));
            if (response.CompletionCode != CompletionCode.SUCCESS)
            {
                return false;
            }
            return true;
        }

       

        /// <summary>
        /// Gives a readable name for each known completion code and a fixed placeholder for any
        /// other value; the log and error messages use it.
        /// </summary>
        public string GetCompletionCodeAsString(CompletionCode code)
        {
            switch ((CompletionCode)code)
            {
                case CompletionCode.SUCCESS:
                    return "SUCCESS";
                case CompletionCode.INVALID_COMMAND:
                    return "INVALID_COMMAND";
                case CompletionCode.INVALID_STATE:
                    return "INVALID_STATE";
                case CompletionCode.RANGE_ERROR:
                    return "RANGE_ERROR";
                case CompletionCode.NEGATIVE_Y_ERROR:
                    return "NEGATIVE_Y_ERROR";
                case CompletionCode.COMMS_SYNC:
                    return "COMMS_SYNC";
                case CompletionCode.TIMED_OUT:
                    return "TIMED_OUT";
                case CompletionCode.SOM_ERROR:
                    return "SOM_ERROR";
                case CompletionCode.EOM_ERROR:
                    return "EOM_ERROR";
                case CompletionCode.FAILED:
                    return "FAILED";
                case CompletionCode.NULL:
                    return "NULL";
                case CompletionCode.PLUNGERFAULT:
                    return "PLUNGERFAULT";
                case CompletionCode.NOBUMP:
                    return "NOBUMP";
                case CompletionCode.UNDEFINED:
                    return "UNDEFINED";
                case CompletionCode.SAMPLER_ERROR:
                    return "SAMPLER_ERROR";
                case CompletionCode.CANCELLED:
                    return "CANCELLED";
                case CompletionCode.NO_ACTIVE_TOOL:
                    return "NO_ACTIVE_TOOL";
                case CompletionCode.NOT_IMPLEMENTED:
                    return "NOT_IMPLEMENTED";
                case CompletionCode.RESPONSE_LENGTH:
                    return "RESPONSE_LENGTH";
                case CompletionCode.TIMEOUT:
                    return "TIMEOUT";
                case CompletionCode.EMPTY_RESPONSE:
                    return "EMPTY_RESPONSE";
                case CompletionCode.VALIDATION_ERROR:
                    return "VALIDATION_ERROR";
                default:
                    return  "UNKNOWN__NO_KNOWN_AccData.COMPLETION_CODE";
            }
        }

        /// <summary>
        /// Enables or disables motor 3 through "R,3,state"; a failed or null reply is only logged.
        /// </summary>
        public void FootRotateEnable(bool status)
        {
            string realState = "0";
            if (status)
            {
                realState = "1";
            }
            SamplerResponse response = this.SendCommand("R", string.Format("3,{0}", realState));
            if (response != null)
            {
                if (response.CompletionCode != CompletionCode.SUCCESS)
                {
                    debugService.WriteDebugInfo(string.Format("Failure: FootRotateEnable() -> SendCommand() -> MOTOR_ENABLE returned response code was: {0}.", GetCompletionCodeAsString(response.CompletionCode)));
                }
            }
            else
            {
                debugService.WriteDebugInfo("Failure: FootRotateEnable() -> SendCommand() -> MOTOR_ENABLE 'response' var was null.");
            }

        }

        /// <summary>
        /// Sends "Q,1" or "Q,0"; false when the reply is not SUCCESS.
        /// </summary>
        public bool BarcodeEnable(bool status)
        {
            string realState = "0";
            if (status)
            {
                realState = "1";
            }
            SamplerResponse response = this.SendCommand("Q", realState);
            if (response.CompletionCode != CompletionCode.SUCCESS)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns an empty string when there is no port object or anything throws. whichPCB 0
        /// reads both boards, while 1 and 2 read one board each through "S,1" and "S,2". Board 1
        /// takes the first comma field and board 2 the second. The FirmwareVersion setting is
        /// always saved as "first:second", keeping the stored half for the board not read.
        /// </summary>
        public string GetVersionNumber(int whichPCB = 1)
        {
            if (m_serialPort == null)
            {
                return string.Empty;
            }
           
            try
            {
                string executionNumber = string.Empty;
                string electronicNumber = string.Empty;
                string retVersion = string.Empty;

                DbSetting firmwareDb;

                SamplerResponse resp = null;

                if (whichPCB == 0 || whichPCB == 1)
                {
                    resp = this.SendConnect_Command(string.Format("S,{0}", 1), false, 2);

                    if (resp == null)
                    {
                        return string.Empty;
                    }
                    else
                    {
                        if (resp.CompletionCode == CompletionCode.SUCCESS)
                        {
                            if (resp.Message.Contains(','))
                            {
                                executionNumber = MyString.GetSplit(0, resp.Message, ",");
                            }
                            else
                            {
                                executionNumber = resp.Message;
                            }
                        }
                    }
                }


                if (whichPCB == 0 || whichPCB == 2)
                {
                    resp = this.SendConnect_Command(string.Format("S,{0}", 2), false, 2);
                    if (resp.CompletionCode == CompletionCode.SUCCESS)
                    {
                        if (resp.Message.Contains(','))
                        {
                            electronicNumber = MyString.GetSplit(1, resp.Message, ",");
                        }
                        else
                        {
                            electronicNumber = resp.Message;
                        }
                    }
                }

                firmwareDb = SysData.UofW.Settings.GetSingle("FirmwareVersion");

                var firmwareDbExecutionVersion = "";
                var firmwareDbElectronicsVersion = "";

                // With board 1 answering "157,x" and "150:22" stored, the method returns "157" and
                // saves "157:22".
                if (firmwareDb.Value.Contains(":"))
                {
                    firmwareDbExecutionVersion = MyString.GetSplit(0, firmwareDb.Value, ":");
                    firmwareDbElectronicsVersion = MyString.GetSplit(1, firmwareDb.Value, ":");

                }
                else
                {
                    firmwareDbExecutionVersion = firmwareDb.Value;
                }

                string _firmwareVersion = "";

                if (whichPCB == 0)
                {
                    retVersion = string.Format("{0}:{1}", executionNumber, electronicNumber);
                    _firmwareVersion = retVersion;
                }
                else if (whichPCB == 1)
                {
                    retVersion = executionNumber;
                    _firmwareVersion = string.Format("{0}:{1}", executionNumber, firmwareDbElectronicsVersion);
                }
                else if (whichPCB == 2)
                {
                    retVersion = electronicNumber;
                    _firmwareVersion = string.Format("{0}:{1}", firmwareDbExecutionVersion, electronicNumber);
                }

                firmwareDb.Value = _firmwareVersion;
                SysData.UofW.Settings.SaveChanges();
                firmwareDb = null;

                return retVersion;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Last mode passed to SetFootMode while connected, whether or not the controller accepted
        /// it.
        /// </summary>
        public FootMoveMode FootMode
        {
            get { return m_footMode; }
        }

        /// <summary>
        /// Sends (int)setting with "i", so Feet goes out as "i,2", and caches setting even when the
        /// reply is not SUCCESS. Returns FAILED without sending when disconnected.
        /// </summary>
        public CompletionCode SetFootMode(FootMoveMode setting)
        {
            if (IsConnected)
            {
                SamplerResponse response = this.SendCommand("i", string.Format("{0}", (int)setting));
                m_footMode = setting;
                CommandLogsService.AddCommandLogEvent("FOOTMODE", "", string.Format("Foot Mode Set to: {0}", m_footMode.ToString()), "");
                return response.CompletionCode;
            }
            return CompletionCode.FAILED;
        }

        /// <summary>
        /// A detectTime of 0 also clears the tube latch, and the UI status refresh is fired with no
        /// payload.
        /// </summary>
        public void SetDetectTube(Single detectTime)
        {
            this.SendCommand("u", detectTime);
            if (detectTime == 0)
            {
                m_tubeDetected = false;
            }
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowStatus, null);
        }

        /// <summary>
        /// Sends "Z,hardwareID,action"; an exception during the send is logged with the reply code
        /// and rethrown wrapped.
        /// </summary>
        public bool SetHardware(int hardwareID, int action)
        {
          
            SamplerResponse response = null;
            try
            {
                response = this.SendCommand("Z", hardwareID, action);
                if (response.CompletionCode != CompletionCode.SUCCESS)
                {
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                debugService.WriteDebugInfo("Error Setting Hardware information. COMP_CODE:" + ((response == null) ? "resp=NULL" : GetCompletionCodeAsString(response.CompletionCode)) + " ...\n" + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error Setting Hardware information"));
            }
        }

        /// <summary>
        /// DetectingTubeHeight makes every GetStatus poll during this call act as a detection poll.
        /// TubeDetect(100, 300) arms detection and polls for up to 300 ms, then "s" sends the
        /// target height, the converted fast and slow speeds and the pre-collision position. The
        /// flag is cleared in finally even when a step throws.
        /// </summary>
        public SamplerResponse GetTubeHeight(float targetHeight, float fastSpeed, float slowSpeed, float preCollisionPos)
        {
            // make sure tube detect is active
            try
            {
                this.DetectingTubeHeight = true;
                TubeDetect(100, 300);

                return this.SendCommand("s", targetHeight, Speed.SetSpeed(fastSpeed), Speed.SetSpeed(slowSpeed), preCollisionPos);

            }
            finally
            {
                this.DetectingTubeHeight = false;
            }
        }

        /// <summary>
        /// Returns the static tube latch, which holds until SetDetectTube(0) or a demo miss clears
        /// it.
        /// </summary>
        public bool ObjDetected()
        {
            return m_tubeDetected;
           
        }

        /// <summary>
        /// Does nothing while disconnected. True sends "j,1" and false sends "j,0"; each SUCCESS
        /// adds one XCH usage count and tells the UI the new state.
        /// </summary>
        public void OpenCoupling(bool status)
        {
            if (IsConnected == false)
            {
                return;
            }
            SamplerResponse response = null;
            try
            {
                if (status)
                {
                    response = this.SendCommand("j", 1);
                    if (response.CompletionCode == CompletionCode.SUCCESS)
                    {
                        Usage.Instance.AddValue(Usage.Data.XCH, 1);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.OpenClose, "1");
                    }
                    et.eSleep(500);
                }
                else
                {
                    response = this.SendCommand("j", 0);
                    if (response.CompletionCode == CompletionCode.SUCCESS)
                    {
                        Usage.Instance.AddValue(Usage.Data.XCH, 1);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.OpenClose, "0");
                    }
                }
                CompletionCode _code = response.CompletionCode;
            }
            catch (Exception ex)
            {
                debugService.WriteDebugInfo("Error Opening/Closing coupling COMP_CODE:" + ((response == null) ? "resp=NULL" : GetCompletionCodeAsString(response.CompletionCode)) + " ...\n" + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error Opening/Closing coupling"));
            }

        }

        #endregion

        #region -- Position --
        /// <summary>
        /// Casts the number straight to AxisInit, so 6 means P and 0 means All, with calibration
        /// mode off.
        /// </summary>
        public bool Initialize(int axis, bool waitForCompletion = true)
        {
            return Initialize((AxisInit)axis, waitForCompletion, false);
        }

        /// <summary>
        /// Demo mode, or AxisInit.Demo, skips homing: fault checking is switched on, the current
        /// position is resent through SecretSquirrel, and positions are refreshed. Otherwise
        /// InitializeCommand does the work and the value at EEPROM address 438 is recorded in the
        /// audit trail. The bumper-while-waiting exception is rethrown unchanged so callers can
        /// match its message, and other exceptions are wrapped. In finally the elapsed time is
        /// compared with the INIT minus CALIB estimate.
        /// </summary>
        public bool Initialize(AxisInit axis = AxisInit.All, bool waitForCompletion = true, bool areCalibrating = false)
        {

            WF_RUN_TIME.eStopWatch wf_stpw = new WF_RUN_TIME.eStopWatch("Initialize()");
            wf_stpw.Start();

            try
            {
                if (Mode.IsDemo  || axis == AxisInit.Demo)
                {
                    FaultChecking(true);
                    this.SecretSquirrel();
                    GetPosition(false);
                    Reset_SetPositions();
                    return true;
                }
                else
                {
                    Boolean _retVal = true;

                    _retVal = InitializeCommand(axis, waitForCompletion, areCalibrating);

                    m_doingInit = false;

                    var initVal = this.ReadEEPROM_asFloat(438);

                    new AuditTrailsService().AddAuditEvent("Init Data", EnumAuditEventLabel.INIT_DATA.ToString(), new Object[] { initVal });
                    return _retVal;
                }
            }
            catch (Exception ex)
            {
                if (ex.Message == AppGlobals.BUMPER_WHILE_WAIT_FOR_DONE)
                {
                    throw ex;
                }
                else
                {
                    debugService.WriteDebugInfo("Error Initialising" + ex.Message);
                    throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error Initialising"));
                }
            }
            finally
            {

                double elapsedTime = wf_stpw.ForceStopInternal();

                wf_stpw.Stop(wf_stpw.Make_RealVsEstimate_ComparisonString("Initialize() in Sampler.cs", (double)(WF_RUN_TIME.GetProcessTime(EnumWFRunTime.TIMETOCOMPLETEINIT) - WF_RUN_TIME.GetProcessTime(EnumWFRunTime.TIMETOCOMPLETECALIB)), (double) elapsedTime), 0);


            }
        }

        /// <summary>
        /// Sets m_doingInit and fault-checking level 1 first. For WashPump it runs the pumps with a
        /// 15/17/15 s timer and returns. For All it runs the pumps, sends "A,7,flag" with flag 0
        /// when calibrating and 1 otherwise, and waits through WaitForInitCompletion. Main, PDrive,
        /// X or Y, and the other axes send "A", "B", "A,n" or "B,n" with n the AxisInit value, then
        /// wait up to 60 s.
        /// </summary>
        public bool InitializeCommand(AxisInit axis, bool waitForCompletion, bool areCalibrating = false)
        {
            SamplerResponse response = null;
            CompletionCode ret = CompletionCode.FAILED;
            m_doingInit = true;
            FaultChecking(1);

            try
            {
                if (axis == AxisInit.WashPump)
                {
                    this.WashPump(null);
                    this.WashPumpTimer(15000, 17000, 15000);
                    return true;
                }
                else if (axis == AxisInit.All)
                {
                    this.WashPump(null);
                    this.WashPumpTimer(15000, 17000, 15000);

                    short singleAxisCalibration = (short)(areCalibrating ? 0 : 1);
                    response = this.SendCommand("A", 7, singleAxisCalibration);

                    if (response.CompletionCode != CompletionCode.SUCCESS)
                    {
                        m_doingInit = false;
                        return false;
                    }

                    if (waitForCompletion && !WaitForInitCompletion())
                    {
                        return false;
                    }
                    ret = CompletionCode.SUCCESS;
                }
                else
                {
                    if (axis == AxisInit.Main)
                    {
                        response = this.SendCommand("A");
                    }
                    else if (axis == AxisInit.PDrive)
                    {
                        response = this.SendCommand("B");
                    }
                    else if (axis == AxisInit.X || axis == AxisInit.Y)
                    {
                        response = this.SendCommand(string.Format("{0},{1}", "A", Convert.ToInt16(axis)));
                    }
                    else
                    {
                        response = this.SendCommand(string.Format("{0},{1}", "B", Convert.ToInt16(axis)));
                    }

                    if (response.CompletionCode != CompletionCode.SUCCESS)
                    {
                        return false;
                    }

                    ret = WaitForDone(60, enumStatusDetection.None);
                }

                CommandLogsService.AddCommandLogEvent("INITIALISE", "", ret.ToString(), "");
                return (ret == CompletionCode.SUCCESS);
            }
            catch (Exception ex)
            {
                if (ex.Message == AppGlobals.BUMPER_WHILE_WAIT_FOR_DONE)
                {
                    throw ex;
                }
                else
                {
                    debugService.WriteDebugInfo("Error Initialising. COMP_CODE:" + ((response == null) ? "resp=NULL" : GetCompletionCodeAsString(response.CompletionCode)) + " ...\n" + ex.Message);
                    throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error Initialising"));
                }
            }
            finally
            {
                // Sends inlet, drain and tray at 0 on every path. With inlet 0 the peristaltic
                // speed is 0 too, and the zero speeds book each pump's elapsed seconds into usage.
                WashPump(null, 0, 0, 0);
            }
        }

        /// <summary>
        /// Waits up to 60 s for IDLE. On success it refreshes positions, marks init in progress
        /// again and sends the "G" command; a failed "G" only beeps and the result is still true.
        /// </summary>
        public bool WaitForInitCompletion()
        {
            if (WaitForDone(60, enumStatusDetection.None) != CompletionCode.SUCCESS)
            {
                return false;
            }

            Reset_SetPositions();
            m_doingInit = true;
            string cmd = String.Format("{0},{1},{2},{3},{4},{5},{6},{7}", "G", "100", "100", "100", "50", "50", "90", "30"); // move-to-center command... 
            SamplerResponse response = this.SendCommand(cmd);

            if (response.CompletionCode != CompletionCode.SUCCESS)
            {
                Sound.Beep(16000, 75);
            }
            return true;
        }

        /// <summary>
        /// Used to initiate the plunger and set the PlungerHomePos based on the initialised position of the plunger
        /// PlungerHomePos is then used to detect overfills
        /// </summary>
        /// <returns></returns>
        public bool InitialisePlunger()
        {
            // Any exception from the P initialise or from HomePlunger is swallowed and reported as
            // false.
            try
            {
                this.Initialize(AxisInit.P);

                var backSteps = SysData.UofW.Settings.GetSingle("PlungerInit_BackSteps").SingleValue;
                this.HomePlunger(5, backSteps, 0);    // Delegate home p to just backsteps from the initialised position...
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Polls status and then reads the cached sm field rather than the returned value, so a
        /// reentrant poll that returned BUSY still answers from the last known state.
        /// UNINITIALISED, PARTIAL_INIT or any exception mean false.
        /// </summary>
        public bool IsInitialized
        {
            get
            {
                try
                {
                    GetStatus();
                    if (sm == EnumStateMachine.UNINITIALISED || sm == EnumStateMachine.PARTIAL_INIT)
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
                catch
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Sends "m,0" and polls again so sm reflects the new state.
        /// </summary>
        public void SetUnInit()
        {
            this.SendCommand("m", 0);
            GetStatus();
        }

        public bool IsIdle()
        {
            GetStatus();
            if (sm == EnumStateMachine.IDLE)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Acts only when initialised. It refreshes positions without a UI message, then sets
        /// Calibration.Instance.ApplyCalibration to true and restores the saved value, so the flag
        /// ends where it began.
        /// </summary>
        public void Reset_SetPositions()
        {
            if (IsInitialized)
            {
                GetPosition(false);
                bool _hold = Calibration.Instance.ApplyCalibration;
                Calibration.Instance.ApplyCalibration = true;
                Calibration.Instance.ApplyCalibration = _hold;
               
            }
        }

        /// <summary>
        /// Sends "m,1" and waits for UNINITIALISED; unlock_wait_timeout becomes WaitForDone's
        /// timeOut, which is compared with elapsed seconds. On success the EEPROM lock flag is
        /// cleared and RFID switched on; otherwise, or on any error, a wrapped exception is thrown.
        /// </summary>
        public bool UnLockSystem()
        {
            int unlock_wait_timeout = 30000;

            WF_RUN_TIME.eStopWatch wf_stpw = new WF_RUN_TIME.eStopWatch("UnLockSystem()", true);
            wf_stpw.Start();

            SamplerResponse response = null;
            try
            {
                CommandLogsService.AddCommandLogEvent("UNPARK", "", "Unlocking.........", "");
                response = this.SendCommand("m", 1);

                if (WaitForDone(EnumStateMachine.UNINITIALISED, unlock_wait_timeout, enumStatusDetection.None) == CompletionCode.SUCCESS)
                {
                    GetStatus(); // Get the current status to update the sm to UNINT
                    Sys_Locked_Write(false);
                    RFID.Instance.TurnRFID_On();
                    CommandLogsService.AddCommandLogEvent("UNPARK", "", "Unlocked.........", "");
                    return true;
                }
                else
                {
                    throw new Exception("[SAMPLER:]Failed to un-lock the system");
                }
            }
            catch (Exception ex)
            {
                debugService.WriteDebugInfo("Error unlocking systemCOMP_CODE:" + ((response == null) ? "resp=NULL" : GetCompletionCodeAsString(response.CompletionCode)) + " ...\n" + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error unlocking system"));
            }
            finally
            {
                wf_stpw.Manage_RealVsEstimate_Comparison("UnLockSystem() in Sampler.cs", EnumWFRunTime.TIMETOCOMPLETECALIB);
            }
        }
        #endregion



        #region -- Processor EEPROM storage and access --

        /// <summary>
        /// Reads EEPROM address 19 as a rounded integer string; DoWorkstationLockCheck compares it
        /// with the stored WorkstationLock_Password.
        /// </summary>
        public string SysPassword()
        {
            return ReadEEPROM_asWord(19);
        }

        /// <summary>
        /// A reply that is not a non-negative integer is reported as DALTARA_VR instead of a
        /// serial number.
        /// </summary>
        public String GetInstrumentSerialNumber()
        {
            // Sends "S,3" and caches the first value in m_instrumentSerialNo. A null response
            // keeps the previous cached serial, so the answer may come from an earlier call.
            try
            {
                string com = string.Format("{0},{1}", "S", 3);
                SamplerResponse response = SendCommand(com);

                if (response != null)
                {
                    m_instrumentSerialNo = response.Values[0];
                }

                int outInt = 0;
                if (!Int32.TryParse(m_instrumentSerialNo, out outInt) || outInt < 0)
                {
                    return DALTARA_VR;
                }
                return m_instrumentSerialNo;

                
            }
            catch (Exception ex)
            {
                throw new Exception(ExceptionHandler.AddException(ex.Message, "Error while trying to read the daltaRa Serial Number."));
            }
        }


        /// <summary>
        /// Writes the value to EEPROM address 18 and checks it by reading it back.
        /// </summary>
        public bool WriteSysSerialNo(Single value)
        {
            return this.WriteEEPROM(18, value);
        }

        /// <summary>
        /// Address 203 holds the abnormal bumper count that RecoverBumperAfterAbnormalBumperTrigger
        /// increments and compares with the setting.
        /// </summary>
        public bool WriteAbnormalBumperTriggerCount(Single value)
        {
            return this.WriteEEPROM(203, value);
        }


        /// <summary>
        /// Writes with "W,1,address,value" in the invariant culture, so the decimal separator is a
        /// point, then reads the address back and succeeds only on exact float equality. Writing
        /// 1.5 to address 20 sends "W,1,20,1.5".
        /// </summary>
        public bool WriteEEPROM(int eAddress, Single value)
        {
            string realvalue = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", 1, eAddress, value);
            this.SendCommand("W", realvalue);

            // Read the value back to ensure it has been written correctly
            if (ReadEEPROM_asFloat(eAddress) == value)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Integer form, formatted without a culture argument; it succeeds when the rounded
        /// read-back equals value.
        /// </summary>
        public bool WriteEEPROMAsInt(int eAddress, Int32 value)
        {
            string realvalue = string.Format("{0},{1},{2}", 1, eAddress, value);
            this.SendCommand("W", realvalue);
            if (ReadEEPROM_asInt(eAddress) == value)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reads and returns a storage value from the Processor EEPROM
        /// </summary>
        /// <param name="eAddress">The EEPROM storage value to retrieve.</param>
        /// <returns>The value requested</returns>
        public Single ReadEEPROM_asFloat(int eAddress)
        {

            // Sends "W,0,address" and parses the first reply value. A null response or an
            // unparsable value yields 0, so a stored 0 cannot be told apart from a failed read.
            string value = string.Format("{0},{1}", 0, eAddress);
            SamplerResponse response = this.SendCommand("W", value);

            Single retFloat = 0;
            if (response == null)
            {
                return retFloat;
            }

            try
            {
                retFloat = Convert.ToSingle(response.Values[0]);
            }
            catch
            {
                return retFloat;
            }

            return retFloat;
        }

        /// <summary>
        /// Reads and returns an INT storage value from the Processor EEPROM
        /// </summary>
        /// <param name="eAddress">The EEPROM storage value to retrieve.</param>
        /// <returns>The value requested</returns>
        public Int32 ReadEEPROM_asInt(int eAddress)
        {
            // Convert.ToInt32 rounds to the nearest integer with ties to even, so 2.5 becomes 2
            // and 3.5 becomes 4; a failed read gives 0.
            return Convert.ToInt32(ReadEEPROM_asFloat(eAddress));
        }

        /// <summary>
        /// Reads and returns a storage value from the Processor EEPROM as string
        /// </summary>
        /// <param name="eAddress">The EEPROM storage value to retrieve.</param>
        /// <returns>The value requested</returns>
        public string ReadEEPROM_asString(int eAddress)
        {
            // Returns the first reply value as text, without parsing.
            string value = string.Format("{0},{1}", 0, eAddress);
            return this.SendCommand("W", value).Values[0];
        }

        public string ReadEEPROM_asWord(int eAddress)
        {
            // Formats the rounded integer with no decimals, so 1234.0 reads as "1234".
            return ReadEEPROM_asInt(eAddress).ToString("0");
        }

        #endregion

        #region -- LED --

        /// <summary>
        /// A flashRate of -1 becomes 800. Each colour maps to fixed red, green and blue levels on a
        /// 0 to 10 scale sent through RGB, Stored sends -1000 for all three, and a colour without a
        /// case sends nothing.
        /// </summary>
        public void LEDColor(SamplerData.LEDColors LEDcolor, int flashRate = 0)
        {

            int _frate = flashRate;

            if (_frate == -1)
            {
                _frate = 800;
            }

            switch (LEDcolor)
            {
                case SamplerData.LEDColors.White:
                    {
                        RGB(1, 6, 6, _frate);
                        break;
                    }
                case SamplerData.LEDColors.Yellow:
                    {
                        RGB(10, 5, 1, _frate);
                        break;
                    }
                case SamplerData.LEDColors.Purple:
                    {
                        RGB(4, 0, 5, _frate);
                        break;
                    }
                case SamplerData.LEDColors.Green:
                    {
                        RGB(2, 10, 0, _frate);
                        break;
                    }
                case SamplerData.LEDColors.Orange:
                    {
                        RGB(10, 1, 0, _frate);
                        break;
                    }
                case SamplerData.LEDColors.Red:
                    {
                        RGB(10, 0, 0, _frate);
                        break;
                    }
                case SamplerData.LEDColors.Off:
                    {
                        RGB(0, 0, 0, _frate);
                        break;
                    }
                case SamplerData.LEDColors.Stored:
                    {
                        RGB(-1000, -1000, -1000, _frate);
                        break;
                    }
            }
        }

        /// <summary>
        /// Caps each level at 10 but leaves values below 0 untouched, which lets the -1000 of
        /// LEDColors.Stored through; the result goes out as "E,r,g,b,flash".
        /// </summary>
        public void RGB(int r, int g, int b, int flash)
        {
            if (r > 10)
            {
                r = 10;
            }
            if (g > 10)
            {
                g = 10;
            }
            if (b > 10)
            {
                b = 10;
            }
            string value = string.Format("{0},{1},{2},{3}", r, g, b, flash);
            this.SendCommand("E", value);
        }
        #endregion

        #region -- Wait for --

        /// <summary>
        /// Refreshes positions with a UI message, replaces each -1000 argument with that axis's
        /// current mm value, and sends all seven with "r"; the demo path of Initialize calls it
        /// with no arguments, which resends the current position.
        /// </summary>
        public CompletionCode SecretSquirrel(float X = -1000, float Y = -1000, float Z = -1000, float F = -1000, float G = -1000, float R = -1000, float P = -1000)
        {
            Instance.GetPosition(true);

            if (X == -1000) X = mm_X;
            if (Y == -1000) Y = mm_Y;
            if (Z == -1000) Z = mm_Z;
            if (F == -1000) F = mm_F;
            if (G == -1000) G = mm_G;
            if (R == -1000) R = mm_R;
            if (P == -1000) P = mm_P;

            return this.SendCommand("r", X, Y, Z, F, G, R, P).CompletionCode;
        }

        /// <summary>
        /// Demo mode fixes PlungerHomePos, sends "L,1,70,50", waits up to 3 s for IDLE and
        /// refreshes positions. Otherwise "e,speed,backSteps,hometype" is sent and any state is
        /// awaited for up to 90 s before positions are refreshed. Only a FAILED wait is returned as
        /// such; success or a timeout return the send's SUCCESS code.
        /// </summary>
        public CompletionCode HomePlunger(float speed, float backSteps, int hometype)
        {
            SamplerResponse response = null;
            try
            {

                if (Mode.IsDemo)
                {
                    this.PlungerHomePos = 13780f;
                    response = this.SendCommand("L", string.Format("{0},{1},{2}", 1, 70, 50));

                    if (response.CompletionCode != CompletionCode.SUCCESS)
                    {
                        return response.CompletionCode;
                    }
                    WaitForCompletion(3000);
                    GetPosition(true);
                    return CompletionCode.SUCCESS;
                }

                response = this.SendCommand("e", speed, backSteps, hometype);


                if (response.CompletionCode != CompletionCode.SUCCESS)
                {
                    return response.CompletionCode;
                }

                CompletionCode ret = WaitForDone(EnumStateMachine.ANY, 90, enumStatusDetection.None);
                
                GetPosition(true);
                Sound.Beep(16000, 75);

                return (ret == CompletionCode.FAILED) ? ret : (response.CompletionCode);

            }
            catch (Exception ex)
            {
                debugService.WriteDebugInfo("Error homing plunger. COMP_CODE:" + ((response == null) ? "resp=NULL" : GetCompletionCodeAsString(response.CompletionCode)) + " ...\n" + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:]Error homing plunger"));
            }

        }
        #endregion

        /// <summary>
        /// Status ("U") and position ("Y") polls keep the previously recorded command, so
        /// m_currentCommand still names the last real command while polling goes on.
        /// </summary>
        private string SetCurrentCommand(string cmdid)
        {
            if (cmdid == "U" || cmdid == "Y")  // U = getStatus || Y = getPos...
            {
                return m_currentCommand;  // Don't alter the current command for general comms
            }
            return cmdid;
        }

        /// <summary>
        /// Formats "cmd,param1,param2" and sends it with the third argument true. Unlike the params
        /// overload, a non-SUCCESS reply is handed back to the caller rather than thrown.
        /// </summary>
        private SamplerResponse SendCommand(string cmdid, float param1, string param2, bool addToQueue = true)
        {
            string str = string.Format("{0},{1},{2}", cmdid, param1, param2);
            return SendCommand_Command(str, addToQueue, true);
        }

        /// <summary>
        /// Formats "cmd,param1"; like the overload above, it returns a failed reply instead of
        /// throwing.
        /// </summary>
        private SamplerResponse SendCommand(string cmdid, string param1, bool addToQueue = true)
        {
            string str = string.Format("{0},{1}", cmdid, param1);
            return SendCommand_Command(str, addToQueue, true);
        }

        /// <summary>
        /// This method is used for sending a command to the SampleProcessor where the command can contain many parameters.
        /// </summary>
        /// <param name="cmdid"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        private SamplerResponse SendCommand(string cmdid, params float[] args)
        {
            // Records the command id, joins the arguments as "cmd,a,b,..." in the current culture,
            // and sends. A non-null reply other than SUCCESS disconnects the link, except for
            // abort "C", and throws "Comms not responding", so callers of this overload see only
            // SUCCESS or null. For example, ("e", 5, 20, 0) sends "e,5,20,0".
            m_currentCommand = SetCurrentCommand(cmdid);
            StringBuilder strSb = new StringBuilder();
            strSb.AppendFormat("{0}", cmdid);

            for (int i = 0; i < args.Length; i++)
            {
                strSb.Append(",");
                strSb.AppendFormat("{0}", args[i]);
            }

            SamplerResponse retResp = null;
            retResp = SendCommand_Command(strSb.ToString());

            if (retResp != null && retResp.CompletionCode != CompletionCode.SUCCESS)
            {
                if (cmdid != "C")
                {
                    this.DisConnect(true, false);
                }
                debugService.WriteDebugInfo(string.Format("Comms not responding - RET_CODE:{0}", (retResp == null) ? "resp=NULL" : GetCompletionCodeAsString(retResp.CompletionCode)));
                throw new Exception(string.Format("[SAMPLER:]Comms not responding - RET_CODE:{0}", (retResp == null) ? "resp=NULL" : GetCompletionCodeAsString(retResp.CompletionCode)));
            }
            else
            {
                return retResp;
            }
        }

        /// <summary>
        /// Returns the difference between Front and Rear (Back) feet.  Use this instead of 
        /// subtracting F - R as this will return a positive if the feet are apart.
        /// Only use this when you are detecting the difference with the bottom of the feet
        /// </summary>
        /// <returns></returns>
        public float FeetSeparation()
        {
            // Refreshes positions without a UI message and returns the uncalibrated mm_F - mm_G.
            GetPosition(false);  // Get the current position first;
            // no need of calibration at this point...
            return (mm_F - mm_G);
        }

        /// <summary>
        /// Delay is in seconds
        /// </summary>
        /// <param name="hardwareID"></param>
        /// <param name="value"></param>
        /// <param name="delay_sec"></param>
        public void TimedSwitch(int hardwareID, bool value, int delay_sec)
        {
            // Converts seconds to milliseconds and sends "o,id,1" or "o,id,0" with the delay, so
            // (4, true, 2) sends "o,4,1,2000".
            string str = null;
            if (value)
            {
                str = string.Format("{0},{1},{2},{3}", "o", hardwareID, 1, delay_sec * 1000);
            }
            else
            {
                str = string.Format("{0},{1},{2},{3}", "o", hardwareID, 0, delay_sec * 1000);
            }
            SendCommand(str);
        }
        /// <summary>
        /// Delay is in milliseconds
        /// </summary>
        /// <param name="hardwareID"></param>
        /// <param name="value"></param>
        /// <param name="delay_msec"></param>
        public void TimedSwitch(int hardwareID, int value, int delay_msec)
        {
            // Passes value and the millisecond delay through unchanged, so (4, 0, 500) sends
            // "o,4,0,500".
            SendCommand(string.Format("{0},{1},{2},{3}", "o", hardwareID, value, delay_msec));
        }


        /// <summary>
        /// Maps true to 1 and false to 0 and discards the success result of SetHardware.
        /// </summary>
        public void SetHardware(int hardwareID, bool value)
        {
            int _val = 0;
            if (value)
            {
                _val = 1;
            }
            this.SetHardware(hardwareID, _val);
        }

        public void SetVPrepMode(int mode)
        {
        }


        /// <summary>
        /// Sends "b,timeMSec" through the throwing params overload.
        /// </summary>
        public void SoundBuzzer(int timeMSec)
        {
            this.SendCommand("b", timeMSec);
        }

        /// <summary>
        /// Waits for IDLE through WaitForState_Controller, which picks the polling method from
        /// CommonSettings.WaitForDone.
        /// </summary>
        public CompletionCode WaitForCompletion(int timeOut)
        {
            return WaitForState_Controller(EnumStateMachine.IDLE, timeOut, enumStatusDetection.None);
        }

        public bool IsMoveCommand { get { return m_isMoveCommand; } set { m_isMoveCommand = value; } }
        public DateTime MoveStartTime { get { return m_moveStartTime; } set { m_moveStartTime = value; } }


        public CompletionCode WaitForCompletion_Multi(string waitFor)
        {
            return WaitForCompletion_Multi(waitFor, 60000);
        }

        /// <summary>
        /// Keywords are matched without regard to case. NONE returns SUCCESS at once, BUMP and
        /// RBUMP wait for a bumper hit (or for IDLE in demo mode), ALL waits for IDLE, and DONE
        /// uses WaitForDone. Anything else is read as axis letters for WaitForAxis, which uses its
        /// own 60000 limit rather than timeOut.
        /// </summary>
        public CompletionCode WaitForCompletion_Multi(string waitFor, int timeOut)
        {
            CompletionCode ret;
            if (waitFor.ToUpper() == "NONE")
            {
                ret = CompletionCode.SUCCESS;
            }
            else if (waitFor.ToUpper() == "BUMP")
            {
                if (Mode.IsDemo == false)
                {
                    ret = WaitForBump(timeOut);
                }
                else
                {
                    ret = WaitForState_Controller(EnumStateMachine.IDLE, timeOut, enumStatusDetection.None);
                }
            }
            else if (waitFor.ToUpper() == "RBUMP")
            {
                if (Mode.IsDemo == false)
                {
                    ret = WaitFor_R_Bump(timeOut);
                }
                else
                {
                    ret = WaitForState_Controller(EnumStateMachine.IDLE, timeOut, enumStatusDetection.None);
                }
            }
            else if (waitFor.ToUpper() == "ALL")
            {
                ret = WaitForState_Controller(EnumStateMachine.IDLE, timeOut, enumStatusDetection.None);
            }
            else if(waitFor.ToUpper() == "DONE")
            {
                ret = WaitForDone(timeOut, enumStatusDetection.None);
            }
            else
            {
                ret = WaitForAxis(waitFor);
            }

            return ret;
        }

        /// <summary>
        /// When CommonSettings.WaitForDone is off, the state is polled with "U"; when it is on, the
        /// "x" and reply loop of WaitForDone is used and state is ignored in favour of IDLE.
        /// </summary>
        private CompletionCode WaitForState_Controller(EnumStateMachine state, int timeOut, enumStatusDetection detect)
        {
            if (!CommonSettings.WaitForDone)
            {
                return this.WaitForState(state, timeOut, detect);

            }
            else
            {
                return this.WaitForDone(timeOut, detect);
            }
        }

        /// <summary>
        /// timeOut is in milliseconds and integer-divided to whole seconds, so 2500 waits 2 s. Each
        /// round polls status with positions, returns SUCCESS on the wanted state and FAILED on
        /// FAULT, then pauses 200 ms. While any axis moves the timeout clock restarts, so the limit
        /// only bounds time without motion. AppGlobals.WaitingForState is set throughout.
        /// </summary>
        public CompletionCode WaitForState(EnumStateMachine state, int timeOut, enumStatusDetection detect)
        {
            CompletionCode completionCode = CompletionCode.SUCCESS;
            double stimeOut = timeOut / 1000;


            if (IsConnected == false)
            {
                return CompletionCode.FAILED;
            }
            stopwatch_1.Restart();

            int stateCheckPause = 200;

            EnumStateMachine sm = EnumStateMachine.BUSY;
            try
            {
                AppGlobals.WaitingForState = true;
                System.Threading.Thread.Sleep(50);

                do
                {
                    // Get current state...
                    sm = GetStatus(detect, true, true);
                    if (sm == state)
                    {
                        completionCode = CompletionCode.SUCCESS;
                        return completionCode;
                    }
                    if (sm == EnumStateMachine.FAULT)
                    {
                        completionCode = CompletionCode.FAILED;
                        return completionCode;
                    }

                    // Pause
                    stopwatch_2.Restart();
                    // An empty busy loop rather than a sleep, so the thread stays on the CPU for
                    // the 200 ms pause.
                    do { } while (stopwatch_2.ElapsedMilliseconds < stateCheckPause);

                    if (AnyAxisMoving())
                    {
                        stopwatch_1.Restart();
                    }
                } while (stopwatch_1.Elapsed.TotalSeconds < stimeOut);
                completionCode = CompletionCode.TIMEOUT;

                return completionCode;
            }
            finally
            {
                AppGlobals.WaitingForState = false;
            }
        }

        public CompletionCode WaitForDone(int timeOut, enumStatusDetection detect)
        {
            return WaitForDone(EnumStateMachine.IDLE, timeOut, detect);
        }
        /// <summary>
        /// Throws the bumper exception if a bumper fault is present before or during the wait. Each
        /// round sends "x" and reads replies for up to 1 s before resending, skipping empty ones.
        /// The first non-empty reply ends the wait: SUCCESS for the wanted state or ANY, FAILED for
        /// FAULT or an init touch failure, and otherwise the initial SUCCESS. timeOut is compared
        /// with elapsed seconds, so 60 means one minute.
        /// </summary>
        public CompletionCode WaitForDone(EnumStateMachine state, int timeOut, enumStatusDetection detect)
        {
            CompletionCode completionCode = CompletionCode.SUCCESS;


            if (IsConnected == false)
            {
                return CompletionCode.FAILED;
            }
            if (this.GetFault(false) == EnumFailureFault.FF_BUMPER)
            {
                throw new Exception(AppGlobals.BUMPER_WHILE_WAIT_FOR_DONE);
            }

            SamplerResponse response = null;

            stopwatch_1.Restart();
            stopwatch_2.Restart();

            int resendTO = 1000;

            try
            {
                AppGlobals.WaitingForDone = true;
                System.Threading.Thread.Sleep(50);

                do
                {
                    if (this.GetFault(false) == EnumFailureFault.FF_BUMPER)
                    {
                        throw new Exception(AppGlobals.BUMPER_WHILE_WAIT_FOR_DONE);
                         
                    }

                    response = this.SendCommand("x");

                    if (response.CompletionCode != CompletionCode.SUCCESS)
                    {
                        completionCode = response.CompletionCode;
                        return completionCode;
                    }
                    FireGraphicStatusMessage("Busy", m_completion, m_fault, m_IOByteStr_1, m_IOByteStr_2, m_motors);
                    do
                    {
                        response = this.ReadResponse(false);

                        CommandLogsService.AddCommandLogEvent("WAIT_FOR_DONE", "", response.CompletionCode.ToString(), "");


                        //IGNORE ALL PENDING COMMAND STALE RESPONSES...
                        if (response.CompletionCode != CompletionCode.EMPTY_RESPONSE && response.Message != string.Empty)
                        {

                            if (this.GetFault(false) == EnumFailureFault.FF_BUMPER)
                            {
                                throw new Exception(AppGlobals.BUMPER_WHILE_WAIT_FOR_DONE);
                            }

                            SetStatusDetails(response);
                            //Check status... Wait for done can take more than 15 seconds so we have to check if the system has reported done
                            if (sm == state || state == EnumStateMachine.ANY)
                            {
                                completionCode = CompletionCode.SUCCESS;
                                FireGraphicStatusMessage(m_status, m_completion, m_fault, m_IOByteStr_1, m_IOByteStr_2, m_motors);
                                return completionCode;
                            }
                            if (sm == EnumStateMachine.FAULT)
                            {
                                completionCode = CompletionCode.FAILED;
                                return completionCode;
                            }
                            if (FailureFault == EnumFailureFault.FF_INIT_TOUCH_FAIL)
                            {
                                completionCode = CompletionCode.FAILED;
                                return completionCode;
                            }

                            return completionCode;
                        }

                    } while (stopwatch_2.ElapsedMilliseconds <= resendTO);    // Waits up to 1 second before re-sending the "x" command
                    stopwatch_2.Restart();

                } while (stopwatch_1.Elapsed.TotalSeconds < timeOut);
                completionCode = CompletionCode.TIMEOUT;


                return completionCode;
            }
            finally
            {
                AppGlobals.WaitingForDone = false;
            }
        }

        /// <summary>
        /// waitTime grows by 50 per poll with no pause in between, so timeOut limits the number of
        /// polls: 1000 allows 20 polls however long each takes.
        /// </summary>
        public CompletionCode WaitUntilUnParked(int timeOut)
        {
            CompletionCode completionCode = CompletionCode.SUCCESS;

            if (IsConnected == false)
            {
                return CompletionCode.FAILED;
            }

            int waitTime = 0;
            int stateCheckPause = 50;

            EnumStateMachine sm = EnumStateMachine.BUSY;
            do
            {
                sm = GetStatus(enumStatusDetection.None, true, true);
                if (sm == EnumStateMachine.UNPARK)
                {
                    completionCode = CompletionCode.SUCCESS;
                    return completionCode;
                }
                if (sm == EnumStateMachine.FAULT)
                {
                    completionCode = CompletionCode.FAILED;
                    return completionCode;
                }
                waitTime += stateCheckPause;
            } while (waitTime < timeOut);
            completionCode = CompletionCode.TIMEOUT;

            return completionCode;

        }
        /// <summary>
        /// Returns SUCCESS at once when disconnected. It sets the bump LED level for the wait and
        /// restores level 1 in finally. IDLE means the move ended without contact (NOBUMP), and
        /// FAULT with a bumper fault is the wanted contact (SUCCESS). waitTime counts 50 per poll,
        /// so a timeOut of 5000 allows 100 polls.
        /// </summary>
        public CompletionCode WaitForBump(int timeOut)
        {
            CompletionCode completionCode = CompletionCode.SUCCESS;

            if (IsConnected == false)
            {
                return completionCode;
            }


            int waitTime = 0;
            ShowBumpLED(false);

            int stateCheckPause = 50;

            EnumStateMachine sm = EnumStateMachine.BUSY;
            try
            {
                do
                {
                    sm = GetStatus();
                    if (sm == EnumStateMachine.IDLE)
                    {
                        completionCode = CompletionCode.NOBUMP;
                        return completionCode;
                    }
                    if (sm == EnumStateMachine.FAULT && FailureFault == EnumFailureFault.FF_BUMPER)
                    {
                        completionCode = CompletionCode.SUCCESS;
                        return completionCode;
                    }
                    waitTime += stateCheckPause;
                    et.eSleep(20);
                } while (waitTime < timeOut);
                completionCode = CompletionCode.TIMEOUT;

                return completionCode;
            }
            finally
            {
                //RESET CONTROL BOX LED...
                ShowBumpLED(true);
            }
        }

        /// <summary>
        /// Same outcomes as WaitForBump, but it polls without positions or UI messages and leaves
        /// the LED level alone.
        /// </summary>
        public CompletionCode WaitFor_R_Bump(int timeOut)
        {
            CompletionCode completionCode = CompletionCode.SUCCESS;

            if (IsConnected == false)
            {
                return completionCode;
            }

            int waitTime = 0;
            int stateCheckPause = 50;

            EnumStateMachine sm = EnumStateMachine.BUSY;
            do
            {

                sm = GetStatus(enumStatusDetection.None, false, false);
                if (sm == EnumStateMachine.IDLE)
                {
                    completionCode = CompletionCode.NOBUMP;
                    return completionCode;
                }
                if (sm == EnumStateMachine.FAULT && FailureFault == EnumFailureFault.FF_BUMPER)
                {
                    completionCode = CompletionCode.SUCCESS;
                    return completionCode;
                }
                waitTime += stateCheckPause;
                et.eSleep(20);
            } while (waitTime < timeOut);
            completionCode = CompletionCode.TIMEOUT;

            return completionCode;
        }

        private CompletionCode WaitForAxis(string waitFor)
        {
           
            return WaitForAxis(waitFor, 60000);
        }
        /// <summary>
        /// IDLE ends the wait at once. Otherwise each axis letter found in waitFor overwrites
        /// breakLoop with whether that axis has stopped, so the last matching letter in the order
        /// X, Y, Z, F, G, R, P decides: "XZ" with X moving and Z stopped returns SUCCESS. Letters
        /// are matched case-sensitively, and waitTime counts 50 per poll, so 60000 allows 1200
        /// polls.
        /// </summary>
        private CompletionCode WaitForAxis(string waitFor, int timeOut)
        {
            CompletionCode completionCode = CompletionCode.SUCCESS;

            if (IsConnected == false)
            {
                return CompletionCode.FAILED;
            }

            int waitTime = 0;
            int stateCheckPause = 50;

            Boolean breakLoop = false;
            do
            {
                if (this.GetStatus() == EnumStateMachine.IDLE)
                {
                    return CompletionCode.SUCCESS;
                }
                breakLoop = true;

                if (waitFor.Contains("X"))
                {
                    breakLoop = !MovingX;
                }

                if (waitFor.Contains("Y"))
                {
                    breakLoop = !MovingY;
                }

                if (waitFor.Contains("Z"))
                {
                    breakLoop = !MovingZ;
                }

                if (waitFor.Contains("F"))
                {
                    breakLoop = !MovingF;
                }

                if (waitFor.Contains("G"))
                {
                    breakLoop = !MovingG;
                }

                if (waitFor.Contains("R"))
                {
                    breakLoop = !MovingR;
                }

                if (waitFor.Contains("P"))
                {
                    breakLoop = !MovingP;
                }

                if (breakLoop)
                {
                    completionCode = CompletionCode.SUCCESS;
                    return completionCode;
                }

                waitTime += stateCheckPause;
            } while (waitTime < timeOut);
            completionCode = CompletionCode.TIMEOUT;

            return completionCode;
        }

        // Added as a bit of a place holder for helping decipher target-z \ move-to-z readings issue..
        private Boolean WaitForAxis_2(string waitFor, int timeOut)
        {
            // Each listed axis must first be seen moving and then seen stopped; an axis not yet
            // seen moving makes that round false. IDLE returns true at once, and later letters
            // overwrite earlier results as in WaitForAxis.
            if (IsConnected == false)
            {
                return false;
            }

            int waitTime = 0;
            int stateCheckPause = 50;

            Boolean returnVal = true;
            Boolean passedMoveX = false;
            Boolean passedMoveY = false;
            Boolean passedMoveZ = false;
            Boolean passedMoveF = false;
            Boolean passedMoveG = false;
            Boolean passedMoveR = false;
            Boolean passedMoveP = false;
            do
            {
                if (this.GetStatus(enumStatusDetection.None, true, true) == EnumStateMachine.IDLE)
                {
                    return true;
                }
                returnVal = true;

                if (waitFor.Contains("X"))
                {
                    if (passedMoveX)
                    {
                        returnVal = !MovingX;
                    }
                    else
                    {
                        passedMoveX = MovingX;
                        returnVal = false;
                    }
                }

                if (waitFor.Contains("Y"))
                {
                    if (passedMoveY)
                    {
                        returnVal = !MovingY;
                    }
                    else
                    {
                        passedMoveY = MovingY;
                        returnVal = false;
                    }
                }

                if (waitFor.Contains("Z"))
                {
                    if (passedMoveZ)
                    {
                        returnVal = !MovingZ;
                    }
                    else
                    {
                        passedMoveZ = MovingZ;
                        returnVal = false;
                    }
                }

                if (waitFor.Contains("F"))
                {
                    if (passedMoveF)
                    {
                        returnVal = !MovingF;
                    }
                    else
                    {
                        passedMoveF = MovingF;
                        returnVal = false;
                    }
                }

                if (waitFor.Contains("G"))
                {
                    if (passedMoveG)
                    {
                        returnVal = !MovingG;
                    }
                    else
                    {
                        passedMoveG = MovingG;
                        returnVal = false;
                    }
                }

                if (waitFor.Contains("R"))
                {
                    if (passedMoveR)
                    {
                        returnVal = !MovingR;
                    }
                    else
                    {
                        passedMoveR = MovingR;
                        returnVal = false;
                    }
                }

                if (waitFor.Contains("P"))
                {
                    if (passedMoveP)
                    {
                        returnVal = !MovingP;
                    }
                    else
                    {
                        passedMoveP = MovingP;
                        returnVal = false;
                    }
                }

                if (returnVal)
                {
                    return returnVal;
                }

                waitTime += stateCheckPause;
            } while (waitTime < timeOut);
            returnVal = false;
            return returnVal;
        }


        /// <summary>
        /// Same as Cancel, with the result discarded.
        /// </summary>
        public void Reset()
        {
            Cancel();
        }

        /// <summary>
        /// A null status reply gives SAMPLER_ERROR, IDLE needs nothing, and any other state
        /// triggers Abort; SUCCESS is returned in both of the last two cases.
        /// </summary>
        public CompletionCode Cancel()
        {
            CompletionCode ret = CompletionCode.SUCCESS;
            SamplerResponse response = this.SendCommand("U");
            if (response == null)
            {
                return CompletionCode.SAMPLER_ERROR;
            }
            EnumStateMachine sm = response.GetMachineState();
            if (sm == EnumStateMachine.IDLE)
            {
                return ret;
            }
            this.Abort();
            return ret;
        }

        #region -- Firing Calls to the UI --
        /// <summary>
        /// Sends a wfMessageRouterEvent with the x, y, z position values.
        /// Firing to the message router results in an action in the UI thread.
        /// Doing it his way because we would like to encapsulate the sampler object.
        /// </summary>
        private void FirePositionMessageX()
        {
            // Only X passes through ToPhysicalX; the other axes go out as raw steps, with G
            // carried as PF.
            wfMessageRouter.FireMessage(new wfSamplerPositionEventArgs
            {
                X = ToPhysicalX(m_positionX),
                Y = m_positionY,
                Z = m_positionZ,
                P = m_positionP,
                F = m_positionF,
                PF = m_positionG,
                R = m_positionR
            });
        }

        /// <summary>
        /// Sends a wfGraphicsRouterEvent with the position values.
        /// The string that is send is "X,Y,Z,F,PF,R,P".
        /// Firing to the graphic router results in an action in the UI thread.
        /// Doing it his way because we would like to encapsulate the sampler object.
        /// </summary>
        /// 
        private void FireGraphicPositionMessage()
        {
            FireGraphicPositionMessage(EnumGraphicCommandID.ShowPosition);
        }

        public void FireGraphicSetPositionMessage()
        {
            FireGraphicPositionMessage(EnumGraphicCommandID.SetPosition);
        }

        /// <summary>
        /// The values are raw step counts, not millimetres.
        /// </summary>
        private void FireGraphicPositionMessage(EnumGraphicCommandID commandID)
        {
            string _value = string.Format("{0},{1},{2},{3},{4},{5},{6}", m_positionX, m_positionY, m_positionZ, m_positionF, m_positionG, m_positionR, m_positionP);
            wfGraphicRouter.FireCommand(commandID, _value);
        }

        /// <summary>
        /// Sends a wfGraphicsRouterEvent with the status.
        /// The string that is send is "Status,Completion,Fault,IOByte1,IOByte2,Motors".
        /// Firing to the graphic router results in an action in the UI thread.
        /// Doing it his way because we would like to encapsulate the sampler object.
        /// </summary>
        private void FireGraphicStatusMessage(string status, string cc, string ff, string ch1, string ch2, string ch3)
        {
            string _value = string.Format("{0},{1},{2},{3},{4},{5}", status, cc, ff, ch1, ch2, ch3);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowStatus, _value);
        }

        /// <summary>
        /// The payload uses the enum name and the bool text, for example "Green,False".
        /// </summary>
        private void FireGraphicLEDColour(SamplerData.LEDColors ledColour, bool setMachine)
        {
            string _value = string.Format("{0},{1}", ledColour, setMachine);
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowLedColor, _value);
        }

        // <remarks>
        // Private functions to convert from logical X position to different X for physical xAxis.
        // </remarks>
        private float ToPhysicalX(float logicalPosition)
        {
            // On older systems the axis is mirrored about 945, so 100 becomes 845, while new
            // systems pass the value through; the int overload below applies the same rule.
            if (SamplerData.NewSystemType)
            {
                // Becomes logicalPosition
                return logicalPosition;
            }
            else
            {
                // Becomes 945 - logicalPosition;
                return 945 - logicalPosition;
            }
        }

        private int ToPhysicalX(int logicalPosition)
        {
            if (SamplerData.NewSystemType)
            {
                // Becomes logicalPosition
                return logicalPosition;
            }
            else
            {
                // Becomes 945 - logicalPosition;
                return 945 - logicalPosition;
            }
        }

        /// <summary>
        /// Step-count form of the mirror that mm_X uses: on older systems 1000 steps becomes 46250.
        /// </summary>
        private float ToPhysicalStepsX(float logicalPosition)
        {
            if (SamplerData.NewSystemType)
            {
                // Becomes logicalPosition
                return logicalPosition;
            }
            else
            {
                // Becomes 47250f - logicalPosition;
                return 47250f - logicalPosition;
            }
        }
        #endregion


        #endregion

        #region -- Connect --

        /// <summary>
        /// Disconnects without abort and reconnects to the last port. On success it sends "U" and
        /// caches the reply: any non-IDLE state returns the port, IDLE while Connecting also
        /// returns the port, and IDLE otherwise returns -2. Aborted-workflow exceptions are
        /// rethrown with their message, and every other exception becomes an IOException.
        /// </summary>
        public int ReConnect()
        {
            CommandLogsService.AddCommandLogEvent("RECONNECT", "", string.Format("Reconnecting: {0}", ReconnectCounter), "");

            try
            {
                if (Instance.DisConnect(false, false) != 0)
                {
                    throw new System.IO.IOException();
                }
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.CONNECT_form, "1");
                CommandLogsService.AddCommandLogEvent("RECONNECT", "", "   - DisConnection successful", "");

                var lastPortUsed = Instance.LastConnectedPortNumber;
                int _retVal = Instance.DoConnect(lastPortUsed, false, false);
                if (_retVal > 0)
                {
                    SamplerResponse _resp = this.SendConnect_Command("U", false, 30); // get the current status... send command... 
                    Instance.SetStatusDetails(_resp);
                    if (_resp.GetMachineState() != EnumStateMachine.IDLE)
                    {
                        // Reconnected sucessfully while in a serial port locked operation
                        CommandLogsService.AddCommandLogEvent("RECONNECT", "", "   - ReConnection successful", "");
                        return _retVal;
                    }
                    else if (Connecting && _resp.GetMachineState() == EnumStateMachine.IDLE)
                    {
                        // Reconnected sucessfully when first connecting to daltaRa
                        CommandLogsService.AddCommandLogEvent("RECONNECT", "", "   - ReConnection successful", "");
                        return _retVal;
                    }
                    else if (!Connecting && _resp.GetMachineState() == EnumStateMachine.IDLE)
                    {
                        //this means the workflow run is in idle, no communication lock is taking place
                        return -2;
                    }

                }
                else
                {
                    // After a failed reconnect, -2 means the last port still exists and -1 that it
                    // has vanished; only when there is no last port is the comms type reset and
                    // the reconnect form shown.
                    if (lastPortUsed > 0 && Instance.ValidPort(lastPortUsed)) //this means something wrong with the serially locked comms
                        return -2;
                    else if (lastPortUsed > 0 && !Instance.ValidPort(lastPortUsed)) //this means something wrong with the USB connection
                        return -1;
                    Instance.m_commsType = Comms.EnumCommsType.None;
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.RECONNECT_form);
                    return -1;
                }

                return _retVal;
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                {
                    throw new Exception(ex.Message);
                }
                throw new System.IO.IOException();
            }
        }

        /// <summary>
        /// Connects to the daltaRa starting with the last successfully used port for the current communications type.
        /// </summary>
        /// <param name="showMsg"></param>
        /// <param name="skipBootloaderSleep"></param>
        /// <param name="forceReconnect"></param>
        /// <returns></returns>
        public int Connect(bool showMsg = false, bool skipBootloaderSleep = false, bool forceReconnect = false)
        {

            // Resets the comms type, falls back to USB, and reuses an existing connection unless
            // forceReconnect. The saved default port for USB or Bluetooth is tried first (-1 when
            // none is stored), then InitConnect scans. When the result is a real port that differs
            // from the current one, positions are re-read and the port saved as the default, with
            // save errors ignored.
            Comms.ResetCommstype();
            // Until a connection has chosen its type, the port is looked for over USB.
            if (Comms.CommsType == Comms.EnumCommsType.None)
            {
                Comms.CommsType = Comms.EnumCommsType.USB;
            }

            if (!forceReconnect && IsConnected)
            {
                return m_connectedPortNumber;
            }

            DbSettingRepository sRepo = SysData.UofW.Settings;
            DbSetting dbOption = new DbSetting();
            int communicationPortID = 0;
            //Start Checking at the last successfully connected COM port
            Reconnecting = false;
            
            if (Comms.CommsType == Comms.EnumCommsType.USB) {
                dbOption = sRepo.GetSingle("DefaultSerialPort", true);
                if (dbOption.Value == String.Empty)
                {
                    communicationPortID = -1;
                }
                else
                {
                    communicationPortID = Convert.ToInt16(dbOption.Value);
                }
            }
            else if (Comms.CommsType == Comms.EnumCommsType.Bluetooth) {
                dbOption = sRepo.GetSingle("DefaultBluetoothPort", true);
                if (dbOption.Value == String.Empty)
                {
                    communicationPortID = -1;
                }
                else
                {
                    communicationPortID = Convert.ToInt16(dbOption.Value);
                }
            }

          int ___retVal =  -1;
            ___retVal = InitConnect(communicationPortID, showMsg, skipBootloaderSleep); // calls DoConnect(communicationPortID, showMsg)
            if (Comms.CommsType != Comms.EnumCommsType.Auto && ___retVal != -1 && ___retVal != m_connectedPortNumber)
            {
                Reset_SetPositions();
                try
                {
                    dbOption.Value = string.Format("{0}", ___retVal);
                    sRepo.SaveChanges();
                    m_connectedPortNumber = ___retVal;
                }
                catch
                {

                }
            }
            return ___retVal;
        }

        /// <summary>
        /// Builds "COMn" and looks for an exact match among the system port names, so 3 matches
        /// "COM3" but not "COM3 - USB".
        /// </summary>
        public bool ValidPort(int commPort)
        {
            List<string> portsFound = SamplerSerialPort.GetSerialportnames();
            string portChecked = String.Format("COM{0}", commPort);
            for (int i = 0; i < portsFound.Count(); i++)
            {
                if (portChecked == portsFound[i])
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// withAbort only stops motion and returns 0, leaving the port open. Otherwise, when
        /// connected with a port object, the port is closed and the connected port number cleared,
        /// and with forError the UI shows a communications error. Returns -1 only when something
        /// throws.
        /// </summary>
        public int DisConnect(bool withAbort, bool forError = false)
        {
            try
            {
                if (withAbort)
                {
                    this.Abort();
                    return 0;
                }

                if (IsConnected == false)
                {
                    return 0;
                }

                if (m_serialPort == null)
                {
                    return 0;
                }

                if (m_serialPort != null)
                {
                        SerialPortClose();
                        et.eSleep(2000);


                    m_IsConnected = false;
                    ConnectedPortNumber = -1;
                }

                if (forError)
                {
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.show_eP_EXE_psimg);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowMessage, string.Format("A Communications Error has occured with the daltaRa Workstation", new object[0]));
                }

                return 0;
            }
            catch
            {
                return -1;
            }
        }

        /// <summary>
        /// With Play_StartWarning off a single 50 ms buzz sounds; with it on, a rising and falling
        /// run of 20, 30, 40, 50, 40 and 30 ms buzzes.
        /// </summary>
        public void PlayStartWarning()
        {
            DbSetting setting = SysData.UofW.Settings.GetSingle("Play_StartWarning");

            if (setting.BoolValue == false)
            {
                this.SoundBuzzer(50);
            }
            else
            {
                this.SoundBuzzer(20);
                et.eSleep(70);
                this.SoundBuzzer(30);
                et.eSleep(70);
                this.SoundBuzzer(40);
                et.eSleep(70);
                this.SoundBuzzer(50);
                et.eSleep(70);
                this.SoundBuzzer(40);
                et.eSleep(70);
                this.SoundBuzzer(30);
            }
        }

        /// <summary>
        /// Closes and drops the old port, takes SamplerSerialPort.Instance, and tries PortNumber
        /// first when it is a listed port. Failing that, it scans the port list: USB mode takes
        /// names without "BLUETOOTH", Bluetooth mode only names with it, and the port name is the
        /// text before the first '-', so "COM5 - USB Serial" gives "COM5". Returns the first port
        /// that connects, or -1.
        /// </summary>
        public int InitConnect(int PortNumber, bool showMsg, bool skipBootloaderSleep = false)
        {
            SerialPortClose();
            SerialPortDispose();

            if (m_serialPort == null)
            {
                m_serialPort = SamplerSerialPort.Instance;
            }
            int retVal = -1;
            string portName = String.Empty;

            if ((PortNumber != -1) && ValidPort(PortNumber))
            {
                //try the COM port number created when connecting the daltaRa Workstation via USB
                retVal = DoConnect(PortNumber, showMsg, skipBootloaderSleep);

            }
            if (retVal != -1)
            {
                return retVal;
            }

            if (Comms.CommsType == Comms.EnumCommsType.USB)
            {
                if (showMsg)
                {
                    Base_Form.Show_ConnectMsg(string.Format("Connecting to daltaRa{0}Detecting suitable USB ports", Environment.NewLine), 5000);
                }
            }
            else if (Comms.CommsType == Comms.EnumCommsType.Bluetooth)
            {
                if (showMsg)
                {
                    Base_Form.Show_ConnectMsg(string.Format("Connecting to daltaRa{0}Detecting suitable BlueTooth ports", Environment.NewLine), 5000);
                }
            }
            else
            {
                if (showMsg)
                {
                    Base_Form.Show_ConnectMsg(string.Format("Connecting to daltaRa{0}Detecting suitable communications ports", Environment.NewLine), 5000);
                }
            }
            
            //get the list of existing PortNamesExisting in the PC
            List<String> ports_existing = SamplerSerialPort.ExistingPortsList();

            for (int k = 0; k < ports_existing.Count; k++)
            {
                portName = String.Empty;
                //check if it is already in the PortNames of the SerialPort, compare with the choosing connection methods
                if (((Comms.CommsType == Comms.EnumCommsType.USB) && (!ports_existing[k].ToUpper().Contains("BLUETOOTH"))) || (Comms.CommsType == Comms.EnumCommsType.Auto))
                {
                    Comms.CommsType = Comms.EnumCommsType.USB;
                    portName = ports_existing[k].Split('-')[0].Trim();
                }
                else if (((Comms.CommsType == Comms.EnumCommsType.Bluetooth) && (ports_existing[k].ToUpper().Contains("BLUETOOTH"))) || (Comms.CommsType == Comms.EnumCommsType.Auto))
                {
                    Comms.CommsType = Comms.EnumCommsType.Bluetooth;
                    portName = ports_existing[k].Split('-')[0].Trim();
                }

                //portName will be retrieved appropriately for USB or BlueTooth
                if (portName != String.Empty)
                {
                    retVal = DoConnect(portName, showMsg, skipBootloaderSleep);
                }

                if (retVal != -1)
                {
                    return retVal;
                }
            }

            return -1;
        }

        /// <summary>
        /// Turns portNo into "COMn"; zero or a negative number gives an empty name, which the
        /// string overload answers with -1.
        /// </summary>
        public int DoConnect(int portNo, bool showMsg, bool skipBootloaderSleep = false)
        {
            string portName = string.Empty;
            if (portNo > 0)
            {
                portName = string.Format("COM{0}", portNo);
            }
            return DoConnect(portName, showMsg, skipBootloaderSleep);
        }

        /// <summary>
        /// Runs the connection handshake and returns the port number or -1. It opens the port and
        /// reads both firmware versions, retrying after 3 s unless skipBootloaderSleep. It then
        /// checks EEPROM address 21 against the demo mode and enforces the 21 CFR settings and
        /// workstation lock, either of which may end the process. Next come the F_INIT update,
        /// smooth-move setup, the serial read and the EEPROM 403 flag. Finally it marks the link
        /// connected, records the port and saves it as the default for the comms type.
        /// </summary>
        public int DoConnect(string portName, bool showMsg, bool skipBootloaderSleep = false)
        {            
            if (m_serialPort != null)
            {
                m_serialPort = SamplerSerialPort.Instance;
            }

            if (portName != string.Empty)
            {
                // Closing before assigning the new PortName fixes the paired BT port not updating
                try
                {
                    SerialPortClose();
                    m_serialPort.PortName = portName;
                }
                catch { return -1;}

               

                if (string.IsNullOrEmpty(portName))
                {
                    return -1;
                }
                m_serialPort.WriteTimeout = 100;

                if (showMsg)
                {
                    Base_Form.Show_ConnectMsg(string.Format("Connecting to daltaRa{2}Trying to connect to {0} via {1}", portName, Comms.CommsType.ToString(), Environment.NewLine), 5000);
                }
                bool connected = ConnectInternal(portName);
                if (!connected)
                {
                    return -1;
                }

                if (showMsg)
                {
                    Base_Form.Show_ConnectMsg(string.Format("Comm Port {0} connected via {1}{2}Waiting for a response from daltaRa...", portName, Comms.CommsType.ToString(), Environment.NewLine), 5000);
                }


                SamplerResponse resp = null;

                et.eSleep(20);

                // We need to get the version number to confirm we are 
                // communicating with the right software in the sampler

                string ver = string.Empty;
                try
                {
                    ver = GetVersionNumber(0);
                    if (ver == string.Empty)
                    {
                        if (!skipBootloaderSleep)
                        {
                            et.eSleep(3000);
                        }
                        if (!skipBootloaderSleep)
                        {
                            ver = GetVersionNumber(0);
                        }
                    }
                }
                catch
                {
                    return -1;
                }

                if (string.IsNullOrEmpty(ver))
                {
                    if (m_serialPort.IsOpen == false)
                    {
                        SerialPortClose();
                    }

                    return -1;
                }


                // Address 21 must agree with the mode. With OfflineMode AUTO a 1 switches demo on
                // and any value other than 0 or 1 switches it off; in demo mode anything but 1
                // fails, and in normal mode a 1 fails.
                int result = this.ReadEEPROM_asInt(21);

                if (Mode.OfflineMode == "AUTO")
                {
                    if (result == 1)
                    {
                        Mode.IsDemo = true;
                    }
                    else if (result != 0)
                    {
                        Mode.IsDemo = false; 
                    }
                }
                else if (Mode.IsDemo)
                {
                    if (result != 1)
                    {
                        if (m_serialPort.IsOpen == false)
                        {
                            SerialPortClose();
                        }
                        return -1;
                    }
                }
                else if (result == 1)
                {
                    if (m_serialPort.IsOpen == false)
                    {
                        SerialPortClose();
                    }
                    return -1;
                }

                WorkstationLock_Determine21CFRSettingState();
                DoWorkstationLockCheck();

                Set_FInit_In_EEPROM();

                if (this.DetermineSmoothMoveSettings() < 0) 
                {
                    if (m_serialPort.IsOpen == false)
                    {
                        SerialPortClose();
                    }
                    return -1;
                }

                Instance.GetInstrumentSerialNumber();

                if (Instance.ReadEEPROM_asInt(403) != 1) // Only write out this flag if its not set to 1 -- for legacy compat
                {
                    if (Instance.WriteEEPROM(403, 1) == false)
                    {
                        return -1;
                    }
                }

                Reset_SetPositions();
                Sound.Beep(5000, 2);
                et.eSleep(100);
                Sound.Beep(5000, 2);

                m_IsConnected = true;
                m_commsType = Comms.CommsType;

              
                if (Mode.IsDemo)
                {
                    FaultChecking(0);
                }

                if (IsInitialized)
                {
                    resp = this.SendConnect_Command("O", false, 10);
                    try {
                        Convert.ToSingle(resp.Values[0]);
                    }
                    catch (Exception)
                    {
                        // ignore
                    }
                }

                debugService.WriteDebugInfo(string.Format("Connected to sampler on {0}", portName));
                if (showMsg)
                {
                    Base_Form.Show_ConnectMsg(string.Format("Connected to daltaRa on {0} via {1},", portName, Comms.CommsType.ToString()), 5000);
                }
                // "COM12" becomes port number 12.
                m_connectedPortNumber = Convert.ToInt16(portName.Replace("COM", ""));
                m_lastConnectedPortNumber = m_connectedPortNumber;

                CheckConnectionStatus(false);

                DbSetting sDb = null;

                if (m_commsType == Comms.EnumCommsType.Bluetooth) { 
                    sDb = SysData.UofW.Settings.GetSingle("DefaultBluetoothPort");
                }
                else if (m_commsType == Comms.EnumCommsType.USB) {
                    sDb = SysData.UofW.Settings.GetSingle("DefaultSerialPort");
                }
                sDb.Value = m_connectedPortNumber.ToString();
                SysData.UofW.Settings.SaveChanges();
                sDb = null;

                return m_connectedPortNumber;
            }

            return -1;
        }

        /// <summary>
        /// Acts only when a WorkstationLock_Password longer than two characters exists outside demo
        /// mode and the 21 CFR flag reads "0". It then switches on the 21 CFR, access-level and
        /// qualification-check settings, saves them, shows a dialog and ends the process so the
        /// change takes effect on restart.
        /// </summary>
        public void WorkstationLock_Determine21CFRSettingState() {
            DbSystemInformation passwordSetting = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Password");
            if (passwordSetting == null)
            {
                return;
            }

            if (passwordSetting.Value.Length > 2 && !Mode.IsDemo)
            {
                DbSetting cfr21PartFlag = SysData.UofW.Settings.GetSingle("21_CFR_Part_11_Features");
                if (cfr21PartFlag.Value == "0")
                {
                    cfr21PartFlag.Value = "1";
                    SysData.UofW.Settings.GetSingle("User_Accounts_Access_Levels").Value = "1";
                    daltaRa.Database.UofW.UofWork.Settings.GetSingle("Qualification_Checks").Value = "1";
                    SysData.UofW.Settings.SaveChanges();

                    string msg = "21 CFR Part 11 Feature Information" + Environment.NewLine + Environment.NewLine +
                        "The 21 CFR Part 11 feature is currently disabled." + Environment.NewLine +
                        "When an daltaRa Workstation is connected the 21 CFR Part 11 feature must be enabled." + Environment.NewLine +
                        "To correctly enable the 21 CFR Part 11 feature a manual restart of the software is required." + Environment.NewLine + Environment.NewLine +
                        "Click 'Exit Software' when you are ready to exit and manually restart...";

                    Instance.ShowMessage_UsingDialogInstance(msg, "Exit Software");
                    Environment.Exit(0);
                }
            }
        }

        /// <summary>
        /// The first successful connection records the device's serial as the reference. Each later
        /// call records the current serial and, unless connectionFailed, the current port, then
        /// asks RestartRequired; a changed serial shows a dialog and ends the process.
        /// </summary>
        public void CheckConnectionStatus(bool connectionFailed) {
            if (ConnectionStatus.IsFirstConnectionAttempt())
            {
                if (Instance.IsConnected && Instance.ConnectedPortNumber != -1)
                {
                    // This is first boot up connection answer
                    ConnectionStatus.Set_IsFirstConnectionAttempt(false);
                    ConnectionStatus.Set_FirstConnectionSerial(Instance.GetInstrumentSerialNumber());
                }
            }
            else
            {

                ConnectionStatus.Set_CurrentConnectionSerial(Instance.GetInstrumentSerialNumber());
                if (!connectionFailed)
                {
                    ConnectionStatus.Set_CurrentConnectedComPort(m_connectedPortNumber);
                }
                if (ConnectionStatus.RestartRequired())
                {
                    string msg = "Restart Required" + Environment.NewLine + Environment.NewLine +
                        "Invalid connection change to external device detected." + Environment.NewLine +
                        "Ensure NOT to change your device(daltaRa Workstation or Dongle) while software is running." + Environment.NewLine;

                    Instance.ShowMessage_UsingDialogInstance(msg, "Exit Software Due To USB Device Change");
                    // Kill App
                    Environment.Exit(0);
                }
            }

        }
        // <remarks>
        // First check whether the system password has been set.
        // If it has see if the user has the right daltaRa Workstation connected. Exit if not connected....
        // </remarks>
        public void DoWorkstationLockCheck() {
            // Acts only with 21 CFR enabled outside demo mode. A stored password with a pairing
            // serial other than "!" is compared with EEPROM address 19, and a mismatch exits. A
            // missing password, or a pairing serial of "!", also exits unless the splash screen is
            // showing.
            if (CFR_Part11_Enabled() && Mode.IsDemo == false)
            {
                DbSystemInformation passwordSetting = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Password");
                DbSystemInformation serialSetting = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Serial");

                string passwordSerial_PairingSerial = "";

                if (serialSetting != null)
                {
                    passwordSerial_PairingSerial = serialSetting.Value;
                }


                if ((passwordSetting != null) && (passwordSerial_PairingSerial != "!"))
                {
                    string sysPassword = SysPassword();
                    string currentSerial = GetInstrumentSerialNumber();
                    if (sysPassword != passwordSetting.Value)
                    {
                        string msg = "PC To daltaRa Workstation Lock Error..." + Environment.NewLine + Environment.NewLine +
                            "Incorrect daltaRa Workstation is connected. [Serial: " + currentSerial + "]" + Environment.NewLine +
                            "Software will be shutdown." + Environment.NewLine +
                            "Once shutdown connect the daltaRa Workstation with serial " + passwordSerial_PairingSerial + " then restart software.";

                        ShowMessage_UsingDialogInstance(msg, "Shutdown Software", "Contact Tech Support if this is a recurring problem.");

                        Environment.Exit(0);
                    }
                } else {
                    if (!AppGlobals.splashScreenShowing)
                    {
                        string msg = "Workstation Lock" + Environment.NewLine + Environment.NewLine +
                            "The 21 CFR Part 11 Features are enabled on this PC." + Environment.NewLine +
                            "An daltaRa Workstation is required to be locked to this PC." + Environment.NewLine +
                            "Please ensure your daltaRa Workstation is connected before restarting." + Environment.NewLine + Environment.NewLine +
                            "A Manual restart will be required.";

                        ShowMessage_UsingDialogInstance(msg, "Shutdown Software");

                        Environment.Exit(0);
                    }
                }
            }  
        }

        /// <summary>
        /// Resets the shared Msg reply state, then shows a topmost modal dialog sized to the page
        /// and centred, with y_offset added vertically; it blocks until the dialog closes. A 1000 x
        /// 800 page with a 400 x 200 dialog and offset 0 places it at 300, 300.
        /// </summary>
        public void ShowMessage_UsingDialogInstance(String msg, String keys, String auxMsg = "", int y_offset = 0) {
            Msg.dialogMessage = string.Empty;
            Msg.dialogReply = DialogResult.None;
            FrmDialog _form = new FrmDialog();
            _form.DisplayMessage(msg, keys, null, auxMsg);

            _form.Size = new Size(AppGlobals.DISPLAY.frmPageWidth, AppGlobals.DISPLAY.frmPageHeight);
            _form.Dialog.Location = new Point((int)(AppGlobals.DISPLAY.frmPageWidth * .5f - _form.Dialog.Width * .5f), (int)(AppGlobals.DISPLAY.frmPageHeight * .5f - _form.Dialog.Height * .5f + y_offset));
            _form.TopMost = true;
            _form.ShowDialog();
            _form.Dispose();
            _form = null;
        }

        public bool CFR_Part11_Enabled() {
            return SysData.UofW.Settings.GetSingle("21_CFR_Part_11_Features").BoolValue;
        }

        /// <summary>
        /// Smooth move is allowed for firmware main 1 with sub 57 or more, or any main above 1;
        /// main 1 with sub 56 is not. When allowed, EEPROM 444 and 445 get the default multiplier
        /// and rank 1 if both read negative, and 444 is refreshed if rank is 1 and it differs from
        /// the setting. When not allowed, either address holding 0 or more is overwritten with
        /// Int32.MinValue. Any exception returns -1, which makes DoConnect fail.
        /// </summary>
        public int DetermineSmoothMoveSettings()
        {
            try
            {
                int firmwareMainVersion = -1;
                int firmwareSubVersion = -1;
                AppGlobals.GetMainFirmwareVersionsAsIntegers(Instance.GetVersionNumber(), ref firmwareMainVersion, ref firmwareSubVersion);
                int allowSmoothMove;
                if ((firmwareMainVersion == 1 && firmwareSubVersion >= 57) || (firmwareMainVersion > 1) )
                {
                    allowSmoothMove = 1;
                }
                else
                {
                    allowSmoothMove = 0;
                }
                //Get the EEPROM value for the Smooth_Moving_Mean_Average addresses and check if they are setup to the daltaRa
                int daltaraSmoothMove = Instance.ReadEEPROM_asInt(444);
                int daltaraSmoothMoveIgnoreRank = Instance.ReadEEPROM_asInt(445);
                if (allowSmoothMove != 0)
                {
                    //allow to write to the daltaRa eeprom
                    int smoothMoveDefault = SysData.UofW.Settings.GetSingle("Default_Smooth_Move_Multiplier").IntegerValue;
                    if (daltaraSmoothMove < 0 && daltaraSmoothMoveIgnoreRank < 0)
                    {
                        //if the eeprom value for smooth_move_mean_average and smooth_move_mean_average_ignore_rank are not with a valid daltara value, set to default
                        Instance.WriteEEPROMAsInt(444, smoothMoveDefault);
                        Instance.WriteEEPROMAsInt(445, 1);
                    }
                    if (daltaraSmoothMoveIgnoreRank == 1 && smoothMoveDefault != daltaraSmoothMove)
                    {
                        // if the new eeprom value does not match the db ... .set it up
                        Instance.WriteEEPROMAsInt(444, smoothMoveDefault);
                    }
                    
                }
                else
                {
                    //reset the smooth move and smooth move ignore rank EEPROM addresses
                    if (daltaraSmoothMove > -1)
                        Instance.WriteEEPROMAsInt(444, Int32.MinValue);
                    if (daltaraSmoothMoveIgnoreRank > -1)
                        Instance.WriteEEPROMAsInt(445, Int32.MinValue);
                }
            }
            catch
            {
                return -1;
            }
            return 0;
        }


        /// <summary>
        /// Calls SendCommand_Command directly, so a failed reply is returned rather than thrown.
        /// </summary>
        public SamplerResponse ReadEncoderData()
        {
            return this.SendCommand_Command("O");
        }

        /// <summary>
        /// Closes, renames and opens the port; any exception along the way gives false.
        /// </summary>
        private bool ConnectInternal(string portName)
        {
            try
            {
                m_serialPort.Close();
                m_serialPort.PortName = portName;
                m_serialPort.Open();
            }
            catch (Exception ex)
            {
                string excep = ex.Message;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Switches the relay on and, when sendRelaySignalTime is positive, schedules it off after
        /// that many milliseconds through TimedSwitch.
        /// </summary>
        public void ExternalDrainDevice_AutoShutdown(int relay, int sendRelaySignalTime)
        {
            Instance.SetHardware(relay, 1);

            if (sendRelaySignalTime > 0)
            {
                Instance.TimedSwitch(relay, 0, sendRelaySignalTime);
            }
        }

            public int TrayPumpNoStop()
        {
            return 600000;
        }

        /// <summary>
        /// Runs inlet at 80 and drain at 100, plus the tray pump at 100 for 15 s when useTrayPump
        /// is set, then sets the timer to 4 s wash and 15 s drain. Without the tray pump, trayTime
        /// 0 is not the sentinel, so the tray stopwatch is still stopped and its elapsed time
        /// booked.
        /// </summary>
        public void WashPumps_AutoShutdown(DbTool tool, bool inDescriptionMode = false, bool forRinse = false, bool useTrayPump = false)
        {
            int trayPumpLevel = 0;
            int trayPumpTime = 0;
            if (useTrayPump)
            {
                trayPumpLevel = 100;
                trayPumpTime = 15000;
            }

            this.WashPump(tool, 80, 100, trayPumpLevel, inDescriptionMode, forRinse); // just to ensure we have the bottom and above planes filled
            this.WashPumpTimer(4000, 15000, trayPumpTime, inDescriptionMode);

        }

        /// <summary>
        /// Passes -1000 for inlet and drain, which WashPump leaves unchanged; because -1000 is not
        /// 0, the peristaltic speed still becomes 400.
        /// </summary>
        public void TrayPump_AutoShutdown(DbTool tool, bool inDescriptionMode = false, bool forRinse = false)
        {
            int trayPumpLevel  = 100;
            int trayPumpTime = 15000;
            this.WashPump(tool, -1000,-1000, trayPumpLevel, inDescriptionMode, forRinse);
            this.WashPumpTimer(4000, 15000, trayPumpTime,  inDescriptionMode);
        }

        /// <summary>
        /// Turns on the wash pump system which can be a combination of 1) the overall inlet/outlet cycles
        ///                                                              2)the peripheral pump cycling
        ///                                                              3)the tray pump cycling
        /// </summary>
        public CompletionCode WashPump(DbTool tool, int inletSpeed = -1, int drainSpeed = -1, int traySpeed = -1000, bool inDescriptionMode = false, bool forRinse = false)
        {
            // An inlet of -1 defaults to 100 for an ST tool, a tool over 1000 maximum volume, or a
            // rinse, and to 50 otherwise. The peristaltic speed is 400 whenever inlet is non-zero.
            // Usage stopwatches are updated before anything is sent, and the speeds go to the UI
            // and then to the controller through WashPumpCommand.
            if (inletSpeed == -1)
            {
                if ((tool != null))
                {
                    if (tool.ToolClass.ToolType == ToolData.EnumToolType.ST_TOOL || tool.ToolClass.MaxVolume > 1000 || forRinse)
                    {
                        inletSpeed = 100;
                    }
                    else
                    {
                        inletSpeed = 50;
                    }
                }
                else
                {
                    inletSpeed = 50;
                }
            }
            if (drainSpeed == -1)
            {
                // Drain follows inlet plus 10 and is capped at 100, so inlet 50 gives drain 60 and
                // inlet 100 gives 110, capped to 100.
                drainSpeed = inletSpeed + 10;
            }
            if ((drainSpeed != -1000)  && (drainSpeed < inletSpeed))
            {
                drainSpeed = inletSpeed + 10;
            }
            if (drainSpeed > 100)
            {
                drainSpeed = 100;
            }


            int periSpeed = 0;

            if (inletSpeed != 0)
            {
                periSpeed = 400;
            }

            if (Mode.IsDemo == false || testpump)
            {
                int ws_usageTime = 0; // local
                int dp_usageTime = 0; //local
                int tp_usageTime = 0; //local

                // A positive speed starts, or keeps running, its stopwatch; a zero speed books its
                // elapsed whole seconds; other values such as -1000 leave it alone.
                if (inletSpeed > 0)
                {
                    stopwatch_WashPump.Start();
                }
                else if (inletSpeed == 0)
                {
                    ws_usageTime = (int)(stopwatch_WashPump.ElapsedMilliseconds / 1000);
                }

                if (drainSpeed > 0)
                {
                    stopwatch_DrainPump.Start();
                }
                else if (drainSpeed == 0)
                {
                    dp_usageTime = (int)(stopwatch_DrainPump.ElapsedMilliseconds / 1000);
                }

                // Tray Pump
                if (traySpeed > 0)
                {
                    stopwatch_TrayPump.Start();
                }
                else if (traySpeed == 0)
                {
                    tp_usageTime = (int)(stopwatch_TrayPump.ElapsedMilliseconds / 1000);
                }

                // Update value but don't delete like we do with stopwatch
                if (ws_usageTime != 0 || dp_usageTime != 0 || tp_usageTime != 0)
                {
                    UpdateWashPumpTimers(ws_usageTime, dp_usageTime, tp_usageTime);
                }
            }

            // Description mode does the usage bookkeeping but sends nothing to the UI or the
            // controller.
            if (inDescriptionMode)
            {
                return CompletionCode.SUCCESS;
            }
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.Wash_Pump, string.Format("{0},{1},{2},{3}", periSpeed, inletSpeed, drainSpeed, traySpeed));

            if (CommonSettings.Write_To_Console)
            {
                string _msg = string.Format(" *** WASP PUMP :: {0}, --- periSpeed:{1}, inletSpeed:{2}, drainSpeed:{3}, traySpeed:{4}", EnumGraphicCommandID.Wash_Pump, periSpeed, inletSpeed, drainSpeed, traySpeed);
                Console.WriteLine(_msg);
            }
            return this.WashPumpCommand(periSpeed, inletSpeed, drainSpeed, traySpeed);
        }

        ///<summary>WashPump command to SP</summary>
        ///<param name="periSpeed">
        ///   peristaltic pump speed as %
        ///</param>
        /// <param name="inletSpeed">
        ///   inlet syringe speed as %
        /// </param>
        /// <param name="drainSpeed">
        ///   drain syringe speed as %
        /// </param>
        /// <param name="traySpeed">
        ///   tray pump - bottom speed %
        /// </param>
        public CompletionCode WashPumpCommand(int periSpeed = -1, int inletSpeed = -1, int drainSpeed = -1, int traySpeed = -1000)
        {
            // Sends "h,peri,inlet,drain,tray" through the throwing params overload.
            return this.SendCommand("h", periSpeed, inletSpeed, drainSpeed, traySpeed).CompletionCode;
        }

      
        /// <summary>
        /// Each time other than the -1000 sentinel stops its stopwatch and books (elapsed ms +
        /// time) / 1000 whole seconds, so 2500 ms of running plus a washTime of 4000 gives 6 s. The
        /// peristaltic time copies washTime, and "p,peri,wash,drain,tray" is sent unless in
        /// description mode.
        /// </summary>
        public CompletionCode WashPumpTimer(int washTime = -1000, int drainTime = -1000, int trayTime = -1000, bool inDescriptionMode = false)
        {
            int periTime = washTime;

            if (Mode.IsDemo == false || testpump)
            {
                int ws_usageTime = 0; // local
                int dp_usageTime = 0; //local
                int tp_usageTime = 0; //local

                if (washTime != -1000)
                {
                    stopwatch_WashPump.Stop();
                    ws_usageTime = ((int)stopwatch_WashPump.ElapsedMilliseconds + washTime) / 1000;
                }

                if (drainTime != -1000)
                {
                    stopwatch_DrainPump.Stop();
                    dp_usageTime = ((int)stopwatch_DrainPump.ElapsedMilliseconds + drainTime) / 1000;
                }

                if (trayTime != -1000)
                {
                    stopwatch_TrayPump.Stop();
                    tp_usageTime = ((int)stopwatch_TrayPump.ElapsedMilliseconds + trayTime) / 1000;
                }

                // Update elapsed second values for both Sampler Driver variables and EEPROM values
                if (ws_usageTime != 0 || dp_usageTime != 0 || tp_usageTime != 0)
                {
                    UpdateWashPumpTimers(ws_usageTime, dp_usageTime, tp_usageTime);
                }

                if (CommonSettings.Write_To_Console) {
                    Console.WriteLine(string.Format(" *** Wash Pump for DrainRack using TRAY_PUMP RunTime :: {0} s *** ", tp_usageTime));
                }
            }

            if (inDescriptionMode)
            {
                return CompletionCode.SUCCESS;
            }
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.Wash_Timer, string.Format("{0},{1},{2},{3}", periTime, washTime, drainTime, trayTime));
            return this.SendCommand("p", periTime, washTime, drainTime, trayTime).CompletionCode;
        }

        /// <summary>Update the PowerOn WashPump Usage values </summary>
        private void UpdateWashPumpTimers(int inletTime = 0, int drainTime = 0, int trayTime = 0)
        {
            // The inlet seconds are added to the workflow run-time total even in demo mode; the
            // usage counters and stopwatch resets follow only outside demo mode or with testpump
            // set. A stopwatch whose booked seconds come to 0 is not reset and keeps its
            // milliseconds.
            WF_RUN_TIME.washPumpTime += inletTime;
            if (Mode.IsDemo && !testpump)
            {  return;  }

            if (inletTime > 0)
            {
                stopwatch_WashPump.Reset();
                Usage.Instance.AddValue(Usage.Data.WP, inletTime);
            }
            if (drainTime > 0)
            {
                stopwatch_DrainPump.Reset();
                Usage.Instance.AddValue(Usage.Data.DP, drainTime);
            }
            // Tray Pump
            if (trayTime > 0)
            {
                stopwatch_TrayPump.Reset();
                Usage.Instance.AddValue(Usage.Data.TP, trayTime);
            }
        }

        #endregion

        /// <summary>
        /// Keeps non-accessory rack classes that pass the type test built from "RACK" and "TUBE"
        /// and whose MatSpan is at most max_rack_mat_span; a limit of 2 excludes a span-3 rack.
        /// </summary>
        public List<DbRackClass> CompatibleRacks(int max_rack_mat_span )
        {
            List<DbRackClass> rackClasses = new List<DbRackClass>();
            foreach (DbRackClass rackClass in SysData.UofW.RackClasses.GetAll())
            {
                if (rackClass.IsAccessory == false &&
                    rackClass.IsType(_STR.Cat("RACK", "TUBE"),-1,null,-1, true) &&
                    rackClass.MatSpan <= max_rack_mat_span)
                {
                    rackClasses.Add(rackClass);
                }
            }
            return rackClasses;
        }


        /// <summary>
        /// Acts only when EEPROM address 436 reads below 1. Outside demo mode it writes 1700 there,
        /// writes 0 to address 15, sends soft reset "N" followed by a 5 s pause, and reloads
        /// calibration. Each step sets a bit in resultCode: 1, 16, 256 and 4096. Full success shows
        /// a message and ends the process for a restart; a partial result shows which steps failed.
        /// Demo mode runs the same sequence without the address 15 write and does not restart.
        /// </summary>
        public void Set_FInit_In_EEPROM() {
            int fInitVal = this.ReadEEPROM_asInt(436);
            if (Mode.IsDemo == false)
            {
                if (fInitVal < 1)
                {
                    // Step 1: Write out 1700 to EEPROM
                    // Step 2: Write out 0 to EEPROM daltaRa == Not Locked
                    // Step 3: SoftReset
                    // Step 4: LoadCalibData

                    // Step 1: Write out 1700 to EEPROM
                    short resultCode = 0;
                    // Post-decrement makes these loops run up to four times for a counter of 3,
                    // and six times for 5.
                    int retryCounter = 3;

                    do
                    {
                        if (this.WriteEEPROMAsInt(436, 1700) && this.ReadEEPROM_asInt(436) == 1700)
                        {
                            resultCode |= 1;
                            break;
                        }
                        Thread.Sleep(75);
                    } while (retryCounter-- > 0);

                    retryCounter = 3;
                    do
                    {
                        // Step 2: Set EEPROM Unlocked
                        if (this.WriteEEPROMAsInt(15, 0) && this.ReadEEPROM_asInt(15) == 0)
                        {
                            resultCode |= 16;
                            break;
                        }
                        Thread.Sleep(75);
                    } while (retryCounter-- > 0);

                    retryCounter = 3;
                    do
                    {
                        // Step 3: SoftReset signal to reboot daltaRa Workstation
                        if (this.SendCommand("N").CompletionCode == CompletionCode.SUCCESS)
                        {
                            resultCode |= 256;
                            Thread.Sleep(5000);
                            break;
                        }

                        Thread.Sleep(75);
                    } while (retryCounter-- > 0);

                    // Step 4: Load the calibration data
                    retryCounter = 5;
                    CalibLoad loadCalibRet = CalibLoad.FAILED;
                    do
                    {
                        try
                        {
                            loadCalibRet = Calibration.Instance.LoadCalibData(true, true, true);
                        }
                        catch
                        {
                            loadCalibRet = CalibLoad.FAILED;
                        }

                        if (loadCalibRet == CalibLoad.LOADED)
                        {
                            resultCode |= 4096;
                            break;
                        }

                        Thread.Sleep(1000);
                    } while (retryCounter-- > 0);

                    String success_Or_Fail;
                    // 4369 is 1 + 16 + 256 + 4096, meaning all four steps passed.
                    if (resultCode == 4369) {
                        debugService.WriteDebugInfo(String.Format("Successfully updated F_INIT in EEPROM to {0}", 1700));

                        debugService.WriteDebugInfo("Software Restart Required");
                        success_Or_Fail = "An update for daltaRa was successfully completed.\nA restart of the software is now required.\n\nUpon restarting, a Calibration is required before using the daltaRa.Click OK to exit software then manually restart.";

                        MessageBox.Show(new Form() { TopMost = true }, success_Or_Fail, "Update Succeeded", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        Environment.Exit(0);
                        return;

                    } else {
                        bool step1 = ((resultCode & 1) == 1);
                        bool step2 = ((resultCode & 16) == 16);
                        bool step3 = ((resultCode & 256) == 256);
                        bool step4 = ((resultCode & 4096) == 4096);

                        String debugErrMsg = String.Format("F_INIT:{0}  CAL_DATE:{1}  SOFT_RESET:{2}  LOAD_CALIB:{3}", step1 ? "Pass" : "Fail", step2 ? "Pass" : "Fail", step3 ? "Pass":"Fail", step4 ? "Pass":"Fail");
                        String _errMsg = String.Format("Set_FInit_In_EEPROM() Failed. {0}", debugErrMsg);
                        debugService.WriteDebugError(_errMsg);
                        //Show user some visual confirmation of what the error was...
                        String visualErrorInfo = String.Format("0x{0}{1}{2}{3}", step1 ? "1" : "0", step2 ? "1" : "0", step3 ? "1" : "0", step4 ? "1" : "0");

                        success_Or_Fail = "daltaRa update failed. \n\n     Error Info-> [Set_FInit_In_EEPROM() Failed. Err:" + visualErrorInfo + "]\n\nContact Tech Support and quote the above 'Error Info'.\nClick OK to continue...";

                        MessageBox.Show(new Form() { TopMost = true }, success_Or_Fail, "Update Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }

                }
            } else if (Mode.IsDemo == true)
                if (fInitVal < 1)
                {
                    // Demo variant with three steps: success is 0x0111 (1 + 16 + 256), and the
                    // calibration step counts only when LoadCalibData returns SUCCESS rather than
                    // LOADED.
                    short resultCode = 0;
                    int retryCounter = 3;

                    do
                    {
                        if (this.WriteEEPROMAsInt(436, 1700) && this.ReadEEPROM_asInt(436) == 1700)
                        {
                            resultCode |= 1;
                            break;
                        }
                        Thread.Sleep(75);
                    } while (retryCounter-- > 0);

                    retryCounter = 3;
                    do
                    {
                        if (this.SendCommand("N").CompletionCode == CompletionCode.SUCCESS)
                        {
                            resultCode |= 16;
                            Thread.Sleep(5000);
                            break;

                        }

                        Thread.Sleep(75);
                    } while (retryCounter-- > 0);

                    retryCounter = 5;
                    CalibLoad loadCalibRet = CalibLoad.FAILED;
                    do
                    {
                        try
                        {
                            loadCalibRet = Calibration.Instance.LoadCalibData(true, true, true);
                        }
                        catch
                        {
                            loadCalibRet = CalibLoad.FAILED;
                        }

                        if (loadCalibRet == CalibLoad.SUCCESS)
                        {
                            resultCode |= 256;
                            break;
                        }

                        Thread.Sleep(1000);
                    } while (retryCounter-- > 0);

                    if (resultCode == 0x0111)
                    {
                        debugService.WriteDebugInfo(String.Format("Successfully updated F_INIT in EEPROM to {0} for dongle.", 1700));
                        debugService.WriteDebugInfo("Software Restart Not Required");
                        return;
                    }
                    else
                    {
                        bool step1 = ((resultCode & 1) == 1);
                        bool step2 = ((resultCode & 16) == 16);
                        bool step3 = ((resultCode & 256) == 256);

                        String debugErrMsg = String.Format("F_INIT:{0}  SOFT_RESET:{1}  LOAD_CALIB:{2}", step1 ? "Pass" : "Fail", step2 ? "Pass" : "Fail", step3 ? "Pass" : "Fail");
                        String _errMsg = String.Format("Set_FInit_In_EEPROM() Failed for dongle. {0}", debugErrMsg);
                        debugService.WriteDebugError(_errMsg);
                        String visualErrorInfo = String.Format("0x{0}{1}{2}", step1 ? "1" : "0", step2 ? "1" : "0", step3 ? "1" : "0");

                        String success_Or_Fail = "Dongle update failed. \n\n     Error Info-> [Set_FInit_In_EEPROM() Failed. Err:" + visualErrorInfo + "]\n\nContact Tech Support and quote the above 'Error Info'.\nClick OK to continue...";

                        MessageBox.Show(new Form() { TopMost = true }, success_Or_Fail, "Update Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }
        }



        /// <summary>
        /// Acts only when initialised. It waits in 10 ms sleeps while either
        /// m_secondaryThreadIsWaiting or m_sendingCommand is set, then sends "z,0" up to eight
        /// times until a non-null reply arrives. A null or non-SUCCESS reply is logged and returns
        /// 0; success records 0 as the last auto-adjust setting and returns 1.
        /// </summary>
        public int ResetAutoFlowRateToDefault()
        {

            if (Instance.IsInitialized)
            {
                SamplerResponse response = null;
                var numOfTries = 8;
                int autoAdjustSetting = 0;

                do
                {
                    // This will wait until the secondary thread is in a waiting state AND there is no command in progress...
                    System.Threading.Thread.Sleep(10);
                } while (m_secondaryThreadIsWaiting || m_sendingCommand);

                do
                {
                    response = Instance.SendCommand_Command("z" + "," + autoAdjustSetting, false, true);

                    if (response != null)
                    {
                        break;
                    }
                    Thread.Sleep(20);
                } while (--numOfTries > 0);

                if (response == null)
                {
                    string msg = string.Format("Could not set to {0}. Sampler returned [NULL].", autoAdjustSetting);
                    debugService.WriteDebugError("Reset:   Setting:SPEed_Auto_Adjust_Flowrate -> " + msg);
                    return 0;
                }
                else {
                    if (response.CompletionCode != CompletionCode.SUCCESS)
                    {
                        string msg = string.Format("Could not set to {0}. Sampler returned {1}.", autoAdjustSetting, Instance.GetCompletionCodeAsString(response.CompletionCode));
                        debugService.WriteDebugError("Reset:   Setting:SPEed_Auto_Adjust_Flowrate -> " + msg);
                        return 0;
                    }
                }

                AppGlobals.lastSet_AutoAdjustFlowrate = autoAdjustSetting;

                new DebugService().WriteDebug("Reset:   Setting:SPEed_Auto_Adjust_Flowrate -> " + "Set to " + autoAdjustSetting.ToString() + ".");
                return 1;
            } else{
                return 0;
            }
        }

        /// <summary>
        /// Parses the ActiveInfo_ToolEngaged setting as an integer state: TRUE gives true, FALSE or
        /// any other value gives false, and a non-numeric value throws.
        /// </summary>
        public Boolean IsToolEngaged() {
            SysSettings.TOOL_ENGAGEMENT_STATE toolEngagedValue = (SysSettings.TOOL_ENGAGEMENT_STATE)Convert.ToInt32(SysData.UofW.Settings.GetSingle("ActiveInfo_ToolEngaged").Value);

            if (toolEngagedValue == SysSettings.TOOL_ENGAGEMENT_STATE.FALSE) {
                return false;
            }
            else if (toolEngagedValue == SysSettings.TOOL_ENGAGEMENT_STATE.TRUE) {
                return true;
            }
            return false;
        }
    }
}
