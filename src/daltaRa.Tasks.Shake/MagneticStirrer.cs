/*
 * Runs a magnetic stirrer accessory, either as its own workflow task on a required output rack
 * group or for another task that chose the stirrer as its mix option. LoadVariables registers the
 * mode, standard, pulse, power and wait-for-completion variables, and AdjustVariables unhides only
 * those that match the chosen mode. Both Execute and Stir reach Execute_Stir. In Run mode it waits
 * for the device, sends the power and speed settings, starts it, and runs a countdown on a
 * separate thread. That thread is joined when waiting is requested or this is the last task. In
 * other modes it only writes a description and, in Simulation, adds an estimated time. When a
 * requesting task drives the stir, its group number, deck position and the task itself are kept in
 * fields so that later steps can work without this task's own output group.
 */
using System;
using System.Collections.Generic; 

using daltaRa.Common; 
using static daltaRa.Common.TaskData; 
using daltaRa.Database; 
using daltaRa.Data;
using daltaRa.Sampler;
using static daltaRa.Sampler.AccessoryRead;
using daltaRa.Accessories;
using daltaRa.Commands; 
using daltaRa.BusinessLayer.WorkflowReports;

using daltaRa.Tasks.Common;
using EOT = daltaRa.Tasks.Common.EndOfTask;

using TelroLix;



using System.Windows.Forms;
using System.Threading;

namespace daltaRa.Tasks.Shake
{
    [wfTask]
    public class MagneticStirrer : wfTaskBase
    {

        #region CONSTANTS

        public const string STIR_TIME_DESCRIPTION = "Stir Time"; 
        public const string STIR_RPM_DESCRIPTION = "Stir Speed"; 
        public const string STIR_POWER_DESCRIPTION = "Stir Power"; 
        public const string STIR_WFC_DESCRIPTION = "Wait For Stir Completion";

        public const string STIR_PULSE_TIME_DESCRIPTION = "Total Time";
        public const string STIR_PULSE_RPM_DESCRIPTION = "Standard Speed"; 
        public const string STIR_PULSE_TOP_SPEED_DESCRIPTION = "Pulse Speed"; 
        public const string STIR_PULSE_DURATION_DESCRIPTION = "Pulse Duration";
        public const string STIR_PULSE_INTERVAL_DESCRIPTION = "Pulse Interval"; 

        public const string TASK_DISPLAY_LABEL = "Mode / Time / Speed"; 

        /// <summary>
        /// Upper bound, in seconds, for every time variable registered below; 86400 s is 24 hours.
        /// </summary>
        public const int MAX_STIR_TIME = 86400;
        public const short MIN_STIR_TIME = 1;

        /// <summary>
        /// Only two real modes exist, standard (1) and pulse (2). Every other name is an alias that
        /// resolves to one of them.
        /// </summary>
        public enum StirMode
        {
            standard = 1,
            pulse = 2,
            // Names the mixing options of the liquid-handling tasks use for the same two modes.
            Continuous = standard,
            TimeBased = standard,
            Left = standard,
            Pulsed = pulse,
            MagStir = pulse,
            Right = pulse
        }

        #endregion

        #region INITIALIZER

        /// <summary>
        /// Stays -1 until Stir copies the requesting task's group index here. ManageDescription
        /// uses it when this task has no OutputDeckGroup.
        /// </summary>
        int outputGroupNumberForMixOption = -1; 
        /// <summary>
        /// Holds the one-based deck position from Stir, which is the requesting rack's Position +
        /// 1. WaitForCompletion_InThread uses it when OutputDeckGroup is null.
        /// </summary>
        int outputDeckPositionForMixOption = -1; 
        /// <summary>
        /// Passed unchanged to every variable created in LoadMixOptionsVariables. It can be
        /// replaced through Load_Variables.
        /// </summary>
        decimal function_index = 0.2M;
        /// <summary>
        /// Set by Stir. Execute passes this task's OutputDeckGroup to end-of-task processing when
        /// this task has no group of its own.
        /// </summary>
        wfTaskBase requestingTaskForSyringeMix;
        /// <summary>
        /// Written by the countdown thread and read by the thread that joins it. It is cleared to
        /// null before each waited start, so an old error is not thrown again.
        /// </summary>
        Exception stirCountdownError;

