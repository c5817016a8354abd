namespace daltaRa.Common
{
    /// <summary>
    /// Run state shared by the run thread, the commands and the screens.
    /// </summary>
    public static class Status
    {
        /// <summary>
        /// System modes after which a pause is possible (CommandBase.CanPauseAfterThis).
        /// </summary>
        public enum Sys_Mode
        {
            SYS_IDLE,
            NORMAL,
            Ready,
            Off,
            Homemode,
            WASH,
            AFTER_WASH,
            Pause,
            PausedWait,
            PAUSED_USER_IO,
            SYS_PROGRAM_PAUSED,
            Stop,
            STOPPED,
            ECFGenie_TOOL_PICKUPING,
            Run,
            Paused = Pause
        }

        public enum enumPreRunState
        {
            preRunState_IDLE
        }

        public static Sys_Mode SystemMode = Sys_Mode.SYS_IDLE;
        public static enumPreRunState preRunState = enumPreRunState.preRunState_IDLE;

        /// <summary>
        /// A command is waiting for the instrument to report done.
        /// </summary>
        public static bool WaitForDone = false;

        /// <summary>
        /// A command is waiting for the heater-cooler to reach its temperature.
        /// </summary>
        public static bool WaitForHeater = false;

        /// <summary>
        /// The workflow may be paused now.
        /// </summary>
        public static bool CanPause = true;

        /// <summary>
        /// While a workflow runs on its own thread, graphic commands are raised on a task so that
        /// the run thread never waits for the screens (wfGraphicRouter.FireCommand).
        /// </summary>
        public static bool MultiThreadMode = false;
    }
}
