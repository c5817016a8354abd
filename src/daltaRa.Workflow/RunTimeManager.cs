/*
 * Keeps run timing for a workflow and builds its per-task time estimates. Set_RunTimeData walks
 * every task of every task group in order and appends one TaskData per task to the shared
 * TimerData collection, clearing it first. Each entry's Calc_SecPerSample adds wash, prime and
 * tool-change time, spread over the task's sample count, to the base seconds per sample.
 * GetTaskQty, GetNoOfToolChanges, CalcNoOfAutoWashes and CalcNoOfAutoPrimes read the workflow's
 * deck groups and task order to supply those counts. StartTime and EndTime are set separately, and
 * setting EndTime derives RunSeconds from whatever StartTime holds at that moment.
 */
using System;
using System.Linq;
using daltaRa.Tasks.Common;
using daltaRa.Common;
using static daltaRa.Common.RunTime;
using TaskData = daltaRa.Common.RunTime.TaskData;
using daltaRa.Sampler;
using System.Diagnostics;
using daltaRa.Accessories;
namespace daltaRa.Workflow
{
    public class RunTimeManager
    {
        /// <summary>
        /// Holds the entry being built in Set_RunTimeData. Each task gets a fresh TaskData before
        /// it is filled and added.
        /// </summary>
        private static TaskData data;
        private static DateTime m_startTime;
        /// <summary>
        /// RunTimeSpan and RunSeconds are recomputed only in the EndTime setter.
        /// </summary>
        private static TimeSpan RunTimeSpan;
        public static  float RunSeconds;
        private static DateTime m_endTime;

        public static DateTime StartTime
        {
            get { return RunTimeManager.m_startTime; }
            set { RunTimeManager.m_startTime = value; }
        }
        
        public static DateTime EndTime
        {
            get { return RunTimeManager.m_endTime; }
            // StartTime must already be set. For example, a start of 10:00:00 and an end of
            // 10:01:30 give a 90-second span and RunSeconds = 90.0. Changing StartTime afterwards
            // does not update RunSeconds until EndTime is set again.
            set { RunTimeManager.m_endTime = value;
                  RunTimeSpan = (m_endTime - m_startTime);
                  RunSeconds = (float)RunTimeSpan.TotalSeconds; 
                }
        }
                  
