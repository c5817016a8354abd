/*
 * Defines a workflow task that vortex-mixes the tubes of one output deck group on a shaker
 * accessory. The constructor fixes the task's metadata. LoadVariables builds the mix type, time,
 * speed, acceleration and wait variables, and takes the speed limits from the output rack's class
 * when that class has a nonzero minimum RPM. AdjustVariables shows these variables only while an
 * output group is assigned, and rebinds the speed range to that rack. Execute branches on the
 * process mode. Validation checks speed and time and adds the estimated run time, estimation only
 * adds time, and execution waits for the mixer to go idle, re-initialises it with a retry dialog
 * if needed, lights the bay LED and sends the shake command.
 */
using System;
using System.Collections.Generic;
//------------------------------
using System.Threading;
using System.Windows.Forms;
using TelroLix.Core;
//------------------------------
using daltaRa.Commands;
using daltaRa.Common;
using static daltaRa.Common.TaskData;
using daltaRa.Accessories;
using static daltaRa.Common.ToolData;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Tasks.Common;

namespace daltaRa.Tasks.Shake
{
	[wfTaskAttribute]
    public class VortexMix : wfTaskBase, IDisposable, Database.IDbXmlPersist, Task_Interface.iTask
    {


        #region [ Constructor ]

        /// <summary>
        /// Sets fixed metadata for every instance. TaskProcedure is copied from BaseName after
        /// BaseName is assigned, and Setup_VortexEditData runs only after all of these fields are
        /// set.
        /// </summary>
        public VortexMix()
        {
            TaskID = "TKD016";
            IsVisible = true;
            BaseName = "Vortex Mix";
            SortOrder = gTaskSortOrder.VORTEX_MIX;
            
            EditTaskType = EnumTaskType.NONTOOL;
            TaskFunction = daltaRa.Common.TaskData.LHFunction.VortexMix;
            EditControl_Options = new List<EditControl>(new[] { TaskData.EditControl.DO_NOT_ADD_EDIT_GRP });
            
            // Only an output group is declared and it is required. Input and auxiliary groups are
            // not used by this task.
            HasInputGroup = EnumHasGroup.NONE;
            HasAuxGroup = EnumHasGroup.NONE;
            HasOutputGroup = EnumHasGroup.REQUIRED;
            OutputGroupID = "Vortex Tube";
            OutputObjectType = "TUBE";

            OutputRackFunction = "SHAKER";

            OutputIsType = EnumGroupIs.TUBE;
            
            // LH96 is the only tool type offered, and the task is not marked as using a common
            // tool.
            ToolType_Options = new List<EnumToolType>(new[] { EnumToolType.LH96 });
            
            CommonTool = false;

            TaskQtyValidation = "";
            TaskProcedure = BaseName;
            Setup_VortexEditData();
        }
        #endregion


        #region [ Dispose ]
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }
        #endregion


