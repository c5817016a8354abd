/*
 * Defines the shared vocabulary for system settings: string constants naming each stored key,
 * numeric sentinels and limits, an engagement-state enum with many alias names, and one parser
 * that turns "auto" text into sentinel numbers. For each key constant, its string value, not its
 * name, is the text that identifies a setting. ReturnAutoPosValue returns the -1000, -1001 and
 * -1002 sentinels declared alongside it. The only writable state is PercentTubeFill, a static
 * float shared by every caller.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace daltaRa.Common
{
    /// <summary>
    /// No member needs an instance. Everything here is a constant, the nested enum, a static method
    /// or a static field, so callers write SysSettings.K_SOUND_ON and similar.
    /// </summary>
    public class SysSettings
    {
        /// <summary>
        /// Each K_ string holds one key text. Because the constants are const, their values are
        /// copied into every compiled caller, so a changed text takes effect in another assembly
        /// only after that assembly is rebuilt. Names and texts do not always match; for example,
        /// K_SHOW_ADVANCED_STATE holds "Show_Advanced_Status".
        /// </summary>
        public const string K_OFFLINE_MODE = "Offline_Mode";
        public const string K_SIMULATION_MODE = "Simulation_Mode";
        public const string K_BUFFERED_LINES = "Buffered_Lines";
        public const string K_SHOW_ADVANCED_STATE = "Show_Advanced_Status";
        public const string K_SOUND_ON = "Sound_On";
        public const string K_COMMS_MODE = "Comms_Mode";
        public const string K_WRITE_TO_CONSOLE = "Write_To_Console";
        public const string K_USE_SYNCHRONISED_MOVES = "Use_Synchronised_Moves";
        public const string K_SHOW_GRAPHICS = "Show_Graphics";
        public const string K_SHOW_DECK_CONFIRM = "Show_Deck_Confirm";
        /// <summary>
        /// The constant is named K_CYLE_RUN, while its key text is "Cycle_Run"; refer to it by the
        /// name as it stands.
        /// </summary>
        public const string K_CYLE_RUN = "Cycle_Run";
        public const string K_SYS_LOCKED = "Sys_Locked";
        public const string K_CHECK_TOOL = "Check_Tool";
        public const string K_DEFAULTSERIALPORT = "DefaultSerialPort";
        public const string K_COMMAND_RETRIES = "Command_Retries";
        public const string K_DEFAULTBLUETOOTHPORT = "DefaultBluetoothPort";
        public const string K_FULLSCREEN = "FullScreen";
        public const string K_SCREEN_WIDTH_PERCENT = "Screen_Width_Percent";
        public const string K_ASPECT_RATIO = "AspectRatio";
        public const string K_PAGEMENU_POS = "PageMenu_Pos";
        public const string K_COMMUNICATIONS_TYPE = "Communications_Type";
        public const string K_ENCRYPT_DATA = "Encrypt_Data";
        public const string K_ENABLETOOLSCAN = "EnableToolScan";
        public const string K_ENABLERACKSCAN = "EnableRackScan";
        public const string K_WARN_IF_EXCESS_RACKS = "Warn_If_Excess_Racks";
        public const string K_CLEARRACKOBJHEIGHTS = "ClearRackObjHeights";
        public const string K_ENABLEGETTUBEHEIGHTS = "EnableGetTubeHeights";
        public const string K_ENABLETUBESCAN = "EnableTubeScan";
        public const string K_ENABLETUBEDETECTION = "EnableTubeDetection";
        public const string K_CONFIRMMISSINGTUBE = "ConfirmMissingTube";
        /// <summary>
        /// This is a separate key from K_FORCE_PRE_RUN_INIT further down. "Force_PreRun_Init" and
        /// "Force_Pre_Run_Init" are different strings, so they address different entries.
        /// </summary>
        public const string K_FORCE_PRERUN_INIT = "Force_PreRun_Init";
        public const string K_USE_NEEDLE_TIP_TOUCH_SENSOR = "UseNeedleTipTouchSensor";
        public const string K_USE_MANUAL_FILTER_ENTRY = "UseManualFilterEntry";
        public const string K_USE_MANUAL_SPE_CARTRIDGE_ENTRY = "UseManualSPECartridgeEntry";
        public const string K_MAX_CARTRIDGE_TOUCH_OFF_COUNT = "MaxCartridgeTouchOffCount";
        public const string K_MAX_UPDATABLE_ACCESSORIES = "MaxUpdatableAccessories";

        public const string K_DEFAULT_SMOOTH_MOVE_MULTIPLIER = "Default_Smooth_Move_Multiplier";
        public const string K_SHOW_DISPLAY_SETTINGS_WARNING = "Show_Display_Settings_Warning";

        public const string K_WFRHIGHESTRECORDNO = "WFRHighestRecordNo";

        public const string K_UPWFORMAT = "UPWFormat";
        public const string K_FILTER_NEEDLE_PICKUP_R = "Filter_Needle_Pickup_R";
        public const string K_FOOT_LUER_CLEAR_R = "Foot_Luer_Clear_R";
        public const string K_LUERTOOLPOTSETTING = "LuerToolPotSetting";
        public const string K_LASTRUNSOFTWAREVERSION = "LastRunSoftwareVersion";
        public const string K_RUNDATAPATH = "RunDataPath";
        public const string K_BUMPEROFFSET = "BumperOffset";
        public const string K_DOPRERUNVALIDATION = "DoPreRunValidation";
        public const string K_DODEMOSCANS = "DoDemoScans";
        public const string K_DEFAULT_LUER_COMPRESSION = "Default_Luer_Compression";
        public const string K_TEMP_PROBE_ERROR = "Temp_Probe_Error";
        public const string K_PORTINSERT_OFFSET = "PortInsert_Offset";
        public const string K_DEFAULTPERCENTTUBEFILL = "DefaultPercentTubeFill";
        public const string K_REMOVE_OLD_FILTER_TOOL = "Remove_Old_Filter_Tool";    //28/09/16 Old filter tool auto remove.
        public const string K_CLEAN_OLD_DEBUG_FILES = "Clean_Old_Debug_Files";
        public const string K_SAVEREPORTS = "SaveReports";

        public const string K_SHOWREPORTSVIEWER = "ShowReportsViewer";
        public const string K_EXPORTREPORTHEADER = "ExportReportHeader";
        public const string K_REPORTEXPORTFOLDER = "ReportExportFolder";
        public const string K_SHOWAUDITSVIEWER = "ShowAuditsViewer";

        //29/01/16 Added, some obselete
        public const string K_SPE_EXTRACT_DUTYCYLE = "SPE_Extract_DutyCyle";
        public const string K_SPE_EXTRACT_TIME = "SPE_Extract_Time";
        public const string K_SHOWINSTALLATIONGUIDE = "ShowInstallationGuide";
        public const string K_CONVERTTOOLDATABASEONRESTART = "ConvertToolDatabaseOnRestart";
        public const string K_DEFAULT_AUTODISPENSEPOS = "Default_AutoDispensePos";
        public const string K_CONNECTEDTOINTERNET = "ConnectedToInternet";
        public const string K_ALLOW_TASK_RENAMING = "Allow_Task_Renaming";
        public const string K_SHOWREMTIME = "ShowRemTime";
        public const string K_COLORDARKDIM = "ColorDarkDim";
        public const string K_COLORLIGHTDIM = "ColorLightDim";
        public const string K_VALIDATEVOLUMES = "ValidateVolumes";
        public const string K_FORCEREPORTWRITING = "ForceReportWriting";
        public const string K_PLUNGERPOS_VOL = "PlungerPos_Vol";
        /// <summary>
        /// The key text uses the mixed-case "SPEed" prefix, as do several speed keys in the region
        /// below. The exact casing is part of the text, so matching on "Speed" would not find it.
        /// </summary>
        public const string K_SPEED_VALVEPRIME = "SPEed_ValvePrime"; 
        public const string K_TOOLRELEASEDELAY = "ToolReleaseDelay";
        public const string K_ACCESSORYMANUALCONTROL = "AccessoryManualControl";
        public const string K_PROBEDISPENSERDISPENSEPAUSESENTTOPUMP = "ProbeDispenserDispensePauseSentToPump";

        public const string K_WORKFLOWRUNSUBTOOLTOUCHOFFENABLED  = "WorkflowRunSubToolTouchOffEnabled";
        public const string K_SHOWCAPPEDTUBESBUTTON = "ShowCappedTubesButton";
        public const string K_RACKSCANOFFSETFROMSTANDARDZPOS = "RackScanOffsetFromStandardZPos";
        public const string K_TOOLPICKUPVERSION = "ToolPickupVersion";
        public const string K_NEEDLE_PICKUP_OFFSETZ = "Needle_Pickup_OffsetZ";
        public const string K_USE_SIMULATION_SPEED = "Use_Simulation_Speed";
        public const string K_TASKS_DISPLAYLISTOPTIONS = "Tasks_DisplayListOptions";
        public const string K_AUTO_CONNECT = "Auto_Connect";
        public const string K_DOPRERUNTUBEGROUPCHECK = "DoPreRunTubeGroupCheck";
        /// <summary>
        /// Distinct from K_FORCE_PRERUN_INIT above; the two texts differ only by one underscore.
        /// </summary>
        public const string K_FORCE_PRE_RUN_INIT = "Force_Pre_Run_Init";
        public const string K_ALLOW_MAX_PIERCER_INSERT = "Allow_Max_Piercer_Insert";
        public const string K_TOOL_PARK_Y_BACKOFF = "Tool_Park_Y_Backoff";
        public const string K_TOOL_TOFOOT_CLEARANCE = "Tool_ToFoot_Clearance";
        public const string K_SAFEPIERCERRECESS = "SafePiercerRecess";

        public const string K_NEEDLETOBASEOFFSET = "NeedleToBaseOffset";
        public const string K_TOOLTOLERANCEBUFFER = "ToolToleranceBuffer";
        public const string K_DEFAULTWASHNEEDLEPOS = "DefaultWashNeedlePos";
        public const string K_VIALPENETRATIONBUMPERBUFFER = "VialPenetrationBumperBuffer";
        public const string K_DEFAULTOVERASPIRATEPERCENT = "DefaultOverAspiratePercent";
        public const string K_TOOL_SCAN_Y_OFFSET = "Tool_Scan_Y_Offset";
        public const string K_AUTOSKIMHEIGHT = "AutoSkimHeight";
        public const string K_USE_NEW_FZ_MOVE = "Use_New_FZ_Move";
        public const string K_MIN_TOOL_VOLUME_PERCENT = "Min_Tool_Volume_Percent";

        public const string K_PLUNGERINIT_BACKSTEPS = "PlungerInit_BackSteps";
        public const string K_PLUNGERHOME_BACKSTEPS = "PlungerHome_BackSteps";
        public const string K_TOTAL_PIERCERLENGTH = "Total_PiercerLength";
        public const string K_SHOWCALIBDATA = "ShowCalibData";

        public const string K_PLAY_STARTWARNING = "Play_StartWarning";
        public const string K_SHOW_RACKS_OPTION = "Show_Racks_Option";
        public const string K_BARCODEINSTALLED = "BarcodeInstalled";
        public const string K_BUMPERCORRECTIONZ = "BumperCorrectionZ";

        /// <summary>
        /// Unlike the other keys, this key text includes a % character.
        /// </summary>
        public const string K_HELP_WIDTH_PERCENTAGE_PAGE = "Help_Width_%Page";
        public const string K_DELETE_RTF_FILES_AFTER_IMPORT = "Delete_RTF_Files_After_Import";

        #region commands moved from commands/SysCommand for JSON serialization
        public const string K_INTERMEDIATE_PRIMECYCLES = "Intermediate_PrimeCycles";
        public const string K_PRIME_NEEDLERINSEINSERT = "Prime_NeedleRinseInsert";
        public const string K_SPEED_FOOT_EXTRACT_R = "SPEed_Foot_Extract_R";
        public const string K_SPEED_NEEDLE_PICKUP_R = "SPEed_Needle_Pickup_R";
        public const string K_SPEED_EXTRACT_FZ = "SPEed_Extract_FZ";
        public const string K_SPEED_RACK_CLEARANCE = "SPEed_Rack_Clearance";
        /// <summary>
        /// This key text contains an &amp; character between "Carry" and "Extract".
        /// </summary>
        public const string K_SPEED_CARRY_AND_EXTRACT_F = "SPEed_Carry_&_Extract_F";
        public const string K_SPEED_EXTRACT_SPEED = "SPEed_Extract_Speed";
        public const string K_DEFAULT_TOOL_SAFETY_MODE = "Default_Tool_Safety_Mode";
        public const string K_SPEED_WASH_X = "SPEed_Wash_X";
        public const string K_SPEED_WASTE_X = "SPEed_Waste_X";
        public const string K_WASH_FOOT_SPEED_OFFSET = "Wash_Foot_SPEed_Offset";
        public const string K_SOLVENTMANIFOLDLUERPORTENGAGEMENT = "SolventManifoldLuerPortEngagement";
        public const string K_SOLVENTMANIFOLDNEEDLEPORTINSERT = "SolventManifoldNeedlePortInsert";
        public const string K_SOLVENTMANIFOLDSPEEDPORTENGAGEMENT = "SolventManifoldSPEedPortEngagement";
        public const string K_TOUCHOFFPROBE_TOUCHTOLERANCE = "TouchOffProbe_TouchTolerance";
        public const string K_WRITERAWMOVECOMMANDS = "WriteRawMoveCommands"; //22/06/16 SPelling mistake,HL3Test & Firmware
        public const string K_ASPIRATIONNEEDLEALLOWABLELENGTHVARIATION = "AspirationNeedleAllowableLengthVariation";
        public const string K_PPOSXCHANGETOOLCOUPLINGOPENED = "PPosXChangeToolCouplingOpened";
        public const string K_ENABLESAMPLETABLE = "EnableSampleTable";
        public const string K_MAXNEEDLEBASEOFFSETVIALHEIGHTPERCENTAGE = "MaxNeedleBaseOffsetVialHeightPercentage";
        public const string K_MAGNETICSTIRRER_PULSEMODE_DEFAULT_TOTAL_TIME = "MagneticStirrer_PulseMode_Default_Total_Time";
        public const string K_MAGNETICSTIRRER_PULSEMODE_DEFAULT_STANDARD_RPM = "MagneticStirrer_PulseMode_Default_Standard_RPM";
        public const string K_MAGNETICSTIRRER_PULSEMODE_DEFAULT_PULSE_RPM = "MagneticStirrer_PulseMode_Default_Pulse_RPM";
        public const string K_MAGNETICSTIRRER_PULSEMODE_DEFAULT_INTERVAL = "MagneticStirrer_PulseMode_Default_Interval";
        public const string K_MAGNETICSTIRRER_PULSEMODE_DEFAULT_DURATION = "MagneticStirrer_PulseMode_Default_Duration";
        public const string K_MAGNETICSTIRRER_DEFAULT_STIR_POWER = "MagneticStirrer_Default_Stir_Power";
        public const string K_MAGNETICSTIRRER_STDMODE_DEFAULT_RPM = "MagneticStirrer_StdMode_Default_RPM";
        public const string K_PRIME_TOTUBE_NEEDLEINSERT = "Prime_ToTube_NeedleInsert";
        #endregion
        //COMMANDS

        //26/06/16 If a workflow has failed for some reason, by default it will restore.
        public const string K_ENABLE_WORKFLOW_RESTORE = "Enable_Workflow_Restore";

        // Firmware Native
        public const string K_SPEED_MOVE_X = "Speed_Move_X";
        /// <summary>
        /// Together with K_SPEED_MOVE_X above, there is one key per axis letter: X, Y, Z, F, G, R
        /// and P, plus the combined FZ.
        /// </summary>
        public const string K_SPEED_MOVE_Y = "Speed_Move_Y";
        public const string K_SPEED_MOVE_Z = "Speed_Move_Z";
        public const string K_SPEED_MOVE_F = "Speed_Move_F";
        public const string K_SPEED_MOVE_G = "Speed_Move_G";
        public const string K_SPEED_MOVE_R = "Speed_Move_R";
        public const string K_SPEED_MOVE_P = "Speed_Move_P";
        public const string K_SPEED_MOVE_FZ = "Speed_Move_FZ";

        // Common
        public const string K_SPEED_PICKUP_OFFSET = "Speed_Pickup_Offset";
        public const string K_OVER_RACK_OFFSET = "OverRackOffset";                // Native
        /// <summary>
        /// The constants K_MAX_RPM and K_MIN_RPM hold the texts "ShakerMaxRpm" and "ShakerMinRpm";
        /// the word Shaker appears only in the text.
        /// </summary>
        public const string K_MAX_RPM = "ShakerMaxRpm";                           // Native (Query)
        public const string K_MIN_RPM = "ShakerMinRpm";                           // Native (Query)

        public const string K_FOOT_ALIGNED_R = "Foot_Aligned_R";
        public const string K_FOOT_NEEDLE_PICKUP_R = "Foot_NeedlePickup_R";
        public const string K_TOOL_FIRST_X = "Tool_First_X";
        public const string K_TOOL_SPACING_X = "Tool_Spacing_X";  // Keep it in USA format (or can it be moved?)
        public const string K_TOOL_PREPICKUP_Z = "Tool_PrePickup_Z";
        public const string K_TOOL_PICKUP_Y = "Tool_Pickup_Y";
        public const string K_TOOL_EXTRACT_Z = "Tool_Extract_Z";
        public const string K_FOOT_NEEDLEENGAGE = "Foot_NeedleEngage";   // Keep it in USA format (or can it be moved?)
        public const string K_PLUNGER_PREENGAGE_P = "Plunger_PreEngage_P";
        public const string K_TOOL_PICKUPRETRY = "Tool_PickupRetry";
        public const string K_TOOL_PARK_Y = "Tool_Park_Y";
        public const string K_TOOL_PARK_Z = "Tool_Park_Z";
        public const string K_FOOT_PARKPOS_F = "Foot_ParkPos_F"; // Keep it in USA format (or can it be moved?)
        public const string K_FOOT_NEEDLEDISENGAGE_F = "Foot_NeedleDisengage_F"; // Keep it in USA format (or can it be moved?)
        public const string K_TOOL_PARK_RETRY = "Tool_ParkRetry";
        public const string K_SYSTEMLOCK_POS = "SystemLock_Pos";
        public const string K_SYSTEMLOCK_Z = "SystemLock_Z";
        /// <summary>
        /// The key text is "Foot_Disengaged_R", which has a d that the constant name lacks.
        /// </summary>
        public const string K_FOOT_DISENGAGE_R = "Foot_Disengaged_R"; // Keep it in USA format (or can it be moved?)
        public const string K_FOOT_TOOL_CLEAR_R = "Foot_Tool_Clear_R";  // Keep it in USA format (or can it be moved?)
        public const string K_FOOT_BUMPER_SPACE = "Foot_Bumper_Space";
        public const string K_FOOT_PIERCERLENGTH = "Foot_PiercerLength"; // Keep it in USA format (or can it be moved?)
        public const string K_FOOT_THICKNESS = "Foot_Thickness";  // Keep it in USA format (or can it be moved?)
        public const string K_FEET_THICKNESS = "Feet_Thickness";  // Keep it in USA format (or can it be moved?)
        public const string K_FOOT_OBJECT_OFFSET = "Foot_Object_Offset";  // Keep it in USA format (or can it be moved?)
        public const string K_NEEDLE_PIERCER_EXTEND = "Needle_Piercer_Extend"; // Keep it in USA format (or can it be moved?)
        public const string K_TOOL_COUPLINGHEIGHT = "Tool_CouplingHeight";
        public const string K_TOOL_BUFFERPERCENT = "Tool_BufferPercent";
        public const string K_TOOL_TAGOFFSET = "Tool_TagOffset";

        public const string K_TOOL_SCAN_Z = "Tool_Scan_Z"; // Keep it in USA format (or can it be moved?)
        public const string K_RACK_TAG_POS = "Rack_Tag_Pos";
        public const string K_TOOL_SCAN_SPEED = "Tool_Scan_Speed";
        public const string K_RACK_SCAN_SPEED = "Rack_Scan_Speed";
        public const string K_RACK_SCAN_Y = "Rack_Scan_Y";        // Keep it in USA format (or can it be moved?)

        /// <summary>
        /// The wash and waste positions each have both an X and a Y key, whereas home has only an X
        /// key.
        /// </summary>
        public const string K_WASH_X = "Wash_X";
        public const string K_WASH_Y = "Wash_Y";
        public const string K_WASH_FOOT_OFFSET = "Wash_Foot_Offset"; // Keep it in USA format (or can it be moved?)
        public const string K_WASH_HEIGHT = "Wash_Height";
        public const string K_WASTE_X = "Waste_X";
        public const string K_WASTE_Y = "Waste_Y"; // Keep it in USA format (or can it be moved?)
        public const string K_HOME_X = "Home_X";


        public const string K_ASPIRATE_PIERCE_MODE = "Aspirate_Pierce_Mode";
        public const string K_DISPENSE_PIERCE_MODE = "Dispense_Pierce_Mode";
        public const string K_FIRMWAREVERSION = "FirmwareVersion";

        /// <summary>
        /// The constant is named K_WORKFLO_RECOVERY_FUNCTION, while its text spells out
        /// "Workflow_Recovery_Function".
        /// </summary>
        public const string K_WORKFLO_RECOVERY_FUNCTION = "Workflow_Recovery_Function";
        /// <summary>
        /// These keys share the ActiveInfo_ text prefix. K_ACTIVETOOLINFO_TOOLPARKPOS below has a
        /// different name prefix but uses the same ActiveInfo_ text.
        /// </summary>
        public const string K_ACTIVEINFO_TOOL_ENGAGED = "ActiveInfo_ToolEngaged";
        public const string K_ACTIVEINFO_TOOLSERIALNO = "ActiveInfo_ToolSerialNo";
        public const string K_ACTIVETOOLINFO_TOOLPARKPOS = "ActiveInfo_ToolParkPos";
        public const string K_ACTIVEINFO_SUBTOOLCLASSID = "ActiveInfo_SubToolClassID";
        public const string K_ACTIVEINFO_SUBTOOLRACKPOS = "ActiveInfo_SubToolRackPos";
        public const string K_ACTIVEINFO_SUBTOOLRACKINDEX = "ActiveInfo_SubToolRackIndex";
        //26-03-17 Active deck update for rack scan
        public const string K_ACTIVEINFO_DECKPOS = "ActiveInfo_DeckPos";

        // 02/05/2016 added new key
        public const string K_ACTIVEINFO_PIERCERINSERT = "ActiveInfo_PiercerInsert";
        public const string K_ACTIVEINFO_NEEDLEINSERT = "ActiveInfo_NeedleInsert";

        //CFR11
        public const string K_21_CFR_PART_11_FEATURES = "21_CFR_Part_11_Features";
        public const string K_USER_ACCOUNTS_ACCESS_LEVELS = "User_Accounts_Access_Levels";
        public const string K_FIRST_ADMIN_TEMPORARY_PASSWORD = "First_Admin_Temporary_Password";
        public const string K_MAX_USER_LOGIN_ATTEMPTS = "Max_User_Login_Attempts";
        public const string K_ELECTRONIC_SIGNATURES = "Electronic_Signatures";
        public const string K_QUALIFICATION_CHECKS = "Qualification_Checks";
        public const string K_IQ_CONFIRM_CHECK = "IQ_Confirm_Check";
        public const string K_PQ_CONFIRM_CHECK = "PQ_Confirm_Check";
        public const string K_OQ_CONFIRM_CHECK = "OQ_Confirm_Check";
        public const string K_WORKSTATION_LOCK_PASSWORD = "WorkstationLock_Password";
        public const string K_WORKSTATION_LOCK_SERIAL = "WorkstationLock_Serial";

        public const float K_ToolReadOffset = 28.8f;
        /// <summary>
        /// These are sentinels that stand for "automatic" in place of a real value: -1000 is plain
        /// auto, -1001 is auto low and -1002 is auto high, exactly as ReturnAutoPosValue returns
        /// them.
        /// </summary>
        public const float K_DefaultSetting = -1000;
        public const float K_DefaultSetting_L = -1001;
        public const float K_DefaultSetting_H = -1002;
        /// <summary>
        /// This has the same value, -1003, as K_PiercerFree, so a float comparison cannot tell the
        /// two apart.
        /// </summary>
        public const float K_DefaulTSetting_N = -1003;
        public const float K_PiercerFree = -1003;

        /// <summary>
        /// Equal to K_MaxRackPositions (16) and one past K_MaxRackPositions_ZeroBased (15).
        /// </summary>
        public const int K_AccessoryRackStartIndex = 16;
        /// <summary>
        /// This is expressed as a fraction, 0.1, whereas the flowrate constants below are whole
        /// percentages such as 70 and 50.
        /// </summary>
        public const float K_AutoWashMinToolPercent = 0.1f;    // Auto Foot Wash is only performed if the tool percentage is above this level (10%)
        public const float K_AutoWashAspFlowrate = 70;         // Auto Foot Wash Aspirate flowrate in "%'
        public const float K_AutoWashDispFactor = 4;           // Auto Foot Wash Dispense Factor compared to the dispense flowrate. i.e. Min dispense flowrate * K_AutoWashDispFactor
        public const float K_AutoPrimeMinToolPercent = 0.1f;   // Auto Prime is only performed if the tool percentage is above this level (10%). Update K_AutoWashMinToolPercent!!!
        public const float K_AutoPrimeAspFlowrate = 50;        // Auto Prime Aspirate flowrate in "%'
        public const float K_AutoPrimeDispFactor = 6;          // Auto Prime Dispense Factor compared to the dispense flowrate. i.e. Min dispense flowrate * K_AutoWashDispFactor

        //26/03-17 Plunger home offset figures
        public const float K_PlungerHomeOffset = 15;  // Plunger home offset as 'dispense 15ul, homing at stratXbug
        public const float K_PlungerHomeSpeed = 30;  // Plunger home speed, microlitres per second

        public const int K_MaxRackPositions_ZeroBased = 15;  // 25/10/16 0 based max rack pos. For non 0 based rack pos use K_MaxRackPositions
        public const int K_MaxRackPositions = 16;
        public const int K_MaxAccessories = 7;
        public const int K_MaxAccessoryMats = 6;
        public const int K_MaxDeckMats = 22;

        public const float LONG_NEEDLE_LIMIT = 85.0f;
        public const float LONG_NEEDLE_PIERCING_EXPOSURE = 15.0f;
        public const float STD_NEEDLE_PIERCING_EXPOSURE = 20.0f;

        /// <summary>
        /// Engagement states. The first seven names get distinct values 0 to 6 in declaration
        /// order. Every later name is an alias set equal to one of NotEngaged, Engaged or
        /// PartiallyEngaged, so it adds a spelling rather than a new state.
        /// </summary>
        public enum TOOL_ENGAGEMENT_STATE
        {
            NotEngaged,
            Engaged,
            PartiallyEngaged,
            // Names the callers use
            ENGAGED_PENDING_COUPLING_LOCKED,
            Engaging,
            ENGAGING_TOOL,
            /// <summary>
            /// FALSE is its own value, 6, not an alias of NotEngaged, while TRUE below is an alias
            /// of Engaged. As a result, FALSE != NotEngaged but TRUE == Engaged.
            /// </summary>
            FALSE,
            /// <summary>
            /// Because aliases share a value, Released == NotEngaged == 0. ToString on such a value
            /// may return any of its names, and a switch cannot have case labels for two aliases of
            /// the same value.
            /// </summary>
            Disengaged = NotEngaged,
            DISENGAGED = NotEngaged,
            DISENGAGED_TOOL = NotEngaged,
            ENGAGED = Engaged,
            ENGAGED_TOOL = Engaged,
            Not_Engaged = NotEngaged,
            Released = NotEngaged,
            TOOL_FULLY_ENGAGED = Engaged,
            TOOL_NOT_ENGAGED = NotEngaged,
            TOOL_PARTIALLY_ENGAGED = PartiallyEngaged,
            TRUE = Engaged
        }

        /// <summary>
        /// Maps free text for an auto position to a sentinel. For example, " Auto-High " becomes
        /// "AUTO HIGH" and returns -1002, and "auto-low" returns -1001. Anything unmatched,
        /// including a number such as "12.5", returns -1000 and is never parsed. A null val throws
        /// on ToString.
        /// </summary>
        public static float ReturnAutoPosValue(object val)
        {
            // Only hyphens are replaced, so "auto_low", or "AUTO  LOW" with two inner spaces,
            // stays unmatched and falls through to -1000.
            string valTxt = val.ToString().ToUpper().Replace('-', ' ').Trim();

            // Whitespace-only input trims to empty and counts as plain auto.
            if ((valTxt == "AUTO") || (valTxt == string.Empty))
                return SysSettings.K_DefaultSetting;

            if (valTxt == "AUTO LOW")
                return SysSettings.K_DefaultSetting_L;
            if (valTxt == "AUTO HIGH")
                return SysSettings.K_DefaultSetting_H;

            return SysSettings.K_DefaultSetting;  // return auto default as a fallback...
        }

        /// <summary>
        /// Static and writable, initialised to 80.0. A change made by any caller is seen by all
        /// other callers for the rest of the process.
        /// </summary>
        public static float PercentTubeFill = 80.0f;

    } // class SysSettings
}
