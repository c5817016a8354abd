using System;
using System.Linq;
using System.Collections.Generic;
using daltaRa;
using daltaRa.Commands;
using daltaRa.Tasks;
using daltaRa.Tasks.Common;
using daltaRa.Sampler;
using daltaRa.Common;

namespace daltaRa
{
    /// <summary>
    /// Holds the volume-validation state shared across tasks. Prime and wash settings are static,
    /// so they carry over from one task to the next until SetVolumeValidationData overwrites them;
    /// tasks must be validated one at a time.
    /// </summary>
    public class VolumeValidation_Base
    {
        /// <summary>
        /// Selects the slot in primeCycles_Required and primeCycles_ToWaste: 0 holds the initial
        /// prime and 1 holds the inter-prime between samples.
        /// </summary>
        public enum ePrime_refills
        {
            fill = 0,
            refill = 1
           
        }
        #region Variables
        public static string primeType = string.Empty;
        public static string primeMethod = string.Empty;
        public static string primeFirstTo = string.Empty;
        public static float primevolume = 0.0f;
        /// <summary>
        /// Private, unlike the other prime settings; it is only read inside SetVolumeValidationData
        /// to derive the per-slot cycle counts.
        /// </summary>
        static int primeCycles = 0;
        public static int PrimeToTube = 0;
        /// <summary>
        /// Indexed by ePrime_refills, so both arrays need exactly two entries.
        /// </summary>
        public static int[] primeCycles_ToWaste = new int[2];
        public static int[] primeCycles_Required = new int[2];
        public static int primeCyclesToWaste = 0;
        public static int interPrimeCyclesToWaste = 0;
        /// <summary>
        /// Derived from the tool's MaxVolume and a percentage, so it is an absolute volume rather
        /// than a percentage.
        /// </summary>
        public static float residualVolume = 0.0f;
        public static float overAspirateVolume = 0.0f;

        public static string washType = string.Empty;
        public static string washMethod = string.Empty;
        public static float washVolume = 0.0f;
        public static int washCycles = 0;

        /// <summary>
        /// The -1000 value is passed unchanged as a marker value to SetTubeDeadVolume; it is not a
        /// real position.
        /// </summary>
        public static float aspiratePos = -1000.0f;
        public static float additionalPrimeVolumeRequired = 0.0f;
        public static float PrimeWasteRequired = 0.0f;
        public static float additionalInterPrimeVolumeRequired = 0.0f;
        public static Int32 interPrimeWasteRequired = 0;
        public static Int32 sourceTube = 0;
        public static Boolean washRequired = false;

        #endregion

        #region IDisposable Members