        /// <summary>
        /// Speed limits start from the AdjustTask "2 Pin" defaults with a default of 500 RPM. If
        /// the output rack's class has a nonzero MinimumRpm, all three values are replaced by that
        /// class's minimum, mechanical maximum and recommended RPM. For example, a rack class with
        /// 300/2500/1200 gives a speed variable ranging 300 to 2500 with a default of 1200.
        /// </summary>
        public override void LoadVariables()
        {
            float default_speed, high_speed, low_speed; ;

            try
            {
                low_speed = AdjustTask.DEFAULT.MIN_RPM("2 Pin");
                high_speed = AdjustTask.DEFAULT.MAX_RPM("2 Pin");
                default_speed = 500;

                if (OutputDeckGroup != null)
                    if (SysData.UofW.RackClasses.GetSingle(OutputDeckGroup.RackClassID).MinimumRpm != 0)
                    {
                        low_speed = SysData.UofW.RackClasses.GetSingle(OutputDeckGroup.RackClassID).MinimumRpm;
                        high_speed = SysData.UofW.RackClasses.GetSingle(OutputDeckGroup.RackClassID).MechanicalMaxRpm;
                        default_speed = SysData.UofW.RackClasses.GetSingle(OutputDeckGroup.RackClassID).RecommendedRpm;
                    }

                // Basic
                Variables.Add(new wfTaskVariable(EnumVarName.MIX_TYPE, EnumDataType.OPTIONS, "Vortex Mixer Type", "2 Pin|4 Pin", "2 Pin", "", 0.2m, true));
                // The default of 0 lies outside the 1 to 30000 range. Execute's validation treats
                // 0 as "not set" and fails the task until the user enters a time.
                Variables.Add(new wfTaskVariable(EnumVarName.MIX_TIME, EnumDataType.INTEGER, "Vortex Mix Time", 1, 30000, 0, "Sec", 0.2M, true));
                Variables.Add(new wfTaskVariable(EnumVarName.MIX_SPEED, EnumDataType.INTEGER, "Vortex Mix Speed", low_speed, high_speed, default_speed, "RPM", 0.2M, true));
                Variables.Add(new wfTaskVariable(EnumVarName.MIX_ACCEL_TIME, EnumDataType.INTEGER, "Vortex Mix Acceleration Time", 2, 30, 2, "Sec", 0.2M, true));


                // The wait option is created hidden. AdjustVariables unhides it once an output
                // group is assigned.
                Variables.Add(new wfTaskVariable(EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING, EnumDataType.OPTIONS, "Wait For Mix To Complete Before Continuing", "Yes|No", "No", "", 0.3m, true));
                
                Variables.GetSingle(EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING.ToString()).IsHidden = true;


                //Display variables
                DisplayVariableLabel = "Type / Time / Speed";
                // The display values hold enum names, which refer to variables by name rather than
                // holding values.
                DisplayVariableValue = EnumVarName.MIX_TYPE.ToString();
                DisplayVariableValue2 = EnumVarName.MIX_TIME.ToString();
                DisplayVariableValue3 = EnumVarName.MIX_SPEED.ToString();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Adds the same vortex settings to another task at the given variable index, preceded by a
        /// "Mix after" choice between each dispense and the end of the task. Speed limits are
        /// derived as in LoadVariables. Here speed and acceleration are DECIMAL variables rather
        /// than INTEGER, and there is no try/catch, so lookup errors reach the caller.
        /// </summary>
        public static void LoadMixOptionsVariables(wfTaskBase task, decimal taskVariableIndex)
        {
            float default_speed, high_speed, low_speed; ;

            low_speed = AdjustTask.DEFAULT.MIN_RPM("2 Pin");
            high_speed = AdjustTask.DEFAULT.MAX_RPM("2 Pin");
            default_speed = 500;

            if (task.OutputDeckGroup != null)
                if (SysData.UofW.RackClasses.GetSingle(task.OutputDeckGroup.RackClassID).MinimumRpm != 0)
                {
                    low_speed = SysData.UofW.RackClasses.GetSingle(task.OutputDeckGroup.RackClassID).MinimumRpm;
                    high_speed = SysData.UofW.RackClasses.GetSingle(task.OutputDeckGroup.RackClassID).MechanicalMaxRpm;
                    default_speed = SysData.UofW.RackClasses.GetSingle(task.OutputDeckGroup.RackClassID).RecommendedRpm;
                }


            task.Variables.Add(new wfTaskVariable(EnumVarName.MIX_SETTINGS_MOMENT_TYPE,
                                   EnumDataType.OPTIONS,
                                   "Mix after",
                                   string.Format("Each Dispense|End of Task"),
                                   "Each Dispense",
                                   "",
                                   taskVariableIndex, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.MIX_TYPE, EnumDataType.OPTIONS, "Vortex Mixer Type", "2 Pin|4 Pin", "2 Pin", "Pin Size", taskVariableIndex, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.MIX_TIME,
                                                  EnumDataType.INTEGER,
                                                  "Vortex Mix Time",
                                                  1,
                                                  30000,
                                                  0,
                                                  "Sec",
                                                  taskVariableIndex, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.MIX_SPEED,
                                                  EnumDataType.DECIMAL,
                                                  "Vortex Mix Speed",
                                                  low_speed,
                                                  high_speed,
                                                  default_speed,
                                                  "RPM",
                                                  taskVariableIndex, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.MIX_ACCEL_TIME,
                                                  EnumDataType.DECIMAL,
                                                  "Vortex Mix Acceleration Time",
                                                  2,
                                                  30,
                                                  2,
                                                  "Sec",
                                                  taskVariableIndex, false));

            task.Variables.Add(new wfTaskVariable(EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING,
                                                      EnumDataType.OPTIONS,
                                                      "Wait For Mix To Complete Before Continuing",
                                                      string.Format("Yes|No"),
                                                      "No",
                                                      "",
                                                      taskVariableIndex, false));
        }


        /// <summary>
        /// Runs AdjustVariables and then, when an output group exists, overwrites the speed value
        /// with its default. If AdjustVariables has just set that default to the rack's recommended
        /// RPM, for example 1200, a previously entered speed is replaced by 1200.
        /// </summary>
        public override void AdjustVariables2(bool flag = false)
        {
            try
            {
                AdjustVariables();

                if (OutputDeckGroup != null)
                {
                    Variables[EnumVarName.MIX_SPEED].Value = Variables[EnumVarName.MIX_SPEED].DefaultValue;
                }
            }
            catch (Exception ex) { Error(ex.Message); }
        }



        /// <summary>
        /// With no output group, all five variables are hidden and nothing else changes. With a
        /// group, they become visible and the speed range is rebound to the rack, and list, group
        /// and type changes are then handed to AdjustTask.
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                if (OutputDeckGroup == null)
                {
                    //Make all variable hidden
                    Variables[EnumVarName.MIX_TYPE].IsHidden = true;
                    Variables[EnumVarName.MIX_TIME].IsHidden = true;
                    Variables[EnumVarName.MIX_SPEED].IsHidden = true;
                    Variables[EnumVarName.MIX_ACCEL_TIME].IsHidden = true;

                    Variables[EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING].IsHidden = true;

                }
                else
                {
                    //Make all variable visible
                    Variables[EnumVarName.MIX_TYPE].IsHidden = false;
                    Variables[EnumVarName.MIX_TIME].IsHidden = false;
                    Variables[EnumVarName.MIX_SPEED].IsHidden = false;
                    Variables[EnumVarName.MIX_ACCEL_TIME].IsHidden = false;

                    Variables[EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING].IsHidden = false;


                    // GetMechanicalMaxRPM returns a string. "0" means the rack has no RPM data,
                    // and in that case the existing speed range and default are kept.
                    string oldHighValue;
                    oldHighValue = GetMechanicalMaxRPM(OutputDeckGroup);
                    if (oldHighValue != "0")
                    {
                        Variables[EnumVarName.MIX_SPEED].LowRange = GetMinimumRPM(OutputDeckGroup);
                        Variables[EnumVarName.MIX_SPEED].HighRange = oldHighValue;
                        Variables[EnumVarName.MIX_SPEED].DefaultValue = GetRecommendedRPM(OutputDeckGroup);
                    }

                   

                    try
                    {
                        // The group and type change handlers run only when ManageListData reports
                        // true. Their failures are reported here, so they do not skip the outer
                        // handler's reporting.
                        if (AdjustTask.ManageListData(this))
                        {
                            #region MyRegion
                            AdjustTask.ManageGroupChange(this);
                            AdjustTask.ManageTypeChange(this);
                            #endregion
                        }
                    }
                    catch (Exception ex)
                    {
                        Error("ERROR in VortexMix->AdjustVariables()\n" + ex.Message);
                        Console.WriteLine("ERROR in VortexMix->AdjustVariables()\n" + ex.Message);
                    }
                    
                }
            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }
            
        }

