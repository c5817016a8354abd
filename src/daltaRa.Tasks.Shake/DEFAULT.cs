/*
 * Default values for the shake task: fixed compile-time constants, plus RPM limits that come from
 * stored settings.
 */
using System;
using static daltaRa.Data.SysData;

namespace daltaRa.Tasks.Shake
{
    public static class DEFAULT
    { 
        #region CONSTANTS
        public const int MIN_ACCELERATION_TIME = 2;
        public const int MAX_ACCELERATION_TIME = 30;
        public const int SPEED_RPM = 500;
        public const int SHAKE_TIME = 10;
        public const int SERIAL_PORT = 1;
        /// <summary>
        /// Looked up in settings and converted on every read rather than cached, so a changed
        /// setting takes effect on the next access.
        /// </summary>
        public static int MAX_RPM { get { return Convert.ToInt32(UofW.Settings.GetSingle("ShakerMaxRpm").Value); } }
        public static int MIN_RPM { get { return Convert.ToInt32(UofW.Settings.GetSingle("ShakerMinRpm").Value); } }
        #endregion
    }
}