       /// <summary>
       /// Rebuilds the timing table from scratch. Entries are added in task-group order, then in
       /// task order within each group, so TimerData ends with one entry per task.
       /// </summary>
       public static void Set_RunTimeData(wfWorkflow m_workflow)
        {
            int j = -1;
            // Clearing first keeps entries from an earlier call out of the table.
            if (TimerData.Count > 0)
            {
                TimerData.Clear();
            }
            foreach (wfTaskGroup group in m_workflow.TaskGroups)
            {
                foreach (wfTaskBase base2 in group.Tasks)
                {
                    j++;
                    data = new TaskData();

                    // An end task gets zero wash, prime and tool-change figures and a
                    // ValidationCount of 1, so its Calc_SecPerSample is just its SecPerSample.
                    if (base2.ToolType == ToolData.EnumToolType.EndTask)
                    {
                        data.EpilogTime = 0;
                        data.PrologTime = 0;
                        data.TaskName = base2.Name;
                        data.GroupNo = base2.GroupNo;
                        data.TaskNo = base2.TaskNo;
                        data.ValidationCount = 1;
                        data.NoOfPrimesRequired = 0;
                        data.NoOfWashesRequired = 0;
                        data.NoOfWashesDone = 0;
                        data.WashTimePerSample = 0f;
                        data.NoOfPrimesDone = 0;
                        data.PrimeTime = 0f;

                        data.PrimeTimePerSample = 0f;
                        data.NoOfPrimesRequired = 0;
                        data.NoOfToolChanges = 0;
                        data.ToolChangeTime = 0f;

                        data.ToolChangeTimePerSample = 0f;
                        data.SecPerSample = base2.SecPerSample;
                        data.ValidationCount = 1;
                        data.Completed = 0;
                    }
                    else
                    {
                        data.TaskName = base2.Name;
                        data.GroupNo = base2.GroupNo;
                        data.TaskNo = base2.TaskNo;
                        // GetTaskQty can return 0. The per-sample figures below then stay at zero.
                        data.ValidationCount = GetTaskQty(base2, m_workflow); //get size how many trays being passed in
                        data.SecPerSample = base2.SecPerSample;
                        
                        data.ToolChangeTime = base2.ToolChangeTime;
                        // This gives the per-sample share of tool-change time. For example, a
                        // ToolChangeTime of 24 s, one change and a ValidationCount of 8 give 3 s
                        // per sample. No change, or no samples, leaves the share at 0.
                        data.NoOfToolChanges = GetNoOfToolChanges(base2, m_workflow);
                        data.ToolChangeTimePerSample = 0f;
                        if ((data.ToolChangeTime * data.NoOfToolChanges) > 0f && data.ValidationCount > 0)
                        {
                            data.ToolChangeTimePerSample = data.ToolChangeTime * data.NoOfToolChanges /data.ValidationCount ;
                        }

                        data.NoOfWashesDone = 0;
                        data.WashTime = base2.WashTime;
                        data.WashTimePerSample = 0f;
                        // Wash time is counted only when the task has WASH_BETWEEN_SAMPLES and
                        // both WASH_QTY and TOTAL_WASH_TIME are positive.
                        if(base2.Variables.Contains(EnumVarName.WASH_BETWEEN_SAMPLES))
                        {
                            if((base2.Variables[EnumVarName.WASH_QTY].IntegerValue > 0) &&
                                (base2.Variables[EnumVarName.TOTAL_WASH_TIME].SingleValue > 0f))
                            {
                                // AUTO asks CalcNoOfAutoWashes for the count. ALWAYS washes once
                                // per sample, AFTER PICKUP once for the whole task, and NEVER not
                                // at all.
                                switch(base2.Variables[EnumVarName.WASH_BETWEEN_SAMPLES].Value)
                                {
                                    case "AUTO": //calculate number of washes
                                        data.NoOfWashesRequired = CalcNoOfAutoWashes(base2, m_workflow);
                                        break;

                                    case "ALWAYS":
                                        if (base2.Variables[EnumVarName.WASH_QTY].IntegerValue > 0)
                                        {
                                            data.NoOfWashesRequired = data.ValidationCount;
                                        }
                                        break;

                                    case "AFTER PICKUP":
                                        data.NoOfWashesRequired = 1;
                                        break;

                                    case "NEVER":
                                        data.NoOfWashesRequired = 0;
                                        break;
                                }
                                // For example, AFTER PICKUP with a WashTime of 10 and a
                                // ValidationCount of 5 gives 10 * 1 / 5 = 2 s per sample. Under
                                // ALWAYS the washes equal the samples, so the share equals
                                // WashTime.
                                if (data.NoOfWashesRequired > 0 && data.ValidationCount > 0)
                                {
                                    data.WashTimePerSample = (data.WashTime * data.NoOfWashesRequired) / data.ValidationCount;
                                }
                            }
                        }

                        data.NoOfPrimesDone = 0;
                        data.PrimeTime = base2.PrimeTime;
                        data.PrimeTimePerSample = 0f;
                        // Prime time is counted only when LIQUID_PRIME_VOLUME is present and both
                        // PRIME_QTY and TOTAL_PRIME_TIME are positive. The modes follow the wash
                        // rules, except that AFTER PICKUP is absent.
                        if (base2.Variables.Contains(EnumVarName.LIQUID_PRIME_VOLUME) && base2.Variables[EnumVarName.PRIME_QTY].IntegerValue > 0 &&
                            (base2.Variables[EnumVarName.TOTAL_PRIME_TIME].SingleValue > 0f))
                        {
                            switch (base2.Variables[EnumVarName.LIQUID_PRIME_VOLUME].Value)
                            {
                                case "AUTO": //calculate number of primes
                                    data.NoOfPrimesRequired = CalcNoOfAutoPrimes(base2, m_workflow);
                                    break;

                                case "ALWAYS":
                                    data.NoOfPrimesRequired = data.ValidationCount;
                                    break;

                                case "NEVER":
                                    data.NoOfPrimesRequired = 0;
                                    break;
                            }
                            // Prime time is spread the same way as wash time. For example, a
                            // PrimeTime of 6 under ALWAYS with 12 samples gives 6 * 12 / 12 = 6 s
                            // per sample.
                            if (data.NoOfPrimesRequired > 0 && data.ValidationCount > 0)
                            {
                                data.PrimeTimePerSample = (data.PrimeTime * data.NoOfPrimesRequired) / data.ValidationCount;
                            }
                        }
                    }
                    // This adds the tool change time spread per sample, ToolChangeTimePerSample.
                    // For example, 5 + 12 + 0 + 3 = 20 s.
                    data.Calc_SecPerSample = data.SecPerSample + data.WashTimePerSample + data.PrimeTimePerSample
                                                 + data.ToolChangeTimePerSample;
                    
                    // Every entry starts with Completed at 0 and with fresh, unstarted stopwatches
                    // for elapsed, per-sample, tool-change, wash and prime timing.
                    data.Completed = 0;
                    data.ElapsedTimer = new Stopwatch();
                    data.SampleTimer = new Stopwatch();
                    data.ToolChangeTimer = new Stopwatch();
                    data.WashTimer = new Stopwatch();
                    data.PrimeTimer = new Stopwatch();
                    TimerData.Add(data);
                }
            }
        }