        private bool m_disposed;
        /// <summary>
        /// Only sets the disposed flag; no resources are released, and the static fields keep their
        /// values after disposal.
        /// </summary>
        public virtual void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(
         bool disposing)
        {
            if (!m_disposed)
            {
                if (disposing)
                {
                    m_disposed = true;
                }
            }
        }
        #endregion
        /// <summary>
        /// Sets Variables used by Val/Vol that are common
        /// </summary>
        /// <param name="task"><see cref="wfTaskBase"/> Parent Task Instance</param>
        public static void SetVolumeValidationData(wfTaskBase task)
        {
            //Wash Variables
            if (task.Variables[EnumVarName.WashType] != null)
            {
                // Trim and ToUpper are applied so later comparisons can be made against upper-case
                // literals. WashMethod, WashVolume and WashCycles are read without a null check,
                // so those variables must exist whenever WashType does.
                washType = task.Variables[EnumVarName.WashType].Value.Trim().ToUpper();
                washMethod = task.Variables[EnumVarName.WashMethod].Value.Trim().ToUpper();
                washVolume = task.Variables[EnumVarName.WashVolume].SingleValue;
                washCycles = task.Variables[EnumVarName.WashCycles].IntegerValue;

            }
            //Reset Source Tube Count to 0 here
            if (task.OutputDeckGroup != null)
            {
                // CurrentObjIndex of -1 means no output tube has been used yet, so the shared
                // source counter restarts only at the start of an output group and otherwise
                // carries over between tasks.
                if (task.OutputDeckGroup.CurrentObjIndex == -1)
                {
                    sourceTube = 0;
                }
            }

           //Get Tube Dead volume
            if (CommandBase.WashSource != null)
            {
                // Refreshes the wash source's dead volume for the current needle length before any
                // capacity checks use it.
                TubeCommands.Instance.SetTubeDeadVolume(CommandBase.WashSource, -1000.0f, -1001.0f, CommandBase.CurrentNeedleLength("0000", true), false);
            }


            if (task.Variables[EnumVarName.PrimeType] != null)
            {
                // Set before the prime variables are read, so prime aspirates and dispenses
                // resolve against this task's PrimeTo group rather than the previous task's.
                CommandBase.PrimeTo_DeckGroup = task.GetTaskDeckGroup(EnumVarName.PrimeTo);
                primeType = task.Variables[EnumVarName.PrimeType].Value.Trim().ToUpper();
                // Unlike primeType, the method string is not upper-cased here, so the comparisons
                // below use mixed-case literals exactly as GetPrimeMethod returns them.
                primeMethod =task.GetPrimeMethod();
                primeFirstTo = (task.Variables[EnumVarName.PrimeTo] ?? task.Variables[EnumVarName.PrimeWaste]).Value;
                primevolume = task.Variables[EnumVarName.PrimeVolume].SingleValue;
                primeCycles = task.Variables[EnumVarName.PrimeCycles].IntegerValue;

                if (task.Variables.Contains(EnumVarName.PrimeAspirateExtraPercentage))
                {
                    // Divides by 100 to turn a percentage into a fraction. For example, 5% of a
                    // 1000 µL tool gives a residual of 50 µL. If the variable is absent, the
                    // previous task's value stays in place.
                    float residualPercent = (task.Variables[EnumVarName.PrimeAspirateExtraPercentage].SingleValue / 100);
                    residualVolume = CommandBase.TaskTool.ToolClass.MaxVolume * residualPercent;
                }
                if (task.Variables.Contains(EnumVarName.AspirateExtraPercentage))
                {
                    // Uses the same scaling as the residual volume, but applies it to every
                    // aspirate rather than only to the prime.
                    float overAspPercent = (task.Variables[EnumVarName.AspirateExtraPercentage].SingleValue / 100);
                    overAspirateVolume = CommandBase.TaskTool.ToolClass.MaxVolume * overAspPercent;
                }

                // With "TO TUBE" neither branch runs, so primeCyclesToWaste keeps the previous
                // task's value.
                if (primeMethod == "TO WASTE")
                {
                    primeCyclesToWaste = primeCycles;
                }
                else if (primeMethod == "TO TUBE (First to Waste)")
                {
                    primeCyclesToWaste = 1;
                }
                // Inter-prime waste cycles are updated only when inter-priming is on. Otherwise
                // the previous value stays, so readers should also check InterPrimeCycles.
                if (CommandBase.InterPrimeCycles > 0)
                {
                    if (primeMethod == "TO WASTE")
                    {

                        interPrimeCyclesToWaste = CommandBase.InterPrimeCycles;
                    }
                    else if (primeMethod == "TO TUBE (First to Waste)")
                    {
                        interPrimeCyclesToWaste = 1;
                    }
                }

                // From here on, slot 0 holds the initial prime and slot 1 holds the inter-prime,
                // in the form (cycles required, cycles of those sent to waste).
                if (primeMethod=="TO TUBE")
                {
                    // Priming straight into the tube always takes one cycle, with none going to
                    // waste, whatever primeCycles is set to.
                    primeCycles_Required[0] = 1;
                    primeCycles_ToWaste[0] = 0;
                    primeCycles_Required[1] = 1;
                    primeCycles_ToWaste[1] = 0;

                }
                else if (primeMethod=="TO WASTE")
                {
                    primeCycles_Required[0] = primeCycles;
                    primeCycles_ToWaste[0] = primeCycles;
                    primeCycles_Required[1] = CommandBase.InterPrimeCycles;
                    primeCycles_ToWaste[1] = CommandBase.InterPrimeCycles;
                }
                else if (primeMethod=="TO TUBE (First to Waste)")
                {
                    // Only the first cycle goes to waste; the rest collapse into one cycle to the
                    // tube. For example, 4 cycles become 2 required, 1 of them to waste, while a
                    // single cycle is sent entirely to waste.
                    if (primeCycles>1)
                    {
                        primeCycles_Required[0] = 2;
                        primeCycles_ToWaste[0] = 1;
                    }
                    else
                    {
                        primeCycles_Required[0] = primeCycles;
                        primeCycles_ToWaste[0] = primeCycles;
                    }
                    // With inter-priming on, exactly one cycle goes to the tube and none to waste;
                    // with it off, both counts are zero.
                    if (CommandBase.InterPrimeCycles>=1)
                    {
                        primeCycles_Required[1] = 1;
                        primeCycles_ToWaste[1] = 0;
                    }
                    else
                    {
                        primeCycles_Required[1] = 0;
                        primeCycles_ToWaste[1] = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Get asp or disp volume based on Aliquot Fractions
        /// </summary>
        /// <param name="aliquotVols"></param>
        /// <param name="startIndex"></param>
        /// <param name="targetAliquots"></param>
        /// <returns></returns>
        public static AliquotFractions AliquotFractions(float[] aliquotVols, Int32 startIndex, Int32 targetAliquots)
        {
            AliquotFractions result = new AliquotFractions();
            // Decrementing here and incrementing at line 201 leaves i equal to startIndex.
            Int32 i = startIndex - 1;
            float groupVolume = 0.0f;

            i += 1;
            // Only the first aliquot is compared with the tool capacity. The group is fractioned
            // only when that aliquot alone exceeds MaxVolume; the combined sum of the group is not
            // checked.
            groupVolume = aliquotVols[i];

            if (groupVolume > CommandBase.TaskTool.ToolClass.MaxVolume)
            {
                //Sample does not fit aliquot - fractioning requires.
                result = TubeCommands.Instance.SampleFractions(groupVolume, CommandBase.TaskTool);
            }
            else
            {
                // Sums targetAliquots consecutive volumes starting at startIndex. startIndex +
                // targetAliquots must not run past the end of aliquotVols, or an IndexOutOfRange
                // exception is thrown. For example, {100, 50, 25} with start 0 and 2 aliquots
                // gives an aspirate volume of 150.
                for (Int32 j = i; j <= (i + targetAliquots - 1); j++)
                {
                    result.AspirateVolume += aliquotVols[j];
                    result.Volumes.Add(aliquotVols[j]);
                }
                result.aliquots = targetAliquots;
                result.fractions = 1;
            }
            return result;
        }

        #region Common Methods

        /// <summary>
        /// Add group (Source/ Output) to sample/ output volumes
        /// </summary>
        /// <param name="task">Task to add</param>
        /// <param name="dataList">List of data to search to check for existing groups</param>
        /// <param name="deckGroup">current deck group to add</param>
        /// <param name="type">Type to add (source/ output)</param>
        /// <returns></returns>
        public Val_Vol_Data Add_Group(wfTaskBase task,List<Val_Vol_Data> dataList, wfDeckGroup deckGroup, eGroupType type = eGroupType.none)
        {
            // Returns the existing record for the deck group if there is one, so tube volumes
            // build up across tasks that share a group.
            bool foundVol = false;
            Val_Vol_Data result = new Val_Vol_Data();
            //Look for an existing value
            for (Int32 i = 0; i < dataList.Count(); i++)
            {
                if (dataList[i].DeckGroupIndex == deckGroup.GroupIndex)
                {
                    //Task already added
                    foundVol = true;
                    // The match is found by indexing dataList, but the result is read from
                    // VolData.VolValData at that same index, so callers must pass that same list.
                    result = VolData.VolValData[i];
                    break;
                }
            }

            //New object index
            if (!foundVol)
            {
                result = new Val_Vol_Data();
                VolData.VolValData.Add(result);
                // Tube records are seeded from each deck object's set volume. Starting, set and
                // in-tube volumes all begin equal, which gives later steps a baseline for working
                // out used volume.
                result.ObjCount = deckGroup.ValidationCount;

                for (int i = 0; i < result.ObjCount; i++)
                {
                    TubeData td = new TubeData();
                    //Top up volumes required to fill the tube to exceed the task volume plus the tube dead volume
                    td.SetTubeVolume = deckGroup.DeckObjects[i].SetTubeVolume;
                    td.StartingTubeVolume = deckGroup.DeckObjects[i].SetTubeVolume;
                    td.InTubeVolume = deckGroup.DeckObjects[i].SetTubeVolume;
                    td.UsedTubeVolume = 0.0f;
                    td.DispensedVolume = 0.0f;
                    td.UnTrackedVolume = 0.0f;
                    td.Overfilled = false;
                    result.TubeData.Insert(i, td);
                    // This value is the same for every tube and is only reassigned inside the
                    // loop, so a group with ObjCount 0 keeps the default values.
                    result.RefillVolume = deckGroup.MaxFillVolume(-1);
                    result.MaxTubeVolume = deckGroup.MaxFillVolume(-1);
                    td = null;
                }
            }
            result.DeckGroupIndex = deckGroup.GroupIndex;
            Add_TasksUsingGroups(task, result, type);
            return (result);
        }

        /// <summary>
        /// Get available volume in source tube to get task dispVol
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vv"></param>
        /// <param name="sourceIndex"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        public ValData GetAvailableVolume(wfTaskBase task, Val_Vol_Data vv, Int32 sourceIndex = -1, Boolean singleSource = true, eGroupType type = eGroupType.none)
        {
            ValData results = new ValData();

            // An index of -1 means the group's current tube is used; a tube that has not been
            // started yet (below 0) maps to the first tube.
            if (sourceIndex == -1)
            {
                //Handle Invalid starting source index
                sourceIndex = vv.Source_CurrentTubeIndex;
                //Set to first tube if not set
                if (sourceIndex < 0) { sourceIndex = 0; }
            }
            TubeData td = vv.TubeData[sourceIndex];
            if (!td.VirtualTube)
            {
                // This result is always overwritten by the branch below; the branch decides the
                // value that is actually returned.
                results.availableAspVolume = td.InTubeVolume - task.AspDeadVolume;
            }

            //If using Dedicated Source group or Source_Failed = false with tube index in suitable range
            //then work with actual volumes etc

            if (vv.Source_Failed == false && sourceIndex < task.AdditionSource.DeckObjects.Count)
            {
                //Actuals
                results.availableAspVolume = vv.TubeData[sourceIndex].InTubeVolume - task.AspDeadVolume;

            }
            else
            {
                //Virtuals
                results.availableAspVolume = vv.MaxTubeVolume - vv.TubeData[sourceIndex].InTubeVolume;
            }
            //Save Source Current Tube Index in validation
            vv.Source_CurrentTubeIndex = sourceIndex;
            return (results);
        }

        public float GetUsedVolume(Val_Vol_Data vv, wfDeckGroup dg, Int32 tubeIndex = -1)
        {
            if (tubeIndex == -1)
            {
                // Falls back to the deck group's current object and clamps it to 0, unlike
                // GetAvailableVolume, which uses the record's own index.
                tubeIndex = dg.CurrentObjIndex;
                if (tubeIndex < 0) { tubeIndex = 0; }
            }
            return vv.TubeData[tubeIndex].UsedTubeVolume;
        }
        /// <summary>
        /// Add a val/vol group error record
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vvd"></param>
        /// <param name="type"></param>
        /// <param name="errcode"></param>
        /// <param name="extra"></param>
        public void Add_ErrGroupMarker(wfTaskBase task, Val_Vol_Data vvd, eGroupType type = eGroupType.none, eVolErr_Codes errcode = default(eVolErr_Codes), string extra = "")
        {
            Group_ErrData errMarker = new Group_ErrData();
            errMarker.ErrTaskGroupIndex = task.GroupNo;
            errMarker.ErrTaskIndex = task.TaskNo;
            errMarker.GroupType = type;
            errMarker.ErrCode = errcode;
            errMarker.ExtraInfo = extra;
            // Clamped so that a group which has not started yet reports tube 0 rather than -1.
            errMarker.CurrentTubeIndex = vvd.Source_CurrentTubeIndex < 0 ? 0 : vvd.Source_CurrentTubeIndex;

            // Duplicates are detected through Contains, so skipping them depends on how
            // Group_ErrData defines equality.
            if (!vvd.SourceErrMarker.Contains(errMarker))
            {
                // The routing depends on the enum name's prefix: names starting with "ASP", and the
                // addition source (Reagent), go to source markers, which also record the dead
                // volume, and names starting with "DIS" go to output markers. Any other type is
                // recorded only in TasksUsingGroup.
                if (type == eGroupType.Reagent || type.ToString().ToUpper().StartsWith("ASP"))
                {
                    errMarker.TubeDeadVolume = task.AspDeadVolume;
                    vvd.SourceErrMarker.Add(errMarker);
                }
                else if (type.ToString().ToUpper().StartsWith("DIS"))
                {
                    vvd.OutputErrMarker.Add(errMarker);
                }
            }
            Add_TasksUsingGroups(task, vvd, type);
        }

        /// <summary>
        /// Add a task to a particular group which is source or tip volume failure. only affects the group error which means listing the tasks affected by the group error, not the precise val vol report
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vvd"></param>
        /// <param name="type"></param>
        public void Add_TasksUsingGroups(wfTaskBase task, Val_Vol_Data vvd, eGroupType type = eGroupType.none)
        {
            if (type != eGroupType.none)
            {
                // The key is built as "group:task:TYPE", so the same task can be listed once for
                // each group type. For example, group 2, task 5 with type asp gives "2:5:ASP".
                String groupingText = String.Format("{0:0}:{1:0}:{2}", task.GroupNo, task.TaskNo, type.ToString().ToUpper());
                if (!vvd.TasksUsingGroup.Contains(groupingText))
                {
                    if (vvd.TasksUsingGroup.Count == 0)
                    {
                        vvd.TasksUsingGroup.Add(groupingText);
                    }
                    else
                    {
                        if (!vvd.TasksUsingGroup.Contains(groupingText))
                        {
                            vvd.TasksUsingGroup.Add(groupingText);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Increment the source tube for a tube in a group
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vv"></param>
        /// <param name="tubeIndex"></param>
        private void AddSourceTube(wfTaskBase task, Val_Vol_Data vv, wfDeckGroup dg, Int32 tubeIndex = -1)
        { }


        /// <summary>
        /// Adjust source tube based on difference between previous and new asp volume
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vva"></param>
        /// <param name="dg"></param>
        /// <param name="aspVolume"></param>
        /// <param name="type"></param>
        public void AdjustSingleSourceTube(wfTaskBase task, Val_Vol_Data vva, wfDeckGroup dg, float aspVolume, eGroupType type = eGroupType.none)
        {
            float newRefillVolume = 0.0f;
            float inTube = 0.0f;
            Int32 index = vva.Source_CurrentTubeIndex;

            if (vva.Source_Failed == false)
            {
               
                // The result of this call is discarded, so the line has no effect.
                System.Math.Abs(vva.TubeData[index].UsedTubeVolume);

                float remnant = vva.TubeData[index].UnTrackedVolume;

                vva.TubeData[index].UnTrackedVolume = 0.0f;

                // Refill volume is what has been drawn plus the untracked remnant, so the refilled
                // tube comes back to rack capacity less that amount. The remnant is cleared first
                // so it is not counted twice.
                newRefillVolume = System.Math.Abs(vva.TubeData[index].UsedTubeVolume + remnant);

                vva.TubeData[index].SetTubeVolume = dg.CurrentRack.MaxTubeVolume;
                vva.TubeData[index].InTubeVolume = vva.TubeData[index].SetTubeVolume - newRefillVolume;

                // A top-up counts as running out of tubes, so the group is flagged even when the
                // refill alone covers the aspirate.
                Add_ErrGroupMarker(task, vva, type, eVolErr_Codes.OutOfTubes);
            }

            inTube = 0.0f;
            float availableInTube = vva.TubeData[index].InTubeVolume;
            float setTubeVolume = vva.TubeData[index].SetTubeVolume;
            inTube = availableInTube - task.AspDeadVolume;

            // When enough liquid sits above the dead volume, the tube is left unchanged.
            if (inTube >= aspVolume) { return; }

            //Adjust in-tube volume
            float extraAspRequired = aspVolume - inTube;
            // The shortfall is added to both the set volume and the in-tube volume, and the tube
            // is marked as overfilled so the tube search skips it from then on. For example, 150
            // µL is needed and 100 µL is available above the dead volume, so 50 µL is added.
            vva.TubeData[index].Overfilled = true;
            vva.TubeData[index].SetTubeVolume += extraAspRequired;
            vva.TubeData[index].InTubeVolume += extraAspRequired;
        }

        /// <summary>
        /// Get next tube with sufficient availability for task
        /// </summary>
        /// <param name="task">Task being validated</param>
        /// /// <param name="vva"> group Val/Vol data object</param>
        /// <param name="sourceGroup"> group we are dealing with</param>
        /// <param name="sourceIndex"> Current tube index</param>
        /// <param name="refillVol"> Required volume to fill tube and would exceed dead volume (lowest result from previous three parameters)</param>
        /// <param name="type">ground type</param>
        /// <param name="errCode">error to report</param>
        /// <returns></returns>
        public ValData IncrementSourceTube_2(wfTaskBase task, Val_Vol_Data vva, wfDeckGroup sourceGroup, Int32 sourceIndex = -1, float refillVol = -1, eGroupType type = eGroupType.none, eVolErr_Codes errCode = default(eVolErr_Codes))
        {
            ValData result = new ValData();
            try
            {
                if (sourceIndex == -1) sourceIndex = vva.Source_CurrentTubeIndex;
                // A refill volume of -1 means refilling to the capacity of the rack's tube.
                if (refillVol == -1) refillVol = sourceGroup.CurrentRack.MaxTubeVolume;

                //Need a loop to avoid stack overflow exceptions
                while (true)
                {
                    sourceIndex++;
                    result.tubeIndex = sourceIndex;
                    
                    vva.Source_CurrentTubeIndex = sourceIndex;

                    // The index is already written back, so on exit it points one past the last
                    // real tube.
                    if (sourceIndex > vva.ObjCount - 1) 
                    {
                     break;
                    }
                    if (!vva.TubeData[sourceIndex].Overfilled)
                    {
                        result.tubeIndex = sourceIndex;
                        result.availableAspVolume = GetAvailableVolume(task, vva, sourceIndex, false, type).availableAspVolume;
                        if (result.availableAspVolume > 0)
                        {
                            if (vva.Source_Failed == true)
                            {
                                Add_ErrGroupMarker(task, vva, type, errCode);
                            }
                            return result;
                        }
                        if (sourceIndex == vva.ObjCount - 1)
                        {
                            break;
                        }
                    }
                }

                // Reaching this point means no real tube could supply the aspirate; from here on,
                // tubes are refilled or virtual tubes are added.
                Add_ErrGroupMarker(task, vva, type, errCode);

                if (!vva.Source_Failed)
                {
                    vva.Source_Failed = true;
                    // All three branches select a tube index. Only single-source tasks keep the
                    // index one past the end, and that index produces a virtual tube in the loop
                    // below.
                    if (task.SingleSource)
                    {
                        vva.Source_CurrentTubeIndex = sourceIndex;
                    }
                    else if (!task.MultiVolumeMode)
                    {
                        vva.Source_CurrentTubeIndex = vva.ObjCount - 1;
                    }
                    else
                    {
                        vva.Source_CurrentTubeIndex = vva.ObjCount - 1;
                    
                    }
                }

                // This loop has no upper bound. It ends only when a tube reports available volume
                // greater than 0, so it relies on virtual or refilled tubes eventually doing so.
                while (true)
                {

                    //Add a Virtual tube (not added to the error log)
                    if (vva.Source_CurrentTubeIndex >= vva.TubeData.Count)
                    {
                        TubeData td = new TubeData();
                        td.StartingTubeVolume = 0.0f;
                        td.SetTubeVolume = 0.0f;
                        td.InTubeVolume = 0.0f;
                        td.UsedTubeVolume = 0.0f;
                        td.Overfilled = false;
                        td.VirtualTube = true;
                        vva.TubeData.Insert(vva.Source_CurrentTubeIndex, td);
                    }           
                  
                    // A tube that has already been drawn from is refilled to refillVol, less what
                    // has been used and any untracked remainder of a real tube. The remainder is
                    // cleared so it is not subtracted twice.
                    if (vva.TubeData[vva.Source_CurrentTubeIndex].UsedTubeVolume>0.0f)
                    {
                        float usedVolume = 0.0f;
                        float unTracked = vva.TubeData[vva.Source_CurrentTubeIndex].UsedTubeVolume;
                        if (vva.Source_CurrentTubeIndex < sourceGroup.ObjectCount)
                        {
                            usedVolume = vva.TubeData[vva.Source_CurrentTubeIndex].UnTrackedVolume;
                            vva.TubeData[vva.Source_CurrentTubeIndex].UnTrackedVolume = 0.0f;
                        }    
                        //Must reduce in-tube volume by acount of volume of tube used on previous wf task groups otherwise the refill volume becomes negative because the in-tube volume has already been reduced for previous groups

                        vva.TubeData[vva.Source_CurrentTubeIndex].SetTubeVolume = refillVol;
                        vva.TubeData[vva.Source_CurrentTubeIndex].InTubeVolume = vva.TubeData[vva.Source_CurrentTubeIndex].SetTubeVolume - unTracked - usedVolume;

                    }       
                        //Check that the volume is not already overfilled
                        if (vva.TubeData[vva.Source_CurrentTubeIndex].Overfilled == false)
                        {
                            float actualAvailableVolume = 0.0f;

                            actualAvailableVolume = GetAvailableVolume(task, vva, vva.Source_CurrentTubeIndex, true, type).availableAspVolume;

                            if (actualAvailableVolume > 0)
                            {
                                result.availableAspVolume = actualAvailableVolume;
                                // The dispense room is the group's maximum fill volume less the
                                // tube's set volume.
                                result.availableDispVolume = sourceGroup.MaxFillVolume(-1) - vva.TubeData[vva.Source_CurrentTubeIndex].SetTubeVolume;
                                result.tubeIndex = vva.Source_CurrentTubeIndex;
                                return result;
                            }
                        }
                    //Get next source tube index
                    vva.Source_CurrentTubeIndex++;

                }
            }
            catch (Exception ex)
            {
                // Exceptions are only written to the console, so the caller receives the partly
                // filled result with its default values.
                Console.WriteLine(ex.StackTrace);
            }
           
            return result;
        }

        /// <summary>
        /// Check that the Tube capacity and dead volume are taken into account for all related asps and disps for this prime
        /// </summary>
        /// <param name="task"></param>
        /// <param name="dg"></param>
        /// <param name="vvd"></param>
        /// <param name="pv"></param>
        /// <param name="vol"></param>
        /// <param name="type"></param>
        /// <returns></returns>
        public bool CheckTubeCapacity(wfTaskBase task, wfDeckGroup dg, Val_Vol_Data vvd, PrimeVolumes pv, float vol, eGroupType type = eGroupType.priming)
        {
            // The prime, residual and requested volumes together must fit in one tube above the
            // dead volume. For example, a 1500 µL tube with a 100 µL dead volume fits at most 1400
            // µL.
            if ((dg.CurrentRack.MaxTubeVolume - task.AspDeadVolume) < (pv.TotalVolume + vol))
            {
                string breakDown = string.Format("{0} µL ", vol);
                string rvLn = "";
                if (pv.ResidualVolume > 0) { rvLn = string.Format("{0} µL Residual Volume", pv.ResidualVolume); }
                string pvLn = "";
                if (pv.PrimeVolume > 0) { pvLn = string.Format("{0} µL Prime volume)", pv.PrimeVolume); }

                if (rvLn != "" && pvLn != "") { breakDown += string.Format(" (plus {0} and {1})", rvLn, pvLn); }
                else if (rvLn != "") { breakDown += string.Format(" (plus {0}))", rvLn); }
                else if (pvLn != "") { breakDown += string.Format(" (plus {0}))", pvLn); }
                Add_ErrGroupMarker(task, vvd, type, eVolErr_Codes.InsufficientTubeCapacity, breakDown);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Dispense to all outputs (wash well)
        /// </summary>
        /// <param name="task"></param>
        /// <param name="dg"></param>
        /// <param name="dispVolume"></param>
        public void Do_SingleOutput_Dispense(wfTaskBase task, Val_Vol_Data vv, wfDeckGroup dg, float dispVolume, Int32 tubeIndex = -1, eGroupType type = eGroupType.none)
        {
            if (tubeIndex == -1)
            {
                if (vv.Output_CurrentTubeIndex < 0) vv.Output_CurrentTubeIndex = 0;
                tubeIndex = vv.Output_CurrentTubeIndex;
            }

            if (vv.TubeData[tubeIndex].InTubeVolume + dispVolume > dg.MaxFillVolume(-1))
            {
                //Error Max Fill Volume Exceeded
                Add_ErrGroupMarker(task, vv, type, eVolErr_Codes.MaximumTubeFillVolumeExceeded);
            }

            // The volume is added even after an overfill error, so later checks see the true,
            // excess level.
            vv.TubeData[tubeIndex].InTubeVolume += dispVolume;
            vv.TubeData[tubeIndex].DispensedVolume += dispVolume;

            // A successful dispense records a NoError source marker and clears Source_Failed, so a
            // later aspirate starts back on real tubes.
            Add_ErrGroupMarker(task, vv, eGroupType.SourceErr, eVolErr_Codes.NoError);    //no err

            vv.Source_Failed = false;
        }

        /// <summary>
        /// Method for dispensing to multiple tubes in the out tubes group
        /// </summary>
        /// <param name="task"></param>
        /// <param name="dg"></param>
        /// <param name="dispVol"></param>
        /// <returns></returns>
        public ValData Do_MultiOutput_Dispense(wfTaskBase task, Val_Vol_Data vv, wfDeckGroup dg, float dispVol, Int32 tubeIndex = -1, eGroupType type = eGroupType.none)
        {
            ValData result = new ValData();
            try
            {

                if (tubeIndex == -1)
                {
                    if (vv.Output_CurrentTubeIndex < 0) vv.Output_CurrentTubeIndex = 0;
                    tubeIndex = vv.Output_CurrentTubeIndex;
                }

                if (vv.Output_Failed == false && vv.TubeData[tubeIndex].VirtualTube == false)
                {
                    //Loop
                    while (true)
                    {
                        result.tubeIndex = tubeIndex;

                        // Running past the last tube flags the output as failed and returns
                        // without dispensing, leaving Output_CurrentTubeIndex on the last tube tried.
                        if (tubeIndex > (vv.TubeData.Count - 1))
                        {
                            vv.Output_Failed = true;
                            Add_ErrGroupMarker(task, vv, type, eVolErr_Codes.OutOfTubes);
                            return result;
                        }

                        //Have to ignore it if already overfilling
                        if (vv.TubeData[tubeIndex].VirtualTube == true)
                        {
                            if (vv.TubeData[tubeIndex].Overfilled == true) { }
                        }

                        vv.Output_CurrentTubeIndex = tubeIndex;

                        // This takes the first tube, from the current one onward, that can take
                        // the whole dispense; fuller tubes are skipped rather than part-filled.
                        if (vv.TubeData[tubeIndex].InTubeVolume + dispVol <= dg.MaxFillVolume(-1))
                        {
                            vv.TubeData[tubeIndex].InTubeVolume += dispVol;
                            vv.TubeData[tubeIndex].DispensedVolume += dispVol;

                            Add_ErrGroupMarker(task, vv, eGroupType.SourceErr, eVolErr_Codes.NoError);
                            vv.Source_Failed = false;
                            return result;
                        }
                        else
                        {
                            tubeIndex++;
                        }
                    }
                }
                else
                {
                    vv.Output_Failed = true;

                    Add_ErrGroupMarker(task, vv, type, eVolErr_Codes.OutOfTubes); 
                    
                    // Once the output has failed, the search moves along Source_CurrentTubeIndex
                    // rather than the output index.
                    vv.Source_CurrentTubeIndex++;

                    while (true)
                    {
                        // A virtual tube is inserted only once the index has moved past the
                        // last tube in the list.
                        if (vv.Source_CurrentTubeIndex >= vv.TubeData.Count)
                        {
                            //Add Virtual tube.
                            TubeData td = new TubeData();
                            td.StartingTubeVolume = 0.0f;
                            td.SetTubeVolume = 0;
                            td.Overfilled = false;
                            vv.TubeData.Insert(vv.Source_CurrentTubeIndex, td);
                            if (dg.MaxFillVolume(-1) - td.InTubeVolume <= dispVol)
                            {
                                Add_ErrGroupMarker(task, vv, type, eVolErr_Codes.MaximumTubeFillVolumeExceeded);
                                return result;
                            }

                        }

                        //Check that the volume is not already overfilled
                        if (vv.TubeData[vv.Source_CurrentTubeIndex].Overfilled == false)
                        {
                            float availableByRefill = dg.MaxFillVolume(-1) - vv.TubeData[vv.Source_CurrentTubeIndex].InTubeVolume;
                            // The check is strictly greater, so a tube that would end exactly at
                            // the maximum fill volume is passed over.
                            if (availableByRefill > dispVol)
                            {
                                result.availableAspVolume = vv.TubeData[vv.Source_CurrentTubeIndex].InTubeVolume - task.AspDeadVolume;
                                result.availableDispVolume = availableByRefill;
                                return result;
                            }
                        }
                        vv.Source_CurrentTubeIndex++;
                    }
                }
            }
            catch (Exception ex)
            { Console.WriteLine(ex.Message); Console.WriteLine(" "); Console.WriteLine(ex.Source); Console.WriteLine(" "); Console.WriteLine(ex.StackTrace); Console.WriteLine(" "); }
            return result;
        }

        /// <summary>
        /// Increment the output tube in output group
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vv"></param>
        /// <param name="tubeIndex"></param>
        public ValData IncrementOutputTube(wfTaskBase task, Val_Vol_Data vv, wfDeckGroup dg, Int32 tubeIndex = -1)
        {
            ValData result = new ValData();

            if (tubeIndex == -1)
            {
                if (vv.Output_CurrentTubeIndex < 0) { vv.Output_CurrentTubeIndex = 0; }
                tubeIndex = vv.Output_CurrentTubeIndex;
            }
            // A real next tube is used while the output has not failed; otherwise the method only
            // counts how many extra output tubes are needed.
            if (vv.Output_Failed == false && ((tubeIndex + 1) < dg.DeckObjects.Count))
            {
                //Passed tube still available
                result.tubeIndex = ++tubeIndex;
                // This advances the deck group's own index as well as the returned one, so the
                // shared deck state changes during validation.
                dg.CurrentObjIndex++;
                result.availableAspVolume = dg.AvailableInTubeVolume(tubeIndex);
            }
            else
            {
                
                if (vv.Output_Failed == false)
                {
                    vv.Output_Failed = true;
                }
                //Experiences virtual tube, just count how many extra bottles will be needed altogether
                vv.ExtraOutput_Tubes++;
                vv.ExtraOutput_TubeVolume = 0.0f;
            }
            return result;
        }

        /// <summary>
        /// Manage aspirate volume changes (to tube) to allow for overfilling and then source tube changes if required
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vv"></param>
        /// <param name="aspVolume"></param>
        /// <param name="tubeIndex"></param>
        /// <param name="groupType"></param>
        /// <returns></returns>
        public Boolean Manage_AspVolume(wfTaskBase task, Val_Vol_Data vv, float aspVolume, Int32 tubeIndex = -1, eGroupType groupType = eGroupType.none)
        {
            if (tubeIndex == -1)
            {
                if (vv.Source_CurrentTubeIndex < 0) { vv.Source_CurrentTubeIndex = 0; }
                tubeIndex = vv.Source_CurrentTubeIndex;
            }
            if (vv.Source_Failed == false)
            {
                // Real tubes lose volume and record it as used. After a failure, the aspirate is
                // added to the virtual tube instead, building up how much the extra tube must
                // hold.
                vv.TubeData[tubeIndex].InTubeVolume -= aspVolume;
                vv.TubeData[tubeIndex].UsedTubeVolume += aspVolume;
            }
            else
            {
                vv.TubeData[tubeIndex].InTubeVolume += aspVolume;
                vv.TubeData[tubeIndex].VirtualVolume += aspVolume;
            }
            vv.Source_CurrentTubeIndex = tubeIndex;
            // Always returns false; callers must not use the return value as a success flag.
            return false;
        }

        /// <summary>
        /// Manage dispense volume changes adding to output tube and raising errors if exceeding max volume
        /// </summary>
        /// <param name="task"></param>
        /// <param name="vv"></param>
        /// <param name="dg"></param>
        /// <param name="dispVolume"></param>
        /// <param name="canIncrementOutput"></param>
        /// <param name="Grouptype"></param>
        /// <returns></returns>
        public Boolean Manage_DispVolume(wfTaskBase task, Val_Vol_Data vv, wfDeckGroup dg, float dispVolume, Boolean canIncrementOutput, eGroupType Grouptype = eGroupType.none)
        {
            try
            {
                // Without incrementing, everything goes to one tube, such as the wash well;
                // otherwise the dispense spreads across the output tubes.
                if (canIncrementOutput == false) //Wash Well output
                {
                    Do_SingleOutput_Dispense(task, vv, dg, dispVolume, -1, Grouptype);
                }
                else
                {
                    Do_MultiOutput_Dispense(task, vv, dg, dispVolume, -1, Grouptype);
                }
            }
            catch
            {
                Console.WriteLine(" ");
            }
            return false;
        }

        /// <summary>
        /// Allow only one asp each if all zero
        /// </summary>
        /// <param name="task"></param>
        /// <param name="aspVols"></param>
        /// <returns></returns>
        public static Boolean DispenseVolumesCorrect(wfTaskBase task, float[] aspVols)
        {
            Boolean result = true;
            // The check is made only when zero volumes are allowed. An all-zero array is an error,
            // while a partly zero array is only a warning.
            if (task.ZeroVolumeAllowed && aspVols != null)
            {
                //Check there is at least one dispense volume
                Boolean found = false;
                String ZeroVolumeTubes = "";
                for (Int32 ao = 0; ao < aspVols.Count(); ao++)
                {
                    // Builds a list of 1-based tube numbers such as " 2, 4,". Each entry ends with
                    // a comma, which the count below relies on.
                    if (aspVols[ao] > 0) { found = true; } else { ZeroVolumeTubes = ZeroVolumeTubes + " " + (ao + 1).ToString() + ","; }
                }
                if (found)
                {
                    if (ZeroVolumeTubes.Length > 0)
                    {
                        // The split gives one more part than there are commas, so a count of 2
                        // means exactly one tube has zero volume and the singular wording is used.
                        int TubeCount = (ZeroVolumeTubes.Split(Convert.ToChar(","))).Count();
                        ZeroVolumeTubes = ZeroVolumeTubes.TrimEnd(Convert.ToChar(","));
                        if (TubeCount == 2) { task.Validate(String.Format("WARN:<point>The Dispense Volume has not been set for tube{0}.", ZeroVolumeTubes)); }
                        else { task.Validate(String.Format("WARN:<point>The following Dispense Volumes have not been set for tubes:{0}.", ZeroVolumeTubes)); }
                    }
                }
                else
                {
                    task.Validate(String.Format("ERROR:<point>Dispense Volumes have not been set."));
                    result = false;
                }
            }
            return result;
        }
        /// <summary>
        /// Add prime waste volume to the waste tube, checking for overfilling
        /// </summary>
        /// <param name="task"></param>
        /// <param name="wasteToTube"></param>
        /// <param name="wasteVolume"></param>
        /// <returns></returns>
        public static bool CheckWasteOverfilling(wfTaskBase task, Int32 wasteToTube, float wasteVolume)
        {
            //Check for overfilling and if so set next tube index.
            if (!primeFirstTo.ToUpper().Contains("WASTE STATION") && primeFirstTo.Contains(":"))
            {
                // The deck group index is read from the text after ':' in primeFirstTo, so a
                // non-numeric value there throws an exception.
                int dgPos = Convert.ToInt16(MyString.GetSplit(1, primeFirstTo, ":"));
                if (task.DeckGroups[dgPos].CurrentRack.IsType("TUBE", wasteToTube, true))
                {
                    // When the waste would overfill the tube, only the next tube is tried, and
                    // without checking its capacity. Running past the last tube fails the
                    // validation.
                    if ((task.DeckGroups[dgPos].DeckObjects[wasteToTube].InTubeVolume + wasteVolume) > task.DeckGroups[dgPos].MaxFillVolume(-1))
                    {
                        wasteToTube++;
                        if (wasteToTube > (task.DeckGroups[dgPos].ObjectCount - 1))
                        {
                            //Insufficient volume in wells
                            string errText = string.Format("<point>Insufficient volume for the prime waste in the tube(s) in {0}. \\par",
                                MyString.GetSplit(0, primeFirstTo, ":"));
                            task.Validate(errText);
                            return false;
                        }
                    }
                    {
                        // The waste is added to the deck object itself, so the fill level carries
                        // over to later prime checks in the same run.
                        task.DeckGroups[dgPos].DeckObjects[wasteToTube].InTubeVolume += wasteVolume;
                    }
                }
            }
            return true;
        }
        #endregion
    }
}
