using System;
using System.IO;
using daltaRa.Common;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Time-stamped lines about instrument I/O (auxiliary port reads, moves), one file a day in the
    /// TimeLog folder.
    /// </summary>
    public static class TimeLog
    {
        private static readonly object m_lock = new object();

        /// <summary>
        /// A null timestamp is taken as now.
        /// </summary>
        public static void TimeStamp(string timestamp, string text)
        {
            lock (m_lock)
            {
                try
                {
                    Directory.CreateDirectory(daltaRaSpecialFolders.TimeLogFolder);
                    string file = Path.Combine(daltaRaSpecialFolders.TimeLogFolder, string.Format("TimeLog {0:yyyy-MM-dd}.txt", DateTime.Now));
                    File.AppendAllText(file, string.Format("{0}  {1}{2}", timestamp ?? DateTime.Now.ToString("HH:mm:ss.fff"), text, Environment.NewLine));
                }
                catch (IOException)
                {
                    // A log line that cannot be written is dropped; the instrument work goes on.
                }
            }
        }

        public static void TimeLogStamp(string timestamp, string move, string cmd)
        {
            TimeStamp(timestamp, string.Format("{0}  [{1}]", move, cmd));
        }
    }
}
