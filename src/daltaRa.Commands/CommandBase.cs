/*
 * Keeps the shared, mostly static state and helper routines that workflow commands read and write
 * while a run is validated, executed or resumed. LoadSettings and InitCalibratedPositions copy
 * settings-table and calibration values into static fields that motion code later reads. The
 * active-tool, sub-tool, needle-insert and deck-position properties mirror their values into
 * ActiveInfo_* settings rows outside Resume mode, and SetActiveToolFromDB reads those rows back.
 * Geometry helpers combine tool and sub-tool lengths, feet thickness and calibrated offsets into
 * needle-tip heights and safe Z targets. The PauseSystem family blocks the command thread in sleep
 * loops on the shared Paused and abortNow flags, while Graphic, Message and wfMessageRouter push
 * status to the UI, with ProcessMode gating most of these side effects.
 */
namespace daltaRa.Commands
{
    using System;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;
    using System.Threading;
    using System.Runtime.CompilerServices;
    using daltaRa.Common;
    using static daltaRa.Common.TaskData;
    using daltaRa.BusinessLayer.AuditTrails;
    using daltaRa.Sampler;
    using System.Windows.Forms;
    using daltaRa.Data;
    using static daltaRa.Common.WF_RUN_TIME;
    using static daltaRa.Common.DeckGroups;
    using daltaRa.BusinessLayer.Debug;
    using daltaRa.BusinessLayer.WorkflowReports;
    using daltaRa.Database;
    using System.Reflection;
    using static daltaRa.Sampler.AccessoryRead;
    using daltaRa.Database.WorkflowReports;
    

    /// <summary>
    /// This class assigns values from the database (settings) to local variables
    /// </summary>
    public class CommandBase
    {
        #region Constructors
        /// <summary>
        /// Fallback that Home passes to Settings.GetInt when it reads the "SpeedZ" setting.
        /// </summary>
        private const int K_DEFAULT_SPEED_Z = 10;
        public const float K_DEFAULT_NEEDLETOP_F = 5.2f;
        /// <summary>
        /// In this class it appears only in the third diagnostic value that NeedleTipPosAboveDeck
        /// prints to the console, as a fixed exchange-to-deck distance.
        /// </summary>
        public const int K_XCHANGE_TO_DECK = 350;
        public const float NEEDLE_VARIATION_COMPENSATION = 2f;
        public const float DEFAULT_NEEDLE_TIP_RINSE_TIME = 5f;

        // Other names the commands give the MoveCommands sentinels: a position or speed that
        // leaves its axis as it is, and a pot (motor current) that is left as it is.
        public const float Dont_Set = MoveCommands.NoMove;
        public const float NOT_MOVING = MoveCommands.NoMove;
        public const float SPEED_NOT_SPECIFIED = MoveCommands.NoSpeed;
        public const int DEFAULT_X_BRAKE = MoveCommands.NoPort;
        public const int DEFAULT_Y_BRAKE = MoveCommands.NoPort;
        public const int DEFAULT_R_BRAKE = MoveCommands.NoPort;
        public const int DEFAULT_B_BRAKE = MoveCommands.NoPort;
        public const int pickup_siring_pickup_xstepper_guardVLevelNum = MoveCommands.NoPort;
        public const int pickup_siring_pickup_rstepper_guardVLevelNum = MoveCommands.NoPort;
        public const int pickup_siring_pickup_pstepper_guardVLevelNum = MoveCommands.NoPort;
        public const int pickup_siring_park_xstepper_guardVLevelNum = MoveCommands.NoPort;
        // What a move waits for: all axes.
        public const string FEET_TYPE_TO_MOVE = "All";
        // A rack height or needle extend that is not set (the database default).
        public const float DONT_MODIFY = -1f;

        /// <summary>
        /// When the LH task closes the Eppendorf lids: "AFTER DISPENSE", "AT TASK COMPLETION" or
        /// empty (never).
        /// </summary>
        public static string CloseEppendorfLid = string.Empty;
        /// <summary>
        /// Instance rack collection that is separate from the static DeckData.gWFRacks.
        /// GetCurrentRackIndex, Get_WF_Rack and GetCurrentRackClass read it, so it must be assigned
        /// through Racks before any of them is called.
        /// </summary>
        private wfRacks m_racks;

        /// <summary>
        /// One service instance is shared by every command. AddWFReportEvent hands each event to it
        /// as the event happens, and SaveWFReportEvents later asks it to store all of them
        /// together.
        /// </summary>
        private static readonly IWorkflowReportsService _workflowReportsService = new WorkflowReportsService();

        // Use this CommandLogsService instance throughout this application for Command Logs.
        public static readonly daltaRa.Common.CommandLogs.CommandLogsService CommandLogsService = new daltaRa.Common.CommandLogs.CommandLogsService();

        /// <summary>
        /// Backing store for WorkflowId, shared by all commands because it is static.
        /// </summary>
        private static string m_workflowId = string.Empty;


        /// <summary>
        /// Builds one report event from the current WorkflowRunTimeData snapshot plus the three
        /// given texts, with the time stamp taken as UTC ticks. In Validate mode nothing is
        /// recorded, so a dry run leaves no report trail.
        /// </summary>
        public static void AddWFReportEvent(string taskProcedureAction, string taskProcedureActionElement, string workflowReportEventDetails)
        {
            if (CommandBase.ProcessMode == EnumProcessMode.Validate)
                return;

            // The three chained assignments also write the passed action, element and details back
            // into WorkflowRunTimeData, so the run-time data shows the latest event's values after
            // this call, even for code that reads it without going through the report.
            DbWorkflowReportEvent wfReportEventEntity = new DbWorkflowReportEvent
            {
                TimeStamp = DateTime.Now.ToUniversalTime().Ticks,
                WorkflowRunId = WorkflowRunTimeData.WorkflowRunID,
                WorkflowStatus = WorkflowRunTimeData.WorkflowStatus,
                WorkflowProcess = WorkflowRunTimeData.WorkflowProcess,
                TaskGroupIndex = WorkflowRunTimeData.TaskGroupIndex,
                TaskIndex = WorkflowRunTimeData.TaskIndexInTaskGroup,
                TaskName = WorkflowRunTimeData.TaskName,
                TaskProcedure = WorkflowRunTimeData.TaskProcedure,
                TaskProcedureAction = WorkflowRunTimeData.TaskProcedureAction = taskProcedureAction,
                TaskProcedureActionElement = WorkflowRunTimeData.TaskProcedureActionElement = taskProcedureActionElement,
                WorkflowReportEventDetails = WorkflowRunTimeData.WorkflowReportEventDetails = workflowReportEventDetails
            };
            
            _workflowReportsService.AddWFReportEvent(wfReportEventEntity);
        }
        /// <summary>
        /// Flushes the collected report events only in Run or Resume mode. In Validate or any other
        /// mode the events stay in the service and the run record is not touched.
        /// </summary>
        public static void SaveWFReportEvents()
        {
            // Batch-save the workflow report data.
            if (CommandBase.ProcessMode == EnumProcessMode.Run || CommandBase.ProcessMode == EnumProcessMode.Resume)
            {
                _workflowReportsService.SaveWFReportEvents();
                // Runs after the batch save, updating the failure reason of the run identified by
                // WorkflowRunTimeData.WorkflowRunID.
                WFData.UofW.WfRun.UpdateWFRunFailureReason(WorkflowRunTimeData.WorkflowRunID, true);
            }
        }

        
        /// <summary>
        /// Instances carry only the Racks collection; nearly all state in this class is static and
        /// shared across instances.
        /// </summary>
        public CommandBase()
        {
        }

        /// <summary>
        /// Replaces the raw tool-rack pickup and park fields with values based on the calibration
        /// offsets. The fields it writes are also written by LoadSettings, so a later forced
        /// LoadSettings puts back the uncalibrated values and this method must be called again
        /// afterwards.
        /// </summary>
        public void InitCalibratedPositions()
        {
            if (!Mode.IsDemo)
            {
                // A ToolRackOffset_Y of exactly zero is read as "calibration not loaded yet".
                // Calibration is then loaded once, and if loading fails the method returns with
                // every field unchanged.
                if (Calibration.Instance.ToolRackOffset_Y == 0f)
                {
                    CalibLoad calibLoadStatus = Calibration.Instance.LoadCalibData(false, false, true);
                    if (calibLoadStatus == CalibLoad.ERR_LOAD_NOT_OK)
                        return;
                }
                m_Tool_Park_Y_Backoff = SysData.UofW.Settings.GetSingle("Tool_Park_Y_Backoff").SingleValue;
                m_Tool_Pickup_Y = Calibration.Instance.ToolRackOffset_Y;
                m_Tool_Pickup_Z = Calibration.Instance.ToolRackOffset_Z;
                // Extract height sits 5 below the calibrated pickup Z and park height 10 below it.
                // For example, a calibrated Z offset of 40 gives pickup 40, extract 35 and park
                // 30.
                m_Tool_Extract_Z = m_Tool_Pickup_Z - 5f;
                m_Tool_Park_Y = Calibration.Instance.ToolRackOffset_Y;
                m_Tool_Park_Z = Calibration.Instance.ToolRackOffset_Z - 10f;
                // First tool X is the raw setting shifted by the calibrated X offset, for example
                // 12 + 3 = 15. LoadSettings stores the raw 12 on its own.
                m_Tool_First_X = SysData.UofW.Settings.GetSingle("Tool_First_X").SingleValue + Calibration.Instance.ToolRackOffset_X;
            }
            else
            {
                // Demo mode uses fixed pickup and park values. m_Tool_First_X, m_Tool_Extract_Z
                // and m_Tool_Park_Y_Backoff keep whatever LoadSettings last put in them.
                m_Tool_Pickup_Y = -32f;
                m_Tool_Pickup_Z = 33f;
                m_Tool_Park_Y = -31;
                m_Tool_Park_Z = 23f;
            }
        }
        
        /// <summary>
        /// Set only at the end of LoadSettings, so settings are read once per process unless a
        /// forced reload is requested.
        /// </summary>
        private static bool settingsLoaded = false;
        public static float maxPos_F = 120f;
        public static int   SpeedPickupOffset = 0;
        /// <summary>
        /// Clearance that Optimized_Zpos adds above each rack's object height and to volume-derived
        /// heights.
        /// </summary>
        public static float MinSkimOffset = 10f;

        /// <summary>
        /// These static fields stay at zero until LoadSettings runs; the tool pickup and park
        /// values may then be replaced by InitCalibratedPositions. m_SystemLock_Y, m_exposedPiercer
        /// and the scan Y/Z/R fields are not among the values LoadSettings reads.
        /// </summary>
        public static float m_Foot_Aligned_R = 0f;
        public static float m_Foot_Tool_Clear_R = 0f;
        public static float m_Foot_NeedlePickup_R = 0f;
        public static float m_Tool_First_X = 0f;
        public static float m_Tool_Spacing_X = 0f;
        public static int m_SystemLock_Pos = 0;
        public static float m_SystemLock_Y = 0f;
        public static float m_SystemLock_Z = 0f;
        public static float m_Tool_PrePickup_Z = 0f;
        public static float m_Tool_Pickup_Y = 0f;
        public static float m_Tool_Pickup_Z = 0f;
        public static float m_Tool_Extract_Z = 0f;
        public static float m_Foot_NeedleEngage = 0f;
        public static float m_Plunger_PreEngage_P = 0f;
        public static int m_Tool_PickupRetry = 0;
        public static float m_Tool_Park_Y = 0f;
        public static float m_Tool_Park_Z = 0f;
        public static float m_Foot_ParkPos_F = 0f;
        public static float m_Foot_NeedleDisengage_F = 0f;
        public static int m_Tool_ParkRetry = 0;
        public static float m_Tool_Park_Y_Backoff = 0f;
        public static float m_Foot_Disengaged_R = 0f;
        public static float m_Foot_Bumper_Space = 0f;
        public static float m_Foot_PiercerLength = 0f;
        public static float m_Foot_Thickness = 0f;
        public static float m_exposedPiercer = 0f;
        public static float m_Tool_CouplingHeight = 0f;
        /// <summary>
        /// Stored as a fraction rather than a percent: a setting of 10 becomes 0.1.
        /// </summary>
        public static float m_Tool_BufferPercent = 0f;
        public static float m_Foot_Object_Offset = 0f;
        public static float m_Tool_Scan_Y = 0f;
        public static float m_Tool_Scan_Z = 0f;
        public static float m_Rack_Scan_Y = 0f;
        public static float m_Rack_Scan_R = 0f;
        public static float m_Wash_X = 0f;
        public static float m_Wash_Y = 0f;
        public static float m_Wash_Foot_Offset = 0f;
        public static float m_Wash_Foot_SPEedOffset = 0f;
        public static float m_Wash_Height = 0f;
        public static float m_Waste_Y = 0f;
        public static float m_Home_X = 0f;
        public static float m_SPEed_Wash_X = 0f;
        public static float m_SPEed_Waste_X = 0f;

        public static float defaultToolLength = 93.5f;
        public static System.Diagnostics.Stopwatch SampleTimer = new System.Diagnostics.Stopwatch();
        public static bool StirrerIsRequiredByWorkflow = false;
        /// <summary>
        /// Filled by a static initializer, so the settings database is read the first time any
        /// CommandBase member is touched. If that read throws, the type fails to initialise with a
        /// TypeInitializationException. LoadSettings(true) does not refresh it.
        /// </summary>
        public static float DEFAULT_NEEDLE_TIP_RINSE_INSERT = SysData.UofW.Settings.GetSingle("Prime_NeedleRinseInsert").SingleValue;
        
        /// <summary>
        /// Reads/Assigns values from the database
        /// Modify these settings in Settings table of SQL daltaRaSys database only when you are certain there is no such way in the UI!
        /// This is a fundamental class and any changes to the settings can cause serious problems that will affect the whole system
        /// Please check with Sr SW Engineer before changing these settings, you can directly run SQL commands, but make sure that the new values do not cause fatal problems
        /// </summary>
        /// <param name="forceLoad"></param>
        public static void LoadSettings(bool forceLoad = false)
        {
            // Runs its body once per process; forceLoad re-reads every value, for example after
            // settings were edited. Axis speeds are read as integers into the shared Speed fields,
            // and other values as floats or integers as their names show.
            if (!settingsLoaded || forceLoad)
            {
                Speed.X = SysData.UofW.Settings.GetSingle("Speed_Move_X").IntegerValue;
                Speed.Y = SysData.UofW.Settings.GetSingle("Speed_Move_Y").IntegerValue;
                Speed.Z = SysData.UofW.Settings.GetSingle("Speed_Move_Z").IntegerValue;
                Speed.F = SysData.UofW.Settings.GetSingle("Speed_Move_F").IntegerValue;
                Speed.G = SysData.UofW.Settings.GetSingle("Speed_Move_G").IntegerValue;
                Speed.R = SysData.UofW.Settings.GetSingle("Speed_Move_R").IntegerValue;
                Speed.P = SysData.UofW.Settings.GetSingle("Speed_Move_P").IntegerValue;
                Speed.FZ = SysData.UofW.Settings.GetSingle("Speed_Move_FZ").IntegerValue;
                SpeedPickupOffset = SysData.UofW.Settings.GetSingle("Speed_Pickup_Offset").IntegerValue;

                m_Foot_Aligned_R = SysData.UofW.Settings.GetSingle("Foot_Aligned_R").SingleValue;
                m_Foot_NeedlePickup_R = SysData.UofW.Settings.GetSingle("Foot_NeedlePickup_R").SingleValue;
                m_Foot_Tool_Clear_R = SysData.UofW.Settings.GetSingle("Foot_Tool_Clear_R").SingleValue;

                m_Tool_First_X = SysData.UofW.Settings.GetSingle("Tool_First_X").SingleValue;
                m_Tool_Spacing_X = SysData.UofW.Settings.GetSingle("Tool_Spacing_X").SingleValue;
                m_SystemLock_Pos = SysData.UofW.Settings.GetSingle("SystemLock_Pos").IntegerValue;
                m_SystemLock_Z = SysData.UofW.Settings.GetSingle("SystemLock_Z").SingleValue;

                m_Tool_PrePickup_Z = SysData.UofW.Settings.GetSingle("Tool_PrePickup_Z").SingleValue;
                m_Tool_Extract_Z = SysData.UofW.Settings.GetSingle("Tool_Extract_Z").SingleValue;
                m_Foot_NeedleEngage = SysData.UofW.Settings.GetSingle("Foot_NeedleEngage").SingleValue;
                m_Plunger_PreEngage_P = SysData.UofW.Settings.GetSingle("Plunger_PreEngage_P").SingleValue;
                m_Tool_PickupRetry = SysData.UofW.Settings.GetSingle("Tool_PickupRetry").IntegerValue;

                m_Tool_Park_Y = SysData.UofW.Settings.GetSingle("Tool_Park_Y").SingleValue;
                m_Tool_Park_Z = SysData.UofW.Settings.GetSingle("Tool_Park_Z").SingleValue;
                m_Foot_ParkPos_F = SysData.UofW.Settings.GetSingle("Foot_ParkPos_F").SingleValue;
                m_Foot_NeedleDisengage_F = SysData.UofW.Settings.GetSingle("Foot_NeedleDisengage_F").SingleValue;
                m_Tool_ParkRetry = SysData.UofW.Settings.GetSingle("Tool_ParkRetry").IntegerValue;

                m_Foot_Disengaged_R = SysData.UofW.Settings.GetSingle("Foot_Disengaged_R").SingleValue;
                m_Foot_Bumper_Space = SysData.UofW.Settings.GetSingle("Foot_Bumper_Space").SingleValue;

                m_Foot_PiercerLength = SysData.UofW.Settings.GetSingle("Foot_PiercerLength").SingleValue;
                m_Foot_Thickness = SysData.UofW.Settings.GetSingle("Foot_Thickness").SingleValue;

                m_Tool_CouplingHeight = SysData.UofW.Settings.GetSingle("Tool_CouplingHeight").SingleValue;
                // Converts the stored percent to a fraction, so 25 becomes 0.25.
                m_Tool_BufferPercent = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue / 100f;

                m_Foot_Object_Offset = SysData.UofW.Settings.GetSingle("Foot_Object_Offset").SingleValue;

                m_Wash_X = SysData.UofW.Settings.GetSingle("Wash_X").SingleValue;
                m_Wash_Y = SysData.UofW.Settings.GetSingle("Wash_Y").SingleValue;
                m_Wash_Foot_Offset = SysData.UofW.Settings.GetSingle("Wash_Foot_Offset").SingleValue;
                m_Wash_Foot_SPEedOffset = SysData.UofW.Settings.GetSingle("Wash_Foot_SPEed_Offset").SingleValue;
                m_Wash_Height = SysData.UofW.Settings.GetSingle("Wash_Height").SingleValue;
                m_Waste_Y = SysData.UofW.Settings.GetSingle("Waste_Y").SingleValue;
                m_Home_X = SysData.UofW.Settings.GetSingle("Home_X").SingleValue;
                m_SPEed_Wash_X = SysData.UofW.Settings.GetSingle("SPEed_Wash_X").SingleValue;
                m_SPEed_Waste_X = SysData.UofW.Settings.GetSingle("SPEed_Waste_X").SingleValue;

                // The flag is set last. If any GetSingle call above throws, settingsLoaded stays
                // false and the next call repeats the whole load.
                settingsLoaded = true;
            }
        }
        #endregion

