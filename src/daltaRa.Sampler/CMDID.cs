/*
 * Defines the single-character string codes that identify each sampler command. They are public
 * constants in one class, so callers can use a name instead of a bare letter. Because they are
 * const fields, their values are compiled into every assembly that reads them, so changing a
 * letter means rebuilding those callers too.
 */
namespace daltaRa.Sampler
{

    public class CMDID
    {
        /// <summary>
        /// INITIALISE_MAIN sits outside the region but follows the same rule of one letter per
        /// command.
        /// </summary>
        public const string INITIALISE_MAIN = "A";

        #region Commands A-Z
        /// <summary>
        /// Upper- and lower-case letters are separate codes, because string equality in C# is
        /// ordinal and case-sensitive.
        /// </summary>
        public const string INITIALISE_PDRIVE = "B";
        public const string ABORT = "C";
        public const string SETMOTORPOT = "D";
        public const string RGB = "E";
        public const string MOVE_ALL = "F";
        public const string SET_SPEED_ALL = "G";
        public const string POSITION_MODE = "H";
        public const string P_MOTOR_OFF_TIME = "I";
        /// <summary>
        /// spare_J and spare_K hold on to J and K; no other constant here uses those letters.
        /// </summary>
        public const string spare_J = "J";
        public const string spare_K = "K";
        public const string MOVE_P = "L";
        public const string ACCESSORY_COMMS = "M";
        public const string SOFT_RESET = "N";
        public const string READ_PLUNGERHOMESTEPS = "O";
        /// <summary>
        /// MOVE_FZ uses lower-case t, so it is a different code from GET_HARDWARE's upper-case T
        /// even though it is listed among the upper-case letters.
        /// </summary>
        public const string MOVE_FZ = "t";
        public const string ROTATE_FOOT = "P";
        public const string BARCODE_ON = "Q";
        public const string MOTOR_ENABLE = "R";
        public const string GET_MEMORY_DATA = "S";
        public const string GET_HARDWARE = "T";
        public const string GET_STATUS = "U";
        public const string LAST_MOVE_CMD = "V";
        public const string READWRITEEEPROM = "W";
        public const string GET_HALT_STATUS = "X";
        public const string GET_POSITION = "Y";
        public const string SET_HARDWARE = "Z";
        public const string CLEAR_CURRENT_FAULT = "a";
        public const string SOUND_BUZZER = "b";
        public const string AUX_READWRITE = "c";
        public const string PLUNGER_HOME = "e";
        public const string WRITE_CALIBRATION = "f";
        public const string READ_CALIBRATION = "g";
        public const string WASH_PUMP = "h";
        public const string FOOT_MODE = "i";
        public const string XCHANGE_SOLENOID = "j";
        public const string FAULT_CHECKING = "k";
        public const string SHUT_DOWN = "l";
        public const string UN_PARK = "m";
        public const string READWRITE_BARCODE = "n";
        public const string TIMED_SWITCH = "o";
        public const string TIMED_PUMP = "p";
        public const string GET_TUBE_HEIGHT = "s";
        public const string CHECK_TUBE = "u";
        public const string READWRITE_RFID = "v";

        /// <summary>
        /// The codes from here to the end of the region are lower-case letters that are not in
        /// alphabetical order.
        /// </summary>
        public const string DOWNLOADMODE = "w";
        public const string WAIT_FOR_DONE = "x";

        public const string FLOW_RATE_FIXED = "z";

        public const string SIMULATION_MODE = "y";
        public const string GET_PROFILE_2 = "z";

        public const string GET_DATA = "q";

        public const string SET_SECRET_SQUIRREL = "r";

        #endregion

    }
}
