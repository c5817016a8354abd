using System;
using System.Linq;
using System.ComponentModel;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Sampler;
using static daltaRa.Common.ToolData;
using daltaRa.Accessories;
using static daltaRa.Common.Status;
using daltaRa.Commands;
using daltaRa.VolumeValidation;
using daltaRa.Data;

namespace daltaRa.Tasks.Common
{
    public class wfTaskBaseInnerLH : wfTaskBase
    {
        public string m_sourceVerbPast = "";
        public wfDeckGroup SPECartridgeGroup;

        #region PreDispense Step Variables

        public wfDeckGroup PreDispenseDeckGroup;
        public string PreDispenseMethod = "";
        public string DispenseOption = string.Empty;
        /// <summary>
        /// This rinse insert is used for SPE dispenses to the wash station. Non-SPE dispenses use
        /// the CommandBase default.
        /// </summary>
        public const float RINSE_INSERT = 17;
        public bool SingleDispense = false;
        public const int DEFAULT_CYCLES = 1;
        public const int MAX_CYCLES = 50;
        public string DispenseOptions = "TO WASH STATION|TO WASTE TUBE|IN RACK";

        #endregion

        #region Spe Step Variables
        /// <summary>
        /// Indicates where must end the aspirate/dispense step
        /// </summary>
        public EnumGroupType m_endingGroupType;

        /// <summary>
        /// Indicates where must end the aspirate/dispense step
        /// </summary>
        public EnumGroupType EndingGroupType
        {
            get { return m_endingGroupType; }
            set { m_endingGroupType = value; }
        }

        /// <summary>
        /// Volume that the Alpha cartridge must reach before continuing with the Task.
        /// </summary>
        public float SPE_CARTRIDGE_MIN_VOL = 0f;
        
        /// <summary>
        /// Retrieves the object where must end the aspirate/dispense step
        /// </summary>
        public wfDeckGroup EndingGroup
        {
            get
            {
                switch(m_endingGroupType)
                {
                    case EnumGroupType.SPECartridge:
                        return SPECartridgeGroup; 
                    case EnumGroupType.Output:
                        return OutputDeckGroup; 
                    case EnumGroupType.Auxiliary:
                        return AuxDeckGroup;
                    default:
                        // Any group type other than these three throws, so EndingGroupType must be
                        // set before EndingGroup or GetTotalAliquots is used.
                        throw new Exception("Error while trying to retrieve the task Ending Group. Please Contact Tech Support.");
                }
            }
        }

        private float m_aspirateVolume = 0;
        private float m_aspirateFlowrate = 0;
        private float m_aspiratePause = 0;
        private float m_dispenseFlowrate = 0;
        private float m_dispensePause = 0;
        private float m_rinseTime = 0;
        private float m_preDispenseVolume = 0;
        private float m_valvePrimeVol = 0;
        private float m_discardVolume = 0; //POST SPE
        private daltaRa.Common.TaskData.AspDispType m_aspirateDispenseType;
        private float m_aspiratePos = -1000;
        private float m_dispensePos = -1000;

        /// <summary>
        /// Cycles of 'Validate Liquid Flow', 'Rinse' and 'Prime' required for the SPE Cartridge set up.
        /// </summary>
        private int m_cycles = DEFAULT_CYCLES;

        public float AspirateVolume
        {
            get { return m_aspirateVolume; }
            set { m_aspirateVolume = value; }
        }

        public float AspirateFlowrate
        {
            get { return m_aspirateFlowrate; }
            set { m_aspirateFlowrate = value; }
        }

        public float AspiratePause
        {
            get { return m_aspiratePause; }
            set { m_aspiratePause = value; }
        }

        public float AspiratePos
        {
            get { return m_aspiratePos; }
            set { m_aspiratePos = value; }
        }

        public float DispenseFlowrate
        {
            get { return m_dispenseFlowrate; }
            set { m_dispenseFlowrate = value; }
        }

        public float DispensePause
        {
            get { return m_dispensePause; }
            set { m_dispensePause = value; }
        }

        public float DispensePos
        {
            get { return m_dispensePos; }
            set { m_dispensePos = value; }
        }

        public float RinseTime
        {
            get { return m_rinseTime; }
            set { m_rinseTime = value; }
        }

        public float PreDispenseVolume
        {
            get { return m_preDispenseVolume; }
            set { m_preDispenseVolume = value; }
        }

        public float ValvePrimeVol
        {
            get { return m_valvePrimeVol; }
            set { m_valvePrimeVol = value; }
        }

        public float DiscardVolume
        {
            get { return m_discardVolume; }
            set { m_discardVolume = value; }
        }

        public int  Cycles
        {
            get { return m_cycles; }
            set { m_cycles = value; }
        }

        public TaskData.AspDispType AspirateDispenseType
        {
            get { return m_aspirateDispenseType; }
            set { m_aspirateDispenseType = value; }
        }