        #region CommandBase Properties
        /// <summary>
        /// Central mode switch read throughout this class. Validate suppresses report events, only
        /// Run fires graphics and performs real plunger waits, and Resume suppresses writing the
        /// ActiveInfo settings rows.
        /// </summary>
        public static EnumProcessMode ProcessMode { get { return m_processMode; } set { m_processMode = value; } }
        private static EnumProcessMode m_processMode = EnumProcessMode.Unknown;
        /// <summary>
        /// Task identifier copied into message dialog events by ShowMessageDialog.
        /// </summary>
        protected static string m_taskID = String.Empty;
        public static string WorkflowId
        {
            get => m_workflowId;
            set => m_workflowId = value;
        }
        #endregion

        #region daltaRa Access

        /// <summary>
        /// Maximum piercer protrusion is Total_PiercerLength minus the bumper-corrected feet
        /// thickness. With a total of 30, Feet_Thickness 12 and bumper offset 2, the result is 30 -
        /// (12 - 2) = 20. A zero bumper offset triggers a calibration load, whose result is
        /// ignored.
        /// </summary>
        public static float MaxPiercerProtrusion()
        {
            // ensure that data loaded
            if (Calibration.Instance.Bumper_Offset == 0f && !Mode.IsDemo)
            {
                // Continue even if it fails and use default value
                Calibration.Instance.LoadCalibData(false, false, true);
            }

            float fuPiercerExtendMax = SysData.UofW.Settings.GetSingle("Total_PiercerLength").SingleValue - CommandBase.ActualFeetThickness();
            return fuPiercerExtendMax;
        }

        public static float CurrentPiercerProtrusion()
        {
            // Subtracts the sampler's current feet separation and never returns below zero. With a
            // maximum of 20, a separation of 8 gives 12, and a separation of 25 gives 0.
            float fuPiercerExtend = MaxPiercerProtrusion() - daltaRaSampler.Instance.FeetSeparation();
            if (fuPiercerExtend < 0f)
                return 0f;
            else
                return fuPiercerExtend;
        }

        /// <summary>
        /// Feet thickness corrected by the calibrated bumper offset, for example 12 - 2 = 10. In
        /// Validate mode with no calibration loaded it returns the raw setting without touching
        /// calibration. In demo mode, or when loading leaves the offset at zero, the subtraction
        /// removes nothing.
        /// </summary>
        public static float ActualFeetThickness()
        {
            if (Calibration.Instance.Bumper_Offset == 0f)
            {
                if (CommandBase.ProcessMode == EnumProcessMode.Validate)
                {
                    return SysData.UofW.Settings.GetSingle("Feet_Thickness").SingleValue;
                }
                else if (!Mode.IsDemo)
                {
                    Calibration.Instance.LoadCalibData(false, false, true);
                }                    
            }
            return SysData.UofW.Settings.GetSingle("Feet_Thickness").SingleValue - Calibration.Instance.Bumper_Offset;
        }

        /// <summary>
        /// Convenience accessor for the sampler singleton.
        /// </summary>
        public daltaRaSampler TheSampler { get { return daltaRaSampler.Instance; } }

        public wfRacks Racks
        {
            get { return m_racks; }
            set { m_racks = value; }
        }

        /// <summary>
        /// Static wash parameters set by the commands for the current task and read later by other
        /// commands; they are not reset by anything in this class.
        /// </summary>
        public static bool ForExtraWashes
        {
            get { return m_forExtraWashes; }
            set { m_forExtraWashes = value; }
        }

        public static string WashMethod { get { return m_washMethod; } set { m_washMethod = value; } }
        public static bool WashInWashStation { get { return m_washInWashStation; } set { m_washInWashStation = value; } }

        /// <summary>
        /// Used for Sample Manager-enabled Kingfisher and Mosquito dispensing
        /// </summary>
        public static bool AspirateFromGroupDispenseToWashStation { get { return m_aspirateFromGroupDispenseToWashStation; } set { m_aspirateFromGroupDispenseToWashStation = value; } }
        public static wfDeckGroup WashSource { get { return m_washSource; } set { m_washSource = value; } }
        public static wfDeckGroup WashWaste { get { return m_washWaste; } set { m_washWaste = value; } }
        /// <summary>
        /// -1 means no wash port has been chosen.
        /// </summary>
        public static int WashPort { get { return m_washPort; } set { m_washPort = value; } }
        public static wfDeckGroup PrimeTo_DeckGroup { get { return m_prime_ToDeckGroup; } set { m_prime_ToDeckGroup = value; } }
        public static string DiscardGroup { get { return m_discardGroup; } set { m_discardGroup = value; } }

        private static wfDeckGroup m_washSource = null;
        private static wfDeckGroup m_washWaste = null;
        private static int m_washPort = -1;
        private static wfDeckGroup m_prime_ToDeckGroup = null;
        private static string m_discardGroup = string.Empty;
        private static bool m_forExtraWashes = false;
        private static string m_washMethod = "";
        private static bool m_washInWashStation = false;
        private static bool m_aspirateFromGroupDispenseToWashStation = false;

        /// <summary>
        /// Current task function and liquid, shared between commands of the same task.
        /// </summary>
        public static LHFunction TaskFunction { get { return m_taskFunction; } set { m_taskFunction = value; } }
        public static string LiquidID { get { return m_liquidID; } set { m_liquidID = value; } }

        private static LHFunction m_taskFunction = LHFunction.None;
        private static string m_liquidID;
        /// <summary>
        /// Rack the tool is currently working in. Setting ActiveTool_DeckPos to a negative value
        /// clears it, and Needle_Piercer_Extend, YTouchOffset and CurrentRackObjHeight read it.
        /// </summary>
        public static DbRack ActiveRack { get { return m_activeRack; } set { m_activeRack = value; } }
        public static string ActiveSubToolRackID { get { return m_activeSubToolRackID; } set { m_activeSubToolRackID = value; } }
        static public DbRack m_activeRack = null;
        public static string m_activeSubToolRackID = null;

        /// <summary>
        /// Shared list that GetDeckGroupListByObjectType uses when it is given no list. Its entries
        /// are ToShortString texts of deck groups, or a placeholder beginning with "//".
        /// </summary>
        public static List<string> DeckGroupList
        {
            get
            {
                return m_deckGroupList;
            }

            set 
            { 
                m_deckGroupList = value;
            }
        }
        /// <summary>
        /// Null until assigned; nothing in this class creates it.
        /// </summary>
        public static List<SampleDeckGroup> WorkflowSampleDeckGroups
        {
            get
            {
                return m_workflowSampleDeckGroups;
            }

            set
            {
                m_workflowSampleDeckGroups = value;
            }
        }

        private static List<string> m_deckGroupList = new List<string>();
        private static List<SampleDeckGroup> m_workflowSampleDeckGroups = null;

        /// <summary>
        /// Because this is a struct, calling SetData on an element read through a List indexer
        /// changes only a copy. The changed value has to be stored back into the list to take
        /// effect.
        /// </summary>
        public struct SampleDeckGroup
        {
            public bool isSequential;
            public int index;
            public int taskGroupIndex;
            public int taskIndex;
            public string taskName;

            public void SetData(bool _isSequential, int _index, int _taskGroupIndex, int _taskIndex, string _taskName)
            {
                this.isSequential = _isSequential;
                this.index = _index;              
                this.taskGroupIndex = _taskGroupIndex;
                this.taskIndex = _taskIndex;
                this.taskName = _taskName;
            }
        }

        /// <summary>
        /// With fewer than two groups the shared list is cleared in place and left holding only the
        /// placeholder. An empty toolClassID then returns and keeps whatever the list holds.
        /// Otherwise the list is replaced by a new tool-filtered list, so references taken earlier
        /// still point to the old list.
        /// </summary>
        public static void SetDeckGroupList(string toolClassID, wfDeckGroups deckGroups)
        {
            if(deckGroups.Count < 2)
            {
                DeckGroupList.Clear();
                DeckGroupList.Add("//No compatible Deck Groups");
            }
            if (toolClassID == String.Empty)
                return;

            DeckGroupList = GetDeckGroupListByTool(deckGroups, toolClassID);
        }

        /// <summary>
        /// Returns the short strings of the groups whose current rack, at the group's start
        /// position, accepts the object types compatible with the tool class's type and needle
        /// length. An empty tool class ID throws. The result is never empty: when nothing matches,
        /// or the tool class is not found, it holds only the placeholder.
        /// </summary>
        public static List<string> GetDeckGroupListByTool(wfDeckGroups deckGroups, string toolClassID)
        {
            if (toolClassID == String.Empty)
                throw new Exception("Tool class cannot be empty.");


            List<string> deckGroupList = new List<string>();
            //
            // get the tool class
            //
            DbToolClass toolClass = SysData.UofW.ToolClasses.GetSingle(toolClassID);
            if (toolClass != null)
            {
                for (int i = 0; i < deckGroups.Count; ++i)
                {
                    wfDeckGroup dg = deckGroups[i];
                    if (dg != null)
                    {
                        // The compatible object-type string depends only on the tool class, so
                        // every loop pass computes the same value.
                        string toolType = AppGlobals.GetToolCompatibleObjectTypes(toolClass.ToolType, toolClass.NeedleLength);
                        if (dg.CurrentRack.IsType(toolType, dg.StartPos, true))
                            deckGroupList.Add(dg.ToShortString());
 
                    }
                }
            }

            if(deckGroupList.Count == 0)
                deckGroupList.Add("//No compatible Deck Groups");

            return deckGroupList;
        }

        /// <summary>
        /// Builds one string of the matching entries, each prefixed with "|", for example "|A|B"
        /// for two matches. An empty objectType copies every entry, placeholders included.
        /// Otherwise each entry is parsed for a rack index and a position, and the rack at that
        /// index is tested for the object type.
        /// </summary>
        public static string GetDeckGroupListByObjectType(string objectType = "", List<string> deckGroupList = null, bool notType = false)
        {
            if (deckGroupList == null)
                deckGroupList = m_deckGroupList;
            
            StringBuilder sb = new StringBuilder();
            for (int j = 0; j < deckGroupList.Count(); j++)
            {
                if (objectType == "")
                {
                    sb.Append(string.Format("|{0}", deckGroupList[j]));
                    continue;
                }
                // Placeholder entries start with "/" and are never tested against a rack.
                if (!deckGroupList[j].StartsWith("/"))
                {
                    try
                    {
                        // The split fields 4 and 3 are read as the rack index and the position. A
                        // parse failure or a bad index is caught below and only drops that entry.
                        int rackIndex = Convert.ToInt16(MyString.GetSplit(4, deckGroupList[j], ":"));
                        DbRack rack = DeckData.gWFRacks[rackIndex];
                        if (rack != null)
                        {
                            if (rack.RackClass != null)
                            {
                                int pos = Convert.ToInt16(MyString.GetSplit(3, deckGroupList[j], ":"));
                                // The XOR flips the test: with notType false, matching entries are
                                // kept; with notType true, only non-matching ones are.
                                if(rack.IsType(objectType, pos, false) ^ notType)
                                {
                                    sb.Append(string.Format("|{0}", deckGroupList[j]));
                                }
                            }
                        }
                    }
                    catch { }
                }
            }
            // When nothing matched, a placeholder with a hint is returned instead of an empty
            // string. An object type containing "PORT" in any case adds the word "PORT " to the
            // wording.
            if (sb.Length == 0)
            {
                string portStr = "";
                if (objectType.ToUpper().Contains("PORT"))
                    portStr = "PORT ";

                sb.Append(string.Format("//No compatible " + portStr + "Group.{0}Go to Deck Display to create one.", Environment.NewLine));
            }

            return sb.ToString();
        }
        #endregion

        ///////////////////////////////////////
        #region static tool variables
        private static float m_Needle_Piercer_Extend = -1f;
        /// <summary>
        /// Re-reads the default on every access and then, when an active rack is set and its class
        /// value is not -1, uses that rack class's DefaultNeedleExtend instead. The backing field
        /// only holds the last value returned.
        /// </summary>
        public static float Needle_Piercer_Extend
        {
            get
            {
                m_Needle_Piercer_Extend = SysData.UofW.Settings.GetSingle("Needle_Piercer_Extend").SingleValue; // default
                if (ActiveRack != null && ActiveRack.RackClass.DefaultNeedleExtend != -1f)
                    m_Needle_Piercer_Extend = ActiveRack.RackClass.DefaultNeedleExtend; // for particular racks

                return m_Needle_Piercer_Extend;
            }
        }

        public static wfDeckGroup ActiveToolConnectedGroup { get { return m_activeToolConnectedGroup; } set { m_activeToolConnectedGroup = value; } } // CommandBase.cs 
        private static wfDeckGroup m_activeToolConnectedGroup = null;

        /// <summary>
        /// Sets TaskTool to whatever the tool lookup returns for the given serial number.
        /// </summary>
        public static void ToolSerialNo(string ToolSNo)
        {
            TaskTool = SysData.UofW.Tools.GetSingle(ToolSNo, false);
        }

        public static DbTool TaskTool { get { return m_taskTool; } set { m_taskTool = value; } }// CommandBase.cs
        static DbTool m_taskTool = null;

        public static DbSubToolClass TaskSubToolClass { get { return m_taskSubToolClass; } set { m_taskSubToolClass = value; } }// CommandBase.cs
        static DbSubToolClass m_taskSubToolClass = null;

        /// <summary>
        /// Prefers the tool currently held, falls back to the task's tool, and returns null when
        /// neither is set.
        /// </summary>
        public static DbTool CurrentTool()
        {
            if (ActiveTool != null)
            {
                return ActiveTool;
            }
            if (TaskTool != null)
            {
                return TaskTool;
            }
            return null; 
        }

        private static DbTool m_activeTool = null;
        private static string m_toolSNo = string.Empty;