        /// <summary>
        /// Updated from the Mode variable by AdjustVariables and Stir. ManageDescription reads it
        /// to choose pulse or standard values.
        /// </summary>
        public StirMode stir_mode = StirMode.pulse;

        /// <summary>
        /// Sets up an accessory task that needs an output rack of type STIRRER, allows no input or
        /// auxiliary group, and uses no tool.
        /// </summary>
        public MagneticStirrer()
            : base()
        {
            TaskID = "TKD021";
            IsVisible = true;
            BaseName = "Magnetic Stirrer";
            SortOrder = gTaskSortOrder.MAGNETIC_STIRRER;
            EditTaskType = EnumTaskType.Accessory;
            TaskFunction = daltaRa.Common.TaskData.LHFunction.Accessory;
            EditControl_Options = new List<daltaRa.Common.TaskData.EditControl> { daltaRa.Common.TaskData.EditControl.gnAccessory };
            HasInputGroup = EnumHasGroup.NotAllowed;
            HasAuxGroup = EnumHasGroup.NotAllowed;
            HasOutputGroup = EnumHasGroup.Required;
            OutputGroupID = "Magnetic Stirring Tube";
            OutputObjectType = "STIRRER";
            OutputRackFunction = "STIRRER";
            OutputIsType = EnumGroupIs.Rack;
            ToolType_Options = new List<ToolData.EnumToolType> { ToolData.EnumToolType.None };
            CommonTool = false;
            TaskQtyValidation = "";
            stir_mode = StirMode.pulse;
            function_index = 0.2M;
            TaskProcedure = BaseName;

            // The task row shows the values of three variables by name. AdjustVariables replaces
            // the second and third with the pulse variables when pulse mode is selected.
            this.DisplayVariableLabel = TASK_DISPLAY_LABEL;
            this.DisplayVariableValue = EnumVarName.Mix_Speed_Mode.ToString();
            this.DisplayVariableValue2 = EnumVarName.Mix_Standard_Time.ToString();
            this.DisplayVariableValue3 = EnumVarName.Mix_Standard_RPM.ToString();

        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Sets the index before LoadVariables, because every variable created there takes its
        /// value from function_index.
        /// </summary>
        public void Load_Variables(decimal functionIndex)
        {
            function_index = functionIndex;
            LoadVariables();
        }

        
        #endregion

        #region VARIABLE INITIALIZATION
        /// <summary>
        /// Any failure while building the variables is reported through Error with its message and
        /// is not rethrown.
        /// </summary>
        public override void LoadVariables()
        {

            try
            {
                LoadMixOptionsVariables(this, function_index);
            }
            catch (Exception e )
            {
                Error(e.Message);
            }

        }

        /// <summary>
        /// Static, so that other tasks can add the same named variables to themselves. Stir later
        /// reads these names from the requesting task, so both sides must use the same set.
        /// </summary>
        public static void LoadMixOptionsVariables(wfTaskBase task, decimal function_index)
        {

            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Speed_Mode, EnumDataType.eWFstringdd,  "Mode", "Pulse|Standard",
                MagneticStirrerComms.Settings.DEF_MODE, "",
                function_index, true));