        //Calculate wether has to change
        private static int GetNoOfToolChanges(wfTaskBase task, wfWorkflow wf)
        {
            // Walks all tasks in workflow order, with taskChk holding the task just before the
            // current one. That previous task carries across group boundaries. The target task
            // counts one change when it is task 0 of group 0, has no predecessor, or uses a
            // different ToolSerialNo from its predecessor. It counts zero when the serial number
            // matches, and a task that is not found returns 0.
            wfTaskBase taskChk = null;
            foreach (wfTaskGroup group in wf.TaskGroups)
            {
                foreach (wfTaskBase base2 in group.Tasks)
                {
                    if (base2.GroupNo == task.GroupNo && base2.TaskNo == task.TaskNo)
                    {
                        //if first task
                        if (base2.GroupNo == 0 && base2.TaskNo == 0)
                        {
                            return 1;
                        }
                        if (taskChk == null || base2.ToolSerialNo != taskChk.ToolSerialNo)
                        {
                            return 1;
                        }
                        if (base2.ToolSerialNo == taskChk.ToolSerialNo)
                        {
                            return 0;
                        }
                    }
                    taskChk = base2;
                }
            }
            return 0;
        }
        //Calculate qty
        private static int GetTaskQty(wfTaskBase task, wfWorkflow wf)
        {
            // Returns the ValidationCount of the first linked deck group, checked as input, then
            // output, then aux, whose index is above 0 and whose count is positive. Index 0 is
            // never consulted, and 0 comes back when no group qualifies. For example, an input
            // index of 0 and an output index of 3 with a count of 96 give 96.
            if((task.InputGroupIndex > 0) && (wf.DeckGroups[task.InputGroupIndex].ValidationCount > 0))
            {
                return wf.DeckGroups[task.InputGroupIndex].ValidationCount;
            }
            if ((task.OutputGroupIndex > 0) && (wf.DeckGroups[task.OutputGroupIndex].ValidationCount > 0))
            {
                return wf.DeckGroups[task.OutputGroupIndex].ValidationCount;
            }
            if ((task.AuxGroupIndex > 0) && (wf.DeckGroups[task.AuxGroupIndex].ValidationCount > 0))
            {
                return wf.DeckGroups[task.AuxGroupIndex].ValidationCount;
            }
            return 0;
        }
        //calculate number of wash
        /// <summary>
        /// This will not handle expists
        /// </summary>
        private static int CalcNoOfAutoWashes(wfTaskBase task, wfWorkflow wf)
        {
            // The deck group and its kind come from the side named by WashGroup. Any other
            // WashGroup leaves group null and gives 0 washes. The group itself is used only for
            // that null check.
            wfDeckGroup group = null;
            EnumGroupIs eisGroup = EnumGroupIs.IsSample;
            if (task.WashGroup == EnumGroupType.IsInput)
            {
                group = wf.DeckGroups[task.InputGroupIndex];
                eisGroup = task.InputIsType;
            }
            else if (task.WashGroup == EnumGroupType.IsAux)
            {
                group = wf.DeckGroups[task.AuxGroupIndex];
                eisGroup = task.AuxIsType;
            }
            else if (task.WashGroup == EnumGroupType.IsOutput)
            {
                group = wf.DeckGroups[task.OutputGroupIndex];
                eisGroup = task.OutputIsType;
            }
            if (group == null)
            {
                return 0;
            }
            switch (eisGroup)
            {
                // A sample group washes once per sample, and a reagent group once in total.
                case EnumGroupIs.IsSample:
                    return GetTaskQty(task, wf);
                    
                case EnumGroupIs.IsReagent:
                    return 1;
                    


                // For a tip group, a SAMPLE_SELECT_TYPE of -1000 gives no washes and any other
                // value gives one wash per sample. If the variable is missing, there are no
                // washes.
                case EnumGroupIs.IsTip:
                    if (task.Variables.Contains(EnumVarName.SAMPLE_SELECT_TYPE))
                    {
                        if (task.Variables[EnumVarName.SAMPLE_SELECT_TYPE].SingleValue == -1000f)//all
                        {
                            return 0;
                        }
                        return GetTaskQty(task, wf);
                    }
                    return 0;
                    

            }
            return 0;
        }
            //calculate number of prime
        private static int CalcNoOfAutoPrimes(wfTaskBase task, wfWorkflow wf)
        {
            // Chooses the deck group by WashGroup exactly as CalcNoOfAutoWashes does. The counts
            // then match that method, except that a tip group always needs no prime.
            wfDeckGroup group = null;
            EnumGroupIs eisGroup = EnumGroupIs.IsSample;
            if (task.WashGroup == EnumGroupType.IsInput)
            {
                group = wf.DeckGroups[task.InputGroupIndex];
                eisGroup = task.InputIsType;
            }
            else if (task.WashGroup == EnumGroupType.IsAux)
            {
                group = wf.DeckGroups[task.AuxGroupIndex];
                eisGroup = task.AuxIsType;
            }
            else if (task.WashGroup == EnumGroupType.IsOutput)
            {
                group = wf.DeckGroups[task.OutputGroupIndex];
                eisGroup = task.OutputIsType;
            }
            if (group == null)
            {
                return 0;
            }
            switch (eisGroup)
            {
                case EnumGroupIs.IsSample:
                    return GetTaskQty(task, wf);
                   
                case EnumGroupIs.IsReagent:
                    return 1;
                   

                case EnumGroupIs.IsTip:
                    return 0;
            }
            return 0;
        }


    }
}
