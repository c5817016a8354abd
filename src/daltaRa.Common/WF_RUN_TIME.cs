using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace daltaRa.Common
{
    /// <summary>
    /// Run time of a workflow: the estimate built while it is validated (AddTime per process step,
    /// TASK_DATA per task), the time left while it runs, the record of what it is doing
    /// (WorkflowRunTimeData) and stopwatches that log real against estimated times.
    /// </summary>
    public static class WF_RUN_TIME
    {
        #region What the run is doing

        /// <summary>
        /// Where the running workflow is; the command log and the report events read it.
        /// Indexes are -1 outside a task.
        /// </summary>
        public class RunTimeData
        {
            public string WorkflowRunID = string.Empty;
            public string UnitTestValidationWorkflowRunID = string.Empty;
            public string WorkflowStatus = string.Empty;
            public string WorkflowProcess = string.Empty;
            public int TaskGroupIndex = -1;
            public int TaskIndexInTaskGroup = -1;
            public string TaskName = string.Empty;
            public string TaskProcedure = string.Empty;
            public string TaskProcedureAction = string.Empty;
            public string TaskProcedureActionElement = string.Empty;
            public string WorkflowReportEventDetails = string.Empty;
        }

        private static RunTimeData m_workflowRunTimeData;

        /// <summary>
        /// The record of the run. Setting it to null (as a workflow reset does) starts a fresh
        /// record on the next use.
        /// </summary>
        public static RunTimeData WorkflowRunTimeData
        {
            get { return m_workflowRunTimeData ?? (m_workflowRunTimeData = new RunTimeData()); }
            set { m_workflowRunTimeData = value; }
        }

        #endregion

        #region Estimate

        /// <summary>
        /// Estimated run time of the workflow, in seconds.
        /// </summary>
        public static float runTime = 0;

        /// <summary>
        /// Seconds left while the workflow runs.
        /// </summary>
        public static float remainTime = 0;

        public static string runTime_ScheduledStartTime = string.Empty;
        public static float runTime_ScheduledWaitTime = 0;
        public static float runTime_WithoutScheduledWaitTime = 0;

        /// <summary>
        /// Seconds the wash pump runs in the workflow, and its flow in mL per minute.
        /// </summary>
        public static float washPumpTime = 0;
        public static float washInletFlowRate = 40;

        public static int totalObjectDetectionCountForWorkflow = 0;

        /// <summary>
        /// Seconds of steps whose estimate is a fixed time.
        /// </summary>
        public const float GROUP_DETECT = 8;
        public const float MOVE_TOOL_TO_WASH = 6;
        public const float UNPARK_AND_INIT = 45;
        public const float RACK_SCAN = 40;
        public const float TOOL_SCAN = 30;

        /// <summary>
        /// Estimated seconds of the process steps that callers time without giving their own
        /// value; steps not listed take DEFAULT_PROCESS_TIME.
        /// </summary>
        private const float DEFAULT_PROCESS_TIME = 2;
        private static readonly Dictionary<EnumWFRunTime, float> m_processTimes = new Dictionary<EnumWFRunTime, float>
        {
            { EnumWFRunTime.UnParkAndInit, UNPARK_AND_INIT },
            { EnumWFRunTime.ParkSystem, 20 },
            { EnumWFRunTime.RackScan, RACK_SCAN },
            { EnumWFRunTime.ToolScan, TOOL_SCAN },
            { EnumWFRunTime.GroupDetect, GROUP_DETECT },
            { EnumWFRunTime.ToolPickup, 20 },
            { EnumWFRunTime.ToolPickup_Needle, 25 },
            { EnumWFRunTime.SPEedToolPickup, 25 },
            { EnumWFRunTime.ToolDropoff, 20 },
            { EnumWFRunTime.ToolDropoff_Needle, 25 },
            { EnumWFRunTime.SPEedToolDropOff, 25 },
            { EnumWFRunTime.MoveToolToWash, MOVE_TOOL_TO_WASH },
            { EnumWFRunTime.MoveToolToWaste, MOVE_TOOL_TO_WASH },
            { EnumWFRunTime.RinseLH, 15 },
            { EnumWFRunTime.FilterPickup, 15 },
            { EnumWFRunTime.FilterDropOff, 10 },
            { EnumWFRunTime.SPECartridgePickup, 15 },
            { EnumWFRunTime.SPEedPickupFromRack, 15 },
            { EnumWFRunTime.SPEedReplaceInRack, 15 },
            { EnumWFRunTime.ProbeDispPickup, 20 },
            { EnumWFRunTime.ProbeDispDropoff, 20 },
        };

        public static double GetProcessTime(EnumWFRunTime process)
        {
            float seconds;
            return m_processTimes.TryGetValue(process, out seconds) ? seconds : DEFAULT_PROCESS_TIME;
        }

        /// <summary>
        /// Adds a step to the estimate; -1000 stands for the step's usual time (GetProcessTime).
        /// </summary>
        public static void AddTime(EnumWFRunTime process, float seconds)
        {
            runTime += seconds == -1000 ? (float)GetProcessTime(process) : seconds;
        }

        /// <summary>
        /// Seconds to move a volume (uL) at a flow rate (uL/s); 0 for no flow.
        /// </summary>
        public static float FlowToTime(float flowrate, float volume)
        {
            return flowrate > 0 ? Math.Abs(volume) / flowrate : 0;
        }

        public static float GetRackScanTime() { return RACK_SCAN; }
        public static float GetToolScanTime() { return TOOL_SCAN; }
        public static float GetUnparkAndInitTime() { return UNPARK_AND_INIT; }

        public static void SubtractFromRemainingTime(int seconds)
        {
            remainTime = Math.Max(0, remainTime - seconds);
        }

        /// <summary>
        /// Seconds from now until a start time ("14:30", or a date and time); a time of day already
        /// past today means tomorrow. An empty or unreadable time gives 0.
        /// </summary>
        public static double GetSecondsToWaitBeforeStartingWorkflow(string startTime)
        {
            double seconds = 0;
            GetSecondsToWaitBeforeStartingWorkflow(startTime, ref seconds);
            return seconds;
        }

        public static double GetSecondsToWaitBeforeStartingWorkflow(string startTime, ref double secondsLeft)
        {
            secondsLeft = 0;
            DateTime start;
            if (string.IsNullOrEmpty(startTime) || !DateTime.TryParse(startTime, out start)) return secondsLeft;
            DateTime now = DateTime.Now;
            bool timeOnly = !startTime.Contains("/") && !startTime.Contains("-");
            if (timeOnly)
            {
                start = now.Date + start.TimeOfDay;
                if (start < now) start = start.AddDays(1);
            }
            secondsLeft = Math.Max(0, (start - now).TotalSeconds);
            return secondsLeft;
        }

        /// <summary>
        /// Times of each task of the validated workflow, in run order.
        /// </summary>
        public static class TASK_DATA
        {
            public class Entry
            {
                public int groupNo;
                public string baseName;
                public string name;
                public int sourceGroup;
                public int outputGroup;
                public int srcRack;
                public int outputRack;
                public int outputCount;
                public string mixAfter;
                public string mixType;
                public float volPerTube;
                public bool startHandleShake;
                public float runTimeForSample;
                public float startTime;
                public float runTime;
                public float endTime;

                /// <summary>
                /// A Pause task, which can hold the run until a scheduled time.
                /// </summary>
                public bool isSheduleTask
                {
                    get { return baseName == gTaskNames.PAUSE; }
                }
            }

            public static List<Entry> entries = new List<Entry>();

            public static int listCount
            {
                get { return entries.Count; }
            }

            public static void Reset()
            {
                entries.Clear();
            }

            public static void Add(int groupNo, string baseName, string name, int sourceGroup, int outputGroup, int srcRack, int outputRack,
                int outputCount, string mixAfter, string mixType, float volPerTube, bool startHandleShake, float runTimeForSample,
                float startTime, float runTime, float endTime)
            {
                entries.Add(new Entry
                {
                    groupNo = groupNo, baseName = baseName, name = name, sourceGroup = sourceGroup, outputGroup = outputGroup,
                    srcRack = srcRack, outputRack = outputRack, outputCount = outputCount, mixAfter = mixAfter, mixType = mixType,
                    volPerTube = volPerTube, startHandleShake = startHandleShake, runTimeForSample = runTimeForSample,
                    startTime = startTime, runTime = runTime, endTime = endTime
                });
            }

            /// <summary>
            /// The workflow ends when its last task ends: mixing that runs on after a task can end
            /// later than the tasks after it.
            /// </summary>
            public static void AdjustFinalRunTime()
            {
                if (entries.Count > 0)
                    WF_RUN_TIME.runTime = Math.Max(WF_RUN_TIME.runTime, entries.Max(e => e.endTime));
            }

            /// <summary>
            /// "1h 05m 09s", or "1h 05m" without seconds.
            /// </summary>
            public static string GetTotalTimeAsHrsMinsSecs(int seconds, bool withSeconds)
            {
                TimeSpan t = TimeSpan.FromSeconds(Math.Max(0, seconds));
                string text = string.Format("{0}h {1:00}m", (int)t.TotalHours, t.Minutes);
                return withSeconds ? text + string.Format(" {0:00}s", t.Seconds) : text;
            }
        }

        #endregion

        #region Stopwatch

        /// <summary>
        /// Times a step of a real run and logs it, with the estimate, to the time log while a
        /// workflow runs (m_isRunMode). m_extraInfo carries what a caller needs beside the time.
        /// </summary>
        public class eStopWatch
        {
            public enum wf_run_stop_reason
            {
                COMPLETED_RUN_SUE,
                UserSignal_Stop,
                Aborted,
                Error
            }

            public static bool m_isRunMode = false;
            public static bool m_writeHeader = false;
            public static string m_workflowName = string.Empty;
            public static int m_numOfTools = 0;
            public static int m_numOfRacks = 0;

            private static readonly object m_fileLock = new object();
            private static string m_logFile = string.Empty;

            private readonly string m_name;
            private readonly bool m_alwaysLog;
            private Stopwatch m_watch = new Stopwatch();

            public object m_extraInfo;

            /// <summary>
            /// alwaysLog logs this step also outside a workflow run.
            /// </summary>
            public eStopWatch(string name, bool alwaysLog = true)
            {
                m_name = name;
                m_alwaysLog = alwaysLog;
            }

            public long ElapsedMilliseconds
            {
                get { return m_watch.ElapsedMilliseconds; }
            }

            public void Start()
            {
                m_watch.Restart();
            }

            public void Restart()
            {
                m_watch.Restart();
            }

            /// <summary>
            /// Stops the watch and gives the seconds so far, without logging.
            /// </summary>
            public double ForceStopInternal()
            {
                m_watch.Stop();
                return m_watch.Elapsed.TotalSeconds;
            }

            public string Make_RealVsEstimate_ComparisonString(string what, double estimateSeconds, double realSeconds)
            {
                return string.Format("{0}: estimate {1:0.00}s, real {2:0.00}s, difference {3:0.00}s", what, estimateSeconds, realSeconds, realSeconds - estimateSeconds);
            }

            public string Make_SpecialInfo_ComparisonString(string info)
            {
                return string.Format("{0} {1}: {2:0.00}s", m_name, info, m_watch.Elapsed.TotalSeconds);
            }

            /// <summary>
            /// Times with a stopwatch the caller already runs.
            /// </summary>
            public void SetInternalStopWatch(ref Stopwatch watch)
            {
                m_watch = watch;
            }

            /// <summary>
            /// Stops the watch and logs it against the usual time of a process step, or against
            /// the estimate given.
            /// </summary>
            public void Manage_RealVsEstimate_Comparison(string what, EnumWFRunTime process, double estimateSeconds = -1000)
            {
                m_watch.Stop();
                Stop(Make_RealVsEstimate_ComparisonString(what, estimateSeconds == -1000 ? GetProcessTime(process) : estimateSeconds, m_watch.Elapsed.TotalSeconds));
            }

            /// <summary>
            /// Stops the watch and logs the line; extraSeconds are time spent outside the watch.
            /// </summary>
            public void Stop(string info, double extraSeconds = 0)
            {
                m_watch.Stop();
                if (!m_isRunMode && !m_alwaysLog) return;
                Write(string.Format("{0:HH:mm:ss.fff}\t{1}\t{2:0.000}\t{3}", DateTime.Now, m_name, m_watch.Elapsed.TotalSeconds + extraSeconds, info));
            }

            /// <summary>
            /// Ends the time log of a run with the reason it stopped.
            /// </summary>
            public static void CleanUp(wf_run_stop_reason reason)
            {
                if (m_logFile != string.Empty)
                    Write(string.Format("{0:HH:mm:ss.fff}\tWorkflow run ended: {1}", DateTime.Now, reason));
                m_logFile = string.Empty;
                m_writeHeader = false;
            }

            private static void Write(string line)
            {
                try
                {
                    lock (m_fileLock)
                    {
                        if (m_logFile == string.Empty || m_writeHeader)
                        {
                            Directory.CreateDirectory(daltaRaSpecialFolders.TimeLogFolder);
                            m_logFile = Path.Combine(daltaRaSpecialFolders.TimeLogFolder, string.Format("TimeLog {0:yyyy-MM-dd HH-mm-ss}.txt", DateTime.Now));
                        }
                        if (m_writeHeader)
                        {
                            File.AppendAllText(m_logFile, string.Format("Workflow: {0}, Tools: {1}, Racks: {2}{3}", m_workflowName, m_numOfTools, m_numOfRacks, Environment.NewLine));
                            m_writeHeader = false;
                        }
                        File.AppendAllText(m_logFile, line + Environment.NewLine);
                    }
                }
                catch (Exception ex)
                {
                    SysDebug.WriteException(ex.Message);
                }
            }
        }

        #endregion
    }
}