        /// <summary>
        /// Acts on a different tool or on any null assignment; setting the same non-null tool again
        /// does nothing. On change it resets ValidationToolVolume, updates the dispenser type and
        /// cached serial, and, outside Resume, writes the serial to ActiveInfo_ToolSerialNo only
        /// when the stored value differs. A null tool stores an empty serial and ToolNone.
        /// </summary>
        public static DbTool ActiveTool { 
            get { return m_activeTool; }
            set
            {
                if ((value != m_activeTool)||(value == null))
                {
                    m_activeTool = value;
                    ValidationToolVolume  = 0f;
                    if (m_activeTool != null)
                    {
                        m_toolSNo = m_activeTool.SerialNo;
                        ProbeDispenser.dispenserType = m_activeTool.ToolClass.ToolType;
                    }
                    else
                    {
                        m_toolSNo = String.Empty;
                        ProbeDispenser.dispenserType = ToolData.EnumToolType.ToolNone;
                    }

                    if (CommandBase.ProcessMode != EnumProcessMode.Resume)
                    {
                        DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_ToolSerialNo");
                        if (settingE.Value != m_toolSNo)
                        {
                            settingE.Value = m_toolSNo;
                            SysData.UofW.Settings.SaveChanges();
                        }
                    }
                }         
            } 
        }


        /// <summary>
        /// Returns the first tool parked at the position. When that tool's serial starts with "#",
        /// which is the prefix CreateGenericTool uses, the result is null, and later tools are not
        /// checked.
        /// </summary>
        public static DbTool ToolAtPos(int pos)
        {
            List<DbTool> listOfTools = SysData.UofW.Tools.GetAll().ToList();
            foreach (DbTool theTool in listOfTools)
            {
                if (theTool.ParkPosition == pos)
                {
                    if (theTool.SerialNo.StartsWith("#"))
                        return null;
                    else
                        return theTool;
                }
            }
            return null;
        }

        /// <summary>
        /// Search for a generic tool to create (this is called by the PrimeTool command in cases where a generic tool doesn't exist)
        /// </summary>
        /// <param name="toolClassID">A generic tool should be created only if none exist for this tool class (or when the forced flag is used)</param>
        /// <param name="forced">True to forcibly create generic tool</param>
        public static void CreateGenericTool(string toolClassID = "", bool forced = false, bool isRegistered = true)
        {
            // With no class ID, a generic tool is attempted for every non-generic class whose tool
            // type name starts with "XX".
            if (toolClassID == "")
            {
                //
                // generic for all tools
                //
                List<DbToolClass> toolClasses = SysData.UofW.ToolClasses.GetAll().ToList();
                for (int i = 0; i < toolClasses.Count(); i++)
                {
                    if (!toolClasses[i].IsGeneric)
                    {
                        ToolData.EnumToolType type = toolClasses[i].ToolType;
                        if (type.ToString().StartsWith("XX"))
                            CreateGenericTool(toolClasses[i], forced, isRegistered);
                    }
                }
            }
            else
            {
                DbToolClass toolClass = SysData.UofW.ToolClasses.GetSingle(toolClassID);
                // For a given class, a generic tool is attempted only when forced, or when the
                // class is generic and its type name does not start with "XX".
                if (forced || (toolClass.IsGeneric && !toolClass.ToolType.ToString().StartsWith("XX")))
                    CreateGenericTool(toolClass, forced, isRegistered);
            }
        }

        /// <summary>
        /// Search for a generic tool to create (this is called by the PrimeTool command in cases where a generic tool doesn't exist)
        /// </summary>
        /// <param name="toolClass">A generic tool should be created only if none exist for this tool class (or when the forced flag is used)</param>
        /// <param name="forced">True to forcibly create generic tool</param>
        public static void CreateGenericTool(DbToolClass toolClass, bool forced = false, bool isRegistered = true)
        {
            // Creates at most one "#"+ClassID tool for the class; for class "0042" the ID and
            // serial are "#0042". It returns early when such a tool exists. Otherwise the tool is
            // created if forced, or if some existing tool of the class has a non-empty serial and
            // LockedTo "-". It is then audited, added and saved at once.
            AuditTrailsService audit = new AuditTrailsService();

            List<DbTool> tools = SysData.UofW.Tools.GetAll().ToList();

            //
            // Do not create another generic tool if one exists
            //
            if (SysData.UofW.Tools.GetSingle(string.Format("#{0}", toolClass.ToolClassID)) != null)
                return;


            for (int i = 0; i < tools.Count(); i++)
            {
                // Because && binds tighter than ||, forced alone is enough, and the first loop
                // pass then creates the tool even if no tool of this class exists.
                if (forced || (tools[i].ToolClassID == toolClass.ToolClassID) && (tools[i].SerialNo != String.Empty) && (tools[i].LockedTo == "-"))
                {
                    DbTool tool = DbTool.Create(string.Format("#{0}", toolClass.ToolClassID), toolClass.Description);
                    tool.ToolID = string.Format("#{0}", toolClass.ToolClassID);
                    tool.SerialNo = string.Format("#{0}", toolClass.ToolClassID);
                    tool.ToolClass = toolClass;
                    tool.ToolClassID = toolClass.ToolClassID;
                    tool.LockedTo = "-";
                    tool.Name = toolClass.Description;
                    tool.IsRegistered = isRegistered;
                    tool.Version = toolClass.Version.ToString();

                    //
                    // and to virtual tools
                    //
                    tools.Add(tool);
                    // The local list update only affects this loop, and the break below ends it.
                    // The audit entry is written before the database add and save.
                    audit.ReportAction("Register", "Tools", EnumAuditEventLabel.RegisterSuccess.ToString(), new object[] { toolClass.ToolClassID });
                    SysData.UofW.Tools.Add(tool);
                    SysData.UofW.Tools.SaveChanges();
                    tool = null;
                    break;
                }
            }

            tools = null;
        }

        /// <summary>
        /// Check if a generic tool exists for this tool class
        /// </summary>
        /// <param name="toolClassID"></param>
        public static bool GenericToolAvailable(string toolClassID)
        {
            // True when any tool of the class has a non-empty serial and LockedTo "-". Generic "#"
            // tools made by CreateGenericTool meet the same condition, so they count as well.
            List<DbTool> tools = SysData.UofW.Tools.GetAll().ToList();

            for (int i = 0; i < tools.Count(); i++)
            {
                if ((tools[i].ToolClassID == toolClassID) && (tools[i].SerialNo != String.Empty) && (tools[i].LockedTo == "-"))
                {
                    return true;
                }
            }
            return false;
        }
        #endregion

        ///////////////////////////////////////
        public static bool ActiveToolHasNeedle()
        {
            // Needs ActiveTool to be set, since its tool class is read first. The checks run in
            // order: a nozzle type, an exchange tool with a sub-tool, a tool needle longer than
            // 20, then a sub-tool needle longer than 20. For example, a tool needle of 15 with a
            // sub-tool needle of 25 gives true.
            if (m_activeTool.ToolClass.ToolType == ToolData.EnumToolType.XXNozzle)
            {
                return true;
            }

            if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.ExchangeTool)
            {
                if (ActiveSubToolClass != null)
                    return true;
            }

            if (ActiveTool.ToolClass.NeedleLength > 20)
                return true;

