/*
 * Validates one-to-one handling, where each output position is paired with the source tube of the
 * same index. Each pass moves both indices forward together and splits the aliquot into fractions
 * with AliquotFractions. For each fraction it washes, works out prime volumes and books the
 * aspirate and dispense through DoLiquidHandling. The outer loop runs once for transfer tasks.
 * Other task types keep going until a range check or a fraction returns SourceEmpty.
 */
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using System;
using System.Runtime.CompilerServices;

namespace daltaRa
{
    public class VolumeValidation_OneToOne : VolumeValidation_Base
    {
        private static VolumeValidation_OneToOne m_instance;
        public static VolumeValidation_OneToOne Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_OneToOne();
                }
                
                AppGlobals.MyActiveCommand = "VolumeValidation_OneToOne";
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
        /// Exceptions are written to the console and returned as Failed.
        /// </summary>
        public TaskCompletion ValidateVolumes(wfTaskBase task, float[] aliquot_Volume, int requiredInputs, int requiredOutputs, float aspiratePos)
        {
            if ((task.AdditionSourceIndex <= -1) || task.UnSkippedGroupIndex(EnumGroupType.Reagent) <= -1)
            {
                return TaskCompletion.SourceEmpty;
            }

            TaskCompletion retVal = TaskCompletion.OK;
            try
            {

                int iterations = 0;
                Val_Vol_Data reagentGrp = Add_Group(task, VolData.VolValData, task.AdditionSource, eGroupType.NotSet);
                Val_Vol_Data outputGrp = Add_Group(task, VolData.VolValData, task.OutputDeckGroup, eGroupType.NotSet);
                VolumeValidation_Wash.Instance.Manage_WashVolume(task, CommandBase.WashSource, CommandBase.WashWaste, 0, "POST PICKUP");

                // For non-transfer tasks this loop ends only through a return statement, normally
                // the range checks once the indices pass the last validated tube.
                do {
                    // Source and output indices move forward in step, which keeps the one-to-one
                    // pairing. The input and output next-object requests are both consumed.
                    if (task.TaskType == EnumTaskType.Dispense || task.OutputDeckGroup.AllowSetNextObject)
                    {
                        reagentGrp.Source_CurrentTubeIndex++;
                        task.InputDeckGroup.AllowSetNextObject = false;

                        outputGrp.Output_CurrentTubeIndex += 1;
                        task.OutputDeckGroup.AllowSetNextObject = false;
                    }

                    if (reagentGrp.Source_CurrentTubeIndex > task.AdditionSource.ValidationCount - 1)
                    {
                        return TaskCompletion.SourceEmpty;
                    }
                    if (outputGrp.Output_CurrentTubeIndex > task.OutputDeckGroup.ValidationCount - 1)
                    {
                        return TaskCompletion.SourceEmpty;
                    }

                    // Each fraction's volume is taken from fracts.Volumes. Iterations are numbered
                    // from 1, so fraction n reads index n - 1.
                    AliquotFractions fracts = AliquotFractions(aliquot_Volume, 0, 1);
                    iterations = fracts.fractions;

                    for (int iteration = 1; iteration <= iterations; iteration++)      //Wash Needle
                    {
                        VolumeValidation_Wash.Instance.Manage_WashVolume(task, CommandBase.WashSource, CommandBase.WashWaste, iteration, "PRE ASPIRATION");

                        bool refillReq = PrimeCommands.Instance.SyringeIsRefilling(task.TaskFunction, task.OutputDeckGroup.CurrentObjIndex, iteration);
                        // Prime volumes depend on whether the syringe refills on this iteration
                        // and on the shared wash flag in VolumeValidation_Base.
                        PrimeVolumes primeVols = VolumeValidation_Prime.Instance.GetPrimeVolumes(refillReq, VolumeValidation_Base.washRequired);

                        // The output index is passed as the tube index. DoLiquidHandling uses it
                        // to read the source tube data, so source and output stay paired.
                        retVal = DoLiquidHandling(task, task.InputDeckGroup, task.OutputDeckGroup, outputGrp.Output_CurrentTubeIndex,
                            fracts.Volumes[iteration-1], primeVols);

                        if(retVal== TaskCompletion.SourceEmpty)
                        {
                            return retVal;
                        }
                    }

                    VolumeValidation_Wash.Instance.Manage_WashVolume(task, CommandBase.WashSource, CommandBase.WashWaste, 0, "PRE PARK");

                    // Reaching the last output marks the result SourceEmpty. A transfer returns it
                    // straight away, while other task types stop on the range checks of the next
                    // pass.
                    if (outputGrp.Output_CurrentTubeIndex+1 > task.OutputDeckGroup.ValidationCount - 1)
                    {
                        retVal = TaskCompletion.SourceEmpty;
                    }

                } while (task.TaskType != EnumTaskType.Transfer);
                return retVal;
            }
            catch (Exception ex)
            {
                System.Console.WriteLine(ex.Message);
                System.Console.WriteLine(" ");
                System.Console.WriteLine(ex.Source);
                System.Console.WriteLine(" ");
                System.Console.WriteLine(ex.StackTrace);
                System.Console.WriteLine(" ");
                retVal = TaskCompletion.Failed;
            }
            return retVal;
        }

