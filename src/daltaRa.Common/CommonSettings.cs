namespace daltaRa.Common
{
    /// <summary>
    /// Program-wide settings. The main program fills most of them from the Settings table at
    /// start-up; the rest keep the defaults given here.
    /// </summary>
    public static class CommonSettings
    {
        /// <summary>
        /// Echo debug and command lines to the console.
        /// </summary>
        public static bool Write_To_Console = false;

        /// <summary>
        /// Number of debug lines SysDebug and SysDebugCommands keep before writing; 0 writes each
        /// line at once.
        /// </summary>
        public static int bufferedLines = 0;

        /// <summary>
        /// The database password, the one the connection strings give. CompactDB uses it when no
        /// other password is passed.
        /// </summary>
        public static string DBKey = "#";

        /// <summary>
        /// Folder of the workflow run database and reports; empty means Reports under the program
        /// data folder.
        /// </summary>
        public static string RunDataPath = string.Empty;

        /// <summary>
        /// Encrypt the program's data files (Crypto.Encrypt/Decrypt).
        /// </summary>
        public static bool DataEncrypt = false;

        /// <summary>
        /// Offline (demo) mode simulates the instrument; SimModeChanged tells the sampler to pass
        /// the new value on.
        /// </summary>
        public static bool SimulationMode = false;
        public static bool SimModeChanged = false;

        /// <summary>
        /// Wait for an instrument state through the done reply instead of polling the state.
        /// </summary>
        public static bool WaitForDone = false;

        public static bool UseNewFZMove = false;
        public static bool ShowGraphics = true;
        public static bool ShowDisplaySettingsWarning = false;
        public static string AspectRatio = string.Empty;

        /// <summary>
        /// Default needle position in the wash station, "Auto" or a value (SysSettings.ReturnAutoPosValue).
        /// </summary>
        public static string DefaulWashNeedlePos = string.Empty;
        public static float DefaultSkimHeight = 0;

        /// <summary>
        /// How the plunger position is shown: 1 as a volume, 2 as a volume of the active tool.
        /// </summary>
        public static int PlungePos_vol = 0;
    }
}
