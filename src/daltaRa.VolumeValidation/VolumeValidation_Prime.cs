/*
 * Works out priming volumes for the task tool from the shared prime settings on
 * VolumeValidation_Base and records them in the volume-validation data. GetPrimeVolumes picks the
 * prime, waste and residual amounts for a first fill or a refill according to primeType.
 * Manage_PrimeAspirate and Manage_PrimeDispense then register the prime source and waste groups
 * and book those amounts through the base class's aspirate and dispense handling.
 * AdditionalVolumeRequired calls SetPrimeVolumes first, because SetPrimeVolumes writes the shared
 * fields that AdditionalVolumeRequired then reads. The class is used as a single instance reached
 * through Instance.
 */
namespace daltaRa
{
    using daltaRa.Commands;
    using daltaRa.Common;
    using daltaRa.Sampler;
    using daltaRa.Tasks.Common;
    using System.Runtime.CompilerServices;

    public class VolumeValidation_Prime : VolumeValidation_Base
    {
        /// <summary>
        /// Single shared instance, created on the first read of Instance and disposed and cleared
        /// by any assignment to it.
        /// </summary>
        private static VolumeValidation_Prime m_instance;

        /// <summary>
        /// Returns the amounts for one fill, each cycle count multiplied by primevolume. A first
        /// fill uses index 0 of the primeCycles arrays, and a refill uses index 1, but only under
        /// AUTO. For example, with primeCycles_Required[0] = 3, primeCycles_ToWaste[0] = 2 and
        /// primevolume = 50, an ALWAYS prime gives PrimeVolume 150 and PrimeWaste 100.
        /// </summary>
        public PrimeVolumes GetPrimeVolumes(bool refillingSyringe, bool toolEmpty)
        {
            var residual = 0f;
            // A task tool holding zero volume is treated as empty whatever the caller passed, so
            // the residual is added.
            if (CommandBase.TaskTool.ToolVolume == 0f)
            {
                toolEmpty = true;
            }
            if (toolEmpty)
            {
                // Residual volume is only added when the tool must be refilled; otherwise
                // residual stays 0.
                residual = residualVolume;
            }
            else if (((CommandBase.ProcessMode == EnumProcessMode.DecisionTree) || (CommandBase.ProcessMode == EnumProcessMode.SmartMethod)) && Compare.IsSame(CommandBase.ActiveTool.ToolVolume, residualVolume))
            {
                // In DecisionTree and SmartMethod modes, an ActiveTool holding exactly the
                // residual volume also gets the residual; the comparison uses Compare.IsSame
                // rather than ==.
                residual = residualVolume;
            }
            var primeVolumes = new PrimeVolumes();
            // The over-aspirate volume is set for every primeType, including unrecognized ones.
            primeVolumes.OverASpirateVolume = overAspirateVolume;
            var primeType = VolumeValidation_Base.primeType;
            // primeType is tested as NEVER, then ALWAYS, then AUTO; a value matching none of them
            // returns with only OverASpirateVolume set.
            if (!(primeType == "NEVER"))
            {
                if (!(primeType == "ALWAYS"))
                {
                    if (!(primeType == "AUTO"))
                    {
                        return primeVolumes;
                    }
                    if (!refillingSyringe)
                    {
                        primeVolumes.PrimeVolume = primeCycles_Required[0] * primevolume;
                        primeVolumes.PrimeWaste = primeCycles_ToWaste[0] * primevolume;
                        primeVolumes.ResidualVolume = residual;
                    }
                    else
                    {
                        primeVolumes.PrimeVolume = primeCycles_Required[1] * primevolume;
                        primeVolumes.PrimeWaste = primeCycles_ToWaste[1] * primevolume;
                        primeVolumes.ResidualVolume = residual;
                    }
                    // AUTO marks the prime optional, ALWAYS marks it required, and NEVER leaves
                    // PrimeOptional unset.
                    primeVolumes.PrimeOptional = true;
                    return primeVolumes;
                }
                primeVolumes.PrimeVolume = primeCycles_Required[0] * primevolume;
                primeVolumes.PrimeWaste = (primeCycles_ToWaste[0] * primevolume);
                primeVolumes.ResidualVolume = residual;
                primeVolumes.PrimeOptional = false;
                return primeVolumes;
            }
            // NEVER primes nothing but still reports the residual, so a refill of an empty tool
            // still accounts for it.
            primeVolumes.PrimeVolume = 0f;
            primeVolumes.PrimeWaste = 0f;
            primeVolumes.ResidualVolume = residual;
            return primeVolumes;
        }

