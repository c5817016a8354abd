/*
 * Validates one source against many outputs with per-output volumes. It passes the whole
 * aliquot_Volume array to a fresh VolumeValidation_Common pass, and the instance is a synchronized
 * singleton.
 */
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using System.Runtime.CompilerServices;

namespace daltaRa
{
    public class VolumeValidation_OneToManyVariable : VolumeValidation_Base
    {
        private static VolumeValidation_OneToManyVariable m_instance;
        /// <summary>
        /// Each get records this validator as the active command. Assigning any value disposes and
        /// clears the instance, so the next get builds a new one.
        /// </summary>
        public static VolumeValidation_OneToManyVariable Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_OneToManyVariable();
                }
                
                AppGlobals.MyActiveCommand = "VolumeValidation_OneToManyVariable";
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
        /// Per-output volumes come from aliquot_Volume indexed by output position inside the common
        /// pass.
        /// </summary>
        public TaskCompletion ValidateVolumes(wfTaskBase task, float[] aliquot_Volume, int requiredInputs, int requiredOutputs, float aspiratePos)
        {
            VolumeValidation_Common vv_common = new VolumeValidation_Common();
            return vv_common.ValidateVolumes(task, aliquot_Volume, requiredInputs, requiredOutputs, aspiratePos);
        }

    }
}