     #endregion

        #region Injector Interface Variables

        /// <summary>
        /// Signal to wait until a dispense is started.
        /// </summary>
        private int m_waitForInjectSignal;

        /// <summary>
        /// Signal to wait until a dispense is started.
        /// </summary>
        public int WaitForInjectSignal { get { return m_waitForInjectSignal; } set { m_waitForInjectSignal = value; } }

        /// <summary>
        /// 0 if false, 1 if true
        /// </summary>
        private int m_waitSignalState;

        /// <summary>
        /// 0 if false, 1 if true
        /// </summary>
        public int WaitSignalState { get { return m_waitSignalState; } set { m_waitSignalState = value; } }

        /// <summary>
        /// Sample Level Port where the liquid will be ejected.
        /// </summary>
        private int m_sendInjectSignal = -1;

        /// <summary>
        /// 0 if false, 1 if true
        /// </summary>
        public int SendInjectSignal { get { return m_sendInjectSignal; } set { m_sendInjectSignal = value; } }

        /// <summary>
        /// 0 if false, 1 if true
        /// </summary>
        private int m_injectSignalState;

        /// <summary>
        /// 0 if false, 1 if true
        /// </summary>
        public int InjectSignalState { get { return m_injectSignalState; } set { m_injectSignalState = value; } }

        /// <summary>
        /// Seconds between ejection signal and SPEed eject event.
        /// </summary>
        private int m_signalToDispenseDelay;

        /// <summary>
        /// Seconds between ejection signal and SPEed eject event.
        /// </summary>
        public int SignalToDispenseDelay { get { return m_signalToDispenseDelay; } set { m_signalToDispenseDelay = value; } }

        /// <summary>
        /// Minutes until the daltaRa is allowed to continue with a mass spec injection.
        /// </summary>
        private int m_minimumWaitTime;

        /// <summary>
        /// Minutes until the daltaRa is allowed to continue with a mass spec injection.
        /// </summary>
        public int MinimumWaitTime { get { return m_minimumWaitTime; } set { m_minimumWaitTime = value; } }

        #endregion

        #region Task Specific MEthods

        /// <summary>
        /// Concatentates Labels otherwise displayed and information otherwise incuded
        /// in the constructor, useful when inheriting.
        /// </summary>
        public virtual void SetUpTaskSpecificVars() { }

        /// <summary>
        /// Method to perform the last SPE task wash.
        /// </summary>
        public virtual TaskCompletion ProcessEndOfTask(string washType = "")
        {
            return TaskCompletion.NotComplete;
        }

        /// <summary>
        /// Validate properties of each task
        /// </summary>
        public virtual TaskCompletion Validate() { return TaskCompletion.NotComplete; }

        /// <summary>
        /// Takes the steps leading up to Aspirate and Dispense
        /// </summary>
        public virtual void ManageWashSubTool() { }

        /// <summary>
        /// Performs Ejecting the cartridge (adds vacuum if needed)
        /// </summary>
        public virtual void Wash()
        { }

        /// <summary>
        /// Opens/Closes the Valve or performs other LH Specific operations
        /// </summary>
        public virtual void ManageAspirateSubtool() { }

        /// <summary>
        /// Applicable to: LHVolumeValidation tasks.
        /// 
        /// Determine whether a bulk aspiration can be performed for a task.
        /// By default, bulk aspirations are only allowed for tasks that uses 
        /// valve prime (SPE task). Other tasks overrides this method in order
        /// to decide whether bulking is allowed or not.
        /// 
        /// IMPORTANT: LH Validation Tasks that want to bulk need to create a ValveVolume
        /// option for the 'AspirateVolume' variable!
        /// </summary>
        /// <returns></returns>
        public virtual bool IsBulkAspirationAllowed()
        {
            return false;
        }

        /// <summary>
        /// Takes the steps leading up to Prime
        /// </summary>
        /// <param name="refillingSyringe"> Itsn't use but needed for sub-class that override this method </param>
        public virtual bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false) { return false; }

        /// <summary>
        /// Takes the steps leading up to (if any) a pre-dispense operation
        /// </summary>
        public virtual void ManagePreDispenseSubtool() { }

        /// <summary>
        /// Takes any steps which need to be attended to before Dispense
        /// activities, such waiting for a signal, showing "Prepare to Dispense"
        /// choices, etc
        /// </summary>
        public virtual void ManageDispenseSubtool() { }

        /// <summary>
        /// Sets tube tops at beginning of task
        /// </summary>
        public virtual TaskCompletion SetDeckGroupTubeTops() { return TaskCompletion.Complete; }

        /// <summary>
        /// This method is going to be used to customize the Opration Description according with the the Operation Name selected in the 
        /// correspoing CB. This has bee designed to be used in any task, the parent classes implement this method to be used using the 
        /// Label variable as the indicator to customize it, but they doesn't use the different options PRE, POST or SPE.
        /// In the case of the Multi Step Task we cant use the description method in the child class because the Task Name definition is 
        /// based in the containers and have Add/replace/remove operation description which arent part of the multi stepa task design, v4.1
        /// </summary>
        public virtual void FinalDescription() { }

