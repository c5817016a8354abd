using System.Linq;
using daltaRa.Common;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Address map of the sampler EEPROM, shared by the device firmware and this software. Changing
    /// a value moves where the data is stored.
    /// </summary>
    public class EEPROM // contains a breakout of the entire EEPROM 
    {
        //0 - 199 are reserved for CFG settings
        public const int K_DATA_ADDRESS_START = 300; // This is where Data starts in EEPROM. Do not change.
        /// <summary>
        /// This address lies between the settings range and the data start, and the counter resets
        /// on sampler power-up.
        /// </summary>
        public const int K_DATA_ABNORMAL_BUMPER_TRIGGER_COUNT_ADDRESS = 203; // Number of times an abnormal bumper trigger caused a retry (whether it succeeded or not afterward).  Resets to low-value on sampler power-up.

        //# (NEW ADDRESS STRUCTURE INDICATOR MARKER)
        //# This value is intended to be used to let the C-C# software know at startup of the C# software that the address structure
        //# of the EEPROM has changed since the previous power-cycle of the sampler. To be considered successfully resolved and left-alone (i.e. not changed)
        //# until the next sampler power-cycle, the integer at address "399" of the EEPROM needs to contain a value of -999 at C-C# start-up. If it contains
        //# a different value at start-up, then the new address structure for the release which was just installed has not been migrated to (e.g. the microcontroller
        //# was switched but the EEPROM wasn't cleared i.e. the intervening versions [perhaps, intentionally?] can't be run on the new microcontroller 
        //# which has since been added). In whatever way seems appropriate, the address structure will need to be resolved (copying-over existing values from one area of the EEPROM
        //# to the new address values, or setting the addresses accordingly to new, defined and wanted values).
        public const int K_NEW_ADDRESS_STRUCTURE__INDICATOR_ADDRESS = 399; 
        /// <summary>
        /// At startup the integer at address 399 must hold this value. Any other value means the
        /// address layout has not been migrated yet.
        /// </summary>
        public const int K_NEW_ADDRESS_STRUCTURE__INDICATOR_VALUE = -999; 

        /// <summary>
        /// Key addresses lie at 400 or above. Data starts at 300 and settings use 0 to 199, so new
        /// keys must stay clear of those ranges.
        /// </summary>
        public const int K_KEY_ADDRESS_START = 400; // Key addresses must be at 400 or greater.

        public const int K_BARCODE_TYPE = 400; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        /// <summary>
        /// These two values are for the K_BARCODE_TYPE address and are not addresses themselves.
        /// </summary>
        public const int K_BARCODE_TYPE_SCANNER_1D = 0; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        public const int K_BARCODE_TYPE_SCANNER_2D = 1; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        public const int K_RAND_ERROR = 401; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        public const int K_OTHER_CHANGE = 402; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        public const int K_P_BOOTSTRAP = 403; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        /// <summary>
        /// These two values are for the K_P_BOOTSTRAP address and are not addresses themselves.
        /// </summary>
        public const int K_P_BOOTSTRAP_KEEP_BOOTSTRAP = 0; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        public const int K_P_BOOTSTRAP_EXIT_BOOTSTRAP = 1; /* FIELD_SAMPLER_EEPROM_ADDRESSES */

        public const int K_ALLOW_AUTO_MOTOR_OFF = 404;
        public const int K_F_INIT = 436; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        public const int SMOOTH_MOVE_DEFAULT = 444; 
        public const int SMOOTH_MOVE_ALLOW_DEFAULT_CHANGE = 445; 
        
        //450 reserved for x-axis
        //500 reserved for y-axis
        //550 reserved for z-axis

        public static class Settings
        {
            public const int K_SERIAL_NUMBER = 18; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_SYS_PASSWORD = 19; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_SYSTEM_LOCKED = 20; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_OFFLINE_MODE = 21; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_SIMULATION_MODE = 22; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_DEVICE_TYPE = 23; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            /// <summary>
            /// This shares address 436 with K_F_INIT, so both names refer to the same cell.
            /// </summary>
            public const int F_INIT_VALUE = 436; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_OUT_PORT_1_CONFIG = 440; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_OUT_PORT_2_CONFIG = 441; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_OUT_PORT_3_CONFIG = 442; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int K_OUT_PORT_4_CONFIG = 443; /* FIELD_SAMPLER_EEPROM_ADDRESSES */

            public static void ConfigPortSettings()
            {
                // Walks the four consecutive port config addresses, 440 to 443, so i = 2 maps to
                // K_OUT_PORT_3_CONFIG. Those addresses must stay contiguous and start at
                // K_OUT_PORT_1_CONFIG.
                for (int i = 0; i < 4; i++)
                {
                    int intValue = daltaRaSampler.Instance.ReadEEPROM_asInt(K_OUT_PORT_1_CONFIG + i);
                    int configValue = AppGlobals.GetOutPortSetting(i);

                    // The write happens only when the stored value differs from the application
                    // setting, so a startup with nothing changed writes nothing to the EEPROM.
                    if (intValue != configValue)
                    {
                        daltaRaSampler.Instance.WriteEEPROMAsInt(K_OUT_PORT_1_CONFIG + i, configValue);
                    }
                }
            }
        }

        /// <summary>
        /// Calibration values use the low settings range, 0 to 17. Serial number and other settings
        /// continue from 18.
        /// </summary>
        public static class Calibration
        {
            public const int CAL_X_OFFSET = 0; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_Y_OFFSET = 1; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_Z_OFFSET = 2; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_X_GRAD = 3; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_Y_GRAD = 4; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_BACK_GRAD = 5; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_FRONT_GRAD = 6; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_F2B_DIFF = 7; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_X_COEFF = 8; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_Y_COEFF = 9; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_TR_Y = 10; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_TR_Z = 11; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_BUMPER_LEAN = 12; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_R_OFFSET = 13; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_TR_X = 14; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_DATE = 15; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_X_GRAD_IN_Z = 16; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
            public const int CAL_Y_GRAD_IN_Z = 17; /* FIELD_SAMPLER_EEPROM_ADDRESSES */
        }
    }
}
