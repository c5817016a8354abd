using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Database;
using static daltaRa.Common.ToolData;
using static daltaRa.Common.TaskData;
using daltaRa.Connectivity;
using daltaRa.BusinessLayer.WorkflowReports;

///////////////////////////////////////////////////////////////////////////////////////////////
// The Support namespace contains 3 user selectable tasks:
//	- Prompt, lets the user enter a prompt (message)
//	- Pause, lets the user pause the workflow (either for a determine time, or until a time of day)
//	- SendEmail, lets the user send an email (typically used with the Prompt task), without pausing.
//
// There is also a _BaseProcedures class.
//
// Each task must implement the required functions.  Tasks can optionally implement other functions
// as needed (e.g. LoadVariables(), AdjustVariables(), ExecuteValidation(), Execute()).
//
///////////////////////////////////////////////////////////////////////////////////////////////

namespace daltaRa.Tasks.Support
{
    /// <summary>
    /// This task lets the user enter a prompt message (which is displayed) 
    /// </summary>
    [wfTask]  // attribute used by the workflow editor to determine what to include in the drag and drop tool box
    public class Prompt : wfTaskBase, IDbXmlPersist
    {

        //////////////////////////////////////////////
        // Task overrides
        //////////////////////////////////////////////
        // ctor - required
        public Prompt()
            : base() 
        { 
            // must set these
            BitmapName = "Prompt.bmp";
            TaskID = "TKD019";				
            BaseName = "Prompt";
            SortOrder = gTaskSortOrder.PROMPT;	// sets the order of the task within its category in the tool box, user can not change the order
            IsVisible = true;				// optional - whether or not the task is visible in the user's tool box, if not set, defaults to true
            EditTaskType = EnumTaskType.TASK_COMMON;		// optional - the type of edit, if not set defaults to Common
            CommonTool = false;				// optional - some tasks are common to many tools, i.e. Dispose Task, defaults to true
            ToolType_Options = new List<EnumToolType> { EnumToolType.STANDALONE };	// optional - the tool type the task is to be sorted under in the tool box
            TaskFunction = LHFunction.DISABLED;  // optional - there are some hard coded cases that need to know the task function for a select liquid handler type

            // has groups matters only for edit type TASK_QUADRANT, TASK_SIXZONE
            HasInputGroup = EnumHasGroup.FALSE; // optional - if the enum is not set, defaults to FALSE
            HasAuxGroup = EnumHasGroup.FALSE;   // optional - if the enum is not set, defaults to FALSE
            HasOutputGroup = EnumHasGroup.FALSE; // optional - if the enum is not set, defaults to FALSE

            TaskQtyValidation = "";            // optional - only needed when task has a multi-volume group setting

            // should always match the ProcessStep attribute
            TaskProcedure = BaseName;
        }

        ///////////////////////////////////////////////////////////////////////////////////////////
        // LoadVariables
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to load the variables and set the constraints for the task
        public override void LoadVariables()
        {
            // Optional variables (have default value if var not exist) are stored in a pool
            // and are requested with the wfVarDef type for configuring the variable.

            try
            {
                // add a variable or two (ok, just one)
                Variables.Add(new wfTaskVariable("PromptMessage", EnumDataType.VAR_STRING, "Prompt Message:", "*", 0.1m));
                Variables.Add(new wfTaskVariable("PromptBeep", EnumDataType.VAR_YESNO, "Use Audible Beep", "Yes|No", "No", "", 0.2m, false));
            }

            ///////////////////////////
            // Catch Blocks
            ///////////////////////////
            catch (DbException dbe)
            {
                Error(dbe.Message);
            }
            catch (wfException wfe)
            {
                Error(wfe.Message);
            }
        }  // end of LoadVariables()

