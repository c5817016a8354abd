using System;

namespace daltaRa.Common
{
    /// <summary>
    /// The user logged in to this session. Log-in fills User; log-out empties it.
    /// </summary>
    public static class ActiveSession
    {
        public class SessionUser
        {
            public string Username = string.Empty;
            public string PassWord = string.Empty;
            public string TemporaryPassWord = string.Empty;
            public string FullName = string.Empty;
            public string UserAccountID = string.Empty;
            public int AccessLevelID;
            public string AccessLevel = string.Empty;
            public DateTime ExpiryDate;
            public int UserStatus;
            public DateTime LoginTime;

            /// <summary>
            /// Minutes without a key press before the screen locks; 0 never locks.
            /// </summary>
            public int AutoLogOffPeriod;
            public bool IsLocked;
            public bool AutoPageHelp;
            public int HelpSize;
            public int HelpZoom;

            public bool IsLoggedIn
            {
                get { return Username != string.Empty; }
            }

            /// <summary>
            /// True until a log-in has set the log-in time.
            /// </summary>
            public bool NeverLoggedIn()
            {
                return LoginTime == default(DateTime);
            }
        }

        private static SessionUser m_user = new SessionUser();

        public static SessionUser User
        {
            get { return m_user; }
        }

        /// <summary>
        /// When the screen locks unless SetNextLogoff is called again before then.
        /// </summary>
        public static DateTime NextLogoff { get; private set; } = DateTime.MaxValue;

        /// <summary>
        /// Restarts the auto log-off period from now; source names the control that called (0 for
        /// any). With no period set the session never logs off.
        /// </summary>
        public static void SetNextLogoff(int source = 0)
        {
            NextLogoff = m_user.AutoLogOffPeriod > 0 ? DateTime.Now.AddMinutes(m_user.AutoLogOffPeriod) : DateTime.MaxValue;
        }

        public static void LogOut()
        {
            m_user = new SessionUser();
            NextLogoff = DateTime.MaxValue;
        }
    }
}
