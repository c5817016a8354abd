/*
 * Holds process-wide run-mode state in static members that every caller shares. Setting
 * OfflineMode to YES or NO also forces the demo flag on or off. Other values, such as the initial
 * AUTO, leave the demo flag as it is. IsDemo logs each real change through SysDebug. IsReleased
 * compares two special folders, and TubeFound maps the shared m_index to a result.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace daltaRa.Common
{
    public class Mode
    {
        private static string m_offlineMode = "AUTO";

        public static int m_index = 0;

        public static string OfflineMode
        {
            get
            {
                return m_offlineMode;
            }
            set
            {
                // Upper-casing makes "yes", "Yes" and "YES" all match. A null value throws here,
                // before anything is stored.
                m_offlineMode = value.ToUpper();

                if (m_offlineMode == "YES")
                {
                    // This writes the field directly, so the switch bypasses the IsDemo setter and
                    // writes no debug line for the change.
                    m_isDemo = true;
                }
                if (m_offlineMode == "NO")
                {
                    m_isDemo = false;
                }
            }
        }

        private static bool m_isDemo = false;
        public static bool IsDemo
        {
            get { return m_isDemo; }
            set
            {
                // Assigning the same value again is silent; only a real ON/OFF transition is
                // logged.
                if (m_isDemo != value)
                {
                    SysDebug.WriteDebug(string.Format("Demo Mode changed from {0} to {1}", m_isDemo ? "ON" : "OFF", value ? "ON" : "OFF")); 
                }
                m_isDemo = value;
            }
        }

        private static bool m_recovery = false;
        public static bool Recovery
        {
            get { return m_recovery; }
            set { m_recovery = value; }
        }

        private static bool m_crashRecovery = false;
        public static bool CrashRecovery
        {
            get { return m_crashRecovery; }
            set { m_crashRecovery = value; }
        }

        public static bool IsReleased
        {
            get
            {
                return daltaRaSpecialFolders.RootFolder == daltaRaSpecialFolders.ProgramDataFolder ;
            }
        }
 
        //Not working as of 10-03/17. For one, no samples are kept on the manifold now...
        public static bool TubeFound()
        {
            bool res = true;

            // Indexes 2, 5, 10, 12, 14 and 17 to 21 yield false. Every other value keeps true,
            // including those listed with a bare break and unlisted ones such as the initial 0.
            switch (Mode.m_index)
            {
                case 2:
                case 5:
                case 10:
                case 12:
                case 14:
                case 17:
                case 18:
                case 19:
                case 20:
                case 21:
                    res = false;
                    break;
                case 6:
                case 7:
                case 8:
                case 9:
                case 11:
                case 13:
                case 15:
                case 16:
                    break;
            }

            return res;
        }
    }
}
