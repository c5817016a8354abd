using daltaRa.Common;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Failure Fault Types
    /// </summary>
    public enum EnumFailureFault
    {
        /// <summary>
        /// Values 15 to 19 are not defined; possible loss of communication uses 20.
        /// </summary>
        FF_NONE = 0,
        FF_STEPLOSS_X = 1,
        FF_STEPLOSS_Y = 2,
        FF_STEPLOSS_Z = 3,
        FF_BUMPER = 4,
        FF_STEPLOSS_P = 5,
        FF_STEPLOSS_F = 6,
        FF_STEPLOSS_G = 7,
        FF_STEPLOSS_R = 8,
        FF_FAIL_CALIB_READ = 9,
        FF_HALT = 10,
        FF_FAIL_EEPROM_READ = 11,
        FF_RAND_ERROR = 12,
        FF_INIT_FAILURE = 13,
        FF_INIT_TOUCH_FAIL = 14,
        FF_POSSIBLY_NO_COMMS = 20,
        // The gripper tool met an obstruction (the buzzer stays quiet for it)
        GripperObstructed = 21,
        // Names the commands use
        NoFault = FF_NONE,
        BUMPER = FF_BUMPER,
        Bumper = FF_BUMPER,
        ROBOT_BUMPER_TOUCH = FF_BUMPER,
        BUMPER_OR_DRIVE_LIMIT = FF_BUMPER,
        ErrorBumperLimitSwitch = FF_BUMPER,
        // The plunger stalled against a force it could not push through.
        StepLoss = FF_STEPLOSS_P,
        CollaborativeForce = FF_STEPLOSS_P,
    }

    /// <summary>
    /// Machine State Types
    /// </summary>
    public enum EnumStateMachine
    {
        /// <summary>
        /// NOCOMMS is -1 and is not a firmware state.
        /// </summary>
        NOCOMMS = -1,
        UNINITIALISED = 0,      // firmware is just starting..
        IDLE = 1,          // firmware is idle - just finished operation
        BUSY = 2,          // firmware busy..
        PARTIAL_INIT = 3,      // x,y and z axes have been initialised and are ok
        FAULT = 4,          // fault detected - faultType variable is valid - cleared by reinitialising
        INITIALISE = 5,      // initialising firmware
        CALIBRATE = 6,          // calibrating firmware
        MOVE_X_STEPS = 7,      // Move X axis scurve
        MOVE_Y_STEPS = 8,      // Move Y axis scurve
        MOVE_Z_STEPS = 9,      // Move Z axis scurve
        MOVE_P_STEPS = 10,      // Move P axis using standard ramping
        MOVE_F_STEPS = 11,     // Move F axis using scurve profile
        ROTATE_FOOT = 12,        // Move G axis using standard ramping
        MOVE_XY_STEPS = 13,     // move x and y simultaneously using linear interpolation
        MOVE_ALL_STEPS = 14,     // move all axes using linear interpolation
        MOVE_FZ_STEPS = 15,     // Move F and Z axis simultaneously using linear interpolation
        MOVE_PZ_STEPS = 16,     // Move P and Z axis simultaneously using linear interpolation
        PLUNGER_HOME = 17,
        SCANTOOLS = 18,          // get tool IDs
        SCANRACKS = 19,           // get rack IDs
        ABORT = 20,          // tells firmware to stop current scurve
        TUBE_HEIGHT_DETECT = 21,
        UNPARK=22,
        MOTORS=23,
        TOOLFOUND=24,
        BUMPER_CONTINUE=25,
        /// <summary>
        /// ANY is a wildcard used only in comparisons, never a real state.
        /// </summary>
        ANY = 99,          // any state - used for conditional state1==state2... (state2==ANY)
        // Names the commands use
        INITIALISED = 26,
        ERROR = FAULT,
        TOOLSREADY = TOOLFOUND,
    }
}
