/*
 * Validates the volumes for one reagent-dispensing pass against the shared validation data, before
 * any liquid is moved. ValidateVolumes picks the current reagent tube and output position and
 * handles reset requests. It then either splits an oversized aliquot into several tool-sized
 * segments or books one multi-dispense segment. Each segment goes to ValidateReagentAliquots,
 * which finds a source tube with enough volume and records prime, residual, aspirate and dispense
 * volumes. Output and source indices on the shared group records move forward as this happens, so
 * repeated calls walk through the output positions.
 */
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using System;
using PiercerPoints = System.Single;

namespace daltaRa
{
    public class VolumeValidation_Common : VolumeValidation_Base
    {
        /// <summary>
        /// Runs one validation pass from the current output position and returns SourceEmpty when
        /// no source or output is left or the last output has been reached. Callers loop on that
        /// result. Any exception is written to the console and turned into Failed.
        /// </summary>
        public TaskCompletion ValidateVolumes(wfTaskBase task, float[] aliquot_Volume, int requiredInputs, int requiredOutputs, float aspiratePos)
        {
            // Without a chosen addition source or an unskipped reagent group there is nothing to
            // aspirate, so the pass reports SourceEmpty at once.
            if ((task.AdditionSourceIndex <= -1) || task.UnSkippedGroupIndex(EnumGroupType.Reagent) <= -1)
            {
                return TaskCompletion.SourceEmpty;
            }
            TaskCompletion retVal = TaskCompletion.OK;
            bool washRequired = false;
            // The requiredOutputs argument is replaced here by the output group's validation
            // count, which sets how many aliquots are planned below.
            requiredOutputs = task.OutputDeckGroup.ValidationCount;

            ///FIND REAGENT DEAD VOLUME
            PiercerPoints pierceType = task.PiercerPos.Aspirate;
            // The aspirate dead volume is stored on the task so that later available-volume
            // calculations in ValidateReagentAliquots can use it.
            task.AspDeadVolume = TubeCommands.Instance.SetTubeDeadVolume(task.AdditionSource, pierceType, aspiratePos, CommandBase.CurrentNeedleLength("0000", true), false);
            VolumeValidation_Wash.Instance.Manage_WashVolume(task, task.AdditionSource, task.OutputDeckGroup, 0, "POST PICKUP");

            try
            {
                // Both records come from the shared VolValData, so index changes made here persist
                // across calls and are seen by the other validators.
                Val_Vol_Data reagentGrp = Add_Group(task, VolData.VolValData, task.AdditionSource, eGroupType.NotSet);
                Val_Vol_Data outputGrp = Add_Group(task, VolData.VolValData, task.OutputDeckGroup, eGroupType.NotSet);
                // A reset index of -2 means no reset is pending. Any larger value is copied into
                // the current index once and then cleared back to -2, so it is applied only on
                // this pass.
                if (reagentGrp.Source_CurrentTube_ResetIndex > -2)
                {
                    reagentGrp.Source_CurrentTubeIndex = reagentGrp.Source_CurrentTube_ResetIndex;
                    reagentGrp.Source_CurrentTube_ResetIndex = -2;
                }

                if (outputGrp.Output_CurrentTube_ResetIndex > -2)
                {
                    outputGrp.Output_CurrentTubeIndex = outputGrp.Output_CurrentTube_ResetIndex;
                    outputGrp.Output_CurrentTube_ResetIndex = -2;
                }

                // The output index is advanced before use, so a caller that resets it to -1 starts
                // at position 0. AllowSetNextObject is consumed so the same request does not
                // advance it twice.
                if (task.TaskType == EnumTaskType.Dispense || task.OutputDeckGroup.AllowSetNextObject)
                {
                    outputGrp.Output_CurrentTubeIndex += 1;
                    task.OutputDeckGroup.AllowSetNextObject = false;
                }

                // An index past the last validated output or source tube means the group is used
                // up, and the pass reports SourceEmpty.
                if (outputGrp.Output_CurrentTubeIndex > task.OutputDeckGroup.ValidationCount - 1)
                {
                    return TaskCompletion.SourceEmpty;
                }
                if (reagentGrp.Source_CurrentTubeIndex > task.AdditionSource.ValidationCount - 1)
                {
                    return TaskCompletion.SourceEmpty;
                }

                int reagentIterations = 0;
                // This is the starting source tube handed to ValidateReagentAliquots. That method
                // may move past it when the tube runs short.
                sourceTube = reagentGrp.Source_CurrentTubeIndex;
                int aliquots = 0;
                // A transfer fills one output per pass. Otherwise every output from the current
                // index to the end is a target, for example 8 outputs at index 2 gives 6 aliquots.
                if (task.TaskType == EnumTaskType.Transfer)
                {
                    aliquots = 1;
                }
                else
                {
                    aliquots = requiredOutputs - outputGrp.Output_CurrentTubeIndex;
                }

                int cyclesRemaining = aliquots;
                VolData iterationData = new VolData();
                float volume = aliquot_Volume[outputGrp.Output_CurrentTubeIndex];
                // An aliquot larger than the tool's capacity is split into full-capacity segments
                // plus a remainder. For example, 250 with a capacity of 100 gives Ceiling(2.5) = 3
                // iterations of 100, 100 and 50.
                if (volume > CommandBase.TaskTool.ToolClass.MaxVolume)
                {
                    reagentIterations = (int)Math.Ceiling(Convert.ToSingle(volume / CommandBase.TaskTool.ToolClass.MaxVolume));

                    float currentVolume = 0.0f;
                    if (reagentIterations == 0)
                    {
                        reagentIterations = 1;
                    }

                    // Each split segment goes to one output, so cyclesRemaining is 1. The value
                    // passed on as reagentIterations - i counts down to 0, so only the last
                    // segment advances the output index.
                    for (int i = 1; i <= reagentIterations; i++)
                    {
                        if (volume >= CommandBase.TaskTool.ToolClass.MaxVolume)
                        {
                            currentVolume = CommandBase.TaskTool.ToolClass.MaxVolume;
                            volume = volume - currentVolume;
                            cyclesRemaining = 1;
                        }
                        else
                        {
                            currentVolume = volume;
                            volume = volume - currentVolume;
                            cyclesRemaining = 1;
                        }

                        VolSegments.VolSegData aSeg = new VolSegments.VolSegData();
                        // The segment index (i - 1) is passed so that wash handling can tell the
                        // first segment from later ones. The wash result and the syringe refill
                        // state decide which prime volumes this segment needs.
                        washRequired = VolumeValidation_Wash.Instance.Manage_WashVolume(task, task.AdditionSource, task.OutputDeckGroup, (i - 1), "PRE ASPIRATION");
                        bool refillReq = PrimeCommands.Instance.SyringeIsRefilling(task.TaskFunction, task.OutputDeckGroup.CurrentObjIndex, i);
                        PrimeVolumes primeVols = VolumeValidation_Prime.Instance.GetPrimeVolumes(refillReq, washRequired);
                        // The reagent group must hold this segment plus its prime volumes, or the
                        // pass stops with SourceEmpty.
                        if (!CheckTubeCapacity(task, task.AdditionSource, reagentGrp, primeVols, currentVolume, eGroupType.Reagent))
                        {
                            return TaskCompletion.SourceEmpty;
                        }
                        bool lastIteration = false;
                        if (i == reagentIterations)
                        {
                            lastIteration = true;
                        }

                        aSeg.ResidualVol = primeVols.ResidualVolume;
                        aSeg.PrimeOptional = primeVols.PrimeOptional;
                        aSeg.PrimeVolume = primeVols.PrimeVolume;
                        aSeg.PrimeWaste = primeVols.PrimeWaste;
                        aSeg.AspirateVol = currentVolume;
                        // A split segment is marked as a fractional dispense that cannot be shared
                        // across outputs. The single-segment branch below sets the opposite flags.
                        aSeg.FractionDisp = true;
                        aSeg.CanMultiDisp = false;
                        VolSegments.VolSegList.Add(aSeg);

                        retVal = ValidateReagentAliquots(task, cyclesRemaining, task.AdditionSource, sourceTube, true, lastIteration, task.OutputDeckGroup, currentVolume, primeVols, (reagentIterations - i), eGroupType.Reagent);
                        if (retVal != TaskCompletion.OK)
                        {
                            return retVal;
                        }

                    }
                    // The task's current object moves forward once after all segments for this
                    // output have been booked.
                    task.OutputDeckGroup.CurrentObjIndex += 1;
                }
                else
                {
                    // The aliquot fits in the tool, so one segment is booked for the whole volume
                    // array. A cyclesRemaining of -1 tells ValidateReagentAliquots to dispense one
                    // aliquot per output for as many as fit.
                    VolSegments.VolSegData aSeg = new VolSegments.VolSegData();
                    washRequired = VolumeValidation_Wash.Instance.Manage_WashVolume(task, task.AdditionSource, task.OutputDeckGroup, 0, "PRE ASPIRATION");
                    bool refillReq = PrimeCommands.Instance.SyringeIsRefilling(task.TaskFunction, task.OutputDeckGroup.CurrentObjIndex, reagentIterations);
                    PrimeVolumes primeVols = VolumeValidation_Prime.Instance.GetPrimeVolumes(refillReq, washRequired);

                    if (!CheckTubeCapacity(task, task.AdditionSource, reagentGrp, primeVols, aliquot_Volume[outputGrp.Output_CurrentTubeIndex], eGroupType.Reagent))
                    {
                        return TaskCompletion.SourceEmpty;
                    }

                    aSeg.ResidualVol = primeVols.ResidualVolume;
                    aSeg.PrimeOptional = primeVols.PrimeOptional;
                    aSeg.PrimeVolume = primeVols.PrimeVolume;
                    aSeg.PrimeWaste = primeVols.PrimeWaste;
                    aSeg.AspirateVol = aliquot_Volume[outputGrp.Output_CurrentTubeIndex];
                    aSeg.FractionDisp = false;
                    aSeg.CanMultiDisp = true;
                    VolSegments.VolSegList.Add(aSeg);

                    retVal = ValidateReagentAliquots(task, cyclesRemaining, task.AdditionSource, sourceTube, true, true, task.OutputDeckGroup, aliquot_Volume, primeVols, -1, eGroupType.Reagent);

                }

                // Once the output index reaches the last validated output, SourceEmpty is returned
                // even though this pass succeeded, which tells looping callers to stop.
                if (outputGrp.Output_CurrentTubeIndex >= task.OutputDeckGroup.ValidationCount - 1)
                {
                    retVal = TaskCompletion.SourceEmpty;
                }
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
        /// Convenience overload for a single volume: it wraps the value in a one-element array.
        /// With cyclesRemaining above -1, the array overload then reads only element 0.
        /// </summary>
        public TaskCompletion ValidateReagentAliquots(wfTaskBase task, int targetAliquots, wfDeckGroup sourceGroup, int sourceTube, bool canIncrementSource, bool canIncrementOutput,
                                                      wfDeckGroup dispenseToGroup, float reagentVolume, PrimeVolumes pv, int cyclesRemaining =-1, 
                                                      eGroupType type = eGroupType.NotSet)
        {
            float[] aliquotVolume = new float[1];
            aliquotVolume[0] = reagentVolume;
            return ValidateReagentAliquots(task, targetAliquots, sourceGroup, sourceTube, canIncrementSource, canIncrementOutput,
                                                      dispenseToGroup, aliquotVolume, pv, cyclesRemaining, type);
        }


        /// <summary>
        /// Returns OK on success. It returns Failed after an exception, or when no aliquot fits
        /// and the source cannot be advanced.
        /// </summary>
        public TaskCompletion ValidateReagentAliquots(wfTaskBase task, int targetAliquots, wfDeckGroup sourceGroup, int sourceTube, bool canIncrementSource, bool canIncrementOutput,
                                     wfDeckGroup dispenseToGroup, float[] reagentVolume, PrimeVolumes pv, int cyclesRemaining = -1, eGroupType type = eGroupType.NotSet)
        {
            // The method finds a source tube that can supply at least one aliquot and books the
            // prime, residual and reagent aspirations from it. It then books the dispenses into
            // the output group, moving the output index forward as allowed.
            try
            {
                Val_Vol_Data reagentGrp = null;
                Val_Vol_Data outputGrp = null;


                reagentGrp = Add_Group(task, VolData.VolValData, sourceGroup, eGroupType.Reagent);
                outputGrp = Add_Group(task, VolData.VolValData, dispenseToGroup, eGroupType.DestEntrant);
                
                // A sourceTube of -1 means use the reagent group's current tube. Any other
                // negative value is clamped to the first tube.
                if (sourceTube == -1)
                {
                    sourceTube = reagentGrp.Source_CurrentTubeIndex;
                }
                if (sourceTube < 0)
                {
                    sourceTube = 0;
                }

                VolData maxAliquotData = new VolData();
                float primeToVolume = 0.0F;
                primeToVolume = reagentGrp.RefillVolume;
                float asp_deadVol = task.AspDeadVolume;
                
                // A reagent group already marked as failed gets an error marker, and the method
                // returns OK without booking any volume.
                if (reagentGrp.Output_Failed)
                {
                    Add_ErrGroupMarker(task, reagentGrp, type, eVolErr_Codes.Reagent_FillError, "");
                    return TaskCompletion.OK;
                }

                VolData reTrickleData = new VolData();
                // The tool-capacity limit on the aliquot count is worked out once. The loop then
                // passes it on as the cap for the volume-based count.
                reTrickleData = TubeCommands.Instance.MaxToolAliquots(CommandBase.TaskTool.ToolClass.MaxVolume, reagentVolume, reagentGrp.Source_CurrentTubeIndex, dispenseToGroup, targetAliquots, cyclesRemaining);

                var sourceAvailVol = 0.0f;
                // The loop checks how many aliquots the current tube's available volume covers. If
                // none fit and advancing is allowed, it moves to the next tube given by
                // IncrementSourceTube_2 and checks again. It leaves only when at least one aliquot
                // fits.
                while (true)
                {
                    sourceAvailVol = GetAvailableVolume(task, reagentGrp, sourceTube, true, eGroupType.Reagent).availableAspVolume;

                    maxAliquotData = TubeCommands.Instance.MaxAliquots(sourceAvailVol, reagentVolume, outputGrp.Output_CurrentTubeIndex,
                        pv,dispenseToGroup, false, reTrickleData.aliquots, cyclesRemaining);

                    reagentGrp.Source_CurrentTubeIndex = sourceTube;
                    if(reagentGrp.Source_Failed)
                    {
                        Add_ErrGroupMarker(task, reagentGrp, type, eVolErr_Codes.Reagent_FillError, "");
                    }

                    if (maxAliquotData.aliquots != 0)
                    {
                        break;
                    }
                    if (canIncrementSource)
                    {
                        ValData valData = IncrementSourceTube_2(task, reagentGrp, sourceGroup, sourceTube, primeToVolume, type, eVolErr_Codes.Reagent_FillError);

                        sourceAvailVol = valData.availableAspVolume;
                        sourceTube = valData.tubeIndex;
                        reagentGrp.Source_CurrentTubeIndex = sourceTube;
                    }
                    
                }

                if (maxAliquotData.aliquots > 0)
                {
                    // Prime waste is aspirated from the source and dispensed to the prime target.
                    // It is also added to the output record's residual volume, so the output
                    // bookkeeping includes it.
                    if (pv.PrimeWaste > 0)
                    {
                        VolumeValidation_Prime.Instance.Manage_PrimeAspirate(task, sourceGroup, pv, -1);
                        VolumeValidation_Prime.Instance.Manage_PrimeDispense(task, CommandBase.PrimeTo_DeckGroup, pv);
                        outputGrp.ResidualVolume += pv.PrimeWaste;
                    }
                    if (pv.ResidualVolume > 0)
                    {
                        // Residual volume is booked as LEAVEINTUBE, so it is aspirated but not
                        // dispensed.
                        Manage_AspVolume(task, reagentGrp, pv.ResidualVolume, -1, eGroupType.LEAVEINTUBE);
                        outputGrp.ResidualVolume += pv.ResidualVolume;

                    }

                    // A single aspiration covers every aliquot that fits, using the total volume
                    // worked out by MaxAliquots.
                    Manage_AspVolume(task, reagentGrp, maxAliquotData.totalVolume_Aliquots, -1, eGroupType.Reagent);

                    if (outputGrp.Output_CurrentTubeIndex < 0)
                    {
                        outputGrp.Output_CurrentTubeIndex = 0;
                    }
                    // In a split-segment call (cyclesRemaining 0 or more), one segment is
                    // dispensed into the current output. The output moves forward only on the
                    // final segment (cyclesRemaining 0), and only when canIncrementOutput is set.
                    if (cyclesRemaining > -1)
                    {
                        Manage_DispVolume(task, outputGrp, dispenseToGroup, reagentVolume[0], false, eGroupType.DestEntrant);
                        if (cyclesRemaining == 0)
                        {
                            if (canIncrementOutput)
                            {
                                outputGrp.Output_CurrentTubeIndex++;
                            }
                        }
                    }
                    else
                    {
                        // Each aliquot is dispensed with the volume for its own output position.
                        // The index moves forward between aliquots but not after the last one,
                        // because the next ValidateVolumes pass does that step itself.
                        for (int aliquot = 0; aliquot < maxAliquotData.aliquots; aliquot++)
                        {
                            Manage_DispVolume(task, outputGrp, dispenseToGroup, reagentVolume[outputGrp.Output_CurrentTubeIndex], false, eGroupType.DestEntrant);
                            if (canIncrementOutput)
                            {
                                if ((aliquot + 1) < maxAliquotData.aliquots)
                                {
                                    outputGrp.Output_CurrentTubeIndex++;
                                }
                            }
                        }
                    }
                    
                }
                else
                {
                    return TaskCompletion.Failed;
                }
                return TaskCompletion.OK;
            }
            catch (Exception ex)
            {
                System.Console.WriteLine(ex.Message);
                System.Console.WriteLine(" ");
                System.Console.WriteLine(ex.Source);
                System.Console.WriteLine(" ");
                System.Console.WriteLine(ex.StackTrace);
                System.Console.WriteLine(" ");
            }
            return TaskCompletion.Failed;
        }

    }
}
