/*
 * Sets up and runs a workflow task that drives a rack heater/cooler accessory with class ID
 * "7720". LoadVariables declares the user settings, and AdjustVariables hides or relabels them
 * according to the profile, the Off choice and the timer choice. Execute reads those settings. In
 * validation mode it only checks them. In execution mode it loads the comm settings from the
 * accessory database into the address and port fields, initializes the controller, and writes
 * shared state into the static AccData.HeaterCooler fields. It then sends a switch-off, a
 * probe-error command and either a single-temperature or a two-stage command, and registers a
 * background monitor process. Get_HC_AccData_Parameters must run before any controller command,
 * because every command takes the address and port fields it sets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.Tasks.Common;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Accessories;
using daltaRa.Commands;

namespace daltaRa.Tasks.TempControl
{
    [wfTask]
    public class HeaterCooler : wfTaskBase
    {
        #region Parameter Defaults

        /// <summary>
        /// Default comm address and ports of 1; Execute overwrites all three from the accessory
        /// database before sending any command.
        /// </summary>
        public int address;
        public int portOut;
        public int portIn;


        #endregion
   
        #region Constructor

        public HeaterCooler()
            : base()
        {
            address = 1;
            portOut = 1;
            portIn = 1;

            TaskID = "TKD213";
            IsVisible = false;

            base.BaseName = "Temperature Control";
            base.SortOrder = gTaskSortOrder.TEMPCONTROL;
            base.EditTaskType = EnumTaskType.SingleTask;
            base.TaskFunction = daltaRa.Common.TaskData.LHFunction.TempControl;
            base.HasInputGroup = EnumHasGroup.Disabled;
            base.HasAuxGroup = EnumHasGroup.Disabled;
            // Exactly one output group is allowed, and it is the rack to heat or cool;
            // ExecuteValidation only runs when an unskipped output group exists.
            base.HasOutputGroup = EnumHasGroup.OnlyOne;
            base.OutputGroupID = "Tube Group to Heat/Cool_";
            base.OutputObjectType = "TEMPCONTROL";
            base.OutputRackFunction = "RACK";
            base.OutputIsType = EnumGroupIs.RackReservoirREFGroup;
            base.ToolType_Options = new List<ToolData.EnumToolType>(new ToolData.EnumToolType[] { ToolData.EnumToolType.MultiChannel });
            base.CommonTool = false;
            base.TaskQtyValidation = "";
            base.TaskProcedure = this.BaseName;
        }
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        #endregion

        #region Variables

        public override void LoadVariables()
        {
            try
            {
                // The pipe-separated string lists the choices, followed by the default; Execute
                // only tests whether the value contains "Single" or "Multi".
                Variables.Add(new wfTaskVariable("Profile", EnumDataType.COMBOSTRING,
                        "Temperature Profile:", "Single Temp Profile|Multi Temp Profile", "Single Temp Profile", "", 0.2m, true));
                
                // Range is 3 to 70 with a default of 20; Execute treats the value "OFF" (any case)
                // as a request to switch the rack off instead of a number.
                Variables.Add(new wfTaskVariable(EnumVarName.Temperature, EnumDataType.SINGLE, "Rack Temperature {unit} <Off>|[OFF] is used to manually turn off temperature control of a rack", 3, 70, 20, "°Celsius", 0.2m, true));
                // Range is 10 to 86400 seconds; Execute treats the value "MANUAL" as no hold time,
                // leaving Tdwell at -1.
                Variables.Add(new wfTaskVariable(EnumVarName.Temperature_TimeSec, EnumDataType.INT32, "Temperature Timer <Manual>", 10, 86400, 10, "Sec", 0.2m, true));
                
                //secondary temp variables
                Variables.Add(new wfTaskVariable("Temp_2", EnumDataType.SINGLE, "Rack Temperature 2", 3, 70, 20, "°C", 0.2m, true, -1));
                
                //two stage temp variables
                Variables.Add(new wfTaskVariable(EnumVarName.Temperature_Start, EnumDataType.COMBOSTRING,
                    "Start Temperature Timer when", "Temperature Reached|Temperature is stable", "Temperature Reached", "", 0.3m, false));                
                Variables.Add(new wfTaskVariable("End_Mode", EnumDataType.COMBOSTRING,
                        "End Mode:", "Temperature Off|Temperature Hold|Room Temperature", "Temperature Off", "", 0.4m, true));                
                Variables.Add(new wfTaskVariable(EnumVarName.HCWaitForBlocking, EnumDataType.COMBOSTRING,
                    "Wait for heating/cooling to end before continuing", String.Format("Yes|No"), "No", "", 0.5m, false));
                // Execute parses these strings by stripping "±" and " °C", so "±1.0 °C" becomes
                // 1.0; new choices must keep that exact format.
                Variables.Add(new wfTaskVariable("Tolerance", EnumDataType.COMBOSTRING, "Temperature Stability Tolerance", "±0.5 °C|±0.75 °C|±1.0 °C|±1.5 °C", "±1.0 °C", "", 0.5m, false));
            }
            catch
            {
            }
        }
        public override void AdjustVariables()
        {
            // Profile is hidden on every call, whatever its value; each branch below first sets a
            // default visibility and then narrows it.
            Variables["Profile"].IsHidden = true;
            try
            {
                if (Variables["Profile"].Value == "Single Temp Profile")
                {
                    Variables[EnumVarName.Temperature].IsHidden = false;
                    Variables[EnumVarName.Temperature].Label = "Rack Temperature <Off>|[OFF] is used to manually turn off temperature control of a rack";
                    Variables[EnumVarName.Temperature_TimeSec].IsHidden = false;
                    Variables[EnumVarName.Temperature_TimeSec].Label = "Temperature Timer <Manual>";
                    Variables["Temp_2"].IsHidden = true;
                    Variables["End_Mode"].IsHidden = false;
                    Variables[EnumVarName.Temperature_Start].IsHidden = true;
                    Variables[EnumVarName.HCWaitForBlocking].IsHidden = false;                    
                    Variables["Tolerance"].IsHidden = false;

                    // With the rack switched off there is no timer, start condition or stability
                    // tolerance to set.
                    if (Variables[EnumVarName.Temperature].Value.ToUpper() == "OFF")
                    {
                        Variables[EnumVarName.Temperature_TimeSec].IsHidden = true;
                        Variables[EnumVarName.Temperature_Start].IsHidden = true;
                        Variables[EnumVarName.HCWaitForBlocking].IsHidden = false;
                        Variables["Tolerance"].IsHidden = true;
                    }
                    else if (Variables[EnumVarName.Temperature_TimeSec].Value.ToUpper() == "MANUAL")
                    {
                        Variables[EnumVarName.Temperature_Start].IsHidden = true;
                        Variables[EnumVarName.HCWaitForBlocking].IsHidden = false;
                        Variables["End_Mode"].IsHidden = true;
                    }
                    else if (Variables[EnumVarName.Temperature_TimeSec].IntegerValue > 0)
                    {
                        Variables[EnumVarName.Temperature_Start].IsHidden = false;
                        Variables[EnumVarName.HCWaitForBlocking].IsHidden = false;
                        Variables["End_Mode"].IsHidden = false;
                    }
                }
                else if (Variables["Profile"].Value == "Multi Temp Profile")
                {
                    // In the two-stage profile, Temperature and its timer become stage 1
                    // (temperature and hold time), and Temp_2 is the stage 2 target.
                    Variables[EnumVarName.Temperature].IsHidden = false;
                    Variables[EnumVarName.Temperature].Label = "Rack Temperature 1";
                    Variables[EnumVarName.Temperature_TimeSec].IsHidden = false;
                    Variables[EnumVarName.Temperature_TimeSec].Label = "Temperature 1 Hold Time";
                    Variables["Temp_2"].IsHidden = false;
                    Variables["End_Mode"].IsHidden = false;
                    Variables[EnumVarName.Temperature_Start].IsHidden = true;
                    Variables[EnumVarName.HCWaitForBlocking].IsHidden = false;                    
                    Variables["Tolerance"].IsHidden = false;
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

        #endregion        

        #region Methods

        public override object Construct(string type, object index)
        {
            return string.Empty;
        }
        /// <summary>
        /// In TASKVALIDATION mode, a run with an unskipped output group calls Execute for its
        /// checks and marks the task completed, whatever Execute returns. Without such a group the
        /// result is a Warning. In other modes it returns Completed and does nothing.
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            if (ProcessMode == EnumProcessMode.TASKVALIDATION)
            {
                if (UnSkippedGroupIndex(EnumGroupType.OutputGroup) > -1)
                {
                    Execute();
                    Completed = true;
                    return TaskCompletion.Completed;
                }
                return TaskCompletion.Warning;
            }
            return TaskCompletion.Completed;
        }

        /// <summary>
        /// Outside EXECUTION mode, a progress message is shown for 200 ms and cleared afterwards.
        /// The Initialize command goes to accessory "7720" with the unit ID and comm values, and a
        /// positive return code counts as success.
        /// </summary>
        public bool InitTempController(int HCUnitID = -1, int address = -1, int portOut = -1, int portIn = -1)
        {
            if (ProcessMode != EnumProcessMode.EXECUTION)
            {
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.smAssigning, "1, Checking Temperature Control Unit...");
                System.Threading.Thread.Sleep(200);
            }

            int retCode = (int)AccessoryBase.AccCommand(new object[] { HCUnitID, address, portOut, portIn }, "Initialize", "7720");
           
            if (ProcessMode != EnumProcessMode.EXECUTION)
            {
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.smAssigning, "0");
            }

            return retCode > 0;
        }

        public override TaskCompletion Execute()
        {
            string Profile = Variables["Profile"].Value;
            float Temp = 0;
            bool Temp_Off = false;
            // -1 means no timer (manual); it is replaced only when the timer value is not
            // "MANUAL".
            int Tdwell = -1;                
            if (Variables[EnumVarName.Temperature].Value.ToUpper() == "OFF")
            {
                Temp_Off = true;
            }
            else
            {
                Temp = Variables[EnumVarName.Temperature].SingleValue;
            }

            if (Variables[EnumVarName.Temperature_TimeSec].Value.ToUpper() != "MANUAL")
            {
                Tdwell = Variables[EnumVarName.Temperature_TimeSec].IntegerValue;
            }
            // Stage 2 default is 5 degrees below Temp unless that falls under the minimum of 3, in
            // which case it is 5 above. For example, 20 gives 15 and 6 gives 11. The Multi profile
            // replaces it with the Temp_2 setting.
            float Temp_2 = (Temp - 5) < 3 ? Temp + 5 : Temp - 5;
            if (Profile.Contains("Multi"))
            {
                Temp_2 = Variables["Temp_2"].SingleValue;
            }
            string EndMode = Variables["End_Mode"].Value;
            string StartDwell = Variables[EnumVarName.Temperature_Start].Value;
            bool WaitForCompletion = Variables[EnumVarName.HCWaitForBlocking].BoolValue;
            // "±0.75 °C" is stripped to "0.75" and parsed with the invariant culture, so a comma
            // decimal separator in the current culture does not matter.
            daltaRa.Common.AccData.HeaterCooler.TempTolerance = Convert.ToSingle(Variables["Tolerance"].Value.Replace("±", "").Replace(" °C", ""), System.Globalization.CultureInfo.InvariantCulture);
            // The margin sent to the unit is tolerance minus the Temp_Probe_Error setting, in
            // hundredths of a degree. For example, tolerance 1.0 and probe error 0.25 give 75.
            // Convert.ToInt16 rounds and throws on values outside the Int16 range. This runs
            // before the try block below.
            int TempToleranceSPlus = Convert.ToInt16((daltaRa.Common.AccData.HeaterCooler.TempTolerance - ((TelroLix.Core.RepositoryBase<DbSetting>)SysData.UofW.Settings).GetSingle("Temp_Probe_Error").SingleValue) * 100);

            try
            {
                // END mode does nothing and returns at once; Exit still runs in the finally block.
                if (ProcessMode == EnumProcessMode.END)
                {
                    return TaskCompletion.Executed;
                }
                else if (ProcessMode == EnumProcessMode.TASKVALIDATION)
                {
                    try
                    {
                        bool isError = false;
                        // OutputGroupIndex of -1 means no rack group was chosen, which is reported
                        // as an error.
                        if (OutputGroupIndex > -1)
                        {
                            if (Temp < 1)
                            {
                                Validate("<point>Temperature has not been set.");
                                isError = true;
                            }
                            if (isError)
                            {
                                return TaskCompletion.Error;
                            }
                            return TaskCompletion.Completed;
                        }
                        return TaskCompletion.Error;
                    }
                    catch
                    {
                        return TaskCompletion.Error;
                    }
                }
                
                // Fills address, portIn and portOut from the database; the returned -1 is passed
                // to InitTempController as the unit ID.
                int retCode = Get_HC_AccData_Parameters();
                InitTempController(retCode, address, portOut, portIn);

                Summary(String.Format("Set the temperature for the tubes in the rack at deck position <[OutputGroupIndex],{0},{1}> to {2} °Celsius,{0},{1}>", GroupNo, TaskNo, Temp));
                // Every mode except EXECUTION stops after the summary, so no temperature commands
                // reach the hardware.
                if (CommandBase.ProcessMode != EnumProcessMode.EXECUTION)
                {
                    return TaskCompletion.Completed;
                }

                // The settings are stored in the shared static AccData.HeaterCooler fields before
                // any command is sent or the monitor is registered.
                daltaRa.Common.AccData.HeaterCooler.WaitForStable = StartDwell.ToUpper().Contains("STABLE");
                daltaRa.Common.AccData.HeaterCooler.WaitForCompletion = Variables[EnumVarName.HCWaitForBlocking].Value.ToUpper() == "YES";
                Status.WaitForHeater = daltaRa.Common.AccData.HeaterCooler.WaitForCompletion;
                // -1 here marks a manual timer with no hold time.
                daltaRa.Common.AccData.HeaterCooler.HoldTime = Tdwell;
                daltaRa.Common.AccData.HeaterCooler.EndMode = EndMode;

                //kill any previous monitor process
                AccessoryBase.AccCommand(new object[] { address, portOut, portIn }, daltaRa.Common.AccData.HeaterCooler.Commands.TemperatureOFF.ToString(), "7720");
                //set temp probe error
                AccessoryBase.AccCommand(new object[] { TempToleranceSPlus, address, portOut, portIn }, daltaRa.Common.AccData.HeaterCooler.Commands.SetTempProbeError.ToString(), "7720");

                if (Profile.ToUpper().Contains("SINGLE"))
                {
                    //single temp
                    if (Temp_Off)
                    {
                        // With the rack switched off, the monitor is still registered and set to
                        // report the temperature.
                        daltaRa.Common.AccData.HeaterCooler.TempMode = daltaRa.Common.AccData.HeaterCooler.EnumTempMode.Off;
                        //start temp monitor + allow user out
                        BackgroundProcesses.AddBackgroundProcess(BackgroundProcesses.ActiveProcess.TempController7720);
                        daltaRa.Common.AccData.HeaterCooler.MonitorHeaterCooler = daltaRa.Common.AccData.HeaterCooler.HCMonitor.REPORT_TEMPERATURE;
                    }
                    else
                    {
                        Graphic(EnumGraphicCommandID.TempTubesCooling, String.Format("Changing Rack Temperature to {0}", Temp));
                        // Setpoints are stored in hundredths of a degree, so 37.5 becomes 3750; in
                        // the single profile both stages hold the same value.
                        daltaRa.Common.AccData.HeaterCooler.Temp1 = Convert.ToInt16(Temp * 100);
                        daltaRa.Common.AccData.HeaterCooler.Temp2 = Convert.ToInt16(Temp * 100);
                        // The unit receives a hold time of 0 and EnumEndMode.None; the timer and
                        // end behaviour are carried by TempMode and HoldTime instead.
                        AccessoryBase.AccCommand(new object[] { Temp, 0, daltaRa.Common.AccData.HeaterCooler.EnumEndMode.None, address, portOut, portIn }, daltaRa.Common.AccData.HeaterCooler.Commands.SetSingleTemperature.ToString(), "7720");
                        // A positive Tdwell means a timed hold; otherwise the timer is manual
                        // (Tdwell -1).
                        if (Tdwell > 0)
                        {
                            daltaRa.Common.AccData.HeaterCooler.TempMode = daltaRa.Common.AccData.HeaterCooler.EnumTempMode.Hold;
                            //start temp monitor + allow user out
                            BackgroundProcesses.AddBackgroundProcess(BackgroundProcesses.ActiveProcess.TempController7720);
                            daltaRa.Common.AccData.HeaterCooler.MonitorHeaterCooler = daltaRa.Common.AccData.HeaterCooler.HCMonitor.REPORT_TEMPERATURE;
                        }
                        else
                        {
                            // In manual mode the monitor is set to END_TEMPERATURE, and the
                            // background process is registered only when the user asked to wait.
                            daltaRa.Common.AccData.HeaterCooler.TempMode = daltaRa.Common.AccData.HeaterCooler.EnumTempMode.Manual;
                            daltaRa.Common.AccData.HeaterCooler.MonitorHeaterCooler = daltaRa.Common.AccData.HeaterCooler.HCMonitor.END_TEMPERATURE;
                            //start temp monitor + make sure user stops and waits for temp to reach if already setup
                            if (WaitForCompletion)
                            {
                                BackgroundProcesses.AddBackgroundProcess(BackgroundProcesses.ActiveProcess.TempController7720);
                            }
                        }
                    }
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowTempDwell, String.Format("1,{0}", Temp));
                    AccessoryBase.AccCommand(new object[] { address, portOut, portIn }, daltaRa.Common.AccData.HeaterCooler.Commands.InitTempController.ToString(), "7720");
                    // Blocks on the output deck group until the rack is ready, either when the
                    // user asked to wait or when this is the workflow's last task.
                    if (WaitForCompletion || IsLastTaskInWorkflow)
                    {
                        HeaterCooler7720.WaitForRackReady(OutputDeckGroup);
                    }
                }
                else if (Profile.ToUpper().Contains("MULTI"))
                {
                    //multi temp                        
                    daltaRa.Common.AccData.HeaterCooler.TempMode = daltaRa.Common.AccData.HeaterCooler.EnumTempMode.TwoStage;
                    // Both stage setpoints are stored in hundredths of a degree. The unit gets
                    // both temperatures, the stage 1 hold time and the end mode string in a single
                    // command.
                    daltaRa.Common.AccData.HeaterCooler.Temp1 = Convert.ToInt16(Temp * 100);
                    daltaRa.Common.AccData.HeaterCooler.Temp2 = Convert.ToInt16(Temp_2 * 100);
                    AccessoryBase.AccCommand(new object[] { Temp, Tdwell, Temp_2, EndMode, address, portOut, portIn }, daltaRa.Common.AccData.HeaterCooler.Commands.SetDualTempProfile.ToString(), "7720");
                    //start temp monitor
                    BackgroundProcesses.AddBackgroundProcess(BackgroundProcesses.ActiveProcess.TempController7720);
                    daltaRa.Common.AccData.HeaterCooler.MonitorHeaterCooler = daltaRa.Common.AccData.HeaterCooler.HCMonitor.REPORT_TEMPERATURE;
                    AccessoryBase.AccCommand(new object[] { address, portOut, portIn }, daltaRa.Common.AccData.HeaterCooler.Commands.InitTempController.ToString(), "7720");
                }

                return TaskCompletion.Executed;
            }
            catch (Exception ex)
            {
                // Wraps any failure with the task name so the message reads "[TASK:] name|detail",
                // keeping the original exception as inner.
                throw new Exception(String.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
            }
            finally
            {
                // Runs on every return path, including the early END, validation and non-execution
                // returns.
                Exit();
            }
        }

        /// <summary>
        /// Comms must hold at least three comma-separated fields: address, input port, output port,
        /// in that order. The '#', 'I' and 'O' markers are replaced by '0' before parsing, so
        /// "#1,I2,O3" gives address 1, portIn 2 and portOut 3. Fewer fields or non-numeric text
        /// throw.
        /// </summary>
        private int Get_HC_AccData_Parameters()
        {
            DbAccessory db = SysData.UofW.Accessories.GetSingleByClassID("7720");
            address = Convert.ToInt32(db.Comms.Split(',')[0].Replace('#', '0'));
            portIn = Convert.ToInt32(db.Comms.Split(',')[1].Replace('I', '0'));
            portOut = Convert.ToInt32(db.Comms.Split(',')[2].Replace('O', '0'));
            return -1;
        }

        #endregion

    }
}