        ///////////////////////////////////////////////////////////////////////////////////////////
        // AdjustVariables
        ///////////////////////////////////////////////////////////////////////////////////////////
        // In execute mode, the user is allowed to change the value of the wfVariable.Value property
        // (i.e. source liquid but has the potential to change other properties of the variables in
        // the Task.Variables list.
        // This function allows us to adjust the rest of the variables based on the new value of the 
        // updated wf task variable.
        // e.g. HasInternetConnection() and PromptEmail
        private static long ticks = DateTime.Now.Ticks;
        /// <summary>
        /// Static, so the cached connectivity result and its timestamp are shared by every Prompt
        /// instance, not kept per task.
        /// </summary>
        private static Boolean haveInternetConnection = false;
        public override void AdjustVariables()
        {
            // PromptEmail is never added by LoadVariables, so this returns unless the variable
            // came from elsewhere; nothing below runs without it.
            if (!Variables.Contains("PromptEmail"))
                return;

            // The connectivity check is throttled: it runs at most once every 3,000,000 ticks,
            // i.e. 0.3 seconds. DateTime ticks are 100 ns, so dividing by 1000 gives units of 0.1
            // ms, and 3000 of those is 300 ms. Between checks the cached static result is reused.
            if (((DateTime.Now.Ticks - ticks)/1000) > 3000)
            {
                haveInternetConnection = Web.CheckForInternetConnection();
                ticks = DateTime.Now.Ticks;
                // The e-mail field is hidden whenever the last check found no Internet connection;
                // both branches apply the same rule, only the freshness of the value differs.
                Variables["PromptEmail"].IsHidden = !haveInternetConnection;
            }
            else
                Variables["PromptEmail"].IsHidden = !haveInternetConnection;
        }

        ///////////////////////////////////////////////////////////////////////////////////////////
        // ExecuteValidation
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to validate the task procedure
        public override TaskCompletion ExecuteValidation()
        {
            // Validation runs the whole Execute path; the work done depends on ProcessMode, so the
            // mode must already be set before this is called.
            TaskCompletion tc = Execute();
            if (tc == TaskCompletion.COMPLETED)
            {
                Completed = true;
            }
            return tc;
        }
        