            if (ActiveSubToolClass != null)
            {
                if (ActiveSubToolClass.NeedleLength > 20)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// True only for an exchange tool that has no sub-tool attached; requires ActiveTool to be
        /// set.
        /// </summary>
        public static bool ActiveToolCanConnectTo_SPort()
        {
            if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.ExchangeTool)
            {
                if (ActiveSubToolClass == null)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// True for either of the two Luer probe dispenser types; requires ActiveTool to be set.
        /// </summary>
        public static bool ActiveToolIsTypeLuer()
        {
            if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.ProbeDispenserLuerInner ||
                ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.ProbeDispenserLuerOuter)
                return true;

            return false;
        }

        /// <summary>
        /// Restores the saved state straight into the backing fields, bypassing the setters. That
        /// means nothing is written back and ActiveSubToolClass and ActiveRack are not refreshed.
        /// ActiveTool itself is not set here, only the saved serial in ActiveTool_SerialNo.
        /// </summary>
        public static void SetActiveToolFromDB()
        {
            m_activeTool_SerialNo = SysData.UofW.Settings.GetSingle("ActiveInfo_ToolSerialNo").Value;
            m_activeTool_ParkPos = SysData.UofW.Settings.GetSingle("ActiveInfo_ToolParkPos").IntegerValue;
            m_activeInfo_SubToolClassID = SysData.UofW.Settings.GetSingle("ActiveInfo_SubToolClassID").Value;
            m_activeInfo_SubToolRackPos = SysData.UofW.Settings.GetSingle("ActiveInfo_SubToolRackPos").IntegerValue;
            m_activeInfo_SubToolRackIndex = SysData.UofW.Settings.GetSingle("ActiveInfo_SubToolRackIndex").IntegerValue;
            m_activeTool_DeckPos = SysData.UofW.Settings.GetSingle("ActiveInfo_DeckPos").IntegerValue;            
        }

        private static int m_activeTool_ParkPos = -1;
        /// <summary>
        /// Saved only when the value differs from the one in memory, and never in Resume. The
        /// stored row is not compared before writing. ActiveTool_Recovery writes the same field
        /// without saving.
        /// </summary>
        public static int ActiveTool_ParkPos // CommandBase.cs
        {
            get { return m_activeTool_ParkPos; }
            set
            {
                if (value != m_activeTool_ParkPos)
                {
                    m_activeTool_ParkPos = value;
                    if (CommandBase.ProcessMode != EnumProcessMode.Resume)
                    {
                        DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_ToolParkPos");
                        settingE.IntegerValue = m_activeTool_ParkPos;
                        SysData.UofW.Settings.SaveChanges();
                    }
                }
            }
        }

        private static string m_activeTool_SerialNo = string.Empty;
        /// <summary>
        /// Held in memory only; assigning it writes nothing to the database.
        /// </summary>
        public static string ActiveTool_SerialNo // CommandBase.cs
        {
            get { return m_activeTool_SerialNo; }
            set
            {
                m_activeTool_SerialNo = value;
            }
        }

        private static int m_activeTool_DeckPos = -100;
        private static int m_prevActiveTool_DeckPos = -100;
        /// <summary>
        /// The previous value is kept for Prev_ActiveTool_DeckPos even in Resume, where the setter
        /// then returns without saving. Outside Resume, a negative position clears ActiveRack. The
        /// -100 start value is the "unknown" case that Optimized_Zpos replaces in demo mode.
        /// </summary>
        public static int ActiveTool_DeckPos // CommandBase.cs
        {
            get { return m_activeTool_DeckPos; }
            set
            {
                m_prevActiveTool_DeckPos = m_activeTool_DeckPos;
                m_activeTool_DeckPos = value;
                if (CommandBase.ProcessMode == EnumProcessMode.Resume)
                    return;

                // saves database record for recall from C# or VBA
                DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_DeckPos");
                if (settingE.IntegerValue != m_activeTool_DeckPos)
                {
                    settingE.IntegerValue = m_activeTool_DeckPos;
                    SysData.UofW.Settings.SaveChanges();
                }
                if (m_activeTool_DeckPos < 0)
                {
                    ActiveRack = null;
                }
            }
        }

        public static int Prev_ActiveTool_DeckPos { get { return m_prevActiveTool_DeckPos; } }

        private static float m_activeInfo_NeedleInsert = 0f;
        /// <summary>
        /// This gets and sets the Active Info Needle Length. If set to 0, it disconnects the needle and nullifies the Active Tool Connected Group.
        /// </summary>
        public static float ActiveInfo_NeedleInsertLength // CommandBase.cs
        {
            // The setter checks for exactly 0. At 0 it also detaches the active tool from its
            // connected group by setting ConnectedGroupIndex to -1 and clearing
            // ActiveToolConnectedGroup. Outside Resume the row is written only when the stored
            // value differs.
            get { return m_activeInfo_NeedleInsert; }
            set
            {
                m_activeInfo_NeedleInsert = value;
                if (ActiveTool != null && m_activeInfo_NeedleInsert == 0)
                {
                    ActiveTool.ConnectedGroupIndex = -1;
                    ActiveToolConnectedGroup = null;
                }

                if (CommandBase.ProcessMode != EnumProcessMode.Resume) // saves database record for recall from C# or VBA
                {
                    DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_NeedleInsert");
                    if (settingE.SingleValue != m_activeInfo_NeedleInsert)
                    {
                        settingE.SingleValue = m_activeInfo_NeedleInsert;
                        SysData.UofW.Settings.SaveChanges();
                    }
                }
            }
        }
        

        private static float m_activeInfo_PiercerInsert = 0f;
        /// <summary>
        /// Saved like the needle insert, but setting 0 has no other effect.
        /// </summary>
        public static float ActiveInfo_PiercerInsertLength // CommandBase.cs
        {
            get { return m_activeInfo_PiercerInsert; }
            set
            {
                m_activeInfo_PiercerInsert = value;
                if (CommandBase.ProcessMode != EnumProcessMode.Resume) // saves database record for recall from C# or VBA
                {
                    DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_PiercerInsert");
                    if (settingE.SingleValue != m_activeInfo_PiercerInsert)
                    {
                        settingE.SingleValue = m_activeInfo_PiercerInsert;
                        SysData.UofW.Settings.SaveChanges();
                    }
                }
            }
        }

        private static bool _needleInserted = false;
        /// <summary>
        /// Outside Resume, the needle counts as inserted when either insert length is non-zero; for
        /// example, needle 0 and piercer 3 gives true. In Resume, a flag set through the setter
        /// also counts. The setter is ignored in every other mode.
        /// </summary>
        public static bool NeedleInserted //CommandBase.cs
        {
            get
            {
                if (CommandBase.ProcessMode == EnumProcessMode.Resume)
                {
                    return (_needleInserted || ActiveInfo_NeedleInsertLength != 0 || ActiveInfo_PiercerInsertLength != 0);
                }
                else
                {
                    return (ActiveInfo_NeedleInsertLength != 0 || ActiveInfo_PiercerInsertLength != 0);
                }
            }
            set
            {
                if (ProcessMode == EnumProcessMode.Resume)
                    _needleInserted = value;
            }
        }

        /// <summary>
        /// Plain shared groups set by the commands; nothing in this class assigns them.
        /// </summary>
        public static wfDeckGroup CommonInputGroup { get; set; }
        public static wfDeckGroup CommonAuxGroup { get; set; }
        public static wfDeckGroup CommonOutputGroup { get; set; }
        //Used to access the SPE Cartridge Group, only to be set when SPE Cartridges are detached
        public static Tuple<int, wfDeckGroup> CommonSPECartridgeGroup { get; set; }

        #region Positions of Needle and Plunger (to reduce calculations, as well as to reduced unexpected variations) /////
        /// <summary>
        /// The pair of stored positions is shared by aspirate and dispense commands so a position
        /// computed once can be reused.
        /// </summary>
        public static NPPos Asp_Positions { get { return m_asp_Positions; } set { m_asp_Positions = value; } }
        public static NPPos Disp_Positions { get { return m_disp_Positions; } set { m_disp_Positions = value; } }
        private static NPPos m_asp_Positions = new NPPos();
        private static NPPos m_disp_Positions = new NPPos();

        /// <summary>
        /// Shares the backing field with ActiveTool_ParkPos but skips both the change check and the
        /// database save.
        /// </summary>
        public static int ActiveTool_Recovery { get { return m_activeTool_ParkPos; } set { m_activeTool_ParkPos = value; } } // for recovery purposes in CommandBase.cs


        /// <summary>
        /// Lengths start at 0 and the two F/Z move values at -1000 until a command fills them.
        /// </summary>
        public class NPPos
        {
            public float NeedleInsertLengthBelowCap = 0f;
            public float NeedleTipToTubeBase = 0f;
            public float FZGMoveToInsertPiercer = -1000f;
            public float FZMoveToInsertNeedle = -1000f;
        }
        #endregion

        /// <summary>
        /// Group whose capped state YTouchOffset reads; while it is null the offset stays 0.
        /// </summary>
        public static wfDeckGroup heightDetecting_dg = null;

        private static float m_yTouchOffset = 0;

        /// <summary>
        /// Returns non-zero only after the backing value has been set to -1, and needs ActiveRack.
        /// Rack class "0264" gives 8, and diameters below 9 give 0. With a height-detecting group
        /// of known capped state and a diameter of at least 14, the result is radius - 7 + 3
        /// uncapped or radius - 7 - 2 capped. For a diameter of 16 that is 4 or -1; diameters from
        /// 9 up to 14 give 0.
        /// </summary>
        public static float YTouchOffset
        {
            get
            {
                // (needleOffset - calibrated_fInit/10.0f)/10.0f - Capped;
                // or
                // (needleOffset - calibrated_fInit/10.0f)/10.0f + Uncapped;
                float defaultNeedleTouchPosition = 7F;
                float rackDiameter = ActiveRack.RackClass.DefaultCapDiameter;
                float rackRadius = rackDiameter / 2f;
                float needleOffset_capped = 2f; // hard-coded
                float needleOffset_uncapped = 3f; // hard-coded
                
                
                if (m_yTouchOffset == -1f)
                {
                    if (ActiveRack.RackClass.ClassID == "0264")
                    {
                        return 8f;
                    }
                    if (rackDiameter < 9)
                    {
                        return 0;
                    }
                    if (heightDetecting_dg != null)
                    {
                        if (heightDetecting_dg.raw_objCapped == EnumCapped.Unknown)
                        {
                            return 0;
                        }
                        if (rackDiameter >= 14 && heightDetecting_dg.ObjCapped != EnumCapped.Capped)
                        {
                            return rackRadius - defaultNeedleTouchPosition + needleOffset_uncapped; 
                        }
                        else if (rackDiameter >= 14 && heightDetecting_dg.ObjCapped == EnumCapped.Capped)
                        {
                            return rackRadius - defaultNeedleTouchPosition - needleOffset_capped; 
                        }
                    }
                }
            
                return 0;
            }
            set
            {
                m_yTouchOffset = value;
            }
        }


        //SM sub-tool variables//////
        public static wfDeckGroup ActiveSubToolGroup { get { return m_activeSubToolGroup; } set { m_activeSubToolGroup = value; } }// CommandBase.cs
        /// <summary>
        /// Deck group the current sub-tool came from; UpdateActiveSubToolData sets and clears it.
        /// </summary>
        private static wfDeckGroup m_activeSubToolGroup = null;

        /// <summary>
        /// Resets Length to SubToolLength on the old class when it is cleared and on the new class
        /// when it is set. Any value written to Length in between is discarded at each change.
        /// </summary>
        public static DbSubToolClass ActiveSubToolClass
        {
            get { return m_activeSubToolClass; }
            set
            {
                if (value == null && m_activeSubToolClass != null)
                    m_activeSubToolClass.Length = m_activeSubToolClass.SubToolLength;

                m_activeSubToolClass = value;

                if (m_activeSubToolClass != null)
                {
                    m_activeSubToolClass.Length = m_activeSubToolClass.SubToolLength;
                }
            }
        }// CommandBase.cs
        private static DbSubToolClass m_activeSubToolClass = null;

        /// <summary>
        /// Sub-tool class chosen for aspiration; null until set.
        /// </summary>
        public static string SubToolClassID_ASPIRATE { get { return m_subtoolID_Aspirate; } set { m_subtoolID_Aspirate = value; } }//CommandBase.cs
        public static string m_subtoolID_Aspirate = null;

        public static ToolData.EnumSubToolType SubToolType { get { return m_subToolType; } set { m_subToolType = value; } }// CommandBase.cs
        private static ToolData.EnumSubToolType m_subToolType = ToolData.EnumSubToolType.None;

        /// <summary>
        /// "0000" is the code for no sub-tool, the same value ActiveInfo_SubToolClassID uses.
        /// </summary>
        public static string Task_SubToolClassID { get { return m_task_SubToolClassID; } set { m_task_SubToolClassID = value; } }// CommandBase.cs
        static private string m_task_SubToolClassID = "0000";

        /// <summary>
        /// An empty value becomes "0000" and also resets the saved rack index and position to -1.
        /// Values are left-padded to four digits, so "42" becomes "0042". Any code other than
        /// "0000" loads that sub-tool class, and outside Resume the row is written only if it
        /// changed.
        /// </summary>
        public static string ActiveInfo_SubToolClassID
        {
            get { return m_activeInfo_SubToolClassID; }
            set
            {
                if (value == string.Empty)
                {
                    value = "0000";
                    ActiveInfo_SubToolRackIndex = -1; // CommandBase.cs 
                    ActiveInfo_SubToolRackPos = -1; // CommandBase.cs 
                }

                value = value.PadLeft(4, '0');
                m_activeInfo_SubToolClassID = value;
                if (value != "0000")
                {
                    ActiveSubToolClass = SysData.UofW.SubToolClasses.GetSingle(value);
                }
                else
                    ActiveSubToolClass = null;


                if (CommandBase.ProcessMode != EnumProcessMode.Resume)
                {
                    DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_SubToolClassID");
                    if (settingE.Value != m_activeInfo_SubToolClassID)
                    {
                        settingE.Value = m_activeInfo_SubToolClassID;
                        SysData.UofW.Settings.SaveChanges();
                    }
                }
            }
        }
        private static string m_activeInfo_SubToolClassID = "0000";


        private static int m_activeInfo_SubToolRackPos = -1;//CommandBase.cs 
        /// <summary>
        /// Compared as an integer against the stored row but written through its string Value.
        /// </summary>
        public static int ActiveInfo_SubToolRackPos
        {
            get { return m_activeInfo_SubToolRackPos; }
            set
            {
                m_activeInfo_SubToolRackPos = value;
                if (CommandBase.ProcessMode != EnumProcessMode.Resume)
                {
                    DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_SubToolRackPos");
                    if (settingE.IntegerValue != m_activeInfo_SubToolRackPos)
                    {
                        settingE.Value = m_activeInfo_SubToolRackPos.ToString();
                        SysData.UofW.Settings.SaveChanges();
                    }
                }
            }
        }

        private static int m_activeInfo_SubToolRackIndex = -1;//CommandBase.cs 
        /// <summary>
        /// Unlike the other ActiveInfo setters, this one saves on every assignment outside Resume
        /// without comparing first.
        /// </summary>
        public static int ActiveInfo_SubToolRackIndex
        {
            get { return m_activeInfo_SubToolRackIndex; }
            set
            {
                m_activeInfo_SubToolRackIndex = value;
                if (CommandBase.ProcessMode != EnumProcessMode.Resume)
                {
                    DbSetting settingE = SysData.UofW.Settings.GetSingle("ActiveInfo_SubToolRackIndex");
                    settingE.Value = m_activeInfo_SubToolRackIndex.ToString();
                    SysData.UofW.Settings.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Both parts are made 1-based and zero-padded: rack position 4 and position index 7 give
        /// "05.008".
        /// </summary>
        public static string FormatTubeID(wfDeckGroup dg)
        {
            return string.Format("{0}.{1}", (dg.CurrentRack.Position + 1).ToString().PadLeft(2, '0'), (dg.CurrentPosIndex + 1).ToString().PadLeft(3, '0'));
        }

        public static bool DontRecess = false; //CommandBase.cs


        private static float m_safeNeedleRecess = 0f; 
        public static float SafeNeedleRecess
        {
            get { return m_safeNeedleRecess; }
            set { m_safeNeedleRecess = value; }
        }
        /// <summary>
        /// Allows access to custom needle lengths
        /// </summary>
        /// <param name="tool"></param>
        /// <returns></returns>
        public static float ActiveBottomOfTool(DbTool tool = null)
        {
            // Height of the tool's lower end above the foot, taken as ToolLength minus
            // XCHANGEtoFootAtZero. For example, 93.5 - 80 = 13.5. With no tool given and none
            // active, the result is 0.
            if (tool == null)
                tool = ActiveTool;

            float needleToolTip_Z = 0;
            if (tool != null)
            {
                needleToolTip_Z = tool.ToolClass.ToolLength - Common.DeckInfo.XCHANGEtoFootAtZero;
            }
            return needleToolTip_Z;
        }
        /// <summary>
        /// Total length of tool connector + tool + needle or subtipe
        /// </summary>
        /// <returns></returns>
        public static float ActiveTotalToolLength()
        {
            // Tool body plus fixed needle, plus the sub-tool's adjusted length when one is
            // attached. The result is 0 when neither is present.
            float totalLength = 0;
            if (CommandBase.ActiveTool != null)
            {
                totalLength = CommandBase.ActiveTool.ToolClass.ToolLength + CommandBase.ActiveTool.ToolClass.NeedleLength;
            }
            if (CommandBase.ActiveSubToolClass != null)
            {
                totalLength += ActiveSubToolClass.AdjustedSubToolLength(true);
            }

            
            return totalLength;
        }

        /// <summary>
        /// Returns the length of the needle which will touch the liquid or solid. 
        /// If there is a subtool class, it checks for the needle length of the subtoolclass. If not it checks the length of the tool, but only if its a needle-type tool.
        /// This doesn't include the length of a needle-type piercer in hte calulatation.
        /// </summary>
        /// <param name="SubtoolClassID">Optionally specify a sub-tool class that is not necessarily the one we aspirate with. Default V_0000</param>
        /// <returns>Needle-type length. 1mm minimum.</returns>
        public static float CurrentNeedleLength(string SubtoolClassID = "0000", bool useActiveSubToolClass = true)
        {
            // Uses the active tool when there is one, otherwise the task tool. A sub-tool class
            // overrides the tool's own needle when useActiveSubToolClass is true; otherwise a
            // SubtoolClassID other than "0000" is looked up. Only those sub-tool cases are checked
            // against a 1 mm minimum.
            float needleLength = 0;
            bool isNeedleType = false;
            if (CommandBase.ActiveTool != null)
            {
                needleLength = CommandBase.ActiveTool.ToolClass.NeedleLength;  // if a standard length needle is used on a tool
                if (CommandBase.ActiveSubToolClass != null & useActiveSubToolClass)
                {
                    needleLength = CommandBase.ActiveSubToolClass.NeedleLength; // if a subtool is fit to a dispenser
                    isNeedleType = true; // if subtool, definetely it is needle-type subtool
                }
                else if (SubtoolClassID != "0000")
                {
                    needleLength = SysData.UofW.SubToolClasses.GetSingle(SubtoolClassID).NeedleLength;
                    isNeedleType = true;
                }
            }
            else if (CommandBase.TaskTool != null)
            {
                needleLength = CommandBase.TaskTool.ToolClass.NeedleLength;  // if a standard length needle is used on a tool
                if (TaskSubToolClass != null & useActiveSubToolClass)
                {
                    needleLength = TaskSubToolClass.NeedleLength; // if a subtool is fit to a dispenser
                    isNeedleType = true; // if subtool, definetely it is needle-type subtool
                }
                else if (SubtoolClassID != "0000")
                {
                    needleLength = SysData.UofW.SubToolClasses.GetSingle(SubtoolClassID).NeedleLength;
                    isNeedleType = true;
                }
            }
            if (isNeedleType && needleLength < 1)
            {
                string errStr = string.Format("Incorrect Aspiration Needle Length: {0}.", needleLength);
                new DebugService().WriteDebugError(errStr);
                // Paused is set and StopWorkflow throws, so a needle-type length below 1 never
                // returns to the caller.
                Paused = true;
                StopWorkflow(errStr);
            } 
            return needleLength;
        }

        public static float NeedleTipPosAboveDeck()
        {
            // Tip height above the deck, built from the base position, the exchange-to-foot
            // distance, the corrected feet thickness, the full tool length and the current Z. mm_Z
            // is the last read position, so GetPosition should be called first.
            float needlePos = DeckInfo.BasePos + DeckInfo.XCHANGEtoFootAtZero + ActualFeetThickness() - CommandBase.ActiveTotalToolLength() - daltaRaSampler.Instance.mm_Z;

            // Console only: prints three other ways of computing the same tip height for
            // comparison with the returned value.
            if (CommonSettings.Write_To_Console)
            {
                Console.WriteLine(String.Format("1: {0}", needlePos));

                float needleCal_Pos = DeckInfo.BasePos - (daltaRaSampler.Instance.mm_Z + ActiveTipOfNeedle(null)) + ActualFeetThickness();

                Console.WriteLine(String.Format("2: {0}", needleCal_Pos));

                float tool_cal = K_XCHANGE_TO_DECK - ActiveTotalToolLength() - daltaRaSampler.Instance.mm_Z;

                Console.WriteLine(String.Format("3: {0}", tool_cal));
                float tip = CommandBase.ActiveTipOfNeedle_Pos(true);
                Console.WriteLine(String.Format("4: {0}", tip));
            }

            return needlePos;
        }

        /// <summary>
        /// Top of the tool's own needle, ignoring any sub-tool; 0 when there is no tool.
        /// </summary>
        public static float ActiveTopOfToolNeedle(DbTool tool = null)
        {
            if (tool == null)
                tool = ActiveTool;

            if (tool != null)
            {
                return ActiveTopOfNeedle(tool, true);
            }
            return 0f;
        }
        /// <summary>
        /// Tip of the tool's own needle, ignoring any sub-tool; 0 when there is no tool.
        /// </summary>
        public static float ActiveTipOfToolNeedle(DbTool tool = null)
        {
            if (tool == null)
                tool = ActiveTool;

            if (tool != null)
            {
                return ActiveTipOfNeedle(tool, true);
            }
            return 0f;
        }
        /// <summary>
        /// Set by ActiveTopOfNeedle and read right after by ActiveTipOfNeedle. The two calls must
        /// stay in that order, and concurrent callers would share this one value.
        /// </summary>
        private static float ResidualToolLength = 0f;

        /// <summary>
        /// Start from tool length minus exchange-to-foot distance. With a sub-tool of positive
        /// Length, add the tool needle and sub-tool length, subtract connection and engagement
        /// lengths and the sub-tool needle. A negative result is clamped to 0 and its size kept in
        /// ResidualToolLength; for example, -3 returns 0 with a residual of 3.
        /// </summary>
        public static float ActiveTopOfNeedle(DbTool tool = null, bool toolOnly = false)
        {
            if (tool == null)
                tool = ActiveTool;
            DbSubToolClass subTool = null;
            if (ActiveSubToolClass != null)
                subTool = ActiveSubToolClass;

            ResidualToolLength = 0f;
            float needleToolTip_Z = 0;
            if (tool != null)
            {
                needleToolTip_Z = tool.ToolClass.ToolLength - DeckInfo.XCHANGEtoFootAtZero;
            }

            if (!toolOnly && subTool != null && subTool.Length > 0)
            {
                needleToolTip_Z = needleToolTip_Z + tool.ToolClass.NeedleLength - tool.ToolClass.ToolEndToConnectionPointLength - tool.ToolClass.SubToolEngagementLengthDeviation + subTool.Length - subTool.SubToolConnectorLength - subTool.NeedleLength;  // original
            }

            if (needleToolTip_Z < 0)
            {
                ResidualToolLength = Math.Abs(needleToolTip_Z);
                needleToolTip_Z = 0;
            }

            return needleToolTip_Z;
        }
        public static float ActiveTipOfNeedle(DbTool tool = null, bool toolOnly = false)
        {
            if(tool == null)
                tool = ActiveTool;

            DbSubToolClass subTool = null;
            if (ActiveSubToolClass != null)
                subTool = ActiveSubToolClass;

            float tipOfNeedle_Z = 0;
            if (tool != null)
            {
                // Tip equals top plus tool needle, less any residual. For example, a top of 20 and
                // a needle of 30 give 50, while a clamped top of 0 with residual 3 and needle 30
                // gives 27.
                tipOfNeedle_Z = ActiveTopOfNeedle(tool, toolOnly) + tool.ToolClass.NeedleLength - ResidualToolLength;
                if (!toolOnly && subTool != null && subTool.Length > 0)
                {
                    // With a sub-tool, the top is recomputed for ActiveTool rather than the tool
                    // passed in, and the sub-tool's needle replaces the tool needle.
                    tipOfNeedle_Z = ActiveTopOfNeedle(null, false) + subTool.NeedleLength - ResidualToolLength;
                }
            }

            return tipOfNeedle_Z;
        }

        public static float ActiveTipOfNeedle_Pos(bool fromBase = false) // CommandBase.cs
        {
            // Tip distance below the sampler's current Z, from ActiveTipOfNeedle.
            float AbovePickup = 0;
            AbovePickup = ActiveTipOfNeedle();
            if (fromBase) // apply GetPosition() prior to calling this...
            {
                // Converts to a height above the base. This uses the raw Feet_Thickness setting,
                // while ActualFeetThickness would subtract the bumper offset.
                return DeckInfo.BasePos - (daltaRaSampler.Instance.mm_Z + AbovePickup) + SysData.UofW.Settings.GetSingle("Feet_Thickness").SingleValue;
            }
            else
                return daltaRaSampler.Instance.mm_Z + AbovePickup;
        }

        public static float Z_At_ToolTipAboveDeck(float mm_TipAboveDeck, bool toolOnly = false)
        {
            // apply GetPosition() prior to calling this...
            float tool_Z = 0;
            tool_Z = ActiveTipOfNeedle(null, toolOnly);

            // Inverse of the tip-height formula: the Z that puts the tip at the requested height.
            // With base 300, height 50, tip 40 and feet 10, it is 300 - 50 - 40 + 10 = 220.
            return DeckInfo.BasePos - mm_TipAboveDeck - tool_Z + CommandBase.ActualFeetThickness();
        }
        #region Write/Stop...

        /// <summary>
        /// Shared list of exception texts raised during a workflow; SetWorkflowException and
        /// RemoveWorkflowException maintain it.
        /// </summary>
        public static List<string> WorkflowExceptions = new List<string>();

        /// <summary>
        /// Set the workflow exceptions.
        /// To clear all exceptions use '%%' as value.
        /// </summary>
        /// <param name="value"></param>
        public static void SetWorkflowException(string value)
        {
            // Clear the workflow exceptions (global).
            if (value == "%%")
            {
                // "%%" is the reserved value that empties the list instead of being added to it.
                if (WorkflowExceptions != null)
                {
                    // We have to dispose the strings manually as they
                    // might be referred to elsewhere (referencing issue).
                    for (int i = WorkflowExceptions.Count - 1; i >= 0; i--)
                    {
                        WorkflowExceptions[i] = String.Empty;
                        WorkflowExceptions[i] = null;
                    }

                    WorkflowExceptions.Clear();
                }
            }
            else
            {
                if (WorkflowExceptions == null)
                {
                    WorkflowExceptions = new System.Collections.Generic.List<string>();
                }
                // Duplicates are ignored, so each text appears at most once.
                if (!WorkflowExceptions.Contains(value))
                {
                    WorkflowExceptions.Add(value);
                }
            }
        }

        /// <summary>
        /// Remove the specified workflow exception.
        /// </summary>
        /// <param name="value">The exception to be removed.</param>
        public static void RemoveWorkflowException(string value)
        {
            // Removes the first matching text; an absent text is ignored.
            if (WorkflowExceptions != null)
            {
                WorkflowExceptions.Remove(value);
            }
        }
        #endregion

        #region Run State /////////////////////////////////////////////////////////////////
        private static EnumRunState m_runState = EnumRunState.Undefined;
        /// <summary>
        /// Shared run state; the setter only stores the value.
        /// </summary>
        public static EnumRunState RunState
        {
            get { return m_runState; }
            set
            {
                m_runState = value;
            }
        }

        public void Home()
        {
            // The value read here is not passed to the moves below, which use Speed.Z.
            int ZPower = Data.SysData.UofW.Settings.GetInt("SpeedZ", K_DEFAULT_SPEED_Z);

            //Set homing parameters
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Wait);
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, 0, Speed.P, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Wait);
            MoveCommands.Instance.MultiMove(0, Speed.X, 0, Speed.Y, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Wait);
        }

        public void Sleep(int seconds)
        {
            // Sleeps in 100 ms steps, so 3 seconds makes 30 sleeps, and zero or negative returns
            // at once. abortNow is not checked inside the loop.
            for (int x = seconds * 1000; x > 0; x -= 100)
            {
                System.Threading.Thread.Sleep(100);
            }
        }

        public static void PlungerPause(float seconds, bool ShowPauseIcon = true)
        {
            // Real vs estimated timing is recorded only in Run mode; the stopwatch is created here
            // and closed in the finally block.
            eStopWatch sw = null;
            if (CommandBase.ProcessMode == EnumProcessMode.Run)
            {
                sw = new eStopWatch("PlungerPause()-CommandBase.cs", false); 
                sw.Start();
            }
            try
            {
                // Pauses of a second or more first flush the command log to its CSV file.
                if (seconds >= 1)  CommandBase.CommandLogsService.WriteToCommandLogsCSVFile(false); 

                // In Resume the pause is only added to the run-time estimate and no real wait
                // happens.
                if (CommandBase.ProcessMode == EnumProcessMode.Resume)
                    WF_RUN_TIME.AddTime(EnumWFRunTime.PlungerPause, seconds > 0 ? seconds : 0f);

                // && binds tighter than ||: the method returns when not in Run, or when running in
                // demo with simulation on.
                if (CommandBase.ProcessMode != EnumProcessMode.Run ||
                    Mode.IsDemo && CommonSettings.SimulationMode)
                {
                    return;
                }

                if (seconds > 0)
                {
                    System.DateTime startTime = System.DateTime.Now;

                    // The loop checks the wall clock every 100 ms and shows whole seconds left on
                    // the pause icon. For example, a 5-second pause at 2.3 s elapsed shows 5 - 2 =
                    // 3.
                    double end_mS = seconds * 1000;
                    double diff_mS = end_mS;

                    if (ShowPauseIcon)
                    {
                        Graphic(EnumGraphicCommandID.WorkflowPause, String.Format("True,{0}", (int)seconds));
                    }

                    while (true)
                    {
                        diff_mS = (System.DateTime.Now - startTime).TotalMilliseconds;
                        if (diff_mS >= end_mS)
                        {
                            // The pause icon is cleared at the end even when ShowPauseIcon was
                            // false.
                            Thread.Sleep(20);
                            Graphic(EnumGraphicCommandID.WorkflowPause, "False,0"); // on Pause icon
                            return;
                        }

                        Thread.Sleep(100);
                        if (ShowPauseIcon)
                        {
                            Graphic(EnumGraphicCommandID.WorkflowPause, String.Format("True,{0}", ((int)seconds - (int)(diff_mS / 1000))));
                        }
                    }
                }
                else
                {
                    Thread.Sleep(20);
                    Graphic(EnumGraphicCommandID.WorkflowPause, "False,0"); // on Pause icon
                }
            }
            finally
            {
                if (CommandBase.ProcessMode == EnumProcessMode.Run)
                    if (sw != null)
                    {
                        double behind_Sec = sw.ForceStopInternal();
                        float sec = seconds > 0 ? seconds : 0f;
                        sw.Stop(sw.Make_RealVsEstimate_ComparisonString("PlungerPause() in CommandBase.cs", sec, behind_Sec)); 

                    }
            }
        }

        public float GetMatLocationX(int position)
        {
            // Positions 0 to 15 lie 55 apart in X, so position 3 gives 165; any other position
            // gives 0.
            if (position < 16)
                return position * 55;

            return 0f;
        }

        public int GetMatLocationY(int position)
        {
            // Positions 16 to 36 lie 55 apart in Y from position 16, so position 20 gives 220; any
            // other position gives 0.
            if (position > 15 && position < 37)
                return (position - 16) * 55;

            return 0;
        }

        public static void CanPauseHere()
        {
            // Marks the system idle and then acts as a pause point.
            CanPauseAfterThis(Status.Sys_Mode.SYS_IDLE);
        }

        public static void CanPauseAfterThis(Status.Sys_Mode status = Status.Sys_Mode.NORMAL)
        {
            // Pause point that shows the stop/continue buttons if a pause is pending.
            PauseSystem(status, "", true);
        }

        public static void PauseSystem(Status.Sys_Mode status, string themsg = "", bool showWFStopContinueButtons = true)
        {
            // The system mode changes even when pausing is not allowed or no pause is pending.
            Status.SystemMode = status;

            if (!Status.CanPause)
                return;

            // Blocks only if another thread already set Paused. It then polls every 50 ms until
            // Paused is cleared or the dialog reports "CONTINUE", in any case.
            if (Paused)
            {
                Graphic(EnumGraphicCommandID.Workflow, "Pause");
                if (showWFStopContinueButtons) // this uses a set of message differrent from SampleManager 
                    Graphic(EnumGraphicCommandID.WorkflowStopContinue, "True");
                WFPause = false;
                while (Paused)
                {
                    System.Threading.Thread.Sleep(50);
                    if (Common.BackgroundProcesses.BackGroundProcesses.Count > 0)
                        daltaRaSampler.Instance.CheckAccessories();

                    // An abort stores usage data, clears both flags, cleans up the stopwatch and
                    // throws a "[ABORTED:]" exception, which unwinds the running command.
                    if (abortNow)
                    {
                        Sampler.Usage.Instance.WriteUsageDataToEeprom();
                        Paused = false;
                        abortNow = false;
                        eStopWatch.CleanUp(eStopWatch.wf_run_stop_reason.UserSignal_Stop);
                        throw new Exception("[ABORTED:]Execution of workflow stopped by user.");
                    }

                    if (Msg.dialogMessage.ToUpper() == "CONTINUE")
                    {
                        Paused = false;
                    }
                }
                Graphic(EnumGraphicCommandID.Workflow, "Unpause");
            }
        }


        public static void PauseSystem_SchedulerCountdown(string msg = "")
        {
            // Counts PauseSeconds down once per wall-clock second, checked every 50 ms, and runs
            // until the count drops below 0 or Paused is cleared. The count is read as it is first
            // compared to last_second = 0, so a start at second zero waits one extra tick before
            // the first decrement.
            if (m_pauseSeconds > 0)
            {
                if (msg != string.Empty)
                {
                    Graphic(EnumGraphicCommandID.PauseStatusDisplay, String.Format("{0},{1}", 1, msg));
                }

                Paused = true;
                WFPause = true;
                Graphic(EnumGraphicCommandID.SchedulerRuntimeWarning, "True");
                AddWFReportEvent(TaskProcedureAction.PauseWorkflow, "", msg);

                int seconds_unit_counter = 0;
                int last_second = 0;

                do
                {
                    seconds_unit_counter = System.DateTime.Now.Second;
                    if (seconds_unit_counter != last_second)
                    {
                        last_second = seconds_unit_counter;

                        // don't overload the display, only when count is small
                        if (m_pauseSeconds < 61)
                        {
                            // Under 61 seconds a single unit is shown, and only exactly 1 takes
                            // the singular "second".
                            string seconds = m_pauseSeconds > 1 || m_pauseSeconds == 0 ? "seconds" : "second";
                            GraphicStatus(string.Format("{0} {1} remaining to start the workflow", m_pauseSeconds, seconds));
                        }
                        else if (m_pauseSeconds < 3600)
                        {
                            // For example, 125 shows "2 minutes and 5 seconds", and 61 shows "1
                            // minute and 1 second".
                            string minutes = m_pauseSeconds >= 120 || m_pauseSeconds < 60 ? "minutes" : "minute";
                            string seconds = (m_pauseSeconds % 60) > 1 || (m_pauseSeconds % 60) == 0 ? "seconds" : "second";

                            GraphicStatus(string.Format("{0} {2} and {1} {3} remaining to start the workflow",
                                m_pauseSeconds / 60, m_pauseSeconds % 60, minutes, seconds));
                        }
                        else
                        {
                            // For example, 3725 shows "1 hour 2 minutes and 5 seconds": 3725 /
                            // 3600 = 1, (3725 / 60) % 60 = 2, and 3725 % 60 = 5.
                            string hours = m_pauseSeconds >= 7200 || m_pauseSeconds < 3600 ? "hours" : "hour";
                            string minutes = ((m_pauseSeconds / 60) % 60) > 1 || ((m_pauseSeconds / 60) % 60) == 0 ? "minutes" : "minute";
                            string seconds = (m_pauseSeconds % 60) > 1 || (m_pauseSeconds % 60) == 0 ? "seconds" : "second";

                            GraphicStatus(string.Format("{0} {3} {1} {4} and {2} {5} remaining to start the workflow",
                                m_pauseSeconds / 60 / 60, (m_pauseSeconds / 60) % 60,
                                m_pauseSeconds % 60, hours, minutes, seconds));
                        }

                        m_pauseSeconds--;
                    }

                    if (abortNow)
                    {
                        Paused = false;
                        abortNow = false;
                        throw new Exception("[ABORTED:]Execution of workflow stopped by user.");
                    }

                    System.Threading.Thread.Sleep(50);

                } while (m_pauseSeconds >= 0 && Paused);

                if (msg != string.Empty)
                {
                    Graphic(EnumGraphicCommandID.PauseStatusDisplay, "0");
                }
                // The countdown always ends with the value, Paused and the status text reset, and
                // a Resumed run state sent to the UI.
                m_pauseSeconds = 0;
                Paused = false;
                GraphicStatus(" ");
                Graphic(EnumGraphicCommandID.Run, EnumRunState.Resumed.ToString());
                
            }
        }
        public static void PauseSystem_Timer(string themsg = "", bool dontShowCont = false, bool getStatus = false)
        {
            // Does anything only when a reaction wait, a timed wait or a pause length is pending.
            if (m_reactionPaused || m_waitPaused || m_pauseSeconds > 0 || m_pauseMinutes > 0)

            {
                DateTime endTime = new DateTime();
                string status = string.Empty;
                // PauseSeconds sets the end time first. PauseMinutes then replaces it; the
                // else-ifs hang on the minutes test, so WaitUntilTime also replaces a
                // seconds-based end when minutes is 0 and a wait flag is set. PauseMinutes 1.5
                // becomes 90 seconds.
                if (m_pauseSeconds > 0)
                {
                    TimeSpan diff = new TimeSpan(0, 0, 0, m_pauseSeconds);
                    endTime = DateTime.Now.Add(diff);
                    status = "Waiting for minimum time...  ";
                }
                if (m_pauseMinutes > 0)
                {           
                    int totalSec = (int)(m_pauseMinutes * 60);
                    TimeSpan diff = new TimeSpan(0, 0, 0, totalSec);
                    endTime = DateTime.Now.Add(diff);
                    status = "Waiting for minimum time...  ";
                }
                else if (m_waitPaused)
                {
                    endTime = WaitUntilTime;
                    status = "Waiting for minimum time...  ";
                }
                else if (m_reactionPaused)
                {
                    endTime = WaitUntilTime;
                    status = "Waiting for minimum reaction time...  ";
                }

                // An end time already past skips the wait, but the reset and the Resumed notice
                // below still run.
                if (DateTime.Now < endTime)
                {
                    Paused = true;
                    WFPause = true;
                    Graphic(EnumGraphicCommandID.SchedulerRuntimeWarning, "True");
                    AddWFReportEvent(TaskProcedureAction.PauseWorkflow, "", "");

                    if (themsg != string.Empty)
                    {
                        Graphic(EnumGraphicCommandID.PauseStatusDisplay, String.Format("{0},{1}", 1, themsg));
                        status = string.Empty;
                    }
                    // Polls every 100 ms, calling GetStatus or CheckAccessories. The remaining
                    // time is shown in whole minutes above 5 minutes, otherwise in whole seconds.
                    while (DateTime.Now < endTime && Paused)
                    {
                        if (getStatus)
                        {
                            daltaRaSampler.Instance.GetStatus();
                        }
                        else
                        {
                            daltaRaSampler.Instance.CheckAccessories();
                        }   
                        System.Threading.Thread.Sleep(100);
                        TimeSpan elapseTime = endTime - DateTime.Now;
                        if (elapseTime.TotalMinutes > 5)
                        {
                            GraphicStatus(string.Format("{0} ( {1} minutes remaining )", status, (int)elapseTime.TotalMinutes));
                        }
                        else
                        {
                            GraphicStatus(string.Format("{0} ( {1} seconds remaining )", status, (int)elapseTime.TotalSeconds));
                        }

                        if (abortNow)
                        {
                            Paused = false;
                            abortNow = false;
                            throw new Exception("[ABORTED:]Execution of workflow stopped by user.");
                        }
                    }
                }
                if (themsg != string.Empty)
                {
                    Graphic(EnumGraphicCommandID.PauseStatusDisplay, "0");
                }
                GraphicStatus(" ");
                // Clearing Paused also clears the wait flag and the IO port through the Paused
                // setter.
                m_pauseMinutes = 0;
                m_pauseSeconds = 0;
                Paused = false;
                Graphic(EnumGraphicCommandID.Run, EnumRunState.Resumed.ToString());
               
              
            }
        }

        /// <summary>
        /// The only difference between this and PauseSystem_Timer is that does not check for sampler statuses during its wait loop
        /// </summary>
        /// <param name="themsg"></param>
        /// <param name="dontShowCont"></param>
        public static void PauseSystem_Vac(string themsg = "", bool waitforstable = false, bool dontShowCont = false, bool getStatus = false)
        {
            // The timed branch works only when seconds or minutes are pending, so WaitUntilTime
            // applies only when seconds are set and minutes are 0. It reads the vacuum every 100
            // ms and calls CheckAccessories only while background processes exist. A given message
            // replaces the status text instead of going to the pause display, and no report event
            // is written.
            if (!waitforstable)
            {
                if ( m_pauseSeconds > 0|| m_pauseMinutes > 0)
                {
                    DateTime endTime = new DateTime();
                    string status = string.Empty;
                    if (m_pauseSeconds > 0)
                    {
                        TimeSpan diff = new TimeSpan(0, 0, 0, m_pauseSeconds);
                        endTime = DateTime.Now.Add(diff);
                        status = "Waiting for minimum time...  ";
                    }
                    if (m_pauseMinutes > 0)
                    {
                        int totalSec = (int)(m_pauseMinutes * 60);
                        TimeSpan diff = new TimeSpan(0, 0, 0, totalSec);
                        endTime = DateTime.Now.Add(diff);
                        status = "Waiting for minimum time...  ";
                    }
                    else if (m_waitPaused)
                    {
                        endTime = WaitUntilTime;
                        status = "Waiting for minimum time...  ";
                    }
                    else if (m_reactionPaused)
                    {
                        endTime = WaitUntilTime;
                        status = "Waiting for minimum reaction time...  ";
                    }

                    if (DateTime.Now < endTime)
                    {
                        Paused = true;
                        WFPause = true;
                        if (themsg != string.Empty)
                        {
                            status = themsg;
                        }
                        while (DateTime.Now < endTime && Paused)
                        {
                            if (getStatus)
                            {
                                daltaRaSampler.Instance.GetStatus();
                            }
                            else if (Common.BackgroundProcesses.BackGroundProcesses.Count > 0)
                                daltaRaSampler.Instance.CheckAccessories();
                            System.Threading.Thread.Sleep(100);
                            VacMan.Instance.ReadVacuum();
                            TimeSpan elapseTime = endTime - DateTime.Now;
                            if (elapseTime.TotalMinutes > 5)
                            {
                                GraphicStatus(string.Format("{0} ( {1} minutes remaining )", status, (int)elapseTime.TotalMinutes));
                            }
                            else
                            {
                                GraphicStatus(string.Format("{0} ( {1} seconds remaining )", status, (int)elapseTime.TotalSeconds));
                            }

                            if (abortNow)
                            {
                                Paused = false;
                                abortNow = false;
                                throw new Exception("[ABORTED:]Execution of workflow stopped by user.");
                            }
                        }
                    }
                    if (themsg != string.Empty)
                    {
                        Graphic(EnumGraphicCommandID.PauseStatusDisplay, "0");
                    }
                    GraphicStatus(" ");
                    m_pauseMinutes = 0;
                    m_pauseSeconds = 0;
                    Paused = false;
                    Graphic(EnumGraphicCommandID.Run, EnumRunState.Resumed.ToString());
                    return;
                }
            }
            // Condition for putting wait on waiting for SPE vacuum to be detected stable.
            if (waitforstable)
            {
                // Stable-vacuum wait: polls the vacuum every 100 ms until the manifold reports
                // stable. Paused is not checked, so only stability or an abort ends it.
                if (!SPEData.VacManifold.vacIsStable)
                {
                    Paused = true;
                    WFPause = true;
                    Graphic(EnumGraphicCommandID.SchedulerRuntimeWarning, "True");
                    if (themsg != string.Empty)
                    {
                        Graphic(EnumGraphicCommandID.PauseStatusDisplay, String.Format("{0},{1}", 1, themsg));                        
                    }
                    while (!SPEData.VacManifold.vacIsStable)
                    {
                        System.Threading.Thread.Sleep(100);
                        VacMan.Instance.ReadVacuum();
                        if (abortNow)
                        {
                            Paused = false;
                            abortNow = false;
                            throw new Exception("[ABORTED:]Execution of workflow stopped by user.");
                        }
                    }
                }
                if (themsg != string.Empty)
                {
                    Graphic(EnumGraphicCommandID.PauseStatusDisplay, "0");
                }
                GraphicStatus(" ");
                Paused = false;
                Graphic(EnumGraphicCommandID.Run, EnumRunState.Resumed.ToString());

            }

        }

        public static void PauseSystem_IO(Status.Sys_Mode status, string themsg = "", bool dontShowCont = false)
        {
            // Only Run mode waits. The loop ends when the mapped digital input reaches
            // WaitForIOState, or when another thread clears Paused.
            if (ProcessMode != EnumProcessMode.Run)
                return;

            Graphic(EnumGraphicCommandID.SchedulerRuntimeWarning, "True");
            GraphicStatus(string.Format("Waiting for Signal from IO port {0}....", m_waitForIOPort));
            Paused = true;
            WFPause = true;
            while (Paused && !daltaRaSampler.Instance.IO_In_Status(daltaRaSampler.Instance.GetDigitalIOPort(m_waitForIOPort), m_waitForIOState))
            {
                if (abortNow)
                {
                    abortNow = false;
                    Paused = false;
                    throw new Exception("[ABORTED:]Execution of workflow stopped by user.");
                }
                System.Threading.Thread.Sleep(100);
            }

            // The port is reset to -1 so the next IO wait needs a new port to be set.
            m_waitForIOPort = -1;
            Graphic(EnumGraphicCommandID.Run, EnumRunState.Resumed.ToString());
            Paused = false;

        }

        public static void PauseSystem_StableVacuum(Status.Sys_Mode status, string themsg = "", bool dontShowCont = false)
        {
            // Waits only until another thread clears Paused or abortNow is set; the vacuum is not
            // read here.
            GraphicStatus("Waiting for stable vacuum on the SPE Manifold....");
            Paused = true;
            WFPause = true;
            while (Paused)
            {
                if (abortNow)
                {
                    abortNow = false;
                    Paused = false;
                    throw new Exception("[ABORTED:]Execution of workflow stopped by user.");
                }
                System.Threading.Thread.Sleep(100);
            }

            m_waitForIOPort = -1;
            Graphic(EnumGraphicCommandID.Run, EnumRunState.Resumed.ToString());
            Paused = false;

        }
        /// <summary>
        /// Deadline set by WaitUntil and used by the timed pauses when a wait or reaction flag is
        /// set.
        /// </summary>
        static System.DateTime WaitUntilTime { get; set; }
        public static void StopWorkflow(String msg = "Due to system fault")
        {
            // Always throws, so any code after a StopWorkflow call does not run.
            throw new StoppedException("ABORTED " + msg);
        }

        public static int Retries { get { return m_retries; } set { m_retries = value; } }
        private static int m_retries = 1;

        /// <summary>
        /// Polls the shared dialog reply every 100 ms and resets it to None on receipt, so each
        /// reply is taken once. There is no timeout and no abort check.
        /// </summary>
        public DialogResult WaitforReply()
        {
            DialogResult receivedRslt = DialogResult.None;
           
            while (receivedRslt == DialogResult.None)
            {
                System.Threading.Thread.Sleep(100);
                receivedRslt = Msg.dialogReply;
                if (receivedRslt != DialogResult.None)
                {
                    Msg.dialogReply = DialogResult.None; // takes only one true at the time
                }
            }
            return receivedRslt;

        }

        /// <summary>
        /// The accessors are synchronized on the type. Setting false is how other threads end the
        /// pause loops, and it also clears the wait flag and sets the IO port to -1.
        /// </summary>
        public static bool Paused { 
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_paused; } 
            [MethodImpl(MethodImplOptions.Synchronized)]
            set 
            {
                m_paused = value;
                if (!m_paused)
                {
                    m_waitPaused = false;
                    m_waitPaused = false;
                    m_waitForIOPort = -1;
                }
            } 
        }
        private static bool m_paused = false;
    
        /// <summary>
        /// Set by the timed and IO pauses and cleared by PauseSystem; nothing else in this class
        /// reads it.
        /// </summary>
        public static bool WFPause
        {
            get { return m_wFPause; }
            set
            {
                m_wFPause = value;
            }
        }
        private static bool m_wFPause = false;

        /// <summary>
        /// Reads and writes m_waitPaused, the same field as WaitPaused. Setting it therefore makes
        /// the timed pauses use WaitUntilTime with the "minimum time" text.
        /// </summary>
        public static bool ReactionPaused
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_waitPaused; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_waitPaused = value; }
        }
        private static bool m_reactionPaused = false;

