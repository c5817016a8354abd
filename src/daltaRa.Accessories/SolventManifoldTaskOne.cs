/*
 * Presents a solvent manifold as a workflow task and keeps one shared instance, created on the
 * first get of Instance. Reagent moves go to TubeCommands.GotoReagentTube with its final flag set
 * to true, and port connection and release go to PortsCommands, so the class holds no state beyond
 * its instance. The members marked new hide the wfTaskBase ones only for callers holding this
 * type; through a wfTaskBase reference the base versions run.
 */
using System;


using daltaRa.Data;
using daltaRa.Tasks.Common;
using daltaRa.Sampler;
using daltaRa.Common;

namespace daltaRa.Accessories
{
    public class SolventManifoldTaskOne : wfTaskBase, IDisposable
    {

        /// <summary>to return a single instance</summary>
        private static SolventManifoldTaskOne m_instance;

        /// <summary>public access to the single instance</summary>
        public static SolventManifoldTaskOne Instance
        {
            // Synchronized on the static accessor locks on the type, so concurrent first calls
            // cannot create two instances.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                // if the single instance is still null
                if (m_instance == null)
                {
                    // create a new instance
                    m_instance = new SolventManifoldTaskOne();
                }
                // return the single instance
                return m_instance;
            }
            // The assigned value is discarded. Any assignment disposes and clears the instance,
            // and the next get creates another.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // if a single instance exists
                if (m_instance != null)
                {
                    // call the dispose method
                    m_instance.Dispose();
                    // and then set the instance to null
                    m_instance = null;
                }
            }
        }

        #region VIRTUAL

        public new float HoverSpace
        {
            get { return 5; }
        }

        /// <summary>
        /// These hooks do nothing for this accessory.
        /// </summary>
        public new void LoadAccVariables(wfTaskBase task)
        {

        }
        public new void RemoveAccVariables(wfTaskBase task)
        {

        }

        public new void LoadvariablesFromTask(wfTaskBase task)
        {


        }
        #endregion;


        public string DG_Description(wfDeckGroup dg = null, bool forManual = false)
        {
            // Manual use gets an empty description. Otherwise dg must be non-null, because its
            // positions are read below.
            if (forManual) return "";

            string _t = "";
            // Positions are stored zero-based and shown one-based: StartPos 2 and EndPos 2 give
            // "Solvent Manifold [Port 3]", and 0 to 3 give "[Ports 1-4]".
            if (dg.StartPos == dg.EndPos)
            {
                _t = string.Format("[Port {0}]", dg.StartPos + 1);
            }
            else
            {
                _t = string.Format("[Ports {0}-{1}]", dg.StartPos + 1, dg.EndPos + 1);
            }
            return "Solvent Manifold " + _t;
        }

        public VolData GotoReagentPort_VolArray(EnumTaskType taskType, int targetAliquots, wfDeckGroup reagentGroup, wfDeckGroup dispenseToGroup, float[] reagentVolume, float needleInsert, PrimeVolumes pv, int cycle, int startIndex = -1, bool SingleSource = false)
        {

            VolData _vol = new VolData();


            // The volume array passes through unchanged, and the trailing true is the only
            // argument this class adds.
            return Commands.TubeCommands.Instance.GotoReagentTube(taskType, targetAliquots, reagentGroup, dispenseToGroup, reagentVolume, needleInsert, pv, cycle, startIndex, SingleSource, true);


        }
        public VolData GotoReagentPort(EnumTaskType taskType, int targetAliquots, wfDeckGroup reagentGroup, wfDeckGroup dispenseToGroup, float reagentVolume, float needleInsert, PrimeVolumes pv, int cycle, int startIndex = -1, bool SingleSource = false)
        {



            VolData _vol = new VolData();
            // Single-volume form of the same call, with the same trailing true.
            return Commands.TubeCommands.Instance.GotoReagentTube(taskType, targetAliquots, reagentGroup, dispenseToGroup, reagentVolume, needleInsert, pv, cycle, startIndex, SingleSource, true);


        }



        public string ValidateAcc(wfTaskBase task, wfDeckGroup deckGroup, string groupType)
        {
            // No checks are made on the task, deck group or group type.
            return "";
        }
        /// <summary>
        /// called when the task ready to be used
        /// </summary>
        public CompletionCode ConnectToPort(wfDeckGroup reagentGroup)
        {
            // Connection is handled entirely by PortsCommands for the given reagent group.
            return Commands.PortsCommands.Instance.ConnectToPort(reagentGroup);
        }
        /// <summary>
        /// called when a process has finished using it
        /// </summary>
        public CompletionCode DisConnectFromPort(wfDeckGroup reagentGroup)
        {
            // Release is likewise handed to PortsCommands for the same group.
            return Commands.PortsCommands.Instance.DisconnectFromPort(reagentGroup);
        }
    }
}
