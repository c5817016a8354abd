/*
 * Validates one reagent source against many outputs by passing the work to a fresh
 * VolumeValidation_Common pass. The instance is a synchronized, lazily created singleton.
 */
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using System.Runtime.CompilerServices;

namespace daltaRa
{
    public class VolumeValidation_OneToMany : VolumeValidation_Base
    {
        private static VolumeValidation_OneToMany m_instance;
        /// <summary>
        /// Each get records this validator as the active command. Assigning any value disposes and
        /// clears the instance.
        /// </summary>
        public static VolumeValidation_OneToMany Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_OneToMany();
                }
                
                AppGlobals.MyActiveCommand = "VolumeValidation_OneToMany";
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
        /// Returns whatever the single common pass returns, so callers see SourceEmpty when the
        /// outputs or the source run out.
        /// </summary>
        public TaskCompletion ValidateVolumes(wfTaskBase task, float[] aliquot_Volume, int requiredInputs, int requiredOutputs, float aspiratePos)
        {
            VolumeValidation_Common vv_common = new VolumeValidation_Common();
            return vv_common.ValidateVolumes(task, aliquot_Volume, requiredInputs, requiredOutputs, aspiratePos);
        }

    }
}