        public static bool WaitPaused
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_waitPaused; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_waitPaused = value; }
        }
        private static bool m_waitPaused = false;

        /// <summary>
        /// Consumed and zeroed by the countdown, timer and vacuum pauses.
        /// </summary>
        public static int PauseSeconds
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_pauseSeconds; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_pauseSeconds = value; }
        }
        private static int m_pauseSeconds = 0;

        /// <summary>
        /// May be fractional; the pauses convert it with a truncation to whole seconds.
        /// </summary>
        public static float PauseMinutes
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_pauseMinutes; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_pauseMinutes = value; }
        }
        private static float m_pauseMinutes = 0;

        /// <summary>
        /// -1 after an IO wait ends or when Paused is cleared.
        /// </summary>
        public static int WaitForIOPort
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_waitForIOPort; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_waitForIOPort = value; }
        }
        private static int m_waitForIOPort = 0;

        public static int WaitForIOState
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_waitForIOState; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_waitForIOState = value; }
        }
        private static int m_waitForIOState = 0;

        /// <summary>
        /// Raised elsewhere. Each wait loop here checks it, resets it to false and throws a
        /// "[ABORTED:]" exception, so only one loop reacts to a single abort.
        /// </summary>
        public static bool abortNow = false;

        /// <summary>
        /// Message that was passed to StopWorkflow that caused the "SetCancelled" to 
        /// throw the exception.
        /// </summary>
        public static String IsCancelledMsg
        {
            // Holds the stop message; this class only stores it.
            get { return m_isCancelledMsg; }
            set { m_isCancelledMsg = value; }
        }
        private static String m_isCancelledMsg = String.Empty;

        protected static void OnExecuted()
        {
            if (abortNow)
                return;

        }

        protected static void OnExecuting()
        {
            if (abortNow)
                return;
        }

        #endregion

        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {

        }
        /// <summary>
        /// Unlike the static overload, values are not shifted to 1-based and the index takes four
        /// digits. Index 7 in rack 4 gives "04.0007".
        /// </summary>
        public string FormatTubeID(int index, int rackPos)
        {
            return string.Format("{0}.{1}", rackPos.ToString().PadLeft(2, '0'), index.ToString().PadLeft(4, '0'));
        }

        // Notify any validation failure.
        public void Validate(String msg)
        {
            // Validation messages are routed only outside Run mode, tagged with the current task
            // group and task.
            if (ProcessMode != EnumProcessMode.Run)
            {
                wfMessageRouter.Validation(WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex, WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup, msg);
            }
        }

        // Notify any validation warning.
        public void Warning(String msg)
        {
            // Sent in every mode.
            wfMessageRouter.Warning(WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex, WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup, msg);
        }

        /// <summary>
        /// Suppressed during recovery.
        /// </summary>
        public void Description(int groupNo, int taskNo, string msg)
        {
            if (!Mode.Recovery)
                wfMessageRouter.Description(groupNo, taskNo, msg);
        }

        /// <summary>
        /// For use when current tasknumber and taskindexintaskgroup number
        /// are already calculated.  Prevents having to repeat that logic
        /// </summary>
        /// <param name="msg"></param>
        public static void Description(string msg)
        {
            if (!Mode.Recovery)
                wfMessageRouter.Description(WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex, WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup, msg);
        }
        
        /// <summary>
        /// With the Conditional attribute, calls are removed from builds without the DEBUG symbol,
        /// argument evaluation included.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG")]
        public void DescriptionDebugOnly(String msg)
        {
            wfMessageRouter.Description(WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex, WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup, msg);
        }

        public void ParameterError(String paramName, String msg)
        {
            // Frame 1 is the caller of ParameterError. Inlining in optimised builds can change
            // which method it names.
            String methodName = new System.Diagnostics.StackFrame(1).GetMethod().ToString();
            String errMsg = String.Format("Invalid parameter in '{0}',  {1}, {2}", methodName, paramName, msg);
            wfMessageRouter.Error(WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex, WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup, errMsg);            
        }

        public static void Error(String msg)
        {
            wfMessageRouter.Error(WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex, WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup, msg);
        }

        /// <summary>
        /// silent return during Validate or Demo
        /// </summary>
        /// <param name="id"></param>
        public static void Graphic(EnumGraphicCommandID id, params String[] args)
        {
            // Fires only in Run mode; every other mode returns silently.
            Graphic(id, true, args);            
        }
        public static void Graphic(EnumGraphicCommandID id, bool newThread, params String[] args)
        {
            // only fired for panel commands during a run
            if (ProcessMode != EnumProcessMode.Run)
                return;

            wfGraphicRouter.FireCommand(new wfGraphicEventArgs(id, args));  
        }

        /// <summary>
        /// Used to send <see cref="wfGraphicRouter.FireMessageCommand"/> event messages to the UI listener
        /// <example>
        /// CommandBase.Message(EnumGraphicCommandID.MsgBox, "Insert New tip box into tip rack carousel.", "Thermo Plate Open");
        /// </example>
        /// </summary>
        /// <param name="id">Graphic ID for routing</param>
        /// <param name="args">The graphic arguments sent to the listener</param>
        public static void Message(EnumGraphicCommandID id, params String[] args)
        {
            // Unlike Graphic, fired in every mode.
            wfGraphicRouter.FireMessageCommand(new wfGraphicEventArgs(id, args));
        }

        public static ToolData.EnumInheritToolData InheritedToolData { get { return m_inheritedToolData; } set { m_inheritedToolData = value; } }
        protected static ToolData.EnumInheritToolData m_inheritedToolData = ToolData.EnumInheritToolData.Inherit;


        /// <summary>
        /// -1 until a task index is set.
        /// </summary>
        public static int TaskIndexInWorkflow { get { return m_taskIndexInWorkflow; } set { m_taskIndexInWorkflow = value; } }
        protected static int m_taskIndexInWorkflow = -1;

    

		/// <summary>
		/// -1 selects CommonSettings.DefaultSkimHeight; any other value is stored as given.
		/// </summary>
		public static float MultiDispense_SkimHeight { get { return m_multiDispense_SkimHeight; } set { if (value == -1) { m_multiDispense_SkimHeight = CommonSettings.DefaultSkimHeight; } else { m_multiDispense_SkimHeight = value; } } }
        protected static float m_multiDispense_SkimHeight = 0f;

        /// <summary>
        /// Last target stored by Optimized_Zpos when it returns a non-negative position.
        /// </summary>
        public static float Target_Zpos { get { return m_target_Zpos; } set { m_target_Zpos = value; } }
        protected static float m_target_Zpos = 0f;

        public void ShowMessageDialog(string msg, EnumMessageDialogType messageType, bool pauseWorkflow)
        {
            ShowMessageDialog(msg, "Ok", messageType, pauseWorkflow);
        }

        /// <summary>
        /// Fires the dialog. When pauseWorkflow is true, it sets Paused and blocks in WaitforReply
        /// until a reply arrives. Paused is not cleared here afterwards. Without pausing it returns
        /// None at once.
        /// </summary>
        public DialogResult ShowMessageDialog(string msg, string keys, EnumMessageDialogType messageType, bool pauseWorkflow) // CommandBase.cs
        {
            wfMessageDialogEventArgs e = new wfMessageDialogEventArgs();
            e.MessageID = EnumMessageID.DialogMessage;
            e.TaskID = CommandBase.m_taskID;

            e.Message = msg;
            e.Keys = keys;
            e.MessageType = messageType;

            wfMessageRouter.FireMessage(e);
            if (pauseWorkflow)
            {
                Paused = true;
                return WaitforReply();
            }
            return DialogResult.None;
        }

        /// <summary>
        /// Status text reaches the UI only in Run mode.
        /// </summary>
        public static void GraphicStatus(string msg)
        {
            Graphic(EnumGraphicCommandID.Status, msg);
        }

        public void HighlightTube(wfDeckGroup tg)
        {
            HighlightTube(tg, enum_TubeStatus.DEFAULT, -1);
        }

        public static int MatchTubeIndex { get { return m_matchTubeIndex; } set { m_matchTubeIndex = value; } }
        public static bool MatchedTubes { get { return m_matchedTubes; } set { m_matchedTubes = value; } }
        public static bool MatchedTaskGroup { get { return m_matchedTaskGroup; } set { m_matchedTaskGroup = value; } }
        public static bool MatchedDispense { get { return m_matchedDispense; } set { m_matchedDispense = value; } }

        private static int m_matchTubeIndex = -1;
        private static bool m_matchedTubes = false;
        private static bool m_matchedTaskGroup = false;
        private static bool m_matchedDispense = false;

        /// <summary>
        /// Default object count per rack is 16
        /// a rack may be used multiple times to supply source fluids 
        /// a different rack is used for each task, but it may split across multiple racks)
        /// to avoid need for asking tips to get the rack index it requires an index and behavior mode
        /// 
        /// so...deckgroup.currentposindex is overwritten by the rackpos value
        /// </summary>
        /// <param name="tg"></param>
        /// <param name="status"></param>
        /// <param name="tubeIndex"></param>
        public static void HighlightTube(wfDeckGroup tg, enum_TubeStatus status, int tubeIndex = -1)
        {
            // A -1 index means the group's current object. The translation also moves the group's
            // CurrentRack and CurrentPosIndex, even in Resume, where only the highlight is
            // skipped.
            if (tubeIndex == -1)
                tubeIndex = tg.CurrentObjIndex;

            DbRack dbrack = null;
            int tubePos = 0;

            GetPhysicalTranslation(tg, tubeIndex, out dbrack, out tubePos);

            if (CommandBase.ProcessMode != EnumProcessMode.Resume)
            {
                HighlightTube(dbrack.Position, tubePos, tg.GroupIndex, status);
            }
        }

        public static void HighlightTube(int rackNo, int tubeNo, int groupNo, enum_TubeStatus status)
        {
            // completely ignoring mode now for simplicity's
            string arg = String.Format("{0}, {1}, {2}, {3}", rackNo, tubeNo, groupNo, (int)status);

            wfGraphicRouter.FireCommand(new wfGraphicEventArgs(EnumGraphicCommandID.HighlightTube, arg));
        }


        public static void HighlightTube(wfDeckGroup tg, DbRack rack, int tubeIndex, enum_TubeStatus status)
        {
            // completely ignoring mode now for simplicity's
            string arg = String.Format("{0}, {1}, {2}, {3}", rack.Position, tubeIndex, tg.GroupIndex, (int)status);

            wfGraphicRouter.FireCommand(new wfGraphicEventArgs(EnumGraphicCommandID.HighlightTube, arg));
        }

        

        /// <summary>
        /// -1 means "not computed yet".
        /// </summary>
        private static float m_maxHeight = -1f;
        public static float GetMaxInstalledRackHeight()
        {
            // With tube heights disabled, every call returns a flat 150. When enabled, the racks
            // up to Rack_Pos_15 are scanned once and the tallest object height is cached. A cached
            // value, including an earlier 150, is kept until m_maxHeight is -1 again.
            if (!SysData.UofW.Settings.GetSingle("EnableGetTubeHeights").BoolValue)
            {
                m_maxHeight = 150f;
            }
            else
            {
                if (m_maxHeight == -1f)
                {
                    m_maxHeight = 0;
                    for (int i = 0; i <= (int)WFRackPositions.Rack_Pos_15; i++)
                    {
                        if (DeckData.gWFRacks[i] != null)
                        {
                            if (DeckData.gWFRacks[i].ObjHeight > m_maxHeight)
                                m_maxHeight = DeckData.gWFRacks[i].ObjHeight;
                        }
                    }
                }
            }
            return m_maxHeight;
        }

        /// <summary>
        /// Unlike GetMaxInstalledRackHeight, this is not cached: the racks up to currentRackPos
        /// are scanned on every call. When tube-height reading is disabled, a flat 150 mm is used.
        /// </summary>
        public static float GetMaxInstalledRackHeightOnLeft(int currentRackPos)
        {
            // The scan includes currentRackPos itself, and empty slots are skipped.
            float maxHeight;
            if (!SysData.UofW.Settings.GetSingle("EnableGetTubeHeights").BoolValue)
            {
                maxHeight = 150f;
            }
            else
            {
                maxHeight = 0;
                for (int i = 0; i <= currentRackPos; i++)
                {
                    if (DeckData.gWFRacks[i] != null)
                    {
                        if (DeckData.gWFRacks[i].ObjHeight > maxHeight)
                            maxHeight = DeckData.gWFRacks[i].ObjHeight;
                    }
                }
            }
            return maxHeight;
        }

        public static float Optimized_Zpos(int rackIndex, bool tubeFound = true, bool detectTube = false, float fPos = -1)
        {
            // Returns a Z to travel at that clears the labware between the tool's deck position
            // and the target rack. Resume returns 0 without reading any position.
            if (ProcessMode == EnumProcessMode.Resume)
                return 0f;

            int R = 0;
            int max = 0;
            float Height = 0;
            float targetPos = 0;

            // fPos is the current F unless one is passed in, and setF records that it was passed.
            daltaRaSampler.Instance.GetPosition(true);
            bool setF = false;
            if (fPos == -1f)
            {
                fPos = daltaRaSampler.Instance.mm_F;
            }
            else
            {
                setF = true;
            }
            float fuFeetThickness = SysData.UofW.Settings.GetSingle("Feet_Thickness").SingleValue;
            float fuPiercerExtendOffset = 0f;
            if(Mode.IsDemo)
                fuPiercerExtendOffset = SysData.UofW.Settings.GetSingle("BumperOffset").SingleValue;
            else
                fuPiercerExtendOffset = Calibration.Instance.Bumper_Offset;

            // The piercer reach is feet thickness minus bumper offset. If the needle tip reaches
            // further than F plus that reach, F is raised to match. For example, a reach of 10,
            // needle 35 and F 20 gives 35 > 30, so F becomes 25.
            float fuPiercerExtend = fuFeetThickness - fuPiercerExtendOffset;
            float fuNeedleExtend = ActiveTipOfNeedle(ActiveTool, false);
            if (!Compare.IsSame(fuNeedleExtend, fPos + fuPiercerExtend) && fuNeedleExtend > fPos + fuPiercerExtend)
                fPos = fuNeedleExtend - fuPiercerExtend;

            switch (rackIndex)
            {
                // Wash positions use the wash height plus foot offset. When Z_Adjust_2 reports
                // success, that position is returned; otherwise the racks from 0 to one below the
                // tool's deck position are scanned.
                case (int)WFRackPositions.Wash_1:
                case (int)WFRackPositions.Wash_2:
                case (int)WFRackPositions.Wash_3:
                case (int)WFRackPositions.Wash_4:
                    {
                        daltaRaSampler.Instance.GetPosition(false);

                        Height = SysData.UofW.Settings.GetSingle("Wash_Height").SingleValue + SysData.UofW.Settings.GetSingle("Wash_Foot_Offset").SingleValue;
                        targetPos = Common.DeckInfo.BasePos - Height - fPos;
                        if (AppGlobals.F_INIT.Z_Adjust_2(Calibration.Instance.F_Init_um, ref targetPos))
                        {
                            return targetPos;
                        }

                        R = 0;
                        max = (int)ActiveTool_DeckPos - 1;
                        break;
                    }
                case (int)WFRackPositions.Waste_1:
                    {
                        // Near the wash stations, beyond the numbered racks or on an accessory
                        // position, the wash height is used. Otherwise the tallest installed rack
                        // plus 5 is used.
                        if (ActiveTool_DeckPos <= (int)WFRackPositions.Wash_2 ||
                            ActiveTool_DeckPos <= (int)WFRackPositions.Wash_3 ||
                            rackIndex > (int)WFRackPositions.Rack_Pos_15 ||
                            (ActiveTool_DeckPos > (int)WFRackPositions.Rack_Pos_15 && ActiveTool_DeckPos < (int)WFRackPositions.SPE_Pos))
                        {
                            Height = SysData.UofW.Settings.GetSingle("Wash_Height").SingleValue + SysData.UofW.Settings.GetSingle("Wash_Foot_Offset").SingleValue;
                            targetPos = Common.DeckInfo.BasePos - Height - fPos;
                        }
                        else
                        {
                            float maxRackHeight = GetMaxInstalledRackHeight();
                            targetPos = Common.DeckInfo.BasePos - maxRackHeight - fPos - 5.0f;
                        }

                        // The result is never above m_Tool_PrePickup_Z.
                        if (targetPos > m_Tool_PrePickup_Z)
                            return m_Tool_PrePickup_Z;

                        AppGlobals.F_INIT.Z_Adjust_2(Calibration.Instance.F_Init_um, ref targetPos);
                        return targetPos;
                    }
                // These two waste positions are not supported and throw.
                case (int)WFRackPositions.Waste_2:
                case (int)WFRackPositions.Waste_3:
                    throw new CommandException("Unsupported target position to calculate the optimised z position.");
                default:
                    {
                        // In demo with an unknown deck position (-100), the tool is treated as
                        // being at Wash_1.
                        if (Mode.IsDemo && ActiveTool_DeckPos == -100)
                        {
                            ActiveTool_DeckPos = (int)WFRackPositions.Wash_1;
                        }
                        if (ActiveTool_DeckPos <= (int)WFRackPositions.Wash_2 ||
                            ActiveTool_DeckPos <= (int)WFRackPositions.Wash_3 ||
                            rackIndex > (int)WFRackPositions.Rack_Pos_15 ||
                            (ActiveTool_DeckPos > (int)WFRackPositions.Rack_Pos_15 && ActiveTool_DeckPos < (int)WFRackPositions.SPE_Pos))
                        {
                            // A flat 150 plus the rack's needle offset and 5 is cleared, without a
                            // rack scan.
                            targetPos = DeckInfo.BasePos - 150f - fPos - DeckData.gWFRacks[rackIndex].RackClass.DefaultNeedleOffset - 5.0f; //ensure that z axis has cleared the labware before homing
                            AppGlobals.F_INIT.Z_Adjust_2(Calibration.Instance.F_Init_um, ref targetPos);
                            return targetPos;
                        }

                        // Offset is normally the absolute rack needle offset. With tube detection
                        // on and the tube not found, the rack's TubeDetectOffset is used instead.
                        float offset = System.Math.Abs(DeckData.gWFRacks[rackIndex].RackClass.DefaultNeedleOffset);
                        if (detectTube && !tubeFound && SysData.UofW.Settings.GetSingle("EnableTubeDetection").BoolValue)
                            offset = DeckData.gWFRacks[rackIndex].RackClass.TubeDetectOffset;

                        Height = DeckData.gWFRacks[rackIndex].ObjHeight + offset;

                        // Same rack as the tool and no F given: stay at the current Z.
                        if ((rackIndex > (int)WFRackPositions.ToolPark) && (rackIndex == ActiveTool_DeckPos) && (!setF)) 
                        {
                            return daltaRaSampler.Instance.mm_Z;
                        }

                        // Scans from the lower to the higher of the target rack and the tool's
                        // position, both clamped at 0.
                        if (rackIndex <= ActiveTool_DeckPos)
                        {
                            R = rackIndex;
                            max = ActiveTool_DeckPos;
                        }
                        else
                        {
                            R = ActiveTool_DeckPos;
                            max = rackIndex;
                        }
                        if (R < 0)
                            R = 0;
                        if (max < 0)
                            max = 0;
                        break;
                    }
            }
            // Tool park slots are skipped. Racks with no height get one first: unused racks from
            // their class's volume ranges or default height, used racks from their own default
            // height.
            for (int R2 = R; R2 <= max; ++R2)
            {
                if (DeckData.gWFRacks[R2].Position != (int)WFRackPositions.ToolPark)
                {
                    if (DeckData.gWFRacks[R2].ObjHeight <= 0)
                    {
                        if (!DeckData.gWFRacks[R2].IsUsedByWorkflow)
                        {
                            DbRackClass rackClass = DeckData.gWFRacks[R2].RackClass;

                            if (rackClass.DefaultObjVolumeRange.Contains(","))
                            {
                                // Each comma-separated item is read as "a:b" and the largest b is
                                // used. For "x:2,y:5", b = 5, so 5 + 10 skim + 10 rack gives 25.
                                // Maxima of 0.5 or less use 150 + 10 + 10.
                                string[] volumestrs = rackClass.DefaultObjVolumeRange.Split(',');
                                float maxVolume = 0;
                                for (int j = 0; j < volumestrs.Count(); j++)
                                {
                                    float temph = Convert.ToSingle(volumestrs[j].Split(':')[1]);

                                    if(maxVolume < temph)
                                        maxVolume = temph;
                                }
                                if (maxVolume > 0.5f)
                                {
                                    maxVolume = maxVolume + MinSkimOffset;
                                }
                                else
                                {
                                    maxVolume = 150 + MinSkimOffset;
                                }

                                float rackH = 10;
                                // Height takes this computed value and the continue below skips
                                // the tallest-rack comparison for this rack. A vortex mixer bay
                                // also adds OverRackOffset to the stored height.
                                Height = maxVolume + rackH;

                                DeckData.gWFRacks[R2].ObjHeight = Height;
                                if (!AppGlobals.VortexMixer.IsInstalledAtBay(DeckData.gWFRacks[R2].Position))
                                    continue;
                                DeckData.gWFRacks[R2].ObjHeight = DeckData.gWFRacks[R2].ObjHeight + float.Parse(SysData.UofW.Settings.GetSingle("OverRackOffset").Value);
                                continue;
                            }
                            else
                            {
                                DeckData.gWFRacks[R2].ObjHeight = DeckData.gWFRacks[R2].RackClass.DefaultObjectHeight;
                            }
                        }
                        else
                        {
                            DeckData.gWFRacks[R2].ObjHeight = DeckData.gWFRacks[R2].DefaultObjectHeight;
                        }
                    }
                    // A rack still without height makes the method return 0.
                    if (DeckData.gWFRacks[R2].ObjHeight <= 0)
                    { return 0; }
                    if ((DeckData.gWFRacks[R2].ObjHeight + MinSkimOffset) > Height)
                    {
                        Height = DeckData.gWFRacks[R2].ObjHeight + MinSkimOffset;
                    }
                }
            }
              
            // At least 35 is always cleared.
            if (Height < 35)
            {
                Height = 35;
            }

            // Target Z = base - height - F; for example, 300 - 60 - 25 = 215. Results between -5
            // and 0 are rounded up to 0, and anything lower throws.
            targetPos = Common.DeckInfo.BasePos - Height - fPos;
               
            if (targetPos < 0 && targetPos > -5)
            {
                targetPos = 0;
            }

            if (targetPos >= 0)
            {
                Target_Zpos = targetPos;
                return targetPos;
            }
            else
                throw new CommandException("Optimised z position is out of range");
        }

        //NextValid helper to subroutine in Optimized ZPos///////////
        public static int GetNextRackIndex(List<DbRack> dRacks, int rackindex)
        {
            // Returns the next slot below 16 that is not a tool park, or -1 when none is left.
            for (int i = rackindex + 1; i < 16; i++)
            {
                if (dRacks[i].Position != (int)WFRackPositions.ToolPark)
                    return i;
            }
            return -1;
        }

        public static void GetPhysicalTranslation(wfDeckGroup tg, int logicalTubeNumber, out DbRack dbRack, out int tubePos)
        {
            // Walks the group's objects from StartPos, moving to the next usable rack when a
            // position passes the rack's object count. For start position 14 in 16-object racks,
            // logical 3 runs 14, 15, then 0 and 1 in the next rack. Negative numbers count as 0.
            if (logicalTubeNumber < 0)
                logicalTubeNumber = 0;

            dbRack = null;
            tubePos = tg.StartPos-1;
            int rackIndex = tg.StartRack;

            for (int i = 0; i < tg.DeckObjects.Count; i++)
            {
                tubePos = tubePos +1;
                if (tubePos >= DeckData.gWFRacks[rackIndex].Objects.Count)
                {
                    rackIndex = GetNextRackIndex(DeckData.gWFRacks, rackIndex);
                    tubePos = 0;
                }
                
                if (i==logicalTubeNumber)
                {
                    break;
                }
                // When the call stack contains DoWorkflowPrologCommands, the last pass of a
                // multi-object group without a match resets the position to StartPos. Building the
                // stack trace on that pass is costly.
                if (tg.DeckObjects.Count > 1 && i == tg.DeckObjects.Count - 1 && new System.Diagnostics.StackTrace().ToString().Contains("DoWorkflowPrologCommands")) // Hack to prevent error when tg.EndPos == 16
                {
                    tubePos = tg.StartPos;
                }
            }
            if (DeckData.gWFRacks.Count == 0)
                throw new CommandException(String.Format("Rack not found at position {0}", DeckData.gWFRacks[rackIndex].Position));

            // The result is also written into the group's CurrentRack and CurrentPosIndex.
            dbRack = DeckData.gWFRacks[rackIndex];
            tg.CurrentRack = DeckData.gWFRacks[rackIndex];
            tg.CurrentPosIndex = tubePos;
        }

        public static int GetIndexFromRackTubePos(wfDeckGroup tg, int rack, int tube)
        {
            // Inverse of GetPhysicalTranslation: counts objects from StartPos until the given rack
            // and position. For start 14, the next rack's position 1 gives 3. A negative
            // TubeDetectOffset returns the tube number unless a rack boundary was crossed, and -1
            // means not in the group.
            int rackIndex = tg.StartRack;
            int tubePos = tg.StartPos;
            int sumTotal = 0;
            DbRackClass rackClass = SysData.UofW.RackClasses.GetSingle(DeckData.gWFRacks[rackIndex].ClassID);
            bool tubeDetected = false;
            for (int i = 0; i < tg.DeckObjects.Count; i++)
            {
                if (tubePos >= DeckData.gWFRacks[rackIndex].Objects.Count)
                {
                    rackIndex = GetNextRackIndex(DeckData.gWFRacks, rackIndex);
                    tubePos = 0;
                    rackClass = SysData.UofW.RackClasses.GetSingle(DeckData.gWFRacks[rackIndex].ClassID);
                    tubeDetected = true;
                }
                if (rackIndex == rack && tube == tubePos)
                {
                    if (rackClass.TubeDetectOffset < 0)
                    {
                        if(tubeDetected)
                            return sumTotal;
                        else
                            return tube;
                    }
                    return sumTotal;
                }
                
                tubePos = tubePos + 1;
                sumTotal++;
            }
            return -1;
        }


        /// <summary>
        /// Return the logical index from the physical rack index and required position within that rack
        /// </summary>
        /// <param name="tg"></param>
        /// <param name="rack"></param>
        /// <param name="tube"></param>
        /// <returns></returns>
        public int GetIndexFromRackTubePos_2(wfDeckGroup tg, int rack, int tube)
        {
            // If the start rack's class has a negative TubeDetectOffset, the tube number is
            // returned without searching. Otherwise the loop index of the match is returned, or
            // -1.
            int rackIndex = tg.StartRack;
            int tubePos = tg.StartPos;
            DbRackClass rackClass = SysData.UofW.RackClasses.GetSingle(DeckData.gWFRacks[rackIndex].ClassID);
            if (rackClass.TubeDetectOffset < 0)
            {
                return tube;
            }

            for (int i = 0; i < tg.DeckObjects.Count; i++)
            {
                if (tubePos >= DeckData.gWFRacks[rackIndex].Objects.Count)
                {
                    rackIndex = GetNextRackIndex(DeckData.gWFRacks, rackIndex);
                    tubePos = 0;
                    rackClass = SysData.UofW.RackClasses.GetSingle(DeckData.gWFRacks[rackIndex].ClassID);
                }
                if (rackIndex == rack && tube == tubePos)
                {
                    return i;
                }

                tubePos = tubePos + 1;
            }
            return -1;
        }

        /// <summary>
        /// for registration of empty rack shapes 
        /// </summary>
        /// <returns></returns>
        public int GetCurrentRackIndex(wfDeckGroup tg, int logicalTubeNumber)
        {
            // Uses the instance Racks collection and moves to the next index without skipping tool
            // parks. The object count of the start rack's class is used for every rack.
            int tubePos = tg.StartPos - 1; // for the first object of the deck_group
            int rackIndex = tg.StartRack;
            wfRack rack = Racks.GetByIndex(rackIndex); // this rack is from the block 
            DbRackClass classDefault = SysData.UofW.RackClasses.GetSingle(rack.ClassID);

            for (int i = 0; i < tg.DeckObjects.Count; i++)
            {
                if (tubePos >= classDefault.Objects.Count)
                {
                    tubePos = 0;
                    rackIndex = rackIndex + 1;
                    rack = Racks.GetByIndex(rackIndex); // this rack is from the block 
                }
                if (i == logicalTubeNumber)
                {
                    break;
                }
                tubePos = tubePos + 1;
            }
            return rackIndex;
        }


        public wfRack Get_WF_Rack(wfDeckGroup tg, int logicalTubeNumber)
        {
            // Resolves the rack for tg.CurrentObjIndex through GetCurrentRackIndex.
            return Racks.GetByIndex(GetCurrentRackIndex(tg, tg.CurrentObjIndex));
        }

        public DbRack Get_Current_Rack(wfDeckGroup tg, int index = -1)
        {
            // Index -1 means the current object. GetPhysicalTranslation also updates the group's
            // current rack and position.
            if(index > -1)
                return Get_DB_Rack(tg, index);

            return Get_DB_Rack(tg, tg.CurrentObjIndex);
        }

        public DbRack Get_DB_Rack(wfDeckGroup tg, int logicalTubeNumber)
        {
            int tubePos = 0;
            DbRack dbRack = null;
            // Also moves the group's current rack and position as a side effect.
            GetPhysicalTranslation(tg, logicalTubeNumber, out dbRack, out tubePos);
            return dbRack;
        }

        public DbRackClass GetCurrentRackClass(wfDeckGroup tg, int logicalTubeNumber)
        {
            // Resolves the rack class for tg.CurrentObjIndex through the instance Racks
            // collection.
            wfRack rackId = Racks.GetByIndex(GetCurrentRackIndex(tg, tg.CurrentObjIndex));
            DbRackClass rack_type = SysData.UofW.RackClasses.GetSingle(rackId.ClassID);
            return rack_type;
        }

        /// <summary>
        /// No active rack gives 0. A positive TubeDetectOffset uses the rack's stored ObjHeight,
        /// otherwise the class default.
        /// </summary>
        public float CurrentRackObjHeight()
        {
            if (ActiveRack == null)
                return 0f;

            if (ActiveRack.RackClass.TubeDetectOffset > 0)
                return ActiveRack.ObjHeight;
            else
                return ActiveRack.RackClass.DefaultObjectHeight;
        }

        public wfObj GetCurrentTube(wfDeckGroup tg, int logicalTubeNumber)
        {
            return tg.DeckObjects[logicalTubeNumber];
        }

        public static bool IsValidDeckGroup(wfDeckGroup dg)
        {
            if (dg == null)
            {
                return false;
            }
            // Null or a negative group index is invalid.
            if (dg.GroupIndex > -1)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Reset to 0 by the ActiveTool setter on each tool change.
        /// </summary>
        public static float ValidationToolVolume { get; set; }

        public bool IsLHFunction(TaskData.AspDispType type)
        {
            // Matches on the enum name, ignoring case.
            if ((type.ToString().ToUpper().Contains("SAMPLE")) ||
                 (type.ToString().ToUpper().Contains("REAGENT")))
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// wait until full incubation time has elapsed since valve events x
        /// </summary>
        /// <returns></returns>
        public static bool WaitUntil(wfObj obj, TaskData.React readyFor)
        {
            // Stores the ready time as the shared deadline even when it returns false. A time that
            // is not the default and falls on today or later sets the reaction flag; the date-only
            // compare also counts earlier today. A past deadline then makes PauseSystem_Timer skip
            // the wait.
            DateTime endTime = obj.ReadyTime(readyFor);
            WaitUntilTime = endTime;

            if (endTime != DbEntityBase.GetDefaultDateTime() && endTime.Date.CompareTo(System.DateTime.Now.Date) >= 0)
            {
                Graphic(EnumGraphicCommandID.Run, EnumRunState.Reacting.ToString());                    
                ReactionPaused = true;                   
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Confirm that this dg is on the SPE
        /// </summary>
        /// <param name="dg"></param>
        /// <returns></returns>
        public static bool IsValidAccessory(wfDeckGroup dg)
        {
            if (dg == null)
                return false;

            // Accessory slots lie strictly between Rack_Pos_15 and SPE_Pos.
            if (dg.StartRack > (int)WFRackPositions.Rack_Pos_15 && dg.StartRack < (int)WFRackPositions.SPE_Pos)
                return true;

            return false;
        }

        /// <summary>
        /// Reads positions and writes to cmd console..
        /// </summary>
        public static void WritePosition()
        {
            // Reads the position and prints each axis's value divided by that axis's step factor;
            // G uses the F factor.
            daltaRaSampler.Instance.GetPosition(true);
            Console.WriteLine(
               String.Format("Pos: X:{0}, Y:{1}, Z:{2}, F:{3}, G:{4}, R:{5}, P:{6}",
               daltaRaSampler.Instance.mm_XSet / SamplerData.mm_to_XSteps,
               daltaRaSampler.Instance.mm_YSet / SamplerData.mm_to_YSteps,
               daltaRaSampler.Instance.mm_ZSet / SamplerData.mm_to_ZSteps,
               daltaRaSampler.Instance.mm_F / SamplerData.mm_to_FSteps,
               daltaRaSampler.Instance.mm_G / SamplerData.mm_to_FSteps,
               daltaRaSampler.Instance.mm_R / SamplerData.degrees_to_RSteps,
               daltaRaSampler.Instance.mm_P / SamplerData.mm_to_PSteps
               ));
        }



        /// <summary>
        /// Read back trimmed and upper-case, so comparisons ignore case and spaces.
        /// </summary>
        public static string CloseVelroraLid
        {
            get { return m_closeVelroraLid.Trim().ToUpper(); }
            set
            {
                m_closeVelroraLid = value;
            }
        }
        private static string m_closeVelroraLid = String.Empty;

        public static void DeleteAllDataBaseRacks()
        {
            try
            {
                // Deletes every rack and saves once. Any exception is written to the console and
                // not rethrown.
                List<DbRack> theRacksFromDb = SysData.UofW.Racks.GetAll().ToList();

                for (int i = 0; i < theRacksFromDb.Count; i++)
                {
                    DbRack rackFromDb = SysData.UofW.Racks.GetSingle(theRacksFromDb[i].RackID);
                    SysData.UofW.Racks.Delete(rackFromDb);
                }
                SysData.UofW.Racks.SaveChanges();
            }
            catch (Exception e)
            {
                System.Console.WriteLine(e.Message);
            }
        }

        public static TaskData.ResidualVolumeMode ResidualVolumeMode { get { return m_residualVolumeMode; } set { m_residualVolumeMode = value; } }
        public static float ResidualVolume { get { return m_residualVolume; } set { m_residualVolume = value; } }
        public static int InterPrimeCycles { get { return m_interPrimeCycles; } set { m_interPrimeCycles = value; } }
        public static float AspFlowrateAdjustment { get { return m_aspFlowrateAdjustment; } set { m_aspFlowrateAdjustment = value; } }
        public static float DispFlowrateAdjustment { get { return m_dispFlowrateAdjustment; } set { m_dispFlowrateAdjustment = value; } }
        public static float AspMaxFlowrate { get { return m_aspMaxFlowrate; } set { m_aspMaxFlowrate = value; } }
        public static float DispMaxFlowrate { get { return m_dispMaxFlowrate; } set { m_dispMaxFlowrate = value; } }

        protected static TaskData.ResidualVolumeMode m_residualVolumeMode;
        protected static float m_residualVolume = 0f;
        protected static int m_interPrimeCycles = 0;
        /// <summary>
        /// The flow-rate adjustments start at 1.
        /// </summary>
        private static float m_aspFlowrateAdjustment = 1f;
        private static float m_dispFlowrateAdjustment = 1f;
        private static float m_aspMaxFlowrate = 0f;
        private static float m_dispMaxFlowrate = 0f;

        public static bool WorkflowRunSubToolTouchOffEnabled
        {
            // Read from settings on every access.
            get { return SysData.UofW.Settings.GetSingle("WorkflowRunSubToolTouchOffEnabled").BoolValue; }
        }

        // Stores the task variable (aspiration, dispense, prime, or wash) biginning from the taskvariables class; or the beginning of the task is it executed individually
        public static TaskVariables taskVariables = new TaskVariables();

        /// <summary>
        /// Returns where the residual volume is to be discarded to.
        /// </summary>
        public static string DiscardResidualVolume()
        {
            // Prime settings win unless the prime type is "NEVER" and the method is "TO TUBE". In
            // that case the wash waste is used when washing is on, else DiscardResidualVolumeTo.
            if (taskVariables.PrimeType != "NEVER" || taskVariables.PrimeMethod != "TO TUBE")
                return taskVariables.PrimeFirstToMethod;
            else if (taskVariables.WashType != "NEVER")
                return taskVariables.WashWaste;

            return taskVariables.DiscardResidualVolumeTo;
        }
    
        public static DbWorkflowReport wFReport = null;

        public static void UpdateActiveSubToolData(string subToolClass = "0000", string rackID = "", int rackIndex = -1, int rackPos = -1)
        {
            try
            {
                // The ActiveInfo_SubToolClassID setter already loads the class for any code other
                // than "0000". Rack ID, index and position are then stored as given, and errors
                // are rewrapped with a fixed message.
                ActiveInfo_SubToolClassID = subToolClass;
                if (subToolClass != "0000")
                {
                    ActiveSubToolClass = SysData.UofW.SubToolClasses.GetSingle(subToolClass);
                }
                else
                {
                    ActiveSubToolGroup = null;
                }
                ActiveSubToolRackID = rackID;
                ActiveInfo_SubToolRackIndex = rackIndex;
                ActiveInfo_SubToolRackPos = rackPos;
            }
            catch (Exception e)
            {
                throw new Exception(ExceptionHandler.AddException(e.Message, "Error while updating the active subtool data."));
            }
        }

        public static void UpdateActiveSubToolData(string subToolClass, wfDeckGroup deckGroup, int rackPos = -1, SubToolStatus subtoolStatus = default(SubToolStatus))
        {
            try
            {
                // With a sub-tool, the group's current object is marked found, used and given the
                // status. The rack index gets rackPos, and the position gets the group's
                // CurrentPosIndex.
                ActiveInfo_SubToolClassID = subToolClass;
                if (subToolClass != "0000")
                {
                    ActiveSubToolClass = SysData.UofW.SubToolClasses.GetSingle(subToolClass);
                    ActiveSubToolGroup = deckGroup;
                }
                else
                {
                    // With "0000", the sub-tool link is cleared, rackPos is stored as the
                    // position, and only the status is set on the current object.
                    ActiveSubToolGroup = null;
                    ActiveSubToolRackID = "";
                    ActiveInfo_SubToolRackIndex = -1;
                    ActiveInfo_SubToolRackPos = rackPos;
                    if (deckGroup != null)
                    {
                        deckGroup.DeckObjects[deckGroup.CurrentObjIndex].SubToolStatus = subtoolStatus;
                    }
                    return;
                }
                ActiveSubToolRackID = deckGroup.RackClassID;
                ActiveInfo_SubToolRackIndex = rackPos;
                ActiveInfo_SubToolRackPos = deckGroup.CurrentPosIndex;
                deckGroup.ObjDispensedInTask(deckGroup.CurrentObjIndex, false);
                deckGroup.DeckObjects[deckGroup.CurrentObjIndex].ObjFound = wfObj.EnumObjFound.Found;
                deckGroup.DeckObjects[deckGroup.CurrentObjIndex].ObjUsed = EnumObjUsed.Used;
                deckGroup.DeckObjects[deckGroup.CurrentObjIndex].SubToolStatus = subtoolStatus;
            }
            catch (Exception e)
            {
                throw new Exception(ExceptionHandler.AddException(e.Message, "Error while updating the active subtool data."));
            }
        }

        public static wfDeckGroup GetWasteDeckGroup(TaskVariables tv, wfDeckGroup washWasteGroup, wfDeckGroup primeToGroup)
        {
            wfDeckGroup wasteGroup = null;
            // "TO TUBE" in any case uses the wash waste. Otherwise the prime group is used unless
            // the first prime goes to "WASTE STATION", which gives null.
            if (tv.PrimeMethod.ToUpper() == "TO TUBE")
            {
                wasteGroup = washWasteGroup;
            }
            else if (tv.PrimeFirstToMethod != "WASTE STATION")
            {
                wasteGroup = primeToGroup;
            }
            return wasteGroup;
        }

        public string GetDeckObjectStringIndex(wfDeckGroup tubeGroup)
        {
            // Defaults to the 1-based "Tube n", so index 2 gives "Tube 3". DNI/DLI port racks use
            // "Port A" or "Port B" for start positions 0 and 1, and other port racks use "Port n".
            int objNumber = tubeGroup.CurrentObjIndex + 1;
            string objString = "Tube " + objNumber.ToString();
            if (tubeGroup.CurrentRack.IsType(_STR.Cat("DNI_PORT", "DLI_PORT"), -1, true))
            {
                string portName = objNumber.ToString();
                if (tubeGroup.StartPos == 0)
                {
                    portName = "A";
                }
                else if (tubeGroup.StartPos == 1)
                {
                    portName = "B";
                }
                objString = "Port " + portName;
            }
            else if (tubeGroup.CurrentRack.isPortType("", true))
            {
                objString = "Port " + objNumber.ToString();
            }
            return objString;
        }
    }
}
