/*
 * Holds app-wide settings as static members: a mode string whose stored value is kept only when
 * AppGlobals.runningFromVisualStudio is true, window display values, and empty-initialised names
 * and paths for three databases.
 */
namespace daltaRa.Common {
    public static class App {
        public static string Mode {
            get {
                // The stored mode comes back only when the flag is true and the value is
                // non-empty; otherwise the getter clears _mode, so setting "Diagnostics" and
                // reading with the flag false returns "" and loses the value.
                if (AppGlobals.runningFromVisualStudio && _mode != "") {
                    return _mode;
                }
                _mode = "";
                return _mode;
            }
            set {
                _mode = value;
            }
        }
        static string _mode = ""; // Instrument;Diagnostics;Installation

        public static bool windowed = true;
        public static float window_scale = 72f;
        public static float window_size_percent = 40f;
        
        public static float window_opacity = 0.7f;
        public static bool window_allow_transparency = true;

        public static string daltaRa_db_name = ""; // eg.daltara.dat
        public static string daltaRa_db_path = ""; // eg. C:\\daltaRa\\Databases\\daltaRa.dat
        public static string wfRun_db_name = ""; // eg.daltara.dat
        public static string wfRun_db_path = ""; // eg. C:\\daltaRa\\Databases\\daltaRa.dat
        public static string audit_db_name = ""; // eg.daltara.dat
        public static string audit_db_path = ""; // eg. C:\\daltaRa\\Databases\\daltaRa.dat
    }
}
