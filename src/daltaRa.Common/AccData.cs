namespace daltaRa.Common
{
    /// <summary>
    /// Process-wide definitions for the accessories. Every member is static, so all callers share
    /// one copy of each value.
    /// </summary>
    public static class AccData
    {
        #region Enumerators

        /// <summary>
        /// Used only as a holder for single-letter command constants. No instance of this struct
        /// carries any data.
        /// </summary>
        public struct COMMANDS
        {
            // Main
            public const char CLEAR_CURRENT_FAULT = 'C';  // ACC clears faults
            public const char READ_WRITE_EEPROM = 'E';    // read from&write to EEPROM
            public const char GET_FIRMWARE_VERSION = 'F'; // ACC gets firmware version
            public const char INITIALISE = 'I';           // ACC starts initialise sequence
            public const char PING = 'P';                 // ACC responds with 'P', no state or code
            public const char GET_STATUS = 'Q';           // ACC sends status
            public const char SOFT_RESET = 'R';           // ACC starts soft reset
            public const char GET_CLASS = 'W';            // ACC sends class number
            public const char ABORT = 'X';                // ACC aborts current sequence
            public const char IDENTIFY = 'U';             // ACC flashes LED
        }

        /// <summary>codes returned from axs_SendCommand</summary>
        public enum COMPLETION_CODE
        {
            /// <summary>
            /// Codes 20 to 26 and 96 to 100 form two separate bands. The explicit numbers fix what
            /// an int cast to this enum maps to, so renumbering changes that mapping.
            /// </summary>
            ACC_SUCCESS = 20,
            ACC_INVALID_COMMAND = 21,
            ACC_INVALID_STATE = 22,
            ACC_RANGE_ERROR = 23,
            ACC_TIMEOUT = 24,
            ACC_ACCESSORY_NOT_READY = 25,
            ACC_EEPROM_FAILURE = 26,

            ACC_FAILURE = 96,
            ACC_INVALID_RESPONSE = 97,
            ACC_UNKNOWN_ERROR = 98,
            ACC_NOT_IN_CORRECT_STATE = 99,
            ACC_SAMPLER_RESPONSE_NULL = 100,
            // Names the callers use
            ACC_ERROR_RESPONSE_INVALID,
            CC_ACC_INVALID_RESPONSE_FROM_ACC,
            CC_ACC_RESPONSE_DATA_OUT_OF_RANGE,
            CC_ACC_UNEXPECTED_RESPONSE_FROM_ACC,
            CC_ACC_UNKNOWN_RESPONSE_FROM_ACC,
            CC_COMMAND_FAILED,
            CC_SUCCESS,
            COM_PORT,
            COMMS_ERR,
            COMPLETION_INVALID_ACCESSORY_RESPONSE,
            COMPLETION_NO_ACCESSORY_RESPONSE,
            COMPLETION_NONE_INIT,
            COMPLETION_SUCCESSFUL,
            COMPLETION_UNKNOWN,
            NO_INIT,
            RET_MISC_ERROR,
            RUN_SUCCESSFUL,
            SPEED_OUT_OF_RANGE,
            // Names the callers use for the codes above
            SUCCESS = ACC_SUCCESS,
            OK = ACC_SUCCESS,
            _RESPONSE = ACC_UNKNOWN_ERROR,
            _CS_NULL = ACC_SAMPLER_RESPONSE_NULL,
            ACC_ERROR_RESPONSE_NULL = ACC_SAMPLER_RESPONSE_NULL
        }

        /// <summary>
        /// These values differ from HeaterCooler.Status, where idle is 0x01 rather than 0x06, so
        /// the two must not be mixed.
        /// </summary>
        public enum ACC_STATE
        {
            UNINITIALISED = 0x05,   // instrument uninitialised
            IDLE = 0x06,            // instrument idle and available for new command
            BUSY = 0x07,            // instrument busy
            FAULT = 0x08,           // instrument faulted
            INITIALISE = 0x09,       // instrument initialising
            ABORT = 0x0F,           // instrument aborting current seq
            /// <summary>
            /// 0x63 is 99, the same number as COMPLETION_CODE.ACC_NOT_IN_CORRECT_STATE, though in a
            /// different enum.
            /// </summary>
            UNKNOWN = 0x63,          // restful API timed out during axs_SendCommand
                                        // Use this to avoid false positives
                                        // E.g. abort command that resets the ACC from busy to idle
                                        // Names the callers use
                                        ERROR,
                                        INVALID_STATE,
            // Names the callers use for the states above
            READY = IDLE,
            WAITING_FOR_INIT = UNINITIALISED,
            COMMS_ERROR = UNKNOWN
        }

        #endregion

        public static bool AccessoriesScanned = false;

        /// <summary>
        /// The command letters under the names the accessory code sends them by.
        /// </summary>
        public const char CLEAR_FAULT = COMMANDS.CLEAR_CURRENT_FAULT;
        public const char EEPROM = COMMANDS.READ_WRITE_EEPROM;
        public const char GET_FIRMWARE_VERSION = COMMANDS.GET_FIRMWARE_VERSION;
        public const char INITIALISE = COMMANDS.INITIALISE;
        public const char PING = COMMANDS.PING;
        public const char GET_STATUS = COMMANDS.GET_STATUS;
        public const char SOFT_RESET = COMMANDS.SOFT_RESET;
        public const char GET_CLASS_ID = COMMANDS.GET_CLASS;
        public const char ABORT = COMMANDS.ABORT;
        public const char LED_BLINK = COMMANDS.IDENTIFY;

        public static int READ_EEPROM  = 0;
        public static int WRITE_EEPROM = 1;
        /// <summary>
        /// With both ends included, 45 to 255 spans 211 addresses.
        /// </summary>
        public static int MIN_EEPROM_ADDRESS = 45;
        public static int MAX_EEPROM_ADDRESS = 255;
        public static int COMMS_RETRIES = 3;
        /// <summary>
        /// Being const, this value is copied into calling assemblies at compile time. Changing it
        /// needs those assemblies rebuilt, unlike the static ints above.
        /// </summary>
        public const int MAX_WRITE_ATTEMPTS  = 5; 

        #region classes

        /// <summary>
        /// Holds the state of a single heater-cooler for the whole process.
        /// </summary>
        public static class HeaterCooler
        {
            public enum HCMonitor
            {
                No,
                Temp,
                Status,
                TempAndStatus,
                // Names the callers use
                Both,
                END_TEMPERATURE,
                Inactive,
                Inactive_Hold,
                None,
                REPORT_TEMPERATURE,
                Temperature
            }

            public static System.Collections.Generic.List<AccData.HeaterCooler.Comms> AccComms = new System.Collections.Generic.List<AccData.HeaterCooler.Comms>();
            public static HCMonitor MonitorHeaterCooler = HCMonitor.No;
            public static bool SendMsg = true; //Msg To HC
            /// <summary>
            /// These DateTime fields hold DateTime.MinValue until they are first assigned.
            /// </summary>
            public static System.DateTime Temp_CycleTime;
            public static System.DateTime Status_CycleTime;  // for dwell time expiries
            public static System.DateTime holdTime;

            //Monitoring the Heater Cooler every 5 sec
            public static int Temp_ReadInterval = 5000;
            public static int Status_ReadInterval = 5000;

            public static EnumTempMode TempMode = EnumTempMode.None;
            public static int Temp1 = 0;
            public static int HoldTime = 0;
            public static int Temp2 = 0;
            public static int RoomTemp = 0;
            public static bool WaitForStable = false;
            public static bool WaitForCompletion = false;
            public static string EndMode = "";

            public static float CurrentTemp = (float)2000.00;
            public static float TempTolerance = (float)0.00;
            public static bool SetTempReached = false; //''the first time the set temperature is reached
            public static bool StableTempReached = false; //' that the temperature has stabilized after having reached the set temperature
            public static bool holding = false;
            public static EnumDisplayMode DisplayMode = EnumDisplayMode.Off;
            /// <summary>
            /// Typed as object and starting as an empty string, so readers must check the actual
            /// type before using it.
            /// </summary>
            public static object RackTempData = "";
            public static bool RackReady = true;

            public class Comms
            {
                public int address;
                public int portOut;
                public int portIn;
            }

            #region Commands
            /// <summary>
            /// Explicit values 0 to 13. The trailing comments record related names and are not part
            /// of the value.
            /// </summary>
            public enum Commands : int
            {
                Initialize = 0,             //INTITIALIZE
                Set_Ports = 1,
                Set_Isocratic_Temp = 2,     //SETTEMP, Set_PrimaryTemp
                Set_Gradient_Temp = 3,
                Set_T1_Temp = 4,            //Set_PrimaryTemp
                Set_T2_Temp = 5,           //Set_SecondaryTemp
                Set_Hold_Time = 6,          // Set_HoldTime
                Set_EndMode = 7,            //Go to Room Temp PREV_Set_KeepRack,SET_ENDMODE
                Get_Rack_Temp = 8,           //FETCHRACKTEMP
                Get_Rack_Signal = 9,        //ReadRackChangeStatus
                Set_TempToolerance = 10,
                SetFastmode = 11,
                Start = 12,                  //Start the temp control TEMPSCGO
                Abort = 13,                  //Abort the temp control OFF
                // Names the callers use
                Batch,
                InitTempController,
                SetDualTempProfile,
                SetSingleTemperature,
                SetTempProbeError,
                TemperatureOFF
            }
            #endregion

            #region Status
            public enum Status : int
            {
                SM_UNINITIALISED = 0x00,
                SM_IDLE = 0x01,
                SM_FAULT = 0x02,
                SM_INITIALISE = 0x03,
                SM_TEST_POINT = 0x04,
                SM_SOFT_RESET = 0x05,
                SM_LED_INDICATOR = 0x06,
                SM_BURN_DEFAULTS = 0x07,
                SM_RUN = 0x08,
                SF_GET_HC_TEMP = 0x09
            }
            #endregion

            #region Run Status
            /// <summary>
            /// None (0) is the default value and differs from Off (1). TempMode starts at None.
            /// </summary>
            public enum EnumTempMode
            {
                None = 0,
                Off = 1,
                Hold = 2,
                SetTemp = 3,
                IsocraticTemp = 4,
                GradientTemp = 5,
                EndTemp = 6,
                ReadOnly = 7,
                // Names the callers use
                End_Hold_Temp,
                End_Room_Temp,
                Hold_Temp,
                Hold_Temp_With_Wait,
                Manual,
                Set_End_Mode,
                TwoStage
            }

            public enum RunStatusMode
            {
                Idle = 0,
                T1_prep = 1,
                T1_heating = 2,
                Hold = 3,
                T2_prep = 4,
                T2_heating = 5,
                End_mode_prep = 6,
                End_mode_Troom_prep = 7,
                End_mode_Troom_cool = 8,
                End_mode_keep = 9
            }

            public enum EnumEndMode
            {
                Off = 0,
                /// <summary>
                /// Takes the value 1 implicitly.
                /// </summary>
                Hold,
                // Names the callers use
                End_Temp,
                EndToHold,
                None,
                Stop_at_End_Temp
            }

            #endregion

            #region Display
            /// <summary>
            /// Off is -1, so default(EnumDisplayMode) is Timer (0), not Off. DisplayMode is
            /// therefore set to Off explicitly.
            /// </summary>
            public enum EnumDisplayMode
            {
                Off = -1, //BACKLIGHT
                Timer = 0, 
                SetTemp = 1, //SET_TEMP
                Text = 2, //SET_TEXT
                Manual = 3, //SET_MANUAL
                // Names the callers use
                Default,
                Rack,
                TempHolding,
                TempStable
            }
            #endregion

            /// <summary>
            /// 'X' and 'Q' here are the same letters as COMMANDS.ABORT and COMMANDS.GET_STATUS.
            /// </summary>
            public class CMDID
            {
                public const char CMDID_T1_SET = 'A';
                public const char CMDID_T2_SET = 'B';
                public const char CMDID_HOLD_TIME = 'K';
                public const char CMDID_END_MODE = 'L';
                public const char CMDID_GET_HC_TEMP = 'D';
                public const char CMDID_GO = 'G';
                public const char CMDID_ABORT = 'X';
                public const char CMDID_GETHARDWARE = 'H';
                public const char CMDID_GET_RACK_TEMP = 'J';
                public const char CMDID_READWRITE_PARAMETER = 'O';//Write a value to a nonvolatile memory location.
                public const char CMDID_S = 'S';//Set the state of the heater/cooler
                public const char CMDID_GET_RACK_SIGNAL = 'V';//Get the status of the rack temperature change signal
                public const char CMDID_GET_STATUS = 'Q';
            }
        }

        /// <summary>
        /// Comms here has the same fields as HeaterCooler.Comms but is a separate type, so the two
        /// lists cannot hold each other's entries.
        /// </summary>
        public class VacManifold
        {
            public static System.Collections.Generic.List<AccData.VacManifold.Comms> AccComms = new System.Collections.Generic.List<AccData.VacManifold.Comms>();

            public class Comms
            {
                public int address;
                public int portOut;
                public int portIn;
            }
        }

        #endregion
    }
}