        /// <summary>
        /// Books the prime aspiration from primeSource. Nothing is booked when PrimeWaste is zero
        /// or when primeTube keeps its default of -1, so callers must pass a tube index to enable
        /// it. The aspiration itself is booked with PrimeVolume and tube index -1.
        /// </summary>
        public void Manage_PrimeAspirate(wfTaskBase task, wfDeckGroup primeSource, PrimeVolumes pv, int primeTube = -1)
        {
            if (pv.PrimeWaste == 0f) {
                return;
            }
            if (primeTube == -1) {
                return;
            }
            Val_Vol_Data valDataObject = null;
            valDataObject = Add_Group(task, VolData.VolValData, primeSource, eGroupType.eIntakeAspirate);
            if (primeTube == 0) {
                primeTube = valDataObject.Source_CurrentTubeIndex;
            }
            Manage_AspVolume(task, valDataObject, pv.PrimeVolume, -1, eGroupType.eIntakeAspirate);
        }

        public void Manage_PrimeDispense(wfTaskBase task, wfDeckGroup wasteGroup, PrimeVolumes pv)
        {
            // With no waste to dispense or no waste group, the tool volume is zeroed instead, so
            // the next GetPrimeVolumes call treats the tool as empty and adds the residual.
            if ((pv.PrimeWaste == 0f) || (wasteGroup == null))
            {
                CommandBase.TaskTool.ToolVolume = 0f;
            }
            else
            {
                Val_Vol_Data valDataObject = null;
                valDataObject = Add_Group(task, VolData.VolValData, wasteGroup, eGroupType.eIntakeDispense);
                // Add_Group returns the entry that Manage_DispVolume books PrimeWaste against,
                // with the waste group registered as eIntakeDispense.
                Manage_DispVolume(task, valDataObject, wasteGroup, pv.PrimeWaste, true, eGroupType.eIntakeDispense);
            }
        }

        /// <summary>
        /// Sets the shared fields additionalPrimeVolumeRequired, interPrimeWasteRequired and
        /// additionalInterPrimeVolumeRequired, which AdditionalVolumeRequired then reads. These
        /// fields are reset at the start of each call.
        /// </summary>
        public void SetPrimeVolumes(wfTaskBase task, wfDeckGroup dg, int objIndex, int repeat)
        {
            additionalPrimeVolumeRequired = 0f;
            interPrimeWasteRequired = 0;
            additionalInterPrimeVolumeRequired = 0f;
            // ALWAYS adds primeCyclesToWaste × primevolume on every call; AUTO adds the same
            // amount only when the tool or the object changes.
            if (primeType == "ALWAYS")
            {
                additionalPrimeVolumeRequired = VolumeValidation_Base.primeCyclesToWaste * primevolume;
            }
            else if (primeType == "AUTO")
            {
                if (CommandBase.TaskFunction == TaskData.LHFunction.Move)
                {
                    // Move and Fill prime when the tool last served another group, or when the
                    // group's current object differs from its previous one.
                    if ((CommandBase.TaskTool.PrevUsed_Group != dg.GroupIndex) || (dg.PreviousObjIndex != dg.CurrentObjIndex))
                    {
                        additionalPrimeVolumeRequired = VolumeValidation_Base.primeCyclesToWaste * primevolume;
                    }
                }
                if (CommandBase.TaskFunction == TaskData.LHFunction.Fill)
                {
                    if ((CommandBase.TaskTool.PrevUsed_Group != dg.GroupIndex) || (dg.PreviousObjIndex != dg.CurrentObjIndex))
                    {
                        additionalPrimeVolumeRequired = VolumeValidation_Base.primeCyclesToWaste * primevolume;
                    }
                }
                else if (task.isBatchTask && (CommandBase.TaskTool.PrevUsed_Group != dg.GroupIndex))
                {
                    // Any non-Fill function, Move included, also primes for a batch task when the
                    // tool last served another group.
                    additionalPrimeVolumeRequired = VolumeValidation_Base.primeCyclesToWaste * primevolume;
                }
            }
            if (residualVolume > 0f)
            {
                var taskFunction = CommandBase.TaskFunction;
                if (taskFunction == TaskData.LHFunction.Fill)
                {
                    // For Fill, the residual replaces the prime amount rather than adding to it:
                    // with primeCyclesToWaste 2, primevolume 50 and residualVolume 20, a first
                    // repeat ends at 20 rather than 120.
                    if (repeat == 1)
                    {
                        additionalPrimeVolumeRequired = residualVolume;
                        return;
                    }
                    if (interPrimeCyclesToWaste > 0)
                    {
                        interPrimeWasteRequired = interPrimeCyclesToWaste;
                        // Later Fill repeats with inter-priming also overwrite the prime amount:
                        // interPrimeCyclesToWaste 2, primevolume 50 and residual 20 give 2 × 50 +
                        // 20 = 120.
                        additionalPrimeVolumeRequired = (interPrimeCyclesToWaste * primevolume) + residualVolume;
                        return;
                    }
                }
                else if (((objIndex == 0) && (repeat == 1)))
                {
                    // Other functions report the residual through
                    // additionalInterPrimeVolumeRequired instead; only the first object on the
                    // first repeat gets the bare residual.
                    additionalInterPrimeVolumeRequired = residualVolume;
                    return;
                }
                else if (interPrimeCyclesToWaste > 0)
                {
                    // Later objects or repeats inter-prime only when interPrimeCyclesToWaste is
                    // positive; otherwise nothing beyond the prime amount is required.
                    interPrimeWasteRequired = interPrimeCyclesToWaste;
                    additionalInterPrimeVolumeRequired = (interPrimeCyclesToWaste * primevolume) + residualVolume;
                    return;
                }
            }
        }

