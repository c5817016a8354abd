/*
 * Probe dispenser task reached through a lazily created shared instance. Its DG_Description
 * returns "Probe Dispenser" when forManual is true and "Probe Dispenser Station" otherwise. It
 * checks its connection through the XT_Dispenser singleton, and its load and remove variable hooks
 * do nothing.
 */
using System;
using System.Windows.Forms;
using daltaRa.CSPopup;

namespace daltaRa.Accessories
{
    public class ProbeDispenserTask : daltaRa.Tasks.Common.wfTaskBase, IDisposable
    {
        private static ProbeDispenserTask m_instance;
        
        public ProbeDispenserTask() { }

        /// <summary>
        /// Both accessors are synchronized, so concurrent first reads create a single instance. The
        /// setter ignores the value assigned: any assignment, null included, disposes and clears
        /// the current instance, and the next get builds a fresh one. The public constructor still
        /// allows instances outside this property.
        /// </summary>
        public static ProbeDispenserTask Instance
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new ProbeDispenserTask();
                }
                return m_instance;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        public void LoadAccVariables(daltaRa.Tasks.Common.wfTaskBase task)
        {
            //no variables to load
        }

        public void RemoveAccVariables(daltaRa.Tasks.Common.wfTaskBase task)
        {
            //no variables to remove
        }

        public void LoadvariablesFromTask(daltaRa.Tasks.Common.wfTaskBase task)
        {
            //no variables to load
        }

        public string DG_Description(daltaRa.Sampler.wfDeckGroup dg = null, bool forManual = false)
        {
            if (forManual)
                return "Probe Dispenser";
            else
                return "Probe Dispenser Station";
        }

        /// <summary>
        /// Returns the port it was given when XT_Dispenser reports a dispenser on it, and -1
        /// otherwise; for example, a connected port 3 returns 3.
        /// </summary>
        public int CheckConnection(int defaultPort)
        {
            if (Commands.XT_Dispenser.Instance.IsDispenserConnected(defaultPort))
                return defaultPort;
            else
                return -1;
        }


    }

}
