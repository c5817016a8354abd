/*
 * Prepares the per-output aspirate volumes for a liquid-handling task, fills in the aspirate
 * position and dead-volume defaults, then hands the task to a validator chosen by its function.
 * The single-volume overload spreads one volume across every output target and calls the array
 * overload. The counts and the volume array are instance fields of a shared singleton, so each
 * call overwrites what the previous call left there. Every outcome, including an exception, is
 * reported as a TaskCompletion value.
 */
using System;

using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Sampler;

namespace daltaRa
{
    public class VolumeValidation_V2 : VolumeValidation_Base
    {
        /// <summary>
        /// These fields are rewritten on each ValidateVolumes call that reaches validation, and are
        /// then passed on to the chosen validator.
        /// </summary>
        int requiredOutputs;
        int requiredInputs;
        float[] aliquot_Volume;

        #region SingletonImplementation

        static VolumeValidation_V2 m_instance;

        public VolumeValidation_V2() { }

        public static VolumeValidation_V2 Instance
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_V2();
                }
                // The active command is set on every read, even when the instance already exists.
                AppGlobals.MyActiveCommand = nameof(VolumeValidation_V2);
                return m_instance;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // Whatever value is assigned, the setter only disposes and clears the current
                // instance.
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        #endregion

        public TaskCompletion ValidateVolumes(wfTaskBase task, float asp_Vol)
        {
            // A task with no output target gets an empty array. For example, a ValidationCount of
            // 3 and asp_Vol 20 give {20, 20, 20}.
            float[] vols = new float[task.OutputTarget == null ? 0 : task.OutputTarget.ValidationCount];
            for (int n = 0; n < vols.Length; n++)
            {
                vols[n] = asp_Vol;
            }
            return ValidateVolumes(task, vols);
        }

        /// <summary>
        /// When aspVol is null, every output target gets the task's VOLUME; otherwise the
        /// caller's array is used as given. Any exception is reported as CommandRunError.
        /// </summary>
        public TaskCompletion ValidateVolumes(wfTaskBase task, float[] aspVol = null)
        {
            try
            {
                // The NONE check runs before any field or task value is touched.
                if (task.TaskFunction == TaskData.LHFunction.NONE)
                {
                    return TaskCompletion.NoActionTaken;
                }

                // When there is no addition source index or no unskipped output target group,
                // nothing is validated and the method reports Complete.
                if (task.AdditionSourceIndex > -1 &&
                    task.UnSkippedGroupIndex(EnumGroupType.OutputTargetGroup) > -1)
                {
                    requiredOutputs = task.OutputTarget.ValidationCount;

                    requiredInputs = 0;
                    // Inputs are counted only for an AdditionSourceGroup source; any other source
                    // type leaves requiredInputs at 0.
                    if (task.AdditionSourceType == EnumGroupType.AdditionSourceGroup)
                    {
                        requiredInputs = task.AdditionSource.ValidationCount;
                    }
                    else
                    {
                        requiredInputs = 0;
                    }

                    if (aspVol == null)
                    {
                        // One entry per output target. For example, 4 outputs with an aliquot of
                        // 50 give {50, 50, 50, 50}. The aliquot tasks keep that volume as VOLUME.
                        aliquot_Volume = new float[requiredOutputs];
                        for (int n = 0; n < requiredOutputs; n++)
                        {
                            aliquot_Volume[n] = task.Variables[EnumVarName.VOLUME].SingleValue;
                        }
                    }
                    else
                    {
                        // The caller's array is used as given, and its length is not checked
                        // against requiredOutputs.
                        aliquot_Volume = aspVol;
                    }

                    //defaults for aspirate
                    if (task.Variables.Contains(EnumVarName.gV_HSM_AspiratePos))
                    {
                        // If the task lacks this variable, aspiratePos keeps the value it already
                        // held.
                        aspiratePos = task.Variables[EnumVarName.gV_HSM_AspiratePos].SingleValue;
                    }

                    // A dead volume of -1 means it has not been worked out yet. Storing the result
                    // on the task lets later calls reuse it instead of computing it again.
                    if (task.AspDeadVolume == -1)
                    {
                        task.AspDeadVolume = TubeCommands.Instance.SetTubeDeadVolume(
                            task.AdditionSource, task.PiercerPos.Aspirate, aspiratePos, 
                            CommandBase.CurrentNeedleLength("0000", true), false);
                    }

                    TaskCompletion _result = TaskCompletion.CommandRunError;

                    // The task's function is also written to the static CommandBase.TaskFunction,
                    // so any code that reads it there during validation sees this task's function.
                    CommandBase.TaskFunction = task.TaskFunction;

                    switch (CommandBase.TaskFunction)
                    {
                        case TaskData.LHFunction.ONE_To_ONE:
                            _result = VolumeValidation_OneToOne.Instance.ValidateVolumes(task, aliquot_Volume,
                                requiredInputs, requiredOutputs, aspiratePos);
                            break;
                        case TaskData.LHFunction.ONE_to_MANY:
                        case TaskData.LHFunction.Add:
                            // ONE_to_MANY and Add tasks in multi-volume mode go to the same
                            // variable-volume validator as ONE_to_MANY_VARIABLE.
                            if (!task.MultiVolumeMode)
                            {
                                _result = VolumeValidation_OneToMany.Instance.ValidateVolumes(task, aliquot_Volume,
                                    requiredInputs, requiredOutputs, aspiratePos);
                            }
                            else
                            {
                                _result = VolumeValidation_OneToManyVariable.Instance.ValidateVolumes(task, aliquot_Volume,
                                    requiredInputs, requiredOutputs, aspiratePos);
                            }
                            break;
                        case TaskData.LHFunction.MANY_to_MANY:
                            _result = VolumeValidation_ManyToMany.Instance.ValidateVolumes(task, aliquot_Volume,
                                requiredInputs, requiredOutputs, aspiratePos);
                            break;
                        case TaskData.LHFunction.ONE_to_MANY_VARIABLE:
                            _result = VolumeValidation_OneToManyVariable.Instance.ValidateVolumes(task, aliquot_Volume,
                                requiredInputs, requiredOutputs, aspiratePos);
                            break;
                        default:
                            // Functions that have no case here report NoActionTaken rather than an
                            // error.
                            _result = TaskCompletion.NoActionTaken;
                            break;
                    }

                    return _result;
                }
                else
                {
                    return TaskCompletion.Complete;
                }
            }
            catch
            {
                // Any exception is reduced to CommandRunError, and its details are not kept.
                return TaskCompletion.CommandRunError;
            }
        }
    }
}
