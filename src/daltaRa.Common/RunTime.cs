/*
 * Keeps a shared, process-wide list of per-task timing records for estimating remaining run time.
 * Each record subtracts its completed count from a validation count and multiplies the result by a
 * per-sample seconds figure. Setting a positive completed count fires a graphic time update.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using CsvHelper.Configuration;
using CsvHelper.TypeConversion;
using CsvHelper;

namespace daltaRa.Common
{
    public class RunTime
    {
        /// <summary>
        /// This is static and shared. Entries are not removed here; Reset only clears their counts.
        /// </summary>
        public static List<TaskData> TimerData = new List<TaskData>();

        /// <summary>
        /// Assigning zero through the Completed setter does not fire the update command, which
        /// fires only for positive values.
        /// </summary>
        public static void Reset()
        {
            foreach (var t in TimerData)
            {
                t.Completed = 0;
            }
        }

        public class TaskData
        {
            public Stopwatch ElapsedTimer;
            public Stopwatch SampleTimer;
            public float ToolChangeTimePerSample = 0;
            public int NoOfToolChanges = 0;
            public Stopwatch ToolChangeTimer;
            public float WashTimePerSample = 0;
            public int NoOfWashesRequired = 0;
            public short NoOfWashesDone = 0;
            public Stopwatch WashTimer;
            public float PrimeTimePerSample = 0;
            public int NoOfPrimesRequired = 0;
            public short NoOfPrimesDone = 0;
            public Stopwatch PrimeTimer;

            public string TaskName = string.Empty;
            public int TaskIndex = -1;
            public int GroupNo = -1;
            public int TaskNo = -1;          
            public int ValidationCount = -1;
            public float ToolChangeTime = 20;
            public float WashTime = 15;
            public float PrimeTime = 15;
            public float SecPerSample = 30;
            public float Calc_SecPerSample = 30;
            public int EpilogTime = 30;
            public int PrologTime = 4;
            public bool SampleTimerOn = false;
            public int RemainingSeconds
            {
                // Example: with Calc_SecPerSample 30 and Remaining 4, the result is 120 seconds.
                // The int cast truncates any fraction.
                get { return (int)(Calc_SecPerSample * Remaining); }
            }
            /// <summary>
            /// ElapsedTimer has no initializer, so it must be assigned before these properties are
            /// read.
            /// </summary>
            public TimeSpan ElapsedTime { get { return ElapsedTimer.Elapsed; } }
            public string ElapsedTimeString { get { return ElapsedTimer.Elapsed.TotalSeconds.ToString(); } }
            #region Completed
            private int m_completed = 0;
            public int Completed
            {
                get { return m_completed; }
                set
                {
                    // The value is stored before the check, so zero or negative values are kept
                    // without firing the command.
                    m_completed = value;
                    if (m_completed > 0)
                    {
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.UpdateWfTime, "1");
                    }
                }
            }
            #endregion

            public int Remaining
            {
                // With the defaults, ValidationCount -1 and completed 0, this gives -1, so
                // RemainingSeconds starts at -30.
                get { return ValidationCount - m_completed; }
            }
        }        
    }
}