        /// <summary>
        /// Checks a prime to tube against the current source tube. It returns true when priming to
        /// tube is off, the tube is empty or the tube holds enough. When the tube is short, it
        /// moves the group to the next tube if one is left and singleSource is false, returning
        /// true without checking that tube. Only sourceGroup.CurrentObjIndex carries the move back,
        /// since sourceTube is passed by value.
        /// </summary>
        public bool SufficientPrimeVolume_ToTube(wfTaskBase task, wfDeckGroup sourceGroup, int sourceTube, bool singleSource = false)
        {
            if (((task.Variables[EnumVarName.PrimeToTube].Value == "TO TUBE") && (sourceGroup.DeckObjects[sourceTube].InTubeVolume > 0f)) && (sourceGroup.AvailableInTubeVolume(sourceTube) < task.Variables[EnumVarName.PrimeToTube_Volume].SingleValue))
            {
                if (!singleSource && ((sourceTube + 1) < sourceGroup.ValidationCount))
                {
                    sourceTube++;
                    sourceGroup.CurrentObjIndex = sourceTube;
                }
                else
                {
                    task.Validate(string.Format("<point>Insufficient volume in tube to complete the {0} µL prime to tube required", task.Variables[EnumVarName.PrimeToTube_Volume].SingleValue));
                    var deadVolume = task.AdditionSource.TubeDeadVolume;
                    string unit = "µL";
                    // Dead volume is shown in mL above 1000 µL, so 2500 µL prints as 2.5 mL.
                    if (deadVolume > 1000f)
                    {
                        deadVolume /= 1000f;
                        unit = "mL";
                    }
                    var needlePos = task.FormatNeedlePos(VolumeValidation_Base.aspiratePos);
                    // Format slots: {0} is the source description, {1} the dead volume to one
                    // decimal, {2} the unit and {3} the formatted needle position.
                    task.Validate(string.Format(@"\Line (NOTE: * Due to Aspirate Needle Position [{3}] the minimum (unreachable) volume for the {0} is approximately {1:0.0} {2})", new object[] { task.AdditionSourceDesc, deadVolume, unit, needlePos }));
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Returns the extra prime and residual volumes needed before handling one target object,
        /// and checks that their total fits the waste. Prime volume counts only for the first
        /// object or for Fill tasks; the residual part is passed on in every case.
        /// </summary>
        public AdditionalVolumes AdditionalVolumeRequired(wfTaskBase task, wfDeckGroup dg, int targetObjectIndex, int repeat, bool toolEmpty)
        {
            AdditionalVolumes additionalVolumes = new AdditionalVolumes();
            // A negative index is treated as the first object.
            if (targetObjectIndex < 0) { targetObjectIndex = 0; }
            // Must run before the reads below, since it resets and rewrites the shared fields for
            // this target and repeat.
            SetPrimeVolumes(task, dg, targetObjectIndex, repeat);
            if (targetObjectIndex == 0 || task.TaskFunction == TaskData.LHFunction.Fill)
            {
                additionalVolumes.PrimeVolume = additionalPrimeVolumeRequired;
                additionalVolumes.ResidualVolume = additionalInterPrimeVolumeRequired;
            }
            else
            {
                additionalVolumes.PrimeVolume = 0;
                additionalVolumes.ResidualVolume = additionalInterPrimeVolumeRequired;
            }
            if (additionalVolumes.TotalVolume > 0f)
            {
                CheckWasteOverfilling(task, VolumeValidation_Base.PrimeToTube, additionalVolumes.TotalVolume);
            }
            
            return additionalVolumes;
        }

        /// <summary>
        /// Lazily creates the shared instance under a lock and records this class in
        /// AppGlobals.MyActiveCommand on every read. The setter ignores the assigned value: any
        /// assignment disposes the current instance, and the next read builds a new one.
        /// </summary>
        public static VolumeValidation_Prime Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new VolumeValidation_Prime();
                }
                AppGlobals.MyActiveCommand = "VolumeValidation_Prime";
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

        public enum eVolType
        {
            eFirstFill,
            eRefills
        }
    }
}
