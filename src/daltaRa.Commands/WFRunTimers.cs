/*
 * Tracks, for the workflow task at CommandBase.TaskIndexInWorkflow, how its run time splits
 * between sampling, priming, washing and tool changes, using four timers and counters held in
 * Common.RunTime.TimerData. Starting any one phase timer stops the other three, so phases do not
 * overlap in the totals. Stopping prime, wash or tool change bumps that phase's count and resumes
 * the sample timer only if the SampleTimerOn flag says sampling was in progress. Each stop path
 * then calls CalculateSampleTime, which turns elapsed times and counts into per-sample seconds and
 * the combined Calc_SecPerSample.
 */
using TelroLix.Core;
using daltaRa.Database;
using daltaRa.Common;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    // Class to update the sample time as per daltaRa.
    public class WFRunTimers
    {
        public static void SetSampleTimerON(bool status)
        {            
            
            // Timing is kept only in daltaRa mode, outside crash recovery, and while a workflow task
            // is selected; otherwise every call here does nothing.
            if (CommandBase.ProcessMode != EnumProcessMode.daltaRa || Common.Mode.CrashRecovery || CommandBase.TaskIndexInWorkflow < 0)
                return;

            if (status)
            {
                // Start sample timer.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Start();
                // The other three timers are stopped so that time spent from here is charged to
                // sampling alone.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].PrimeTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].WashTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ToolChangeTimer.Stop();
                // The flag, not the timer's own state, is what the prime, wash and tool-change
                // stop paths read to decide whether to resume sampling.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimerOn = status;                
            }
            else
            {
                // Stop sample timer.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Stop();
                // Clearing the flag keeps later prime, wash or tool-change stops from restarting
                // the sample timer.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimerOn = status;                

                // Calculate how much we spent on each sample so far.
                CalculateSampleTime();
            }
        }


        /// <summary>
        /// Refreshes the averages mid-sample by stopping the sample timer, recalculating and
        /// restarting it; it leaves the timer running and the flag true whatever their state before
        /// the call.
        /// </summary>
        public static void UpdateSetSampleTime()
        {

            if (CommandBase.ProcessMode != EnumProcessMode.daltaRa || Common.Mode.CrashRecovery || CommandBase.TaskIndexInWorkflow < 0)
                return;
            
            // First stop it. 
            Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Stop();
            Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimerOn = false;

            // Update data.
            CalculateSampleTime();

            // Start it back.
            Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Start();
            Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimerOn = true;            
        }


        /// <summary>
        /// Same pattern as the wash and prime methods, but the per-sample tool-change figure is set
        /// here rather than in CalculateSampleTime.
        /// </summary>
        public static void SetToolChangeTimerON(bool status)
        {
            
            if (CommandBase.ProcessMode != EnumProcessMode.daltaRa || Common.Mode.CrashRecovery || CommandBase.TaskIndexInWorkflow < 0)
                return;

            if (status)
            {
                // Start ToolChange timer.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].PrimeTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].WashTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ToolChangeTimer.Start();
            }
            else
            {
                // Stop tool change timer.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ToolChangeTimer.Stop();
                // This count is kept but does not enter the per-sample tool-change figure, which
                // divides by ValidationCount instead.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].NoOfToolChanges++;

                // The sample timer was stopped when the tool change began, so it is restarted only
                // if sampling was in progress.
                if (Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimerOn)
                    Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Start();

                // Example: 30 s of tool-change time with ValidationCount 10 gives 3 s per sample;
                // with ValidationCount 0 the previous value is kept.
                if (Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ValidationCount > 0)
                    Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ToolChangeTimePerSample = (float)Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ToolChangeTimer.Elapsed.TotalSeconds / Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ValidationCount;

                // Recalculates so the new tool-change figure is included in Calc_SecPerSample.
                CalculateSampleTime();
            }
        }


        public static void SetWashTimerON(bool status)
        {

            if (CommandBase.ProcessMode != EnumProcessMode.daltaRa || Common.Mode.CrashRecovery || CommandBase.TaskIndexInWorkflow < 0)
                return;

            if (status)
            {
                // Start.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].PrimeTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ToolChangeTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].WashTimer.Start();
            }
            else
            {
                // Stop.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].WashTimer.Stop();
                // NoOfWashesDone is the divisor for average time per wash in CalculateSampleTime,
                // so it must be counted before that call.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].NoOfWashesDone++;

                if (Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimerOn)
                    Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Start();

                CalculateSampleTime();
            }
        }

        
        public static void SetPrimeTimerON(bool status)
        {

            if (CommandBase.ProcessMode != EnumProcessMode.daltaRa || Common.Mode.CrashRecovery || CommandBase.TaskIndexInWorkflow < 0)
                return;

            if (status)
            {
                // Start.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].PrimeTimer.Start();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ToolChangeTimer.Stop();
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].WashTimer.Stop();
            }
            else
            {
                // Stop.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].PrimeTimer.Stop();
                // NoOfPrimesDone is the divisor for average time per prime in CalculateSampleTime.
                Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].NoOfPrimesDone++;

                if (Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimerOn)
                    Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].SampleTimer.Start();

                CalculateSampleTime();
            }
        }

        /// <summary>
        /// Completed is the divisor for SecPerSample; this only adds to it (1 by default) and does
        /// not recalculate.
        /// </summary>
        public static void AddCompleted(int addValue = 1)
        {

            if (CommandBase.ProcessMode != EnumProcessMode.daltaRa || Common.Mode.CrashRecovery || CommandBase.TaskIndexInWorkflow < 0)
                return;
            Common.RunTime.TimerData[CommandBase.TaskIndexInWorkflow].Completed += addValue;
        }

        /// <summary>
        /// Recomputes the per-sample figures for one TimerData entry; a figure whose divisor counts
        /// are zero keeps its previous value.
        /// </summary>
        public static void CalculateSampleTime(int index = -1)
        {
            // Any exception, such as an index outside TimerData, is swallowed, leaving the figures
            // as they were.
            try
            {
                // The guard tests the current task index even when an explicit index is passed.
                if (CommandBase.ProcessMode != EnumProcessMode.daltaRa || Common.Mode.CrashRecovery || CommandBase.TaskIndexInWorkflow < 0)
                    return;

                // -1 means the current task; every call in this class passes no argument.
                if (index == -1)
                    index = CommandBase.TaskIndexInWorkflow;
            
                // Wash time per sample.
                if (Common.RunTime.TimerData[index].NoOfWashesDone > 0 && Common.RunTime.TimerData[index].ValidationCount > 0)
                {
                    // Average time per wash is scaled by the required washes and spread over
                    // ValidationCount; e.g. 60 s over 3 washes, 4 required, 10 validations gives
                    // 60/3*4/10 = 8 s.
                    Common.RunTime.TimerData[index].WashTimePerSample = (float)Common.RunTime.TimerData[index].WashTimer.Elapsed.TotalSeconds / Common.RunTime.TimerData[index].NoOfWashesDone * Common.RunTime.TimerData[index].NoOfWashesRequired / Common.RunTime.TimerData[index].ValidationCount;
                }

                // Prime time per sample.
                if (Common.RunTime.TimerData[index].NoOfPrimesDone > 0 && Common.RunTime.TimerData[index].ValidationCount > 0)
                {
                    // Same as the wash figure: e.g. 20 s over 2 primes, 3 required, 5 validations
                    // gives 20/2*3/5 = 6 s.
                    Common.RunTime.TimerData[index].PrimeTimePerSample = (float)Common.RunTime.TimerData[index].PrimeTimer.Elapsed.TotalSeconds / Common.RunTime.TimerData[index].NoOfPrimesDone * Common.RunTime.TimerData[index].NoOfPrimesRequired / Common.RunTime.TimerData[index].ValidationCount;
                }

                // Sample time.
                if (Common.RunTime.TimerData[index].Completed > 0)
                {
                    // E.g. 120 s of sampling over 40 completed gives 3 s; the total that follows
                    // adds this to the tool-change, wash and prime figures.
                    Common.RunTime.TimerData[index].SecPerSample = (float)Common.RunTime.TimerData[index].SampleTimer.Elapsed.TotalSeconds / Common.RunTime.TimerData[index].Completed;
                }

                // Total calculated as per above        
                Common.RunTime.TimerData[index].Calc_SecPerSample = Common.RunTime.TimerData[index].SecPerSample + Common.RunTime.TimerData[index].ToolChangeTimePerSample + Common.RunTime.TimerData[index].WashTimePerSample + Common.RunTime.TimerData[index].PrimeTimePerSample;
            }
            catch
            {
            }
        }

        // Reset when a new routine is started.
        public static void ResetForNextWorkflowRun()
        {
            // All clearing is done by RunTime.Reset; no timer or count is touched directly here.
            daltaRa.Common.RunTime.Reset();
        }
    }
}