        public static void LoadvariablesFromTask(wfTaskBase task)
        {
            
        }


        public override object Construct(string type, object index)
        {
            return string.Empty;
        }


        /// <summary>
        /// In VALIDATE mode, Execute runs only when an unskipped output group exists (index &gt;
        /// -1). The task is then marked completed and Success is returned, whatever Execute
        /// returned. Without such a group the task is skipped. Every other mode returns Success
        /// without running Execute.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (ProcessMode == EnumProcessMode.VALIDATE)
            {
                if (UnSkippedGroupIndex(EnumGroupType.OUTPUT) > -1)
                {
                    Execute();
                    Completed = true;
                    return TaskCompletion.Success;
                }
                else
                {
                    return TaskCompletion.Skip;
                }
            }
            else
                return TaskCompletion.Success;
        }

        /// <summary>
        /// In demo mode this returns true without touching hardware. Otherwise it checks the
        /// connection at the given address. If that check fails, it opens the port with no address
        /// and checks once more, and returns false only when the second check also fails.
        /// </summary>
        public bool InitVortexMixer(int accessoryAddress)
        {
            if (!Mode.IsDemo)
            {
                if (base.ProcessMode != EnumProcessMode.EXECUTE)
                {
                    // The "Checking" status and its 200 ms pause are shown only outside EXECUTE.
                    // During a run, a successful check is silent.
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.SET_INSTRUMENT_STATUS, "1, Checking Vortex Mixer...");
                    System.Threading.Thread.Sleep(200);
                }
                
                if (!((bool)AccessoryBase.AccCommand(new object[] { accessoryAddress}, VortexMixerCommands.CHECK_CONNECTION.ToString(), "7505" )))
                {
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.SET_INSTRUMENT_STATUS, "1, Initialising Vortex Mixer...");
                    System.Threading.Thread.Sleep(200);
                    // COM_OPEN is sent without an address argument, unlike the connection checks
                    // before and after it.
                    AccessoryBase.AccCommand(null, VortexMixerCommands.COM_OPEN.ToString(), "7505");
                    if (!((bool)AccessoryBase.AccCommand( new object[] { accessoryAddress }, VortexMixerCommands.CHECK_CONNECTION.ToString(), "7505")))
                    {
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.SET_INSTRUMENT_STATUS, "0");
                        return false;
                    }
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.SET_INSTRUMENT_STATUS, "0");
                }
                // Outside EXECUTE, status "0" is sent here as well. On the recovery path it is
                // therefore sent twice.
                if (base.ProcessMode != EnumProcessMode.EXECUTE)
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.SET_INSTRUMENT_STATUS, "0");
            }

            return true;
        }


        /// <summary>
        /// Retries initialisation until it succeeds or the user cancels. Each failed attempt shows
        /// the given message, or a default Ok/Cancel prompt when msg_ is empty. Demo mode returns
        /// true immediately.
        /// </summary>
        public bool InitVortexMixerWithRetryMessage(int accessoryAddress, string msg_ = "")
        {
      

            // The outer if has no braces, so it governs the whole inner if and its do/while loop.
            if(!Mode.IsDemo)
            if (!InitVortexMixer(accessoryAddress))
                do
                {
                    string msg = string.Empty ;
                    if (msg_ == "")
                        msg = String.Format("Cannot initialise {0}{1}Check if unit is powered on and installed on the deck{1}'Ok' to try again or 'Cancel' to skip task,Ok|Cancel", "Vortex Mixer", Environment.NewLine);
                    else
                        msg = msg_;

                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.SHOW_INFO_MESSAGE, msg);
                    // The reply is reset before polling so that an answer left from an earlier
                    // dialog is not taken as the reply to this one.
                    Msg.dialogReply = System.Windows.Forms.DialogResult.None;

                    // Blocks the calling thread and polls every 20 ms until the dialog sets a
                    // reply. Any reply other than Cancel leads to another initialisation attempt.
                    do
                    {
                        Thread.Sleep(20);
                    } while (Msg.dialogReply == System.Windows.Forms.DialogResult.None);


                    if (Msg.dialogReply == System.Windows.Forms.DialogResult.Cancel)
                        return false;
                } while (!InitVortexMixer(accessoryAddress));

            return true;
        }




        /// <summary>
        /// Find the vortexing time.
        /// </summary>
        /// <returns>Time value in seconds</returns>
        int GetVortexMixTime()
        {
            int iMixTime = 0;
            int iAccTime, iDccTime, iRunTimeBuffer;
            // A fixed 1 s of deceleration and a 2 s run buffer are always added to the estimate.
            iDccTime = 1;
            iRunTimeBuffer = 2;

            iMixTime = Variables[EnumVarName.MIX_TIME].IntegerValue;
            //Acceleration time counts twice: once before shaking and once more while decelerating
            iAccTime = Variables[EnumVarName.MIX_ACCEL_TIME].IntegerValue * 2;

            // For example, a mix time of 60 s and an acceleration time of 5 s give 60 + 10 + 1 + 2
            // = 73 s.
            return iMixTime + iAccTime + iDccTime + iRunTimeBuffer;
        }



        public override TaskCompletion Execute()
        {
            // The stopwatch exists only in EXECUTE mode. The finally block compares its measured
            // time with GetVortexMixTime.
            WF_RUN_TIME.eStopWatch stopwatch = null;

            if (ProcessMode == EnumProcessMode.EXECUTE)
            {
                stopwatch = new WF_RUN_TIME.eStopWatch("Execute()-VortexMix.cs", false);
                stopwatch.Start();
            }



            Int32 iAccTime;
            Int32 iRPM;




            try
            {
                iAccTime = Variables[EnumVarName.MIX_ACCEL_TIME].IntegerValue;
                iRPM = Variables[EnumVarName.MIX_SPEED].IntegerValue;
                Int32 iMixTime = Variables[EnumVarName.MIX_TIME].IntegerValue;

                ResetWashLiquids();


                // In DESIGN mode the mixer address stays 1. In other modes it is looked up from
                // the output rack's bay position, so the output group and its current rack must be
                // set, or the lookup throws and the exception is rethrown below.
                int iSerialPortOfVortexMixerWithSensors = 1;
                if(CommandBase.ProcessMode != EnumProcessMode.DESIGN)
                    iSerialPortOfVortexMixerWithSensors = AppGlobals.VortexMixer.GetAccessoryAddressByBay(OutputDeckGroup.CurrentRack.Position);

                string[] sObj = AccessoryID.Split(new char[] { '-' });

                // Reads the Yes/No wait option as a boolean. The value is passed both to the pause
                // status and to the shake command.
                Boolean boPauseAfterMixingOperationIsComplete = Variables[EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING].BoolValue;
                


                // The speed checks run in order: below 1 or above the range is an error, and below
                // the range's low end is only a warning with a WARN: prefix. With a range of 300
                // to 2500, a speed of 200 only warns, while 3000 fails. A mix time of 0 also
                // fails.
                if (ProcessMode == EnumProcessMode.VALIDATE)
                {
                    try
                    {
                        Boolean hasError = false;
                        if (OutputGroupIndex > -1)
                        {
                            #region Speed validation
                            if (Variables[EnumVarName.MIX_SPEED].IntegerValue < 1)
                            {
                                Validate("<point>Vortex Mix Speed (RPM) has not been set.");
                                hasError = true;
                            }
                            else if (Variables[EnumVarName.MIX_SPEED].IntegerValue > Variables[EnumVarName.MIX_SPEED].IntegerHigh)
                            {
                                Validate(String.Format("<point>The {0} RPM Vortex Mix Speed selected is higher than the allowable maximum speed of {1} RPM for the output rack.", Variables[EnumVarName.MIX_SPEED].IntegerValue, Variables[EnumVarName.MIX_SPEED].IntegerHigh));
                                hasError = true;
                            }
                            else if (Variables[EnumVarName.MIX_SPEED].IntegerValue < Variables[EnumVarName.MIX_SPEED].IntegerLow)
                            {
                                Validate(String.Format("WARN:<point>The {0} RPM Vortex Mix Speed selected is lower than the recommended minimum speed of {1} RPM for the output rack.", Variables[EnumVarName.MIX_SPEED].IntegerValue, Variables[EnumVarName.MIX_SPEED].IntegerLow));
                            }
                            #endregion

                            if (Variables[EnumVarName.MIX_TIME].IntegerValue == 0)
                            {
                                Validate("<point>Vortex Mix Time has not been set.");
                                hasError = true;
                            }

                            if (hasError)
                                return TaskCompletion.Fail;
                            // ESTIMATE is the same mode as VALIDATE: the run's validation pass
                            // adds the vortex time and moves on past the group's tubes here.
                            WF_RUN_TIME.AddTime(EnumWFRunTime.MIX_TIME, GetVortexMixTime());
                            return EndOfTask.ProcessEndOfTask_NonTool(this, OutputDeckGroup);
                        }
                        else
                            return TaskCompletion.Fail;
                    }
                    catch
                    {
                        return TaskCompletion.Fail;
                    }
                }
                else if (CommandBase.ProcessMode == EnumProcessMode.ESTIMATE)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.MIX_TIME, GetVortexMixTime());
                    return EndOfTask.ProcessEndOfTask_NonTool(this, OutputDeckGroup);
                }
                
                else
                {
                    // Before anything is sent, this waits for any mix already running on this
                    // mixer's address to finish. The wait also applies in modes that return early
                    // below.
                    var tmpAccInstance = new _7505(true);

                    if (Mode.IsDemo)
                    {
                        do
                        {
                            System.Threading.Thread.Sleep(30);
                        } while (_7505.DemoVortexing[iSerialPortOfVortexMixerWithSensors] == _7505.DemoVortexMixerState.Shaking);
                    }
                    else
                    {
                        // While the mixer reports RUN_VORTEX_MIXER or BUSY, its status is polled
                        // every 30 ms. After it stops, a further 1 s pause is taken before
                        // continuing.
                        _7505.VORTEX_MIXER_STATE currentVMState = tmpAccInstance.VortexMixerStatus(iSerialPortOfVortexMixerWithSensors, 1, 1, true, true);
                        if (currentVMState == _7505.VORTEX_MIXER_STATE.RUN_VORTEX_MIXER || currentVMState == _7505.VORTEX_MIXER_STATE.BUSY)
                        {
                            do
                            {
                                System.Threading.Thread.Sleep(30);
                                currentVMState = tmpAccInstance.VortexMixerStatus(iSerialPortOfVortexMixerWithSensors, 1, 1, true, true);
                            } while (currentVMState == _7505.VORTEX_MIXER_STATE.RUN_VORTEX_MIXER || currentVMState == _7505.VORTEX_MIXER_STATE.BUSY);

                            System.Threading.Thread.Sleep(1000);
                        }

                    }

                    #region Execute = PROCESS_MODE
                    if (OutputGroupIndex > -1)
                    {
                        Summary(String.Format("Vortex mix the tube(s) in Group <[OutputGroupIndex],{0},{1}> for <[ShakeTime] sec,{0},{1}>", GroupNo, TaskNo, Variables[EnumVarName.MIX_TIME]));
                        Description(String.Format("Mix the tubes in Group {0} using the vortex mixer", OutputDeckGroup.GroupIndex));
                        Description(String.Format("/info/(Time: {0} sec, Speed: {1} rpm, Acceleration time: {2} sec", iMixTime, iRPM, iAccTime));

                        // Modes other than EXECUTE return here after writing the summary and
                        // description. They send no mixer commands and skip the end-of-task
                        // processing.
                        if (CommandBase.ProcessMode != EnumProcessMode.EXECUTE)
                            return TaskCompletion.Success;

                        // The mixer address is stored on the output group. WaitForDone takes the
                        // user's wait choice, which separates this task's pause behaviour from
                        // that of other shaking tasks.
                        OutputDeckGroup.SerialPort = iSerialPortOfVortexMixerWithSensors;
                        Status.WaitForDone = boPauseAfterMixingOperationIsComplete; //just to differentiate between the VortexMix pause behavior and the Shake/Sonicate Pause 

                        // Initialisation with the retry dialog runs only when the mixer is not
                        // idle. A cancel or failure ends the task with Fail before any commands
                        // are sent.
                        if (!tmpAccInstance.InIdle(iSerialPortOfVortexMixerWithSensors))
                        {
                            if (!InitVortexMixerWithRetryMessage(iSerialPortOfVortexMixerWithSensors)) return TaskCompletion.Fail;
                        }

                        // The LED bay argument is one-based: rack position 0 is sent as "1".
                        AccessoryBase.AccCommand(new Object[] { (OutputDeckGroup.CurrentRack.Position + 1).ToString() }, VortexMixerCommands.SET_BAY_LED_LOCATION.ToString(), "7505");

                        // The SHAKER command takes its arguments in this order: acceleration time,
                        // RPM, mix time, pause flag, mixer address.
                        AccessoryBase.AccCommand(new Object[] { iAccTime, iRPM, iMixTime, boPauseAfterMixingOperationIsComplete, iSerialPortOfVortexMixerWithSensors }, VortexMixerCommands.SHAKER.ToString(), "7505");
                    }
                    // End-of-task processing runs even when there is no output group and no mixing
                    // took place.
                    return EndOfTask.ProcessEndOfTask_NonTool(this, OutputDeckGroup);

                    #endregion
                }
            }

            catch(Exception e)
            {
                // Rethrows with the task name prefixed to the message and keeps the original
                // exception as the inner exception.
                throw new Exception($"[TASK:] {Name}|{e.Message}", e);
            }
            finally
            {
                // This block runs on every return and exception. The timing comparison happens
                // only in EXECUTE mode, and Exit is always called.
                if (ProcessMode == EnumProcessMode.EXECUTE)
                {
                    if (stopwatch != null)
                        stopwatch.Manage_RealVsEstimate_Comparison("PickupCommand() in LH_Luer.cs", EnumWFRunTime.MIX_TIME, GetVortexMixTime());
                }
                Exit();
            }

            
        }
    }
    /// <summary>
    /// Holds one static integer that is shared across the whole process and starts at zero.
    /// </summary>
    public static class ThreadCount
    {
        public static int threadCount = 0;
    }
}
