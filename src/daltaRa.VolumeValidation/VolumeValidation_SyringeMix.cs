/*
 * Validates volumes for a syringe-mix task, in which the output deck group is also where volume is
 * aspirated from. ValidateVolumes registers the output group and runs the post-pickup wash check.
 * It then walks the group's objects, checking for each one the pre-aspiration wash, the aspirate
 * volume and the pre-park wash through the shared VolumeValidation_Wash instance.
 */
namespace daltaRa
{
    using daltaRa.Commands;
    using daltaRa.Common;
    using daltaRa.Sampler;
    using daltaRa.Tasks.Common;
    using System;
    using System.Diagnostics;
    using System.Runtime.CompilerServices;

    class VolumeValidation_SyringeMix : VolumeValidation_Base
    {
        private static VolumeValidation_SyringeMix m_instance;

        /// <summary>
        /// Returns Completed once every remaining object has been checked. If an exception is
        /// thrown, it prints the message, source and stack trace to the console and returns
        /// Error_General.
        /// </summary>
        public TaskCompletion ValidateVolumes(wfTaskBase task, float[] aliquot_Volume, int requiredInputs, int requiredOutputs, float aspiratePos)
        {
            TaskCompletion done = TaskCompletion.Error_General;
            try
            {
                Val_Vol_Data valDataObject = null;
                valDataObject = Add_Group(task, VolData.VolValData, task.OutputDeckGroup, eGroupType.eSyringeMix);
                VolumeValidation_Wash.Instance.Manage_WashVolume(task, task.AdditionSource, task.OutputDeckGroup, 0, "POST PICKUP");
                do
                {
                    // The index advances before each check, so checking starts at the object after
                    // the group's current one; a group starting at -1 begins at object 0.
                    task.OutputDeckGroup.CurrentObjIndex++;
                    if (task.OutputDeckGroup.CurrentObjIndex > (task.OutputDeckGroup.ValidationCount - 1))
                    {
                        return TaskCompletion.Completed;
                    }
                    VolumeValidation_Wash.Instance.Manage_WashVolume(task, CommandBase.WashSource, task.OutputDeckGroup, 1, "PRE ASPIRATION");
                    float availableVolume = GetAvailableVolume(task, valDataObject, -1, true, eGroupType.eSyringeMix).availableAspVolume;
                    // When the object holds less than the aspirate volume, AdjustSingleSourceTube
                    // handles the shortfall for this single source.
                    if (availableVolume < task.Variables[EnumVarName.AspirateVolume].SingleValue)
                    {
                        AdjustSingleSourceTube(task, valDataObject, task.OutputDeckGroup, task.Variables[EnumVarName.AspirateVolume].SingleValue, eGroupType.eSyringeMix);
                    }
                    // The pre-park wash is checked against the wash waste group after every
                    // object.
                    VolumeValidation_Wash.Instance.Manage_WashVolume(task, CommandBase.WashSource, CommandBase.WashWaste, 0, "PRE PARK");
                }
                while (true);
                return done;
            }
            catch (Exception exception)
            {
                Console.WriteLine(exception.Message);
                Console.WriteLine(" ");
                Console.WriteLine(exception.Source);
                Console.WriteLine(" ");
                Console.WriteLine(exception.StackTrace);
                Console.WriteLine(" ");
                return done;
            }
        }

        /// <summary>
        /// Uses the same lazy, locked singleton pattern as the other validators; the setter
        /// disposes and clears the instance whatever value is assigned.
        /// </summary>
        public static VolumeValidation_SyringeMix Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_SyringeMix();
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
    }
}
