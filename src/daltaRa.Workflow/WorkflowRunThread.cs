using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using daltaRa.Accessories;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Commands;
using daltaRa.Common;
using static daltaRa.Common.DeckGroups;
using daltaRa.Common.Interfaces_C;
using static daltaRa.Common.ToolData;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.PresentationLayer.Debug;
using daltaRa.Sampler;
using static daltaRa.Sampler.AccessoryRead;
using daltaRa.Tasks.BCReader;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.Shake;


namespace daltaRa.Workflow
{
    /// <summary>
    /// Each instance drives the workflow held in Workflow, which must be assigned before any Start,
    /// Scan or Reset method, since they read m_workflow without a null check. Run state does not
    /// live on the instance: it sits in static members of CommandBase, AppGlobals, WF_RUN_TIME,
    /// DeckData and Msg, so two instances running at once would share it.
    /// </summary>
    public class WorkflowRunThread : IDisposable
    {
        private int m_samplesCompleted = 0;
        /// <summary>
        /// Manual-reset event, created unsignalled and named K_STOP_EVENT_WAIT; as a named Windows
        /// event, any EventWaitHandle opened elsewhere under that name refers to the same kernel
        /// object. Dispose closes it and sets the field to null.
        /// </summary>
        private EventWaitHandle m_stopEventWaitHandle;
        /// <summary>
        /// Set only by StartWorkflowRunThread and exposed by GetWorkflowThread; it stays null when
        /// a run is started through StartWorkflowSummaryThread or StartValidationThread, which run
        /// on the caller's thread.
        /// </summary>
        private Thread m_thread;
        /// <summary>
        /// The workflow being run, read directly by nearly every method below; Dispose sets it to
        /// null, so a run started after Dispose would fail on the first access.
        /// </summary>
        private wfWorkflow m_workflow;
        /// <summary>
        /// Set once disposal has run with disposing true, so repeated Dispose calls do nothing.
        /// </summary>
        private bool m_disposed = false;
        /// <summary>
        /// Name given to the stop event, public so other code can open the same named event.
        /// </summary>
        public const string K_STOP_EVENT_WAIT = "StopEventWait";

        /// <summary>
        /// Previous task run by RunTaskGroup. DetermineTaskDataForValidation compares its name with
        /// the current task to fold repeated passes of one task into a single timing entry. It is
        /// assigned after each RunTask that returns and is carried across task groups.
        /// </summary>
        private wfTaskBase lastTask = null;
        /// <summary>
        /// Whether the missing-tubes dialog may offer 'Ignore Missing Tubes and Continue'.
        /// GetDeckGroupsMissingTubes sets it to true and then changes it by task rules;
        /// CheckMissingTubes reads it right after that call.
        /// </summary>
        private bool _canContinue = true;

        public WorkflowRunThread()
        {
            // Routes every wfMessageRouter message to wfMessage_Messages; the event is reached
            // through the type name, so the router keeps a reference to this instance from here
            // on.
            wfMessageRouter.Messages += new EventHandler<wfMessageEventArgs>(wfMessage_Messages);
            // Manual reset means a Set would leave the event signalled for every waiter until an
            // explicit Reset; initialState false creates it unsignalled.
            m_stopEventWaitHandle = new EventWaitHandle(false, EventResetMode.ManualReset, K_STOP_EVENT_WAIT);
        }

        /// <summary>
        /// Gets the workflow thread.
        /// </summary>
        /// <returns></returns>
        public Thread GetWorkflowThread() { return m_thread; }

        /// <summary>
        /// Raised with an empty message at the end of a RunWorkflow whose try block reaches its
        /// last step.
        /// </summary>
        public event EventHandler<wfEventArgs> Completed;
        /// <summary>
        /// Raised by FireWorkflowException with the error text, for the front end to show.
        /// </summary>
        public event EventHandler<wfEventArgs> WorkflowException;

        /// <summary>
        /// Gets or sets the process mode.
        /// </summary>
        /// <value>The process mode.</value>
        public EnumProcessMode ProcessMode
        {
            // Reads and writes the static CommandBase.ProcessMode, so setting it here changes the
            // mode seen by every command class and every other instance; methods below branch on
            // it to choose between unattended, validation, definition and comms-XML behaviour.
            get { return CommandBase.ProcessMode; }
            set { CommandBase.ProcessMode = value; }
        }

        /// <summary>
        /// Gets or sets the samples completed.
        /// </summary>
        /// <value>The samples completed.</value>
        public int SamplesCompleted
        {
            get { return m_samplesCompleted; }
            set { m_samplesCompleted = value; }
        }

        /// <summary>
        /// Gets or sets the workflow.
        /// </summary>
        /// <value>The workflow.</value>
        public wfWorkflow Workflow
        {
            // Synchronized on an instance accessor locks this object for the call, so the getter,
            // the setter and Cancel do not overlap; methods inside this class read m_workflow
            // directly and do not take that lock.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return m_workflow; }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set { m_workflow = value; }
        }


        /// <summary>
        /// Cancels this instance.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public void Cancel()
        {
        }

        /// <summary>
        /// Connects the specified com port no.
        /// </summary>
        /// <param name="portNo">The com port no.</param>
        /// <returns></returns>
        public bool Connect(iShowConnect sender, int portNo)
        {
            // Connect returns a count, and only a positive one counts as success; even then the
            // serial port must report open. On success the sampler is reset, the caller is told it
            // is connected and a status request is sent before returning true.
            if (daltaRa.Sampler.daltaRaSampler.Instance.Connect(true, false, false) > 0)
            {
                if (daltaRa.Sampler.daltaRaSampler.Instance.SerialPort.IsOpen)
                {
                    daltaRa.Sampler.daltaRaSampler.Instance.Reset();
                    // The caller's view is updated after Reset and before GetStatus, so it already
                    // shows connected if the status request then throws.
                    sender.Show_Connect(true);
                    daltaRa.Sampler.daltaRaSampler.Instance.GetStatus();
                    return true;
                }
            }
            // Reached on both failure paths, a non-positive connect result or a port that is not
            // open: the front end gets ConnectFailed and the caller gets false.
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_ConnectFailed);
            return false;
        }

        public void Continue()
        {

        }

        /// <summary>
        /// Sends the description of the first step of group trask
        /// </summary>
        /// <param name="groupNo">The group no.</param>
        /// <param name="taskNo">The task no.</param>
        /// <param name="item">The item.</param>
        public void Description(int groupNo, int taskNo, string item)
        {
            // Descriptions reach the router only outside unattended mode, so the prolog's scan
            // descriptions appear in definition and validation runs but not during an unattended
            // run.
            if (ProcessMode == EnumProcessMode.eUnAttended) return;  // don't need these messages for these modes
            wfMessageRouter.Description(groupNo, taskNo, item);
        }

