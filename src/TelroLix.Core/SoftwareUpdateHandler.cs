using System;
using System.IO;
using TelroLix.Helpers;

namespace TelroLix.Core
{
    /// <summary>
    /// Records database failures. Every failed attempt is appended to Debug\DatabaseErrorLog.txt
    /// under the program data folder; a final failure also leaves the error file there, which the
    /// program looks for at start-up to warn the user until it is removed.
    /// </summary>
    public static class SoftwareUpdateHandler
    {
        private static readonly object _lock = new object();

        private static string DebugFolder
        {
            get { return Path.Combine(SpecialFolderHelper.GetProgramDataFolder("daltaRa"), "Debug"); }
        }

        public static string DatabaseErrorLogFile
        {
            get { return Path.Combine(DebugFolder, "DatabaseErrorLog.txt"); }
        }

        public static string DatabaseErrorFile
        {
            get { return Path.Combine(DebugFolder, "DatabaseError.txt"); }
        }

        public static bool DatabaseErrorFileExists
        {
            get { return File.Exists(DatabaseErrorFile); }
        }

        /// <summary>
        /// Appends the exception, the attempt number and the pending changes to the log. A
        /// failure to write is swallowed so that logging never raises a second error.
        /// </summary>
        public static void WriteDatabaseError(Exception exception, int tryNumber, string databaseChanges)
        {
            try
            {
                lock (_lock)
                {
                    Directory.CreateDirectory(DebugFolder);
                    File.AppendAllText(DatabaseErrorLogFile, string.Format("{0:yyyy-MM-dd HH:mm:ss.fff} Try: {1}{2}{3}{2}{4}{2}",
                        DateTime.Now, tryNumber, Environment.NewLine, exception, databaseChanges));
                }
            }
            catch
            {
            }
        }

        public static void CreateDatabaseErrorFile()
        {
            try
            {
                lock (_lock)
                {
                    Directory.CreateDirectory(DebugFolder);
                    File.WriteAllText(DatabaseErrorFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                }
            }
            catch
            {
            }
        }
    }
}
