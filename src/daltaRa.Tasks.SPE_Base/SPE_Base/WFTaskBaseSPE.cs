/*
 * Base class for SPE workflow tasks. It holds the per-task liquid settings (volumes, flowrates,
 * pauses, needle positions, cycles, mass-spec signal options) that derived tasks fill in,
 * registers the user-facing task variables, and shows, hides or relabels them as other selections
 * change. During processing, GetTotalAliquots and GetAdjustedAspirateVolumes work out how much
 * liquid each cartridge needs and pad it up to SPE_CARTRIDGE_MIN_VOL. MoveToReagent goes to the
 * source, and PerformDispense sends the liquid wherever DispenseOption says, running any
 * pre-dispense first. State is shared across tasks through CommandBase statics
 * (CommonSPECartridgeGroup, taskVariables custom settings) and
 * AppGlobals.lastSet_AutoAdjustFlowrate. SetSPECartridgeGroup must run before anything that reads
 * SPECartridgeGroup.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using daltaRa.Sampler;
using daltaRa.Accessories;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;
using daltaRa.Data;
using daltaRa.Database;
using System.Data.OleDb;
using static daltaRa.Common.ToolData;


namespace daltaRa.Tasks.SPE_Base
{
    /// <summary>
    /// Class which contains neccessary variables specific to SPE tasks only 
    /// All SPE specific workFlow tasks should derive from this class
    /// </summary>
    public abstract class WFTaskBaseSPE : wfTaskBase
    {
        #region Variables

        /// <summary>
        /// String variable to be set depending upon the SPE step for which the variables are being initialized 
        /// </summary>
        public string m_sourceNoun = "";
        /// <summary>
        /// Step name used as the prefix of variable labels ("&lt;step&gt; Volume", "&lt;step&gt;
        /// Cycles") and of CommandBase.LiquidID, so derived tasks must set it before calling
        /// LoadTaskGeneralVariables.
        /// </summary>
        public string SPEStep = "";
        public string m_sourceVerbPast = "";

        /// <summary>
        /// Cartridge group for this task, assigned by SetSPECartridgeGroup either from the task's
        /// own input group or from the group shared by an earlier task with the same GroupNo.
        /// EndingGroup, DispenseInRack and RinseNeedlePostTask index into it, so it must be set
        /// before they run.
        /// </summary>
        public wfDeckGroup SPECartridgeGroup;
        /// <summary>
        /// Created lazily by SetSPEmxAspirationNeedleGroup from SPECartridgeGroup and then reused;
        /// reset to null when the VVAspirateNeedle variable is ON.
        /// </summary>
        public wfDeckGroup SPEmxAspirationNeedleGroup;
        /// <summary>
        /// Selects the pre-dispense target in DispensePreDispenseVolume: "TO SOURCE TUBE", "TO WASH
        /// STATION" or "IN RACK". Any other value makes the method use PreDispenseDeckGroup, which
        /// must then be a TUBE group.
        /// </summary>
        public string PreDispenseMethod = "";
        /// <summary>
        /// Only read when PreDispenseMethod matches none of the fixed options; a null value or a
        /// non-TUBE group makes DispensePreDispenseVolume throw.
        /// </summary>
        public wfDeckGroup PreDispenseDeckGroup;

        public const float PRE_DISPENSE_VOLUME_DEFAULT = 0f;
        /// <summary>
        /// Passed as the insert argument to both DoWasteToWaste and DispenseToWasteGroup, so
        /// wash-station dispenses and pre-dispenses use the same value.
        /// </summary>
        public const float RINSE_INSERT = 17F;

        /// <summary>
        /// When true, GetTotalAliquots skips the bulk aliquot calculation and keeps maxAliquots at
        /// 1.
        /// </summary>
        public bool SingleDispense = false;

        /// <summary>
        /// Besides being the default Cycles value, GetTotalAliquots compares Cycles against it: any
        /// value above 1 turns bulk aspiration off.
        /// </summary>
        public const int DEFAULT_CYCLES = 1;   //Defines the default processing cycles on all SPE tasks
        /// <summary>
        /// Upper limit of the Cycles variable registered in LoadTaskGeneralVariables.
        /// </summary>
        public const int MAX_CYCLES = 50;       //Defines the default max processing cycles on all SPE tasks

        /// <summary>
        /// Decides which deck group EndingGroup returns. Only Input, Output and Aux are mapped.
        /// </summary>
        private EnumGroupType m_endingGroupType;
        public EnumGroupType EndingGroupType
        {
            get
            {
                return this.m_endingGroupType;
            }
            set
            {
                this.m_endingGroupType = value;
            }
        }

        /// <summary>
        /// Maps EndingGroupType to SPECartridgeGroup, OutputDeckGroup or AuxDeckGroup. Any other
        /// type throws, and so does GetTotalAliquots, which sizes its per-object volume array from
        /// this group's DeckObjects.
        /// </summary>
        public wfDeckGroup EndingGroup
        {
            get
            {
                if (this.m_endingGroupType == EnumGroupType.Input)
                {
                    return this.SPECartridgeGroup;
                }
                else if (this.m_endingGroupType == EnumGroupType.Output)
                {
                    return this.OutputDeckGroup;
                }
                else if (this.m_endingGroupType == EnumGroupType.Aux)
                {
                    return this.AuxDeckGroup;
                }
                else
                {
                    throw new Exception("Error while trying to retrieve the task Ending Group. Please Contact Tech Support.");
                }
            }
        }
            
        /// <summary>
        /// Define small volume cartridge min volume due to pre-pump priming requirements (Add 5uL of liquid on top of 12uL INTAKE due to Xtendr Teflin Tube squashing against kits O-Ring)
        /// </summary>
        public float SPE_CARTRIDGE_MIN_VOL;
        
        /// <summary>
        /// Per-cartridge aspirate volume. GetTotalAliquots adds the pre-dispense and discard
        /// volumes to it, and DispenseInToMSInterface dispenses this amount directly.
        /// </summary>
        private float m_aspirateVolume;
        public float AspirateVolume
        {
            get
            {
                return this.m_aspirateVolume;
            }
            set
            {
                this.m_aspirateVolume = value;
            }
        }

        private float m_aspirateFlowrate;
        public float AspirateFlowrate
        {
            get
            {
                return this.m_aspirateFlowrate;
            }
            set
            {
                this.m_aspirateFlowrate = value;
            }
        }

        private float m_aspiratePause;
        public float AspiratePause
        {
            get
            {
                return this.m_aspiratePause;
            }
            set
            {
                this.m_aspiratePause = value;
            }
        }

        /// <summary>
        /// Starts at -1000 until a derived task assigns a real position.
        /// </summary>
        private float m_aspiratePos = -1000;
        public float AspiratePos
        {
            get
            {
                return this.m_aspiratePos;
            }
            set
            {
                this.m_aspiratePos = value;
            }
        }

        private float m_dispenseFlowrate;
        public float DispenseFlowrate
        {
            get
            {
                return this.m_dispenseFlowrate;
            }
            set
            {
                this.m_dispenseFlowrate = value;
            }
        }

        private float m_dispensePause;
        public float DispensePause
        {
            get
            {
                return this.m_dispensePause;
            }
            set
            {
                this.m_dispensePause = value;
            }
        }

        /// <summary>
        /// Needle depth passed to MoveToolTo before every tube dispense. It is also copied into
        /// CustomNeedlePos for pre-dispenses.
        /// </summary>
        private float m_dispensePos = -1000;
        public float DispensePos
        {
            get
            {
                return this.m_dispensePos;
            }
            set
            {
                this.m_dispensePos = value;
            }
        }

        /// <summary>
        /// Rinse duration. A positive value adds a rinse after waste-tube and collect-tube
        /// dispenses; zero makes RinseNeedlePostTask return at once.
        /// </summary>
        private float m_rinseTime;
        public float RinseTime
        {
            get
            {
                return this.m_rinseTime;
            }
            set
            {
                this.m_rinseTime = value;
            }
        }

        /// <summary>
        /// When above zero, PerformDispense runs the pre-dispense first and subtracts this amount
        /// from the main dispense volume. GetTotalAliquots also adds it to the per-cartridge
        /// aspirate total.
        /// </summary>
        private float m_preDispenseVolume;
        public float PreDispenseVolume
        {
            get
            {
                return this.m_preDispenseVolume;
            }
            set
            {
                this.m_preDispenseVolume = value;
            }
        }

        /// <summary>
        /// Added to every main dispense volume in PerformDispense. For example, a 180 µL dispense
        /// with 5 µL valve prime sends 185 µL.
        /// </summary>
        private float m_valvePrimeVol;
        public float ValvePrimeVol
        {
            get
            {
                return this.m_valvePrimeVol;
            }
            set
            {
                this.m_valvePrimeVol = value;
            }
        }

        /// <summary>
        /// Extra volume taken per cartridge. GetTotalAliquots includes it in the aspirate total
        /// alongside the pre-dispense volume.
        /// </summary>
        private float m_discardVolume;
        public float DiscardVolume
        {
            get
            {
                return this.m_discardVolume;
            }
            set
            {
                this.m_discardVolume = value;
            }
        }

        /// <summary>
        /// Processing cycle count, defaulting to 1. Values above DEFAULT_CYCLES disable bulk
        /// aspiration in GetTotalAliquots.
        /// </summary>
        private int m_cycles = DEFAULT_CYCLES;
        public int Cycles
        {
            get
            {
                return this.m_cycles;
            }
            set
            {
                this.m_cycles = value;
            }
        }

        /// <summary>
        /// Dispense type passed to the DispenseCommands calls for waste-tube, collect-tube, recycle
        /// and non-XPipetteXT in-rack dispenses.
        /// </summary>
        private TaskData.AspDispType m_aspirateDispenseType;
        public TaskData.AspDispType AspirateDispenseType
        {
            get
            {
                return this.m_aspirateDispenseType;
            }
            set
            {
                this.m_aspirateDispenseType = value;
            }
        }

        /// <summary>
        /// Chosen dispense route read by PerformDispense. An empty value is treated as "TO WASH
        /// STATION".
        /// </summary>
        public string DispenseOption = string.Empty;
        /// <summary>
        /// Pipe-separated choices for the DispenseTo variable. Setting it to empty stops
        /// LoadTaskGeneralVariables from adding both the DispenseTo and DrainRackUsing variables.
        /// </summary>
        public string DispenseOptions = "TO WASH STATION|TO WASTE TUBE|IN RACK";
        /// <summary>
        /// Choices for DrainRackUsing. DispenseInRack only handles "TRAY PUMP" and "EXTERNAL
        /// DEVICE" and throws for anything else.
        /// </summary>
        public string DrainRackOptions = "TRAY PUMP";
        
        //Mass Spec Accessory
        private int m_waitForInjectSignal = 0;
        /// <summary>
        /// IO port to wait on before dispensing into the MS interface; only values above zero
        /// trigger the wait in DispenseInToMSInterface.
        /// </summary>
        public int WaitForInjectSignal
        {
            get
            {
                return this.m_waitForInjectSignal;
            }
            set
            {
                this.m_waitForInjectSignal = value;
            }
        }

        /// <summary>
        /// Level waited for on that port: 1 when the variable reads "High", otherwise 0.
        /// </summary>
        private int m_waitSignalState = 0;
        public int WaitSignalState
        {
            get
            {
                return this.m_waitSignalState;
            }
            set
            {
                this.m_waitSignalState = value;
            }
        }

        /// <summary>
        /// IO port number for the inject pulse. Its -1 default (also restored by
        /// InitMSInterfaceVariables) keeps it below the "&gt; 0" check, so no pulse is sent.
        /// </summary>
        private int m_sendInjectSignal = -1;
        public int SendInjectSignal
        {
            get
            {
                return this.m_sendInjectSignal;
            }
            set
            {
                this.m_sendInjectSignal = value;
            }
        }

        /// <summary>
        /// Level written to the inject port: 1 for "Set High", otherwise 0. It also decides whether
        /// the port is pre-set low and whether a timed switch follows.
        /// </summary>
        private int m_injectSignalState = 0;
        public int InjectSignalState
        {
            get
            {
                return this.m_injectSignalState;
            }
            set
            {
                this.m_injectSignalState = value;
            }
        }

        /// <summary>
        /// Plunger pause issued after the inject signal and before the dispense; only values above
        /// zero apply.
        /// </summary>
        private int m_signalToDispenseDelay = 0;
        public int SignalToDispenseDelay
        {
            get
            {
                return this.m_signalToDispenseDelay;
            }
            set
            {
                this.m_signalToDispenseDelay = value;
            }
        }

        /// <summary>
        /// Minimum wait in minutes. DispenseInToMSInterface multiplies it by 60 to build the ready
        /// time stored on the output object.
        /// </summary>
        private int m_minimumWaitTime = 0;

        public int MinimumWaitTime
        {
            get { return this.m_minimumWaitTime; }
            set { this.m_minimumWaitTime = value; }
        }

        #endregion Variables

        #region Abstract Methods

        /// <summary>
        /// Overridable hook with no default behaviour, intended for a derived task's own variable
        /// setup.
        /// </summary>
        public virtual void SetUpTaskSpecificVars()
        {

        }
        
        /// <summary>
        /// Default end-of-task processing, which reports Passed without doing anything.
        /// </summary>
        public virtual TaskCompletion ProcessEndOfTask(string washType = "")
        {
            return TaskCompletion.Passed;
        }

        /// <summary>
        /// Default validation, which always reports Passed.
        /// </summary>
        public virtual TaskCompletion Validate()
        {
            return TaskCompletion.Passed;
        }
        
        public virtual void ManageWashSubTool()
        {
        }

        public virtual void Wash()
        {
        }

        public virtual void ManageAspirateSubtool()
        {

        }

        /// <summary>
        /// Default false. In that case GetTotalAliquots never computes bulk aliquots and
        /// AdjustSingleAliquotVariable always hides the single-aliquot option.
        /// </summary>
        public virtual bool IsBulkAspirationAllowed()
        {
            return false;
        }

        /// <summary>
        /// Default false. MoveToReagent calls this with getPrimeStatusOnly true and zeroes the
        /// prime volume and waste when it returns false, so without an override no prime volume is
        /// reserved.
        /// </summary>
        public virtual bool Prime(bool refillingSyringe, bool getPrimeStatusOnly = false)
        {
            return false;
        }

        public virtual void ManagePreDispenseSubtool()
        {

        }

        public virtual void ManageDispenseSubtool()
        {
        }

        /// <summary>
        /// Default reports Success without changing any tube tops.
        /// </summary>
        public virtual TaskCompletion SetDeckGroupTubeTops()
        {
            return TaskCompletion.Success;
        }

        /// <summary>
        /// Hook that may adjust aspirateVolume through the ref parameter for the object at
        /// nextIndex; the default leaves it as is.
        /// </summary>
        public virtual void DetermineAspirateVolume(ref float aspirateVolume, int nextIndex)
        {

        }

        public virtual void FinalDescription()
        {
        }

        /// <summary>
        /// Default rethrows the exception, so it reaches the caller unless a derived task overrides
        /// this.
        /// </summary>
        public virtual void HandleException(System.Exception ex)
        {
            throw ex;
        }

        /// <summary>
        /// Default reports Success without moving a cartridge.
        /// </summary>
        public virtual CompletionCode ParkCartridge()
        {
            return CompletionCode.Success;
        }

        #endregion

        #region Functions

        /// <summary>
        /// Loads task generic variables that are in all SPE tasks to ensure consistency btw all defined virtual tasks
        /// </summary>
        public void LoadTaskGeneralVariables(bool addCycles = true)
        {
            // Sample volume ranges from 1 µL to the task tool's maximum volume. The decimal
            // argument is the same kind of index that LoadTaskAdvancedVariables takes as
            // taskVariableIndex: 3.0 for this entry and the Basic Settings label, 3.1 for the
            // settings under it.
            Variables.Add(new wfTaskVariable(EnumVarName.SampleVolume, EnumDataType.Single, (this.SPEStep + " Volume"), 1F, (float)CommandBase.TaskTool.ToolClass.MaxVolume, 0, "µL", 3.0M, true));
            // Tasks that do not run repeated cycles pass false, so no Processing_Cycles variable
            // exists. AdjustSingleAliquotVariable then treats the task as single-cycle.
            if(addCycles)
            {
                Variables.Add(new wfTaskVariable(EnumVarName.Processing_Cycles, EnumDataType.Int, (this.SPEStep + " Cycles"), 1, MAX_CYCLES, DEFAULT_CYCLES, "", 2.0M, true));
            }
            
            Variables.Add(new wfTaskVariable((this.SPEStep + " Parameters"), EnumDataType.Label, "Basic Settings", EnumVarName.Null, 3.0M));

            // Stored as ON or OFF. PerformDispense sends 0 to the sampler for ON and 1 for OFF
            // while dispensing.
            Variables.Add(new wfTaskVariable(EnumVarName.SpeedIndependantLiquids, EnumDataType.OnOff, "Auto Adjust Flow Rate", "ON|OFF", "ON", "", 3.1M, false));
            
            // The dispense route and drain method only make sense together, so both are added or
            // both are left out.
            if(DispenseOptions != string.Empty)
            {
                Variables.Add(new wfTaskVariable(EnumVarName.DispenseTo, EnumDataType.OnOff, "Dispense options", DispenseOptions , "TO WASH STATION", "", 3.1M, false));
                Variables.Add(new wfTaskVariable(EnumVarName.DrainRackUsing, EnumDataType.OnOff, "Drain Rack Using", DrainRackOptions, "TRAY PUMP", "", 3.1M, false));
            }
            
            // Aspirate limits and defaults come from the tool's FlowrateMinMax and TubePauseMinMax
            // entries; the dispense settings below use the matching "Two" entries.
            Variables.Add(new wfTaskVariable(EnumVarName.AspirateFlowrate, EnumDataType.Single, "Aspirate Flowrate", this.ToolVariables[EnumVarName.FlowrateMinMax].SingleLow, this.ToolVariables[EnumVarName.FlowrateMinMax].SingleHigh, this.ToolVariables[EnumVarName.FlowrateMinMax].SingleValue, "µL/sec", 3.1M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.AspiratePause, EnumDataType.Single, "Aspirate Pause", this.ToolVariables[EnumVarName.TubePauseMinMax].SingleLow, this.ToolVariables[EnumVarName.TubePauseMinMax].SingleHigh, this.ToolVariables[EnumVarName.TubePauseMinMax].SingleValue, "Sec", 3.1M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.DispenseFlowrate, EnumDataType.Single, "Dispense Flowrate", this.ToolVariables[EnumVarName.FlowrateMinMaxTwo].SingleLow, this.ToolVariables[EnumVarName.FlowrateMinMaxTwo].SingleHigh, this.ToolVariables[EnumVarName.FlowrateMinMaxTwo].SingleValue, "µL/sec", 3.1M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.DispensePause, EnumDataType.Single, "Dispense Pause", this.ToolVariables[EnumVarName.TubePauseMinMaxTwo].SingleLow, this.ToolVariables[EnumVarName.TubePauseMinMaxTwo].SingleHigh, this.ToolVariables[EnumVarName.TubePauseMinMaxTwo].SingleValue, "Sec", 3.1M, false));
            // Needle rinse time from 0 to 360 seconds, default 2. Zero means no rinse.
            Variables.Add(new wfTaskVariable(EnumVarName.SPE_TaskMode_ValveRinse, EnumDataType.Single, "Needle Rinse Time", 0F, 360F, 2, "Sec", 3.1M, false));
            
            // Shows the step's volume as the task's display value, using the SampleVolume variable
            // name as the lookup key.
            DisplayVariableLabel = (this.SPEStep + " Volume");
            DisplayVariableValue = EnumVarName.SampleVolume.ToString();

            // For example, an SPEStep of "Wash" gives a LiquidID of "Wash liquid", which appears
            // in every summary and status message below.
            CommandBase.LiquidID = this.SPEStep + " liquid";
        }

        /// <summary>
        /// Loads task advanced variables: needle aspiration/dispense positions and issue fluid aliquots.
        /// </summary>
        /// <param name="taskVariableIndex"></param>
        public void LoadTaskAdvancedVariables(decimal taskVariableIndex = 6.0M)
        {
            // All advanced entries use the given index plus 0.1, so they sort after the label
            // created here.
            Variables.Add(new wfTaskVariable("ParametersAdv", EnumDataType.Label, "Advanced Settings", EnumVarName.Null, taskVariableIndex));
            // Needle depths range from 1 to 150 mm below the cap and default to "Auto Low".
            Variables.Add(new wfTaskVariable(EnumVarName.AspirateNeedlePosition, EnumDataType.Int, "Aspirate Needle Position <AutoL>", 1, 150, "Auto Low", "mm below cap", taskVariableIndex + 0.1M, false));
            Variables.Add(new wfTaskVariable(EnumVarName.DispenseNeedlePosition, EnumDataType.Int, "Dispense Needle Position <AutoB>", 1, 150, "Auto Low", "mm below cap", taskVariableIndex + 0.1M, false));
            // Whether this option is visible is decided later by AdjustSingleAliquotVariable,
            // based on task type, bulk support and cycle count.
            Variables.Add(new wfTaskVariable(EnumVarName.OneAliquotHighPos, EnumDataType.OnOff, "Aspirate only single aliquots", "Yes|No", "No", "", taskVariableIndex + 0.1M, true));
        }

        public void LoadTaskPreDispenseVariables(decimal taskVariableIndex = 6.0M, string defaultOptions = "TO WASH STATION|TO SOURCE TUBE|IN RACK")
        {
            // Appended to the list variable's label; AdjustPreDispenseVariables later replaces the
            // label with one ending in the same character.
            string splitChar = ":";
            // The upper limit starts at the tool's full maximum volume. AdjustPreDispenseVariables
            // narrows it to the room left after the sample volume.
            Variables.Add(new wfTaskVariable(EnumVarName.PreDispenseVolume, EnumDataType.Single, "Pre-Dispense Volume", 0, (float)CommandBase.TaskTool.ToolClass.MaxVolume, 0F, "µL", taskVariableIndex + 0.2M, true));
            // The choices are the default options followed by every TUBE deck group from
            // GetDeckGroupListByObjectType. The default value "*" is also what
            // AdjustPreDispenseVariables falls back to when "TO SOURCE TUBE" is removed.
            Variables.Add(new wfTaskVariable(EnumVarName.SpeedIndependantLiquidsList, EnumDataType.StringList, "Dispense Pre-Dispense volume" + splitChar, String.Format(defaultOptions + "|{0}", CommandBase.GetDeckGroupListByObjectType("TUBE")), "*", "", taskVariableIndex + 0.3M, true));
        }

        /// <summary>
        /// Hides and/or re-labels wash variables accordingly to the task position into the task group.
        /// </summary>
        public void AdjustWashVariables()
        {
            // Errors are passed to Error instead of being thrown, so a missing wash variable
            // cannot stop the rest of the variable setup.
            try
            {
                if (Variables == null || Variables.Count == 0)
                {
                    return;
                }

                // Tasks without a tool-wash section are left untouched.
                if (Variables.Contains(EnumVarName.Tool_Sub_Wash) == true)
                {
                    bool FirstWashCheck = false;
                    bool LastWashCheck = false;

                    // An aspirate task always counts as a first wash, whatever its position. Any
                    // task that opens its group or the common-tool sequence also counts.
                    if (this.TaskType == EnumTaskType.Aspirate || IsFirstTaskInGroup == true || IsFirstCommonToolTask == true)
                    {
                        FirstWashCheck = true;
                    }

                    // Only dispense tasks can qualify for the last wash, and only when they close
                    // the group or the common-tool sequence.
                    if (this.TaskType == EnumTaskType.Dispense)
                    {
                        if (IsLastTaskInGroup == true || IsLastCommonToolTask == true)
                        {
                            LastWashCheck = true;
                        }
                    }

                    if (FirstWashCheck == true || LastWashCheck == true)
                    {
                        Variables[EnumVarName.Tool_Sub_Wash].IsHidden = false;
                        Variables[EnumVarName.Wash_Usage_ToUse].IsHidden = false;
                        
                        // "NEVER" keeps the wash section visible so the user can change the choice
                        // again, but hides every basic wash detail beneath it.
                        if (Variables[EnumVarName.Wash_Usage_ToUse].Value.ToUpper() == "NEVER")
                        {
                            Variables[EnumVarName.Tool_Sub_Wash].Label = "Tool Wash Settings" ;
                            Variables[EnumVarName.Wash_Basic_FixedWashTypeList].IsHidden = true;
                            Variables[EnumVarName.Wash_Basic_Steps].IsHidden = true;
                            Variables[EnumVarName.Wash_Basic_WashSol].IsHidden = true;
                            Variables[EnumVarName.Wash_Basic_WashVolCheck].IsHidden = true;     
                            Variables[EnumVarName.Wash_Basic_WashVol].IsHidden = true;      
                        }
                        else
                        {
                            // When a task qualifies as both first and last, the pre-aspirate label
                            // wins.
                            if (FirstWashCheck == true)
                            {
                                Variables[EnumVarName.Tool_Sub_Wash].Label = "Tool Wash Settings (Pre Aspirate)";
                            }
                            else if (LastWashCheck == true)
                            {
                                Variables[EnumVarName.Tool_Sub_Wash].Label = "Tool Wash Settings (Pre Park)";
                            }

                            Variables[EnumVarName.Wash_Basic_FixedWashTypeList].IsHidden = false;
                            // Limits the wash type list to the wash station alone.
                            Variables[EnumVarName.Wash_Basic_FixedWashTypeList].ListData = String.Format("WASH STATION");

                            Variables[EnumVarName.Wash_Basic_Steps].IsHidden = false;
                            Variables[EnumVarName.Wash_Basic_WashSol].IsHidden = false;
                            Variables[EnumVarName.Wash_Basic_WashVol].IsHidden = false;
                            Variables[EnumVarName.Wash_Basic_WashVolCheck].IsHidden = false;
                            Variables[EnumVarName.Wash_Basic_WashVol].IsHidden = false;
                        }
                    }
                    else
                    {
                        // Tasks in the middle of a sequence do not wash, so their whole wash
                        // section is hidden.
                        Variables[EnumVarName.Tool_Sub_Wash].IsHidden = true;
                    }
                }
            }
            catch (System.Exception ex)
            {
                Error(ex.Message);
            }
        }
        /// <summary>
        /// Hide or show the dispense location depends on what the user selects.
        /// </summary>
        public void AdjustDispensePositionVariable()
        {
            try
            {
                if (Variables == null || Variables.Count == 0)
                {
                    return;
                }
 
                // Maps the chosen route to the output group setting. Waste and collect tubes need
                // an output group and a dispense depth; recycling to the source needs neither.
                // Every other value, including "TO WASH STATION" and "IN RACK", sets NotActive.
                if (Variables.Contains(EnumVarName.DispenseTo.ToString()) == true)
                {
                    if (Variables[EnumVarName.DispenseTo].StringValue == "TO WASTE TUBE")
                    {
                        HasOutputGroup = EnumHasGroup.Yes;
                        // This ID is the name the output group is identified by for the waste-tube
                        // route; the collect-tube route uses a separate ID.
                        OutputGroupID = "Dispense Waste Tube";

                        if (Variables.Contains(EnumVarName.DispenseNeedlePosition) == true)
                        {
                            Variables[EnumVarName.DispenseNeedlePosition].IsHidden = false;
                        }
                    }
                    else if (Variables[EnumVarName.DispenseTo].StringValue == "TO COLLECT TUBES")
                    {
                        HasOutputGroup = EnumHasGroup.Yes;
                        OutputGroupID = "Dispense Collect Tube";

                        if (Variables.Contains(EnumVarName.DispenseNeedlePosition) == true)
                        {
                            Variables[EnumVarName.DispenseNeedlePosition].IsHidden = false;
                        }
                    }
                    else if (Variables[EnumVarName.DispenseTo].StringValue == "RECYCLE TO SOURCE")
                    {
                        HasOutputGroup = EnumHasGroup.No;

                        if (Variables.Contains(EnumVarName.DispenseNeedlePosition) == true)
                        {
                            Variables[EnumVarName.DispenseNeedlePosition].IsHidden = true;
                        }
                    }
                    else
                    {
                        HasOutputGroup = EnumHasGroup.NotActive;
                    }
                }
            }
            catch (System.Exception ex)
            {
                Error(ex.Message);
            }
        }

        /// <summary>
        /// Check if MS interface accessory is installed and changes output deck group and task variables
        /// </summary>
        public void AdjustMSInterfaceVariables()
        {
            // When the output group is an installed accessory with rack class ID "7712", that
            // accessory's variables are loaded into this task through AccCommand. In every other
            // case, including a null output group, they are removed.
            if (OutputDeckGroup != null && OutputDeckGroup.IsInstalledAccessory == true && OutputDeckGroup.RackClassID == "7712")
            {
                AccessoryBase.AccCommand(new object[] { this }, "LoadAccVariables", "7712");
            }
            else
            {
               AccessoryBase.AccCommand(new object[]{this}, "RemoveAccVariables", "7712");
            }
        }

        /// <summary>
        /// Hide or show the dispose remaining volume variable depends on what the user selects.
        /// </summary>
        public void AdjustPreDispenseVariables()
        {
            // Both pre-dispense variables must exist, since every step below reads them.
            if (Variables.Contains(EnumVarName.SpeedIndependantLiquidsList.ToString()) == false ||
                Variables.Contains(EnumVarName.PreDispenseVolume.ToString()) == false)
            {
                return;
            }

            DbTool dbTool = SysData.UofW.Tools.GetSingle(this.ToolSerialNo, false);
            if (dbTool != null)
            {
                // Caps the pre-dispense at the space left in the tool. For example, a 1000 µL tool
                // with a 300 µL sample volume gives a limit of 700 µL. If the tool lookup returns
                // nothing, the previous limit stays.
                Variables[EnumVarName.PreDispenseVolume].HighRange = (dbTool.ToolClass.MaxVolume - Variables[EnumVarName.SampleVolume].SingleValue).ToString();
            }

            // The destination list is needed when a pre-dispense is set, or when the sample is
            // below the cartridge minimum, because the extra volume padded on by
            // GetAdjustedAspirateVolumes then has to go somewhere.
            if (Variables[EnumVarName.SampleVolume].SingleValue < SPE_CARTRIDGE_MIN_VOL || Variables[EnumVarName.PreDispenseVolume].SingleValue > 0)
            {
                Variables[EnumVarName.SpeedIndependantLiquidsList].IsHidden = false;

                string label = "Dispense Pre-Dispense Volume:";
                // The label names what is being dispensed: the pre-dispense, the remainder left
                // from the minimum volume, or both. Both padded labels quote
                // SPE_CARTRIDGE_MIN_VOL.
                if (Variables[EnumVarName.SampleVolume].SingleValue < SPE_CARTRIDGE_MIN_VOL) 
                { 
                    if(Variables[EnumVarName.PreDispenseVolume].SingleValue > 0)
                    {
                        label = string.Format("Dispense Pre-Dispense and Remaining volume:{0}(min aspirate volume is {1}uL)", Environment.NewLine, SPE_CARTRIDGE_MIN_VOL);
                    }
                    else
                    {
                        label = string.Format("Dispense Remaining Volume:{0}(min aspirate volume is {1}uL)", Environment.NewLine, SPE_CARTRIDGE_MIN_VOL);
                    }
                }

                Variables[EnumVarName.SpeedIndependantLiquidsList].Label = label;
            }
            else
            {
                Variables[EnumVarName.SpeedIndependantLiquidsList].IsHidden = true;
            }

            if (AuxDeckGroup != null)
            {
                // When the aux group is a port type, "TO SOURCE TUBE" is removed from the list. A
                // selection that still pointed at it is reset to "*" so it cannot name an option
                // that no longer exists.
                if (AuxDeckGroup.IsType(SMPORT.GetAllPorts()))
                {
                    Variables[EnumVarName.SpeedIndependantLiquidsList].Data.RemoveAll(dispenseOpt => dispenseOpt == "TO SOURCE TUBE");
                    if (Variables[EnumVarName.SpeedIndependantLiquidsList].Value == "TO SOURCE TUBE")
                    {
                        Variables[EnumVarName.SpeedIndependantLiquidsList].Value = "*";
                    }
                }
                else
                {
                    // For a TUBE aux group the option is put back at the top of the list, but only
                    // if it is missing, so repeated calls do not add duplicates.
                    if (Variables[EnumVarName.SpeedIndependantLiquidsList].Data.Contains("TO SOURCE TUBE") == false &&
                        AuxDeckGroup.IsType("TUBE") == true)
                    {
                        Variables[EnumVarName.SpeedIndependantLiquidsList].Data.Insert(0, "TO SOURCE TUBE");
                    }
                }
            }
        }

        /// <summary>
        /// Function to hide/show the aspirate single aliquots from a bulk group in aux.
        /// </summary>
        public void AdjustSingleAliquotVariable()
        {
            if (Variables.Contains(EnumVarName.OneAliquotHighPos) == false)
            {
                return;
            }

            // Tasks without a Processing_Cycles variable count as single-cycle.
            bool hasMultipleCycles = Variables.Contains(EnumVarName.Processing_Cycles) && Variables[EnumVarName.Processing_Cycles].IntegerValue > 1;

            // Single aliquots only apply to a bulk-capable aspirate task that runs one cycle.
            if (TaskType == EnumTaskType.Aspirate && IsBulkAspirationAllowed() == true && hasMultipleCycles == false)
            {
                Variables[EnumVarName.OneAliquotHighPos].IsHidden = false;
            }
            else
            {
                // Forcing the value to "No" while hiding it keeps a previously chosen "Yes" from
                // taking effect unseen.
                Variables[EnumVarName.OneAliquotHighPos].IsHidden = true;
                Variables[EnumVarName.OneAliquotHighPos].Value = "No";
            }
        }

        public void InitMSInterfaceVariables()
        {
            // Restores the same defaults as the field initializers. Calling this before
            // SetUpMSInterfaceVariables keeps values from an earlier configuration from surviving
            // when an accessory variable is absent.
            m_waitForInjectSignal = 0;
            m_waitSignalState = 0;
            m_sendInjectSignal = -1;
            m_injectSignalState = 0;
            m_signalToDispenseDelay = 0;
            m_minimumWaitTime = 0;
        }

        public void SetUpMSInterfaceVariables()
        {
            // These variables are looked up by string name because the accessory loads them. Any
            // that are absent leave the current field value as it is.
            if (Variables.Contains("WaitForInjectSignal"))
            {
                m_waitForInjectSignal = Variables["WaitForInjectSignal"].IntegerValue;
            }
            if (Variables.Contains("WaitSignalState"))
            {
                // Only the exact text "High" selects level 1; any other text gives 0.
                if (Variables["WaitSignalState"].Value == "High")
                {
                    m_waitSignalState = 1;
                }
                else
                {
                    m_waitSignalState = 0;
                }
            }
            if (Variables.Contains("SendInjectSignal"))
            {
                m_sendInjectSignal = Variables["SendInjectSignal"].IntegerValue;
            }
            if (Variables.Contains("InjectSignalState"))
            {
                // Only the exact text "Set High" selects level 1; any other text gives 0.
                if (Variables["InjectSignalState"].Value == "Set High")
                {
                    m_injectSignalState = 1;
                }
                else
                {
                    m_injectSignalState = 0;
                }
            }
            if (Variables.Contains("SignalToDispenseDelay"))
            {
                m_signalToDispenseDelay = Variables["SignalToDispenseDelay"].IntegerValue;
            }
            if (Variables.Contains("MinimumWaitTime"))
            {
                m_minimumWaitTime = Variables["MinimumWaitTime"].IntegerValue;
            }
        }

        #region Group Methods.

        public void SetSPECartridgeGroup(bool skipInvalidGroupException = false)
        {
            // A task with its own input group must be an aspirate task, or a dispense task at
            // either end of the common-tool sequence. It publishes that group with its GroupNo in
            // CommandBase.CommonSPECartridgeGroup so later tasks in the same group can find it.
            // Any other dispense task with an input group throws.
            if (InputDeckGroup != null && this.InputGroupIndex > -1)
            {
                if (this.TaskType == EnumTaskType.Aspirate ||
                   (this.TaskType == EnumTaskType.Dispense && (IsFirstCommonToolTask == true || IsLastCommonToolTask == true)))
                {
                    SPECartridgeGroup = InputDeckGroup;
                    CommandBase.CommonSPECartridgeGroup = new Tuple<int, wfDeckGroup>(this.GroupNo, InputDeckGroup);
                }
                else
                {
                    throw new Exception("Unexpected task configuration.");
                }
            }
            else
            {
                // Without its own input group, a task reuses the shared cartridge group, but only
                // if it came from the same GroupNo and matches this task's InputObjectType.
                if (CommandBase.CommonSPECartridgeGroup != null && this.GroupNo == CommandBase.CommonSPECartridgeGroup.Item1 && CommandBase.CommonSPECartridgeGroup.Item2.IsType(InputObjectType))
                {
                    SPECartridgeGroup = CommandBase.CommonSPECartridgeGroup.Item2;
                }
                else
                {
                    // With skipInvalidGroupException true, SPECartridgeGroup is simply left as it
                    // was.
                    if (skipInvalidGroupException == false)
                    {
                        throw new Exception("Unexpected task configuration. Please select a valid SPE cartridge group.");
                    }
                }
            }
        }

        public void SetSPEmxAspirationNeedleGroup()
        {
           // With the VVAspirateNeedle variable ON, no needle group is used. Otherwise the group
           // is built once from SPECartridgeGroup and published to
           // LH_SPEed.ActiveSPEmxAspirationNeedleGroup on every call.
           if(Variables.Contains(EnumVarName.VVAspirateNeedle) && Variables[EnumVarName.VVAspirateNeedle].Value == "ON")
            {
                SPEmxAspirationNeedleGroup = null;
            }
            else if(SPEmxAspirationNeedleGroup == null)
            {
                SPEmxAspirationNeedleGroup = LH_SPEed.Instance.CreateSPEmxAspirationNeedleDeckGroup(SPECartridgeGroup);
                LH_SPEed.ActiveSPEmxAspirationNeedleGroup = SPEmxAspirationNeedleGroup;
            }
            else
            {
                LH_SPEed.ActiveSPEmxAspirationNeedleGroup = SPEmxAspirationNeedleGroup;
            }
        }

        public override void SetCommonGroups()
        {
            // Runs the base group setup first, then looks up the cartridge group without throwing,
            // so a task with no valid cartridge group can still finish the common setup.
            base.SetCommonGroups();
            this.SetSPECartridgeGroup(true);
        }
        #endregion. 

        #region common processing methods.

        /// <summary>
        /// return the maximum aliquots based on the debug rack objects and the initial volume on each reagent.
        /// </summary>
        /// <returns></returns>
        public int GetTotalAliquots()
        {
            // Stays 1 unless the bulk-aspiration conditions below all hold.
            int maxAliquots = 1;

            // Calculate the volumes that will be taken from each reagent tube (including the additional dispense / discard volumes)
            this.AspirateVolumes = new float[this.EndingGroup.DeckObjects.Count];

            // For example, 100 µL aspirate, 20 µL pre-dispense and 10 µL discard give 130 µL, and
            // every entry of AspirateVolumes (one per ending-group object) is set to that.
            float totalAspirateVolumePerSPECartridge = (this.m_aspirateVolume + this.m_preDispenseVolume + this.m_discardVolume);

            this.AspirateVolumes = this.AspirateVolumes.Select(x => x + totalAspirateVolumePerSPECartridge).ToArray();

            // For tools other than XPipetteXT, the first entry is checked against a single syringe
            // cycle.
            if (CommandBase.ActiveTool.ToolClass.ToolType != EnumToolType.XPipetteXT)
            {
                LH_Luer.Instance.SingleCycleSyringeVolumeCheck(AspirateVolumes[0]);
            }

            // Uses the padded copy, so the bulk check below sees at least the cartridge minimum in
            // the first entry.
            float[] aspirateVolumes = this.GetAdjustedAspirateVolumes();

            VolumeValidation_Base.SetVolumeValidationData(this);

            //In a bulk aspiration because we are aspirating for the first time everything, we have to make sure we start with the first tube
            if ((this.TaskType == EnumTaskType.Aspirate) && this.IsBulkAspirationAllowed() && !SingleDispense && aspirateVolumes[0] <= CommandBase.ActiveTool.ToolClass.MaxVolume && Cycles <= DEFAULT_CYCLES)
            {
                // Bulk counting starts from the next found object at or after the ending group's
                // current index.
                int debugStart = TubeCommands.Instance.GetNextFoundIndex(this.EndingGroup, this.EndingGroup.CurrentObjIndex, this.EndingGroupType, false, true);
                bool refillingSyringe = PrimeCommands.Instance.SyringeIsRefilling(this.TaskFunction, debugStart, DEFAULT_CYCLES);

                PrimeVolumes primeVolumes = null;
                // Prime volumes are only reserved when there is an aux source group; otherwise
                // null is passed to MaxAliquots.
                if (this.AuxDeckGroup != null)
                {
                    primeVolumes = VolumeValidation_Prime.Instance.GetPrimeVolumes(refillingSyringe, CommandBase.ActiveTool.ToolVolume == 0 ? true : false);
                }

                // Bulk aliquot count given what the tool's maximum volume holds after priming,
                // starting from debugStart.
                maxAliquots = TubeCommands.Instance.MaxAliquots((float)CommandBase.ActiveTool.ToolClass.MaxVolume, aspirateVolumes, debugStart, primeVolumes, this.EndingGroup).aliquots;
            }

            //This checks the final count and determines to use bulk (or bulk type) or allow single mode
            return TubeCommands.Instance.ScanRacksForNextTubes(this.EndingGroup, this.EndingGroupType, maxAliquots, false, false, false, this.TaskType == EnumTaskType.Dispense);
        }
        
        /// <summary>
        /// Gets adjusted aspirate volumes to meet the minimum SPE liquid requirement.
        /// </summary>
        /// <returns>Adjusted aspirate volumes</returns>
        public float[] GetAdjustedAspirateVolumes()
        {
            // Works on a clone so that AspirateVolumes keeps the unpadded values for the next
            // call.
            float[] aspirateVolumes = (float[])this.AspirateVolumes.Clone();

            float totalAspirateVolume;
            // An aspirate task takes in every entry in one pass, so their sum is compared with the
            // minimum. A dispense task only handles the first entry.
            if (this.TaskType == EnumTaskType.Aspirate)
            {
                totalAspirateVolume = aspirateVolumes.Sum();
            }
            else if (this.TaskType == EnumTaskType.Dispense)
            {
                totalAspirateVolume = aspirateVolumes[0];
            }
            else
            {
                throw new Exception("Task type not supported.");
            }   

            // Pads only the first entry. For example, with a 17 µL minimum and entries [5, 5], an
            // aspirate task totals 10, so the result is [12, 5]. A dispense task with [10] gets
            // [17]. While the minimum field is at its default 0, nothing is padded.
            if (totalAspirateVolume < SPE_CARTRIDGE_MIN_VOL)
            {
                aspirateVolumes[0] += SPE_CARTRIDGE_MIN_VOL - totalAspirateVolume;
            }

            return aspirateVolumes;
        }

        /// <summary>
        /// Go to reagent via the task, checks volume to ensure that it does not exceed the loaded tool volume
        /// Will call function to get the prime volume if required.
        /// </summary>
        /// <param name="aliquotTarget"></param>
        /// <param name="repeat"></param>
        /// <param name="refillingSyringe"></param>
        /// <returns></returns>
        public VolData MoveToReagent(int aliquotTarget, int repeat, bool refillingSyringe)
        {
            // In preview, only summary and description text is written, but the steps below still
            // run. The summary reads AuxDeckGroup.StartPos, so an aux group must be set.
            if (CommandBase.ProcessMode == EnumProcessMode.Preview)
            {
                Summary(string.Format("Wash a cartridge Aspirate {2} µL from a <[AuxID],{0},{1}> and {3} ", this.GroupNo, this.TaskNo, CommandBase.LiquidID, this.AuxDeckGroup.StartPos));
                Description(string.Format("Aspirate {0} µL of {1} from  the {2}", this.AspirateVolumes[0], CommandBase.LiquidID, this.InputGroupID));
                Description(String.Format("/info/(Aspirate flowrate: {0} µL/sec, Pause: {1} sec)", this.m_aspirateFlowrate, this.m_aspiratePause));
            }

            // The prime volumes are requested as if the tool were empty when its current
            // ToolVolume is 0.
            PrimeVolumes primeVolumes = VolumeValidation_Prime.Instance.GetPrimeVolumes(refillingSyringe, CommandBase.ActiveTool.ToolVolume == 0 ? true : false);

            // When Prime reports no priming for this pass, the prime volume and waste are both
            // zeroed so GotoReagentTube does not reserve them.
            if (Prime(refillingSyringe, true) == false)
            {
                primeVolumes.PrimeVolume = 0;
                primeVolumes.PrimeWaste = 0;
            }

            float[] aspirateVolumes = this.GetAdjustedAspirateVolumes();

            // Moves to the reagent tube in the aux group with the padded volumes, the cartridge
            // group as the target, and the repeat count.
            VolData reagentVol = TubeCommands.Instance.GotoReagentTube(this.TaskType, aliquotTarget, this.AuxDeckGroup, this.SPECartridgeGroup, aspirateVolumes, -1, primeVolumes, repeat, -1);

            // The aux current index is updated before the completion check, so even a failed move
            // leaves it on the tube that was reached.
            this.AuxDeckGroup.CurrentObjIndex = reagentVol.sourceIndex;

            if (reagentVol.completionCode != CompletionCode.Success)
            {
                throw new Exception("Error while trying to move to the source/reagent source.");
            }

            return reagentVol;
        }

        /// <summary>
        /// Perform the dispense based on which dispense option had been chosen. Possible dispense options are wash station, to waste tube, to collect tubes, recycle to source or in rack.
        /// </summary>
        /// <param name="dispVolume"></param>
        /// <param name="repeat"></param>
        /// <param name="aliquot"></param>
        public void PerformDispense(ref float dispVolume, int repeat, int aliquot, float[] aliquotVolumes = null)
        {
            // ON sends 0 and OFF sends 1 to the sampler. The finally block always restores 0
            // whether or not the dispense succeeds.
            if (Variables.Contains(EnumVarName.SpeedIndependantLiquids))
            {
                ChangeAutoAdjustFlowrateTo(Variables[EnumVarName.SpeedIndependantLiquids].Value == "ON" ? 0 : 1, this.Name, this.ProcessMode);
            }

            string option = DispenseOption;
            if (option == string.Empty)
            {
                option = "TO WASH STATION";
            }
            
            // The pre-dispense runs first and is taken out of the ref volume, so the caller also
            // sees the reduced amount. For example, 200 µL with a 20 µL pre-dispense leaves 180
            // µL.
            if(PreDispenseVolume > 0)
            {
                this.ManagePreDispenseSubtool();
                DispensePreDispenseVolume(0F, option);
                dispVolume = dispVolume - PreDispenseVolume; //Since we already dispensed the Pre-dispense volume, we substract it so we don't dispense more than initial SampleVolume.  
            }

            this.ManageDispenseSubtool();
            // Valve prime is added only to what is actually sent, not to dispVolume, which the
            // descriptions and status text report.
            float totalDispVolume = dispVolume + ValvePrimeVol;

            try
            {
                switch (option.Trim().ToUpper())
                {
                    // The wash-station route hands its volume, flowrate, pause, a needle depth of
                    // 3 and a piercer position of -1000 to DoWasteToWaste through the shared
                    // custom task variables.
                    case "TO WASH STATION":
                        CommandBase.taskVariables.CustomVolume = totalDispVolume;
                        CommandBase.taskVariables.CustomFlowrate = this.DispenseFlowrate;
                        CommandBase.taskVariables.CustomPause = this.DispensePause;
                        CommandBase.taskVariables.CustomNeedlePos = 3F;
                        CommandBase.taskVariables.CustomPiercerPos = -1000F;
                        WashCommands.Instance.DoWasteToWaste(5, RINSE_INSERT, totalDispVolume, false, TaskVariables.VarTypes.Custom);
                        break;
                    case "TO WASTE TUBE":
                        // In preview nothing moves for the waste-tube route; only text is
                        // produced.
                        if (this.ProcessMode == EnumProcessMode.Preview)
                        {
                            Summary(string.Format("Use a cartridge from the <[InputGroupIndex],{0},{1}> and aspirate <[AspirateVolume]µL,{0},{1}> of {2} from tubes in <[AuxGroupIndex],{0},{1}> (dispense into bulk waste tube(s))", this.GroupNo, this.TaskNo, CommandBase.LiquidID));
                            Description(string.Format("Aspirate {0} µL of {1} by dispensing into bulk waste tube(s)", dispVolume, CommandBase.LiquidID));
                            Description(String.Format("/info/(Aspirate flowrate: {0} µL/sec, Pause: {1} sec)", this.AspirateFlowrate, this.AspiratePause));
                            Description(String.Format("/info/(Dispense flowrate: {0} µL/sec, Pause: {1} sec)", this.DispenseFlowrate, this.DispensePause));
                        }
                        else
                        {
                            // The current index is saved and restored after the dispense, so
                            // filling waste tubes does not shift the output group's position for
                            // the next pass.
                            int currentIndex = this.OutputDeckGroup.CurrentObjIndex;

                            // The current waste tube is reused while TrackVolumeInDispense reports
                            // "Current", that is, while it can hold the volume. Otherwise the next
                            // tube is used.
                            if (TubeCommands.Instance.TrackVolumeInDispense(this.OutputDeckGroup, totalDispVolume, true) == "Current")
                            {
                                TubeCommands.Instance.GotoCurrentObject(this.OutputDeckGroup, false);
                            }
                            else
                            {
                                TubeCommands.Instance.GotoNextObject(this.OutputDeckGroup, daltaRaSampler.MoveMode.Normal, false, true, false, true, true, -1);
                            }

                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.StartDispense, this.OutputDeckGroup, -1000F, this.DispensePos);
                            DispenseCommands.Instance.Dispense(AspirateDispenseType, this.OutputDeckGroup, totalDispVolume, DispenseFlowrate, DispensePause, 1, true, true, false, 0.0F, false, true);
                            TubeCommands.Instance.DisconnectFromObject(this.OutputDeckGroup);

                            if (this.m_rinseTime > 0)
                            {
                                WashCommands.Instance.Rinse(this.m_rinseTime);
                            }

                            this.OutputDeckGroup.CurrentObjIndex = currentIndex;
                        }
                        break;
                    case "TO COLLECT TUBES":
                        // The collect-tube route needs an output group even in preview mode.
                        if (this.OutputDeckGroup == null)
                        {
                            throw new Exception("Please select a valid output group.");
                        }

                        if (this.ProcessMode == EnumProcessMode.Preview)
                        {
                            Summary(string.Format("Use a cartridge from the <[InputGroupIndex],{0},{1}> and aspirate <[AspirateVolume]µL,{0},{1}> of {2} from tubes in <[AuxGroupIndex],{0},{1}> (dispense to collection tube)", this.GroupNo, this.TaskNo, CommandBase.LiquidID));
                            Description(string.Format("Aspirate {0} µL of {1} by dispensing into a collection tube", dispVolume, CommandBase.LiquidID));
                            Description(String.Format("/info/(Aspirate flowrate: {0} µL/sec, Pause: {1} sec)", this.AspirateFlowrate, this.AspiratePause));
                            Description(String.Format("/info/(Dispense flowrate: {0} µL/sec, Pause: {1} sec)", this.DispenseFlowrate, this.DispensePause));
                        }
                        else
                        {
                            // Output to the accessory with rack class ID "7712" goes through the
                            // MS-interface sequence instead of a tube move.
                            if (this.OutputDeckGroup.IsInstalledAccessory && this.OutputDeckGroup.RackClassID == "7712")
                            {
                                DispenseInToMSInterface();
                            }
                            else
                            {
                                // Only the first repeat advances to a new collect tube; later
                                // repeats dispense into the same tube. From the second aliquot on,
                                // the group is allowed to set its next object first.
                                if (repeat == 1)
                                {
                                    if (aliquot > 0)
                                    {
                                        this.OutputDeckGroup.AllowSetNextObject = true;
                                    }

                                    TubeCommands.Instance.GotoNextObject(this.OutputDeckGroup, true, -1, false, true);
                                }
                                else
                                {
                                    TubeCommands.Instance.GotoCurrentObject(this.OutputDeckGroup, true);
                                }

                                ToolCommands.Instance.MoveToolTo(EnumToolPosition.StartDispense, this.OutputDeckGroup, -1000F, this.DispensePos);
                                this.GraphicStatus(String.Format("Dispensing {0} µL of {1} to {2}", dispVolume, CommandBase.LiquidID, this.OutputDeckGroup.TubeID()));
                                DispenseCommands.Instance.Dispense(AspirateDispenseType, this.OutputDeckGroup, totalDispVolume, DispenseFlowrate, DispensePause, 1, true, true, false, 0.0F, false, true);

                                // Releases the output tube before the optional rinse.
                                TubeCommands.Instance.DisconnectFromObject(this.OutputDeckGroup); //Release the resource

                                if (this.m_rinseTime > 0)
                                {
                                    WashCommands.Instance.Rinse(this.m_rinseTime);
                                }
                            }
                        }
                        break;
                    case "RECYCLE TO SOURCE":
                        // The tool is only moved to the aux source when the needle is not already
                        // inserted, for example when it is still in the tube it just aspirated
                        // from.
                        if (CommandBase.NeedleInserted == false)
                        {
                            TubeCommands.Instance.GotoCurrentObject(this.AuxDeckGroup);
                            ToolCommands.Instance.MoveToolTo(EnumToolPosition.StartDispense, this.AuxDeckGroup, -1000F, this.DispensePos);
                        }
                        DispenseCommands.Instance.Dispense(AspirateDispenseType, this.AuxDeckGroup, totalDispVolume, DispenseFlowrate, DispensePause, 1, true, true, false, 0.0F, false, true);
                        break;
                    case "IN RACK":
                        // The in-rack route drains the rack and transfers the full volume,
                        // including valve prime, into the engaged cartridge.
                        DispenseInRack(totalDispVolume, aliquotVolumes);
                        break;
                    default:
                        throw new Exception(String.Format("The dispense option {0} is not supported.", option));
                }
            }
            catch (Exception ex)
            {
                // The failure is logged and rethrown with the dispense option added to the
                // message; the finally block still resets auto-adjust flowrate.
                SysDebug.WriteDebugInfo("SPE PerformDispense Command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, string.Format("[COMMAND:]Error while trying to dispense {0}", option)));
            }
            finally
            {
                if (Variables.Contains(EnumVarName.SpeedIndependantLiquids))
                {
                    //Put AutoAdjust Flowrate back to Default Value (0)
                    ChangeAutoAdjustFlowrateTo(0, this.Name, this.ProcessMode);
                }
            }
        }

        private void DispenseInRack(float dispenseVolume, float[] aliquotVolumes = null)
        {
            // Dispensing in the rack requires the current cartridge to be engaged with the tool;
            // any other status throws.
            if (SPECartridgeGroup.DeckObjects[SPECartridgeGroup.CurrentObjIndex].SubToolStatus == SubToolStatus.AttachedEngaged)
            {
                // The rack is drained first, either with the tray pump or with the external device
                // using the arguments 0 and 5000.
                if(Variables[EnumVarName.DrainRackUsing].Value == "TRAY PUMP")
                {
                    daltaRaSampler.Instance.WashPump(CommandBase.ActiveTool);
                }
                else if(Variables[EnumVarName.DrainRackUsing].Value == "EXTERNAL DEVICE")
                {
                    daltaRaSampler.Instance.ExternalDrainDevice_AutoShutdown(0, 5000);
                }
                else
                {
                    throw new Exception(Variables[EnumVarName.DrainRackUsing].Value + " setting is not supported in the current version of the software.");
                }

                // XPipetteXT tools transfer from the aux source instead of dispensing from the
                // tool, so the target and source indexes are worked out from the input group.
                if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.XPipetteXT)
                {
                    int inputIndex = InputDeckGroup.CurrentObjIndex;
                    int xtIndex = TubeCommands.Instance.GetNextFoundIndex(InputDeckGroup, inputIndex, EnumGroupType.Output, false, true);
                    int spe_ptIndex = inputIndex;
                    // GetTotalAliquots decides between a direct transfer of the single aliquot and
                    // a whole-cartridge preload transfer. When aliquotVolumes is not given, each
                    // cartridge uses dispenseVolume.
                    int maxAliquots = this.GetTotalAliquots();
                    // Without per-cartridge volumes, every cartridge gets the same dispenseVolume;
                    // for example, 3 cartridges and 50 µL give [50, 50, 50].
                    if (aliquotVolumes == null)
                    {
                        aliquotVolumes = Enumerable.Repeat(dispenseVolume, SPECartridgeGroup.DeckObjects.Count).ToArray();
                    }
                    // The volume for the cartridge currently in use; it is only used in the status
                    // message.
                    float spe_PT_Vol = aliquotVolumes[SPECartridgeGroup.CurrentObjIndex];

                    GraphicStatus(String.Format("Aspirate {0} from {1} and dispense {2} µL into {3}", CommandBase.LiquidID, AuxDeckGroup.TubeID(), spe_PT_Vol, SPECartridgeGroup.TubeID() , SPECartridgeGroup.GroupIndex));

                    Console.WriteLine("**Disp -- Perform AspirateDispense for the PDwL");

                    // One aliquot uses a direct transfer of aliquotVolumes into the input group.
                    // More than one uses a whole-cartridge preload transfer of dispenseVolume. A
                    // count below 1 runs neither.
                    if (maxAliquots == 1)
                    {
                        XT_Dispenser.Instance.AspirateDispense(TaskData.AspDispType.Xtendr_DirectTransfer, AuxDeckGroup, InputDeckGroup, aliquotVolumes, xtIndex, this.AspirateFlowrate, this.AspiratePause, this.DispenseFlowrate, this.DispensePause, false);
                    }
                    else if (maxAliquots > 1)
                    {
                        DispenseCommands.Instance.Dispense(TaskData.AspDispType.Xtendr_WholeCartridgePreloadTransfer, SPECartridgeGroup, dispenseVolume, this.DispenseFlowrate, this.DispensePause, spe_ptIndex, true, true, true, 0.0F, false, true);
                    }
                }
                else
                {
                    // Other tools dispense straight into the cartridge group.
                    DispenseCommands.Instance.Dispense(AspirateDispenseType, SPECartridgeGroup, dispenseVolume, this.DispenseFlowrate, this.DispensePause, 1);
                }
            }
            else
            {
                throw new Exception("Error while trying to dispense in rack. The cartridge was not successfully engaged in rack.");
            }
        }

        public void DispensePreDispenseVolume(float preDispenseVolume = 0, string dispenseOption = "")
        {
            try
            {
                // A value of 0 means "use the task's PreDispenseVolume". For example, a call with
                // 0 and a property of 20 dispenses 20 µL. Zero or negative after that returns with
                // no action.
                if (preDispenseVolume == 0)
                {
                    preDispenseVolume = PreDispenseVolume;
                }

                if(preDispenseVolume <= 0)
                {
                    return;
                }

                // A 5 second delay is used except when both the pre-dispense and the main dispense
                // go to the wash station.
                float dispenseDelay = 5.0F;
                wfDeckGroup dispenseToGroup = null; 

                // Flowrate, pause and needle depth come from the dispense settings through the
                // shared custom task variables.
                CommandBase.taskVariables.CustomFlowrate = this.DispenseFlowrate;
                CommandBase.taskVariables.CustomPause = this.DispensePause;
                CommandBase.taskVariables.CustomNeedlePos = this.DispensePos;
                CommandBase.taskVariables.CustomPiercerPos = -1000F;

                // "TO SOURCE TUBE" only goes to the aux group when it is a TUBE group. Otherwise
                // it falls through to the PreDispenseDeckGroup branch at the end.
                if (PreDispenseMethod == "TO SOURCE TUBE" && this.AuxDeckGroup.IsType("TUBE") == true)
                {
                    CommandBase.taskVariables.CustomVolume = preDispenseVolume;
                    dispenseToGroup = AuxDeckGroup;
                }
                else if (PreDispenseMethod == "TO WASH STATION")
                {
                    CommandBase.taskVariables.CustomVolume = preDispenseVolume;
                    // For the wash station, no group is set and the piercer value -1001 is written
                    // instead of -1000.
                    CommandBase.taskVariables.CustomPiercerPos = -1001F;

                    if (dispenseOption == "TO WASH STATION")
                    {
                        dispenseDelay = 0; 
                    }
                }
                else if (PreDispenseMethod == "IN RACK")
                {
                    // The in-rack route handles the whole transfer itself, so the shared waste
                    // dispense below is skipped.
                    DispenseInRack(preDispenseVolume);
                    return;
                }
                else
                {
                    if (PreDispenseDeckGroup != null)
                    {
                        if (PreDispenseDeckGroup.IsType("TUBE"))
                        {
                            dispenseToGroup = PreDispenseDeckGroup;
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
                }

                // dispenseToGroup is the aux tube group, the chosen deck group, or null for the
                // wash station.
                DispenseCommands.Instance.DispenseToWasteGroup(dispenseToGroup, preDispenseVolume, RINSE_INSERT, TaskData.AspDispType.PreDispense, dispenseDelay);
            }
            catch (Exception ex)
            {
                // Any error, including the configuration errors above, is rethrown with a
                // pre-dispense message added.
                throw new Exception(ExceptionHandler.AddException(ex.Message, "Error while trying to dispense the Pre-Dispense volume."));
            }
        }

        public void DispenseInToMSInterface()
        {
            // User selected synchronisation with start of data collection.
            // Here we should:
            // 1.  Wait for digital low->high or high->low transition from the mass spec.
            // 2.  Send a digital signal to start data collection in the mass spec.    
            int injectSignalHardwareAddress = 0;
            // In Process mode with an inject port above zero, the port number is mapped to its
            // hardware address. When the active level is high, the port is driven low first so
            // that the later write produces a rising edge.
            if (ProcessMode == EnumProcessMode.Process && m_sendInjectSignal > 0)
            {
                injectSignalHardwareAddress = HardwareConst.ReturnIOConstant(m_sendInjectSignal);
                if (m_injectSignalState == 1) // if high
                {
                    daltaRaSampler.Instance.SetHardware(injectSignalHardwareAddress, 0);  // then force a low to high transient
                }
            }
            // Connects to the MS interface for the output rack's class ID; the matching disconnect
            // is the last step.
            AccessoryBase.AccCommand(null, "ConnectToMSInterface", this.OutputDeckGroup.RackClassID);

            // User selected synchronisation with end of data collection.
            // Here we should:
            // 1.  Wait for digital low->high or high->low transition from the mass spec.
            if (ProcessMode == EnumProcessMode.Process && m_waitForInjectSignal > 0)
            {
                // The port and level are handed to CommandBase before PauseSystem_IO, which reads
                // them to decide when to continue.
                CommandBase.WaitForIOPort = m_waitForInjectSignal;
                CommandBase.WaitForIOState = m_waitSignalState;
                CommandBase.PauseSystem_IO(Status.Sys_Mode.Ready);
            }
            
            // User selected minimum delay
            if (ProcessMode == EnumProcessMode.Process && m_minimumWaitTime > 0)
            {
                // The minimum-wait check waits on the output group's first deck object and then
                // allows a pause point.
                CommandBase.WaitUntil(this.OutputDeckGroup.DeckObjects[0], TaskData.React.Time);    // wait until the previous action has been completed within the specified time
                CommandBase.CanPauseAfterThis(Status.Sys_Mode.Ready);
            }
                    
            
            if (ProcessMode == EnumProcessMode.Process)
            {
                if (m_sendInjectSignal > 0)
                {
                    // Send a low to high pulse to the sample delivery system (mass spec) 
                    daltaRaSampler.Instance.SetHardware(injectSignalHardwareAddress, m_injectSignalState);      // send a pulse to inject sample
                    // With an active level of 0, the port is written low and then switched to 1
                    // for 2000, returning it to its resting level.
                    if (m_injectSignalState == 0)
                    {
                        daltaRaSampler.Instance.TimedSwitch(injectSignalHardwareAddress, 1, 2000);  // latched
                    }
                }
            }
                
            // If the pipettor is moving too soon after issuing the command "D=SD_Inject" then messages can be lost.
            if (ProcessMode == EnumProcessMode.Process && m_signalToDispenseDelay > 0)
            {
                // Pauses the plunger for the configured delay before the dispense begins.
                CommandBase.PlungerPause(m_signalToDispenseDelay, true);
            }

            // Dispenses AspirateVolume with no deck group, since the tool is already connected to
            // the interface.
            DispenseCommands.Instance.Dispense(AspirateDispenseType, null, AspirateVolume, DispenseFlowrate, DispensePause, 1);

            if (ProcessMode == EnumProcessMode.Process && m_minimumWaitTime > 0)
            {
                // The wait is in minutes; for example, 2 gives a 120 second span added to the
                // current time as the output object's ready time.
                TimeSpan tSpan = new TimeSpan(0, 0, 0, m_minimumWaitTime * 60);
                this.OutputDeckGroup.CurrentDeckObj.ReadyforDispense = DateTime.Now.Add(tSpan); 
            }

            // Foot rotation is enabled again before disconnecting from the interface.
            daltaRaSampler.Instance.FootRotateEnable(true);
            AccessoryBase.AccCommand(null, "DisConnectFromMSInterface", this.OutputDeckGroup.RackClassID);
        }

        /// <summary>
        /// Change the AutoAdjust Flowrate status. If the current status is same with the setTo it does not execute, not same execute command. 
        /// </summary>
        /// <param name="setTo">Value to send to the sampler (1 | 0)</param>
        /// <returns>0-Error, 1-Success, -1-notExecuted(same mode)</returns>
        public static int ChangeAutoAdjustFlowrateTo(int setTo, string taskName, EnumProcessMode processMode)
        {
            // Nothing is sent outside Process mode, so preview runs always return -1.
            if (processMode == EnumProcessMode.Process)
            {
                SamplerResponse samplerResp = null;
                // The last value sent is cached in AppGlobals, so asking for the same value again
                // sends nothing and returns -1.
                if (setTo != AppGlobals.lastSet_AutoAdjustFlowrate)
                {
                    // Sends the "z" command with the value 0 or 1.
                    samplerResp = daltaRaSampler.Instance.SendCommand_Command(String.Format("{0},{1}", "z", setTo));

                    if (samplerResp.CompletionCode != CompletionCode.Success)
                    {
                        string reason = String.Format("Could not set to {0}. Sampler returned {1}.", setTo, daltaRaSampler.Instance.GetCompletionCodeAsString(samplerResp.CompletionCode));
                        SysDebug.WriteDebugError("Task: " + taskName + "   Setting:SPEed_Auto_Adjust_Flowrate -> " + reason);
                        // On failure the cache is left unchanged, so the next call with the same
                        // value tries again.
                        return 0;
                    }
                    else
                    {
                        AppGlobals.lastSet_AutoAdjustFlowrate = setTo;
                        SysDebug.WriteDebug("Task: " + taskName + "   Setting:SPEed_Auto_Adjust_Flowrate -> Set to " + setTo.ToString() + ".");
                        return 1;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// This routine rinses the dispense needle with DI water and then back to wash station (at Needle Drying Position)
        /// </summary>
        public void RinseNeedlePostTask()
        {
            // Returns without rinsing when the tool or active subtool has no wash type, when the
            // rinse time is 0, or in preview mode.
            if (CommandBase.ActiveTool.WashType == EnumWashType.NoWash || (CommandBase.ActiveSubToolClass != null && CommandBase.ActiveSubToolClass.WashType == EnumWashType.NoWash))
            {
                return;
            }

            if (m_rinseTime == 0)
            {
                return;
            }

            if (CommandBase.ProcessMode == EnumProcessMode.Preview)
            {
                return;
            }

            try
            {
                // Only the SPEed tool type is supported; every other tool throws.
                if (CommandBase.ActiveTool.ToolClass.ToolType == EnumToolType.SPEed) //Only applies for RP tools
                {
                    // A subtool class ID of "0000" is treated as no cartridge attached, and any
                    // attached subtool other than the dispense subtool throws.
                    if (CommandBase.ActiveInfo_SubToolClassID != "0000")
                    {
                        if (CommandBase.ActiveInfo_SubToolClassID == this.SubtoolClassID_Dispense)
                        {
                            // An engaged cartridge is first moved to the engage position. A
                            // released cartridge is rinsed where it is; any other status throws.
                            SubToolStatus cartridgeStatus = SPECartridgeGroup.DeckObjects[this.SPECartridgeGroup.CurrentObjIndex].SubToolStatus;

                            if (cartridgeStatus == SubToolStatus.AttachedEngaged)
                            {
                                LH_SPEed.Instance.MoveSPEedToolTo(EnumSPEedToolPosition.EngagePosition, this.SPECartridgeGroup);
                            }
                            else if (cartridgeStatus != SubToolStatus.AttachedReleased)
                            {
                                throw new Exception("Unexpected Cartridge status against the tool. Please Contact Tech Support.");
                            }
                        }
                        else
                        {
                            throw new Exception("Unexpected subtool attached (subtool ID: " + CommandBase.ActiveInfo_SubToolClassID + "). The expected subtool ID is: " + this.SubtoolClassID_Dispense);
                        }
                    }
                    else
                    {
                        throw new Exception("No Cartridge attached to the tool.");
                    }

                    // Runs the rinse for m_rinseTime with the flag set to true.
                    LH_Syringe.Instance.RinseCommand(m_rinseTime, true);
                }
                else
                {
                    throw new Exception("Rinse Needle Post Task is not supported for the current tool: " + CommandBase.ActiveTool.Name + ".");
                }
            }
            catch (Exception ex)
            {
                // Every failure, including the configuration checks above, is rethrown with a
                // rinse message added.
                throw new Exception(ExceptionHandler.AddException(ex.Message, "Error while trying to Rinse Needle after task."));
            }
        }

        #endregion Common Processing Methods.
        #endregion
    }
}
