/*
 * Keeps a process-wide list of registered ActiveProcess values in static state. Callers add
 * entries through AddBackgroundProcess, which skips values already present, or read and replace
 * the whole list through BackGroundProcesses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace daltaRa.Common
{
    public class BackgroundProcesses
    {
        public static List<ActiveProcess> BackGroundProcesses
        {
            // Synchronized on a static accessor locks on the type, so a get and a set never run at
            // the same time.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_backGroundProcess; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_backGroundProcess = value; }
        }

        public static void AddBackgroundProcess(ActiveProcess proc)
        {
            // The Contains check keeps each value in the list at most once, so adding Vortexing
            // twice leaves a single entry.
            if (!m_backGroundProcess.Contains(proc))
            {
                m_backGroundProcess.Add(proc);
            }
        }

        private static List<ActiveProcess> m_backGroundProcess = new List<ActiveProcess>();

        public enum ActiveProcess
        {
            None,
            Vortexing,
            VacManifold,
            HeaterCooler,
            DemoAspDisp,
            // Names the callers use
            Accessories,
            DemoAspDisp_Arg_Method,
            TempController7720,
            THREAD_7717_TIMER_STOP_VAC,
            VacMan_Extraction_Method,
            WaitForHeaterCooler
        }
    }
}
