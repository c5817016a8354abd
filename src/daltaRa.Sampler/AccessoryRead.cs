/*
 * Polls and drives sampler accessories through nested classes for a vacuum manifold, a rack
 * heater/cooler, a probe dispenser pump and a magnetic stirrer, and keeps workflow state in step
 * with them. The vacuum and heater/cooler classes are lazily created singletons. Their read
 * methods poll the device through daltaRaSampler.Instance only after a configured interval has
 * passed, except the demo status read. They write results into the static VacManifold and
 * HeaterCooler state, which later calls read back. The dispenser and stirrer classes frame text
 * commands, decode replies into StatusReply objects, retry, and block on operator dialogs through
 * Msg when communication fails. In demo mode most device traffic is replaced by simulated replies,
 * and Stop uses AddWFReportEvent to record each stirrer stop in the workflow report.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading;
using daltaRa.Common;
using static daltaRa.Common.SPEData;
using static daltaRa.Common.BackgroundProcesses;
using static daltaRa.Common.ToolData;
using daltaRa.Database.WorkflowReports;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Data;
using static daltaRa.Common.AccData;
using VacManifold = daltaRa.Common.SPEData.VacManifold;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Outer class holding the workflow report helper and the nested accessory classes; it has no
    /// instance state of its own.
    /// </summary>
    public class AccessoryRead
    {
        /// <summary>
        /// One static reports service is used by every call to AddWFReportEvent, across all nested
        /// accessory classes.
        /// </summary>
        private static readonly IWorkflowReportsService _workflowReportsService = new WorkflowReportsService();

        /// <summary>
        /// Builds a report event from the current run-time data in WF_RUN_TIME, stamped with the
        /// current UTC time in ticks. It adds the event to the reports service and saves it
        /// straight away, so every call costs a save. It then calls UpdateWFRunFailureReason for
        /// the current run ID.
        /// </summary>
        public static void AddWFReportEvent(string taskProcedureAction, string taskProcedureActionElement, string workflowReportEventDetails)
        {
            DbWorkflowReportEvent reportEvent = new DbWorkflowReportEvent();
            reportEvent.TimeStamp = System.DateTime.Now.ToUniversalTime().Ticks;
            reportEvent.WorkflowRunId = WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID;
            reportEvent.WorkflowStatus = WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus;
            reportEvent.WorkflowProcess = WF_RUN_TIME.WorkflowRunTimeData.WorkflowProcess;
            reportEvent.TaskGroupIndex = WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex;
            reportEvent.TaskIndex = WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup;
            reportEvent.TaskName = WF_RUN_TIME.WorkflowRunTimeData.TaskName;
            reportEvent.TaskProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
            // The chained assignments also write the three arguments back into
            // WF_RUN_TIME.WorkflowRunTimeData, so after this call the shared run-time data reports
            // this action, element and detail text to whatever reads it next.
            reportEvent.TaskProcedureAction = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedureAction = taskProcedureAction;
            reportEvent.TaskProcedureActionElement = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedureActionElement = taskProcedureActionElement;
            reportEvent.WorkflowReportEventDetails = WF_RUN_TIME.WorkflowRunTimeData.WorkflowReportEventDetails = workflowReportEventDetails;

            _workflowReportsService.AddWFReportEvent(reportEvent);
            _workflowReportsService.SaveWFReportEvents();
            daltaRa.Data.WFData.UofW.WfRun.UpdateWFRunFailureReason(WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID, true);
        }

        /// <summary>
        /// Polls the vacuum manifold. The state it acts on (status, port, address, last cycle time,
        /// read interval) lives in the static VacManifold type, so this class carries only the
        /// polling logic and the singleton.
        /// </summary>
        public class VacMan
        {
            private static AccessoryRead.VacMan m_instance;
            /// <summary>
            /// Lazily creates the single instance on first read. Both accessors are marked
            /// Synchronized, so the check-and-create cannot interleave with a concurrent get or
            /// reset.
            /// </summary>
            public static AccessoryRead.VacMan Instance
            {
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    if (m_instance == null)
                    {
                        m_instance = new AccessoryRead.VacMan();
                    }
                    return m_instance;
                }
                // The assigned value is ignored: any assignment, including null, disposes the
                // current instance and clears it, so the next get builds a fresh one.
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    if (m_instance != null)
                    {
                        m_instance.Dispose();
                        m_instance = null;
                    }
                }
            }

            public float WasteTankVolume;

            public void Dispose()
            {
                Dispose(true);
                // Use SupressFinalize in case a subclass
                // of this type implements a finalizer.
                System.GC.SuppressFinalize(this);
            }
            protected virtual void Dispose(bool disposing)
            {
            }

            /// <summary>
            /// Does nothing until vacReadInterval_Sec has elapsed since VacManifold.cycleTime.
            /// After that it either simulates a demo reading or polls the real unit. A valid reply
            /// is then routed by the current Vacuum_Status, to TrackVacuum while the valve is
            /// closed or to the display while bleeding.
            /// </summary>
            public void ReadVacuum()
            {

                if (System.DateTime.Now.Subtract(VacManifold.cycleTime).Seconds >= VacManifold.vacReadInterval_Sec)
                {
                    // While the manifold valve is open no reading is taken and cycleTime is left
                    // unchanged, so the next call checks again.
                    if (VacManifold.Vacuum_Status == VacManifold.enumVacStatus.Manifold_Val_Open)
                        return;

                    else if (Mode.IsDemo == true)
                    {
                        VacManifold.DemoReadVac();
                    }
                    else
                    {
                        // With the post-decrement test below, the body runs for attempts = 5, 4,
                        // 3, 2, 1 and 0, so up to six "S0" commands are sent before the failure is
                        // logged.
                        int attempts = 5;

                        do
                        {
                            SamplerResponse response = daltaRaSampler.Instance.Accessory_Comms(VacManifold.Port, VacManifold.Port, VacManifold.Address, "S0" + MyConstants.EOT, true);

                            // A reply is usable only when it exists, has more than one character
                            // and has 'S' as its second character. Any other reply, or a usable
                            // reply while the status is neither Closed nor Bleed, falls through to
                            // the next attempt.
                            if (response != null && response.Message.Length > 1 && response.Message[1].Equals('S'))
                            {

                                // Takes the text after the first 'S' up to the first EOT
                                // character: a message with 'S' in second place followed by "35"
                                // and EOT gives "35".
                                string status = response.Message.Split(new char[] { 'S' })[1].Split(new char[] { MyConstants.EOT })[0];

                                // A non-numeric value ends this read at once, with no further
                                // attempts and no debug log entry.
                                if (MyString.IsNumeric(status) == false)
                                    return;

                                if (VacManifold.Vacuum_Status == VacManifold.enumVacStatus.Manifold_Val_Closed)
                                {
                                    VacManifold.TrackVacuum(true, System.Convert.ToSingle(status));
                                    return;
                                }
                                else if (VacManifold.Vacuum_Status == VacManifold.enumVacStatus.Manifold_Val_Bleed)
                                {
                                    float vacuum = System.Convert.ToSingle(status);
                                    // During bleed, readings of 2 or less are shown as 0 and the
                                    // status returns to Idle; e.g. a reading of 1.5 displays 0 and
                                    // ends the bleed, while 2.5 is displayed as it is.
                                    if (vacuum <= 2) { vacuum = 0; VacManifold.Vacuum_Status = VacManifold.enumVacStatus.Idle; }
                                    VacManifold.DisplayVacuum(vacuum);
                                    return;
                                }
                            }

                        } while (attempts-- > 0);

                        // Reached when no attempt ended in one of the returns above.
                        SysDebug.WriteDebugInfo("ReadVacuum() Failed.");
                    }

                    // Restarts the read interval for the demo path and the path where every
                    // attempt failed.
                    VacManifold.cycleTime = System.DateTime.Now;
                }
            }
        }

        /// <summary>
        /// Drives the rack heater/cooler from repeated calls. ReadHeaterCoolerTemp reads the
        /// temperature and moves HeaterCooler.TempMode through reaching, holding and ending.
        /// ReadHeaterCoolerStatus watches the unit's stability report to start a hold countdown,
        /// and SetEndMode applies the configured end action. Temperatures are kept scaled by 100
        /// and divided by 100 for display.
        /// </summary>
        public class TempControl
        {
            #region ------------ Properties ------------

            private static AccessoryRead.TempControl m_instance;

            /// <summary>
            /// Demo simulation phase shared by ReadDemoTemp and ReadDemoStatus. At 0 it ramps
            /// toward Temp1, at 1 it waits stabilise_Sec seconds before reporting a stable status,
            /// and at 2 it holds near the target with random noise. The control logic below
            /// advances it as progress is made.
            /// </summary>
            public int DemoReadMode = 0;

            //demo advance passed on current temp
            private int status = -1;
            /// <summary>
            /// status and statusMode keep the digits of the last parsed "Q" reply, or the demo
            /// values, between calls. -1 means no status has been read yet, and
            /// ReadHeaterCoolerStatus acts on the stored values even on calls that send nothing.
            /// </summary>
            private int statusMode = -1;

            //demo settings
            public float startTemp = -1;
            /// <summary>
            /// Demo ramp rate in hundredths per second: 58 moves the simulated rack by 0.58 display
            /// units each second.
            /// </summary>
            public double tempIncrease_Persec = 58;
            /// <summary>
            /// Seconds the demo waits in phase 1 before reporting a stable temperature.
            /// </summary>
            public int stabilise_Sec = 20;

            /// <summary>
            /// Demo clock: the time of the last ramp step, or the start of the stabilising wait.
            /// </summary>
            public DateTime tempTime = new DateTime();

            /// <summary>
            /// Third character of the simulated "Q8" status reply returned in demo phase 0.
            /// </summary>
            public int heaterStatus = 0;

            #endregion

            #region ------------Initialize(Singleton and Disposable Pattern)----------

            /// <summary>
            /// Same lazily created, Synchronized singleton as VacMan; assigning any value disposes
            /// and clears the instance.
            /// </summary>
            public static AccessoryRead.TempControl Instance
            {
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get
                {
                    if (m_instance == null)
                    {
                        m_instance = new AccessoryRead.TempControl();
                    }
                    return m_instance;
                }
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    if (m_instance != null)
                    {
                        m_instance.Dispose();
                        m_instance = null;
                    }
                }
            }

            public void Dispose()
            {
                Dispose(true);
                // Use SupressFinalize in case a subclass
                // of this type implements a finalizer.
                System.GC.SuppressFinalize(this);
            }
            protected virtual void Dispose(bool disposing)
            {
            }

            #endregion

            /// <summary>
            /// Forwards display updates only while HeaterCooler.SendMsg is set; status messages
            /// fired directly through wfGraphicRouter elsewhere in this class do not pass through
            /// this switch.
            /// </summary>
            private static void sendMessage(EnumGraphicCommandID cmdid, string msg)
            {
                if (AccData.HeaterCooler.SendMsg == true)
                    wfGraphicRouter.FireCommand(cmdid, msg);
            }

            /// <summary>
            /// Each call first advances any running hold countdown and any pending end mode. Then,
            /// once Temp_ReadInterval milliseconds have passed since Temp_CycleTime, it reads the
            /// rack temperature (simulated in demo) and stores it in CurrentTemp. Finally it
            /// decides whether the target was reached or the room-temperature end has been passed.
            /// </summary>
            public void ReadHeaterCoolerTemp(int HCUnitID = 0)
            {
                SamplerResponse response = null;

                //READ RACK TEMP
                //---------------------------------

                if (HeaterCooler.holding == true)
                {
                    // Seconds left in the hold, shown in place of the temperature. With HoldTime
                    // 300 and a hold started 120.7 s ago, the (int) cast truncates to 120 and 180
                    // is displayed; at 0 or below the end mode is applied.
                    int HoldTimeRemaining = HeaterCooler.HoldTime - (int)System.DateTime.Now.Subtract(HeaterCooler.holdTime).TotalSeconds;
                    HeaterCooler.DisplayMode = HeaterCooler.EnumDisplayMode.Default;
                    HeaterCooler.RackTempData = HoldTimeRemaining;
                    sendMessage(EnumGraphicCommandID.AccTextAndGraphUpdate, string.Format("{0},{1}", HeaterCooler.DisplayMode, HeaterCooler.RackTempData));
                    if (HoldTimeRemaining <= 0)
                    {
                        SetEndMode(HCUnitID);
                    }
                }

                // A pending end request is applied here, before the timed read, and the mode is
                // then set to End_Room_Temp.
                if (HeaterCooler.TempMode == HeaterCooler.EnumTempMode.Set_End_Mode)
                {
                    SetEndMode(HCUnitID);
                    HeaterCooler.TempMode = HeaterCooler.EnumTempMode.End_Room_Temp;
                }

                // Everything below runs at most once per Temp_ReadInterval milliseconds; calls in
                // between only service the hold countdown and end request above.
                if (System.DateTime.Now.Subtract(HeaterCooler.Temp_CycleTime).TotalMilliseconds >= HeaterCooler.Temp_ReadInterval)
                {
                    float rTemp = -1;

                    if (Mode.IsDemo == true)
                    {
                        response = ReadDemoTemp();
                    }
                    else
                    {
                        // The post-decrement loop allows up to six "J1" requests ('J' followed by
                        // "1"), stopping at the first reply with an OK completion code.
                        int attempts = 5;

                        do
                        {
                            response = daltaRaSampler.Instance.Accessory_Comms(
                                HeaterCooler.AccComms[HCUnitID].portOut,
                                HeaterCooler.AccComms[HCUnitID].portIn,
                                HeaterCooler.AccComms[HCUnitID].address,
                                'J' + 1.ToString(),
                                true);

                            if (response.CompletionCode == CompletionCode.OK) break;

                        } while (attempts-- > 0);
                    }

                    // Accepts only an OK reply whose second character is 'J'. The reading is the
                    // text after the first 'J' up to EOT, so "J3650" followed by EOT gives 3650.
                    if (response.CompletionCode == CompletionCode.OK && response != null && response.Message.Length > 1 && response.Message[1].Equals('J'))
                    {
                        string status = response.Message.Split(new char[] { 'J' })[1].Split(new char[] { MyConstants.EOT })[0];
                        // An empty field leaves rTemp at -1, which the test below treats as a
                        // failed read.
                        if (status != string.Empty) rTemp = System.Convert.ToSingle(status);
                    }

                    // -1 is the no-reading marker, so any reading above it is accepted, including
                    // 0.
                    if (rTemp > -1)
                    {
                        HeaterCooler.CurrentTemp = rTemp;

                        sendMessage(EnumGraphicCommandID.WfActivity, string.Format("{0}", HeaterCooler.CurrentTemp / 100));

                        // TempTolerance is in display units; scaling by 100 matches the stored
                        // readings, e.g. 0.5 becomes 50.
                        float tolerance = HeaterCooler.TempTolerance * 100;

                        // CurrentTemp was just set to rTemp, so this asks whether the reading is
                        // strictly below Temp1 but within tolerance, or strictly above it but
                        // within tolerance, while a hold mode is active. With Temp1 3700 and
                        // tolerance 50, readings of 3660 and 3740 count as reached and 3640 does
                        // not.
                        if ((HeaterCooler.TempMode == HeaterCooler.EnumTempMode.Hold_Temp ||
                           HeaterCooler.TempMode == HeaterCooler.EnumTempMode.Hold_Temp_With_Wait)
                           && ((HeaterCooler.Temp1 > HeaterCooler.CurrentTemp && rTemp >= HeaterCooler.Temp1 - tolerance) ||
                           (HeaterCooler.Temp1 < HeaterCooler.CurrentTemp && rTemp <= HeaterCooler.Temp1 + tolerance)))
                        {
                            //Rack has reached the temperature setting
                            HeaterCooler.SetTempReached = true;

                            // Moves the demo simulation to its hold phase.
                            DemoReadMode = 2;

                            // Plain Hold_Temp finishes as soon as the target is reached, leaving
                            // the unit holding. Hold_Temp_With_Wait with a positive HoldTime
                            // starts a timed hold instead, and without one it also finishes at
                            // once.
                            if (HeaterCooler.TempMode == HeaterCooler.EnumTempMode.Hold_Temp)
                            {
                                EndTempControl(true);
                            }
                            else if (HeaterCooler.HoldTime > 0)
                            {
                                if (HeaterCooler.holding == false)
                                {
                                    // Without a stability wait the countdown starts at the first
                                    // in-tolerance reading, and the block at the top of this
                                    // method counts it down on later calls.
                                    if (HeaterCooler.WaitForStable == false)
                                    {
                                        DemoReadMode = 2;
                                        // START HOLD COUNTDOWN
                                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.WfStatusMessage, string.Format("Maintain Rack Temperature at {0} for {1}", HeaterCooler.Temp1, HeaterCooler.HoldTime));
                                        HeaterCooler.holdTime = DateTime.Now;
                                        HeaterCooler.holding = true;
                                    }
                                    else if (HeaterCooler.WaitForStable == true)
                                    {
                                        // With a stability wait the countdown is left to
                                        // ReadHeaterCoolerStatus, which starts it once the unit
                                        // reports status 8 with statusMode 3 or higher. In demo
                                        // this branch switches to phase 1 and restarts tempTime,
                                        // so the simulated status turns stable after stabilise_Sec
                                        // seconds.
                                        sendMessage(EnumGraphicCommandID.AccTextAndGraphUpdate, "2,STABILIZING");

                                        if (Mode.IsDemo && DemoReadMode != 1)
                                        {
                                            DemoReadMode = 1;
                                            tempTime = System.DateTime.Now;
                                        }

                                        //--wait for stable temp in ReadHeaterCoolerStatus()
                                    }
                                }
                            }
                            else
                            {
                                EndTempControl(true);
                            }
                        }
                        else if (HeaterCooler.TempMode == HeaterCooler.EnumTempMode.End_Room_Temp &&
                           ((HeaterCooler.Temp1 > HeaterCooler.CurrentTemp && rTemp >= HeaterCooler.RoomTemp) ||
                           (HeaterCooler.Temp1 < HeaterCooler.CurrentTemp && rTemp <= HeaterCooler.RoomTemp)))
                        {
                            // In End_Room_Temp, SetEndMode has placed Temp1 1000 beyond room
                            // temperature, so the test above fires as the reading crosses
                            // RoomTemp. Heating toward Temp1 3200 with RoomTemp 2200, a reading of
                            // 2210 ends it; cooling toward 1200, a reading of 2190 does.
                            if (Mode.IsDemo == false)
                            {
                                // Sends "X" and repeats while the reply's second character is not
                                // 'X' and the numeric code of its third character is non-zero;
                                // this loop has no attempt limit.
                                do
                                {
                                    //Force Action command in case it complete too early before the temperature reached the target
                                    response = daltaRaSampler.Instance.Accessory_Comms(
                                        HeaterCooler.AccComms[HCUnitID].portOut,
                                        HeaterCooler.AccComms[HCUnitID].portIn,
                                        HeaterCooler.AccComms[HCUnitID].address,
                                        "X",
                                        true);
                                }//Only end when NO ERROR RESPONSE
                                while (response.Message[1] != 'X' && System.Convert.ToInt16(response.Message[2]) != 0);
                            }

                            // Unlike the hold branches, this ends control completely and returns
                            // before Temp_CycleTime is touched.
                            EndTempControl(false);

                            return;
                        }
                    }
                    else { Console.WriteLine("ReadTemp failed"); }

                    // Restarts the read interval; a failed read also restarts it, so the next try
                    // waits a full interval.
                    HeaterCooler.Temp_CycleTime = System.DateTime.Now;
                }
            }

            /// <summary>
            /// Sends "Q" at most once per Status_ReadInterval and keeps the parsed digits in the
            /// status fields; in demo mode the simulator is called on every call instead. The
            /// stored values are evaluated on every call, so a stable report starts the hold
            /// countdown, or ends control when HoldTime is not positive.
            /// </summary>
            public void ReadHeaterCoolerStatus(int HCUnitID = 0)
            {
                SamplerResponse response = null;

                //READ RACK STATUS
                //---------------------------------

                if (Mode.IsDemo)
                {
                    // In demo phase 0 the simulated reply is returned but not parsed, because
                    // parsing happens only in the branch below. The simulated status changes only
                    // when phase 1 of ReadDemoStatus writes the fields directly.
                    response = ReadDemoStatus();
                }
                else if (System.DateTime.Now.Subtract(HeaterCooler.Status_CycleTime).TotalMilliseconds >= HeaterCooler.Status_ReadInterval)
                {
                    // The interval restarts before sending, so a failed poll is not retried until
                    // the next interval has passed.
                    HeaterCooler.Status_CycleTime = System.DateTime.Now;
                    int attempts = 5;

                    do
                    {
                        response = daltaRaSampler.Instance.Accessory_Comms(
                                HeaterCooler.AccComms[HCUnitID].portOut,
                                HeaterCooler.AccComms[HCUnitID].portIn,
                                HeaterCooler.AccComms[HCUnitID].address,
                                "Q",
                                true);

                        if (response.CompletionCode == CompletionCode.OK) break;

                    } while (attempts-- > 0);

                    // The first character after 'Q' becomes status and, when present, the second
                    // becomes statusMode: "Q83" then EOT gives 8 and 3. A one-character field
                    // leaves the previous statusMode in place.
                    if (response.CompletionCode == CompletionCode.OK && response != null && response.Message.Length > 1 && response.Message[1].Equals('Q'))
                    {
                        string reply = response.Message.Split(new char[] { 'Q' })[1].Split(new char[] { MyConstants.EOT })[0];
                        if (reply != string.Empty)
                        {
                            status = System.Convert.ToInt16(reply.Substring(0, 1));

                            if (reply.Length > 1)
                                statusMode = System.Convert.ToInt16(reply.Substring(1, 1));

                            Console.WriteLine(string.Format("{0}.{1}", status, statusMode));
                        }
                    }
                }

                // A failed poll leaves the earlier values in place, so this block can act on the
                // last status that was read.
                if (status > -1)
                {
                    //Set Temp Reached
                    if (status == 8 && statusMode >= 3)
                    {
                        //Reported that the rack has reached its temp and temp has stabilised at least once
                        HeaterCooler.StableTempReached = true;

                        // START HOLD COUNTDOWN
                        if (HeaterCooler.HoldTime > 0)
                        {
                            // The countdown starts only once, and only in Hold_Temp_With_Wait; the
                            // top block of ReadHeaterCoolerTemp then counts it down.
                            if (HeaterCooler.holding == false && HeaterCooler.TempMode == HeaterCooler.EnumTempMode.Hold_Temp_With_Wait && HeaterCooler.HoldTime > 0)
                            {
                                HeaterCooler.holdTime = DateTime.Now;
                                HeaterCooler.holding = true;
                            }
                        }
                        else
                        {
                            // A stable report with no positive HoldTime ends control while keeping
                            // the temperature held.
                            EndTempControl(true);
                        }
                    }

                }
                else { SysDebug.WriteDebugInfo("ReadHeaterCoolerStatus() Failed."); }
            }

            /// <summary>
            /// Applies HeaterCooler.EndMode, matched by exact text. "Temperature Off" switches the
            /// unit off, and "Temperature Hold" keeps the current target. "Room Temperature"
            /// retargets the unit past room temperature so ReadHeaterCoolerTemp can stop it on
            /// crossing. Any other text changes nothing.
            /// </summary>
            private void SetEndMode(int HCUnitID)
            {
                int attempts = 0;
                SamplerResponse response = null;

                switch (HeaterCooler.EndMode)
                {
                    case "Temperature Off":
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.WfStatusMessage, "Temperature Control of Rack has been switched off");
                        response = null;
                        attempts = 0;
                        if (Mode.IsDemo == false)
                        {
                            // Sends "X" until the reply's second character is 'X' or the code of
                            // its third character is zero, for up to six tries. Control is turned
                            // off afterwards whatever the replies were.
                            do
                            {
                                //Force Action command in case it complete too early before the temperature reached the target
                                response = daltaRaSampler.Instance.Accessory_Comms(
                                    HeaterCooler.AccComms[HCUnitID].portOut,
                                    HeaterCooler.AccComms[HCUnitID].portIn,
                                    HeaterCooler.AccComms[HCUnitID].address,
                                    "X",
                                    true);

                                //Only end when NO ERROR RESPONSE
                                if (response.Message[1] == 'X' || Convert.ToInt16(response.Message[2]) == 0)
                                    break;

                            } while (attempts++ < 5);
                        }

                        EndTempControl(false);
                        break;
                    // Clears the hold and reached flags so a later temperature step starts from a
                    // clean state, then ends control in holding state.
                    case "Temperature Hold":
                        HeaterCooler.DisplayMode = HeaterCooler.EnumDisplayMode.TempStable;
                        HeaterCooler.holding = false;
                        HeaterCooler.StableTempReached = false;
                        HeaterCooler.SetTempReached = false;
                        DemoReadMode = 2;
                        HeaterCooler.TempMode = HeaterCooler.EnumTempMode.End_Hold_Temp;
                        HeaterCooler.MonitorHeaterCooler = HeaterCooler.HCMonitor.Inactive_Hold;
                        EndTempControl(true);
                        break;
                    case "Room Temperature":
                        HeaterCooler.RoomTemp = -1;
                        attempts = 0;
                        // Reads the room temperature up to five times (attempts 0 through 4),
                        // scaling the sensor value by 100; demo uses 2200. The first reading above
                        // -1 is kept.
                        do
                        {
                            float RTtemp = -1;
                            if (Mode.IsDemo == false)
                            {
                                //--read the room temp from the temp/humidity sensor to be consistent in calc for end temp (use RT start +-)
                                RTtemp = Convert.ToSingle(daltaRaSampler.Instance.GetHardware(daltaRaSampler.EnumHardware.Temperature)) * 100;   //ReadRoomTemp
                            }
                            else
                            {
                                RTtemp = 2200;
                            }

                            if (RTtemp > -1)
                            {
                                HeaterCooler.RoomTemp = Convert.ToInt16(RTtemp);
                                break;
                            }
                        }
                        while (attempts++ <= 3);

                        // If every read failed, RoomTemp is still -1 and falls back to 2200.
                        if (HeaterCooler.RoomTemp == -1) HeaterCooler.RoomTemp = 2200; //use default RT if temp probe failed

                        string tempMsg = "";
                        int endTemp = HeaterCooler.RoomTemp;

                        // The unit's target overshoots room temperature by 1000 in the direction
                        // of travel. Room 2200 with the rack at 3700 gives endTemp 1200 (cooling);
                        // with the rack at 1500 it gives 3200 (heating).
                        if (HeaterCooler.RoomTemp < HeaterCooler.CurrentTemp)
                        {
                            endTemp -= 1000;
                            tempMsg = "Cooling the Rack to Room Temperature";
                        }
                        else
                        {
                            endTemp += 1000;
                            tempMsg = "Heating the Rack to Room Temperature";
                        }

                        attempts = 0;
                        do
                        {
                            // attempts++ > 3 lets four full command sequences run; the fifth pass
                            // throws.
                            if (attempts++ > 3)
                                throw new System.Exception(string.Format("FAILED TO SET THE ENDING TEMP"));

                            // Demo sends nothing. It resets tempTime and returns the simulation to
                            // its ramp phase, so ReadDemoTemp moves toward the new Temp1.
                            if (Mode.IsDemo == true)
                            {
                                tempTime = new DateTime();
                                DemoReadMode = 0;
                                break;
                            }

                            // Sends "A" and "B" with endTemp, then "K0" and "G". Because &&
                            // short-circuits, the first non-OK reply skips the rest, and the whole
                            // sequence restarts from "A" on the next pass.
                            if (
                               daltaRaSampler.Instance.Accessory_Comms(HeaterCooler.AccComms[HCUnitID].portOut, HeaterCooler.AccComms[HCUnitID].portIn, HeaterCooler.AccComms[HCUnitID].address, "A" + string.Format("{0}", endTemp), true).CompletionCode == CompletionCode.OK &&
                               daltaRaSampler.Instance.Accessory_Comms(HeaterCooler.AccComms[HCUnitID].portOut, HeaterCooler.AccComms[HCUnitID].portIn, HeaterCooler.AccComms[HCUnitID].address, "B" + string.Format("{0}", endTemp), true).CompletionCode == CompletionCode.OK &&
                               daltaRaSampler.Instance.Accessory_Comms(HeaterCooler.AccComms[HCUnitID].portOut, HeaterCooler.AccComms[HCUnitID].portIn, HeaterCooler.AccComms[HCUnitID].address, "K" + string.Format("{0}", 0f), true).CompletionCode == CompletionCode.OK &&
                               daltaRaSampler.Instance.Accessory_Comms(HeaterCooler.AccComms[HCUnitID].portOut, HeaterCooler.AccComms[HCUnitID].portIn, HeaterCooler.AccComms[HCUnitID].address, "G", true).CompletionCode == CompletionCode.OK)
                            {
                                break;
                            }
                            //-----------------------
                        }
                        while (true);

                        HeaterCooler.DisplayMode = HeaterCooler.EnumDisplayMode.TempStable;
                        // Temp1 becomes the overshooting target, which the End_Room_Temp check in
                        // ReadHeaterCoolerTemp compares against RoomTemp.
                        HeaterCooler.Temp1 = endTemp;
                        HeaterCooler.Temp2 = endTemp;
                        // Integer division: a RoomTemp of 2250 is displayed as 22.
                        HeaterCooler.RackTempData = HeaterCooler.RoomTemp / 100;
                        sendMessage(EnumGraphicCommandID.AccTextAndGraphUpdate, string.Format("{0},{1}", HeaterCooler.DisplayMode, HeaterCooler.RackTempData));

                        HeaterCooler.holding = false;
                        HeaterCooler.StableTempReached = false;
                        HeaterCooler.SetTempReached = false;
                        HeaterCooler.TempMode = HeaterCooler.EnumTempMode.End_Room_Temp;
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.WfStatusMessage, tempMsg);
                        break;
                }
            }

            /// <summary>
            /// With false it ends control: the display shows OFF, the monitor becomes Inactive, the
            /// Accessories background process is removed and RackReady is set. With true it leaves
            /// the unit holding: the display shows HOLD, the monitor becomes Inactive_Hold and the
            /// mode becomes End_Hold_Temp. In both cases the display is refreshed through
            /// sendMessage.
            /// </summary>
            private void EndTempControl(bool holdingTemp)
            {
                if (holdingTemp == false)
                {
                    HeaterCooler.DisplayMode = HeaterCooler.EnumDisplayMode.Off;
                    HeaterCooler.RackTempData = "OFF";

                    HeaterCooler.MonitorHeaterCooler = HeaterCooler.HCMonitor.Inactive;

                    BackGroundProcesses.Remove(ActiveProcess.Accessories);
                    HeaterCooler.RackReady = true;
                }
                else
                {
                    HeaterCooler.DisplayMode = HeaterCooler.EnumDisplayMode.TempHolding;
                    HeaterCooler.RackTempData = "HOLD";
                    HeaterCooler.MonitorHeaterCooler = HeaterCooler.HCMonitor.Inactive_Hold;
                    HeaterCooler.TempMode = HeaterCooler.EnumTempMode.End_Hold_Temp;
                }

                sendMessage(EnumGraphicCommandID.AccTextAndGraphUpdate, string.Format("{0},{1}", HeaterCooler.DisplayMode, HeaterCooler.RackTempData));
            }

            /// <summary>
            /// Builds a simulated "J" reply so the demo goes through the same parsing in
            /// ReadHeaterCoolerTemp as real hardware. Phase 0 ramps CurrentTemp toward Temp1 by
            /// tempIncrease_Persec for each elapsed second. Phases 1 and 2 return a noisy value
            /// near the held temperature.
            /// </summary>
            public SamplerResponse ReadDemoTemp()
            {
                float temp = HeaterCooler.CurrentTemp;

                switch (DemoReadMode)
                {
                    case 0:
                        //HEAT UP/COOL -------------------    
                        if (HeaterCooler.Temp1 > HeaterCooler.CurrentTemp)
                        {
                            // With 58 per second and 2.5 s since tempTime, the step is round(145)
                            // = 145, so 3000 becomes 3145 while heating, or 2855 while cooling.
                            temp = HeaterCooler.CurrentTemp + (float)System.Math.Round((DateTime.Now.Subtract(tempTime).TotalSeconds * tempIncrease_Persec), 0);
                        }
                        else
                        {
                            temp = HeaterCooler.CurrentTemp - (float)System.Math.Round((DateTime.Now.Subtract(tempTime).TotalSeconds * tempIncrease_Persec), 0);
                        }

                        // Resetting tempTime makes each step cover only the time since the
                        // previous demo read.
                        tempTime = DateTime.Now;
                        break;
                    case 1:
                    case 2:
                        //HOLD AT TEMP ------------------- 
                        temp = ReadStableTemp();
                        break;
                }

                //$M,0,1JXXXX<EOT>
                string cmdMsg = string.Format("M,0,1{0}{1}{2}", 'J', temp, MyConstants.EOT);

                // Joins STX, the message and ETX with commas and marks the completion code OK, so
                // the caller's completion check passes.
                SamplerResponse res = new SamplerResponse(string.Format("{0},{1},{2}", MyConstants.STX, cmdMsg, MyConstants.ETX));

                res.CompletionCode = CompletionCode.OK;

                return res;
            }

            /// <summary>
            /// Scales CurrentTemp by 100 and shifts it by a random amount under 200. The shift goes
            /// up or down depending on whether moving it would cross Temp1 plus or minus a third of
            /// the tolerance. The result is divided back by 100 with integer truncation.
            /// </summary>
            private int ReadStableTemp()
            {
                int iTemp = (int)(HeaterCooler.CurrentTemp * 100);
                int tolerance = (int)(HeaterCooler.TempTolerance * 100 / 3); //pump control is very stable 

                //hold in the middle, use high-low to change temp
                Random rnd = new Random();
                // Random.Next's upper bound is exclusive, so nRnd lies in -200..199; a value of
                // zero leaves the temperature unchanged.
                int nRnd = rnd.Next(-200, 200);

                //assume the temp is control within 1 degree
                if (nRnd > 0)
                {
                    if (iTemp + nRnd > HeaterCooler.Temp1 + tolerance)
                    {
                        iTemp -= nRnd;
                    }
                    else
                    {
                        iTemp += nRnd;
                    }
                }
                if (nRnd < 0)
                {
                    if (iTemp - nRnd < HeaterCooler.Temp1 - tolerance)
                    {
                        iTemp += nRnd;
                    }
                    else
                    {
                        iTemp -= nRnd;
                    }
                }

                return iTemp / 100;
            }

            /// <summary>
            /// Phase 0 returns a simulated "Q" reply of 8 followed by heaterStatus. Phase 1 returns
            /// null, but after stabilise_Sec seconds it writes status 8 and statusMode 4 directly
            /// and starts the hold countdown. Phase 2 returns null and changes nothing.
            /// </summary>
            public SamplerResponse ReadDemoStatus()
            {
                SamplerResponse response = null;

                switch (DemoReadMode)
                {
                    case 0:
                        //$M,0,1Q8XX<EOT/>
                        string cmdMsg = string.Format("M,0,1{0}{1}{2}{3}", 'Q', 8, heaterStatus, MyConstants.EOT);

                        response = new SamplerResponse(string.Format("{0},{1},{2}", MyConstants.STX, cmdMsg, MyConstants.ETX));
                        response.CompletionCode = CompletionCode.OK;
                        break;

                    case 1:
                        //STABILIZED HERE---------------
                        if (System.DateTime.Now.Subtract(tempTime).TotalSeconds >= stabilise_Sec)
                        {
                            status = 8;
                            statusMode = 4;

                            HeaterCooler.StableTempReached = true;
                            HeaterCooler.holdTime = DateTime.Now;
                            HeaterCooler.holding = true;
                            DemoReadMode = 2;
                        }
                        break;
                }

                return response;
            }
        }

        /// <summary>
        /// Drives a probe dispenser pump over an auxiliary serial port.
        /// SendDispenserCommand_Command frames commands, and SendCommand and TranslateReply poll
        /// and decode the replies. Lost communication leads to TryToReconnect and an operator
        /// prompt. Device errors surface as InitException, PlungerException or plain exceptions.
        /// </summary>
        public class ProbeDispenser
        {
            #region ------------Properties & Constructor------------

            /// <summary>
            /// Command strings sent after the "/1" pump prefix. "Q" and commands starting with "?"
            /// are queries and go out without the run suffix "R".
            /// </summary>
            public class CMDID
            {
                public const string GET_STATUS = "Q";
                public const string GET_PLUNGER_POSITION = "?4";
                public const string INIT_PUMP = "Z0,0,3";
                public const string RESIDUAL_VOL_BACKLASH_STEPS = "k50K30";
                public const string RUN_COMMAND = "R";
                public const int PUMP_NUMBER = 1;
            }

            /// <summary>
            /// Identity, deck position and serial port of this dispenser. SendCommand requires the
            /// port to be 1 to 3, and the position and port appear in the operator's comms error
            /// message.
            /// </summary>
            public string probeDisepenserAccessoryID;
            public int probeDisepenserAccessoryPosition;
            public int probeDisepenserAccessorySerialPort;
            public bool m_initialised = false;

            //the total steps that the pump need to add 
            public int sourceGroupIndex = -1;
            public int lastUsedSourceGroupIndex = -1;
            /// <summary>
            /// Last plunger position read; UpdatePosition and WaitForIdle refresh it and publish it
            /// with sourceGroupIndex to the dispenser display.
            /// </summary>
            public int dispenserPos = 0;

            /// <summary>
            /// Static, so its value is shared by every dispenser instance.
            /// </summary>
            public static EnumToolType dispenserType;

            /// <summary>
            /// Dispenser replies end with CR LF; the polling loops stop once the gathered text ends
            /// with it.
            /// </summary>
            private const string REPLY_EOM = "\r\n";

            public ProbeDispenser(string probeDisepenserAccessoryID, int probeDisepenserAccessoryPosition, int probeDisepenserAccessorySerialPort)
            {
                this.probeDisepenserAccessoryID = probeDisepenserAccessoryID;
                this.probeDisepenserAccessoryPosition = probeDisepenserAccessoryPosition;
                this.probeDisepenserAccessorySerialPort = probeDisepenserAccessorySerialPort;
            }

            public void Dispose()
            {
                System.GC.SuppressFinalize(this);
            }

            /// <summary>
            /// Returned by GetDispenserPlungerSteps in demo mode instead of querying the pump.
            /// </summary>
            private int m_demoPlungerSteps;

            public int DemoPlungerSteps
            {
                get { return m_demoPlungerSteps; }
                set { m_demoPlungerSteps = value; }
            }

            #endregion

            #region ------------internal clases------------

            /// <summary>
            /// Decoded dispenser reply. Status and Error come from the status character, Data from
            /// the text after it, and CompletionCode from how TranslateReply classified them.
            /// </summary>
            public class StatusReply
            {
                #region ------------Properties------------
                public CompletionCode CompletionCode;
                public enumStatus Status = enumStatus.None;
                public enumError Error = enumError.None;
                public string errMsg = "";
                public string Data = "";
                public string reply = "";
                #endregion
            }

            public class InitException : Exception { public InitException(string message) : base(message) { } }

            public class PlungerException : Exception { public PlungerException(string message) : base(message) { } }

            #endregion

            #region ------------enumerations------------

            /// <summary>
            /// TranslateReply casts a single status bit, so a decoded reply yields only Busy (0) or
            /// Idle (1); NoResponse is assigned when nothing usable arrived. NotConnected is an
            /// alias of NoResponse.
            /// </summary>
            public enum enumStatus
            {
                NoResponse = -2,
                None = -1,
                Busy = 0,
                Idle = 1,
                NotConnected = NoResponse,
                NotInitialized = 2
            };

            /// <summary>
            /// Values are cast from a five-bit field, so 0 to 31 can appear, and codes without a
            /// name here fall to CheckErrors' default case. InitialisationError is an alias of
            /// Init_Error.
            /// </summary>
            public enum enumError
            {
                No_Error = 0,
                Init_Error = 1,
                Invalid_Command = 2,
                Invalid_Paramater = 3,
                UnInit = 7,
                Plunger_Overload = 9,
                Valve_Overload = 10,
                Move_NotAllowed = 11,
                Command_Overflow = 15,
                None = 20,
                InitialisationError = Init_Error,
                HomeSwitchError = 21,
                Tool_needle_is_correctly_installed = 22,
                MISSING_HOME_SENSOR = 23,
                NO_TIP_COUPLED_TO_WORKBASE = 24
            };

            #endregion

            #region ------------public methods------------

            /// <summary>
            /// Returns the plunger position. Demo mode gives the demo counter; otherwise it comes
            /// from the Data of a "?4" status reply or from the caller's string. Empty or
            /// non-numeric text gives 0.
            /// </summary>
            public int GetDispenserPlungerSteps(string inPosStr = null)
            {
                if (daltaRa.Common.Mode.IsDemo)
                    return DemoPlungerSteps;

                string posStr;
                if (inPosStr == null)
                    posStr = GetStatusReply(true).Data;
                else
                    posStr = inPosStr;

                if (posStr != string.Empty && MyString.IsNumeric(posStr))
                    return Convert.ToInt16(posStr);

                return 0;
            }

            /// <summary>
            /// Any successful status query counts as initialised. An InitException or
            /// PlungerException from the query returns false, and any other failure is rethrown
            /// with added context.
            /// </summary>
            public bool IsInit()
            {
                try
                {
                    AccessoryRead.ProbeDispenser.StatusReply statReply = GetStatusReply(false);
                    return true;
                }
                catch (AccessoryRead.ProbeDispenser.InitException)
                {
                    //Sometimes the Probe Dispenser will give INIT Error on first reply after being powered ON.
                    return false;
                }
                catch (AccessoryRead.ProbeDispenser.PlungerException)
                {
                    return false;
                }
                catch (Exception excp)
                {
                    throw new System.Exception(ExceptionHandler.AddException(excp.Message, "Unexpected error while trying to initialise the Probe Dispenser."));
                }
            }

            /// <summary>
            /// Sends a command to the Probe Dispenser.
            /// </summary>
            /// <param name="commsPort">Comms port number</param>
            /// <param name="cmd">Command</param>
            public SamplerResponse SendDispenserCommand_Command(int commsPort, string cmd)
            {
                // An empty command throws first; in demo mode an empty OK response is then
                // returned without touching the port.
                SamplerResponse response = new SamplerResponse("");

                if (cmd == string.Empty)
                    throw new Exception("Error while trying to send a command to the Probe Dispenser. The command cannot be empty.");

                if (Mode.IsDemo)
                {
                    response.CompletionCode = CompletionCode.OK;
                    return response;
                }

                //Flush
                string discardMessage;
                // Reads and discards until a read comes back empty, so leftover bytes from an
                // earlier reply are not taken as the reply to this command.
                do
                {
                    discardMessage = daltaRaSampler.Instance.AuxRead(commsPort).Message;
                }
                while (discardMessage != string.Empty);

                // The run suffix is added only to action commands that lack one. Queries ("Q",
                // anything starting with "?") and commands already ending in "R" are left as they
                // are.
                string R = "";

                //Construct message
                if (!cmd.StartsWith(CMDID.GET_STATUS) && !cmd.StartsWith("?")
                    && !cmd.EndsWith(CMDID.RUN_COMMAND))
                {
                    R = CMDID.RUN_COMMAND;
                }

                // Frames the command as '/', pump number, command, suffix and CR: INIT_PUMP
                // becomes "/1Z0,0,3R\r" and GET_STATUS becomes "/1Q\r".
                cmd = string.Format("/{0}{1}{2}{3}", CMDID.PUMP_NUMBER, cmd, R, '\r');

                if (CommonSettings.Write_To_Console) Console.WriteLine(string.Format("COMMAND OUT: {0}", cmd));

                //Send command
                response = daltaRaSampler.Instance.AuxWrite(commsPort, cmd);

                return response;
            }

            /// <summary>
            /// Queries the plunger position and, when the reply carries data, stores it in
            /// dispenserPos and sends "ASP,sourceGroupIndex,position" to the dispenser display.
            /// Non-numeric data throws here, whereas WaitForIdle swallows that case.
            /// </summary>
            public void UpdatePosition()
            {
                AccessoryRead.ProbeDispenser.StatusReply statReply = GetStatusReply(true);
                if (statReply.Data != "")
                {
                    dispenserPos = Convert.ToInt16(statReply.Data);

                    string prepend = "ASP";

                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.ControlDispenserProbe, string.Format("{0},{1},{2}", prepend, sourceGroupIndex, dispenserPos));
                }
            }

            /// <summary>
            /// Waits for the status of the probe dispenser to be idle.
            /// </summary>
            public AccessoryRead.ProbeDispenser.StatusReply WaitForIdle(bool withPlungerPosition = true)
            {
                // Polls every 20 ms, with no time limit, until a reply decodes as Idle, publishing
                // plunger positions while the pump is busy. Errors thrown by GetStatusReply leave
                // the loop.
                AccessoryRead.ProbeDispenser.StatusReply statReply = GetStatusReply(withPlungerPosition);

                while (statReply.Status != enumStatus.Idle)
                {
                    if (statReply.Data != "")
                    {
                        try
                        {
                            dispenserPos = Convert.ToInt16(statReply.Data);

                            string prepend = "ASP";
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.ControlDispenserProbe, string.Format("{0},{1},{2}", prepend, sourceGroupIndex, dispenserPos));
                        }
                        catch 
                        {
                            //the data may not be a number 

                        }
                    }

                    statReply = GetStatusReply(withPlungerPosition);

                    Thread.Sleep(20);
                }

                return statReply;
            }

            /// <summary>
            /// Sends "?4" when the plunger position is wanted, otherwise "Q"; both are queries, so
            /// no run suffix is added. expectedError lists error codes to accept as OK.
            /// </summary>
            public AccessoryRead.ProbeDispenser.StatusReply GetStatusReply(bool withPlungerPosition = false, List<enumError> expectedError = null)
            {
                string cmd = (withPlungerPosition) ? CMDID.GET_PLUNGER_POSITION : CMDID.GET_STATUS;

                return SendCommand(cmd, expectedError);
            }

            /// <summary>
            /// Sends a command and polls for the reply, returning it once it decodes as OK. A
            /// no-response result triggers TryToReconnect and a resend, over at most two rounds,
            /// and device errors go through CheckErrors, which throws. Exceptions are rewrapped
            /// with context, keeping InitException and PlungerException as their own types so
            /// callers such as IsInit can tell them apart.
            /// </summary>
            public AccessoryRead.ProbeDispenser.StatusReply SendCommand(string cmd, List<enumError> expectedError = null)
            {
                AccessoryRead.ProbeDispenser.StatusReply statusReply = new AccessoryRead.ProbeDispenser.StatusReply();

                // With validateVolumes set, nothing is sent and an Idle reply is returned.
                if (AppGlobals.validateVolumes)
                {
                    //if validating the secondary, assume the probe dispenser is there
                    statusReply.Status = AccessoryRead.ProbeDispenser.enumStatus.Idle;
                    return statusReply;
                }

                if (probeDisepenserAccessorySerialPort < 1 || probeDisepenserAccessorySerialPort > 3)
                {
                    throw new Exception("Probe Dispenser Invalid Serial Port. Please Contact Tech Support.");
                }

                // rebootRetrun limits the send-and-reconnect cycle to two rounds.
                int rebootRetrun = 2; //retry for several times if cannot connect 
                string reply = "";

                try
                {
                    bool reconnectSuccess;
                    // The budget of 20 polls is set once and shared by both rounds rather than
                    // reset for each round.
                    int attempts = 20;
                    do
                    {
                        //May need to wait for few seconds. Test has shown that command is received very fast, so Divider Dispenser will run into too busy error.
                        SendDispenserCommand_Command(probeDisepenserAccessorySerialPort, cmd);

                        if (daltaRa.Common.Mode.IsDemo)
                        {
                            statusReply.Status = AccessoryRead.ProbeDispenser.enumStatus.Idle;
                            return statusReply;
                        }

                        SamplerResponse tempReply;
                        // Each poll waits 50 ms and appends whatever arrived, until the text ends
                        // with CR LF or the budget runs out; 20 polls is about one second of
                        // waiting.
                        do
                        {
                            Thread.Sleep(50);

                            tempReply = daltaRaSampler.Instance.AuxRead(probeDisepenserAccessorySerialPort);
                            reply += tempReply.Message;

                            //-----------------------
                            attempts -= 1;
                        }
                        while (attempts > 0 && reply.EndsWith(REPLY_EOM) == false);//--end with <CR><LF>

                        // The remaining budget is passed in so that an exhausted poll is classed
                        // as no response.
                        statusReply = TranslateReply(reply, attempts, tempReply.CompletionCode, expectedError);

                        if (statusReply.CompletionCode == CompletionCode.OK)
                        {
                            //SUCCESSFUL:  Check for dispenser-specific errors
                            return statusReply;
                        }
                        else if (statusReply.CompletionCode == CompletionCode.Dispenser_BufferMT)
                        {                     
                            // A no-response result calls TryToReconnect, which may prompt the
                            // operator; the loop resends only if it reports success.
                            reconnectSuccess = TryToReconnect(probeDisepenserAccessorySerialPort);
                        }
                        else
                        {
                            // CheckErrors throws for every error value, so this branch ends in an
                            // exception.
                            CheckErrors(statusReply.Error);
                            return statusReply;
                        }

                        rebootRetrun -= 1;

                    }
                    while (rebootRetrun > 0 & reconnectSuccess);

                    throw new Exception("Unsuccessful while trying to send a command to the Probe Dispenser.");
                }
                catch (AccessoryRead.ProbeDispenser.InitException excp)
                {
                    // Rethrown as the same type with added context, so IsInit still catches it as
                    // its own type.
                    throw new AccessoryRead.ProbeDispenser.InitException(ExceptionHandler.AddException(excp.Message, "Error detected while trying to communicate with the Probe Dispenser"));
                }
                catch (AccessoryRead.ProbeDispenser.PlungerException excp)
                {
                    throw new AccessoryRead.ProbeDispenser.PlungerException(ExceptionHandler.AddException(excp.Message, "Error detected while trying to communicate with the Probe Dispenser"));
                }
                catch (Exception excp)
                {
                    throw new Exception(ExceptionHandler.AddException(excp.Message, "Error detected while trying to communicate with the Probe Dispenser"));
                }
            }

            /// <summary>
            /// Decodes one reply. CR LF and '/' are stripped, the character at index 1 carries the
            /// status and error bits, and any text after it becomes Data. Empty or short replies,
            /// an exhausted poll budget, or a Dispenser_Failed_To_Respond code become NoResponse
            /// with Dispenser_BufferMT, which SendCommand treats as lost communication.
            /// </summary>
            public StatusReply TranslateReply(string reply, int pollRetries, CompletionCode responseCompletionCode, List<enumError> expectedError = null)
            {
                StatusReply statReply = new StatusReply();

                reply = reply.Replace(REPLY_EOM, "").Replace("/", "");

                if (reply == string.Empty || reply.Length < 2 || pollRetries <= 0 || responseCompletionCode == CompletionCode.Dispenser_Failed_To_Respond)
                {
                    statReply.Status = enumStatus.NoResponse;
                    statReply.CompletionCode = CompletionCode.Dispenser_BufferMT;
                    return statReply;
                }

                //Note:	----------------------Status Bit-----Cmd Error-----
                //		D7 D6 | D5 D4 D3 D2 | D1 D0
                //		x  x  | x  x  x  x  | x  x

                string binString = MyString.ToBinaryString(reply.Substring(1, 1));

                //Extract Status
                int statusInt = System.Convert.ToInt16(binString.Substring(2, 1));
                // Index 2 of the binary string is D5 in the layout above and becomes the status:
                // bits 0110 0000 give status 1, Idle, with error 0.
                statReply.Status = (enumStatus)statusInt;

                //Extract Error
                int errorInt = System.Convert.ToInt16(binString.Substring(3, 5), 2);
                // Indexes 3 to 7 (D4 to D0) are read as a base-2 number: bits 0110 0111 give error
                // 00111 = 7, UnInit.
                statReply.Error = (enumError)errorInt;

                // Only Idle and Busy count as OK at this stage.
                if (statReply.Status == enumStatus.Idle || statReply.Status == enumStatus.Busy)
                {
                    statReply.CompletionCode = CompletionCode.OK;
                }
                else
                {
                    statReply.CompletionCode = CompletionCode.Dispenser_BufferMT;
                }

                //A: Any Error overwrites this
                if (statReply.Error != enumError.No_Error && statReply.CompletionCode != CompletionCode.Dispenser_BufferMT)
                {
                    // A non-zero error code turns an otherwise OK reply into Dispenser_Error.
                    statReply.CompletionCode = CompletionCode.Dispenser_Error;
                }

                //B: Compare to any Expected Errors?
                if(statReply.CompletionCode == CompletionCode.Dispenser_Error && expectedError != null)
                {
                    // An error listed in expectedError is accepted: the completion code goes back
                    // to OK, so SendCommand returns the reply instead of calling CheckErrors.
                    for(int ndx = 0; ndx != expectedError.Count; ndx++)
                    {
                        if(statReply.Error == expectedError[ndx]) 
                            statReply.CompletionCode = CompletionCode.OK;
                    }
                }


                if (CommonSettings.Write_To_Console)
                    Console.WriteLine("Status: {0}:{1}     Error: {2}:{3}", statusInt, statReply.Status.ToString(), errorInt, statReply.Error.ToString());

                //Extract Data 
                if (reply.Length > 2)
                {
                    // Data is everything after the status character, e.g. the plunger position in
                    // a "?4" reply.
                    statReply.Data = reply.Substring(2);
                }

                return statReply;
            }
           
            /// <summary>
            /// Sends "Q" and polls up to 20 times, 50 ms apart, for a reply ending in CR LF,
            /// whether it arrives in one read or across several. On failure the operator is asked;
            /// ShowCommsErrorMessage either returns true, which repeats the attempt, or throws.
            /// This method therefore returns true or ends in an exception.
            /// </summary>
            public bool TryToReconnect(int commsPort)
            {
                bool reconnectSuccess = false; //use this to determine if the device fail to respond
                int attempts = 20;
                string reply = "";

                bool retryCommsError = false;
                do
                {
                    SendDispenserCommand_Command(commsPort, CMDID.GET_STATUS);

                    do
                    {
                        Thread.Sleep(50);

                        SamplerResponse tempReply = daltaRaSampler.Instance.AuxRead(commsPort);

                        //Handle 0d0d issue, use "XPROBE DISPENSER READB" in TerminalApp to read only one string each time
                        if (tempReply.Message.EndsWith(REPLY_EOM))
                        {
                            string tmp = tempReply.Message.Replace("\r", "[10]").Replace("\n", "[13]");
                            Console.WriteLine(string.Format("###### DISP REPLY: {0}  ", tmp));

                            reconnectSuccess = true;
                            break;
                        }
                        else if (tempReply.Message != string.Empty)
                        {
                            if (reply == string.Empty)
                            {
                                reply = tempReply.Message;
                            }
                            else
                            {
                                // Removes any repeat of the text already gathered from the new
                                // chunk before appending it.
                                reply += tempReply.Message.Replace(reply, "");
                            }

                            if (reply.EndsWith(REPLY_EOM))
                            {
                                string tmp = reply.Replace("\r", "[10]").Replace("\n", "[13]");
                                Console.WriteLine(string.Format("###### DISP REPLY: {0} ", tmp));

                                tempReply.Message = reply; //record non-empty as reply

                                reconnectSuccess = true;
                                break;
                            }
                        }


                        //-----------------------
                        attempts -= 1;
                    }
                    while (attempts > 0 && reconnectSuccess == false);

                    //-----------------------

                    retryCommsError = false;

                    if (reconnectSuccess == false)
                    {
                        retryCommsError = ShowCommsErrorMessage();
                    }
                }
                while (retryCommsError == true);

                return reconnectSuccess;
            }

            /// <summary>
            /// Turns a dispenser error code into an exception. Init errors become InitException,
            /// plunger or valve overloads become PlungerException, and command problems become a
            /// plain exception. No_Error, None and unnamed codes also throw, so every call ends in
            /// an exception.
            /// </summary>
            public void CheckErrors(enumError statusReplyError)
            {
                switch (statusReplyError)
                {
                    case enumError.Init_Error:
                    case enumError.UnInit:
                        throw new AccessoryRead.ProbeDispenser.InitException(statusReplyError.ToString());

                    case enumError.Plunger_Overload:
                    case enumError.Valve_Overload:
                        throw new AccessoryRead.ProbeDispenser.PlungerException(statusReplyError.ToString());

                    case enumError.Command_Overflow:
                    case enumError.Invalid_Command:
                    case enumError.Invalid_Paramater:
                    case enumError.Move_NotAllowed:
                        throw new System.Exception(statusReplyError.ToString());

                    case enumError.No_Error:
                    case enumError.None:
                    default:
                        throw new System.Exception("Unexpected state detected.");
                }
            }

            /// <summary>
            /// Resets the shared Msg reply and posts the connection help text with Abort and OK
            /// choices, then waits for an answer. OK returns true; Abort or any other answer
            /// throws.
            /// </summary>
            public bool ShowCommsErrorMessage()
            {
                Msg.dialogReply = DialogResult.None;
                Msg.dialogMessage = "";

                wfGraphicRouter.FireCommand(EnumGraphicCommandID.WfMessage, "Could not communicate with the Probe Dispenser" + Environment.NewLine
                                                         + string.Format("Please make sure the Probe Dispenser in position {0} ", probeDisepenserAccessoryPosition)
                                                         + string.Format("is connected to Serial Port {0}{1}", probeDisepenserAccessorySerialPort, Environment.NewLine)
                                                         + @"Also ensure the power adapter is connected to the Probe Dispenser and turned on" + Environment.NewLine
                                                         + @"Press OK to continue, Abort|OK, Press Abort to end the workflow");

                // Spins without sleeping until Msg.dialogReply changes, which has to happen on
                // another thread; the calling thread is held here until then.
                while (Msg.dialogReply == DialogResult.None) { }

                if (Msg.dialogReply == DialogResult.OK)
                {
                    return true;
                }
                else if (Msg.dialogReply == DialogResult.Abort)
                {
                    throw new System.Exception("Workflow Aborted by User due to failed communications with the Probe Dispenser.");
                }
                else
                {
                    throw new System.Exception("Unexpected answer by User after pop-up messages about communications error with the Probe Dispenser.");
                }
            }
            #endregion

        }

        /// <summary>
        /// Controls the magnetic stirrer configured under accessory key "7727" over RS-232. Public
        /// methods validate their arguments and call SendCommand, which exchanges text commands and
        /// parses replies with TranslateReply and SetStatusReply. It loops through operator prompts
        /// until the reply is OK or an exception ends it. Demo mode and volume validation skip the
        /// hardware, and DemoThreadData tracks whether a demo stir is running.
        /// </summary>
        public class MagneticStirrerComms
        {
            /// <summary>
            /// Static flags shared by all instances. SendCommand sets wasException when it wraps a
            /// comms failure, and nothing in this class clears it.
            /// </summary>
            public static bool wasException = false;
            public static string threadError = "";

            /// <summary>
            /// Image paths attached to operator prompts after MSG_AND_IMAGE_DIVIDER.
            /// </summary>
            public static string m_imagePowerButton =
                    daltaRaSpecialFolders.ImagesFolder + @"\MagStirPwrBtn.png";
            
            public static string m_imagePowerAndCables =
                    daltaRaSpecialFolders.ImagesFolder + @"\MagStirCablesAndPower.png";

            /// <summary>
            /// Format slots: {0} a new line, {1} the divider before the image path, {2} the
            /// cables-and-power image, {3} the device name. The trailing ",Abort|Retry," gives the
            /// answer choices in the same form as the other prompts here.
            /// </summary>
            private string commsErrMsg =
                    string.Format("Could not communicate with the {3}{0}Please make sure the {3} is connected and powered ON{0}Click Retry to continue or Abort to end workflow.{1}{2},Abort|Retry,",
                                   Environment.NewLine, MSG_AND_IMAGE_DIVIDER, m_imagePowerAndCables, DESCRIPTION);

            #region ------------Constants------------

            private const char _EOM_ = '\r';

            public int DeckPosition = -1;

            /// <summary>
            /// Copied from CommonSettings.Write_To_Console when the instance is created, so later
            /// changes to the setting do not affect an existing instance.
            /// </summary>
            public bool CONSOLE_PRINT = Common.CommonSettings.Write_To_Console;
            private const string ERR_ID = "ER_";
            private const string REPLY_EOM = "\r";
            /// <summary>
            /// Replies shorter than nine characters are classed as unexpected in TranslateReply.
            /// </summary>
            private const int MIN_REPLY_LENGTH = 9;
            private const string DESCRIPTION = "Magnetic Stirrer";

            // wrap image path in MSGINFO tag <<1>> to pass to the operator display (divider char between msg and image)
            public const string MSG_AND_IMAGE_DIVIDER = "█";

            /// <summary>
            /// These static fields are read from the settings store the first time the class is
            /// used; an exception from any lookup surfaces as a TypeInitializationException.
            /// </summary>
            public static class Settings
            {
         
                public static string DEF_MODE = "Pulse";

                public static string DEF_TIME =
                        daltaRa.Data.SysData.UofW.Settings.GetSingle("MagneticStirrer_PulseMode_Default_Total_Time").Value;

                public static string DEF_WFC = "Yes";

                public static string DEF_PULSE_INTERVAL =
                        daltaRa.Data.SysData.UofW.Settings.GetSingle("MagneticStirrer_PulseMode_Default_Interval").Value;

                 public static string DEF_PULSE_DURATION =
                        daltaRa.Data.SysData.UofW.Settings.GetSingle("MagneticStirrer_PulseMode_Default_Duration").Value;
            }

            /// <summary>
            /// The only power values ValidatePowerValue accepts; SetDefault compares the read-back
            /// power against PWR_050.
            /// </summary>
            public struct PowerSettings
            {
                public const short PWR_025 = 25;
                public const short PWR_050 = 50;
                public const short PWR_075 = 75;
                public const short PWR_100 = 100;
            }

            /// <summary>
            /// Pulse-mode defaults are read from settings on first use, and Convert.ToInt16 throws
            /// for values outside the Int16 range.
            /// </summary>
            public static class RpmPulseSettings
            {
                public static short MIN_RPM = 100;
                public static short MAX_RPM = 1600;

                public static int DEF_RPM = Convert.ToInt16(daltaRa.Data.SysData.UofW.Settings.GetSingle("MagneticStirrer_PulseMode_Default_Standard_RPM").IntegerValue);
                public static int DEF_PULSE_RPM = Convert.ToInt16(daltaRa.Data.SysData.UofW.Settings.GetSingle("MagneticStirrer_PulseMode_Default_Pulse_RPM").IntegerValue); 
                public static int DEF_POWER = Convert.ToInt16(daltaRa.Data.SysData.UofW.Settings.GetSingle("MagneticStirrer_Default_Stir_Power").IntegerValue); 
            }

            /// <summary>
            /// MIN_RPM and MAX_RPM bound both SetRPM and GetRPM, and SetDefault compares the
            /// read-back RPM with DEF_RPM.
            /// </summary>
            public static class RpmSettings
            {
                public static short MIN_RPM = 100;
                public static short MAX_RPM = 1600;

                public static int DEF_RPM = Convert.ToInt16(daltaRa.Data.SysData.UofW.Settings.GetSingle("MagneticStirrer_StdMode_Default_RPM").IntegerValue);
            }

            /// <summary>
            /// Command words. Setters take their value after an underscore, e.g. "setrpm_0800" or
            /// "setpower_75".
            /// </summary>
            public struct CMDID
            {
                public const string START = "start";
                public const string STOP = "stop";
                public const string SET_RPM = "setrpm";
                public const string GET_RPM = "sendrpm";
                public const string SET_POWER = "setpower";
                public const string GET_POWER = "sendpower";
                public const string SET_DEFAULT = "setdefault";
                public const string GET_STATUS = "sendstatus";
            }

            #endregion

            #region ------------Enumerations------------

            /// <summary>
            /// Demo-mode running flag: Start sets it, Stop clears it, and Demo_WaitForIdle blocks
            /// until it is cleared.
            /// </summary>
            public static class DemoThreadData
            {
                public static bool stirrerIsStirring;
            }  

            public enum enumStatus
            {
                error = -1,
                none = 1,
                Success = 2
            }

            /// <summary>
            /// TIMER_ON_MODE is an alias of Remote. In a four-part reply SetStatusReply maps "MAN"
            /// to Manual, "REM" to Remote and anything else to Idle.
            /// </summary>
            public enum enumMode
            {
                Unknown = 0,
                Idle = 1,
                Remote = 2,
                Manual = 3,
                TIMER_ON_MODE = Remote
            }

            public enum enumErrorCode
            {
                none = 0,
                unknown_command = 1,
                start = 2,
                parameter = 3
            }

            #endregion

            #region ------------Private Classes------------

            /// <summary>
            /// Parsed stirrer reply. completionCode is what SendCommand acts on, and errMsg is the
            /// text shown to the operator or placed in exceptions.
            /// </summary>
            public class StatusReply
            {
                public enumStatus status = enumStatus.none;
                public string version = "";
                public string unitID = "";
                public enumErrorCode error = enumErrorCode.none;  
                public enumMode mode = enumMode.Unknown;
                public string errMsg = "";

                public string data = "";
                public string reply = "";
                public CompletionCode completionCode = CompletionCode.Default;

                public void Clear()
                {
                    this.status = enumStatus.none;
                    this.error = enumErrorCode.none;
                    this.mode = enumMode.Unknown;
                    this.version = "";
                    this.unitID = "";

                    this.errMsg = "";
                    this.data = "";
                    this.reply = "";

                    this.completionCode = CompletionCode.Default;
                }
            }

            #endregion

            #region ------------Constructor------------

            public MagneticStirrerComms() { }

            #endregion

            #region ------------Public Instance------------

            public void Start()
            {
                // In demo only the flag is set, and SendCommand then returns without sending
                // anything.
                if(Mode.IsDemo)
                    DemoThreadData.stirrerIsStirring = true;

                SendCommand(CMDID.START);
            }

            /// <summary>
            /// Stops the magnetic stirring immediately.
            /// </summary>
            public void Stop()
            {
                if (Mode.IsDemo)
                    DemoThreadData.stirrerIsStirring = false;

                SendCommand(CMDID.STOP);

                // Every stop, demo included, is recorded in the workflow report under the deck
                // position; this also overwrites the action fields of the shared run-time data
                // (see AddWFReportEvent).
                AddWFReportEvent(TaskProcedureAction.StopMagneticStirring, "Magnetic Stirrer " + DeckPosition, "");
            }

            /// <summary>
            /// Get the current working mode of the Magnetic Stirrer. 
            /// </summary>
            /// <returns>Idle/Remote/Manual</returns>
            public enumMode GetMode(bool ignoreErrors = false)
            {
                // With ignoreErrors, TranslateReply returns an unparsed reply whose mode is
                // Unknown, so the result is Unknown; without it, an unmatched mode throws with the
                // reply text. Demo and validation runs report Idle.
                StatusReply statReply = SendCommand(CMDID.GET_STATUS, ignoreErrors);

                if (statReply.mode == enumMode.Idle)
                    return enumMode.Idle;
                else if (statReply.mode == enumMode.Remote)
                    return enumMode.Remote;
                else if (statReply.mode == enumMode.Manual)
                    return enumMode.Manual;
                else if(ignoreErrors == true)
                    return enumMode.Unknown;
                else
                {
                    string msg = string.Format("MAGNETIC STIRRER GetMode() Failed: SamplerResponse[{0}]", statReply.data);

                    if (CONSOLE_PRINT) Console.WriteLine(msg);

                    throw new System.Exception(msg);
                }
            }

            /// <summary>
            /// Sets the Power in %. Mag Stirrer Power can be set to 25% - 100%. 
            /// <param name="power">100=100%,075=75%,050=50%,025=25%</param>
            // </summary>
            public void SetPower(string stirVelocity)
            {
                // Accepts two or three characters such as "75" or "050", requires the value to be
                // 25, 50, 75 or 100, and sends the text as given, so "050" goes out as
                // "setpower_050". Non-numeric text throws a FormatException from Convert.ToInt16.
                if (stirVelocity.Length < 2 || stirVelocity.Length > 3)
                    throw new System.Exception("Invalid command sent to the Magnetic Stirrer: SetPower([" + stirVelocity + "])");

                ValidatePowerValue(Convert.ToInt16(stirVelocity));

                SendCommand(CMDID.SET_POWER + "_" + stirVelocity);

                return;
            }

            /// <summary>
            /// Get the current Power setting of the Magnetic Stirrer.
            /// </summary>
            /// <returns>Current Power setting in %</returns>
            public short GetPower()
            {
                StatusReply statReply = SendCommand(CMDID.GET_POWER);

                // A power reply must be exactly 13 characters, with the power in the three
                // characters from index 8. Non-numeric text there returns -1, and a numeric value
                // other than 25, 50, 75 or 100 throws.
                if (statReply.data.Length != 13)
                    throw new System.Exception("Invalid Reply from Magnetic Stirrer: GetPower([" + statReply.data + "])");

                string strPower = statReply.data.Substring(8, 3);
                if (AppGlobals.IsNumeric(strPower))
                {
                    ValidatePowerValue(Convert.ToInt16(strPower));

                    return Convert.ToInt16(strPower);
                }

                return -1;
            }

            /// <summary>
            /// Validates that the power setting is either 25/50/75/100.
            /// </summary>
            /// <param name="power"></param>
            private void ValidatePowerValue(short power)
            {
                // C# has no octal literals, so 025 is simply 25.
                switch (power)
                {
                    case 025:
                    case 050:
                    case 075:
                    case 100:
                        break;
                    default:
                        throw new System.Exception("Magnetic Stirrer Range Error: SetPower([" + power.ToString() + "])");
                }
            }

            /// <summary>
            /// Sets the RPM. Mag Stirrer RPM can be set to 100 - 1600 RPM.
            /// <param name="power">rpm value</param>
            /// </summary>
            public void SetRPM(string rpm)
            {
                // Values outside 100 to 1600 throw before anything is sent.
                if (rpm.Length < 3 || rpm.Length > 4)
                    throw new System.Exception("Invalid command sent to the Magnetic Stirrer: SetRPM([" + rpm + "])");

                // Three-digit values are padded to four, so "800" is sent as "setrpm_0800".
                if (rpm.Length == 3)
                    rpm = "0" + rpm;

                short nRpm = Convert.ToInt16(rpm);
                if (nRpm < RpmSettings.MIN_RPM || nRpm > RpmSettings.MAX_RPM)
                    throw new System.Exception("Magnetic Stirrer Range Error: SetRPM([" + nRpm.ToString() + "])");

                SendCommand(CMDID.SET_RPM + "_" + rpm);

                return;
            }

            /// <summary>
            /// Get the current RPM setting of the Magnetic Stirrer.
            /// </summary>
            /// <returns>RPM value</returns>
            public short GetRPM()
            {
                StatusReply statReply = SendCommand(CMDID.GET_RPM);

                if (statReply.data.Length != 13)
                    throw new System.Exception("Invalid Reply from Magnetic Stirrer: GetRPM([" + statReply.data + "])");

                // The RPM is taken from the seven characters starting at index 3 of the
                // 13-character reply. Non-numeric text returns -1, and out-of-range values throw
                // with the same message as SetRPM.
                string strRpm = statReply.data.Substring(3, 7);
                if (AppGlobals.IsNumeric(strRpm))
                {
                    short nRpm = Convert.ToInt16(strRpm);

                    if (nRpm < RpmSettings.MIN_RPM || nRpm > RpmSettings.MAX_RPM)
                        throw new System.Exception("Magnetic Stirrer Range Error: SetRPM([" + nRpm.ToString() + "])");
                    
                     return nRpm;
                }

                return -1;
            }

            /// <summary>
            /// Sets the Default Power(50%) and RPM(1600). These defaults are stored in daltaRa DB accessories column as "7727-Pow50-S1600".
            /// </summary>
            public void SetDefault()
            {
                // Sends "setdefault" and expects a 15-character reply, then reads power and RPM
                // back. It throws unless the power is 50 and the RPM equals RpmSettings.DEF_RPM.
                StatusReply statReply = SendCommand(CMDID.SET_DEFAULT);

                if (statReply.data.Length != 15)
                    throw new System.Exception("Invalid Reply from Magnetic Stirrer: SetDefault([" + statReply.data + "])");

                short power = GetPower();
                short rpm = GetRPM();

                if (power != PowerSettings.PWR_050 || rpm != RpmSettings.DEF_RPM)
                    throw new System.Exception("Magnetic Stirrer Range Error: SetDefault() -> REPLY{Power:[" + power.ToString() + "] RPM:[" + rpm.ToString() + "]}");
            }

            /// <summary>
            /// Demo only, do not use for actual. Blocks thread while doing demo and sets the flags.
            /// </summary>
            public void Demo_WaitForIdle()
            {
                // Blocks the caller, checking every 50 ms, until DemoThreadData.stirrerIsStirring
                // is false; because the caller is blocked, the flag has to be cleared by Stop on
                // another thread.
                while (true)
                {
                    if (DemoThreadData.stirrerIsStirring == false)
                        break;
    
                    Thread.Sleep(50);
                }
            }

            #endregion

            #region ------------Private Methods------------

            /// <summary>
            /// Sends a command to the Magnetic Stirrer.
            /// </summary>
            /// <param name="cmd">Command</param>
            private StatusReply SendCommand(string cmd, bool ignoreErrors = false)
            {
                // Loops until the reply is usable. Each pass exchanges the command through
                // RS232_Tx_Rx, parses the reply, and returns on OK, or at once when ignoreErrors
                // is set. Manual mode asks the operator to press the power button and tries again,
                // and other failures go to ManageResponseError, which prompts or throws. Any
                // exception is wrapped with stirrer context, except those whose message contains
                // "Parameter Not Valid!".
                StatusReply statReply = new StatusReply();

                if (Mode.IsDemo || AppGlobals.validateVolumes)
                {
                    //if validating the secondary, assume the Mag Stirrer is there = Idle & Remote
                    statReply.status = enumStatus.Success;
                    statReply.mode = enumMode.Idle;  // local used for testing
                    statReply.unitID = "A";
                    return statReply;
                }

                // The stirrer must be configured under accessory key "7727" before any real
                // command is sent.
                if (daltaRa.Data.SysData.UofW.Accessories.Contains("7727") == false)
                    throw new System.Exception("Magnetic Stirrer not configured! Please configure Magnetic Stirrer in the Accessory Editor.");

                // The port number is the text after the first 'S' in the accessory's Comms value,
                // e.g. "S2" gives 2.
                int commsPort = Convert.ToInt32(daltaRa.Data.SysData.UofW.Accessories.GetSingle("7727").Comms.Split(new char[] { 'S' })[1]);

                try
                {
                    string reply;

                    //GET RESPONSE 
                    while (true)
                    {
                        // The reply end marker, minimum length, device name and comms error text
                        // are passed to RS232_Tx_Rx together with ignoreErrors.
                        reply = daltaRaSampler.Instance.RS232_Tx_Rx(commsPort, cmd, REPLY_EOM, MIN_REPLY_LENGTH, DESCRIPTION, commsErrMsg, CONSOLE_PRINT, ignoreErrors);

                        statReply.Clear();

                        statReply = TranslateReply(reply, cmd, ignoreErrors);

                        if (ignoreErrors == true)
                        {
                            //BREAK::RETURN TO CALLING FUNCTION
                            break;
                        }
                        else if (statReply.completionCode == CompletionCode.OK)
                        {
                            //BREAK::RETURN TO CALLING FUNCTION
                            break;
                        }
                        else if (statReply.completionCode == CompletionCode.MAG_Not_In_Correct_Mode)
                        {
                            // Retry returns from ShowErrorMsg and the loop resends the command;
                            // Abort throws.
                            ShowErrorMsg(string.Format("Magnetic Stirrer Unit is not in the correct mode!{0}{0}Press the power button on the Magnetic Stirrer Control Unit.{0}Once completed click Retry to try again or Abort to end workflow.{1}{2},Abort|Retry,", Environment.NewLine, MSG_AND_IMAGE_DIVIDER, m_imagePowerButton));
                        }
                        else  if(statReply.completionCode == CompletionCode.MAG_Error)
                        {
                            ManageResponseError(statReply);
                        }
                        else
                        {                            
                            ManageResponseError(statReply);
                        }
                    }
                    
                }
                catch (Exception excp)
                {
                    // A parameter error arrives as ManageResponseError's "Workflow Aborted"
                    // exception, whose text includes the errMsg "Magnetic Stirrer: Parameter Not
                    // Valid! [cmd]", so it is rethrown as it is. Every other failure sets
                    // wasException and is wrapped.
                    if (excp.Message.Contains("Parameter Not Valid!"))
                    {
                        throw excp;
                    }
                    else
                    {
                        MagneticStirrerComms.wasException = true;
                        throw new System.Exception(ExceptionHandler.AddException(excp.Message, "Magnetic Stirrer comms error detected!"));
                    }
                }

                return statReply;
            }

            /// <summary>
            /// A start failure offers the operator Retry or Abort, and Retry lets SendCommand
            /// resend. Unknown-command, parameter and unclassified errors end the workflow with an
            /// exception carrying errMsg.
            /// </summary>
            private void ManageResponseError(StatusReply statusReply)
            {
                if (statusReply.error == enumErrorCode.start)
                {
                    //the message was confirmed by the stirrer, but couldn't start

                    ShowErrorMsg(string.Format("Magnetic Stirrer Unit encountered a problem!{0}{0}ERROR: {1}{0}{0}Click Retry to try again or Abort to end workflow.,Abort|Retry,", Environment.NewLine, statusReply.errMsg));
                }
                else
                {
                    //$ER__UNKNOWNCOMMAND<CR>, but sometimes just never reached the command

                    throw new System.Exception(string.Format("Workflow Aborted.{0}ERROR: {1}", Environment.NewLine, statusReply.errMsg));
                }
            }

            /// <summary>
            /// For error replies, maps the token from GetErrorToken to an error code and sets
            /// errMsg. Success replies and unrecognised tokens get none and an empty message.
            /// </summary>
            private enumErrorCode SetReplyError(StatusReply statusReply, string cmd)
            {
                if (statusReply.status == enumStatus.error)
                {
                    switch (GetErrorToken(statusReply.data))
                    {
                        case ERR_ID + "_UNKNOWN":
                            statusReply.errMsg = "An unknown command was sent to Magnetic Stirrer!";
                            return enumErrorCode.unknown_command;
                            
                        case ERR_ID + "_2_":
                            statusReply.errMsg = "Start command sent to Magnetic Stirrer but failed to start!";
                            return enumErrorCode.start;

                        case ERR_ID + "_3_":
                            statusReply.errMsg = "Magnetic Stirrer: Parameter Not Valid! [" + cmd + "]";
                            return enumErrorCode.parameter;

                        default:
                            statusReply.errMsg = "";
                            return enumErrorCode.none;
                    }
                }
                else
                {
                    statusReply.errMsg = "";
                    return enumErrorCode.none;
                }
            }

            /// <summary>
            /// Matches the error reply by prefix against "ER__UNKNOWN", "ER__2_" and "ER__3_". Any
            /// other text is returned with its last two characters removed, which SetReplyError
            /// then treats as no known error.
            /// </summary>
            private string GetErrorToken(string errorReply)
            {
                //ER__UNKNOWNCOMMAND<CR>
                //ER__2_START<CR>
                //ER__3_00000<CR>

                if (errorReply.StartsWith(ERR_ID + "_UNKNOWN"))
                {
                    return ERR_ID + "_UNKNOWN";
                }
                else if (errorReply.StartsWith(ERR_ID + "_2_"))
                {
                    return ERR_ID + "_2_";
                }
                else if (errorReply.StartsWith(ERR_ID + "_3_"))
                {
                    return ERR_ID + "_3_";
                }
                else
                {
                    return errorReply.Substring(0, errorReply.Length - 2); //clear bin
                }
            }

            /// <summary>
            /// Blocking: Waits for the status of the Magnetic Stirrer to be idle.
            /// </summary>
            public void WaitForIdle(bool checkIfRemoteMode = false)
            {
                // Queries the mode back to back, with no delay, until it reads Idle. With
                // checkIfRemoteMode, a Remote reading asks the operator; the answer "STOP" stops
                // the stirrer, and Abort throws from ShowErrorMsg. Demo waits on the demo flag
                // instead.
                if (Mode.IsDemo)
                {
                    Demo_WaitForIdle();
                    return;
                }

                enumMode received_mode = enumMode.Unknown;
                do
                {
                    received_mode = GetMode();
                    //CAPTURE REMOTE AND STOP
                    if(checkIfRemoteMode == true && received_mode == enumMode.Remote)
                    {
                        ShowErrorMsg(string.Format("Magnetic Stirrer is currently running!{0}{0}Click 'Stop' to stop stirring and continue workflow{0}or click 'Abort' to stop the workflow but leave the Stirrer stirring.{0},Stop|Abort,", Environment.NewLine));
                        if (Msg.dialogMessage == "STOP")
                        {
                            Stop();
                        }
                    }
                }
                while (received_mode != enumMode.Idle);
            }
            
            /// <summary>
            /// Parse the Magnetic Stirrer reply to get the status, mode and unitID.
            /// </summary>
            /// <param name="reply">Reply from the Magtic Stirrer Unit</param>
            public StatusReply TranslateReply(string reply, string cmd, bool ignoreErrors = false)
            {
                // Classifies a reply. Error status gives MAG_Error, Idle, Unknown or Remote mode
                // gives OK, and Manual gives MAG_Not_In_Correct_Mode. With ignoreErrors nothing is
                // parsed, and an OK reply with mode Unknown is returned. Replies shorter than
                // MIN_REPLY_LENGTH give COMMS_MAG_Unexpected_Reply.
                StatusReply statReply = new StatusReply();

                if (CONSOLE_PRINT) Console.WriteLine(string.Format("REPLY IN: {0}", reply.Substring(0, reply.Length - 1)));
                //$OK_NREADY3211,P05,RPM016,VACANT1345<EOT>       @ ready  \3-04.00_MAN_A_STA
                //$OK_3010,P05,RPM016,VACANT1346<EOT>             @ rdy    \3-04.00_MAN_A_STA_LOC 
                //$OK_2020,P05,RPM016,VACANT1347<EOT>             @ stir   \3-04.00_MAN_A_STR_LOC
                //$ER__UNKNOWNCOMMAND<CR>                         @ err    /3-04.00_UNKNOWNCOMMAND
                //$ERR___2_START<CR>
                //$ER__3_00000<CR>
                //$NR<CR>                                                  

                if (ignoreErrors)
                {
                    statReply.completionCode = CompletionCode.OK;
                    return statReply;
                }

                if (reply.Length >= MIN_REPLY_LENGTH)
                {
                    SetStatusReply(statReply, reply, cmd);

                    //STATUS -> COMPLETION
                    if (statReply.status == enumStatus.error)
                    {
                        statReply.completionCode = CompletionCode.MAG_Error;
                    }
                    else if (statReply.mode == enumMode.Idle || (int)statReply.mode == 0)
                    {
                        // (int)mode == 0 is Unknown, which every three- and five-part reply has,
                        // so a successful reply of those shapes counts as OK.
                        statReply.completionCode = CompletionCode.OK;
                    }
                    else if (statReply.mode == enumMode.Remote)
                    {
                        statReply.completionCode = CompletionCode.OK;
                    }
                    else if (statReply.mode == enumMode.Manual)
                    {
                        statReply.completionCode = CompletionCode.MAG_Not_In_Correct_Mode;
                    }

                    //SHOW THE RESPONSE
                    if (CONSOLE_PRINT)
                    {
                        Console.WriteLine("STATUS:{0,-16}  MODE:{1,-10}  RESP:{2,-22}  UNIT:{3,-2}  VER:{4,-6}",
                                                        statReply.status, statReply.mode, statReply.data,
                                                        statReply.unitID, statReply.version);
                    }
                }
                else
                {
                    //NR<CR> = No Response?
                    SysDebug.WriteDebug("Unexpected response from the Magnetic Stirrer.");
                    statReply.completionCode = CompletionCode.COMMS_MAG_Unexpected_Reply;
                    return statReply;
                }

                return statReply;
            }

            /// <summary>
            /// Splits the reply on '_' and reads its fields according to how many parts there are;
            /// any other part count throws with the reply text.
            /// </summary>
            private void SetStatusReply(StatusReply statusReply, string reply, string cmd)
            {
                string[] subParameters = reply.Split('_');

                //SUCCESS|INHIBIT|ERROR
                if (subParameters.Length == 3)
                {
                    // Three parts: "ER__UNKNOWNCOMMAND" splits into "ER", "" and "UNKNOWNCOMMAND".
                    // The status is error because the first part is not "OK", and SetReplyError
                    // finds the unknown-command token.
                    statusReply.data = reply;
                    statusReply.status = (subParameters[0] == "OK") ? enumStatus.Success : enumStatus.error;
                    statusReply.mode = enumMode.Unknown;
                    statusReply.unitID = subParameters[2];

                    statusReply.error = SetReplyError(statusReply, cmd);
                }
                //SUCCESS
                else if (subParameters.Length == 4)
                {
                    // Four parts: "OK_V1_REM_A" gives Success, version "V1", Remote and unit "A".
                    // "ER__2_START" also has four parts, so its third part "2" maps to Idle, while
                    // the error status and the "ER__2_" token still give a start error.
                    statusReply.data = reply;
                    statusReply.status = (subParameters[0] == "OK") ? enumStatus.Success : enumStatus.error;
                    statusReply.version = subParameters[1];
                    statusReply.mode = (subParameters[2] == "MAN") ? enumMode.Manual : subParameters[2] == "REM" ? enumMode.Remote : enumMode.Idle;
                    statusReply.unitID = subParameters[3];

                    statusReply.error = SetReplyError(statusReply, cmd);
                }
                else if (subParameters.Length == 5)
                {
                    // Five parts keep no version and leave the mode Unknown; the unit ID is the
                    // last part.
                    statusReply.data = reply;
                    statusReply.status = (subParameters[0] == "OK") ? enumStatus.Success : enumStatus.error;
                    statusReply.version = "";
                    statusReply.mode = enumMode.Unknown;
                    statusReply.unitID = subParameters[4];

                    statusReply.error = SetReplyError(statusReply, cmd);
                }
                else
                {
                    throw new System.Exception(string.Format("Magnetic Stirrer Unit encountered a problem!{0}ERROR: Unknown Response! [" + reply + "]", Environment.NewLine));
                }
            }

            #endregion

            #region ------------Private Instance------------

            /// <summary>
            /// Resets Msg, posts the text, then checks every 50 ms until a dialog reply or message
            /// text arrives. Abort throws; any other answer returns so the caller can retry.
            /// </summary>
            private void ShowErrorMsg(string msg)
            {
                Msg.dialogReply = DialogResult.None;
                Msg.dialogMessage = "";
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.WfMessage, msg);

                while (Msg.dialogReply == DialogResult.None)
                {
                    if (Msg.dialogMessage != "") break;
                    Thread.Sleep(50);
                }
                
                if (Msg.dialogReply == DialogResult.Abort)
                {
                    throw new System.Exception("Workflow Aborted by User due to failed communications with the Magnetic Stirrer.");
                }
            }

            /// <summary>
            /// Appends a single "Ok" choice, waits the same way as ShowErrorMsg, and ignores the
            /// answer.
            /// </summary>
            public void Show_Generic_Error_Msg_With_OK_Button(string msg)
            {
                Msg.dialogReply = DialogResult.None;
                Msg.dialogMessage = "";
                msg = msg + ",Ok";
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.WfMessage, msg);

                while (Msg.dialogReply == DialogResult.None)
                {
                    if (Msg.dialogMessage != "") break;
                    Thread.Sleep(50);
                }
            }
            #endregion

        }
    }
}