        /// <summary>
        /// Re-throws exception with custom exception handling.
        /// </summary>
        /// <param name="ex"></param>
        public virtual void HandleException(System.Exception ex)
        {
            throw ex;
        }

        #endregion

        #region Custom Methods

        /// <summary>
        /// Get the base aspirate volume + any other volume left in the tube during an aspirate command to dispense and 
        /// adjust it with the minimun volume required to wet the column. Not all tasks suports this feature.
        /// </summary>
        /// <returns></returns>
        public float[] GetAdjustedAspirateVolumes()
        {
            // The array is cloned so that raising the first entry does not change the stored
            // AspirateVolumes.
            float[] aspirateVolumes = (float[])AspirateVolumes.Clone();
            float aspirateVolume;
            // The aspirate-dispense task compares the total of all volumes against the minimum.
            // The validation task compares only the first. Any other task type throws.
            if (TaskType == EnumTaskType.LHAspirateDispenseVolume)
            {
                aspirateVolume = aspirateVolumes.Sum();
            }
            else if (TaskType == EnumTaskType.LHDispenseVolumeValidation)
            {
                aspirateVolume = aspirateVolumes[0];
            }
            else
            {
                throw new Exception("Task type not supported.");
            }

            //if the required volume to wet is not met increase the volume to the required.
            if (aspirateVolume < SPE_CARTRIDGE_MIN_VOL)
            {
                // Only the first entry is raised, by the shortfall. Example: volumes of 100 and 50
                // with a minimum of 300 give 250 and 50.
                aspirateVolumes[0] += SPE_CARTRIDGE_MIN_VOL - aspirateVolume;
            }
            return aspirateVolumes;
        }

        /// <summary>
        /// Performs checks and sets Auto Adjust Flowrate only it needs to change, and stores what was
        /// set so as to prevent sending the same command twice in a sequential fashion
        /// </summary>
        /// <param name="setTo">ON is 1, OFF 0</param>
        /// <returns></returns>
        public static int ChangeAutoAdjustFlowrateTo(int setTo, string taskName, EnumProcessMode processMode)
        {
            if (processMode == EnumProcessMode.Run)
            {
                SamplerResponse samplerResponse = null;
                // The command goes to the sampler only when the requested value differs from the
                // last one cached in AppGlobals. A failed send leaves the cache unchanged, so the
                // next call retries.
                if (setTo != AppGlobals.lastSet_AutoAdjustFlowrate)
                {
                    samplerResponse = daltaRaSampler.Instance.SendCommand_Command("z," + setTo, false, true);

                    if (samplerResponse.CompletionCode != CompletionCode.OK)
                    {
                        string msg = "Could not set to " + setTo + ". Sampler returned " + daltaRaSampler.Instance.GetCompletionCodeAsString(samplerResponse.CompletionCode) + ".";
                        SysDebug.WriteDebugError("Task: " + taskName + "   Setting:SPEed_Auto_Adjust_Flowrate -> " + msg);
                        // Returns 0 when the send fails, 1 when it succeeds, and -1 when nothing
                        // was sent because the mode is not Run or the value was already set.
                        return 0;
                    }

                    AppGlobals.lastSet_AutoAdjustFlowrate = setTo;
                    SysDebug.WriteDebug("Task: " + taskName + "   Setting:SPEed_Auto_Adjust_Flowrate -> Set to " + setTo + ".");
                    return 1;
                }
            }
            return -1;
                
        }