        ///////////////////////////////////////////////////////////////////////////////////////////
        // Execute
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to execute the task procedure
        public override TaskCompletion Execute()
        {
            try
            {
                // call generic execute function to retrieve the variables and calculate the quantities to use
                base.Execute();

                // get the variable(s)
                String PromptMessage = Variables["PromptMessage"].Value;
                Boolean PromptBeep = Variables["PromptBeep"].BoolValue;
                String PromptEmail = string.Empty;  // optional variable

                // if email specified, then get it
                if (Variables.Contains("PromptEmail"))
                    PromptEmail = Variables["PromptEmail"].Value;


                /////////////////////////////////////
                // TaskMode
                /////////////////////////////////////
                // In task mode, the function checks the validity of the variables, assigns tool types and/or liquids, 
                // estimates the volumes required, and estimates the time of the task.
                // The purpose of TaskMode is to adjust what the user sees based on internal settings (i.e. secondary tip)
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = TaskProcedure;  // publish most recently used (latest) task procedure to daltaRa tools

                if (ProcessMode == EnumProcessMode.VALIDATE)
                {
                    // "*" is treated the same as an empty message, since "*" is the default value
                    // given to PromptMessage in LoadVariables.
                    if (PromptMessage == "*" || PromptMessage == String.Empty)
                    {
                        Validate("<point>The Prompt Message has not been entered");
                    }

                    if (PromptEmail != String.Empty)
                    {
                        // A missing connection only produces a warning ("WARN:" prefix), while a
                        // malformed address is reported as a plain validation entry.
                        if (!Web.CheckForInternetConnection())
                            Validate("WARN:<point>Not connected to the Internet so email prompt can not be sent");

                        if (!Emailer.IsValidEmail(PromptEmail))
                            Validate("<point>Email address is not valid");
                    }
                    // Validation returns here, so none of the summary or execute steps below run
                    // in VALIDATE mode.
                    return TaskCompletion.COMPLETED;  
                }


                /// ////////////////////////////////
                // SummaryMode
                /// ////////////////////////////////
                // summary mode is to populate the task detail description for the end user
                if (ProcessMode == EnumProcessMode.SUMMARY)
                {
                    String extra = "Display a prompt";
                    Description("Display the Prompt:");
                    Description(String.Format("/info/{0}", PromptMessage));
                    if (PromptEmail != String.Empty)
                    {
                        Description(String.Format("If connected to the Internet send prompt via email to: {0}", PromptEmail));
                        extra = " and send the prompt via email";
                    }
                    Summary(extra);

                    // SUMMARY returns NONE rather than COMPLETED, so ExecuteValidation would not
                    // mark the task completed in this mode.
                    return TaskCompletion.NONE;
                }


                /// ////////////////////////////////
                // ExecuteMode
                /// ////////////////////////////////
                // This function is used to retreive the settings from the GUI and pass the
                // information to the generic Liquid Handler Commands classes.  
                if (ProcessMode == EnumProcessMode.EXECUTE)
                {
                    // Park the deck if at Rack Area or A2 or in a Station Area
                    ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true);

                    // Gives a pending cancel a chance to take effect before the e-mail is sent or
                    // the prompt is shown.
                    CommandBase.CanPauseHere();  // if user canceled the workflow, Cancel = true

                    // send SMS prompt via email
                    if (PromptMessage.Contains(","))
                        PromptMessage = PromptMessage.Replace(",", "");
                    // Commas are stripped from the message first, so both the e-mail body and the
                    // "message|beep" graphic string are sent without commas.
                    if (PromptEmail != String.Empty)
                        Emailer.SendEmail("Prompt from daltaRa System", PromptMessage, PromptEmail, "");

                    // -1 means no beep. When a beep is wanted, 1071 is passed through in the
                    // graphic string unchanged.
                    int useBeep = -1;  // initialized to no beep
                    if (PromptBeep)
                        useBeep = 1071;
                    // The prompt is only shown, and the run only paused, when App.Mode is empty;
                    // in any other mode the step just logs and continues.
                    if (App.Mode == "") // Prompt task is really just a system "Pause" so use it.
                        Graphic(EnumGraphicCommandID.SHOW_PROMPT, PromptMessage + "|" + useBeep);

                    // The report records the prompt before the pause, and HidePrompt is logged
                    // after PauseSystem returns, so the two events bracket the time the operator
                    // spent on the prompt.
                    CommandBase.AddWFReportEvent(TaskProcedureAction.ShowPrompt, "", "Pause Workflow, Prompt Message: " + PromptMessage);
                    Msg.dialogMessage = "";
                    if (App.Mode == "")
                    {
                        // Paused is set before PauseSystem is called; the Paused flag has to be in
                        // place for the pause handling to see it.
                        CommandBase.Paused = true;
                        CommandBase.PauseSystem(Status.Sys_Mode.SYS_PROGRAM_PAUSED);

                    }
                    Msg.dialogMessage = "";
                    CommandBase.AddWFReportEvent(TaskProcedureAction.HidePrompt, "", "Continue Workflow");

                }
                return TaskCompletion.COMPLETED;
            }

