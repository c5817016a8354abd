/*
 * Drives a workflow run, summary or validation from the presentation side. Start or
 * StartValidation builds a fresh WorkflowRunThread over the loaded workflow and subscribes to its
 * Completed and WorkflowException events, whose handlers turn the event text into an EnumRunState.
 * Setting State copies the value into CommandBase.RunState and raises RunStateChanging and
 * RunStateChanged around the field update. In RUN mode a background thread polls
 * daltaRaSampler.bumperFaultDuringWFRun and forces AbortImmediately, while audit events record the
 * start, the end and the instrument voltage. A workflow must be loaded or assigned before Start,
 * which dereferences it.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading;

using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.CSPopup;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.PresentationLayer.Debug;
using daltaRa.Presentation.DataModels;
using daltaRa.Workflow;

namespace daltaRa.Presentation.Views
{
    public class WorkflowRunViewController : WorkflowDataModel, IDisposable
    {
        /// <summary>
        /// Text of the last completion or exception event; Stop checks it for "[ABORTED" to decide
        /// whether the end audit event is logged as stopped or complete.
        /// </summary>
        private string m_completionMessage
            = string.Empty;
        // When workflow run thread completes or an expception occurrs
        // Text provies the reason why the thread completed or the exception message

        private WorkflowRunThread m_runThread;
        /// <summary>
        /// Collects router messages received outside RUN mode; Start and StartValidation clear it
        /// before each new thread.
        /// </summary>
        private wfMessageRepository m_messageRepository;

        /// <summary>
        /// Change only through State so that CommandBase.RunState and both events stay in step with
        /// the field.
        /// </summary>
        private EnumRunState m_state
            = EnumRunState.Stopped;

        /// <summary>
        /// Each constructor overwrites this, so it refers to the most recently constructed
        /// instance; PollForBumperFault changes state through it.
        /// </summary>
        public static WorkflowRunViewController self;
        /// <summary>
        /// True only while PollForBumperFault forces AbortImmediately, so that runThread_exception
        /// returns early during that change.
        /// </summary>
        private bool wasBumperFaultSoDontShowErrors = false;

        public event EventHandler<EventArgs> RunStateChanged;
        /// <summary>
        /// Raised before m_state is updated, so handlers reading State still see the old value.
        /// </summary>
        public event EventHandler<EventArgs> RunStateChanging; // before the change

        private wfWorkflow m_workflow;
        /// <summary>
        /// Manual-reset named event: Stop resets it and then waits on it for up to 500 ms. A named
        /// handle can be shared by anything that opens the same name.
        /// </summary>
        private System.Threading.EventWaitHandle m_stopEventWaitHandle;

        private readonly IAuditTrailsService _auditTrailsService;

        /// <summary>
        /// Set by Start and StartValidation; gates message collection, audit output and bumper
        /// polling.
        /// </summary>
        public EnumProcessMode m_processMode;

        /// <summary>
        /// Subscribes to the static wfMessageRouter.Messages event; Dispose removes the handler
        /// only while the repository is still non-null.
        /// </summary>
        public WorkflowRunViewController(DbDataContext dataContext) : base(dataContext)
        {
            self = this;
            m_messageRepository = new wfMessageRepository();
            wfMessageRouter.Messages += wfMessageRouter_Messages;

            m_stopEventWaitHandle = new System.Threading.EventWaitHandle(
              initialState: false,
              mode: System.Threading.EventResetMode.ManualReset,
              name: "StopEventWait"); // registered name used to identify it;

            _auditTrailsService = new AuditTrailsService();
        }

        /// <summary>
        /// Messages arriving in RUN mode are dropped; in every other mode they are kept for
        /// display.
        /// </summary>
        void wfMessageRouter_Messages(object sender, wfMessageEventArgs e)
        {
            if (m_processMode == EnumProcessMode.RUN)
            {
                return;
            }

            m_messageRepository.Add(e);
        }

        /// <summary>
        /// Returns the static instance, which stays null until the first constructor runs.
        /// </summary>
        public static WorkflowRunViewController Self
        {
            get
            {
                if (self == null)
                {
                    return null;
                }
                return self;
            }
        }

        public bool WasBumperFaultSoDontShowErrors
        {
            get
            {
                return wasBumperFaultSoDontShowErrors;
            }
        }

        public string CompletionMessage
        {
            get { return m_completionMessage; }
            set { m_completionMessage = value; }
        }

        public WorkflowRunThread RunThread
        {
            get { return m_runThread; }
        }

        public wfMessageRepository Messages
        {
            get { return m_messageRepository; }
        }

        public EnumRunState State
        {
            get { return m_state; }
            set
            {
                // Assigning the current value does nothing, so no events fire and
                // CommandBase.RunState is left alone.
                if (m_state == value)
                {
                    return;
                }

                if (value == EnumRunState.Stopped || value == EnumRunState.Aborted)
                {
                    DebugHelper.WriteDebugInfo(
                         string.Format(
                         "EnumRunState.Stopped is changing to {0} from {1}. Callee:{2}().",
                         value, m_state, DebugHelper.GetCallingMethodName()));
                }

                // CommandBase.RunState is updated before either event fires, so commands and
                // handlers already see the new state.
                CommandBase.RunState = value;

                FireRunStateChanging();
                m_state = value;
                FireRunStateChanged();
            }
        }

        public wfWorkflow Workflow
        {
            get
            {
                return m_workflow;
            }
            set
            {
                m_workflow = value;
            }
        }

        #region Control Methods

        /// <summary>
        /// Synchronized on an instance method locks on this object. It clears the pause flag and
        /// moves the state to Starting, which mirrors Pause.
        /// </summary>
        [MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        public void Continue()
        {
            CommandBase.Paused = false;
            State = EnumRunState.Starting;
        }

        /// <summary>
        /// Order matters: the router handler is removed before the repository is cleared and
        /// disposed. In RUN mode the bumper poller is asked to exit, given 50 ms (it checks every
        /// 10 ms), and aborted if still alive. The exit flag is then reset so a later Start can
        /// poll again.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // we have some resources to dispose

                if (m_messageRepository != null)
                {
                    wfMessageRouter.Messages -= wfMessageRouter_Messages;

                    m_messageRepository.Clear();
                    m_messageRepository.Dispose();
                    m_messageRepository = null;
                }

                if (m_runThread != null)
                {
                    m_runThread.Dispose();
                    m_runThread = null;
                }

                if (m_stopEventWaitHandle != null)
                {
                    m_stopEventWaitHandle.Close();
                    m_stopEventWaitHandle = null;
                }

                if (m_processMode == EnumProcessMode.RUN)
                {
                    if (pollForBumper != null)
                    {
                        exitBumperPollThread = true;
                        Thread.Sleep(50);
                        if (pollForBumper.IsAlive)
                        {
                            pollForBumper.Abort();
                        }

                        pollForBumper = null;
                    }
                    exitBumperPollThread = false;
                }

                m_workflow = null;
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Hides the base Load, always loading with NoStepsGroups, and caches the result as the
        /// workflow that Start will run.
        /// </summary>
        public new wfWorkflow Load(string workflowID)
        {
            m_workflow = base.Load(workflowID, wfLoadOptions.NoStepsGroups);
            return m_workflow;
        }

        public override wfWorkflow LoadWorkflowRunFile()
        {
            // Caches the loaded run-file workflow so Start and the audit events use it.
            m_workflow = base.LoadWorkflowRunFile();
            return m_workflow;
        }

        /* This should be a start done from the daltaRa.Data layer */
        public void OutputCurrentVoltageToTextFile(string state = "Start", bool stoppedByUser = false)
        {
            // Audit output happens only in RUN mode, so a summary or validation writes no audit
            // events.
            if (m_processMode != EnumProcessMode.RUN)
            {
                return;
            }
            // Find instrument
            string instrumentVoltage;
            // Any failure reading the sampler is treated as an empty voltage.
            try
            {
                instrumentVoltage = daltaRaSampler.Instance.GetHardware(daltaRaSampler.EnumHardware.Instrument_Voltage).ToString().Trim();
            }
            catch
            {
                instrumentVoltage = "";
            }

            // With no voltage reading, the method returns before writing any event at all,
            // including the start and end labels.
            if (instrumentVoltage.Length == 0)
            {
                return;
            }

            // "Start" logs a starting event and "End" logs complete or stopped depending on
            // stoppedByUser. Any other string skips the label and logs only the voltage.
            if (state == "Start")
            {
                _auditTrailsService.AddAuditEvent(
                    m_workflow.Name, EnumAuditEventLabel.AUDIT_STARTING_WORKFLOW.ToString(), m_workflow.Name);
            }

            else if (state == "End")
            {
                if (!stoppedByUser)
                {
                    _auditTrailsService.AddAuditEvent(
                        m_workflow.Name, EnumAuditEventLabel.AUDIT_WORKFLOW_COMPLETE.ToString(), m_workflow.Name);
                }
                else
                {
                    _auditTrailsService.AddAuditEvent(
                        m_workflow.Name, EnumAuditEventLabel.AUDIT_WORKFLOW_STOPPED.ToString(), m_workflow.Name);
                }
            }

            // Written after the label event for every state value, e.g. "End" produces a complete
            // or stopped event followed by the voltage event.
            _auditTrailsService.AddAuditEvent(
                        m_workflow.Name, EnumAuditEventLabel.AUDIT_WORKFLOW_INSTRUMENT_VOLTAGE.ToString(), instrumentVoltage);
        }

        public void Pause()
        {
            CommandBase.Paused = true;
            State = EnumRunState.Pausing;
        }

        public void Start(EnumProcessMode mode)
        {
            // The mode is set first because OutputCurrentVoltageToTextFile checks it; that call
            // writes the start audit event before the validation-error check below, so the event
            // is recorded even when the throw follows.
            m_processMode = mode;

            OutputCurrentVoltageToTextFile();

            // Are we the right mode?
            if (mode == EnumProcessMode.RUN && m_workflow.HasErrors)
            {
                throw new wfException("Workflow has validation errors.");
            }

            m_messageRepository.Clear();

            CommandBase.Paused = false;

            // The previous thread is disposed and replaced, so each start works on its own thread
            // object with its own event subscriptions.
            if (m_runThread != null)
            {
                m_runThread.Dispose();
                m_runThread = null;
            }

            m_runThread = new WorkflowRunThread();

            m_runThread.Completed += runThread_EndOfWorkflow;

            m_runThread.WorkflowException += runThread_exception;
            // Runs before the workflow is handed to the thread because it adds variables to
            // m_workflow in place.
            UpdateVariableVolumes();

            m_runThread.Workflow = m_workflow;

            // Any earlier poller is stopped the same way as in Dispose before a new one is started
            // for this run.
            if (m_processMode == EnumProcessMode.RUN)
            {
                if (pollForBumper != null)
                {
                    exitBumperPollThread = true;
                    Thread.Sleep(50);
                    if (pollForBumper.IsAlive)
                    {
                        pollForBumper.Abort();
                    }
                  
                    pollForBumper = null;
                }
                exitBumperPollThread = false;
                pollForBumper = CommonMethods.CreateThread(new ThreadStart(PollForBumperFault), "PollingForBumperFault");
                pollForBumper.Start();
            }
            // In RUN mode State is set to Starting again after the thread starts; because of the
            // equality check, that assignment only fires events if a handler changed State in
            // between.
            State = EnumRunState.Starting;

            if (mode == EnumProcessMode.RUN)
            {
                SetLastUsedDateTime(m_workflow.Name);

                m_runThread.ProcessMode = mode;
                m_runThread.StartWorkflowRunThread();
                State = EnumRunState.Starting;
            }
            else
            {
                m_runThread.ProcessMode = mode;
                m_runThread.StartWorkflowSummaryThread(); // we do not have to wait for this to complete
                // Summary mode does not wait for its thread and reports Stopped straight away.
                State = EnumRunState.Stopped; // the thread should start immediately and wait for the processRepository.RunTheProcess to complete
            }
        }

        /// <summary>
        /// For each task whose BaseName is "Variable Dispense", ensures one float variable per
        /// output deck object, named with a 1-based index. Existing variables are left untouched.
        /// For example, with ObjectCount 3 and only VariableVolume_2 present, VariableVolume_1 and
        /// VariableVolume_3 are added.
        /// </summary>
        void UpdateVariableVolumes()
        {
            for (int j = 0; j < Workflow.TaskGroups.Count; j++)
            {
                for (int k = 0; k < Workflow.TaskGroups[j].Tasks.Count; k++)
                {
                    daltaRa.Tasks.Common.wfTaskBase t = Workflow.TaskGroups[j].Tasks[k];
                    if (t != null && t.BaseName != null && t.BaseName == "Variable Dispense")
                    {
                        for (int i = 0; i < t.OutputDeckGroup.ObjectCount; i++)
                        {
                            var varName = string.Format("VariableVolume_{0}", i + 1);

                            if (!t.Variables.Contains(varName))
                            {
                                decimal delayValue = 1.2M;
                                // The upper limit of each new variable is the MaxVolume of the
                                // task's tool class, so the range is 0 to that volume in µL.
                                float maxvol = SysData.UofW.ToolClasses.GetSingle(t.ToolClassID).MaxVolume;

                                // we always want to add these, as they're linked to a grid control 
                                Workflow.TaskGroups[j].Tasks[k].Variables.Add(
                                    new daltaRa.Tasks.Common.wfTaskVariable(
                                        varName,
                                        daltaRa.Common.EnumDataType.TypeFloat,
                                        string.Format("Dispense Volume [Tube:{0}] ", i + 1),
                                        0f, maxvol, 0,
                                        "µL",
                                        delayValue));
                                // The value is read from the variables bank and copied to
                                // UndoValue before the bank entry is removed; reversing the order
                                // would lose the stored value.
                                Workflow.TaskGroups[j].Tasks[k].Variables[varName].Value =
                                    t.Variables.LoadFromVariablesBank(varName);
                                Workflow.TaskGroups[j].Tasks[k].Variables[varName].UndoValue =
                                     t.Variables[varName].Value;
                                Workflow.TaskGroups[j].Tasks[k].Variables.RemoveFromVariablesBank(varName);

                                Workflow.TaskGroups[j].Tasks[k].Variables[varName].EditGroup = 1;
                            }
                        }

                    }

                }
            }
        }

        /// <summary>
        /// Validation uses its own thread set to VALIDATE and sets the controller mode to match, so
        /// the end and exception handlers ignore its results.
        /// </summary>
        public void StartValidation()
        {
            m_messageRepository.Clear();
            CommandBase.Paused = false;

            if (m_runThread != null)
            {
                m_runThread.Dispose();
                m_runThread = null;
            }

            m_runThread = new WorkflowRunThread();
            m_runThread.Completed += runThread_EndOfWorkflow;
            m_runThread.WorkflowException += runThread_exception;
            m_runThread.Workflow = m_workflow;
            m_runThread.ProcessMode = EnumProcessMode.VALIDATE;
            m_processMode = EnumProcessMode.VALIDATE;
            // Do a dry run of the validation to calculate the run Time
            // Instead of requiring the user to manually calculate the run time
            // and then validate with that run time in Validation dialog

            // **********1.1 RUN Validation to calculate time
            WF_RUN_TIME.runTime_ScheduledStartTime = "";
            WF_RUN_TIME.runTime_WithoutScheduledWaitTime = 0;
            WF_RUN_TIME.runTime_ScheduledWaitTime = 0;
            AppGlobals.MyActiveTask = "Prolog";
            WF_RUN_TIME.eStopWatch.m_isRunMode = false;
            m_runThread.StartValidationThread();
            WF_RUN_TIME.TASK_DATA.AdjustFinalRunTime();
            //Calculate scheduled wait time and update display, if present
            if (WF_RUN_TIME.runTime_ScheduledStartTime != "")
            {
                WF_RUN_TIME.runTime_WithoutScheduledWaitTime = WF_RUN_TIME.runTime;
                WF_RUN_TIME.runTime_ScheduledWaitTime = (float)WF_RUN_TIME.GetSecondsToWaitBeforeStartingWorkflow(WF_RUN_TIME.runTime_ScheduledStartTime);
            }
            // For example, a 600 s run with a 300 s scheduled wait gives a remaining time of 900
            // s; with no schedule the remaining time equals the run time.
            WF_RUN_TIME.remainTime = WF_RUN_TIME.runTime + WF_RUN_TIME.runTime_ScheduledWaitTime;
        }

        /// <summary>
        /// Checks the global fault flag about every 10 ms and returns quietly once
        /// exitBumperPollThread is set. On a fault it shows the shutdown dialog and clears the
        /// global flag so the next poll does not fire at once. The AbortImmediately change is
        /// wrapped in wasBumperFaultSoDontShowErrors so the exception handler skips it.
        /// </summary>
        public void PollForBumperFault()
        {
            do
            {
                System.Threading.Thread.Sleep(10);
                if (exitBumperPollThread)
                {
                    return;
                }
            }
            while (daltaRaSampler.bumperFaultDuringWFRun == false);

            ExitApp();
            wasBumperFaultSoDontShowErrors = true;
            daltaRaSampler.bumperFaultDuringWFRun = false;
            self.State = EnumRunState.AbortImmediately;
            wasBumperFaultSoDontShowErrors = false;
        }

        /// <summary>
        /// Stops the sampler's running accessories and then shows the shutdown dialog.
        /// </summary>
        private void ExitApp()
        {
            SamplerBase.StopRunningAccessories();
            daltaRa.CSPopup.Helpers.ShowShutdownDialog();
        }

        /// <summary>
        /// Shared with the poll thread; Start and Dispose set it to end polling and reset it
        /// afterwards.
        /// </summary>
        private bool exitBumperPollThread = false;
        private Thread pollForBumper;

        /// <summary>
        /// Releases only the run thread; the router subscription, the repository and the wait
        /// handle stay in place.
        /// </summary>
        public void DisposeThread()
        {
            if (m_runThread != null)
            {
                m_runThread.Dispose();
                m_runThread = null;
            }
        }

        /// <summary>
        /// Needs a run thread to exist, since Cancel is called on it directly. It cancels the
        /// thread, resets the stop event, and beeps if Reset reports failure.
        /// </summary>
        public void Stop()
        {
            DebugHelper.WriteDebug("Command to stop workflow");
            m_runThread.Cancel();

            bool isReset = m_stopEventWaitHandle.Reset();
            if (!isReset)
                Sound.Beep(16000, 75);

            DebugHelper.WriteDebug("Waiting for Stop Event");
            // Waits at most 500 ms and carries on whether or not the event is signalled.
            m_stopEventWaitHandle.WaitOne(500);
            DebugHelper.WriteDebug("After for Stop Event");
            // Passing true here logs the end audit event as stopped rather than complete, based on
            // the stored completion text.
            OutputCurrentVoltageToTextFile("End", m_completionMessage.Contains("[ABORTED") ? true : false);

            DebugHelper.WriteDebug("Setting state to Stopped");
        }
        #endregion Control Methods


        #region Private Methods

        /// <summary>
        /// Throws ArgumentNullException when no workflow has been loaded or assigned.
        /// </summary>
        private void DoPreRunChecks()
        {
            // Do we have a run thread?
            if (m_workflow == null)
            {
                throw new ArgumentNullException("Workflow", "Workflow is null");
            }
        }

        private void FireRunStateChanged()
        {
            if (RunStateChanged != null)
            {
                // Handlers receive null EventArgs, so they must not read the second argument.
                RunStateChanged.Invoke(this, null);
            }
        }

        private void FireRunStateChanging()
        {
            if (RunStateChanging != null)
            {
                RunStateChanging.Invoke(this, null);
            }
        }

        #endregion Private Methods

        #region Events

        private void runThread_EndOfWorkflow(object sender, wfEventArgs e)
        {
            // Results from validation, or while validateMoves is set, change neither the audit
            // trail nor the state.
            if (CommandBase.ProcessMode == EnumProcessMode.VALIDATE
                || AppGlobals.validateMoves)
            {
                return;
            }

            // Reads this run's own message, e.Text, which replaces m_completionMessage below.
            OutputCurrentVoltageToTextFile("End", e.Text.Contains("[ABORTED") ? true : false);

            m_completionMessage = e.Text;

            // If background processes are still queued, the run reports
            // CompletedBackgroundProcessStillRunning instead of Completed.
            if (BackgroundProcesses.BackGroundProcesses.Count > 0)
            {
                State = EnumRunState.CompletedBackgroundProcessStillRunning;
            }
            else
            {
                State = EnumRunState.Completed;
            }
        }

        /// <summary>
        /// Maps the exception text to a state by its prefix: "ABORTED" or "[ABORTED" gives
        /// Disconnected when the sampler is not connected and Aborted otherwise, "STOPPED" gives
        /// Stopped, and anything else gives Broken. For example, "[ABORTED] timeout" with the
        /// sampler connected leads to Stop and then Aborted.
        /// </summary>
        private void runThread_exception(object sender, wfEventArgs e)
        {
            if (wasBumperFaultSoDontShowErrors)
            {
                return;
            }

            // Stored before Stop is called because Stop reads it to choose how the end audit event
            // is labelled.
            m_completionMessage = e.Text;

            EnumRunState state;
            if (e.Text.StartsWith("ABORTED") || e.Text.StartsWith("[ABORTED"))
            {
                if (daltaRaSampler.Instance.IsConnected == false)
                {
                    state = EnumRunState.Disconnected;
                }
                else
                {
                    Stop();
                    state = EnumRunState.Aborted;
                }
            }
            else if (e.Text.StartsWith("STOPPED"))
            {
                Stop();
                state = EnumRunState.Stopped;
            }
            else
            {
                Stop();
                state = EnumRunState.Broken;
            }
            // In validation, Stop has still been called, but the computed state is not applied.
            if (CommandBase.ProcessMode != EnumProcessMode.VALIDATE
                && !AppGlobals.validateMoves)
            {
                State = state;
            }
        }

        private void runThread_stopped(object sender, wfEventArgs e)
        {
            // Stores the event text and reports Stopped without calling Stop or writing audit
            // events.
            m_completionMessage = e.Text;

            State = EnumRunState.Stopped;
        }

        #endregion Events
    }
}
