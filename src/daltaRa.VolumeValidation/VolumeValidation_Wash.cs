/*
 * Decides whether the tool must be washed at a given stage of a task and, when it must, books
 * wash-source aspirations and wash dispenses into the volume-validation data. Manage_WashVolume
 * asks WashRequired, which matches the stage name against the shared washType. It stores the
 * answer in the shared washRequired field before booking washCycles cycles of washVolume each.
 * Nothing happens without CommandBase.WashSource.
 */
namespace daltaRa
{
    using daltaRa.Commands;
    using daltaRa.Common;
    using daltaRa.Sampler;
    using daltaRa.Tasks.Common;
    using System;
    using System.Runtime.CompilerServices;
    public class VolumeValidation_Wash : VolumeValidation_Base
    {
        private static VolumeValidation_Wash m_instance;

        /// <summary>
        /// Returns whether a wash was needed at this stage, not whether the wash source held
        /// enough.
        /// </summary>
        public bool Manage_WashVolume(wfTaskBase task, wfDeckGroup source_dg, wfDeckGroup dispense_dg, int repeat, string WashStage)
        {
            if (CommandBase.WashSource == null)
            {
                return false;
            }
            Val_Vol_Data valDataObject = null;
            // -1 marks a dead volume not yet worked out for this task, so the tube lookup runs
            // once per task and later calls reuse the result.
            if (task.WashDeadVolume == -1f)
            {
                task.WashDeadVolume = TubeCommands.Instance.SetTubeDeadVolume(source_dg, task.PiercerPos.Aspirate, -1001f, CommandBase.CurrentNeedleLength("0000", true), false);
            }
            washRequired = WashRequired(task, source_dg, dispense_dg, repeat, WashStage);
            if (washRequired)
            {
                valDataObject = Add_Group(task, VolData.VolValData, source_dg, eGroupType.eIntakeWash);
                int tubeIndex = -1;
                if (CommandBase.WashSource != null)
                {
                    // The first lookup, with tube index -1, picks the wash tube that all cycles
                    // start from.
                    ValData data = GetAvailableVolume(task, valDataObject, tubeIndex, true, eGroupType.eIntakeWash);
                    tubeIndex = data.tubeIndex;
                    int cycle = 0;
                    while (true)
                    {
                        // Runs washCycles cycles: with washCycles 3, cycles 0, 1 and 2 are booked,
                        // and with 0 or less none are.
                        if (cycle > (VolumeValidation_Base.washCycles - 1))
                        {
                            break;
                        }
                        float availableVolume = GetAvailableVolume(task, valDataObject, tubeIndex, false, eGroupType.eIntakeWash).availableAspVolume;
                        if (availableVolume < VolumeValidation_Base.washVolume)
                        {
                            // When the current tube cannot supply one wash volume, the wash source
                            // moves to its next tube before the cycle is booked.
                            IncrementSourceTube_2(task, valDataObject, CommandBase.WashSource, -1, -1f, eGroupType.eIntakeWash, eVolErr_Codes.eWashingVolume);
                        }
                        Manage_DispVolume(task, valDataObject, CommandBase.WashSource, VolumeValidation_Base.washVolume, true, eGroupType.eIntakeWash_Dispense);
                        cycle++;
                    }
                }
            }
            return washRequired;
        }

        /// <summary>
        /// Returns false without a wash source or for an unknown stage. Stage names are matched
        /// case-insensitively, while washType values must match exactly.
        /// </summary>
        public bool WashRequired(wfTaskBase task, wfDeckGroup dg_Source, wfDeckGroup dg_Dispense, int repeat, string WashStage)
        {
            bool bDoWash = false;
            // Without an output group, the task counts as being on its first object.
            int currentObjIndex = 0;
            if (task.OutputDeckGroup != null)
            {
                currentObjIndex = task.OutputDeckGroup.CurrentObjIndex;
            }
            if (CommandBase.WashSource != null)
            {
                switch (WashStage.ToUpper())
                {
                    case "POST PICKUP":
                        // The post-pickup wash is controlled only by the AFTER PICKUP setting.
                        if (washType == "AFTER PICKUP")
                        {
                            bDoWash = true;
                        }
                        break;

                    case "PRE ASPIRATION":
                        if (washType == "ALWAYS")
                        {
                            bDoWash = true;
                        }
                        else if (((washType == "AUTO") && (currentObjIndex == 0)) && (CommandBase.TaskFunction == TaskData.LHFunction.Fill))
                        {
                            // AUTO washes only before the first object: always for Fill; for
                            // Decant when the tool is not clean and last served another group; and
                            // for Move when the tool is not clean and either the group or the
                            // group's object changed.
                            bDoWash = true;
                        }
                        else if (((washType == "AUTO") && (currentObjIndex == 0) && (CommandBase.TaskTool.WashState != EnumWashState.Clean)) && (CommandBase.TaskFunction == TaskData.LHFunction.Decant))
                        {
                            if (CommandBase.TaskTool.PrevUsed_Group != dg_Source.GroupIndex)
                            {
                                bDoWash = true;
                            }
                        }
                        else if (((washType == "AUTO") && (currentObjIndex == 0) && (CommandBase.TaskFunction == TaskData.LHFunction.Move)) && ((CommandBase.TaskTool.WashState != EnumWashState.Clean) && ((CommandBase.TaskTool.PrevUsed_Group != dg_Source.GroupIndex) || (dg_Source.PreviousObjIndex != dg_Source.CurrentObjIndex))))
                        {
                            bDoWash = true;
                        }
                        break;

                    case "POST ASPIRATION":
                        if (washType == "ALWAYS")
                        {
                            bDoWash = true;
                        }
                        else if ((washType == "AUTO") && (CommandBase.TaskTool.PrevUsed_Group != dg_Source.GroupIndex))
                        {
                            // After aspiration, AUTO washes only when the tool last served a group
                            // other than the source.
                            bDoWash = true;
                        }
                        break;

                    case "PRE PARK":
                        // Before parking, both ALWAYS and AUTO wash.
                        if ((washType == "ALWAYS") || (washType == "AUTO"))
                        {
                            bDoWash = true;
                        }
                        break;
                }
            }
            return bDoWash;
        }

        /// <summary>
        /// Lazily creates the shared instance under a lock; the setter disposes and clears it
        /// whatever value is assigned.
        /// </summary>
        public static VolumeValidation_Wash Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_Wash();
                }
                AppGlobals.MyActiveCommand = "VolumeValidation_Wash";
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