            ///////////////////////////
            // Catch Blocks
            ///////////////////////////
            catch (Exception ex)
            {
                // Abort exceptions are rethrown unchanged so a cancel keeps its identity. Any
                // other error is wrapped with the task name in the "[TASK:] name|message" format.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw;
                else
                    throw new Exception(String.Format("[TASK:] {0}|{1}",
                    Name, ex.Message), ex);
            }
            finally
            {
                // Exit runs on every path, including the early returns for validation and summary.
                Exit();   // function to run in case an error occurred (i.e. perform a Pop()) 
            }
        }  // end of Execute()
    } // end of class Prompt definition 


    /// <summary>
    /// This task pauses the workflow for a set time or until a scheduled start time
    /// </summary>
    [wfTask]  // attribute used by the workflow editor to determine what to include in the drag and drop tool box
    public class Pause : wfTaskBase, IDbXmlPersist
    {

        //////////////////////////////////////////////
        // Task overrides
        //////////////////////////////////////////////
        // ctor - required
        public Pause()
            : base() 
        { 
            // must set these
            BitmapName = "Pause.bmp";
            TaskID = "TKD018";				
            BaseName = "Pause";
            SortOrder = gTaskSortOrder.PAUSE;	// sets the order of the task within its category in the tool box, user can not change the order
            IsVisible = true;				// optional - whether or not the task is visible in the user's tool box, if not set, defaults to true
            EditTaskType = EnumTaskType.TASK_COMMON;		// optional - the type of edit, if not set defaults to Common
            CommonTool = false;				// optional - some tasks are common to many tools, i.e. Dispose Task, defaults to true
            ToolType_Options = new List<EnumToolType> { EnumToolType.STANDALONE };	// optional - the tool type the task is to be sorted under in the tool box
            TaskFunction = LHFunction.DISABLED;  // optional - there are some hard coded cases that need to know the task function for a select liquid handler type

            // has groups matters only for edit type TASK_QUADRANT, TASK_SIXZONE
            HasInputGroup = EnumHasGroup.FALSE; // optional - if the enum is not set, defaults to FALSE
            HasAuxGroup = EnumHasGroup.FALSE;   // optional - if the enum is not set, defaults to FALSE
            HasOutputGroup = EnumHasGroup.FALSE; // optional - if the enum is not set, defaults to FALSE

            TaskQtyValidation = "";            // optional - only needed when task has a multi-volume group setting

            // should always match the ProcessStep attribute
            TaskProcedure = BaseName;
        }

        ///////////////////////////////////////////////////////////////////////////////////////////
        // LoadVariables
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to load the variables and set the constraints for the task
        public override void LoadVariables()
        {
            // Optional variables (have default value if var not exist) are stored in a pool
            // and are requested with the wfVarDef type for configuring the variable.

            try
            {
                // pause
                Variables.Add(new wfTaskVariable(EnumVarName.PAUSE, EnumDataType.VAR_YESNO, "Select Pause Type:",
                    "Pause Time|Scheduler", "*", "", 0.1m, true));

                // pause time
                Variables.Add(new wfTaskVariable(EnumVarName.PAUSE_TIME, EnumDataType.VAR_SINGLE, "Pause Time:",
                    0, 30000, 0, "min", 0.1m, false));

                // START_TIME starts as "*", and in AdjustVariables "*" in the PAUSE variable means
                // no pause type has been chosen yet.
                Variables.Add(new wfTaskVariable(EnumVarName.START_TIME, EnumDataType.VAR_TIME, "Scheduled Start Time:",
                    0, 0, "*", "24-Hr", 0.1m, false));

                // message
                Variables.Add(new wfTaskVariable(EnumVarName.PAUSE_MESSAGE, EnumDataType.VAR_STRING, "Pause Message:", "", 0.1m));

                // message
                Variables.Add(new wfTaskVariable(EnumVarName.START_MESSAGE, EnumDataType.VAR_STRING, "Message:", "", 0.1m));
            }

            ///////////////////////////
            // Catch Blocks
            ///////////////////////////
            catch (DbException dbe)
            {
                Error(dbe.Message);
            }
            catch (wfException wfe)
            {
                Error(wfe.Message);
            }
        }  // end of LoadVariables()

        ///////////////////////////////////////////////////////////////////////////////////////////
        // GetTaskTime
        ///////////////////////////////////////////////////////////////////////////////////////////
        // returns the pause time in seconds
        public override int GetTaskTime()
        {
            float PauseTime = Variables[EnumVarName.PAUSE_TIME].SingleValue;
            // Minutes are converted to whole seconds, truncated. For example, 2.5 min gives 150 s
            // and 0.01 min gives 0 s.
            return (int)(PauseTime * 60);
        }

        ///////////////////////////////////////////////////////////////////////////////////////////
        // AdjustVariables
        ///////////////////////////////////////////////////////////////////////////////////////////
        // In execute mode, the user is allowed to change the value of the wfVariable.Value property
        // (i.e. source liquid but has the potential to change other properties of the variables in
        // the Task.Variables list.
        // This function allows us to adjust the rest of the variables based on the new value of the 
        // updated wf task variable.
        public override void AdjustVariables()
        {
            // hide the pause time or start time variables if not used - hide first 
            switch (Variables[EnumVarName.PAUSE].Value)
            {
                case "*":
                    Variables[EnumVarName.PAUSE_TIME].IsHidden = true;
                    Variables[EnumVarName.PAUSE_MESSAGE].IsHidden = true;

                    Variables[EnumVarName.START_TIME].IsHidden = true;
                    Variables[EnumVarName.START_MESSAGE].IsHidden = true;
                    break;
                case "Pause Time":
                    Variables[EnumVarName.PAUSE_TIME].IsHidden = false;
                    Variables[EnumVarName.PAUSE_MESSAGE].IsHidden = false;

                    Variables[EnumVarName.START_TIME].IsHidden = true;
                    Variables[EnumVarName.START_MESSAGE].IsHidden = true;

                    // Display PAUSE_TIME text when this is selected.
                    DisplayVariableLabel = "Pause Time";
                    DisplayVariableValue = EnumVarName.PAUSE_TIME.ToString();

                    break;
                case "Scheduler":
                    Variables[EnumVarName.PAUSE_TIME].IsHidden = true;
                    Variables[EnumVarName.PAUSE_MESSAGE].IsHidden = true;

                    Variables[EnumVarName.START_TIME].IsHidden = false;
                    Variables[EnumVarName.START_MESSAGE].IsHidden = false;

                    // Display START_TIME text when this is selected.
                    DisplayVariableLabel = "Scheduler";
                    DisplayVariableValue = EnumVarName.START_TIME.ToString();

                    break;
                // Any unknown pause type is reset to "*". The variables keep their current hidden
                // state until the next adjustment.
                default:
                    Variables[EnumVarName.PAUSE].Value = "*";
                    break;
            }
        }

        ///////////////////////////////////////////////////////////////////////////////////////////
        // ExecuteValidation
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to validate the task procedure
        public override TaskCompletion ExecuteValidation()
        {
            // Sets a shared command liquid and INPUT source/target before validating. This state
            // is static on CommandBase and stays set after the task ends.
            CommandBase.LiquidID = "Diluent";  // for override class, use common liquid
            MultiVolumeMode = false;
            SetSourceAndTarget(EnumGroupType.INPUT, EnumGroupType.INPUT);  // Set source and target to what we are using
            
            TaskCompletion tc = Execute();
            if (tc == TaskCompletion.COMPLETED)
            {
                Completed = true;
            }
            return tc;
        }
        
        ///////////////////////////////////////////////////////////////////////////////////////////
        // Execute
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to execute the task procedure
        public override TaskCompletion Execute()
        {
            // The stopwatch is created only in EXECUTE mode. The finally block checks it for null
            // so the other modes skip the timing comparison.
            System.Diagnostics.Stopwatch execSw = null;
            
            float estRunTime = -1; // set the estimated Task Run Time (PickupCommand assigns estimated tip moving time in minutes)
            
            try
            {
                // call generic execute function to retrieve the variables and calculate the quantities to use
                base.Execute();

                // get the variable(s)
                String PauseMessage = "";
                String StartTime = "";
                String StartMessage = "";

                // The pause type must be exactly "Pause Time" or "Scheduler". Anything else,
                // including "*", throws, so every mode fails until a type is chosen.
                if (Variables[EnumVarName.PAUSE].Value == "Pause Time" && Variables.Contains(EnumVarName.PAUSE_TIME))
                {
                    estRunTime = Variables[EnumVarName.PAUSE_TIME].SingleValue;
                    PauseMessage = Variables[EnumVarName.PAUSE_MESSAGE].Value;
                }
                else if (Variables[EnumVarName.PAUSE].Value == "Scheduler" && Variables.Contains(EnumVarName.START_TIME))
                {
                    StartTime = Variables[EnumVarName.START_TIME].Value;
                    StartMessage = Variables[EnumVarName.START_MESSAGE].Value;
                }
                else
                    throw new Exception("Error while loading the Pause Task settings. " +
                        "Please select a valid Pause Type. Contact Tech Support if error persists.");


                /////////////////////////////////////
                // TaskMode
                /////////////////////////////////////
                // In task mode, the function checks the validity of the variables, assigns tool types and/or liquids, 
                // estimates the volumes required, and estimates the time of the task.
                // The purpose of TaskMode is to adjust what the user sees based on internal settings (i.e. secondary tip)
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = TaskProcedure;  // publish most recently used (latest) task procedure to daltaRa tools

                /// ////////////////////////////////
                // SummaryMode
                /// ////////////////////////////////
                // summary mode is to populate the task detail description for the end user
                if (ProcessMode == EnumProcessMode.SUMMARY)
                {
                    // A scheduled pause leaves estRunTime at -1, so the summary falls to the
                    // start-time text. A timed pause of 0 minutes also lands there, with an empty
                    // StartTime.
                    if (estRunTime > 0)
                    {
                        Summary(String.Format("Pause for {0} minutes", estRunTime));
                        Description(String.Format("Pause workflow for {0} minutes.", estRunTime));
                    }
                    else
                    {
                        Summary(String.Format("Start Workflow at {0}", StartTime));
                        Description(String.Format("Start workflow at {0}", StartTime));
                    }

                    return TaskCompletion.COMPLETED;
                }

                /////////////////////////////////////
                // Estimate
                /////////////////////////////////////
                // The Estimate Task Mode is used to inform the end user of the estimated time to complete the task.
                // This task has no deck positioning effects, so no wfCommand is needed.
                // This task also is not factoring in any transport times. Assumes no transport.
                if (ProcessMode == EnumProcessMode.ESTIMATE)
                {
                    // The estimate adds the pause time in seconds, e.g. 5 min adds 300. A
                    // scheduled start is recorded as a start time, not as added duration.
                    if (estRunTime > 0)
                        WF_RUN_TIME.AddTime(EnumWFRunTime.WF, estRunTime * 60);
                    else if (StartTime != "")
                        WF_RUN_TIME.runTime_ScheduledStartTime = StartTime;
                }

                /// ////////////////////////////////
                // ValidateMode
                /// ////////////////////////////////
                // This function is used to verify the requested user task variables are supported and logical.
                if (ProcessMode == EnumProcessMode.VALIDATE)
                {
                    if (Variables[EnumVarName.PAUSE].Value == "Pause Time" && (PauseMessage == "*" || PauseMessage == String.Empty))
                    {
                        Validate("<point>The Pause Message has not been entered");
                    }

                    // Only exactly 0 is rejected. In Scheduler mode estRunTime is -1, so this
                    // check does not fire, and the PauseMessage check above is skipped because
                    // no pause message is used in that mode.
                    if (estRunTime == 0)
                    {
                        Validate("<point>The Pause Time has not been entered");
                    }
                    return TaskCompletion.COMPLETED;
                }

                /// ////////////////////////////////
                // ExecuteMode
                /// ////////////////////////////////
                // This function is used to retreive the settings from the GUI and pass the
                // information to the generic Liquid Handler Commands classes.  
                if (ProcessMode == EnumProcessMode.EXECUTE)
                {
                    execSw = new System.Diagnostics.Stopwatch();     /// Task-executing Stopwatch
                    long execSwElapsedSec = 0;                       /// Needed for if/then conditionals later
                    execSw.Start();     /// Task-executing Stopwatch start after pre-task stuff completed
                    
                    if (estRunTime > 0)
                    {
                        String message = String.Format("Pauses for {0}", estRunTime);
                        GraphicStatus(message);

                        Msg.dialogMessage = "";
                        // PauseMinutes must be set before PauseSystem_Timer is called.
                        CommandBase.PauseMinutes = estRunTime;
                        CommandBase.PauseSystem_Timer(PauseMessage);  /// Not to be used with ...SchedulerCountdown()
                        execSw.Stop();          /// Stop task-executing SW
                        execSwElapsedSec = execSw.ElapsedMilliseconds / 1000;   // Get task execution run time 
                        // Example: an estimate of 10 min gives 600 s. If the pause ended after 540
                        // s, 60 s is taken off the remaining run time. If it overran, nothing is
                        // adjusted.
                        long estimateSec = Convert.ToInt32(estRunTime * 60);    /// Min min to secs
                                                                                /// Decement remaining time if if task exec time less than estimated
                        if (execSwElapsedSec < estimateSec)
                        {
                            WF_RUN_TIME.SubtractFromRemainingTime(Convert.ToInt32(estimateSec - execSwElapsedSec));
                        }
                        
                    } else if (StartTime != "")
                    {
                        // This next value will come from StartTime with the date of today.
                        double cTicksElapsed = 0;
                        // cTicksElapsed is filled in by reference. A value of 0 or less skips the
                        // countdown entirely, so a start time that has already passed does not
                        // pause the run.
                        double waitTimeSec  = WF_RUN_TIME.GetSecondsToWaitBeforeStartingWorkflow(StartTime, 
                            ref cTicksElapsed);

                        // Added to make sure the workflow doesn't run if start time is before current time.
                        if (cTicksElapsed > 0)
                        {
                            // The tool is parked before the possibly long countdown begins.
                            LockCommands.Instance.PausePark();
                            String message = String.Format("The workflow is scheduled to start at {0} (24-Hour Time)\n{1}",
                                StartTime, StartMessage);
                            // The wait is rounded to whole seconds for the countdown.
                            CommandBase.PauseSeconds = Convert.ToInt32(waitTimeSec);
                            CommandBase.PauseSystem_SchedulerCountdown(message);
                            execSw.Stop();          /// Stop task-executing SW
                            execSwElapsedSec = execSw.ElapsedMilliseconds/1000;   // Get task execution run time 
                            // As with the timed pause, only the unused part of the planned wait is
                            // taken off the remaining run time.
                            if (execSwElapsedSec < waitTimeSec)
                            {
                                WF_RUN_TIME.SubtractFromRemainingTime(
                                    Convert.ToInt32(waitTimeSec - execSwElapsedSec));
                            }

                        }
                    }
                }
                return TaskCompletion.COMPLETED;
            }

            ///////////////////////////
            // Catch Blocks
            ///////////////////////////
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw;
                else
                    throw new Exception(String.Format("[TASK:] {0}|{1}",
                    Name, ex.Message), ex);
            }
            finally
            {
                if (execSw != null)
                {
                    /// Stop execSw, obtain results and compare to expected.
                    execSw.Stop();
                    // The real-versus-estimate comparison runs only for timed pauses in EXECUTE
                    // mode; scheduled waits are not compared.
                    if ((ProcessMode == EnumProcessMode.EXECUTE) && (estRunTime > 0))
                    {
                        double runTime = execSw.Elapsed.TotalSeconds;      /// Stopwatch time in seconds
                        WF_RUN_TIME.eStopWatch realTime =                  /// Object to manage comparisons
                                new WF_RUN_TIME.eStopWatch("Execute()-Pause.cs");
                        // The task's own stopwatch is handed to the comparison object by
                        // reference.
                        realTime.SetInternalStopWatch(ref execSw);         /// Pass external timer
                        realTime.Manage_RealVsEstimate_Comparison(         /// Comparison/Reset
                            "PickupCommand() in LH_Luer.cs",
                            EnumWFRunTime.WF, estRunTime * 60);            /// Est time in seconds
                    }
                }

                // Exit runs last, after the timing bookkeeping, on every path, including thrown
                // exceptions.
                Exit();   // function to run in case an error occurred (i.e. perform a Pop()) 
            }
        }  // end of Execute()

    } /// end of class Pause definition 



    /// <summary>
    /// This task sends an email message
    /// </summary>
    [wfTask]  // attribute used by the workflow editor to determine what to include in the drag and drop tool box
    public class SendEmail : wfTaskBase, IDbXmlPersist
    {

        //////////////////////////////////////////////
        // Task overrides
        //////////////////////////////////////////////
        // ctor - required
        public SendEmail()
            : base() 
        { 
            // must set these
            BitmapName = "SendEmail.bmp";
            TaskID = "TKD020";				
            BaseName = "Send Email";
            SortOrder = gTaskSortOrder.SEND_EMAIL;	// sets the order of the task within its category in the tool box, user can not change the order
            // Hidden from the tool box, so the task is placed only by means other than drag and
            // drop.
            IsVisible = false;				// optional - whether or not the task is visible in the user's tool box, if not set, defaults to true
            EditTaskType = EnumTaskType.TASK_COMMON;		// optional - the type of edit, if not set defaults to Common
            CommonTool = false;				// optional - some tasks are common to many tools, i.e. Dispose Task, defaults to true
            ToolType_Options = new List<EnumToolType> { EnumToolType.STANDALONE };	// optional - the tool type the task is to be sorted under in the tool box
            TaskFunction = LHFunction.DISABLED;  // optional - there are some hard coded cases that need to know the task function for a select liquid handler type

            // has groups matters only for edit type TASK_QUADRANT, TASK_SIXZONE
            HasInputGroup = EnumHasGroup.FALSE; // optional - if the enum is not set, defaults to FALSE
            HasAuxGroup = EnumHasGroup.FALSE;   // optional - if the enum is not set, defaults to FALSE
            HasOutputGroup = EnumHasGroup.FALSE; // optional - if the enum is not set, defaults to FALSE

            TaskQtyValidation = "";            // optional - only needed when task has a multi-volume group setting

            // should always match the ProcessStep attribute
            TaskProcedure = BaseName;
        }

        ///////////////////////////////////////////////////////////////////////////////////////////
        // LoadVariables
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to load the variables and set the constraints for the task
        public override void LoadVariables()
        {
            // Optional variables (have default value if var not exist) are stored in a pool
            // and are requested with the wfVarDef type for configuring the variable.

            try
            {
                // email address
                Variables.Add(new wfTaskVariable(EnumVarName.STRING_EMAIL, EnumDataType.VAR_EMAIL, "Email address",
                    "", 0.2m));

                // email message
                Variables.Add(new wfTaskVariable("PromptMessage", EnumDataType.VAR_STRING, "Email message",
                    "Use Prompt", 0.2m));

            }

            ///////////////////////////
            // Catch Blocks
            ///////////////////////////
            catch (DbException dbe)
            {
                Error(dbe.Message);
            }
            catch (wfException wfe)
            {
                Error(wfe.Message);
            }
        }  // end of LoadVariables()

        ///////////////////////////////////////////////////////////////////////////////////////////
        // AdjustVariables
        ///////////////////////////////////////////////////////////////////////////////////////////
        // In execute mode, the user is allowed to change the value of the wfVariable.Value property
        // (i.e. source liquid but has the potential to change other properties of the variables in
        // the Task.Variables list.
        // This function allows us to adjust the rest of the variables based on the new value of the 
        // updated wf task variable.
        public override void AdjustVariables()
        {
        }

        ///////////////////////////////////////////////////////////////////////////////////////////
        // ExecuteValidation
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to validate the task procedure
        public override TaskCompletion ExecuteValidation()
        {
            // In VALIDATE mode Execute returns NONE, so validating this task never sets Completed.
            TaskCompletion tc = Execute();
            if (tc == TaskCompletion.COMPLETED)
            {
                Completed = true;
            }
            return tc;
        }
        
        ///////////////////////////////////////////////////////////////////////////////////////////
        // Execute
        ///////////////////////////////////////////////////////////////////////////////////////////
        // function to execute the task procedure
        public override TaskCompletion Execute()
        {
            try
            {
                // call generic execute function to retrieve the variables and calculate the quantities to use
                base.Execute();

                // get the variable(s)
                String PromptMessage = Variables["PromptMessage"].Value;

                /// ////////////////////////////////
                // ValidateMode
                /// ////////////////////////////////
                // This function is used to verify the requested user task variables are supported and logical.
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = TaskProcedure;  // publish most recently used (latest) task procedure to daltaRa tools

                if (ProcessMode == EnumProcessMode.VALIDATE)
                {
                    return TaskCompletion.NONE;
                }


                /// ////////////////////////////////
                // ExecuteMode
                /// ////////////////////////////////
                // This function is used to retreive the settings from the GUI and pass the
                // information to the generic Liquid Handler Commands classes.  
                if (ProcessMode == EnumProcessMode.EXECUTE)
                {
                    // The message goes out as a graphic command. No address is passed with it from
                    // this task.
                    Graphic(EnumGraphicCommandID.SEND_EMAIL, PromptMessage);
                }

                return TaskCompletion.COMPLETED;
            }

            ///////////////////////////
            // Catch Blocks
            ///////////////////////////
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw;
                else
                    throw new Exception(String.Format("[TASK:] {0}|{1}",
                    Name, ex.Message), ex);
            }
            finally
            {
                Exit();   // function to run in case an error occurred (i.e. perform a Pop()) 
            }
        }  // end of Execute()
    } // end of class SendEmail definition 



    class Support_BaseProcedures
    {
    }

} // end of namespace daltaRa.Tasks.Support