        /// <summary>
        /// Aspirates over Cartridge(s)
        /// </summary>
        /// <param name="volume"></param>
        /// <param name="format"></param>
        public virtual void PerformDispense(ref float dispVolume, int repeat, int aliquot, float[] aliquotVolumes = null, bool isSPE = true)
        {
            if (Variables.Contains(EnumVarName.SPEed_Auto_Adjust_Flowrate))
            {
                // The mapping is inverted: a variable value of "ON" sends 0 and anything else
                // sends 1. The finally block below always sends 0 afterwards.
                ChangeAutoAdjustFlowrateTo((Variables[EnumVarName.SPEed_Auto_Adjust_Flowrate].Value == "ON") ? 0 : 1, 
                                           Name, ProcessMode);
            }
            string DispenseOpt = DispenseOption;

            // An empty option falls back to the wash station, so tasks that never set
            // DispenseOption still dispense somewhere.
            if (DispenseOpt == string.Empty)
            {
                DispenseOpt = "TO WASH STATION";
            }

            if (PreDispenseVolume > 0)
            {
                ManagePreDispenseSubtool();
                DispensePreDispenseVolume(0, DispenseOpt);
                dispVolume = dispVolume - PreDispenseVolume; //Avoid double dispense of the same pre-dispense volume.
            }
            ManageDispenseSubtool();
            
            try
            {
                // The valve prime volume rides on top of every dispense branch. Example:
                // dispVolume 450 with ValvePrimeVol 20 sends 470 µL.
                float dispVol = dispVolume + ValvePrimeVol;
                // The match ignores case and surrounding spaces, but an option outside these cases
                // reaches default and throws.
                switch (DispenseOpt.Trim().ToUpper())
                {
                    case "TO WASH STATION":
                        CommandBase.taskVariables.CustomVolume = dispVol;
                        CommandBase.taskVariables.CustomFlowrate = DispenseFlowrate;
                        CommandBase.taskVariables.CustomPause = DispensePause;
                        CommandBase.taskVariables.CustomNeedlePos = 3;
                        CommandBase.taskVariables.CustomPiercerPos = -1000;
                        WashCommands.Instance.DoWasteToWaste(5f, (isSPE) ? RINSE_INSERT : CommandBase.DEFAULT_NEEDLE_TIP_RINSE_INSERT, dispVol, false, TaskVariables.VarTypes.SPED);
                        break;
                    case "TO WASTE TUBE":
                        {
                            if (ProcessMode == EnumProcessMode.Description)
                            {
                                Summary(string.Format("Use a cartridge from the <[InputGroupIndex],{0},{1}> and aspirate <[AspirateVolume]µL,{0},{1}> of {2} from tubes in <[AuxGroupIndex],{0},{1}> (dispense into bulk waste tube(s))",
                                    GroupNo, TaskNo, CommandBase.LiquidID));
                                Description("Aspirate " + dispVolume + " µL of " + CommandBase.LiquidID + " by dispensing into bulk waste tube(s)");
                                Description("/info/(Aspirate flowrate: " + AspirateFlowrate + " µL/sec, Pause: " + AspiratePause + " sec)");
                                Description("/info/(Dispense flowrate: " + DispenseFlowrate + " µL/sec, Pause: " + DispensePause + " sec)");
                                return;
                            }

                            #region WasteTube Details

                            // The waste tube index is saved and restored after the dispense, so
                            // moving to a next waste tube does not advance the output group's
                            // position for later steps.
                            int origTubeIndex = OutputDeckGroup.CurrentObjIndex;
                            // If the tracked volume still fits in the current waste tube, the tool
                            // reuses that tube. Otherwise it moves on to the next one.
                            if (TubeCommands.Instance.TrackVolumeInDispense(OutputDeckGroup, dispVol, true) == "Current")
                            {
                                TubeCommands.Instance.GotoCurrentObject(OutputDeckGroup);
                            }
                            else
                            {
                                TubeCommands.Instance.GotoNextObject(OutputDeckGroup, daltaRaSampler.MoveMode.Safe, false, true, false, true, true, -1);
                            }
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.Dispense, OutputDeckGroup, -1000f, DispensePos);
                            DispenseCommands.Instance.Dispense(AspirateDispenseType, OutputDeckGroup, dispVol, DispenseFlowrate, DispensePause);
                            TubeCommands.Instance.DisconnectFromObject(OutputDeckGroup);
                            if (RinseTime > 0)
                            {
                                WashCommands.Instance.Rinse(RinseTime);
                            }

                            #endregion

                            OutputDeckGroup.CurrentObjIndex = origTubeIndex;
                            break;
                        }
                    case "TO WASTE PORT":
                        {

                            if (ProcessMode == EnumProcessMode.Description)
                            {
                                Summary(string.Format("Use a cartridge from the <[InputGroupIndex],{0},{1}> and aspirate <[AspirateVolume]µL,{0},{1}> of {2} from tubes in <[AuxGroupIndex],{0},{1}> (dispense into bulk waste tube(s))",
                                    GroupNo, TaskNo, CommandBase.LiquidID));
                                Description("Aspirate " + dispVolume + " µL of " + CommandBase.LiquidID + " by dispensing into bulk waste port(s)");
                                Description("/info/(Aspirate flowrate: " + AspirateFlowrate + " µL/sec, Pause: " + AspiratePause + " sec)");
                                Description("/info/(Dispense flowrate: " + DispenseFlowrate + " µL/sec, Pause: " + DispensePause + " sec)");
                                return;
                            }

                            int origTubeIndex = OutputDeckGroup.CurrentObjIndex;
                            #region WastePort Details

                            DispenseCommands.Instance.GoToPortAndDispense(OutputDeckGroup
                                                                        , dispVol
                                                                        , varType: TaskVariables.VarTypes.SPED
                                                                        , aspDispType: TaskData.AspDispType.PortWasteDisp);

                            #endregion

                            OutputDeckGroup.CurrentObjIndex = origTubeIndex;
                            break;
                        }
                    case "TO COLLECT TUBES":
                        {
                            if (OutputDeckGroup == null)
                                throw new Exception("Please select a valid output group.");

                            if (ProcessMode == EnumProcessMode.Description)
                            {
                                Summary(string.Format("Use a cartridge from the <[InputGroupIndex],{0},{1}> and aspirate <[AspirateVolume]µL,{0},{1}> of {2} from tubes in <[AuxGroupIndex],{0},{1}> (dispense to collection tube)",
                                    GroupNo, TaskNo, CommandBase.LiquidID));
                                Description("Aspirate " + dispVolume + " µL of " + CommandBase.LiquidID + " by dispensing into a collection tube");
                                Description("/info/(Aspirate flowrate: " + AspirateFlowrate + " µL/sec, Pause: " + AspiratePause + " sec)");
                                Description("/info/(Dispense flowrate: " + DispenseFlowrate + " µL/sec, Pause: " + DispensePause + " sec)");
                                return;
                            }

                            // An installed accessory of rack class "7712" takes the
                            // mass-spectrometer interface path instead of a collection-tube
                            // dispense. That path dispenses AspirateVolume, not dispVol.
                            if (OutputDeckGroup.IsInstalledAccessory && OutputDeckGroup.RackClassID == "7712")
                            {
                                DispenseInToMSInterface();
                                return;
                            }

                            // Only the first repeat moves to a new collection tube. Later repeats
                            // dispense into the same tube. Setting AllowSetNextObject for aliquots
                            // above 0 lets the group advance past the current tube.
                            if (repeat == 1)
                            {
                                if (aliquot > 0)
                                    OutputDeckGroup.AllowSetNextObject = true;

                                TubeCommands.Instance.GotoNextObject(OutputDeckGroup);
                            }
                            else
                                TubeCommands.Instance.GotoCurrentObject(OutputDeckGroup, true);
                            //Move the tool into position to perform the dispense.
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.Dispense, OutputDeckGroup, -1000f, DispensePos);
                            GraphicStatus("Dispensing " + dispVolume + " µL of " + CommandBase.LiquidID +
                                                 " to " + OutputDeckGroup.TubeID() + "");
                            DispenseCommands.Instance.Dispense(AspirateDispenseType, OutputDeckGroup, dispVol, DispenseFlowrate, DispensePause);
                            TubeCommands.Instance.DisconnectFromObject(OutputDeckGroup);
                            
                            if (RinseTime > 0)
                            {
                                WashCommands.Instance.Rinse(RinseTime);
                            }
                            
                            break;
                        }
                    case "RECYCLE TO SOURCE":
                        {
                            // If the needle is still inserted in the source from the aspirate, the
                            // tool dispenses in place without moving.
                            if (!CommandBase.NeedleInserted)
                            {
                                TubeCommands.Instance.GotoCurrentObject(AuxDeckGroup);
                                ToolCommands.Instance.MoveToolTo(EnumToolPosition.Dispense, AuxDeckGroup
                                                               , -1000f, DispensePos);
                            }

                            DispenseCommands.Instance.Dispense(AspirateDispenseType, AuxDeckGroup, dispVol, DispenseFlowrate, DispensePause,1, true,true);
                            break;
                        }
                    case "IN RACK":
                        {
                            DispenseInRack(dispVol, aliquotVolumes);
                            break;
                        }
                    default:
                        throw new Exception("The dispense option " + DispenseOpt + " is not supported.");
                }
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("SPE PerformDispense Command failed - " + ex.Message);
                // Every failure in the switch, including the unsupported-option throw, is logged
                // and rethrown wrapped with the chosen dispense option.
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]" + string.Format("Error while trying to dispense {0}", DispenseOpt)));
            }
            finally
            {
                // This runs on success, on failure and on the early returns of Description mode,
                // so the auto-adjust flowrate never stays at the value set for this dispense.
                if (Variables.Contains(EnumVarName.SPEed_Auto_Adjust_Flowrate))
                {
                    ChangeAutoAdjustFlowrateTo(0, Name, ProcessMode);
                }
            }
        }

        private void DispenseInToMSInterface()
        {
            int Signal = 0;
            // In Run mode with an inject port configured, the pilot valve is forced closed before
            // connecting, but only when the target state is 1. State 0 is already the valve's
            // resting position.
            if (ProcessMode == EnumProcessMode.Run && SendInjectSignal > 0)
            {
                Signal = HardwareConst.ReturnIOConstant(SendInjectSignal);
                if (InjectSignalState == 1) //If not 1, then is ok since it is the default position of the pilot valve
                    daltaRaSampler.Instance.SetHardware(Signal, 0); //Closes the pilot valve
            }

            AccessoryBase.AccCommand(null
                                  , "ConnectToMSInterface"
                                  , OutputDeckGroup.RackClassID);
            
            //Set a wait until a signal is received. (wait only if is run process mode)         
            if (ProcessMode == EnumProcessMode.Run && WaitForInjectSignal > 0)
            {
                CommandBase.WaitForIOPort = WaitForInjectSignal;
                CommandBase.WaitForIOState = WaitSignalState;
                CommandBase.PauseSystem_IO(Sys_Mode.Paused, string.Empty, false);
            }

            if (ProcessMode == EnumProcessMode.Run && MinimumWaitTime > 0)
            {
                // This waits until the interface's first deck object reaches its ReadyforDispense
                // time, which the previous injection set further down.
                CommandBase.WaitUntil((wfObj)OutputDeckGroup.DeckObjects[0], TaskData.React.All);
                CommandBase.CanPauseAfterThis(Sys_Mode.Paused);
            }
            
            if (ProcessMode == EnumProcessMode.Run && SendInjectSignal > 0)
            {
                daltaRaSampler.Instance.SetHardware(Signal, InjectSignalState);
                // When the target state is 0, setting the port is not enough to close the valve,
                // so it is switched on for 2000 ms to move it.
                if (InjectSignalState == 0) //If the state is Off,  then the pilot valve has to be "kicked" to close it 
                    daltaRaSampler.Instance.TimedSwitch(Signal, 1, 2000);
            }
            
            if (ProcessMode == EnumProcessMode.Run && SignalToDispenseDelay > 0)
            {
                CommandBase.PlungerPause(SignalToDispenseDelay, true);
            }

            //Dispense the volume to MS.
            DispenseCommands.Instance.Dispense(AspirateDispenseType, null, AspirateVolume, DispenseFlowrate, DispensePause, 1, true, true);
           
            if(ProcessMode == EnumProcessMode.Run && MinimumWaitTime > 0)
            {
                //Set the time when the Ion Trap can be used.
                TimeSpan Offset = new TimeSpan(0,0,0,(int)MinimumWaitTime*60); //Add minutes to the elepase MS test
                OutputDeckGroup.CurrentDeckObj.ReadyforDispense = DateTime.Now.Add(Offset);
            }

            //Restart the footswitch sensor            
            daltaRaSampler.Instance.FootRotateEnable(true);

            //Disconnect the interface
            AccessoryBase.AccCommand(null
                                  , "DisConnectFromMSInterface"
                                  , OutputDeckGroup.RackClassID);      
        }

        /// <summary>
        /// Dispense the PreDispense Volume (Default) or the specified volume.
        /// </summary>
        /// <param name="preDispenseVolume"></param>
        /// <param name="dispenseOption"></param>
        public void DispensePreDispenseVolume(float preDispenseVolume = 0, string dispenseOption = "")
        {
            try
            {
                // A value of 0 means "use PreDispenseVolume". A value that is still zero or
                // negative after that returns without moving anything.
                if (preDispenseVolume == 0)
                    preDispenseVolume = PreDispenseVolume;

                if (preDispenseVolume <= 0)
                    return;

                float rinseInsert = 5f;
                CommandBase.taskVariables.CustomFlowrate = DispenseFlowrate;
                CommandBase.taskVariables.CustomPause = DispensePause;
                CommandBase.taskVariables.CustomNeedlePos = DispensePos;
                CommandBase.taskVariables.CustomPiercerPos = -1000;
                wfDeckGroup dispenseGroup = null;

                // The methods are tried in this order. "TO SOURCE TUBE" applies only when the aux
                // group is a tube group; if it is not, control falls through to the explicit deck
                // group, and then to the error.
                if (PreDispenseMethod == "TO SOURCE TUBE"
                    && AuxDeckGroup.IsType("TUBE", -1, true))
                {
                    CommandBase.taskVariables.CustomVolume = preDispenseVolume;
                    // When dispenseGroup stays null here, as it does for the wash station,
                    // DispenseToWasteGroup receives a null group and relies on the custom task
                    // variables set above.
                    dispenseGroup = AuxDeckGroup;
                }
                else if (PreDispenseMethod == "TO WASH STATION")
                {
                    CommandBase.taskVariables.CustomVolume = preDispenseVolume;
                    CommandBase.taskVariables.CustomPiercerPos = -1001;
                    // When the main dispense also goes to the wash station, the pre-dispense uses
                    // a rinse insert of 0 instead of 5.
                    if(dispenseOption == "TO WASH STATION")
                    {
                        rinseInsert = 0;
                    }
                }
                else if (PreDispenseMethod == "IN RACK")
                {
                    DispenseInRack(preDispenseVolume); //it assumes a Needle Tip Rinse Insert Default = 17 The tool needs to be above the cartridge group on a rack.
                    return;
                }
                else if (PreDispenseDeckGroup != null)
                {
                    if (PreDispenseDeckGroup.IsType("TUBE", -1, true))
                    {
                        dispenseGroup = PreDispenseDeckGroup;
                    }
                    else
                    {
                        throw new Exception("The deck group selected to dispense the pre-dispense volume is not compatible. Please select a different one.");
                    }
                }
                else
                {
                    throw new Exception("The pre-dispense method " + PreDispenseMethod + " is not longer supported. Please re-select it.");
                }

                DispenseCommands.Instance.DispenseToWasteGroup(dispenseGroup, preDispenseVolume, RINSE_INSERT
                                                             , TaskData.AspDispType.SPE, rinseInsert);
            }
            catch (Exception ex)
            {
                throw new Exception(ExceptionHandler.AddException(ex.Message, "Error while trying to dispense the Pre-Dispense volume."));
            }
        }

        /// <summary>
        /// Dispense the in rack.
        /// * NeedleTipRinse is not executed in this method. Use NeedleTipRinse Command if needed.
        /// </summary>        
        private void DispenseInRack(float dispenseVolume, float[] aliquotVolumes = null)
        {
            // Dispensing in rack requires the current cartridge's subtool to be engaged. Otherwise
            // it throws before any pump or drain is started.
            if (SPECartridgeGroup.DeckObjects[SPECartridgeGroup.CurrentObjIndex].SubToolStatus == SubToolStatus.Engaged)
            {
                // Only "TRAY PUMP" and "EXTERNAL DEVICE" are accepted disposal units. Any other
                // value throws before dispensing.
                if (Variables[EnumVarName.Dispose_Units].Value == "TRAY PUMP")
                {
                    daltaRaSampler.Instance.WashPump(CommandBase.ActiveTool);
                }
                else if (Variables[EnumVarName.Dispose_Units].Value == "EXTERNAL DEVICE")
                {
                    daltaRaSampler.Instance.ExternalDrainDevice_AutoShutdown(0, 5000);
                }
                else
                {
                    throw new Exception(Variables[EnumVarName.Dispose_Units].Value + " setting is not supported in the current version of the software.");
                }

                if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.LHDMPipet)
                {
                    int origInputIndex = InputDeckGroup.CurrentObjIndex;
                    int nextInputFoundIndex = TubeCommands.Instance.GetNextFoundIndex(InputDeckGroup, origInputIndex, EnumGroupType.Output, false, true);
                    int origSPECartridgeIndex = origInputIndex;
                    int aliquots = GetTotalAliquots();

                    // aliquotVolumes is indexed by the cartridge's current index. When it is not
                    // given, as by the pre-dispense caller, each cartridge uses dispenseVolume.
                    if (aliquotVolumes == null)
                    {
                        aliquotVolumes = Enumerable.Repeat(dispenseVolume, SPECartridgeGroup.DeckObjects.Count).ToArray();
                    }
                    float aspirateVolume = aliquotVolumes[SPECartridgeGroup.CurrentObjIndex];

                    GraphicStatus(string.Format("Aspirate {0} from {1} and dispense {2} µL into {3}", CommandBase.LiquidID, AuxDeckGroup.TubeID(), aspirateVolume
                                  , SPECartridgeGroup.TubeID(), SPECartridgeGroup.GroupIndex));
                    Console.WriteLine("**Disp -- Perform AspirateDispense for the PDwL");
                    // A single aliquot does a direct aspirate and dispense from the aux group into
                    // the input group. More than one aliquot dispenses repeatedly from the tip
                    // into the cartridge group. Zero aliquots does nothing.
                    if (aliquots == 1)
                    {
                        XT_Dispenser.Instance.AspirateDispense(TaskData.AspDispType.Direct, AuxDeckGroup
                                                                , InputDeckGroup, aliquotVolumes, nextInputFoundIndex
                                                                , AspirateFlowrate, AspiratePause
                                                                , DispenseFlowrate, DispensePause, false);
                    }
                    else if (aliquots > 1)
                    {
                        DispenseCommands.Instance.Dispense(TaskData.AspDispType.RepDestTip, SPECartridgeGroup, dispenseVolume
                                                         , DispenseFlowrate, DispensePause
                                                         , origSPECartridgeIndex);

                    }

                }
                else
                {
                    DispenseCommands.Instance.Dispense(AspirateDispenseType, SPECartridgeGroup
                                                    , dispenseVolume, DispenseFlowrate, DispensePause);
                }

            }
            else
            {
                throw new Exception("Error while trying to dispense in rack. The cartridge was not successfully engaged in rack.");
            }
        }

        /// <summary>
        /// Get the max amount of aliquots
        /// </summary>
        /// <returns></returns>
        public int GetTotalAliquots()
        {
            int aliquots = 1;
            // AspirateVolumes is rebuilt with one entry per ending-group object, each the
            // aspirate, pre-dispense and discard volumes added together. Example: 200 + 50 + 10
            // gives 260 µL per cartridge.
            AspirateVolumes = new float[EndingGroup.DeckObjects.Count];
            float totalAspirateVolumePerSPECartridge = AspirateVolume + PreDispenseVolume + DiscardVolume;
            AspirateVolumes = AspirateVolumes.Select(x => x + totalAspirateVolumePerSPECartridge).ToArray();
            // Only non-pipet tools check that one syringe cycle holds the per-cartridge volume.
            if(CommandBase.ActiveTool.ToolClass.ToolType != EnumToolType.LHDMPipet)
            {
                LH_Luer.Instance.SingleCycleSyringeVolumeCheck(AspirateVolumes[0]);
            }
            // This must run after AspirateVolumes is rebuilt, because it clones that array and
            // raises its first entry up to SPE_CARTRIDGE_MIN_VOL.
            float[] aspirateVolumes = GetAdjustedAspirateVolumes();

            //Prepare de Volume Calculations Data. (they instantiate from other classes with data)
            daltaRa.VolumeValidation_Base.SetVolumeValidationData(this);

            // Bulking needs all of these: the aspirate-dispense task type, a subclass that allows
            // it, no single-dispense setting, an adjusted first volume within the tool maximum,
            // and at most one cycle. Otherwise aliquots stays 1.
            if (TaskType == EnumTaskType.LHAspirateDispenseVolume
                && IsBulkAspirationAllowed() && !SingleDispense && aspirateVolumes[0] <= CommandBase.ActiveTool.ToolClass.MaxVolume 
                && Cycles <= 1)
            {
                //this requires a ValveVolume method exist for LHVolumenValidation tasks that uses the Valve to aspirate
                int nextInputFoundIndex = TubeCommands.Instance.GetNextFoundIndex(EndingGroup, EndingGroup.CurrentObjIndex, EndingGroupType, false, true);
                bool refillCheck = PrimeCommands.Instance.SyringeIsRefilling(TaskFunction, nextInputFoundIndex, DEFAULT_CYCLES);
                PrimeVolumes PrimeVols = null;

                // Prime volumes are computed only when there is an aux source group. Otherwise
                // MaxAliquots receives null.
                if (AuxDeckGroup != null)
                {
                   PrimeVols = VolumeValidation_Prime.Instance.GetPrimeVolumes(refillCheck, CommandBase.ActiveTool.ToolVolume == 0);
                }

                aliquots = TubeCommands.Instance.MaxAliquots(CommandBase.ActiveTool.ToolClass.MaxVolume, aspirateVolumes
                                                    , nextInputFoundIndex, PrimeVols, EndingGroup).aliquots;
            }  

            // The returned count comes from scanning racks for available tubes, so it can be lower
            // than the aliquots computed above.
            return TubeCommands.Instance.ScanRacksForNextTubes(EndingGroup, EndingGroupType, aliquots,
                                                                false, false, false, TaskType == EnumTaskType.LHDispenseVolumeValidation); 
        }

        /// <summary>
        /// Performs Aspirate, Prime, etc
        /// </summary>
        /// <param name="volume"></param>
        /// <param name="recycleToSource"></param>
        /// <param name="repeat"></param>
        public void PerformAspirate(float volume, bool recycleToSource, int repeat)
        {
            //Indicates whether and aspiration subtool is required.
            ManageAspirateSubtool();

            #region Move to Aspirate Position

            // Recycling to source with the needle already inserted keeps the current source tube.
            // Every other case advances to the next source tube and throws if the move fails.
            if (!recycleToSource || (recycleToSource && !CommandBase.NeedleInserted))//Recycle to source just uses the Aspirate method but differentiates by the needle already being inserted
            {
                CompletionCode cc = TubeCommands.Instance.GotoNextObject(AuxDeckGroup);

                if (cc != CompletionCode.OK)
                    throw new Exception("Error while trying to move to the next sample.");
            }

            if (!CommandBase.NeedleInserted)
                ToolCommands.Instance.MoveToolTo(EnumToolPosition.Aspirate, AuxDeckGroup, PiercerPos.Aspirate, AspiratePos);

            #endregion

            //Prime here - based on prime variables determine whether to prime or not/how much
            bool refillingSyringe = PrimeCommands.Instance.SyringeIsRefilling(TaskFunction, -1, repeat);
            // Priming happens after the tool is at the aspirate position and before the aspiration
            // itself.
            Prime(refillingSyringe, false);

            // From the second repeat on, the valve prime volume is cleared, so it is aspirated
            // only once. This also clears it for later dispenses, which add ValvePrimeVol.
            if (repeat > 1) //If during the aspirate command. there is a valve prime volume, it should be use only one time.
            {
                ValvePrimeVol = 0;
            }

            GraphicStatus("Aspirate " + volume + " µL of sample from tube " 
                        + (AuxDeckGroup.CurrentObjIndex + 1) + 
                " in Group " + AuxDeckGroup.GroupIndex);

            AspirateCommands.Instance.Aspirate(AspirateDispenseType, AuxDeckGroup, volume
                                             , 0, AspirateFlowrate, AspiratePause, additionalVol: ValvePrimeVol);
        }
        #endregion
    }
}