        /// <summary>
        /// Books one fraction: it aspirates the aliquot plus prime waste plus residual from the
        /// source and dispenses only the aliquot volume into the output group. For example, an
        /// aliquot of 50 with prime waste 10 and residual 5 draws 65 and dispenses 50.
        /// </summary>
        public TaskCompletion DoLiquidHandling(wfTaskBase task, wfDeckGroup sourceGroup, wfDeckGroup dispenseToGroup, int objIndex, float aliquotVol, PrimeVolumes pv)
        {
            TaskCompletion retVal = TaskCompletion.OK;
            Val_Vol_Data reagentGrp = null;
            Val_Vol_Data outputGrp = null;

            reagentGrp = Add_Group(task, VolData.VolValData, sourceGroup, eGroupType.Reagent);

            if (!CheckTubeCapacity(task, task.AdditionSource, outputGrp, pv, aliquotVol, eGroupType.Reagent))
            {
                return TaskCompletion.SourceEmpty;
            }

            // A tube with tracked volume is checked against the full draw. If it falls short,
            // AdjustSingleSourceTube handles it. A tube with no tracked volume instead adds the
            // draw to its untracked total.
            if (reagentGrp.TubeData[objIndex].InTubeVolume > 0.0f)
            {
                var sourceAvailVol = GetAvailableVolume(task, reagentGrp, objIndex, true, eGroupType.Reagent).availableAspVolume;

                if (sourceAvailVol < aliquotVol + pv.PrimeWaste + pv.ResidualVolume)
                {
                    AdjustSingleSourceTube(task, reagentGrp, sourceGroup, aliquotVol + pv.PrimeWaste + pv.ResidualVolume, eGroupType.Reagent);
                }
            }
            else
            {
                reagentGrp.TubeData[objIndex].UnTrackedVolume += (aliquotVol + pv.PrimeWaste + pv.ResidualVolume);
            }

            if (pv.PrimeWaste > 0)
            {
                VolumeValidation_Prime.Instance.Manage_PrimeAspirate(task, sourceGroup, pv, -1);
            }
            if(pv.ResidualVolume > 0)
            {
                // Residual volume is booked as LEAVEINTUBE, so it is aspirated but never
                // dispensed.
                Manage_AspVolume(task, reagentGrp, pv.ResidualVolume, -1, eGroupType.LEAVEINTUBE);
            }

            VolumeValidation_Prime.Instance.Manage_PrimeDispense(task, CommandBase.PrimeTo_DeckGroup, pv);

            // This aspiration repeats the prime waste and residual amounts along with the aliquot,
            // so the reagent group's booked total includes both.
            Manage_AspVolume(task, reagentGrp, aliquotVol + pv.PrimeWaste + pv.ResidualVolume, -1, eGroupType.Reagent);

            outputGrp = Add_Group(task, VolData.VolValData, dispenseToGroup, eGroupType.DestEntrant);
            Manage_DispVolume(task, outputGrp, dispenseToGroup, aliquotVol, false, eGroupType.DestEntrant);
            
            return retVal;
        }

    }
}