            // Standard and pulse times all allow values from 1 to MAX_STIR_TIME seconds and start
            // at the comms default.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Standard_Time, EnumDataType.eWFint, MagneticStirrer.STIR_TIME_DESCRIPTION, 1, MAX_STIR_TIME,
                MagneticStirrerComms.Settings.DEF_TIME, "Sec",
                function_index, false));  //hidden though initially

            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Standard_RPM, EnumDataType.eWFint, MagneticStirrer.STIR_RPM_DESCRIPTION, MagneticStirrerComms.RpmSettings.MIN_RPM, MagneticStirrerComms.RpmSettings.MAX_RPM,
                MagneticStirrerComms.RpmSettings.DEF_RPM, "RPM",
                function_index, false));  //hidden though initially

            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Pulse_Time, EnumDataType.eWFint, MagneticStirrer.STIR_PULSE_TIME_DESCRIPTION, 1, MAX_STIR_TIME,
                MagneticStirrerComms.Settings.DEF_TIME, "Sec",
                function_index, false));  //hidden though initially

            // Both pulse speeds take their range from RpmPulseSettings, which is separate from the
            // standard RpmSettings range.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Pulse_RPM, EnumDataType.eWFint, MagneticStirrer.STIR_PULSE_RPM_DESCRIPTION, MagneticStirrerComms.RpmPulseSettings.MIN_RPM, MagneticStirrerComms.RpmPulseSettings.MAX_RPM,
                MagneticStirrerComms.RpmPulseSettings.DEF_RPM, "RPM",
                function_index, false));  //hidden though initially

            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Pulse_TopSpeed, EnumDataType.eWFint, MagneticStirrer.STIR_PULSE_TOP_SPEED_DESCRIPTION, MagneticStirrerComms.RpmPulseSettings.MIN_RPM, MagneticStirrerComms.RpmPulseSettings.MAX_RPM,
                MagneticStirrerComms.RpmPulseSettings.DEF_PULSE_RPM, "RPM",
                function_index, false));  //hidden though initially

            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Pulse_Interval, EnumDataType.eWFint, MagneticStirrer.STIR_PULSE_INTERVAL_DESCRIPTION, 1, MAX_STIR_TIME,
                MagneticStirrerComms.Settings.DEF_PULSE_INTERVAL, "Sec",
                function_index, false));  //hidden though initially

            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Pulse_Duration, EnumDataType.eWFint, MagneticStirrer.STIR_PULSE_DURATION_DESCRIPTION, 1, MAX_STIR_TIME,
                MagneticStirrerComms.Settings.DEF_PULSE_DURATION, "Sec",
                function_index, false));  //hidden though initially

            // Offered as a dropdown of string values. Stir copies it as an IntegerValue, and
            // WaitForCompletion_InThread sends its StringValue to SetPower.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_Power, EnumDataType.eWFstringdd, MagneticStirrer.STIR_POWER_DESCRIPTION, 
                "25|50|75|100",
                Convert.ToString(MagneticStirrerComms.RpmPulseSettings.DEF_POWER), "",
                function_index, false));  //hidden though initially


            // The Yes/No choice is read later as BoolValue, and it decides whether the countdown
            // thread is joined.
            task.Variables.Add(new wfTaskVariable(EnumVarName.Mix_WFC, EnumDataType.eWFstringdd, MagneticStirrer.STIR_WFC_DESCRIPTION, string.Format( "Yes|No" ), 
                MagneticStirrerComms.Settings.DEF_WFC, "",
                function_index, false));  //hidden though initially

        }


        /// <summary>
        /// Rebuilds which variables are visible from the current Mode value. Errors are reported
        /// through Error and are not thrown.
        /// </summary>
        public override void AdjustVariables()
        {

            try
            {

                // With no output group chosen, every setting is hidden and only Mode is left as
                // set at load time.
                if (OutputDeckGroup == null)
                {
                    Variables[EnumVarName.Mix_Standard_Time].IsHidden = true;
                    Variables[EnumVarName.Mix_Standard_RPM].IsHidden = true;
                    Variables[EnumVarName.Mix_Pulse_Time].IsHidden = true;
                    Variables[EnumVarName.Mix_Pulse_RPM].IsHidden = true;
                    Variables[EnumVarName.Mix_Pulse_TopSpeed].IsHidden = true;
                    Variables[EnumVarName.Mix_Pulse_Duration].IsHidden = true;
                    Variables[EnumVarName.Mix_Pulse_Interval].IsHidden = true;
                    Variables[EnumVarName.Mix_Power].IsHidden = true;
                    Variables[EnumVarName.Mix_WFC].IsHidden = true;
                }
                else
                {
                    // The comparison ignores case, so "Standard" and "STANDARD" both give
                    // standard. Any other value, including "Pulse" or an empty string, gives
                    // pulse.
                    stir_mode = (StirMode.standard.ToString().ToUpper() == Variables[EnumVarName.Mix_Speed_Mode].Value.ToUpper()) ? StirMode.standard : StirMode.pulse;

                    if (stir_mode == StirMode.standard)
                    {
                        Variables[EnumVarName.Mix_Standard_Time].IsHidden = false;
                        Variables[EnumVarName.Mix_Standard_RPM].IsHidden = false;
                        // The range and default are reset from the comms settings on every
                        // adjustment. Changes to those settings are therefore picked up here.
                        Variables[EnumVarName.Mix_Standard_RPM].LowRange = Convert.ToString(MagneticStirrerComms.RpmSettings.MIN_RPM);
                        Variables[EnumVarName.Mix_Standard_RPM].HighRange = Convert.ToString(MagneticStirrerComms.RpmSettings.MAX_RPM);
                        Variables[EnumVarName.Mix_Standard_RPM].DefaultValue = Convert.ToString(MagneticStirrerComms.RpmSettings.DEF_RPM);

                        Variables[EnumVarName.Mix_Pulse_Time].IsHidden = true;
                        Variables[EnumVarName.Mix_Pulse_RPM].IsHidden = true;
                        Variables[EnumVarName.Mix_Pulse_TopSpeed].IsHidden = true;
                        Variables[EnumVarName.Mix_Pulse_Duration].IsHidden = true;
                        Variables[EnumVarName.Mix_Pulse_Interval].IsHidden = true;

                        // The second and third display columns follow the mode: time and RPM from
                        // the standard variables here, and from the pulse variables below.
                        DisplayVariableValue = EnumVarName.Mix_Speed_Mode.ToString();
                        DisplayVariableValue2 = EnumVarName.Mix_Standard_Time.ToString();
                        DisplayVariableValue3 = EnumVarName.Mix_Standard_RPM.ToString();

                    }
                    else
                    {
                        Variables[EnumVarName.Mix_Pulse_Time].IsHidden = false;
                        Variables[EnumVarName.Mix_Pulse_RPM].IsHidden = false;
                        Variables[EnumVarName.Mix_Pulse_TopSpeed].IsHidden = false;
                        Variables[EnumVarName.Mix_Pulse_Duration].IsHidden = false;
                        Variables[EnumVarName.Mix_Pulse_Interval].IsHidden = false;

                        Variables[EnumVarName.Mix_Pulse_RPM].LowRange = Convert.ToString(MagneticStirrerComms.RpmPulseSettings.MIN_RPM);
                        Variables[EnumVarName.Mix_Pulse_RPM].HighRange = Convert.ToString(MagneticStirrerComms.RpmPulseSettings.MAX_RPM);
                        Variables[EnumVarName.Mix_Pulse_RPM].DefaultValue = Convert.ToString(MagneticStirrerComms.RpmPulseSettings.DEF_RPM);

                        Variables[EnumVarName.Mix_Standard_Time].IsHidden = true;
                        Variables[EnumVarName.Mix_Standard_RPM].IsHidden = true;

                        DisplayVariableValue = EnumVarName.Mix_Speed_Mode.ToString();
                        DisplayVariableValue2 = EnumVarName.Mix_Pulse_Time.ToString();
                        DisplayVariableValue3 = EnumVarName.Mix_Pulse_RPM.ToString();
                    }

                    // Power and wait-for-completion apply in both modes, so they are shown
                    // whenever a group exists.
                    Variables[EnumVarName.Mix_Power].IsHidden = false;
                    Variables[EnumVarName.Mix_WFC].IsHidden = false;
                }
            }
            catch (Exception e)
            {
                Error(e.Message);
            }
        }

        /// <summary>
        /// Resets the shared counter used in thread names. It then looks for the first task that
        /// uses the stirrer, either by BaseName or through a MixType of "Magnetic Stirrer". On the
        /// first match it waits for the device and sets the workflow flag, then stops. If nothing
        /// matches, the flag is left unchanged.
        /// </summary>
        public void CheckIfInRemoteMode(List<wfTaskBase> taskList)
        {
            ThreadCount.threadCount = 0; 

            for (int i = 0; i < taskList.Count; i++)
            {
                bool syringeMix = false;
                // Tasks without a MixType variable are skipped this way, so the indexer on the
                // next line is only reached when the variable exists.
                if (taskList[i].Variables.Contains("MixType"))
                {
                    syringeMix = (taskList[i].Variables[EnumVarName.MixType].StringValue == "Magnetic Stirrer") ? true : false;
                }
                if (syringeMix || taskList[i].BaseName == "Magnetic Stirrer")
                {
                    MagneticStirrerComms msc = new MagneticStirrerComms();
                    msc.WaitForIdle(true);
                    CommandBase.StirrerIsRequiredByWorkflow = true; 
                    // One match is enough, so later tasks are not checked and the device is not
                    // waited on twice.
                    break; 
                }
            }
            
        }

        /// <summary>
        /// Entry point for another task that mixes with the stirrer. The description is written
        /// first, so it appears in every process mode. Outside Run, 0 is returned before any
        /// settings are copied. The requesting task must have an OutputDeckGroup with a
        /// CurrentRack.
        /// </summary>
        public TaskCompletion Stir(wfTaskBase requestingTask, MagStir_SyrMix_Settings stirSettings)
        {
            ManageSyringeMixStirDescription(requestingTask, stirSettings);

            if (CommandBase.ProcessMode != daltaRa.Common.EnumProcessMode.Run)
            {
                return 0;
            }

            LoadVariables();
            
            // stir_mode is read from the requesting task's Mode value before its settings are copied.
            stir_mode = (StirMode.standard.ToString().ToUpper() == requestingTask.Variables[EnumVarName.Mix_Speed_Mode].Value.ToUpper()) ? StirMode.standard : StirMode.pulse;
            if (stir_mode == StirMode.pulse)
            {
                // Only the values for the active mode are copied. The variables of the other mode
                // keep the defaults from the LoadVariables call above.
                Variables[EnumVarName.Mix_Pulse_Time].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Pulse_Time].IntegerValue; 
                Variables[EnumVarName.Mix_Pulse_RPM].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Pulse_RPM].IntegerValue;
                Variables[EnumVarName.Mix_Pulse_TopSpeed].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Pulse_TopSpeed].IntegerValue; 
                Variables[EnumVarName.Mix_Pulse_Interval].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Pulse_Interval].IntegerValue;
                Variables[EnumVarName.Mix_Pulse_Duration].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Pulse_Duration].IntegerValue; 
            }

            else
            {
                Variables[EnumVarName.Mix_Standard_Time].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Standard_Time].IntegerValue;
                Variables[EnumVarName.Mix_Standard_RPM].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Standard_RPM].IntegerValue; 
            }

            Variables[EnumVarName.Mix_Power].IntegerValue = requestingTask.Variables[EnumVarName.Mix_Power].IntegerValue;
            Variables[EnumVarName.Mix_WFC].BoolValue = requestingTask.Variables[EnumVarName.Mix_WFC].BoolValue;
            Variables[EnumVarName.Mix_Speed_Mode].Value = requestingTask.Variables[EnumVarName.Mix_Speed_Mode].Value;

            // Kept so that ManageDescription, WaitForCompletion_InThread and Execute can use the
            // requester's group when this task has none. For example, rack Position 2 gives deck
            // position 3.
            outputGroupNumberForMixOption = requestingTask.OutputDeckGroup.GroupIndex;
            outputDeckPositionForMixOption = requestingTask.OutputDeckGroup.CurrentRack.Position + 1;
            requestingTaskForSyringeMix = requestingTask;

            return Execute_Stir();
        }

        /// <summary>
        /// Chooses a description from the requester's Tool_MixOption, compared without regard to
        /// case. Values other than the two shown add no description.
        /// </summary>
        private void ManageSyringeMixStirDescription(wfTaskBase requestingTask, MagStir_SyrMix_Settings stirSettings)
        {
            if (requestingTask.Variables[EnumVarName.Tool_MixOption].Value.ToUpper() == ("EACH DISPENSE").ToUpper())
            {
                requestingTask.Description(string.Format("Stir the tubes in Group {0} after each dispense using the Magnetic Stirrer", requestingTask.OutputDeckGroup.GroupIndex));
                InfoDescription(stirSettings, requestingTask); 

            }
            else if (requestingTask.Variables[EnumVarName.Tool_MixOption].Value.ToUpper() == ("End of Task").ToUpper())
            {
                requestingTask.Description(string.Format("Stir the tubes in Group {0} when all dispenses are completed using the Magnetic Stirrer", requestingTask.OutputDeckGroup.GroupIndex));
                InfoDescription(stirSettings, requestingTask); 

            }
           
        }

        /// <summary>
        /// Uses the standard time and speed when they are positive and falls back to the pulse
        /// values otherwise. For example, stir_time 0 with stir_pulse_total_time 120 gives Time:
        /// 120.
        /// </summary>
        private void InfoDescription(MagStir_SyrMix_Settings stirSettings, wfTaskBase task)
        {
            int time = stirSettings.stir_time > 0 ? stirSettings.stir_time : stirSettings.stir_pulse_total_time; 
            int rpm = stirSettings.stir_rpm > 0 ? stirSettings.stir_rpm : stirSettings.stir_pulse_rpm; 
            bool wfc = stirSettings.stir_wfc; 

            task.Description(String.Format("/info/(Time: {0} sec, Speed: {1} rpm, Wait: {2}", time, rpm, wfc));
             
        }

        /// <summary>
        /// Same info line built from values passed in directly. ManageDescription uses it with this
        /// task's own variables.
        /// </summary>
        private void InfoDescription(int time, int rpm, bool wfc, wfTaskBase task)
        {
            task.Description(String.Format("/info/(Time: {0} sec, Speed: {1} rpm, Wait: {2}", time, rpm, wfc)); 

        }


        /// <summary>
        /// Sends settings and starts the device on the calling thread, then runs the countdown on a
        /// new thread. Each thread gets a unique name from the shared counter that
        /// CheckIfInRemoteMode resets.
        /// </summary>
        private void WaitForCompletion_InThread( MagneticStirrerComms msc )
        {
            string threadName = "MagStirThread_" + (++ThreadCount.threadCount); 

            // A task's own output group takes priority. Otherwise the one-based position saved by
            // Stir is used.
            msc.DeckPosition = OutputDeckGroup == null ? outputDeckPositionForMixOption : OutputDeckGroup.CurrentRack.Position + 1;
            // An exact match on "Standard" is used here. A differently cased Mode value is treated
            // as pulse in this method and in GetStirTime.
            bool standardMode = Variables[EnumVarName.Mix_Speed_Mode].StringValue == "Standard";

            if (msc.CONSOLE_PRINT)
                Console.WriteLine("Thread[{0}]   StirTime[{1}]", threadName, Variables[EnumVarName.Mix_Standard_Time].IntegerValue);

            string message = "Mode: " + Variables[EnumVarName.Mix_Speed_Mode].StringValue;

            if (standardMode)
            {
                // In standard mode RPM is sent before power, which is the reverse of the pulse
                // branch below. Keep each order as it stands when editing.
                msc.SetRPM(Variables[EnumVarName.Mix_Standard_RPM].StringValue) ;
                msc.SetPower(Variables[EnumVarName.Mix_Power].StringValue);
                msc.Start();
                message += ", Time: " + Variables[EnumVarName.Mix_Standard_Time].IntegerValue + "s, Speed: " + Variables[EnumVarName.Mix_Standard_RPM].StringValue + "RPM, Power: " + Variables[EnumVarName.Mix_Power].StringValue;
            }
            else
            {
                msc.SetPower(Variables[EnumVarName.Mix_Power].StringValue); //set power level before RPM
                msc.SetRPM(Variables[EnumVarName.Mix_Pulse_RPM].StringValue);
                msc.Start();
                message += ", Time: " + Variables[EnumVarName.Mix_Pulse_Time].IntegerValue + "s, Speed: " + Variables[EnumVarName.Mix_Pulse_RPM].StringValue + "RPM (" + Variables[EnumVarName.Mix_Pulse_Interval].IntegerValue + "s) - " + Variables[EnumVarName.Mix_Pulse_TopSpeed].StringValue + "RPM (" + Variables[EnumVarName.Mix_Pulse_Duration].IntegerValue + "s), Power: " + Variables[EnumVarName.Mix_Power].StringValue + ", Wait For Completion: " + Variables[EnumVarName.Mix_WFC].BoolValue;
            }

            // Adds a start event to the workflow report for this deck position, with the
            // mode-specific summary built above.
            CommandBase.AddWFReportEvent(TaskProcedureAction.StartMagneticStirring, "Magnetic Stirrer " + msc.DeckPosition, message); 
            // The order here must match the unpacking in StirCountdown: comms object, mode flag,
            // deck position.
            object parameters = new object[] {msc, standardMode, msc.DeckPosition};
            Thread thread = CommonMethods.CreateParameterizedThread(StirCountdown, threadName, false, ThreadPriority.Normal, true);


            thread.SetApartmentState(ApartmentState.MTA);
            // When waiting is requested, this call blocks until the countdown returns. An error
            // captured on the worker thread is rethrown here, so the catch in Execute_Stir shows
            // it.
            if (Variables[EnumVarName.Mix_WFC].BoolValue)
            {
                int time = 0;
                if (standardMode)
                    time = Variables[EnumVarName.Mix_Standard_Time].IntegerValue;
                else
                    time = Variables[EnumVarName.Mix_Pulse_Time].IntegerValue;
                // Runs before the countdown starts and is given the full stir time of the active
                // mode.
                AccessoryBase.MoveFootAwayFromMixer(time, "2 Pin");
                stirCountdownError = null;
                thread.Start(parameters);
                thread.Join(); //need to sit on this for feedback purposes
                if (stirCountdownError != null)
                    throw new Exception(stirCountdownError.Message, stirCountdownError);
            }
            else
            {
                // Without waiting, the thread is still joined if this is the last task. Otherwise
                // the method returns while the stirrer runs, and errors go only to
                // MagneticStirrerComms.threadError.
                if (IsLastTaskInWorkflow)
                {
                    thread.Start(parameters);
                    thread.Join(); 
                }
                else
                {
                    thread.Start(parameters);
                }
            }

        }      
        
        /// <summary>
        /// Worker-thread body. It runs the countdown for the chosen mode and passes this task so
        /// that CountDown can use its variables. No exception leaves this method.
        /// </summary>
        public void StirCountdown(object parameters)
        {
            object[] param = (object[])parameters;
            MagneticStirrerComms msc = (MagneticStirrerComms)param[0];
            bool standardMode = (bool)param[1];
            int DeckPosition = (int)param[2];
            try
            {
                if (standardMode)
                {
                    new CountDown().RunStandardMode(DeckPosition, this, msc);
                }
                else
                {
                    new CountDown().RunPulseMode(DeckPosition, this, msc);
                }
            }
            catch (Exception ex)
            {
                // An exception is recorded in the shared threadError only when the caller did not
                // wait for completion. In the waiting case it is kept for the joining caller.
                if (!this.Variables[EnumVarName.Mix_WFC].BoolValue)
                {
                    MagneticStirrerComms.threadError = ex.Message;
                }
                else
                {
                    stirCountdownError = ex;
                }
            }
        }

        #endregion

        #region TASK EXECUTION

        /// <summary>
        /// Uses this task's group index, or the one saved by Stir. It then adds an info line with
        /// pulse or standard values according to stir_mode.
        /// </summary>
        private void ManageDescription()
        {
            Description(string.Format("Stir the tubes in Group {0} using the Magnetic Stirrer",(OutputDeckGroup == null)? outputGroupNumberForMixOption : OutputDeckGroup.GroupIndex));
            if (stir_mode == StirMode.pulse)
                InfoDescription(Variables[EnumVarName.Mix_Pulse_Time].IntegerValue, Variables[EnumVarName.Mix_Pulse_RPM].IntegerValue, Variables[EnumVarName.Mix_WFC].BoolValue, this); 
            else
                InfoDescription(Variables[EnumVarName.Mix_Standard_Time].IntegerValue, Variables[EnumVarName.Mix_Standard_RPM].IntegerValue, Variables[EnumVarName.Mix_WFC].BoolValue, this); 
        }

        /// <summary>
        /// Gives the active mode's time plus one. For example, a standard time of 60 gives 61. The
        /// result feeds the simulation time and the real-versus-estimate comparison.
        /// </summary>
        private float GetStirTime()
        {
            bool standardMode = Variables[EnumVarName.Mix_Speed_Mode].StringValue == "Standard";
            int standardTime = Variables[EnumVarName.Mix_Standard_Time].IntegerValue;
            int pulseTime = Variables[EnumVarName.Mix_Pulse_Time].IntegerValue;
            int msTime = 1; //general time it takes to switch on and off 
            return (standardMode ? standardTime : pulseTime) + msTime; 
        }

        /// <summary>
        /// The stopwatch exists only in Run mode. Outside Run the method returns 0 after the
        /// description and adds simulated time only in Simulation. The report's TaskProcedure is
        /// set for the duration and restored in finally.
        /// </summary>
        daltaRa.Common.TaskCompletion Execute_Stir()
        {  
            WF_RUN_TIME.eStopWatch watch = null; 
            if (ProcessMode == daltaRa.Common.EnumProcessMode.Run)
            {
                watch = new WF_RUN_TIME.eStopWatch("Execute_Stir()-MagneticStirrer.cs", false);
                watch.Start(); 
            }

            ManageDescription(); 
            if (CommandBase.ProcessMode != daltaRa.Common.EnumProcessMode.Run) 
            {
                if (CommandBase.ProcessMode == daltaRa.Common.EnumProcessMode.Simulation)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.Stir, GetStirTime()); 
                }
                return 0;
            }

            string lastTaskProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "Magnetic Stir";

            try
            {
                MagneticStirrerComms msc = new MagneticStirrerComms();

                // Failures here or in the constructor propagate to the caller. Only failures
                // inside WaitForCompletion_InThread are caught below.
                msc.WaitForIdle(false);
                
                try
                {
                    WaitForCompletion_InThread(msc);
                }
                catch (Exception ex)
                {
                    // The error is shown in an OK dialog and the method still returns 0, so the
                    // caller does not see this failure through the return value.
                    msc.Show_Generic_Error_Msg_With_OK_Button(ex.Message);
                }
                return 0;
            }
            catch
            {
                lastTaskProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
                throw;
            }
            finally
            {
                // A watch is only created in Run mode, so the comparison runs only for real runs.
                if (ProcessMode == daltaRa.Common.EnumProcessMode.Run && watch != null)
                    watch.Manage_RealVsEstimate_Comparison("PickupCommand() in LH_Luer.cs", EnumWFRunTime.Stir, GetStirTime());
       
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = lastTaskProcedure;
            }
        }

        /// <summary>
        /// Checks the static wasException flag on the comms class after the stir and returns an
        /// error completion if it is set. Otherwise end-of-task processing runs on this task's
        /// group or, if there is none, on the requesting task's group.
        /// </summary>
        public override TaskCompletion Execute()
        {
            Execute_Stir(); 
            if (daltaRa.Sampler.AccessoryRead.MagneticStirrerComms.wasException)
                return TaskCompletion.TaskCannotCompleteError;
            return EOT.ProcessEndOfTask_NonTool(this, OutputDeckGroup == null ? requestingTaskForSyringeMix.OutputDeckGroup : OutputDeckGroup); 
        }
        #endregion
    }

}
