using System;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    /// <summary>
    /// Anti-drip: after a dispense leaves the tip wet, a small volume (the task's AntiDripVolume)
    /// is drawn back in before the needle leaves the vial, so no drop falls on the way. The tool
    /// keeps that volume (DbTool.AntiDripVolume) until it is pushed out at the next dispense.
    /// </summary>
    public class AntiDripCommands : CommandBase, IDisposable
    {
        static AntiDripCommands m_instance = null;

        public static AntiDripCommands Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new AntiDripCommands();
                }
                return m_instance;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Set by a dispense: the next needle extraction draws the anti-drip volume first.
        /// </summary>
        public bool AspirateAntiDripVolume { get; set; }

        /// <summary>
        /// The tool holds an anti-drip volume that the next dispense pushes out first.
        /// </summary>
        public bool DispenseAntiDripVolume
        {
            get { return ActiveTool != null && ActiveTool.AntiDripVolume > 0; }
        }

        /// <summary>
        /// Draws the task's anti-drip volume from the group the needle is in, at its anti-drip
        /// flow rate and pause. Extraction draws it twice, showing the status the first time.
        /// </summary>
        public CompletionCode AspirateAntiDrip(bool showStatus)
        {
            float volume = taskVariables.AntiDripVolume;
            if (volume <= 0)
                return CompletionCode.SUCCESS;

            CompletionCode cc = AspirateCommands.Instance.Aspirate(TaskData.AspDispType.PreAntiDrip, ActiveToolConnectedGroup, volume, 0,
                taskVariables.AntiDripAspirateFlowrate, taskVariables.AntiDripAspiratePause, 0, showStatus, false);
            ActiveTool.AntiDripVolume += volume;
            return cc;
        }

        /// <summary>
        /// Pushes a held anti-drip volume out into the group's current object. True when the task
        /// uses anti-drip, so the dispense that follows draws it again.
        /// </summary>
        public bool DispenseAntiDrip(wfDeckGroup og)
        {
            if (DispenseAntiDripVolume)
            {
                DispenseCommands.Instance.Dispense(TaskData.AspDispType.Dispense_Push, og, ActiveTool.AntiDripVolume,
                    taskVariables.AntiDripAspirateFlowrate, taskVariables.AntiDripAspiratePause, 1, true, true, false);
            }
            return taskVariables.AntiDripState;
        }
    }
}
