/*
 * Validates many reagent tubes against many outputs by running the common single-pass validation
 * repeatedly under a lazily created, synchronized singleton. For each reagent tube, starting from
 * the first, the output index is reset. VolumeValidation_Common.ValidateVolumes is then called
 * until it reports SourceEmpty or UserCancel or the outputs run out. All state passes through the
 * shared group records in VolData.VolValData.
 */
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using System.Runtime.CompilerServices;

namespace daltaRa
{
    public class VolumeValidation_ManyToMany : VolumeValidation_Base
    {
        private static VolumeValidation_ManyToMany m_instance;
        /// <summary>
        /// Each get records this validator as the active command. Any set, whatever the value,
        /// disposes the current instance and clears it, so the next get builds a fresh one.
        /// </summary>
        public static VolumeValidation_ManyToMany Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_ManyToMany();
                }
                
                AppGlobals.MyActiveCommand = "VolumeValidation_ManyToMany";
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

        public TaskCompletion ValidateVolumes(wfTaskBase task, float[] aliquot_Volume, int requiredInputs, int requiredOutputs, float aspiratePos)
        {
            VolumeValidation_Common vv_common = new VolumeValidation_Common();
            Val_Vol_Data reagentGrp = Add_Group(task, VolData.VolValData, task.AdditionSource, eGroupType.Reagent);
            Val_Vol_Data outputGrp = Add_Group(task, VolData.VolValData, task.OutputDeckGroup, eGroupType.DestEntrant);
            TaskCompletion retVal = TaskCompletion.OK;
            // The task is flagged as single-source before the loops begin.
            task.SingleSource = true;
            // Starting at -1 makes the first outer pass select tube 0.
            reagentGrp.Source_CurrentTubeIndex = -1;

            do
            {
                reagentGrp.Source_CurrentTubeIndex++;
                // Resetting to -1 lets the common pass advance to output 0 for dispense tasks, so
                // each source tube is checked against every output from the start.
                outputGrp.Output_CurrentTubeIndex = -1;
                do
                {
                    retVal = vv_common.ValidateVolumes(task, aliquot_Volume, requiredInputs, requiredOutputs, aspiratePos);
                }
                while ((retVal != TaskCompletion.SourceEmpty && retVal != TaskCompletion.UserCancel) && outputGrp.Output_CurrentTubeIndex <= task.OutputDeckGroup.ValidationCount - 1);
                
            }
            while (retVal != TaskCompletion.UserCancel && reagentGrp.Source_CurrentTubeIndex < task.AdditionSource.ValidationCount - 1);

            return retVal;
        }

    }
}