        public void DisConnect()
        {
            // Both guards return quietly, so disconnecting with no sampler instance or no port
            // fires no graphic command.
            if (daltaRa.Sampler.daltaRaSampler.Instance == null) return;
            if (daltaRa.Sampler.daltaRaSampler.Instance.SerialPort == null) return;

            // The front end is told it is disconnected before the sampler's port reference is set
            // to null.
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_Disconnected);
            daltaRa.Sampler.daltaRaSampler.Instance.SerialPort = null;
        }

        public void Dispose()
        {
            // Runs the managed cleanup, then tells the garbage collector not to call a finalizer
            // for this object.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected void Dispose(bool disposing)
        {
            // m_disposed is set only inside the disposing branch, so a call with disposing false
            // changes nothing and leaves a later Dispose() free to clean up.
            if (!m_disposed)
            {
                if (disposing)
                {
                    m_workflow = null;
                    if (m_stopEventWaitHandle != null)
                    {
                        // Closing releases this instance's handle to the named event; the null
                        // assignment keeps the close from running a second time.
                        m_stopEventWaitHandle.Close();
                        m_stopEventWaitHandle = null;
                    }
                    m_disposed = true;
                }
            }
        }

        /// <summary>
        /// Runs the workflow on the calling thread.
        /// Errors are handled when an error fires
        /// Logs the Complete message
        /// </summary>
        public void StartWorkflowSummaryThread()
        {
            // The flag is passed to RunWorkflow by reference and not read here. RunWorkflow
            // catches most failures itself, so these catches mainly see what it rethrows: the
            // tool-engage CommandException, a new IOException, an aborted-run Exception, or
            // anything raised in its finally block.
            bool exceptionHappened = false;
            try
            {
                // Unlike StartWFRunThread, no EEPROM write is made first, and the finally block
                // only clears MultiThreadMode: the flow-rate reset, Halt state and command-log CSV
                // steps are not part of this path.
                RunWorkflow(ref exceptionHappened);
            }
            catch (StoppedException e)
            {
                DebugHelper.WriteDebug(string.Format("Workflow {0} aborted", m_workflow.Name));
                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            catch (System.IO.IOException e)
            {
                DebugHelper.WriteDebugError(e.Message);
                wfMessageRouter.Error(e.Message);

                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            catch (wfException e)
            {
                // wfException carries group and task numbers, so the error is routed to that task
                // rather than as a general message.
                DebugHelper.WriteDebugError(e.Message);
                wfMessageRouter.Error(e.GroupNo, e.TaskNo, e.Message);

                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            catch (Exception e)
            {
                // Unlike the catches above it, this one writes nothing to the debug log before
                // routing the message.
                wfMessageRouter.Error(e.Message);

                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            finally
            {
                // RunWorkflow sets MultiThreadMode at its start; clearing it here covers every
                // exit, including an exception from RunWorkflow's own finally block.
                Status.MultiThreadMode = false;
            }
        }
        /// <summary>
        /// Starts the workflow run thread.
        /// </summary>
        public void StartWorkflowRunThread()
        {
            // The helper builds the thread around StartWFRunThread and names it "Workflow",
            // passing the other arguments through as given. Start returns at once, so the caller
            // learns the outcome only through Completed or WorkflowException.
            m_thread = CommonMethods.CreateThread(new ThreadStart(StartWFRunThread), "Workflow", true, ThreadPriority.Normal, true);
            m_thread.Start();
        }

        /// <summary>
        /// Executes the workflow thread ExecuteThread
        /// Errors are handled when an error fires
        /// Logs the Complete message
        /// </summary>
        public void StartWFRunThread()
        {
            bool exceptionHappened = false;
            try
            {
                // Runs before RunWorkflow, so if the EEPROM value cannot be written the run ends
                // before any workflow state, database record or hardware move is touched.
                ForceAllowAutoMotorOff();
                RunWorkflow(ref exceptionHappened);
            }
            catch (ThreadAbortException)
            {
                // A thread abort ends the run without a message or event. The runtime raises
                // ThreadAbortException again when this catch block ends, and the finally block
                // below still runs.
                exceptionHappened = true;

            }
            catch (System.IO.IOException e)
            {
                exceptionHappened = true;
                wfMessageRouter.Error(e.Message);

                // Each catch here routes the message to wfMessageRouter and raises
                // WorkflowException; only the wfException catch also writes the debug log and
                // names the group and task.
                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            catch (CommandException e)
            {
                exceptionHappened = true;
                wfMessageRouter.Error(e.Message);

                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            catch (daltaRa.Database.DbException e)
            {
                exceptionHappened = true;
                wfMessageRouter.Error(e.Message);

                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            catch (wfException e)
            {
                DebugHelper.WriteDebugError(e.Message);
                exceptionHappened = true;
                wfMessageRouter.Error(e.GroupNo, e.TaskNo, e.Message);

                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            catch (Exception e)
            {

                exceptionHappened = true;
                wfMessageRouter.Error(e.Message);

                FireWorkflowException(e.Message);  // Fire workflow exception to front end...
            }
            finally
            {
                // These steps run on every exit of the thread: the automatic flow rate returns to
                // its default, the front end is set to Halt, the command log CSV is written and
                // MultiThreadMode is cleared.
                LH_SPEed.Instance.ResetAutoFlowRateToDefault();

                DebugHelper.WriteDebugInfo("Workflow thread exiting...");
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_SetState, "Halt");
                CommandBase.CommandLogsService.WriteToCommandLogsCSVFile(false);
                Status.MultiThreadMode = false;
            }
        }

        private static void ForceAllowAutoMotorOff()
        {
            // Reads the sampler EEPROM word at 404, the address the error message below names as
            // K_ALLOW_AUTO_MOTOR_OFF; a value of 0 needs no write and returns at once.
            int readEEPROM_asInt = daltaRaSampler.Instance.ReadEEPROM_asInt(404);
            if (readEEPROM_asInt == 0)
                return;

            // Up to three writes of 0, each failed one followed by a 50 ms sleep. Trace: 3, write
            // fails, sleep, --3 gives 2; write fails, sleep, gives 1; write fails, sleep, gives 0
            // and the loop ends, so three failures cost about 150 ms before the throw.
            int numAttempts = 3;

            do
            {
                if (daltaRaSampler.Instance.WriteEEPROMAsInt(404, 0))
                    return;

                Thread.Sleep(50);
            }
            while (--numAttempts > 0);

            string msg = string.Format("Could not set EEPROM value K_ALLOW_AUTO_MOTOR_OFF[Address:{0}] to {1}",
                404, 1);

            DebugHelper.WriteDebugError(msg);

            // The debug log and the StoppedException carry the same text; StartWFRunThread then
            // reports it before RunWorkflow is ever called.
            throw new StoppedException(msg);
        }

        public void StartValidationThread()
        {
            // Times the whole pass; the elapsed seconds go into the closing banner in the finally
            // block.
            Stopwatch sw = Stopwatch.StartNew();
            // Saved so the finally block can put back the caller's demo setting after this pass
            // forces demo mode on.
            var ini_is_demo = Mode.IsDemo;
            try
            {
                // Both flags are set before any reset or scan, so every command issued during the
                // pass runs in demo mode with volume validation on; the finally block clears
                // validateVolumes and restores IsDemo on every exit.
                AppGlobals.validateVolumes = true;
                Mode.IsDemo = true;

                SysOutput.volumeValidationMode.ClearList();
                string timenow = DateTime.Now.ToString("HH:mm:ss");
                SysOutput.volumeValidationMode.WriteLine(
                    "==========================\n"
                    + "Start Volume Validation.\n"
                    + string.Format("Time: {0}\n", timenow)
                    + string.Format("Workflow: {0}\n", m_workflow.Name)
                    + "==========================");

                // The same three resets RunWorkflow performs, in the same order: positions and run
                // ID first, then same-tool links, then tube height corrections.
                ResetWorkflow(m_workflow, 0);
                ResetSameTools(m_workflow);
                ResetCorrectTubeHeights(m_workflow);
                // Set before InitialiseWorkflow so report events written during the pass carry
                // this workflow's ID.
                CommandBase.WorkflowId = m_workflow.WorkflowID;
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Running";
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowProcess = "Volume Validation";

                // Resets tools and rack scan data; no prolog follows, so shaker detection,
                // touch-off probe checks and tube scans are not part of a validation pass.
                InitialiseWorkflow();

                // Links each dispenser task to its probe dispenser; the status request it makes is
                // skipped only in definition mode.
                ScanProbeDispensers();

                // Only in this unit-testing mode is a database run record created and saved here,
                // giving the run ID and report events a record to belong to.
                if (App.Mode == Common.UnitTestingVariables.runWFwoGraphics)
                {
                    //This code is required for Unit Testing
                    byte[] workflowData = m_workflow.GetWorkflowInByteArray();
                    DbWorkflowRun workflowRun = WFData.UofW.WfRun.Create(m_workflow.WorkflowID, m_workflow.Name, workflowData);
                    WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = workflowRun.WorkflowRunID;
                    WF_RUN_TIME.WorkflowRunTimeData.UnitTestValidationWorkflowRunID = workflowRun.WorkflowRunID;
                    WFData.UofW.WfRun.Add(workflowRun);
                    WFData.UofW.WfRun.SaveChanges();
                    WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Started Validation Thread";
                    CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", "");
                    //
                    CommandBase.WorkflowId = m_workflow.WorkflowID;
                    WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Running Validation Test";
                }

                //WF_RUN_TIME time_records
                WF_RUN_TIME.washPumpTime = 0f;
                // washPumpTime and runTime restart at zero, and each of the four overhead
                // categories gets one AddTime entry with the same argument before any task adds
                // time.
                WF_RUN_TIME.runTime = 0f;
                WF_RUN_TIME.AddTime(EnumWFRunTime.PRE_POST_RUN, -1000f);
                WF_RUN_TIME.AddTime(EnumWFRunTime.XCHANGE_TOOL_MOVEMENT, -1000f);
                WF_RUN_TIME.AddTime(EnumWFRunTime.MAGNETIC_STIRRER_IO, -1000f);
                WF_RUN_TIME.AddTime(EnumWFRunTime.ALL_OVERHEADS_accounted, -1000f);
                //

                //WF_RUN_TIME
                for (int i = 0; i < m_workflow.DeckGroups.Count; i++)
                    if (m_workflow.DeckGroups[i] != null)
                    {
                        // Each deck object of each non-null group adds one tube height detection
                        // entry and one count. Example: groups of 24 and 12 objects raise
                        // totalObjectDetectionCountForWorkflow by 36 and make 36 AddTime calls.
                        int objCnt = m_workflow.DeckGroups[i].DeckObjects.Count();
                        if (objCnt > 0)
                        {
                            for (int j = 0; j < objCnt; j++)
                            {
                                WF_RUN_TIME.totalObjectDetectionCountForWorkflow++;

                                WF_RUN_TIME.AddTime(EnumWFRunTime.TUBE_HEIGHT_DET, -1000f);
                            }
                        }
                    }

                // Group detection time scales with the number of workflow racks at positions below
                // 16. Example: racks at positions 0, 5 and 18 count 2, adding 2 × GROUP_DETECT.
                WF_RUN_TIME.AddTime(EnumWFRunTime.GROUP_DETECT,
                    WF_RUN_TIME.GROUP_DETECT * m_workflow.WFRacks_List.Where(r => r.Position < 16).Count());
                //

                this.RunWorkflowCore();
                // The task groups run first, then the epilog as in a normal run; ProcessMode
                // decides which of the epilog's waits and moves apply.
                this.DoWorkflowEpilogCommands();
            }
            catch (Exception ex)
            {
                // The full exception, stack trace included, goes to the validation output before
                // the message is trimmed.
                SysOutput.volumeValidationMode.AddLine(string.Format("EXCEPTION:: {0}", ex));

                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Error";

                // The text is cut at the first "[COMMAND:]". Example: "...volumes: \nTip not found
                // [COMMAND:]move data" becomes "...volumes: \nTip not found ".
                string removed_msg = AppGlobals.RemoveUnexpectedExceptionMessage(ex);
                string exception_msg = "Error Detected while validating volumes: \n" + removed_msg;

                if (exception_msg.Contains("[COMMAND:]"))
                {
                    int startIndex = exception_msg.IndexOf("[COMMAND:]");
                    exception_msg = exception_msg.Remove(startIndex, exception_msg.Length - startIndex);
                }
                // RunTask writes the running group and task into WorkflowRunTimeData and sets both
                // back to -1 only after Execute returns, so after a task failure they still name
                // it; -1/-1 marks that no task was mid-run.
                if (WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex == -1 && WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup == -1)
                {
                    wfValidator.ValidationStatus status = new wfValidator.ValidationStatus();
                    // Both branches store the text with the same "<point>" prefix.
                    status.ErrorText = "<point>" + exception_msg;
                    wfValidator.GeneralError_Validation_Status.Add(status);
                }
                else
                {
                    // Indexed by group and then by task position, using the indexes RunTask left
                    // in WorkflowRunTimeData.
                    wfValidator.Validation_Status[
                        WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex][WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup].ErrorText =
                        "<point>" + exception_msg;
                }

                CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", exception_msg);

                // A new plain Exception carries the trimmed text, so callers see neither the
                // original type nor its stack trace; the finally block runs as it leaves.
                throw new Exception(exception_msg);
            }
            finally
            {
                // The unit-testing mode keeps the final state and records it as a report event;
                // otherwise groups, same-tool links and tube height corrections are reset again so
                // positions the validation pass advanced do not carry into the next run.
                if (App.Mode == Common.UnitTestingVariables.runWFwoGraphics)
                {
                    WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Workflow Validation Completed";
                    CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", "");
                }
                else
                {
                    this.ResetWorkflow(m_workflow, 0);
                    ResetSameTools(m_workflow);
                    ResetCorrectTubeHeights(m_workflow);
                }

                AppGlobals.validateVolumes = false;
                Mode.IsDemo = ini_is_demo;

                sw.Stop();
                // Flushes the collected lines, then writes the closing banner; elapsed time is
                // milliseconds / 1000, so 12345 ms prints as 12.345s.
                SysOutput.volumeValidationMode.WriteAll();
                SysOutput.volumeValidationMode.WriteLine("==========================\n"
                 + "End of Volume Validation.\n"
                 + string.Format("Execution time: {0}s\n", ((double)sw.ElapsedMilliseconds) / 1000.0)
                 + "==========================");
                // Report events and the command log CSV are written on every exit, after a failure
                // too.
                CommandBase.SaveWFReportEvents();

                CommandBase.CommandLogsService.WriteToCommandLogsCSVFile(false);
            }
        }

        private void CommandBase_Executing(object sender, EventArgs e)
        {

        }

        private void DoWorkflowEpilogCommands()
        {
            // Runs after the task groups: wait for vortex mixers, wait for the magnetic stirrer,
            // raise the sampler and put the tool away, then lock. RunWorkflow calls it only in
            // unattended mode; StartValidationThread calls it in validation, where both waits are
            // skipped.
            AppGlobals.MyActiveTask = "Epilog";
            WF_RUN_TIME.WorkflowRunTimeData.WorkflowProcess = "Finalising - EpiLog";

            // The epilog marker goes to the raw command log only in unattended runs.
            if (ProcessMode == EnumProcessMode.eUnAttended)
                SysDebugCommandsRaw.WriteEpilogRunEntry();

            //*********************************************
            //1) wait until the vortex mixer to stop
            //*********************************************
            if (AppGlobals.VortexMixer.workflowRequiresVortexMixer)
                if (ProcessMode != EnumProcessMode.eValidation) // validate volumes
                {
                    // Demo mode has no mixer status to query, so a fixed deceleration sleep comes
                    // first and the static shaking flag is then polled every 30 ms until it
                    // reports none.
                    if (Mode.IsDemo)
                    {
                        bool still_shaking = false;

                        if (CommonSettings.SimulationMode == true)
                            Thread.Sleep(2000);     //approximation of deceleration time in Simulation Mode
                        else
                            Thread.Sleep(1000);     //approximation of deceleration time in Demo Mode

                        do
                        {
                            Thread.Sleep(30);
                            still_shaking = _7505.AnyVortexMixersStillShaking();

                        } while (still_shaking);
                    }
                    else // normal run mode
                    {
                        bool all_stopped = false;
                        int stopped_cnt = 0;
                        // One _7505 object queries every bay; the bay addresses come from
                        // GetWorkflowVortexMixers, which InitShaker_Check filled through
                        // SetWorkflowVortexMixers during the prolog.
                        _7505 cls_7505 = new _7505();
                        _7505.VORTEX_MIXER_STATE sta = _7505.VORTEX_MIXER_STATE.UNKNOWN;

                        List<Int16> bays = AppGlobals.VortexMixer.GetWorkflowVortexMixers();

                        do
                        {
                            for (int i = 0; i < bays.Count; i++)
                            {
                                sta = cls_7505.VortexMixerStatus(bays[i], 1, 1, true, true); //speed and moving checks

                                if (sta != _7505.VORTEX_MIXER_STATE.RUN_VORTEX_MIXER && sta != _7505.VORTEX_MIXER_STATE.BUSY)
                                    stopped_cnt++;

                                // stopped_cnt counts bays whose state is neither
                                // RUN_VORTEX_MIXER nor BUSY (the states the accessory's own
                                // wait for the end of shaking loops on). The wait ends only when
                                // that count equals the number of configured vortex mixers. The
                                // count restarts at zero on every 30 ms pass.
                                if (stopped_cnt == AppGlobals.VortexMixer.Count())
                                    all_stopped = true;
                            }

                            // Example: with two configured mixers, a pass where one bay still
                            // reports BUSY leaves stopped_cnt at 1, so the loop sleeps and polls
                            // again; the first pass where both report another state reaches 2 and
                            // ends the wait.
                            System.Threading.Thread.Sleep(30);
                            stopped_cnt = 0;
                        } while (all_stopped != true);
                    }
                }

            //*********************************************
            //2) wait for the magnetic stirrer to stop
            //*********************************************
            if (ProcessMode != EnumProcessMode.eValidation && CommandBase.StirrerIsRequiredByWorkflow)
                // validate volumes
                if (Mode.IsDemo)
                {
                    // In demo mode the stirrer comms object waits for its simulated idle state.
                    MagneticStirrerComms MSComms = new MagneticStirrerComms();
                    MSComms.Demo_WaitForIdle();
                }
                else
                    // not if a prior thread error occurred
                    if (MagneticStirrerComms.wasException == false && MagneticStirrerComms.threadError.Length < 1)
                    {
                        MagneticStirrerComms MSComms = new MagneticStirrerComms();
                        // A real stirrer is waited on only when MagneticStirrerComms recorded no
                        // exception and no thread error earlier in the run.
                        MSComms.WaitForIdle(false);
                    }
            //*********************************************

            try
            {
                //************************************************
                // 3. Return sampler to the top and remove tool...
                //************************************************
                if (CommandBase.ActiveSubToolClass != null)
                {
                    // move to top again...
                    MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, 0f, Speed.Z, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.Auto);

                    // When a sub-tool is on, the head first moves up at Z speed; if the active
                    // tool is an SPE tool, the cartridge is then discarded to its rack before the
                    // controller is parked.
                    if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.SPEED)
                        LH_SPEed.Instance.DiscardSPEedToRack();
                }
                // ParkController runs whenever a tool is active, whether or not a sub-tool was.
                if (CommandBase.ActiveTool != null)
                    ToolManager.Instance.ParkController();
                //************************************************
                // 5. When processing is complete, lock the system...
                //************************************************
                if (daltaRaSampler.Instance.IsInitialized == true)
                {
                    // Only an initialised sampler is locked; the message goes through Graphic, so
                    // it is shown only in unattended mode.
                    this.Graphic(EnumGraphicCommandID.cWF_GR_SystemMessage, "Locking the System");
                    LockCommands.Instance.LockSystem();

                    // While background processes remain, the front end is told End|Wait instead of
                    // End|Task.
                    if (daltaRa.Common.BackgroundProcesses.BackGroundProcesses.Count > 0)
                    {
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_Begin, "End|Wait,");
                    }
                    else
                    {
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_Begin, "End|Task,");
                    }
                }
                else
                {
                    if (daltaRaSampler.Instance.IsInitialized == false)
                    {
                        // NotStart tells the front end the run ended with the sampler not
                        // initialised.
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_Begin, "NotStart|Task,");
                    }
                }
                //************************************************
            }
            finally
            {
                //make sure these cleared...AFTER any extra track travel for individual tasks...
                AppGlobals.touchSensorUsed = false;

                // The next unattended run's stopwatch writes its header again.
                if (ProcessMode == EnumProcessMode.eUnAttended)
                    WF_RUN_TIME.eStopWatch.m_writeHeader = true;

                // These resets run even when a wait or move above threw, so the next run starts
                // with the touch sensor flag and the vortex mixer statics cleared.
                _7505.ResetAnyStaticVarsSoWeAreReadyForNextRun();
            }
            // Reached only when the try block finished; after an exception the report events are
            // saved by the caller's finally block instead.
            CommandBase.SaveWFReportEvents();
        }

        /// <summary>
        /// List of all probe dispensers in use
        /// </summary>
        /// <param name="taskList"></param>
        /// <returns></returns>
        public List<ProbeDispenser> CheckProbeDispenserExists(List<wfTaskBase> taskList, List<ProbeDispenser> ProbeDispensers)
        {
            // Only tasks whose AuxRackFunction is "DISPENSER" are checked. Their aux group's start
            // rack must lie in 17..21, or the whole check throws and shows the position as
            // StartRack + 1, so StartRack 16 appears as Position 17.
            List<ProbeDispenser> usedProbeDispensers = new List<ProbeDispenser>();
            for (int i = 0; i < taskList.Count; i++)
            {
                if (taskList[i].AuxRackFunction == "DISPENSER")
                {
                    if (taskList[i].AuxDeckGroup.StartRack > 16 && taskList[i].AuxDeckGroup.StartRack < 22)
                    {
                        int taskPos = taskList[i].AuxDeckGroup.StartRack;
                        // The serial port comes from the configured accessory of the group's rack
                        // class at that position; a dispenser matches only when both position and
                        // port agree.
                        int serialPort = SysData.UofW.Accessories.GetSingleByClassAndPosition(taskList[i].AuxDeckGroup.RackClassID, taskPos).SerialPort;
                        for (int j = 0; j < ProbeDispensers.Count; j++)
                        {
                            if (ProbeDispensers[j].probeDisepenserAccessoryPosition == taskPos && ProbeDispensers[j].probeDisepenserAccessorySerialPort == serialPort)
                            {
                                // Every match is added, so two tasks using the same dispenser add
                                // it twice and it later gets two status requests; when several
                                // dispensers match, the task keeps the last index.
                                taskList[i].UsedProbeDispenserIndex = j;
                                usedProbeDispensers.Add(ProbeDispensers[j]);
                            }
                        }
                    }
                    else
                    {
                        throw new Exception(
                            string.Format("{0}A Probe Dispenser is configured in an invalid position (Position {1}) in the accessories area. {2}Please select a different position for the Probe Dispenser in the Accessories Interface.", Environment.NewLine, taskList[i].AuxDeckGroup.StartRack + 1, Environment.NewLine));
                    }
                }
            }
            // An empty list means no task uses a configured dispenser.
            return usedProbeDispensers;
        }

        /// <summary>
        /// Resetting all variables to check every Probe Dispenser.
        /// If a Probe Dispenser if found in the config then it is added to the 
        /// ACCS list to be checked comprehensively further down.
        /// </summary>
        public void ResetXTDispenserSettingsForScan()
        {
            // Empties the static dispenser list and marks no dispenser active or previous (-1)
            // before ScanProbeDispensers refills it from the accessory configuration.
            XT_Dispenser.Instance.ACCs.Clear();
            XT_Dispenser.ActivePDIndex = -1;
            XT_Dispenser.PreviousPDIndex = -1;
            XT_Dispenser.PDUsedInAdjacentTasks = false;
            XT_Dispenser.PDUsedInPreviousTask = false;
        }

        /// <summary>
        /// Requests the status of each probe dispenser used by the workflow.
        /// </summary>
        public void ScanProbeDispensers()
        {
            // The coupling position is set to this fixed value at the start of every scan.
            XT_Dispenser.pPosToOpenXChangeToolCoupling = 60f;
            ResetXTDispenserSettingsForScan();


            // Find if Probe Dispenser exists and of what type
            foreach (var dbAccessory in SysData.UofW.Accessories.GetAllProbeDispensers().ToList())
            {
                // One entry per configured probe dispenser, in repository order; their positions
                // in ACCs become the UsedProbeDispenserIndex values stored on the tasks.
                XT_Dispenser.Instance.ACCs.Add(new ProbeDispenser(dbAccessory.ClassID, dbAccessory.Position, dbAccessory.SerialPort));
            }

            List<ProbeDispenser> usedProbeDispensers = CheckProbeDispenserExists(m_workflow.GetTaskList(), XT_Dispenser.Instance.ACCs);

            // Definition mode still links tasks to dispensers but sends no status request to the
            // hardware.
            if (CommandBase.ProcessMode == EnumProcessMode.eDefinition)
                return;

            if (usedProbeDispensers.Count > 0)
            {
                foreach (var dispenser in usedProbeDispensers)
                {
                    // The missing home sensor and no-tip-coupled errors are ignored for this
                    // status request only.
                    List<ProbeDispenser.enumError> ignoreErrorForThisCall = new List<ProbeDispenser.enumError>
                    {
                        ProbeDispenser.enumError.MISSING_HOME_SENSOR,
                        ProbeDispenser.enumError.NO_TIP_COUPLED_TO_WORKBASE
                    };
                    dispenser.GetStatusReply(true, ignoreErrorForThisCall);
                }
            }
        }

        /// <summary>
        /// Performs pre-run checks on the system
        /// </summary>
        private void DoWorkflowPrologCommands()
        {
            // The order is fixed: scheduler prompt, vortex mixer detection, probe dispensers,
            // touch-off probe, stirrer remote mode, optional height clearing, tube height scan or
            // sub-rack height fix, tube scan and the per-group tube check. Each step can stop the
            // run with StoppedException before the next one touches hardware.
            AppGlobals.MyActiveTask = "Prolog";
            WF_RUN_TIME.WorkflowRunTimeData.WorkflowProcess = "Initialisation - ProLog";

            // Runs before anything moves, so stopping at the scheduler prompt leaves the deck
            // untouched.
            ConfirmSchedulerTasksScheduledTime(this.Workflow.GetTaskList());

            try
            {
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_MessageBox, "");

                if (CommandBase.ProcessMode != EnumProcessMode.eDefinition)
                {
                    // InitShaker_Check returns false only when the user cancels its retry dialog,
                    // which also sets IsCancelledMsg, so the STOPPED text normally carries that
                    // cause.
                    if (InitShaker_Check(DeckData.gWFRacks) == false)
                    {
                        if (CommandBase.IsCancelledMsg == "")
                            throw new StoppedException(string.Format("STOPPED {0}", "Vortex Mixer Initialisation Failed."));
                        else
                            throw new StoppedException(string.Format("STOPPED {0}", CommandBase.IsCancelledMsg));
                    }
                    AppGlobals.VortexMixer.PrintAllData();
                }

                // Locate Probe Dispensers to grab info
                ScanProbeDispensers();

                // if we are using needle tip touch sensor  must have Touch Off Probe connected
                CheckTouchOffProbe();

                //*********************************************
                //check if the Stirrer is in the Remote Mode and if not enable it to accept remote commands
                //*********************************************
                if (CommandBase.ProcessMode != EnumProcessMode.eDefinition)
                {
                    //Stirrer Object
                    MagneticStirrer Stirrer = new MagneticStirrer();
                    // Skipped in definition mode, like the vortex mixer check above.
                    Stirrer.CheckIfInRemoteMode(m_workflow.GetTaskList());
                }

                //******************************************
                // 1. Do Custom Task or ALL Racks
                //******************************************
                if (m_workflow.ClearRackObjHeights)
                    ClearRackheights(DeckData.gWFRacks);

                // tool sense...
                if (m_workflow.EnableToolScan || Mode.IsDemo)
                {
                    // EnableToolScan and EnableRackScan are loaded from settings at the start of
                    // RunWorkflow; in demo mode both descriptions are sent whatever the settings
                    // say.
                    Description(-1, 0, "Scan the deck for installed tools.");
                }


                //******************************************
                // 2. Do All Racks
                //******************************************
                if (m_workflow.EnableRackScan  || Mode.IsDemo)
                {
                    Description(-1, 0, "Scan the deck for workflow racks.");
                }

                //******************************************
                // 4. Default to workflow tube height, or detect tube height?
                //******************************************
                if (m_workflow.EnableGetTubeHeights || ForcedHeightScan())
                {
                    // Heights are scanned when the setting is on or a used rack has [FORCEDHEIGHT]
                    // in its CommsType; otherwise FixShakerSubRackHeight adds each rack's
                    // accessory height offset to its object height instead.
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_MessageBox, "Detecting Tube Heights");

                    // Scan racks for tubes height...
                    ScanRacksforTubeHeights();
                }
                else
                    FixShakerSubRackHeight();

                //****************************************************
                // 5. Do custom Racks or All Racks
                //****************************************************

                bool scanForced = ForcedTubeScan();

                // ForcedTubeScan was called before this test, so its flag changes (NeedToPreScan
                // and PreScanned on ScanForced groups) happen even when EnableTubeScan is already
                // true.
                if (m_workflow.EnableTubeScan || scanForced)// go to detectionning page
                {
                    ScanRacksforTubes(scanForced);
                }
                // Runs in every mode; its own setting decides whether it checks anything, and
                // outside unattended mode the racks carry no group indexes to check.
                CheckTubeExistsForEachGroup(DeckData.gWFRacks);
            }
            finally
            {
                // Report events written during the prolog are saved even when a step throws.
                CommandBase.SaveWFReportEvents();
            }
        }

        public static void ConfirmSchedulerTasksScheduledTime(List<wfTaskBase> tasks)
        {
            // Only unattended runs are checked; each Pause task with PAUSE_ACTION "Scheduler" is
            // examined separately, so two such tasks can raise two prompts.
            if (CommandBase.ProcessMode != EnumProcessMode.eUnAttended)
                return;

            char delimiter = ':';

            for (int i = 0; i < tasks.Count; i++)
            {
                if (tasks[i].BaseName == "Pause" && tasks[i].Variables.Contains(EnumVarName.PAUSE_ACTION) && tasks[i].Variables[EnumVarName.PAUSE_ACTION].Value == "Scheduler")
                {
                    // The current time is formatted as two-digit "HH:MM" and parsed back the same
                    // way as the scheduled time.
                    string timenow = string.Format("{0:00}:{1:00}", DateTime.Now.Hour, DateTime.Now.Minute);
                    // PAUSE_CUSTOM_TIME is read as "HH:MM": "08:30" gives Hour 8 and Min 30. A
                    // value without ':' makes index [1] throw IndexOutOfRangeException, and a
                    // non-numeric part throws FormatException; either ends the run.
                    int Hour = Convert.ToInt16(tasks[i].Variables[EnumVarName.PAUSE_CUSTOM_TIME].Value.Split(delimiter)[0]);
                    int Min = Convert.ToInt16(tasks[i].Variables[EnumVarName.PAUSE_CUSTOM_TIME].Value.Split(delimiter)[1]);
                    int HourNow = Convert.ToInt16(timenow.Split(delimiter)[0]);
                    int MinNow = Convert.ToInt16(timenow.Split(delimiter)[1]);

                    // The prompt appears only when the current time of day is at or past the
                    // scheduled time.
                    if (HourNow > Hour || (HourNow == Hour && MinNow >= Min))
                    {
                        string timeRemaining = "";
                        double timeleftinSec = 0;

                        // The helper fills timeleftinSec by reference from the same "HH:MM" value.
                        WF_RUN_TIME.GetSecondsToWaitBeforeStartingWorkflow(tasks[i].Variables[EnumVarName.PAUSE_CUSTOM_TIME].Value, ref timeleftinSec);

                        int inttimeleft = Convert.ToInt32(timeleftinSec);
                        string labelHour;
                        string labelMinute;
                        string labelSecond;
                        // The shown figures are 23, 59 and 59 minus the hour, minute and second
                        // parts of the returned seconds. Trace: 3725 s has 1 hour, 62 minutes in
                        // all so 2 remain, and 5 seconds, giving "22 hours 57 minutes and 54
                        // seconds remaining". The hour label is singular for 0 and 1.
                        if ((23 - (inttimeleft / 60 / 60)) > 1)
                        {
                            //this also covers 0 (1 hours remaining == 0 hours & 1 minutes remaining)
                            labelHour = "hours";
                        }
                        else
                        {
                            labelHour = "hour";
                        }

                        // Minute and second labels are singular only for a value of exactly 1; 0
                        // and values above 1 take the plural.
                        if (((59 - ((inttimeleft / 60) % 60)) > 1) || ((59 - ((inttimeleft / 60) % 60)) == 0))
                        {
                            //this also covers 0 (1 minutes remaining == 0 minutes & 1 seconds remaining)
                            labelMinute = "minutes";
                        }
                        else
                        {
                            labelMinute = "minute";
                        }

                        if ((59 - (inttimeleft % 60)) > 1 || (59 - (inttimeleft % 60)) == 0)
                        {
                            labelSecond = "seconds";
                        }
                        else
                        {
                            labelSecond = "second";
                        }

                        timeRemaining = String.Format("{0} {3} {1} {4} and {2} {5} remaining", (23 - (inttimeleft / 60 / 60)), (59 - ((inttimeleft / 60) % 60)), (59 - (inttimeleft % 60)), labelHour, labelMinute, labelSecond);


                        // Text and buttons travel in one string: the message, a comma, then the
                        // button labels separated by '|'.
                        string message = String.Format("Scheduler Task Warning{2}{2}This workflow is scheduled to start at: {0} ({1}){2}If this is correct click 'Run Workflow'...,Run Workflow|Stop Workflow to Edit Scheduled Time", tasks[i].Variables[EnumVarName.PAUSE_CUSTOM_TIME].Value, timeRemaining, System.Environment.NewLine);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_DialogShowMessageBox, message);

                        daltaRa.Common.Msg.dialogReply = DialogResult.None;
                        AppGlobals.pauseWorkflowAndWaitForUserResponse = true;

                        try
                        {
                            // Polls every 50 ms with no timeout, comparing dialogMessage with the
                            // upper-cased button labels; any other value keeps waiting.
                            while (true)
                            {
                                Thread.Sleep(50);
                                if (daltaRa.Common.Msg.dialogMessage == "Run Workflow".ToUpper())
                                    break;
                                else if (daltaRa.Common.Msg.dialogMessage == "Stop Workflow to Edit Scheduled Time".ToUpper())
                                {
                                    //stop workflow 
                                    daltaRa.Common.Msg.dialogMessage = "";
                                    // dialogMessage is cleared before the throw so the next dialog
                                    // does not see this answer; IsCancelledMsg holds the cause
                                    // shown to the user while the exception only says STOPPED.
                                    CommandBase.IsCancelledMsg = string.Format("Cause: Stopped by User - Scheduler Task requires new scheduled start time.");
                                    throw new StoppedException("STOPPED");
                                }
                            }
                        }
                        finally
                        {
                            // The pause flag is lowered whether the user chose to run or to stop.
                            AppGlobals.pauseWorkflowAndWaitForUserResponse = false;
                        }

                    }
                }
            }
        }

        private void CheckTouchOffProbe()
        {
            // Starts false so the flag is true only after the configured input reads "1" during
            // this run.
            AppGlobals.touchOffProbeConnected = false;

            // A check is needed only in a real unattended run with the needle tip touch sensor
            // enabled and at least one task using the touch-off probe tool.
            if (TouchOffProbeConnectionCheckRequired() == false)
                return;

            daltaRaSampler.EnumHardware sensorPort = LH_Luer.Instance.GetTouchOffProbePortAsEnumHardwareConstant();
            // The configured port must map to the TouchOffProbe hardware constant; any other value
            // stops the run with the configuration message.
            if (sensorPort != daltaRaSampler.EnumHardware.TouchOffProbe)
            {
                string msg = "The workflow requires a Touch Off Probe. Could not communicate with the Touch Off Probe through the configured Digital Input Port.\nPlease make sure its Communications Port is correctly configured in Accessories Configuration.";
                CommandBase.IsCancelledMsg = msg;
                throw new StoppedException(string.Format("STOPPED {0}", msg));
            }

            // A reading of "1" on that input means the probe answers, and no dialog is shown.
            if (daltaRaSampler.Instance.GetHardware(sensorPort) == "1")
            {
                AppGlobals.touchOffProbeConnected = true;
                return;
            }

            // Each outer pass shows the Retry|Cancel dialog with the reply cleared, and the inner
            // loop polls every 200 ms. Retry re-reads the input: "1" returns, anything else breaks
            // out to show the dialog again. Cancel ends both loops.
            do
            {
                String message;
                Msg.dialogReply = DialogResult.None;
                message = "Touch Off Probe not found!\nCheck cabling then 'Retry' connection or 'Cancel' workflow.";
                string buttons = string.Format("{0},Retry|Cancel", message);

                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_DialogShowMessageBox, buttons);

                do
                {
                    Thread.Sleep(200);
                    if (Msg.dialogReply == DialogResult.Retry)
                        if (daltaRaSampler.Instance.GetHardware(sensorPort) == "1")
                        {
                            AppGlobals.touchOffProbeConnected = true;
                            return;
                        }
                        else
                            break;

                } while (Msg.dialogReply != DialogResult.Cancel);

            } while (Msg.dialogReply != DialogResult.Cancel);

            // Only Cancel reaches this point; the cause and the exception carry the same text.
            CommandBase.IsCancelledMsg = string.Format("Workflow requires Touch Off Probe. Touch Off Probe not found.");
            throw new StoppedException(string.Format("STOPPED {0}", "Workflow requires Touch Off Probe. Touch Off Probe not found."));
        }

        /// <summary>
        /// Demo mode, a mode other than unattended and a disabled needle tip touch sensor each rule
        /// the check out before the task list is scanned for a touch-off probe task.
        /// </summary>
        private bool TouchOffProbeConnectionCheckRequired()
        {
            if (Mode.IsDemo)
                return false;

            if (ProcessMode != EnumProcessMode.eUnAttended)
                return false;

            if (AppGlobals.useNeedleTipTouchSensor == false)
                return false;

            var tasks = m_workflow.GetTaskList();

            for (int i = 0; i < tasks.Count; i++)
            {
                if (tasks[i].ToolType == EnumToolType.TOUCH_OFF_PROBE)
                    return true;
            }

            return false;
        }

        private void FixShakerSubRackHeight()
        {
            float Top_To_Vial_Height = 0;

            // Only deck positions 0..15 are adjusted, and racks whose accessory offset is 0 or
            // less keep their heights.
            for (int i = 0; i <= 15; i++)
            {
                if (DeckData.gWFRacks[i] != null)
                    if (DeckData.gWFRacks[i].Position > -1)
                    {
                        Top_To_Vial_Height = daltaRa.Commands.Accessories.Instance.GetHeightOffsetForRack(DeckData.gWFRacks[i]);
                        if (Top_To_Vial_Height > 0f)
                        {
                            DeckData.gWFRacks[i].HeightOffset = Top_To_Vial_Height;

                            // A negative ObjHeight means unset, so the height becomes offset plus
                            // the rack class's default object height; otherwise the offset is
                            // added. Example: offset 12.5 with ObjHeight -1 and default 40 gives
                            // 52.5; with ObjHeight 45 it gives 57.5. A second call adds the offset
                            // again.
                            if (DeckData.gWFRacks[i].ObjHeight < 0)
                                DeckData.gWFRacks[i].ObjHeight = Top_To_Vial_Height + DeckData.gWFRacks[i].RackClass.DefaultObjectHeight;
                            else
                                DeckData.gWFRacks[i].ObjHeight += Top_To_Vial_Height;
                        }
                    }
            }
        }

        /// <summary>
        /// Checks if any workflow rack contains a rack Type code with a '[FORCEDHEIGHT]' in the 'HeightDetection' segment...
        /// </summary>
        /// <returns></returns>
        private bool ForcedHeightScan()
        {
            // Reads indexes 0..22, so gWFRacks must hold at least 23 entries; returns at the first
            // used rack whose CommsType contains [FORCEDHEIGHT].
            for (int i = 0; i <= 22; i++)
            {
                if (DeckData.gWFRacks[i].Position > -1 && DeckData.gWFRacks[i] != null)
                    if (DeckData.gWFRacks[i].IsUsedByWorkflow)
                        if (DeckData.gWFRacks[i].RackClass.CommsType.Contains("[FORCEDHEIGHT]"))
                            return true;
            }
            return false;
        }

        private void ResetTubesToScanForHeight(List<DbRack> racks)
        {
            // Only racks at a set position up to 15 are reset: both scan lists are emptied, then
            // slot 0 is seeded with the values shown and group -1. ScanRacksforTubeHeights skips
            // slots whose group is -1, so a rack no group claims is not scanned.
            foreach (DbRack rack in racks)
                if (rack != null)
                    if (rack.Position != -1 && rack.Position <= 15)
                    {
                        rack.TubesToScanForHeight.Clear();
                        rack.GroupsToScanForHeight.Clear();
                        rack.SetTubesToScanForHeight(0, 100000, EnumCapped.NoYes_No, -1);
                        rack.SetGroupsToScanForHeight(0, -1);
                    }
        }

        private void ClearRackheights(List<DbRack> racks)
        {
            bool update = false;

            // Each workflow rack is matched to the first rack in the list at the same position.
            // Racks with a positive TubeDetectOffset get ObjHeight 0; the rest are marked
            // CappedYes instead.
            foreach (var r in m_workflow.WFRacks) // 1. use up racks in workflow...
            {
                if (r != null) // 2. and find its matching rack in global list array...
                    foreach (var gr in racks)
                        if (gr.Position > -1)
                            if (gr.Position == r.Position) // 3. and clear heights that are not already cleared...
                            {
                                if (gr.RackClass.TubeDetectOffset > 0)
                                    gr.ObjHeight = 0;
                                else // set all groups to capped. do not detect the objects first...
                                    gr.CappedObjects = EnumCapped.CappedYes;

                                update = true;
                                break;
                            }
            }
            // update is true after any match; the save is skipped in validation mode, so a
            // validation pass stores none of these changes through this call.
            if (update && ProcessMode != EnumProcessMode.eValidation)
                SysData.UofW.Racks.SaveChanges();
            
        }

        /// <summary>
        /// Fire workflow exception to front end...
        /// </summary>
        /// <param name="message"></param>
        private void FireWorkflowException(string message)
        {
            // Nothing is raised when no handler is attached.
            if (WorkflowException != null)
            {
                // When App.Mode is non-empty, the comms initialisation error is printed to the
                // console and not raised to the form; any other message is raised as usual.
                if (App.Mode.Length > 0 && message.Contains("An error occured while initialising communications with the daltaRa"))
                {
                    Console.WriteLine("FireWorkflowException() processing stopped due to testing. Ignore and Continue. MSG: " + message);
                    return;  // don't go to the main form!!!
                }
                WorkflowException(this, new wfEventArgs(message));
            }
        }

        /// <summary>
        /// A Check to see if Tube exists in each group before starting run!
        /// Mixing groups are not checked.
        /// </summary>
        private void CheckTubeExistsForEachGroup(List<DbRack> racks = null)
        {
            // The DoPreRunTubeGroupCheck setting switches the whole check off. Group indexes on
            // the racks come from SetTubeHeightScanInfo, which fills them only in unattended mode,
            // so in other modes the loops find nothing to check.
            var tubeGroupCheck = SysData.UofW.Settings.GetSingle("DoPreRunTubeGroupCheck").BoolValue;
            if (tubeGroupCheck == false)
                return;

            // DetectingTube stays set while the detection moves run and is cleared after the last
            // rack.
            daltaRaSampler.Instance.DetectingTube = true;

            if (racks == null) racks = DeckData.gWFRacks;

            // Racks are walked from the last list entry to the first, and each rack's groups in
            // ascending start position.
            for (int i = racks.Count - 1; i >= 0; i--)
            {
                if (racks[i].DeckGroupIndex.Count > 0)
                {
                    List<DeckInfo.GroupIndexes> group_indexes = racks[i].DeckGroupIndex.OrderBy(o => o.StartPos).ToList();

                    for (int r = 0; r < group_indexes.Count; r++)
                    {
                        var deckGroup = this.Workflow.DeckGroups[group_indexes[r].GroupIndex];

                        // A group is probed only when it is not already known to hold a tube (the
                        // height scan sets TubeExists), is not pre-scanned, sits in a rack with a
                        // cap thickness above 0 and is not TRS capped.
                        if (!deckGroup.TubeExists) // is seen as missing...
                            if (!deckGroup.PreScanned) // matched tube pre scanned
                                if (deckGroup.CurrentRack.RackClass.DefaultCapThickness > 0f) // not mixing group...
                                    if (deckGroup.ObjCapped != EnumCapped.TRS)
                                    {
                                        // Asks for the next single tube in the group; a count of 0
                                        // stops the run, naming the group index.
                                        int detectionCount = TubeCommands.Instance.ScanRacksForNextTubes(
                                                   deckGroup, EnumGroupType.GroupMethod, 1, false, true, true, false, null);

                                        if (detectionCount == 0)
                                        {
                                            CommandBase.IsCancelledMsg = string.Format("{0} {1}", "No tubes were detected for Deck Group", group_indexes[r].GroupIndex);

                                            // Msg.dialogMessage and the exception both carry
                                            // STOPPED, while IsCancelledMsg holds the reason.
                                            Msg.dialogMessage = "STOPPED";
                                            throw new StoppedException("STOPPED");
                                        }
                                    }
                    }
                }
            }
            daltaRaSampler.Instance.DetectingTube = false;
        }

        /// <summary>
        /// Checks the force prescanning flags, for tube to exist.
        /// </summary>
        /// <returns></returns>
        private bool ForcedTubeScan()
        {
            // Returns true when any group was flagged. PreScanned is set along with NeedToPreScan,
            // which makes CheckTubeExistsForEachGroup skip those groups; InitialiseWorkflow
            // cleared PreScanned on every task's groups before the prolog.
            bool result = false;
            foreach (var taskGroup in this.m_workflow.TaskGroups)
            {
                foreach (var task in taskGroup.Tasks)
                {
                    // A task with ForcedPreScanOutput and an output group has only its output
                    // group checked; the PRE_SCAN_TUBE branch is not reached for it.
                    if (task.ForcedPreScanOutput && task.OutputDeckGroup != null)
                    {
                        if (task.OutputDeckGroup.ObjCapped == EnumCapped.ScanForced)
                        {
                            task.OutputDeckGroup.NeedToPreScan = true;
                            task.OutputDeckGroup.PreScanned = true;
                            result = true;
                        }
                    }
                    else
                    {
                        // With PRE_SCAN_TUBE "YES" in any case, each of the input, aux and output
                        // groups that is ScanForced and plays a source or output role is flagged.
                        if (task.Variables.Contains(EnumVarName.PRE_SCAN_TUBE) && task.Variables[EnumVarName.PRE_SCAN_TUBE].StringValue.ToUpper() == "YES")
                        {
                            //Check for forced pre-scanning in source group
                            if (task.InputDeckGroup != null && task.InputDeckGroup.ObjCapped == EnumCapped.ScanForced)
                                if (task.InputIsType == EnumGroupIs.GroupSource || task.InputIsType == EnumGroupIs.GroupOutput)
                                {
                                    task.InputDeckGroup.NeedToPreScan = true;
                                    task.InputDeckGroup.PreScanned = true;
                                    result = true;
                                }

                            //Check for forced pre-scanning in aux group
                            if (task.AuxDeckGroup != null && task.AuxDeckGroup.ObjCapped == EnumCapped.ScanForced)
                                if (task.AuxIsType == EnumGroupIs.GroupSource || task.AuxIsType == EnumGroupIs.GroupOutput)
                                {
                                    task.AuxDeckGroup.NeedToPreScan = true;
                                    task.AuxDeckGroup.PreScanned = true;
                                    result = true;
                                }

                            //Check for forced pre-scanning in output group
                            if (task.OutputDeckGroup != null && task.OutputDeckGroup.ObjCapped == EnumCapped.ScanForced)
                                if (task.OutputIsType == EnumGroupIs.GroupSource || task.OutputIsType == EnumGroupIs.GroupOutput)
                                {
                                    task.OutputDeckGroup.NeedToPreScan = true;
                                    task.OutputDeckGroup.PreScanned = true;
                                    result = true;
                                }
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Scans the racks for tubes...
        /// </summary>
        private void ScanRacksforTubes(bool scanForced)
        {
            // Tube scanning runs only in unattended mode; the stopwatch times the pass.
            if (ProcessMode != EnumProcessMode.eUnAttended)
                return;

            WF_RUN_TIME.eStopWatch scanRackForTubes = new WF_RUN_TIME.eStopWatch("ScanRacksforTubes()", false);
            scanRackForTubes.Start();

            IEnumerable deckGroupsSorted = this.OrderedDeckGroupsToScan();

            // Read again from settings, under the same key RunWorkflow loads into
            // m_workflow.EnableTubeScan.
            var doTubeScan = SysData.UofW.Settings.GetSingle("EnableTubeScan").BoolValue;
            bool runNoRackAlways = false;

            if (doTubeScan)
            {
                this.Description(-1, 0, "Pre-scan the racks for missing tubes.");
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_MessageBox, "Scanning Tubes");
            }
            else if (scanForced)
            {
                this.Description(-1, 0, "Pre-scan matched tubes for missing tubes.");
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_MessageBox, "Checking Tube Matches");
            }

            bool missingTubes = false;

            foreach (DeckGroupData deckGroupData in deckGroupsSorted)
            {
                // A group is considered when the setting is on or the group needs a scan. Once any
                // group needing a scan is met, runNoRackAlways stays true, so later groups in rack
                // order are scanned even when not ScanForced.
                if (doTubeScan || deckGroupData.NeedToScan)
                {
                    if (deckGroupData.NeedToScan)
                        runNoRackAlways = true;

                    // Trace with the setting on: G2 ScanForced is scanned, G5 needing a scan is
                    // scanned and sets runNoRackAlways, G7 with neither is then scanned too. With
                    // the setting off, G2 and G7 are passed over and only G5 is scanned.
                    if (m_workflow.DeckGroups[deckGroupData.GroupIndex].ObjCapped == EnumCapped.ScanForced || runNoRackAlways)
                        if (TubeCommands.Instance.ScanRackForTubes(m_workflow.DeckGroups[deckGroupData.GroupIndex], false) != CompletionCode.Success)
                            missingTubes = true;
                }
            }
            // missingTubes is true when any ScanRackForTubes call did not return Success;
            // CheckMissingTubes checks it against its own count.
            if (doTubeScan || runNoRackAlways)
                CheckMissingTubes(missingTubes);

            scanRackForTubes.Stop("", 0d);
        }

        /// <summary>
        /// checks there is enough tubes in the groups, NoGo if missing
        /// option to continue with source groups only...
        /// </summary>
        /// <param name="missingTubes"></param>
        private void CheckMissingTubes(bool missingTubes)
        {
            // The list from an earlier dialog is cleared first, so it holds entries only when the
            // user ignores missing tubes this time.
            AppGlobals.SampleTable.m_groupsWithMissingTubes.Clear();
            try
            {
                HashSet<int> deckGroupsIndexes;
                bool tryAgain;
                do
                {
                    // Recomputed on every pass, which also recomputes _canContinue for the button
                    // set.
                    deckGroupsIndexes = GetDeckGroupsMissingTubes();
                    tryAgain = false;

                    // The recomputed set and the scan flag must agree: groups with missing tubes
                    // but no failed scan, or the reverse, throw. An empty set ends the check
                    // without a dialog; otherwise the head moves up before the dialog is built.
                    if ((deckGroupsIndexes.Count > 0) != missingTubes)
                        throw new Exception("Inconsistency in tubes detection data.");

                    if (deckGroupsIndexes.Count == 0)
                        break;

                    MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, 0f, Speed.Z, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.Auto);

                    // display pop-up
                    string buttons = "Abort|Re-Scan";
                    string message = string.Format("Tubes are missing or not detected in:{0}", Environment.NewLine);

                    // Relationships are "source,output" group index pairs; a missing group's index
                    // is added once for each pair that names it, so it can appear more than once.
                    List<string> relationships = this.m_workflow.Get_SampleTableRelationships();
                    int last_relationship_cnt = relationships.Count();
                    int srcgrp = 0, outgrp = 0;

                    List<string> missing_group_index = new List<string>();

                    foreach (var index in deckGroupsIndexes)
                    {
                        // Commas in the rack class name become spaces, so the text holds no comma
                        // besides the one placed before the button labels.
                        string rack_type = this.m_workflow.DeckGroups[index].CurrentRack.RackClass.Name.Replace(",", " ");

                        // Positions are shown one-based: a rack at Position 3 is listed as
                        // position 4.
                        message += string.Format("• Group {1} in {2} at position {3}{0}", Environment.NewLine, index, rack_type, this.m_workflow.DeckGroups[index].CurrentRack.Position + 1);

                        for (int i = 0; i < last_relationship_cnt; i++)
                        {
                            srcgrp = Convert.ToInt16(relationships[i].Split(',')[0]);
                            outgrp = Convert.ToInt16(relationships[i].Split(',')[1]);

                            if (index == srcgrp || index == outgrp)
                                missing_group_index.Add(Convert.ToString(index));
                        }
                    }

                    string customMessage = string.Format("{0}Please check the rack and ensure that all tubes are in position and select Re-Scan.{0} Otherwise Abort the workflow", Environment.NewLine);
                    // The Ignore button is offered only when GetDeckGroupsMissingTubes left
                    // _canContinue true.
                    if (this._canContinue)
                    {
                        customMessage = customMessage + " or Continue by ignoring the missing tubes.";
                        buttons = buttons + "|Ignore Missing Tubes and Continue";
                    }

                    // Both reply fields are cleared before the dialog, so only an answer to this
                    // dialog ends the wait.
                    daltaRa.Common.Msg.dialogMessage = string.Empty;
                    daltaRa.Common.Msg.dialogReply = DialogResult.None;
                    this.Graphic(EnumGraphicCommandID.cWF_GR_GenCMDWITHREPLY, message + customMessage + "," + buttons);
                    AppGlobals.pauseWorkflowAndWaitForUserResponse = true;

                    // Waits in 20 ms steps, with no timeout, until a reply has arrived and the
                    // session user is not locked.
                    while (ActiveSession.User.IsLocked || (daltaRa.Common.Msg.dialogMessage == string.Empty && daltaRa.Common.Msg.dialogReply == DialogResult.None))
                    {
                        System.Threading.Thread.Sleep(20);
                    }

                    AppGlobals.pauseWorkflowAndWaitForUserResponse = false;

                    // Abort throws the list of groups as the message, which the catch below
                    // prefixes.
                    if (daltaRa.Common.Msg.dialogReply == DialogResult.Abort)
                        throw new Exception(message);
                    else if (daltaRa.Common.Msg.dialogMessage == "RE-SCAN")
                    {
                        // Re-Scan checks for a bumper fault, resets and rescans only the listed
                        // groups, recomputes the scan flag and loops to rebuild the list.
                        CheckBumperFault();

                        int missingTubesCount = 0;
                        missingTubes = false;
                        foreach (int index in deckGroupsIndexes)
                        {
                            this.m_workflow.DeckGroups[index].ResetDeckObjects();
                            if (TubeCommands.Instance.ScanRackForTubes(this.m_workflow.DeckGroups[index], true) != CompletionCode.Success)
                                missingTubesCount++;
                        }
                        if (missingTubesCount > 0)
                            missingTubes = true;

                        tryAgain = true;
                    }
                    else if (daltaRa.Common.Msg.dialogMessage == "IGNORE MISSING TUBES AND CONTINUE")
                    {
                        //Collecting the list of groups with missing tubes in order to identify Arrays of Tubes tasks
                        int count = missing_group_index.Count();
                        int xyzCount = this.m_workflow.DeckGroups.Count();
                        if (count > 0)
                        {
                            for (int missingGroupIndex = 0; missingGroupIndex != count; missingGroupIndex++)
                            {
                                // Each entry becomes the group index followed by its NotFound
                                // object indexes. Example: group 3 with objects 0 and 4 missing
                                // becomes "3,0,4"; an index listed twice gets the object indexes
                                // on each copy.
                                int groupnumber = Convert.ToInt32(missing_group_index[missingGroupIndex]);
                                for (int i = 0; i != xyzCount; i++)
                                {
                                    if (this.m_workflow.DeckGroups[i] != null && this.m_workflow.DeckGroups[i].GroupIndex == groupnumber)
                                    {
                                        int objCnt = (this.m_workflow.DeckGroups[i].DeckObjects.Count());
                                        for (int j = 0; j != objCnt; j++)
                                        {
                                            if (this.m_workflow.DeckGroups[i].DeckObjects[j].ObjFound == wfObj.EnumObjFound.NotFound)
                                                missing_group_index[missingGroupIndex] += "," + Convert.ToString(j);
                                        }
                                    }
                                }
                            }
                            // Stored only when some relationship named a missing group; otherwise
                            // the list cleared at the start stays empty.
                            AppGlobals.SampleTable.m_groupsWithMissingTubes = missing_group_index;
                        }

                        CheckBumperFault();
                        break;
                    }
                    else
                        throw new Exception(string.Format("Invalid response to the pop-up message:{0}" + message + customMessage, Environment.NewLine));

                } while (tryAgain);
            }
            catch (Exception ex)
            {
                // Every failure, including Abort and the consistency check, is rethrown as a plain
                // Exception with this prefix.
                throw new Exception("Error while checking for missing tubes, " + ex.Message);
            }
            finally
            {
                // The pause flag is cleared on every exit.
                AppGlobals.pauseWorkflowAndWaitForUserResponse = false;
            }
        }

        private HashSet<int> GetDeckGroupsMissingTubes()
        {
            HashSet<int> deckGroupIndexes = new HashSet<int>();

            // Starts true; the rules below may change it for the Ignore option.
            this._canContinue = true;

            // True when the workflow has any sample table relationships; read by the PRE_SCAN_TUBE
            // "NO" rule at the end of each task.
            bool useRelationship = this.m_workflow.Get_SampleTableRelationships().Count() > 0;

            try
            {
                foreach (var taskGroup in this.m_workflow.TaskGroups)
                {
                    foreach (var task in taskGroup.Tasks)
                    {
                        wfDeckGroup dgSource = null;
                        wfDeckGroup dgOutput = null;

                        // check for source tube pipette task...
                        bool isSource = false;
                        // The source group is the input group in a source role, else the aux group
                        // in a source role; an aux group in a SourceOutput role is checked as
                        // source but isSource stays false.
                        if (task.InputDeckGroup != null && task.InputIsType == EnumGroupIs.GroupSource)
                        {
                            dgSource = task.InputDeckGroup;
                            isSource = true;
                        }
                        else if (task.AuxDeckGroup != null)
                            if (task.AuxIsType == EnumGroupIs.GroupSource)
                            {
                                dgSource = task.AuxDeckGroup;
                                isSource = true;
                            }
                            else if (task.AuxIsType == EnumGroupIs.GroupSourceOutput)
                                dgSource = task.AuxDeckGroup;

                        // get output groups...
                        if (task.OutputDeckGroup != null)
                            dgOutput = task.OutputDeckGroup;

                        // Counts cover only the first ValidationCount objects of each group, and a
                        // null group counts 0.
                        int sourceGroupMissingTubesCount = GetMissingTubesCount(dgSource);
                        int outputGroupMissingTubesCount = GetMissingTubesCount(dgOutput);
                        if (outputGroupMissingTubesCount > 0)
                            deckGroupIndexes.Add(dgOutput.GroupIndex);

                        if (sourceGroupMissingTubesCount > 0)
                        {
                            deckGroupIndexes.Add(dgSource.GroupIndex);

                            // With source tubes missing, a SourceOutput aux group clears the flag,
                            // a real source with an output group is judged below, and a real
                            // source with no output group leaves it unchanged. With the source
                            // complete, missing output tubes clear the flag for a source task.
                            if (isSource && dgOutput != null)
                            {
                                // Trace for the count rule: source ValidationCount 10 with 2
                                // missing leaves 8, output 10 with 3 missing leaves 7; 7 < 8
                                // clears the flag. With PRE_SCAN_TUBE "YES" the tubes are compared
                                // index by index instead.
                                if (task.Variables.Contains(EnumVarName.PRE_SCAN_TUBE) && task.Variables[EnumVarName.PRE_SCAN_TUBE].StringValue.ToUpper() == "YES")
                                    this._canContinue = this.CheckAvailableMatchTubes(dgSource, dgOutput);
                                else if ((dgOutput.ValidationCount - outputGroupMissingTubesCount) < (dgSource.ValidationCount - sourceGroupMissingTubesCount))
                                    this._canContinue = false;
                            }
                            else if (!isSource)
                                this._canContinue = false;
                        }
                        else if (isSource && outputGroupMissingTubesCount > 0)
                            this._canContinue = false;

                        // PRE_SCAN_TUBE "NO" clears the flag whenever the workflow has sample
                        // table relationships, even when this task's groups are complete.
                        if (task.Variables.Contains(EnumVarName.PRE_SCAN_TUBE) && task.Variables[EnumVarName.PRE_SCAN_TUBE].StringValue.ToUpper() == "NO")
                            if (useRelationship)
                                this._canContinue = false;
                    }
                }
                return deckGroupIndexes;
            }
            catch (Exception ex)
            {
                // Rethrown as a plain Exception with the message only.
                throw new Exception(ex.Message);
            }
        }

        private int GetMissingTubesCount(wfDeckGroup deckGroup)
        {
            int missingTubes = 0;
            if (deckGroup != null)
                for (int objIndex = 0; objIndex < deckGroup.ValidationCount; objIndex++)
                    if (deckGroup.DeckObjects[objIndex].ObjFound == global::daltaRa.Sampler.wfObj.EnumObjFound.NotFound)
                        missingTubes += 1;
            return missingTubes;
        }

        private bool CheckAvailableMatchTubes(wfDeckGroup sourceGroup, wfDeckGroup outputGroup)
        {
            // Pairs source and output tubes by index. Any found source tube whose output partner
            // is NotFound, or any source index at or past the output's ValidationCount, gives
            // false. Example: source 6 and output 5 objects fail at index 5, whatever that source
            // tube's state.
            bool canContinue = true;

            for (int objIndex = 0; objIndex < sourceGroup.ValidationCount; objIndex++)
            {
                if (objIndex < outputGroup.ValidationCount)
                {
                    if (sourceGroup.DeckObjects[objIndex].ObjFound == global::daltaRa.Sampler.wfObj.EnumObjFound.Found &&
                        outputGroup.DeckObjects[objIndex].ObjFound == global::daltaRa.Sampler.wfObj.EnumObjFound.NotFound)
                        canContinue = false;
                }
                else
                    canContinue = false;
            }

            return canContinue;
        }

        /// <summary>
        /// checks for a bumper fault, if found fires popup and waits for response...
        /// </summary>
        private void CheckBumperFault()
        {
            // Acts only on a ROBOT_BUMPER_TOUCH fault. Continue clears the fault; Abort or any
            // other reply throws.
            if (daltaRaSampler.Instance.GetFault(false) == EnumFailureFault.ROBOT_BUMPER_TOUCH)
            {
                // Both reply fields are cleared before the dialog, so only the answer to this
                // dialog ends the wait below.
                daltaRa.Common.Msg.dialogMessage = string.Empty;
                daltaRa.Common.Msg.dialogReply = DialogResult.None;
                string message = string.Format("Bumper Fault detected.{0}Please clear any obstacles interfering with the foot and press Continue or Abort the workflow.,Abort|Continue", Environment.NewLine);
                Graphic(EnumGraphicCommandID.cWF_GR_MessageBoxWithReply, message);

                do { } while (daltaRa.Common.Msg.dialogMessage == string.Empty && daltaRa.Common.Msg.dialogReply == DialogResult.None);

                if (daltaRa.Common.Msg.dialogReply == DialogResult.Abort)
                    throw new Exception("Bumper Fault detected and Workflow aborted by the user.");
                else if (daltaRa.Common.Msg.dialogMessage == "CONTINUE")
                    daltaRaSampler.Instance.ClearCurrentFault(true);
                else
                    throw new Exception(string.Format("Invalid response to the pop-up message:{0}" + message, Environment.NewLine));
            }
        }

        private IEnumerable OrderedDeckGroupsToScan()
        {
            List<DeckGroupData> dgList = new List<DeckGroupData>();

            DeckGroupData dgData = new DeckGroupData();

            // Null groups are left out; each entry copies the group's index, start rack, start
            // position and NeedToPreScan flag as they are at call time.
            foreach (var deckGroup in this.m_workflow.DeckGroups)
            {
                if (deckGroup != null)
                {
                    dgData = new DeckGroupData();

                    dgData.GroupIndex = deckGroup.GroupIndex;
                    dgData.RackPos = deckGroup.StartRack;
                    dgData.StartPos = deckGroup.StartPos;
                    dgData.NeedToScan = deckGroup.NeedToPreScan;

                    dgList.Add(dgData);

                    dgData = null;
                }
            }

            // Sorted by start rack, then start position; OrderBy is stable, so groups with equal
            // keys keep their workflow order, and the sort runs when ScanRacksforTubes enumerates
            // the result.
            return dgList.OrderBy(a => a.RackPos).ThenBy(a => a.StartPos);
        }

        /// <summary>
        /// Snapshot of one deck group, used only to order the tube scan.
        /// </summary>
        private class DeckGroupData
        {
            public int RackPos = -1;
            public int StartPos = -1;
            public int GroupIndex = -1;
            public bool NeedToScan;
        }

        /// <summary>
        /// Looks for the rack at the resolution of its scan position and records the first Z-height at which object is detected.
        /// </summary>
        private void ScanRacksforTubeHeights()
        {
            // Set while scanning and cleared by the finally block on every exit.
            AppGlobals.stoppedFromScan = true;

            WF_RUN_TIME.eStopWatch scanRackForTubeHeights = new WF_RUN_TIME.eStopWatch("ScanRacksforTubeHeights()", false);
            scanRackForTubeHeights.Start();

            try
            {
                // Outside unattended mode the method returns right after the description; the
                // finally block still stops the timer.
                this.Description(-1, 0, "Scan the racks for tube heights.");

                if (this.ProcessMode != EnumProcessMode.eUnAttended)
                    return;

                // First pass over deck positions 0..15. A slot is scanned when its tube position
                // is set, differs from the rack's default scan position and has a group.
                for (int i = 0; i <= 15; i++) //for racks
                {
                    if (DeckData.gWFRacks[i].Position > -1 && DeckData.gWFRacks[i] != null)
                    {
                        if (m_workflow.EnableGetTubeHeights || DeckData.gWFRacks[i].RackClass.CommsType.Contains("[FORCEDHEIGHT]"))
                        {
                            for (int j = 0; j < DeckData.gWFRacks[i].TubesToScanForHeight.Count; j++)//for tube scan for height
                            {
                                if (DeckData.gWFRacks[i].GetTubesToScanForHeight(j) > -1 && DeckData.gWFRacks[i].GetTubesToScanForHeight(j) != DeckData.gWFRacks[i].DefaultTubeScanPos)
                                {
                                    if (CommonSettings.Write_To_Console) Console.WriteLine(string.Format("Scanning Rack {0} for tube height at pos {1}", i + 1, DeckData.gWFRacks[i].TubesToScanForHeight[j]));

                                    if (DeckData.gWFRacks[i].GetGroupsToScanForHeight(j) != -1)
                                    {
                                        wfDeckGroup dg = this.m_workflow.DeckGroups[DeckData.gWFRacks[i].GetGroupsToScanForHeight(j)]; // the deck group...

                                        if (dg.CurrentRack.ClassID == "0264")  // Fixed Stirrer with medium height insert
                                        {
                                            // The object height compared with the rack class
                                            // height decides this class's detect offset before
                                            // detection.
                                            if (dg.CurrentRack.DefaultObjectHeight <= dg.CurrentRack.RackClass.Height)
                                                dg.CurrentRack.RackClass.TubeDetectOffset = -1f;

                                            else
                                                dg.CurrentRack.RackClass.TubeDetectOffset = 25;
                                        }

                                        int rackTubePos = DeckData.gWFRacks[i].GetTubesToScanForHeight(j);
                                        // The rack tube position is turned into an object index
                                        // within the group, where detection starts.
                                        int startObjectIndex = CommandBase.GetIndexFromRackTubePos(dg, i, rackTubePos);

                                        // Success marks the group TubeExists, which lets
                                        // CheckTubeExistsForEachGroup skip it later.
                                        CompletionCode result = TubeCommands.Instance.Detect_Rack_TubeTop(dg, true, startObjectIndex, -1f);

                                        // On failure the head moves up at Z speed, the bumper is
                                        // switched on, and IsCancelledMsg is chosen by result code
                                        // before the run stops.
                                        if (result != CompletionCode.Success)
                                        {
                                            MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, 0f, Speed.Z, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.Auto);
                                            daltaRaSampler.Instance.Active_Bumper(true);

                                            // ROBOT_WAS_OFF_DECK gets the missing-first-object
                                            // message; other codes except UNKNOWN get the generic
                                            // message naming the group.
                                            if (result == CompletionCode.ROBOT_WAS_OFF_DECK)
                                                MakeTouchOffMissingFirstObjectMessage(DeckData.gWFRacks[i]);
                                            else if (result != CompletionCode.UNKNOWN)
                                            {
                                                try
                                                {
                                                    // The group index is taken from DeckGroupIndex at
                                                    // Index + 1; if that lookup throws, the catch writes
                                                    // the same message without the group.
                                                    CommandBase.IsCancelledMsg = string.Format("{3} {0} in the {1} rack at position {2}.{4}Check that the rack, group and vial(s) exist then run the workflow again.{4}{4}Note: If this problem persists, there may be a hardware fault. Please Contact Tech Support.",
                                                       DeckData.gWFRacks[i].DeckGroupIndex[DeckData.gWFRacks[i].Index + 1].GroupIndex,
                                                       DeckData.gWFRacks[i].RackClass.MatID,
                                                       i + 1,
                                                        "Failed to detect any tubes in deck group",
                                                        Environment.NewLine);
                                                }
                                                catch
                                                {
                                                    CommandBase.IsCancelledMsg = string.Format("{2}. Was in the {0} rack at position {1}.{3}Check that the rack, group and vial(s) exist then run the workflow again.{3}{3}Note: If this problem persists, there may be a hardware fault. Please Contact Tech Support.",
                                                       DeckData.gWFRacks[i].RackClass.MatID,
                                                       i + 1,
                                                        "Failed to detect any tubes in deck group",
                                                        Environment.NewLine);
                                                }
                                            }
                                            else if (dg != null && dg.CurrentObjIndex < 1 && dg.CurrentRack.ClassID == "0021" || dg.CurrentRack.ClassID == "0020")
                                                CommandBase.IsCancelledMsg = string.Format("Filtering Task Error: Missing first Filter in group {0}", DeckData.gWFRacks[i].DeckGroupIndex[DeckData.gWFRacks[i].Index + 1].GroupIndex);

                                            // Every failure ends in StoppedException carrying
                                            // IsCancelledMsg, whichever branch set it.
                                            throw new StoppedException(string.Format("STOPPED {0}", CommandBase.IsCancelledMsg));
                                        }
                                        else
                                            this.Workflow.DeckGroups[DeckData.gWFRacks[i].GetGroupsToScanForHeight(j)].TubeExists = true;
                                    }
                                }
                            }
                        }
                    }
                }

                // Second pass over positions 16..22, only used racks with [FORCEDHEIGHT]: the
                // measured height becomes the rack's DefaultObjectHeight, and any failure stops
                // the run.
                for (int rackPos = 16; rackPos <= 22; rackPos++)//for racks
                {
                    if (DeckData.gWFRacks[rackPos].Position > -1 && DeckData.gWFRacks[rackPos] != null && DeckData.gWFRacks[rackPos].IsUsedByWorkflow)
                        if (DeckData.gWFRacks[rackPos].RackClass.CommsType.Contains("[FORCEDHEIGHT]"))
                        {
                            TubeCommands.TubeHeight heightResult =
                                TubeCommands.Instance.Detect_TubeHeight(DeckData.gWFRacks[rackPos], null,
                                DeckData.gWFRacks[rackPos].RackClass.Height, 0, 0f, false);

                            if (heightResult.completionCode == CompletionCode.Success)
                            {
                                DeckData.gWFRacks[rackPos].DefaultObjectHeight = heightResult.height;
                            }
                            else
                            {
                                throw new StoppedException(string.Format("STOPPED {0}", CommandBase.IsCancelledMsg));
                            }
                        }
                }

            }
            finally
            {
                scanRackForTubeHeights.Stop("", 0d);

                AppGlobals.stoppedFromScan = false;
            }
        }


        /// <summary>
        /// Builds the cancel message for a rack whose first object was not detected at the expected height.
        /// </summary>
        public static void MakeTouchOffMissingFirstObjectMessage(DbRack rack)
        {
            bool filter = rack.IsType("FILTER", -1, true);
            bool spe = rack.IsType("SPE RACK", -1, true);

            // The object noun is "filter" for filter racks, "cartridge" for SPE racks and "vial"
            // for everything else.
            string type = filter ? "filter" : (spe ? "cartridge" : "vial");

            // Adds "rack " after the class name unless the name already contains " rack", and
            // shows the position one-based. Example: class "Tube Holder" at Position 4 gives "A
            // Tube Holder rack was expected at deck position 5."
            CommandBase.IsCancelledMsg = string.Format("A {0} {5}was expected at deck position {1}.{2}{3}{2} Please check this rack is the correct type and is correctly placed before restarting.{2}Also check if rack at position {1} is missing the first {4}.",
                rack.RackClass.Name, (rack.Position + 1), Environment.NewLine, "An unexpected height has been reported for this rack.", type,
                (rack.RackClass.Name.Contains(" rack") ? "" : "rack "));
        }

        /// <summary>
        /// Reads all the bar codes
        /// </summary>
        private void ReadTheBarcodes()
        {
            try
            {
                // A new ReadPreRunBarcodes task is built for each group with RecordBarCodes and
                // run through RunSingleTask; groups are read in deck group index order.
                for (int i = 0; i < this.Workflow.DeckGroups.Count; i++)
                {
                    if (this.Workflow.DeckGroups[i] != null)
                    {
                        if (this.Workflow.DeckGroups[i].RecordBarCodes)
                        {
                            wfTaskBase tks = new ReadPreRunBarcodes();

                            // The task's group list and output index are assigned first; the lines
                            // after them work through tks.OutputDeckGroup.
                            tks.GroupNo = 0;
                            tks.TaskNo = 0;
                            tks.DeckGroups = this.Workflow.DeckGroups;
                            tks.OutputGroupIndex = i;
                            tks.OutputDeckGroup.CurrentObjIndex = -1;
                            tks.OutputDeckGroup.BarCodesRecorded = false;
                            tks.OutputIsType = EnumGroupIs.GroupOutput;
                            tks.TaskType = EnumTaskType.SingleTool;
                            // The gripper tool becomes the shared CommandBase.TaskTool as well as
                            // this task's tool.
                            CommandBase.TaskTool = ToolController.Instance.FindGripperTool();
                            tks.ToolSerialNo = CommandBase.TaskTool.SerialNo;
                            tks.OutputDeckGroup.AllowSetNextObject = true;

                            RunSingleTask(tks);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                // The user-abort text is kept so the outer handlers still see "[ABORTED:]"; any
                // other failure becomes a CommandException with the barcode message.
                if (e.Message.Contains("[ABORTED:]Execution of workflow stopped by user."))
                {
                    throw new System.Exception("[ABORTED:]Execution of workflow stopped by user.");
                }
                throw new CommandException(AppGlobals.BARCODE_DILEMA_MSG[1]);
            }
        }

        /// <summary>
        /// Initialises the workflow
        /// </summary>
        private void InitialiseWorkflow()
        {
            // Resets the tool controller, points TubeCommands at the workflow's racks, then
            // prepares each task and its tool.
            ToolController.Instance.Reset();

            DbToolRepository tools = new DbToolRepository(SysData.DataContext);

            // The repository used below is SysData.UofW.Tools, so SaveChanges goes through the
            // shared unit of work.
            tools = SysData.UofW.Tools;


            DbTool tool = null;

            ((CommandBase)TubeCommands.Instance).Racks = this.m_workflow.WFRacks;

            bool any = false;

            for (int i = 0; i < this.m_workflow.TaskGroups.Count; i++)
            {
                wfTaskGroup taskGroup = this.m_workflow.TaskGroups[i];

                for (int j = 0; j < taskGroup.Tasks.Count; j++)
                {
                    wfTaskBase task = taskGroup.Tasks[j];
                    // Every task shares the workflow's deck group list; PreScanned is cleared on
                    // each group a task uses so ForcedTubeScan in the prolog decides it afresh.
                    task.DeckGroups = this.m_workflow.DeckGroups;
                    if (task.InputDeckGroup != null)
                        task.InputDeckGroup.PreScanned = false;
                    if (task.OutputDeckGroup != null)
                        task.OutputDeckGroup.PreScanned = false;
                    if (task.AuxDeckGroup != null)
                        task.AuxDeckGroup.PreScanned = false;

                    // Each tool a task names starts the run clean and unconnected, with -1 for no
                    // group.
                    tool = tools.GetSingle(task.ToolSerialNo);
                    if (tool != null)
                    {
                        any = true;
                        tool.WashState = EnumWashState.Clean;
                        tool.PrevUsed_Group = -1;
                        tool.ConnectedGroupIndex = -1;
                    }
                }
            }

            // Saved only when some task named a known tool, and not in validation mode.
            if (any && ProcessMode != EnumProcessMode.eValidation)
                tools.SaveChanges();

            // Racks' group indexes are cleared before SetTubeHeightsToScan appends new ones, so
            // entries from an earlier run are not kept.
            ResetRack_Deckgroups(DeckData.gWFRacks);
            SetTubeHeightsToScan(m_workflow);
        }

        /// <summary>
        /// Runs the task
        /// Tool washing is handled within the the class
        /// Command class defines CompletionCode.
        /// </summary>
        /// <param name="task">The task.</param>
        /// <returns></returns>
        private TaskCompletion RunTask(wfTaskBase task)
        {
            TaskCompletion result = TaskCompletion.Success;

            wfMessageRouter.Information(task.GroupNo, task.TaskNo, string.Format("Starting task '{0}'", task.Name));
            string editBox = "--------------------------------------------------------------------------------------------";
            string taskRun = string.Format("TaskGroup {0}, Task {1}, Task Name: {2}", task.GroupNo, task.TaskNo, task.Name);

            // The separator and task heading go to the validation output or the run output by
            // mode; the raw command log gets the task in unattended runs and in the unit-testing
            // validation mode.
            if (ProcessMode == EnumProcessMode.eValidation)
            {
                SysOutput.volumeValidationMode.AddLine(editBox);
                SysOutput.volumeValidationMode.AddLine(taskRun);

                if (App.Mode == Common.UnitTestingVariables.runWFwoGraphics)
                {
                    SysDebugCommandsRaw.WriteTask(task.GroupNo, task.TaskNo, task.Name);
                }
            }
            else if (ProcessMode == EnumProcessMode.eUnAttended)
            {
                SysOutput.runMode.AddLine(editBox);
                SysOutput.runMode.AddLine(taskRun);
                SysDebugCommandsRaw.WriteTask(task.GroupNo, task.TaskNo, task.Name);
            }

            // These fields name the running task and go back to -1 and empty only after Execute
            // returns, so an exception or a tool failure leaves them naming that task for
            // StartValidationThread's error routing.
            WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex = task.GroupNo;
            WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup = task.TaskNo;
            WF_RUN_TIME.WorkflowRunTimeData.TaskName = task.Name;
            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = task.TaskProcedure;

            // Flat index of the task across all groups, used to pick its timer in
            // RunTime.TimerData.
            CommandBase.TaskIndexInWorkflow = GetTaskIndex(task.GroupNo, task.TaskNo);

            AppGlobals.MyActiveTask = task.Name;

            // Group roles are written onto the deck groups before the tool is managed or the task
            // runs.
            SetDeckGroupTypes(task);

            // Aspirate and dispense positions pass through CommandBase while the task runs and are
            // copied back afterwards.
            CommandBase.Asp_Positions = task.Asp_Positions;
            CommandBase.Disp_Positions = task.Disp_Positions;

            CommandBase.taskVariables = task.LoadTaskVariables();

            //1. Manage Tools as needed...
            if (ToolController.Instance.ManageTools(task, false) != TaskCompletion.Success)
                return TaskCompletion.TOOL_FAILED;

            // If ManageTools did not succeed, the method has already returned TOOL_FAILED, so
            // timers and the running indicator start only for a task whose tool is ready.
            try
            {
                //2. Run Task
                if (ProcessMode == EnumProcessMode.eUnAttended)
                {
                    //Start userControl SampleTimer
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_StartSampleTime);

                    //Start Task Timer
                    RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ElapsedTimer.Start();

                    // The task timer and sample timer run only in unattended mode and are stopped
                    // after Execute returns.
                    WFRunTimers.SetSampleTimerON(true);
                }

                string editBox2 = "";
                editBox2 = string.Format("{0},{1}", task.GroupNo, task.TaskNo);

                // The indicator gets "group,task" while the task runs and "-1,-1" afterwards.
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_SetIndicatorRunning, editBox2);

                // The run state is recorded, and the restore point written, before and after the
                // task, so a restore can resume at this task.
                if (ProcessMode == EnumProcessMode.eUnAttended && AppGlobals.ENABLE_WORKFLOW_RESTORE_FEATURE)
                {
                    WFRunRestore.SaveAsXml(this.Workflow);
                    WorkflowRunFailureRecovery.RecordWorkflowRunState(this.Workflow);
                }

                // Execute's result is passed back unchanged; SetToolInfo runs right after it.
                result = task.Execute();
                task.SetToolInfo();
                editBox2 = string.Format("{0},{1}", -1, -1);
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_SetIndicatorRunning, editBox2);

                if (ProcessMode == EnumProcessMode.eUnAttended)
                {
                    if (AppGlobals.ENABLE_WORKFLOW_RESTORE_FEATURE)
                    {
                        WFRunRestore.SaveAsXml(this.Workflow);
                        WorkflowRunFailureRecovery.RecordWorkflowRunState(this.Workflow);
                    }

                    RunTime.TimerData[CommandBase.TaskIndexInWorkflow].ElapsedTimer.Stop();
                    WFRunTimers.SetSampleTimerON(false);
                }

            }
            catch (CommandException e)
            {
                // A CommandException is logged and rethrown as is; for any exception none of the
                // steps after the try run.
                DebugHelper.WriteDebug("Command Error at " + e.StackTrace);
                throw;
            }
            //3. return task offset information after eject...
            task.Asp_Positions = CommandBase.Asp_Positions;
            // Positions are copied back to the task, then the run-time fields are cleared and
            // report events saved.
            task.Disp_Positions = CommandBase.Disp_Positions;

            //clear out values...
            WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex = -1;
            WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup = -1;
            WF_RUN_TIME.WorkflowRunTimeData.TaskName = "";
            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "";
            CommandBase.SaveWFReportEvents();
            return result;
        }

        private int GetTaskIndex(int groupIndex, int taskIndex)
        {
            // Counts tasks across groups in order and returns the count at the matching group and
            // task positions. Example: groups of 3 and 2 tasks with group 1, task 1 give 4.
            // GroupNo and TaskNo are compared with list positions; no match returns -1.
            int result = -1;

            for (int i = 0; i < this.m_workflow.TaskGroups.Count; i++)
            {
                wfTaskGroup taskGroup = this.m_workflow.TaskGroups[i];

                for (int j = 0; j < taskGroup.Tasks.Count; j++)
                {
                    result++;
                    if (i == groupIndex && j == taskIndex)
                        return result;
                }
            }

            return -1;
        }

        private void SetDeckGroupTypes(wfTaskBase task)
        {
            // A role of GroupNoFor leaves the group's current type unchanged.
            if (task.InputDeckGroup != null)
                if (task.InputIsType != EnumGroupIs.GroupNoFor)
                    task.InputDeckGroup.GroupTypeIs = task.InputIsType;

            if (task.AuxDeckGroup != null)
                if (task.AuxIsType != EnumGroupIs.GroupNoFor)
                    task.AuxDeckGroup.GroupTypeIs = task.AuxIsType;

            if (task.OutputDeckGroup != null)
                if (task.OutputIsType != EnumGroupIs.GroupNoFor)
                    task.OutputDeckGroup.GroupTypeIs = task.OutputIsType;
        }

        /// <summary>
        /// Resets the tube group positions of every task in the task group.
        /// </summary>
        /// <param name="taskGroup">The task group.</param>
        public void ResetTubeGroupsPos(wfTaskGroup taskGroup, bool allGroups, bool forvalidation = false)
        {
            // Applies the per-task reset to each task in order.
            foreach (wfTaskBase task in taskGroup.Tasks)
            {
                ResetTubeGroupsPos(task, allGroups, forvalidation);
            }
        }


        /// <summary>
        /// Resets the tube group positions of the task.
        /// </summary>
        /// <param name="task">The task.</param>
        public void ResetTubeGroupsPos(wfTaskBase task, bool allGroups, bool forvalidation = false)
        {
            // Source and output groups are found by role through ReturnTaskGroupByType, which
            // falls back to the input and output groups.
            wfDeckGroup dgs = this.ReturnTaskGroupByType(task, EnumGroupIs.GroupSource);
            wfDeckGroup dgo = this.ReturnTaskGroupByType(task, EnumGroupIs.GroupOutput);
            wfDeckGroup dgm = this.ReturnTaskGroupByType(task, EnumGroupIs.GroupUsingProbeDispenser);

            if (dgs != null)
                ResetDeckGroup_CurrentIndex(dgs, task, EnumGroupIs.GroupSource, forvalidation);

            if (dgo != null)
                ResetDeckGroup_CurrentIndex(dgo, task, EnumGroupIs.GroupOutput, forvalidation);

            // The probe dispenser group goes back to its default start without validation
            // bookkeeping.
            if (dgm != null)
                dgm.ResetPosToDefaultStart();

            if (allGroups) // sometimes we need all groups (mixing) reset...
            {
                // SourceOutput groups are reset only when allGroups is true; RunWorkflowCore
                // always passes true.
                wfDeckGroup dga = this.ReturnTaskGroupByType(task, EnumGroupIs.GroupSourceOutput);
                if (dga != null)
                    ResetDeckGroup_CurrentIndex(dga, task, EnumGroupIs.GroupSourceOutput, forvalidation);
            }
        }

        private void ResetDeckGroup_CurrentIndex(wfDeckGroup dg, wfTaskBase task, EnumGroupIs type, bool forValidation = false)
        {
            dg.ResetPosToDefaultStart();

            // In validation a volume data entry is added for the group with its current tube index
            // at -1; Source and SourceOutput count as Source, every other role as Destination.
            if (forValidation)
            {
                VolumeValidation_Base val_vol = new VolumeValidation_Base();

                eGroupType groupType = eGroupType.None;
                if (type == EnumGroupIs.GroupSource || type == EnumGroupIs.GroupSourceOutput)
                    groupType = eGroupType.Source;
                else
                    groupType = eGroupType.Destination;

                Val_Vol_Data vol_data_entry = val_vol.Add_Group(task, VolData.VolValData, dg, groupType);

                if (groupType == eGroupType.Source)
                    vol_data_entry.Source_CurrentTubeIndex = -1;
                else if (groupType == eGroupType.Destination)
                    vol_data_entry.Output_CurrentTubeIndex = -1;
            }
        }

        /// <summary>
        /// Clears the deck group indexes of the racks
        /// </summary>
        /// <param name="racks">The racks.</param>
        public void ResetRack_Deckgroups(List<DbRack> racks)
        {
            // Null entries are skipped.
            foreach (DbRack rack in racks)
                if (rack != null)
                    rack.DeckGroupIndex.Clear();
        }

        /// <summary>
        /// Sets the tube heights to scan.
        /// </summary>
        /// <param name="wf">The workflow.</param>
        private void SetTubeHeightsToScan(wfWorkflow wf)
        {
            try
            {
                // Loads all racks from the database when the global list has not been filled.
                if (DeckData.gWFRacks == null)
                    DeckData.gWFRacks = SysData.UofW.Racks.GetAll().ToList();

                // Order: clear heights, reset every scan slot, then let each group claim slots;
                // SetTubeHeightScanInfo writes into the slots just reset.
                ClearRackheights(DeckData.gWFRacks);
                ResetTubesToScanForHeight(DeckData.gWFRacks);

                foreach (wfDeckGroup dg in wf.DeckGroups)
                    if (dg != null)
                        SetTubeHeightScanInfo(dg, DeckData.gWFRacks);

                //   Begin debug code...

                string print;

                // Debug listing only: for racks 0..15, each slot with a group prints "pos
                // (start-end); ".
                for (int i = 0; i < 16; i++)
                {
                    if (DeckData.gWFRacks[i].Position > -1)
                    {
                        print = "";
                        for (int j = 0; j < DeckData.gWFRacks[i].TubesToScanForHeight.Count(); j++)
                        {
                            if (DeckData.gWFRacks[i].GroupsToScanForHeight[j] != -1)
                                print = print + string.Format("{0} ({1}-{2}); ", DeckData.gWFRacks[i].TubesToScanForHeight[j],
                                    wf.DeckGroups[DeckData.gWFRacks[i].GroupsToScanForHeight[j]].StartPos,
                                    wf.DeckGroups[DeckData.gWFRacks[i].GroupsToScanForHeight[j]].EndPos);
                        }

                        if (CommonSettings.Write_To_Console) Console.WriteLine(string.Format("Rack:{0}, Scan Pos: {1}", (i + 1), print));
                    }
                }//  End Debug code... 
            }
            catch (Exception ex)
            {
                // Any failure is printed and swallowed, so the run goes on with whatever scan data
                // was set before it.
                Console.WriteLine(ex.StackTrace);
            }
        }

        /// <summary>
        /// Loads control pos to scan for all groups...in one list...
        /// </summary>
        /// <param name="dg">The dg.</param>
        /// <param name="racks">The racks.</param>
        private void SetTubeHeightScanInfo(wfDeckGroup dg, List<DbRack> racks)
        {
            // Scan slots are built only for unattended runs; other modes keep the reset state.
            if (ProcessMode != EnumProcessMode.eUnAttended)
                return;

            try
            {
                int startPos = dg.StartRack;
                int rackVialSegments = 0; // rack Count
                int tubeCount = 0;// per segs...
                int startObjIndex = -1;
                int endObjIndex = -1;
                bool firstFound = false;

                bool isHeightScan = false;

                // Groups starting past deck position 15 get no height scan slots.
                if (startPos > 15) return;

                const int cFIRST_RACK = 0;
                const int cZERO_SEG = 1;


                if (racks[startPos] != null)
                    if (racks[startPos].Position > -1)
                    {
                        DeckInfo.GroupIndexes addGroup = new DeckInfo.GroupIndexes();
                        addGroup.GroupIndex = dg.GroupIndex;
                        addGroup.StartPos = dg.StartPos;
                        // The group is registered on its start rack with its start position;
                        // CheckTubeExistsForEachGroup reads these entries.
                        racks[startPos].DeckGroupIndex.Add(addGroup);

                        isHeightScan = false;

                        for (int j = dg.StartRack; j <= dg.EndRack; j++) // rack pos in rack array...
                        {
                            if (racks[j].Position > -1)
                            {
                                firstFound = false;

                                // The segment count comes from MatSegments: a value containing 'L'
                                // or equal to "A" means one segment; any other value is parsed,
                                // and a parse failure also means one.
                                if (racks[j].RackClass.MatSegments.Contains('L'))//row by row i.e.Nalgen Rack
                                {
                                    rackVialSegments = cZERO_SEG; // 0;
                                }
                                else
                                {
                                    try
                                    {
                                        if (racks[j].RackClass.MatSegments == "A")//column by column i.e...
                                            rackVialSegments = cZERO_SEG; //0
                                        else
                                            rackVialSegments = new eVal(racks[j].RackClass.MatSegments).ToInt16();//some value 0,1,2,2t4,4
                                    }
                                    catch (Exception ee)
                                    {
                                        DebugHelper.WriteException("SetTubeHeightScanInfo() WorkflowRunThread Exception:\n" + ee.Message);
                                        rackVialSegments = cZERO_SEG;
                                    }
                                }

                                // tubeCount is positions per segment; a segment count of 0 makes
                                // this throw DivideByZeroException, which the outer catch prints,
                                // keeping the slots set so far.
                                tubeCount = racks[j].RackClass.Capacity / (rackVialSegments);

                                // Slot k belongs to segment k, so a later group that covers the
                                // same segment overwrites it.
                                for (int k = (cFIRST_RACK); k < rackVialSegments; k++)
                                {
                                    startObjIndex = (k * tubeCount);
                                    endObjIndex = (startObjIndex + tubeCount) - 1;

                                    if (j == dg.StartRack || j == dg.EndRack)
                                    {
                                        // Trace: capacity 48 with 4 segments gives 12 per segment
                                        // (0-11, 12-23, 24-35, 36-47). For StartPos 14 and EndPos
                                        // 30 in one rack: k=0 misses, k=1 holds 14 and records 14,
                                        // k=2 starts at 24 ≤ 30 and records 24, k=3 starts at 36 >
                                        // 30 and is skipped.
                                        if ((firstFound || isHeightScan) && dg.EndPos >= startObjIndex)
                                        {
                                            racks[j].SetTubesToScanForHeight(k, k * tubeCount, dg.ObjCapped, dg.GroupIndex);
                                        }
                                        else if (dg.StartPos >= startObjIndex && dg.StartPos <= endObjIndex)
                                        {
                                            firstFound = true;
                                            isHeightScan = true;
                                            racks[j].SetTubesToScanForHeight(k, dg.StartPos, dg.ObjCapped, dg.GroupIndex);
                                        }
                                    }
                                    else if (isHeightScan)
                                    {
                                        // Racks strictly between the start and end rack get every
                                        // segment once the start segment has been found.
                                        if (j != dg.StartRack && j != dg.EndRack)
                                        {
                                            racks[j].SetTubesToScanForHeight(k, k * tubeCount, dg.ObjCapped, dg.GroupIndex);
                                        }
                                    }
                                }

                            }
                        }
                    }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.StackTrace);
            }
        }

        /// <summary>
        /// Returns the task group.
        /// </summary>
        /// <param name="task">The task.</param>
        /// <param name="groupType">Type of the group.</param>
        /// <returns></returns>
        public wfDeckGroup ReturnTaskGroupByType(wfTaskBase task, EnumGroupIs groupType)
        {
            // Input, aux and output are tried in that order; the first whose index is above 0,
            // whose group exists and whose role matches is returned, and an index of 0 counts as
            // no group here.
            if (task.InputGroupIndex > 0)
                if (task.DeckGroups[task.InputGroupIndex] != null)
                    if (task.InputIsType == groupType)
                        return task.DeckGroups[task.InputGroupIndex];
            if (task.AuxGroupIndex > 0)
                if (task.DeckGroups[task.AuxGroupIndex] != null)
                    if (task.AuxIsType == groupType)
                        return task.DeckGroups[task.AuxGroupIndex];
            if (task.OutputGroupIndex > 0)
                if (task.DeckGroups[task.OutputGroupIndex] != null)
                    if (task.OutputIsType == groupType)
                        return task.DeckGroups[task.OutputGroupIndex];

            // The tasks give their groups the editor's member rule (MUTUAL_EXCLUSIVE, ONE_TO_ONE..)
            // as type, not the run's part: the input group is the one the task steps through for
            // its samples, the output group the one it steps through for their outputs.
            if (groupType == EnumGroupIs.GroupSource && task.InputGroupIndex > 0)
                return task.InputDeckGroup;
            if (groupType == EnumGroupIs.GroupOutput && task.OutputGroupIndex > 0)
                return task.OutputDeckGroup;

            return null;
        }

        private void SetMatchedTaskGroup(wfTaskGroup taskGroup)
        {
            // Stops at the first task with PRE_SCAN_TUBE or DISPENSE_CONTROL "YES"; MatchedTubes
            // and MatchedDispense are only raised here, and RunTaskGroup sets both again from each
            // task's own variables.
            CommandBase.MatchedTaskGroup = false;
            for (int i = 0; i < taskGroup.Tasks.Count; i++)
            {
                if (taskGroup.Tasks[i].Variables.Contains(EnumVarName.PRE_SCAN_TUBE) && taskGroup.Tasks[i].Variables[EnumVarName.PRE_SCAN_TUBE].StringValue.ToUpper() == "YES")
                {
                    CommandBase.MatchedTubes = true;
                    CommandBase.MatchedTaskGroup = true;
                }

                if (taskGroup.Tasks[i].Variables.Contains(EnumVarName.DISPENSE_CONTROL) && taskGroup.Tasks[i].Variables[EnumVarName.DISPENSE_CONTROL].StringValue.ToUpper() == "YES")
                {
                    CommandBase.MatchedDispense = true;
                    CommandBase.MatchedTaskGroup = true;
                }

                if (CommandBase.MatchedTaskGroup)
                    break;
            }
        }

        /// <summary>
        /// Runs the task group
        /// </summary>
        /// <param name="taskGroup">The task group.</param>
        private void RunTaskGroup(wfTaskGroup taskGroup)
        {
            float runTimeBefore = 0f;

            bool taskGroupCompleted = false;

            TaskCompletion taskResult = TaskCompletion.Success;

            // A group with one task runs as SingleTool, otherwise MultiTool; the type is applied
            // to each task and to TaskData before it runs.
            int totalTaskRun = taskGroup.Tasks.Count;

            EnumTaskType UNIT_OR_MULTI = EnumTaskType.NoTool;

            if (totalTaskRun == 1)
                UNIT_OR_MULTI = EnumTaskType.SingleTool;
            else
                UNIT_OR_MULTI = EnumTaskType.MultiTool;

            // Starts at the workflow's active task, 0 unless a restore resumes mid-group; after a
            // task returns, the start index drops to 0 for later passes.
            int activeTaskIndex = this.m_workflow.activeTask;

            CommandBase.MatchedTaskGroup = false;
            //First set the flag of MatchTubeIndex before running the task
            CommandBase.MatchTubeIndex = -1;

            // Each pass advances MatchTubeIndex (0 on the first pass), recomputes which groups may
            // advance, and runs the tasks in order.
            do
            {
                AllowIncrementNextTube(taskGroup);
                CommandBase.MatchTubeIndex++;
                SetMatchedTaskGroup(taskGroup);
                for (int i = activeTaskIndex; i < totalTaskRun; i++)
                {
                    if (i >= totalTaskRun)
                        break;

                    taskResult = TaskCompletion.Success;

                    wfTaskBase task = taskGroup.Tasks[i];

                    if (CommonSettings.Write_To_Console)
                        Console.WriteLine(task.OutputGroupID);

                    bool isSFL = false;

                    // UpdateSharedFilterGroup reports through isSFL whether the shared filter rule
                    // applies, which the remaining-objects test then uses.
                    task.UpdateSharedFilterGroup(taskGroup.TaskType, task.InputDeckGroup, task.AuxDeckGroup, ref isSFL);

                    // When the task has no objects left or the group was already marked complete,
                    // completion is checked; if the group is not complete, the task still runs on
                    // this pass.
                    if (!task.RemainingObjInTask(isSFL) || taskGroupCompleted)
                    {
                        taskGroupCompleted = CheckTaskGroupCompleted(taskGroup);
                        if (taskGroupCompleted)
                        {
                            this.m_workflow.activeTask = 0;
                            break;
                        }
                    }

                    task.TaskType = UNIT_OR_MULTI;

                    TaskData.TaskType = UNIT_OR_MULTI;
                    TaskData.MultiVolumeMode = task.MultiVolumeMode;

                    // Matched tube and dispense flags are cleared and then set from this task's
                    // own variables before it runs.
                    CommandBase.MatchedTubes = false;
                    if (task.Variables.Contains(EnumVarName.PRE_SCAN_TUBE))
                    {
                        CommandBase.MatchedTubes = task.Variables[EnumVarName.PRE_SCAN_TUBE].BoolValue;
                    }

                    CommandBase.MatchedDispense = false;
                    if (task.Variables.Contains(EnumVarName.DISPENSE_CONTROL))
                    {
                        CommandBase.MatchedDispense = task.Variables[EnumVarName.DISPENSE_CONTROL].BoolValue;
                    }

                    try
                    {
                        // activeTask is recorded before the task runs so a restore can resume at
                        // it.
                        this.m_workflow.activeTask = i;

                        // In validation, runTime before and after the task gives its time slot for
                        // DetermineTaskDataForValidation.
                        if (ProcessMode == EnumProcessMode.eValidation)
                            runTimeBefore = WF_RUN_TIME.runTime;

                        taskResult = RunTask(task);

                        if (ProcessMode == EnumProcessMode.eValidation)
                            this.DetermineTaskDataForValidation(task, this.lastTask, runTimeBefore, WF_RUN_TIME.runTime);

                        lastTask = task;

                        activeTaskIndex = 0;

                    }
                    catch (System.IO.IOException e)
                    {
                        // Each failure stops running accessories first and is then rethrown; IO
                        // and stop failures are rewrapped with the task name or original message.
                        daltaRaSampler.StopRunningAccessories();
                        DebugHelper.WriteDebug("IO Error at " + e.StackTrace);
                        throw new System.IO.IOException(string.Format("Comms Failed while executing task: {0}", task.Name));
                    }
                    catch (StoppedException e)
                    {
                        daltaRaSampler.StopRunningAccessories();
                        DebugHelper.WriteDebug("Stopped");
                        throw new StoppedException(e.Message);
                    }
                    catch (CommandException e)
                    {
                        daltaRaSampler.StopRunningAccessories();
                        // Tool-engage failures and aborted messages keep their text for the outer
                        // handlers; other command failures become a generic error naming the task.
                        if (e.Message.Contains("Failed to correctly engage the tool"))
                            throw;

                        if (ExceptionHandler.IsAbortedException(e.Message))
                            throw new Exception(e.Message);

                        if (e.Message.Contains("[ABORTED:]"))
                            throw new System.Exception("[ABORTED:]Execution of workflow stopped by user.");

                        DebugHelper.WriteDebug("Command Error at " + e.StackTrace);
                        throw (new CommandException(string.Format("Error executing task: {0}", task.Name)));
                    }
                    catch (Exception e)
                    {
                        daltaRaSampler.StopRunningAccessories();
                        var ex_Msg = e.Message;

                        // Move time-outs and needle-blockage messages are rethrown unchanged;
                        // other exceptions are wrapped with the task name and the original as
                        // inner exception.
                        if (ex_Msg.Contains(AppGlobals.MOVE_TIMEOUT))
                            throw;

                        if (ex_Msg.Contains("Possible needle blockage"))
                            throw;

                        if (ex_Msg.Contains("[ABORTED:]"))
                            throw new System.Exception("[ABORTED:]Execution of workflow stopped by user.");

                        DebugHelper.WriteDebug("Exception at " + e.StackTrace);
                        throw (new Exception(string.Format("Error executing task: {0} -> {1}", task.Name, e.Message), e));
                    }

                    // In definition mode a successful last task ends the group.
                    if (taskResult == TaskCompletion.Success && ProcessMode == EnumProcessMode.eDefinition)
                    {
                        if (i + 1 == totalTaskRun)
                        {
                            task.Completed = true;
                            taskGroupCompleted = true;
                            this.m_workflow.activeTask = 0;
                            break;
                        }
                    }
                    else if (taskResult != TaskCompletion.Success)
                    {
                        // ValidationComplete ends the pass without marking anything complete.
                        if (taskResult == TaskCompletion.ValidationComplete)
                        {
                            if (CommonSettings.Write_To_Console)
                                Console.WriteLine("TASK_BMTM_COMPLETED");
                            break;
                        }
                        else if (taskResult == TaskCompletion.SourceFilterLoadCompleted)
                        {
                            // A finished source filter load ends the group.
                            task.Completed = true;
                            taskGroupCompleted = true;
                            CheckTaskGroupCompleted(taskGroup);
                            this.m_workflow.activeTask = 0;
                            break;
                        }
                        else if (taskResult == TaskCompletion.TaskSucceededButGroupNotCompleted)
                        {
                            // The task is done but the group continues; the groups it used are
                            // marked used and, for tool tasks, dispensed.
                            task.Completed = true;
                            this.m_workflow.activeTask = 0;
                            taskGroupCompleted = CheckTaskGroupCompleted(taskGroup);
                            SetGroupsUsedAndDispensed(task);
                        }
                        else if (taskResult == TaskCompletion.OutputDepleted)
                        {
                            // Depletion results record a workflow exception and mark the task
                            // complete; only AuxiliaryDepleted also ends the pass, the others let
                            // the next task run.
                            CommandBase.SetWorkflowException(string.Format("Insufficient Input or Output tubes to complete Task: {1}", task.InputGroupID, task.Name));
                            task.Completed = true;
                        }
                        else if (taskResult == TaskCompletion.SourceDepleted)
                        {
                            if (task.InputGroupIndex > 0)
                                CommandBase.SetWorkflowException(string.Format("Insufficient {0}s to complete Task: {1}", task.InputGroupID, task.Name));
                            else
                                CommandBase.SetWorkflowException(string.Format("Unspecified error (code I) reported in completing Task: {0}", task.Name));
                            task.Completed = true;
                        }
                        else if (taskResult == TaskCompletion.DestinationDepleted)
                        {
                            if (task.OutputGroupIndex > 0)
                                CommandBase.SetWorkflowException(string.Format("Insufficient {0}s to complete Task: {1}", task.OutputGroupID, task.Name));
                            else
                                CommandBase.SetWorkflowException(string.Format("Unspecified error (code O) reported in completing Task: {0}", task.Name));
                            task.Completed = true;
                        }
                        else if (taskResult == TaskCompletion.AuxiliaryDepleted)
                        {
                            if (task.AuxGroupIndex > 0)
                                CommandBase.SetWorkflowException(string.Format("Insufficient {0}s to complete Task: {1}", task.AuxGroupID, task.Name));
                            else
                                CommandBase.SetWorkflowException(string.Format("Unspecified error (code A) reported in completing Task: {0}", task.Name));
                            task.Completed = true;
                            break;
                        }
                        else if (taskResult == TaskCompletion.DispensersDepleted)
                        {
                            wfDeckGroup probeDispenser = this.ReturnTaskGroupByType(task, EnumGroupIs.GroupUsingProbeDispenser);

                            if (probeDispenser != null)
                                CommandBase.SetWorkflowException(string.Format("Insufficient {0}s to complete Task: {1}", probeDispenser.GroupObjType, task.Name));
                            else
                                CommandBase.SetWorkflowException(string.Format("Unspecified error (code A) reported in completing Task: {0}", task.Name));
                            task.Completed = true;
                        }
                        else if (taskResult != TaskCompletion.Success)
                        {
                            if (taskResult == TaskCompletion.TOOL_FAILED)
                                CommandBase.SetWorkflowException(string.Format("Error completing Task: {0}", task.Name));

                            task.Completed = true;
                            taskGroupCompleted = true;
                            // The group ends here (also at its last task's EndOfTaskAndWorkflow):
                            // the next group starts at its first task.
                            this.m_workflow.activeTask = 0;
                            break;  // any other failure...
                        }
                    }
                }
                // Only unattended and validation runs repeat passes until the group completes;
                // every other mode, definition and comms XML included, makes one pass.
                if (ProcessMode == EnumProcessMode.eGetCommsXML || ProcessMode == EnumProcessMode.eDefinition || ProcessMode != EnumProcessMode.eUnAttended && ProcessMode != EnumProcessMode.eValidation)
                    break;

            } while (taskGroupCompleted == false);
        }

        private void DetermineTaskDataForValidation(wfTaskBase task, wfTaskBase lastTask, float startSecs, float endSecs)
        {
            // A repeat of the previous task's name updates its existing entry instead of adding
            // one. For "Each Dispense" mixing the elapsed time plus the entry's per-sample time is
            // added and its end moved; for "End of Task" runTime is set back to the entry's end
            // time.
            if (this.lastTask != null && task.Name == this.lastTask.Name)
            {
                for (int i = 0; i != WF_RUN_TIME.TASK_DATA.listCount; i++)
                {
                    if (WF_RUN_TIME.TASK_DATA.entries[i].name == task.Name)
                    {
                        if (WF_RUN_TIME.TASK_DATA.entries[i].mixAfter == "Each Dispense")
                        {
                            WF_RUN_TIME.TASK_DATA.entries[i].runTime += (endSecs - startSecs) + WF_RUN_TIME.TASK_DATA.entries[i].runTimeForSample;
                            WF_RUN_TIME.TASK_DATA.entries[i].endTime = WF_RUN_TIME.TASK_DATA.entries[i].startTime + WF_RUN_TIME.TASK_DATA.entries[i].runTime;
                            return;
                        }
                        else if (WF_RUN_TIME.TASK_DATA.entries[i].mixAfter == "End of Task")
                            WF_RUN_TIME.runTime = WF_RUN_TIME.TASK_DATA.entries[i].endTime;
                    }
                }
                return;
            }

            // TASK_MIX_SWITCH may be absent, in which case the shake flag starts false.
            wfTaskVariable currVar = task.Variables[EnumVarName.TASK_MIX_SWITCH];
            int sourceGroup = -1;
            int outputGroup = -1;
            int outputCount = 0;
            string mixAfter = "";
            string mixType = "";
            float volPerTube = 0.0f;
            int sampleTime = 0;
            bool startHandleShake = currVar == null ? false : currVar.BoolValue;
            int srcRack = -1;
            int ouputRack = -1;
            float totalTime = endSecs - startSecs;

            if (task.BaseName == "Magnetic Stirrer")
                startHandleShake = task.Variables[EnumVarName.STIRRER_SWITCH].BoolValue;

            // An aux group replaces the input group as source when both exist.
            if (task.InputDeckGroup != null)
            {
                sourceGroup = task.InputDeckGroup.GroupIndex;
                srcRack = task.InputDeckGroup.CurrentRack.Position;
            }
            if (task.AuxDeckGroup != null)
            {
                sourceGroup = task.AuxDeckGroup.GroupIndex;
                srcRack = task.AuxDeckGroup.CurrentRack.Position;
            }
            if (task.OutputDeckGroup != null)
            {
                outputGroup = task.OutputDeckGroup.GroupIndex;
                ouputRack = task.OutputDeckGroup.CurrentRack.Position;
            }

            // requires valid group...
            if (task.IsVortexTask() || task.BaseName == "Magnetic Stirrer")
                outputCount = task.OutputDeckGroup.ValidationCount;
            else if (task.BaseName == "Aliquot Sample")
                outputCount = task.InputDeckGroup.ValidationCount;
            else if (task.BaseName == "Filter Samples")
                outputCount = task.AuxDeckGroup.ValidationCount;  // dest not set for this task...
            else if (task.OutputDeckGroup != null)
                outputCount = task.OutputDeckGroup.ValidationCount;
            else
                outputCount = 1;

            // Mixing counts as on when MIX_SWITCH exists and is not "OFF".
            bool hasMixOn = (task.Variables[EnumVarName.MIX_SWITCH] != null && task.Variables[EnumVarName.MIX_SWITCH].Value != "OFF");

            sampleTime = GetRunTimeForSample(task, hasMixOn);

            if (hasMixOn)
            {
                mixAfter = task.Variables[EnumVarName.MIX_AFTER].Value;
                mixType = task.Variables[EnumVarName.MIX_SWITCH].Value;

                if (mixType == "Vortex Mix")
                    volPerTube = (float)task.Variables[EnumVarName.MIX_TIME].FloatValue;

                else if (mixType == "Magnetic Stirrer")
                    volPerTube = (float)task.Variables[EnumVarName.STIRRER_TIMER_ON_MODE].FloatValue;
                if(mixType == "Magnetic Stirrer")
                    startHandleShake = task.Variables[EnumVarName.STIRRER_SWITCH].BoolValue;

                // With mixing on, the per-sample time lengthens the task and moves runTime.
                // Example: start 100, end 130 and sample time 20 give total 50, end 150 and
                // runTime 150.
                totalTime += sampleTime;
                endSecs = startSecs + totalTime;

                WF_RUN_TIME.runTime = endSecs;  // special accounting required here...
            }

            // A new entry is recorded with the group, rack and timing values gathered above.
            WF_RUN_TIME.TASK_DATA.Add(
                task.GroupNo,
                task.BaseName,
                task.Name,
                sourceGroup,
                outputGroup,
                srcRack,
                ouputRack,
                outputCount,
                mixAfter,
                mixType,
                volPerTube,
                startHandleShake,
                sampleTime,
                startSecs,
                totalTime,
                endSecs
                );
        }

        private int GetRunTimeForSample(wfTaskBase task, bool hasMixOn)
        {
            // Stays 0 for a task that neither mixes nor is a Vortex Mix or Magnetic Stirrer task.
            int sampleTime = 0;

            if ((hasMixOn && task.Variables[EnumVarName.MIX_SWITCH].Value == "Vortex Mix")
                || task.BaseName == "Vortex Mix")
            {
                // Vortex mixes use their Vortex Mix Time (MIX_TIME). Stirrer tasks use the standard or
                // interval time, depending on STIRRER_MODE.
                sampleTime = task.Variables[EnumVarName.MIX_TIME].IntegerValue;
            }
            else if ((hasMixOn && task.Variables[EnumVarName.MIX_SWITCH].Value == "Magnetic Stirrer")
                || task.BaseName == "Magnetic Stirrer")
            {
                bool isStandardTask = task.Variables[EnumVarName.STIRRER_MODE].StringValue == "Standard";

                int standardSampleTime = task.Variables[EnumVarName.STIRRER_TIMER_ON_MODE].IntegerValue;
                int intervalSampleTime = task.Variables[EnumVarName.STIRRER_TIMER_ON_MODE_Interval].IntegerValue;

                sampleTime = isStandardTask ? standardSampleTime : intervalSampleTime;
            }

            return sampleTime;
        }

        /// <summary>
        /// Sets the groups used and dispensed.
        /// </summary>
        /// <param name="task">The task.</param>
        private void SetGroupsUsedAndDispensed(wfTaskBase task)
        {
            if (task.InputDeckGroup != null)
                task.InputDeckGroup.GroupPrevUsed = true;

            if (task.OutputDeckGroup != null)
            {
                task.OutputDeckGroup.GroupPrevUsed = true;
                // The output counts as dispensed only when the task has tool options and none of
                // them is None.
                if (task.ToolType_Options.Count() > 0 && !task.ToolType_Options.Contains(EnumToolType.None))
                    task.OutputDeckGroup.GroupPrevDispensed = true;
            }

            if (task.AuxDeckGroup != null)
                task.AuxDeckGroup.GroupPrevUsed = true;
        }

        /// <summary>
        /// Runs the single task
        /// </summary>
        /// <param name="task">The task.</param>
        /// <returns></returns>
        private TaskCompletion RunSingleTask(wfTaskBase task)
        {
            // Repeats RunTask while the task has objects left and each run returns Success; any
            // other result marks the task complete and ends the loop. Comms-XML and definition
            // modes run it once.
            TaskCompletion result = TaskCompletion.Success;
            do
            {
                result = TaskCompletion.Success;

                if (!task.RemainingObjInTask(false))
                {
                    task.Completed = true;
                    break;
                }

                TaskData.TaskType = task.TaskType;

                try
                {
                    result = RunTask(task);

                    if (result == TaskCompletion.TaskSucceededButGroupNotCompleted)
                    {
                        task.Completed = true;
                        break;
                    }
                    else if (result != TaskCompletion.Success)
                    {
                        task.Completed = true;
                        break;
                    }
                }

                catch (System.IO.IOException e)
                {
                    // Unlike RunTaskGroup, no accessories are stopped here; every failure other
                    // than IO and stop becomes a CommandException naming the task.
                    DebugHelper.WriteDebug("IO Error at " + e.StackTrace);
                    throw new System.IO.IOException(string.Format("Comms Failed while executing task: {0}", task.Name));
                }
                catch (StoppedException e)
                {
                    DebugHelper.WriteDebug("Stopped");
                    throw new StoppedException(e.Message);
                }
                catch (CommandException e)
                {
                    DebugHelper.WriteDebug("Command Error at " + e.StackTrace);
                    throw (new CommandException(string.Format("Error executing task: {0}", task.Name)));
                }
                catch (Exception e)
                {
                    DebugHelper.WriteDebug("Exception at " + e.StackTrace);
                    throw (new CommandException(string.Format("Error executing task: {0} -> {1}", task.Name, e.Message)));
                }

            } while (ProcessMode != EnumProcessMode.eGetCommsXML && ProcessMode != EnumProcessMode.eDefinition);

            return result;
        }

        /// <summary>
        /// Runs the task groups of the workflow
        /// </summary>
        public void RunWorkflowCore()
        {
            // Starts at the active task group, 0 after ResetWorkflow unless a restore resumed, and
            // records each group as active for restore.
            int currentTaskgroup = this.m_workflow.activeTaskgroup;

            // Clears the per-task validation timing table before any group runs.
            WF_RUN_TIME.TASK_DATA.Reset();

            for (int i = currentTaskgroup; i < m_workflow.TaskGroups.Count; i++)
            {
                this.m_workflow.activeTaskgroup = i;
                wfTaskGroup taskGroup = m_workflow.TaskGroups[i];
                if (this.Workflow.runningRestore == true)
                    this.ResetTube_Running_Restore(taskGroup);

                // Tasks and group positions are reset per group in unattended and validation runs
                // that are not restores, and always in definition mode; a restore keeps its saved
                // positions.
                if (ProcessMode == EnumProcessMode.eUnAttended && !this.Workflow.runningRestore || ProcessMode == EnumProcessMode.eDefinition ||
                    ProcessMode == EnumProcessMode.eValidation && !this.Workflow.runningRestore)
                {
                    ResetTasks(taskGroup);
                    ResetTubeGroupsPos(taskGroup, true);
                }

                RunTaskGroup(taskGroup);
            }

            // Validation adds one NEEDLE_WASH time entry after all groups.
            if (ProcessMode == EnumProcessMode.eValidation)
                WF_RUN_TIME.AddTime(EnumWFRunTime.NEEDLE_WASH, -1000f);
        }

        [Conditional("DEBUG")]
        public void RunWorkflowTest()
        {

        }

        /// <summary>
        /// Runs the workflow: initialisation, prolog, task groups and epilog.
        /// </summary>
        /// <exception cref="wfException">Run Cancelled</exception> in case of user initiated stop run command.
        private void RunWorkflow(ref bool exceptionHappened)
        {
            DbWorkflowRun db_wf_run = null;
            bool normalExit = false;

            // Set at the start; the calling Start method clears it in its finally block.
            Status.MultiThreadMode = true;

            try
            {
                // Clears any abort request left from an earlier run.
                CommandBase.abortNow = false;

                this.GraphicStatus("Initialising Workflow");

                Calibration.Instance.ApplyCalibration = true;

                // The scan and detection switches are reloaded from settings each run, replacing
                // whatever the workflow carried.
                m_workflow.EnableRackScan = SysData.UofW.Settings.GetSingle("EnableRackScan").BoolValue;
                m_workflow.EnableToolScan = SysData.UofW.Settings.GetSingle("EnableToolScan").BoolValue;
                m_workflow.ClearRackObjHeights = SysData.UofW.Settings.GetSingle("ClearRackObjHeights").BoolValue;
                m_workflow.EnableGetTubeHeights = SysData.UofW.Settings.GetSingle("EnableGetTubeHeights").BoolValue;
                m_workflow.EnableTubeScan = SysData.UofW.Settings.GetSingle("EnableTubeScan").BoolValue;
                m_workflow.EnableTubeDetection = SysData.UofW.Settings.GetSingle("EnableTubeDetection").BoolValue;

                // Outside definition mode the sampler's position is read before anything else
                // moves.
                if (this.ProcessMode != EnumProcessMode.eDefinition)
                    daltaRaSampler.Instance.GetPosition(true);

                // Reset order matches StartValidationThread: positions and run ID, same-tool
                // links, then tube height corrections.
                this.ResetWorkflow(m_workflow, 0);

                this.ResetSameTools(m_workflow);
                this.ResetCorrectTubeHeights(m_workflow);

                db_wf_run = null;

                WFData.OpenDatabase("WFRunDataBase");

                byte[] b_WF_for_db = m_workflow.GetWorkflowInByteArray();

                bool create_new = false;
                // A non-empty RECOVERY_WF_RUN_ID makes the run continue the report of that failed
                // run; otherwise a new run record is built from the serialised workflow.
                if (AppGlobals.RECOVERY_WF_RUN_ID != "")
                    db_wf_run = WFData.UofW.WfRun.RecoverWorkflowReport(m_workflow.WorkflowID, m_workflow.Name, b_WF_for_db, AppGlobals.RECOVERY_WF_RUN_ID);
                else
                {
                    db_wf_run = WFData.UofW.WfRun.Create(m_workflow.WorkflowID, m_workflow.Name, b_WF_for_db);
                    create_new = true;
                }

                // The instrument serial number is written on the record in both cases.
                db_wf_run.InstrumentSNo = daltaRaSampler.Instance.GetInstrumentSerialNumber(); // new...

                if (ProcessMode != EnumProcessMode.eDefinition)
                {
                    // A new record is added and saved, a recovered one fetched by ID and saved;
                    // definition mode stores neither.
                    if (create_new)
                    {
                        WFData.UofW.WfRun.Add(db_wf_run);
                        WFData.UofW.WfRun.SaveChanges();
                    }
                    else
                    {
                        WFData.UofW.WfRun.GetSingle(AppGlobals.RECOVERY_WF_RUN_ID);
                        WFData.UofW.WfRun.SaveChanges();
                    }
                }

                // The run ID is taken from the record in every mode, and the restore feature keeps
                // the workflow and run ID for its later saves.
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = db_wf_run.WorkflowRunID;

                if (AppGlobals.ENABLE_WORKFLOW_RESTORE_FEATURE)
                {
                    WFRunRestore.CurrentWorkflow = this.m_workflow;
                    WFRunRestore.CurrentWorkflowRunID = WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID;
                }

                WFRunTimers.ResetForNextWorkflowRun();

                // Needs to go before initial workflow setting...
                // task validation...
                if (ProcessMode != EnumProcessMode.eDefinition)
                    wfValidator.Instance.InitValidationMessages(this.m_workflow);

                // group id data..
                wfValidator.Instance.AdjustGroupQty(this.m_workflow);

                // The per-task timers (RunTime.TimerData) that the tasks' run timing reads, built
                // from the group sizes just set; EndTime below gives the run's seconds.
                RunTimeManager.StartTime = DateTime.Now;
                RunTimeManager.Set_RunTimeData(this.m_workflow);

                // Unattended runs open the run output with a banner, write the raw command log
                // header and pre-run entry, and record recovery, start and firmware report events.
                if (ProcessMode == EnumProcessMode.eUnAttended)
                {
                    SysOutput.runMode.ClearList();
                    string timenow = DateTime.Now.ToString("HH:mm:ss");
                    SysOutput.runMode.WriteLine(
                        "==========================\n"
                        + "Start Workflow.\n"
                        + string.Format("Time: {0}\n", timenow)
                        + string.Format("Workflow: {0}\n", m_workflow.Name)
                        + "==========================");

                    SysDebugCommandsRaw.WriteHeader(m_workflow.Name);
                    SysDebugCommandsRaw.WritePreRunEntry();


                    if (create_new == false)
                    {
                        WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Recovering";
                        CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", "Recovering Failed Workflow.");
                    }

                    WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Started";

                    //Get Firmware Version and daltaRa Serial Number
                    string name = "Get Firmware Version and daltaRa Serial Number";
                    string procedure = "Firmware Version:[" + AppGlobals.firmwareVersion + "]    daltaRa Serial:[" + AppGlobals.serialNumber + "]";
                    CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, name, procedure);
                }


                CommandBase.WorkflowId = m_workflow.WorkflowID;

                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Running";

                // Initialisation comes before the prolog, which needs the rack scan slots and
                // group indexes it builds.
                InitialiseWorkflow();

                //When rack has been selected, notify the top form that a selection has been made...
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_WorkflowRunParticipation, "1");

                DoWorkflowPrologCommands();  // this is what scans tubes...

                // Barcodes are read after the tube scans and before any task group runs.
                ReadTheBarcodes();

                // The Y touch offset starts each core run at 0.
                CommandBase.YTouchOffset = 0.0f;
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowProcess = "Workflow Core";
                RunWorkflowCore();

                // Only unattended runs reach the epilog from here.
                if (ProcessMode == EnumProcessMode.eUnAttended)
                    DoWorkflowEpilogCommands();

                // The run's end row in its report, as the failed paths below write theirs.
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Completed";
                if (ProcessMode == EnumProcessMode.eUnAttended)
                    CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", "");

                // The stopwatch is cleaned up with the completed-run reason, then run mode is
                // turned off.
                WF_RUN_TIME.eStopWatch.CleanUp(WF_RUN_TIME.eStopWatch.wf_run_stop_reason.COMPLETED_RUN_SUE);

                WF_RUN_TIME.eStopWatch.m_isRunMode = false;

                RunTimeManager.EndTime = DateTime.Now;
                if (CommonSettings.Write_To_Console)
                    Console.WriteLine("Workflow completed at {0}", RunTimeManager.EndTime);

                string wf_rs_path = daltaRaSpecialFolders.RestoredWorkflowDataFilePath;
                // A finished run deletes the restore data file, so no restore data remains for a
                // completed run.
                if (File.Exists(wf_rs_path))
                    File.Delete(wf_rs_path);

                // Writes the end time; normalExit then keeps the finally block from writing it
                // again on the record this call disposes.
                AddEndTimeToWorkflowRun(ref db_wf_run);

                normalExit = true;

                if (ProcessMode != EnumProcessMode.eDefinition)
                    daltaRaSampler.Instance.LEDColor(SamplerData.LEDColors.GREEN, 0);

                Graphic(EnumGraphicCommandID.cWF_GR_SetState, "Halt");

                // A vortex mixer error recorded during the run is reported as a workflow exception
                // even though the run finished.
                if (AppGlobals.VortexMixer.cem != null)
                {
                    string errmsg = AppGlobals.VortexMixer.cem.GetErrorMsg();

                    if (errmsg.Length > 0)
                        CommandBase.SetWorkflowException(errmsg);
                }

                // Completed is raised last, after the LED and Halt state.
                if (Completed != null)
                    Completed(this, new wfEventArgs(""));
            }
            catch (StoppedException e)
            {
                // A stop is recorded as Aborted in the report, and the front end is told through
                // WorkflowException.
                exceptionHappened = true;

                DebugHelper.WriteDebug(string.Format("Workflow {0} aborted : {1}", m_workflow.Name, e.Message));
                FireWorkflowException(e.Message);  // Fire workflow exception to front end...

                SysOutput.runMode.AddLine(e.Message);

                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Aborted";
                CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", e.Message);
            }
            catch (SamplerException esamp)
            {
                exceptionHappened = true;

                DebugHelper.WriteDebug("Sampler Exception at " + esamp.StackTrace);
                wfMessageRouter.Error(esamp.Message);

                FireWorkflowException(esamp.Message);  // Fire workflow exception to front end...

                SysOutput.runMode.AddLine(esamp.Message);

                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Error";
                CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", esamp.Message);
            }
            catch (CommandException ecomm)
            {
                SysOutput.runMode.AddLine(ecomm.Message);
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Error";
                CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", ecomm.Message);

                // Tool-engage failures are recorded and then rethrown to the caller without
                // raising WorkflowException here.
                if (ecomm.Message.Contains("Failed to correctly engage the tool"))
                    throw;

                exceptionHappened = true;

                DebugHelper.WriteDebug("Command Exception at " + ecomm.StackTrace);
                wfMessageRouter.Error(ecomm.Message);

                FireWorkflowException("Workflow aborted due to a Command Failure" + Environment.NewLine + ecomm.Message + Environment.NewLine + ecomm.StackTrace);  // Fire workflow exception to front end...
            }
            catch (IOException ioe)
            {
                SysOutput.runMode.AddLine(ioe.Message);
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Error";
                CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", ioe.Message);
                // IO failures are recorded and rethrown as a new IOException with the same
                // message.
                throw new System.IO.IOException(ioe.Message);
            }
            catch (Exception ex)
            {
                string msg = AppGlobals.RemoveUnexpectedExceptionMessage(ex);
                SysOutput.runMode.AddLine(msg);
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = ExceptionHandler.IsAbortedException(msg) ? "Aborted" : "Error";
                CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", msg);
                // An aborted run is recorded as Aborted and rethrown; other exceptions raise
                // WorkflowException instead.
                if (ExceptionHandler.IsAbortedException(msg))  // this is a normal exit...
                    throw new Exception(msg);

                exceptionHappened = true;

                DebugHelper.WriteDebug("Exception at " + ex.ToString());
                wfMessageRouter.Error(msg);

                FireWorkflowException(msg);  // Fire workflow exception to front end...
            }
            finally
            {
                // The end time is written here only on failed paths, since AddEndTimeToWorkflowRun
                // disposes the record.
                if (normalExit == false)
                {
                    AddEndTimeToWorkflowRun(ref db_wf_run);
                }

                // In unattended runs that used the stirrer, demo mode flags an exception if it was
                // still stirring; a real stirrer still in timer-on mode is stopped and flagged,
                // and comms failures here are ignored.
                if (ProcessMode == EnumProcessMode.eUnAttended)
                    if (CommandBase.StirrerIsRequiredByWorkflow)
                    {
                        CommandBase.StirrerIsRequiredByWorkflow = false;

                        if (Mode.IsDemo)
                        {
                            if (MagneticStirrerComms.DemoThreadData.stirrerIsStirring)
                                MagneticStirrerComms.wasException = true;
                        }
                        else
                        {
                            try
                            {
                                MagneticStirrerComms MSComms = new MagneticStirrerComms();
                                if (MSComms.GetMode(true) == MagneticStirrerComms.enumMode.TIMER_ON_MODE)
                                {
                                    MSComms.Stop();
                                    MagneticStirrerComms.wasException = true;
                                }
                            }
                            catch
                            {
                                /*we dont care*/
                            }  // board could be offline...
                        }

                        // A stirrer thread error is reported like a run error, even after a normal
                        // finish.
                        if (MagneticStirrerComms.threadError.Length > 0)
                        {
                            DebugHelper.WriteDebug(string.Format("Workflow {0} aborted : {1}", this.m_workflow.Name, MagneticStirrerComms.threadError));
                            this.FireWorkflowException(MagneticStirrerComms.threadError);
                            SysOutput.runMode.AddLine(MagneticStirrerComms.threadError);

                            WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Error";
                            CommandBase.AddWFReportEvent(TaskProcedureAction.Empty, "", MagneticStirrerComms.threadError);
                        }
                    }
                // The stirrer flag is cleared in every mode.
                CommandBase.StirrerIsRequiredByWorkflow = false;

                Graphic(EnumGraphicCommandID.cWF_GR_SetState, "Halt");

                // Definition runs drop the active tool.
                if (ProcessMode == EnumProcessMode.eDefinition)
                    CommandBase.ActiveTool = null;

                // Unattended runs flush the run output, write the closing banner, compare outputs
                // and write the raw log footer.
                if (ProcessMode == EnumProcessMode.eUnAttended)
                {
                    SysOutput.runMode.WriteAll();
                    SysOutput.runMode.WriteLine("==========================\n"
                     + "End of Workflow.\n"
                     + "==========================");

                    SysOutput.CompareOutputs();

                    if (m_workflow != null)
                    {
                        SysDebugCommandsRaw.WriteFooter(this.m_workflow.Name);
                    }
                }

                // Report events are saved on every exit.
                CommandBase.SaveWFReportEvents();
            }
        }

        public void AddEndTimeToWorkflowRun(ref DbWorkflowRun db_wf_run)
        {
            // Nothing happens without a workflow; the write also needs workflow data enabled and a
            // record.
            if (this.Workflow == null)
                return; // error, not loaded workflow?
            
            if (this.Workflow.EnableWorkflowData == true && db_wf_run != null)
            {
                DbWorkflowRun wf_run = db_wf_run;
                // The end time is the current standard date string parsed back, converted to UTC
                // and stored as ticks.
                System.DateTime mydate = System.DateTime.Parse(new daltaRaDateTime().GetStandardDateString(false));
                mydate = mydate.ToUniversalTime();
                wf_run.EndTime = mydate.Ticks;
                WFData.UofW.WfRun.SaveChanges();

                // The record is disposed after saving, so each run writes its end time only once.
                db_wf_run.Dispose();
            }
        }


        /// <summary>
        /// Inits the shaker_ check.
        /// Called from DoWorkflowPrologCommands()
        /// Location of routine is very important here
        /// When does the workflow throw up issues for the workflow not detecting the shakers.
        /// </summary>
        /// <param name="wfRacks">The workflow racks.</param>
        /// <returns></returns>
        public bool InitShaker_Check(List<DbRack> wfRacks)
        {
            // Only the cancel path returns false; every other exit, a swallowed exception
            // included, returns true.
            bool allShakersFound = true;

            _7505 _7505Dll = null;

            try
            {
                // With no configured vortex mixers there is nothing to detect.
                if (AppGlobals.VortexMixer.Count() == 0)
                    return allShakersFound;

                _7505Dll = new _7505(true);

                if (Mode.IsDemo)
                {
                    // Demo mode assigns addresses without talking to hardware.
                    AppGlobals.VortexMixer.MakeAccessoryAddressesForDemoMode();
                    return allShakersFound;
                }

                int vmCnt = 0;
                CommandBase.Graphic(EnumGraphicCommandID.cWF_GR_CheckShakerComboBox,
                    string.Format("{0},{1}", 1, "Detecting Vortex Mixers..."));

                List<Int16> vortexMixers = new List<Int16>();

                // first need to see if any ones are on...
                while (true)
                {
                    string readString;
                    // Addresses 1..MaxVortexMixers are read in turn; a reply starting with '~'
                    // ends the address scan for this attempt.
                    for (Int16 i = 1; i < AppGlobals.VortexMixer.MaxVortexMixers() + 1; i++)
                    {
                        readString = AccessoryBase.ReadEEPROM(45, i, 1, 1, 1, 3);

                        if (readString.StartsWith("~"))
                            break; // no

                        // The reply's first field, before the separator character, is converted to
                        // a number and looked up as a configured mixer's serial; unknown serials
                        // are skipped.
                        int VMBay = AppGlobals.VortexMixer.GetBayIndexFromSerial(Convert.ToInt32(readString.Split('\x0004')[0]));

                        if (VMBay != -1)
                        {
                            vortexMixers.Add(i);
                            AppGlobals.VortexMixer.AddAccessoryAddress(VMBay, i);

                            // Scanning stops as soon as every configured mixer has been found.
                            if (++vmCnt == AppGlobals.VortexMixer.Count())
                                break;  // don't go through the rest...
                        }
                    }

                    if (vmCnt == AppGlobals.VortexMixer.Count())
                        break; //found it...

                    // If some are missing, the detecting state is cleared and Retry|Cancel shown;
                    // Retry rescans from scratch after 500 ms, Cancel records the cause and
                    // returns false.
                    CommandBase.Graphic(EnumGraphicCommandID.cWF_GR_CheckShakerComboBox, "0");

                    Thread.Sleep(50);

                    string msg = string.Format("Vortex Mixer is not Initialising.{0}Check if Vortex Mixer is connected and switched on.{0}Check the communications cables.{0}{0}Click 'Retry' to try again or{0}'Cancel' to abort the workflow.,Retry|Cancel", Environment.NewLine);

                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_DialogShowMessageBox, msg);

                    Msg.dialogReply = DialogResult.None;

                    while (true)
                    {
                        Thread.Sleep(40);
                        if (Msg.GetStringReply() == "Retry")
                            break;
                        if (Msg.GetStringReply() == "Cancel")
                        {
                            //stop the running thread
                            Msg.dialogMessage = "";

                            CommandBase.IsCancelledMsg = string.Format("Cause: Vortex Mixer is not Initialising.");
                            return false;
                        }
                    }

                    Thread.Sleep(50);
                    CommandBase.Graphic(EnumGraphicCommandID.cWF_GR_CheckShakerComboBox,
                        string.Format("{0},{1}", 1, "Detecting Vortex Mixers..."));

                    vmCnt = 0;
                    vortexMixers.Clear();
                    System.Threading.Thread.Sleep(500);
                }

                // The found addresses become the workflow's mixers, which the epilog waits on.
                AppGlobals.VortexMixer.SetWorkflowVortexMixers(vortexMixers);

                AppGlobals.VortexMixer.ResetFirmwareVersion();

                // Each found mixer is initialised and its firmware version stored by address.
                for (int i = 0; i < vmCnt; i++)
                {
                    _7505Dll.Init(vortexMixers[i], 1, 1);
                    AppGlobals.VortexMixer.firmwareVersion[vortexMixers[i]] = _7505Dll.GetVortexMixerFirmwareVersion(vortexMixers[i]);
                }

                CommandBase.Graphic(EnumGraphicCommandID.cWF_GR_CheckShakerComboBox, "0");
            }
            catch (Exception e)
            {
                DebugHelper.WriteException("InitShaker_Check() Exception:\n" + e.Message);

                // Only vortex mixer communications errors stop the run; other failures are logged
                // and the method returns true.
                if (e.Message.Contains("Vortex Mixer Communications Error"))
                    throw e;
                /* continue... */
            }
            return allShakersFound;
        }

        private void ShowVortexMixCommsError(DbRack rack)
        {
            // Clears the detecting state, then shows an OK-only message with the rack's one-based
            // deck position; it goes through Graphic, so only in unattended mode.
            CommandBase.Graphic(EnumGraphicCommandID.cWF_GR_CheckShakerComboBox, "0");
            string msg = string.Format("Cannot communicate with the Vortex Mixer at deck position {0}{1}Check if unit is powered on and installed on the deck{1}Also check communications cabling setup is in correct sequence between Vortex Mixers.", rack.Position + 1, Environment.NewLine);
            string msgBoxButtons = string.Format("{0},OK", msg);
            this.Graphic(EnumGraphicCommandID.cWF_GR_DialogShowMessageBox, msgBoxButtons);
        }

        /// <summary>
        /// Resets the workflow
        /// Called by:
        /// RunWorkflow
        /// StartValidationThread()
        /// </summary>
        /// <param name="workflow">The workflow.</param>
        private void ResetWorkflow(wfWorkflow workflow, int defaultStart = -1)
        {
            // A restore keeps its active group and task; otherwise the run starts at group 0, task
            // 0. defaultStart and the restore flag are passed to every group's reset.
            if (this.m_workflow.runningRestore == false)
            {
                this.m_workflow.activeTaskgroup = 0;
                this.m_workflow.activeTask = 0;
            }

            // The run ID is cleared here, before RunWorkflow creates or recovers the record.
            WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = string.Empty;

            foreach (wfDeckGroup dg in workflow.DeckGroups)
            {
                if (dg != null)
                {
                    dg.ResetDeckGroup(defaultStart, m_workflow.runningRestore);
                    // Dead-volume and needle offset values go back to -1 for every group.
                    dg.TubeDeadVolume = -1;
                    dg.TubeDeadVolumeNeedleLength = -1;
                    dg.TubeDeadVolumeNeedleInsert = -1;
                    dg.currentNeedleToBaseOffset = -1;
                }
            }

            // The highlight is cleared by sending "-1".
            Graphic(EnumGraphicCommandID.cWF_GR_DeckGroupHightLight, "-1");
        }

        private void ResetSameTools(wfWorkflow workflow)
        {
            // Marks a task when the next task, across group boundaries, uses the same tool serial
            // number. Example: A and B with tool 5, then C with tool 7, flags A only. The flag is
            // only ever set here.
            wfTaskBase prevTask = null;

            foreach (wfTaskGroup taskGroup in workflow.TaskGroups)
            {
                foreach (wfTaskBase task in taskGroup.Tasks)
                {
                    if (prevTask != null)
                        if (task.ToolSerialNo == prevTask.ToolSerialNo)
                            prevTask.SameToolAsNextTask = true;

                    prevTask = task;
                }
            }
        }
        /// <summary>
        /// Sets the tube height correction of the tube groups used by each task.
        /// </summary>
        /// <param name="workflow">The workflow.</param>
        private void ResetCorrectTubeHeights(wfWorkflow workflow)
        {
            foreach (wfTaskGroup taskGroup in workflow.TaskGroups)
            {
                foreach (wfTaskBase task in taskGroup.Tasks)
                {
                    // Each of a task's groups with index above 0, correction still -1 and a TUBE
                    // rack gets 10 and OpenYes for a mixer task, else 0. As only -1 values change,
                    // the first task to use a group decides its setting.
                    if (task.InputGroupIndex > 0)
                        if (workflow.DeckGroups[task.InputGroupIndex].TubeHeightCorrectionSetting == -1)
                            if (workflow.DeckGroups[task.InputGroupIndex].IsType(EnumRackClassType.TUBE.ToString(), -1, true))
                                if (task.ToolType == EnumToolType.Mixer)
                                {
                                    workflow.DeckGroups[task.InputGroupIndex].TubeHeightCorrectionSetting = 10f;
                                    workflow.DeckGroups[task.InputGroupIndex].ObjCapped = EnumCapped.OpenYes;
                                }
                                else
                                    workflow.DeckGroups[task.InputGroupIndex].TubeHeightCorrectionSetting = 0;

                    if (task.AuxGroupIndex > 0)
                        if (workflow.DeckGroups[task.AuxGroupIndex].TubeHeightCorrectionSetting == -1)
                            if (workflow.DeckGroups[task.AuxGroupIndex].IsType(EnumRackClassType.TUBE.ToString(), -1, true))
                                if (task.ToolType == EnumToolType.Mixer)
                                {
                                    workflow.DeckGroups[task.AuxGroupIndex].TubeHeightCorrectionSetting = 10f;
                                    workflow.DeckGroups[task.AuxGroupIndex].ObjCapped = EnumCapped.OpenYes;
                                }
                                else
                                    workflow.DeckGroups[task.AuxGroupIndex].TubeHeightCorrectionSetting = 0;

                    if (task.OutputGroupIndex > 0)
                        if (workflow.DeckGroups[task.OutputGroupIndex].TubeHeightCorrectionSetting == -1)
                            if (workflow.DeckGroups[task.OutputGroupIndex].IsType(EnumRackClassType.TUBE.ToString(), -1, true))
                                if (task.ToolType == EnumToolType.Mixer)
                                {
                                    workflow.DeckGroups[task.OutputGroupIndex].TubeHeightCorrectionSetting = 10f;
                                    workflow.DeckGroups[task.OutputGroupIndex].ObjCapped = EnumCapped.OpenYes;
                                }
                                else
                                    workflow.DeckGroups[task.OutputGroupIndex].TubeHeightCorrectionSetting = 0;
                }
            }
        }


        /// <summary>
        /// Resets the tasks.
        /// </summary>
        /// <param name="taskGroup">The task group.</param>
        public void ResetTasks(wfTaskGroup taskGroup)
        {
            for (int i = 0; i < taskGroup.Tasks.Count; i++)
            {
                if (taskGroup.Tasks[i] != null)
                {
                    // Clears completion and last-used markers; a UseNewTool set by
                    // CheckTaskGroupCompleted goes back to SameForSource for this run.
                    taskGroup.Tasks[i].Completed = false;
                    taskGroup.Tasks[i].LastUsedSample = -1;
                    taskGroup.Tasks[i].LastUsedObject = -1;
                    taskGroup.Tasks[i].VarValuesSet = false; // reset for next load workflow
                    if (taskGroup.Tasks[i].InheritTool == EnumInheritToolData.UseNewTool)
                        taskGroup.Tasks[i].InheritTool = EnumInheritToolData.SameForSource;
                }
            }
        }

        /// <summary>
        /// Resets the deck groups that are still at their first object, not yet used, when running a restored workflow.
        /// </summary>
        /// <param name="taskGroup">The task group.</param>
        public void ResetTube_Running_Restore(wfTaskGroup taskGroup)
        {
            if (taskGroup == null)
                return;


            // task.DeckGroups is the workflow's whole group list, so every group still at its
            // first, unused object is reset, not only this task's groups.
            foreach (wfTaskBase task in taskGroup.Tasks)
                if (task != null)
                    foreach (wfDeckGroup dg in task.DeckGroups)
                        if (dg != null)
                            if (dg.CurrentObjIndex == 0 && dg.DeckObjects[0].ObjUsed != EnumObjUsed.Used)
                                dg.ResetPosToDefaultStart();


        }

        /// <summary>
        /// Checks the task group completed.
        /// </summary>
        /// <param name="taskGroup">The task group.</param>
        /// <returns></returns>
        public bool CheckTaskGroupCompleted(wfTaskGroup taskGroup)
        {
            int tasksCompleted = 0;

            for (int i = 0; i < taskGroup.Tasks.Count; i++)
            {
                // UseSameTool tasks always count as done. A SameForSource task never counts; once
                // the task before it is complete it becomes UseNewTool and uncompleted, then
                // counts by its own flag. Example: [default tool done, SameForSource] gives 1 of
                // 2; after the second completes, the next check gives 2 of 2.
                if (taskGroup.Tasks[i].InheritTool == EnumInheritToolData.UseSameTool)
                    tasksCompleted += 1;
                else if (taskGroup.Tasks[i].InheritTool == EnumInheritToolData.SameForSource)
                {
                    if (i > 0)
                        if (taskGroup.Tasks[i - 1].Completed)
                        {
                            taskGroup.Tasks[i].Completed = false;
                            taskGroup.Tasks[i].InheritTool = EnumInheritToolData.UseNewTool;
                        }
                }
                else if (taskGroup.Tasks[i].InheritTool == EnumInheritToolData.UseDefaultTool || taskGroup.Tasks[i].InheritTool == EnumInheritToolData.UseNewTool || taskGroup.Tasks[i].InheritTool == EnumInheritToolData.Undefined || taskGroup.Tasks[i].ToolType_Options[0] == EnumToolType.None)
                {
                    if (taskGroup.Tasks[i].Completed)
                        tasksCompleted += 1;
                }
            }

            if (tasksCompleted == taskGroup.Tasks.Count)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Allows the increment of tube during process
        /// </summary>
        /// <param name="taskGroup">The task group.</param>
        public void AllowIncrementNextTube(wfTaskGroup taskGroup)
        {
            for (int i = 0; i < taskGroup.Tasks.Count; i++)
            {
                if (taskGroup.Tasks[i] != null)
                {
                    wfDeckGroup sourceDeckGroup = this.ReturnTaskGroupByType(taskGroup.Tasks[i], EnumGroupIs.GroupSource);
                    wfDeckGroup outputDeckGroup = this.ReturnTaskGroupByType(taskGroup.Tasks[i], EnumGroupIs.GroupOutput);
                    wfDeckGroup probeDispenserDeckGroup = this.ReturnTaskGroupByType(taskGroup.Tasks[i], EnumGroupIs.GroupUsingProbeDispenser);

                    // A source or output group at or past its last validated object may not
                    // advance and its task is marked complete. Example: ValidationCount 8 with
                    // CurrentObjIndex 7 blocks it; 6 allows it.
                    if (CommandBase.IsValidDeckGroup(sourceDeckGroup))
                        if (sourceDeckGroup.CurrentObjIndex >= sourceDeckGroup.ValidationCount - 1) // don't go anyway for last one...  can't update yet...
                        {
                            sourceDeckGroup.AllowSetNextObject = false;
                            taskGroup.Tasks[i].Completed = true;
                        }
                        else
                            sourceDeckGroup.AllowSetNextObject = true;

                    if (CommandBase.IsValidDeckGroup(probeDispenserDeckGroup))
                    {
                        // The probe dispenser group may advance in a single-tool group, or in a
                        // multi-tool group for the first task of a shared tool.
                        if (taskGroup.TaskType == EnumTaskType.SingleTool ||
                            (taskGroup.TaskType == EnumTaskType.MultiTool && taskGroup.Tasks[i].IsFirstCommonToolTask))
                        {
                            probeDispenserDeckGroup.AllowSetNextObject = true;
                        }
                    }

                    if (CommandBase.IsValidDeckGroup(outputDeckGroup))
                        if (outputDeckGroup.CurrentObjIndex >= outputDeckGroup.ValidationCount - 1)
                        {
                            outputDeckGroup.AllowSetNextObject = false;
                            taskGroup.Tasks[i].Completed = true;
                        }
                        else
                            outputDeckGroup.AllowSetNextObject = true;

                    // A task with no groups at all is marked complete when the task before it is
                    // complete, or when it is first in a group of more than one task.
                    if (taskGroup.Tasks[i].HasInputGroup != EnumHasGroup.HasGroup && sourceDeckGroup == null && probeDispenserDeckGroup == null
                        && taskGroup.Tasks[i].HasOutputGroup != EnumHasGroup.HasGroup && outputDeckGroup == null)
                        if (i > 0 && taskGroup.Tasks[i - 1].Completed || taskGroup.Tasks.Count > 1 && i == 0)  // also for the first one in the group...
                            taskGroup.Tasks[i].Completed = true;
                }
            }
        }

        /// <summary>
        /// Codes the list.
        /// </summary>
        /// <param name="code">The code.</param>
        /// <returns></returns>
        private List<string> CodeList(string code)
        {
            List<string> list = new List<string>();
            // Splits on commas and trims each part: " a, b ,c" gives a, b and c; an empty string
            // gives one empty entry.
            string[] codes = code.Split(',');

            for (int i = 0; i < codes.Count(); i++)
                list.Add(codes[i].Trim());

            return list;
        }

        private void UnLockSystem()
        {
            if (ProcessMode != EnumProcessMode.eUnAttended)
                return;

            // Only unattended runs unlock, and only when the sampler reports being locked.
            if (daltaRaSampler.Instance.Sys_Locked_Read(false))
            {
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.cWF_GR_MessageBox, "Unlocking System");
                LockCommands.Instance.UnLockSystem(false);
            }
        }
        private void StartRunThread()
        {
        }

        /// <summary>
        /// Handler for the routed workflow messages.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="daltaRa.Common.wfMessageEventArgs" /> instance containing the event data.</param>
        private void wfMessage_Messages(object sender, wfMessageEventArgs e)
        {
        }

        private void Graphic(EnumGraphicCommandID id, params string[] args)
        {
            // Forwards with newThread set to true.
            Graphic(id, true, args);
        }

        private void Graphic(EnumGraphicCommandID id, bool newThread, params string[] args)
        {
            // Graphic and GraphicStatus calls are dropped outside unattended mode; direct
            // wfGraphicRouter.FireCommand calls elsewhere in this class are not filtered this way.
            if (ProcessMode != EnumProcessMode.eUnAttended)
                return;

            wfGraphicRouter.FireCommand(new wfGraphicEventArgs(id, args));
        }

        private void GraphicStatus(string msg)
        {
            if (ProcessMode != EnumProcessMode.eUnAttended) return;
            this.Graphic(EnumGraphicCommandID.cWF_GR_StatusMessage, msg);
        }
    }
}
