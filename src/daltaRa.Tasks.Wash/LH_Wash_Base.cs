/*
 * Defines the "Extra Tool Wash" task and the shared procedure class that builds its settings,
 * shows or hides them, and simulates or runs the wash. Loading calls CheckTool and
 * LoadToolVariables, then LoadTaskVariables adds the wash variables once. AdjustVariables is then
 * used whenever a setting changes. ExecuteValidation and Execute set CommandBase.LiquidID to
 * "Wash" and hand the task to a fresh LH_Wash_BaseProcedure. State passes through static
 * CommandBase members (TaskTool, WashSource, WashWaste, ActiveTool, LiquidID, taskVariables). In
 * task-processing mode only tube volumes are booked; otherwise WashCommands performs the wash and
 * the tool is marked with the wash group it last used.
 */
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using daltaRa.Database;
using static daltaRa.Database.UofW;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;

namespace daltaRa.Tasks.Wash
{
    /// <summary>
    /// Task definition whose constructor fixes its ID, group requirements and timing. All variable
    /// building, visibility logic and execution is delegated to LH_Wash_BaseProcedure.
    /// </summary>
    [wfTask()]
    public class Tool_Wash : wfTaskBase
    {
        public Tool_Wash()
        {
            TaskID = "TKD015";                                                  // Taskitems.ID
            IsVisible = true;                                                   // Taskitems.Visible
            // Execute_WAProcedure compares BaseName against the "- Pre Task" and "- Post Task"
            // names. This plain name matches neither, so this task never takes those early-exit
            // branches.
            BaseName = "Extra Tool Wash";                                       // Not used but good to inform
            SortOrder = gTaskSortOrder.EXTRATOOLWASH;                           // Used to sort TaskItems available in available TaskGroup TreeView
            EditTaskType = EnumTaskType.MultiCycle;                             // Behavior of the AddTaskEditor

            // Only metal and plastic tools are offered for this task.
            ToolType_Options = new List<ToolData.EnumToolType>() {ToolData.EnumToolType.Metal, ToolData.EnumToolType.Plastic};
            EditControl_Options = new List<TaskData.EditControl>() { TaskData.EditControl.WindowsEditor };
            HasInputGroup = EnumHasGroup.NoGroup;                               // Taskitems.SRCGroup
            HasAuxGroup = EnumHasGroup.AuxGroup;                                // Taskitems.WashGroup
            AuxGroupID = "Wash Solution";
            AuxObjectType = _STR.Cat("TUBE", "NIO_PORT", "NI_PORT");
            AuxRackFunction = "RACK";
            AuxIsType = EnumGroupIs.ReservoirStation;
            AuxAccessories = _STR.Cat("7713" /* small wash reservoir */, "7723" /* 15 mL reservoir */);

            HasOutputGroup = EnumHasGroup.OutputGroup;                          // Taskitems.DestGroup    
            OutputGroupID = "Wash Waste";
            OutputObjectType = _STR.Cat("TUBE","NIO_PORT","NO_PORT");
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.WasteStation;
            OutputAccessories = _STR.Cat("7713" /* small wash reservoir */, "7723" /* 15 mL reservoir*/);

            SecPerSample = 30;                                                  // Used for display of Estimated Time 
            WashGroup = EnumGroupType.Wash;                                     // Cinter end Wash priming
            PrimeGroup = EnumGroupType.Wash;
            InheritTool = ToolData.EnumInheritToolData.ProvideOnly;             // Passes the undamaged tool Serial# to the sucessive Task
            TaskProcedure = BaseName;
        }

        /// <summary>
        ///  Class destructor called via the Dispose() method to release allocations
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Loads the wfVariable collection of this class for access of task associated variables
        ///  Called from Main.AddTask after GetTaskItemParams() has returned the associated TaskItem data
        /// </summary>
        /// 
        public override void LoadVariables()
        {
            try
            {

                // Whether CommandBase.TaskTool is set after this call decides everything below.
                // Without a tool, no wash variables or display label are set.
                CheckTool();// checks the tool requirement
                if (CommandBase.TaskTool != null)
                {
                    // Must run before LoadTaskVariables, which reads ToolVariables VOL, ASP_PAUSE
                    // and DISP_PAUSE as defaults.
                    LoadToolVariables();

                    float toolMaxVolume = CommandBase.TaskTool.ToolClass.MaxVolume;
                    LH_Wash_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Wash", "Wash Settings");
                    DisplayVariableLabel = "Wash Volume";
                    // Stores the variable's name ("WASH_VOL") rather than a volume, so the display
                    // can look the value up.
                    DisplayVariableValue = EnumVarName.WASH_VOL.ToString();
                }
            }
            catch (DbException ex)
            {
                // Only database and wf exceptions are reported through Error here; any other
                // exception type reaches the caller.
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }

        /// <summary>
        ///  Handles the driving of the appropriate datagrid for the Task
        ///  Called from within the TaskEditor class
        /// </summary>
        public override void EditControl(object obj)
        {
            // obj must be a boxed bool; any other type makes the cast throw.
            LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj);
        }

        /// <summary>
        /// Adjusts the attributes of the wfVariables in accordance to their interdependency
        ///  Called from the WinForms datagrid DataGridControl.ControlToTable(..)
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                // Any exception from the visibility logic is reported through Error instead of
                // being rethrown.
                LH_Wash_BaseProcedure.AdjustVariables(this);
            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }
        }

        /// <summary>
        /// This task has no accessory to load.
        /// </summary>
        public override void LoadAccessory()
        {
            return;
        }

        /// <summary>
        ///  Serves no purpose -> Construct is deprecated
        /// </summary>
        public override object Construct(string type, object index)
        {
            return string.Empty;
        }

        /// <summary>
        /// Execution called from ...
        /// 
        /// The checkbox for SubFracTask is False
        /// </summary>
        public override TaskCompletion ExecuteValidation()  // called when the task is built to simulate the instructions in a LogifileIndex
        {
            // Set before the procedure runs, because validation messages format
            // CommandBase.LiquidID into their text.
            CommandBase.LiquidID = "Wash";
            // A new procedure object is made for each call rather than using Instance. Its finally
            // block calls Exit on this new object.
            LH_Wash_BaseProcedure procedure = new LH_Wash_BaseProcedure();
            return procedure.Execute_Validation(this);
        }

        /// <summary>
        /// Execution called from the Global MultiCycle.CommandLineExecute(..) - ProcessTask(..)
        /// 
        /// The checkbox for SubFracTask in the TaskParamGroup table must be set True!
        /// </summary>
        public override TaskCompletion Execute()    // called to execute the real task
        {
            // Same path as validation, but calls Execute_WAProcedure directly, so it is not
            // limited to task-processing mode and does not set Completed.
            CommandBase.LiquidID = "Wash";
            LH_Wash_BaseProcedure procedure = new LH_Wash_BaseProcedure();
            return procedure.Execute_WAProcedure(this);
        }
    }

    /// <summary>
    /// Static helpers build and adjust a task's wash variables, and instance methods validate or
    /// run the wash for any wfTaskBase passed in.
    /// </summary>
    public class LH_Wash_BaseProcedure : wfTaskBase
    {
        #region class LH_Wash_BaseProcedure
        // ----------------------- Singleton class -------------------

        private static LH_Wash_BaseProcedure m_instance;
        /// <summary>
        /// Public, so callers can create short-lived instances alongside the shared Instance.
        /// </summary>
        public LH_Wash_BaseProcedure()
        {
        }
        /// <summary>
        /// Creates the shared instance lazily under a lock on the type object. Every get also sets
        /// AppGlobals.MyActiveCommand to "WashCommands". The setter ignores the assigned value: any
        /// assignment disposes and clears the current instance, so the next get builds a new one.
        /// </summary>
        public static LH_Wash_BaseProcedure Instance
        {
            get
            {
                lock (typeof(LH_Wash_BaseProcedure))
                {
                    if (m_instance == null) m_instance = new LH_Wash_BaseProcedure();
                }
                AppGlobals.MyActiveCommand = "WashCommands";
                return m_instance;
            }
            set
            {
                lock (typeof(LH_Wash_BaseProcedure))
                {
                    if (m_instance != null)
                    {
                        m_instance.Dispose();
                        m_instance = null;
                    }
                }
            }
        }


        /// <summary>
        /// loads the task variables
        /// </summary>
        public static void LoadTaskVariables(wfTaskBase task, DbTool tool, string param, string headerText)
        {
            try
            {
                // Guards against adding duplicates: the flag is cleared at the end, so later calls
                // return at once until a caller sets it true again. If a DbException or
                // wfException stops the method before then, the flag stays true and the next call
                // adds the variables again.
                if (!task.Reloadvariables) return;

                task.BaseClass = "LH_Wash_BaseProcedure";

                // The tool's maximum volume caps the wash volume and the piercer wash volume, and
                // sets the piercer dry limit below.
                float toolMaxVolume = tool.ToolClass.MaxVolume;
                // Used only as the upper limit of DISPENSE_POS.
                float piercerMaxVolume = 150;

                // Range is 0 to the tool's maximum volume. The default is the tool's VOL variable
                // read as an integer.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_VOL, EnumDataType.Single, "Tool Wash Volume", 0f, toolMaxVolume, task.ToolVariables[EnumVarName.VOL].IntegerValue, "µL", 0.1M, false));
                task.Variables.Add(new wfTaskVariable(EnumVarName.REQ_STN, EnumDataType.Bool, "Requires Serial No. Tool", "Yes|No", "No", "", 0.1M, true));
                // AdjustVariables upper-cases this value before comparing it to "YES", so "Yes"
                // from the option list matches.
                task.Variables.Add(new wfTaskVariable(EnumVarName.USE_WASH_STN, EnumDataType.Bool, "Use the Wash Station", "Yes|No", "No", "", 0.6M, true));
                task.Variables.Add(new wfTaskVariable(EnumVarName.ASP_FROMGROUP, EnumDataType.Bool, "Aspirate from a group", "Yes|No", "No", "", 0.7M, true));
                task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_CYCLE, EnumDataType.NoOp, "Tool Wash Settings", "NONE", 3.0M));
                // Accepts 0 to 360 seconds and defaults to 5.
                task.Variables.Add(new wfTaskVariable(EnumVarName.NEEDLE_RINSE_TIME, EnumDataType.Single, "Needle Rinse Time", 0f, 360f, 5, "Sec", 3.3M, false));
                // Minimum, maximum and default all come from the "WashAspirateFlowrate" defaults
                // through task.DefaultSingle.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_ASPIRATE_FLOW, EnumDataType.Single, "Tool Wash Aspirate Flowrate", task.DefaultSingle("WashAspirateFlowrate", DefaultValue.Min), task.DefaultSingle("WashAspirateFlowrate", DefaultValue.Max), task.DefaultSingle("WashAspirateFlowrate", DefaultValue.Def), "µL/sec", 3.4M, false));
                // The default pause is taken from the tool's own aspirate pause.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_ASPIRATE_PAUSE, EnumDataType.Single, "Tool Wash Aspirate Pause", 0f, 360f, task.ToolVariables[EnumVarName.ASP_PAUSE].SingleValue, "Sec", 3.4M, false));
                task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_DISPENSE_FLOW, EnumDataType.Single, "Tool Wash Dispense Flowrate", task.DefaultSingle("WashDispenseFlowrate", DefaultValue.Min), task.DefaultSingle("WashAspirateFlowrate", DefaultValue.Max), task.DefaultSingle("WashDispenseFlowrate", DefaultValue.Def), "µL/sec", 3.4M, false));
                task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_DISPENSE_PAUSE, EnumDataType.Single, "Tool Wash Dispense Pause", 0f, 360f, task.ToolVariables[EnumVarName.DISP_PAUSE].SingleValue, "Sec", 3.4M, false));
                // The default comes from the "Default_AutoDispensePos" system setting, within 1 to
                // piercerMaxVolume. AdjustVariables hides this variable when the wash station is
                // used.
                task.Variables.Add(new wfTaskVariable(EnumVarName.DISPENSE_POS, EnumDataType.Int, "Dispense Needle Position <AutoB>", 1f, piercerMaxVolume, SysData.UofW.Settings.GetSingle("Default_AutoDispensePos").Value, "mm below cap", 3.4M, false));

                // Cycles range from 0 to 50, defaulting to the CYCLES default.
                task.Variables.Add(new wfTaskVariable(EnumVarName.WASH_CYCLES, EnumDataType.Int, "Tool Wash Cycles", 0f, 50f, task.DefaultInt(EnumVarName.CYCLES), "", 3.4M, false));

                // Additional for Piercers
                float maxPierceWash = toolMaxVolume * 3f;
                // Caps the piercer dry volume at three times the tool volume, but no more than
                // 5000. A 1000 µL tool gives 3000; a 2000 µL tool gives 6000, which is cut to
                // 5000.
                if (maxPierceWash > 5000)
                {
                    maxPierceWash = 5000;
                }
                // Piercer, pin tool and plastic tools get no piercer variables; any other type,
                // such as Metal, gets all four. AdjustVariables therefore checks
                // Contains(PIERCER_WASH) before touching them.
                switch (task.ToolType)
                {
                    case ToolData.EnumToolType.Piercer:
                    case ToolData.EnumToolType.PinTool:
                    case ToolData.EnumToolType.Plastic:
                        break;
                    default:
                        // The options are upper case, and AdjustVariables compares this value to
                        // "YES" exactly, without ToUpper.
                        task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASH, EnumDataType.Bool, "Wash piercer after tool wash", "YES|NO", "NO", "", 3.5M, true));
                        task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASHVOL, EnumDataType.Single, "Piercer wash volume", 0f, toolMaxVolume, task.DefaultSingle("PiercerWashVolume", DefaultValue.Def), "µL", 3.5M, false));
                        // An integer variable whose default is read through DefaultSingle.
                        task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_WASHCYCLE, EnumDataType.Int, "Piercer Wash Cycles", 0f, 50f, task.DefaultSingle("PiercerWashCycles", DefaultValue.Def), "", 3.5M, false));
                        task.Variables.Add(new wfTaskVariable(EnumVarName.PIERCER_DRYVOL, EnumDataType.Single, "Piercer air dry volume", 0f, maxPierceWash, task.DefaultSingle("PiercerDryVolume", DefaultValue.Def), "µL", 3.5M, false));
                        break;
                }
                // Cleared only after every variable above was added without an exception.
                task.Reloadvariables = false;
            }
            catch (DbException ex)
            {
                task.Error(ex.Message);
            }
            catch (wfException ex)
            {
                task.Error(ex.Message);
            }
        }

        /// <summary>
        /// Recomputes which groups the task needs and which variables are hidden, from the current
        /// USE_WASH_STN, ASP_FROMGROUP and PIERCER_WASH values.
        /// </summary>
        public static void AdjustVariables(wfTaskBase task)
        {
            // An empty collection, for example when loading found no tool, leaves the group flags
            // untouched.
            if (task.Variables.Count <= 0) return;
            try
            {
                // Both flags start as Undefined. With the wash station on and aspirating from a
                // group off, they stay Undefined.
                task.HasAuxGroup = EnumHasGroup.Undefined;
                task.HasOutputGroup = EnumHasGroup.Undefined;
                bool useWashStn = task.Variables[EnumVarName.USE_WASH_STN].Value.ToUpper() == "YES";
                // With the wash station on, the group choice is shown and the dispense needle
                // position is hidden.
                if (useWashStn)
                {
                    task.Variables[EnumVarName.ASP_FROMGROUP].IsHidden = false;
                    task.Variables[EnumVarName.DISPENSE_POS].IsHidden = true;
                    bool aspirateFrom = task.Variables[EnumVarName.ASP_FROMGROUP].Value.ToUpper() == "YES";
                    if (aspirateFrom)
                    {
                        // Aspirating from a group needs a source (aux) group, but waste goes to
                        // the station, so no output group is needed.
                        task.HasAuxGroup = EnumHasGroup.AuxGroup;
                        task.HasOutputGroup = EnumHasGroup.NoGroup;
                    }
                }
                else
                {
                    // Without the wash station, both groups are needed and the waste group
                    // settings are restored to the constructor's values.
                    task.HasAuxGroup = EnumHasGroup.AuxGroup;
                    task.HasOutputGroup = EnumHasGroup.OutputGroup;
                    task.OutputGroupID = "Wash Waste";
                    task.OutputRackFunction = "RACK";
                    task.OutputIsType = EnumGroupIs.WasteStation;

                    task.Variables[EnumVarName.DISPENSE_POS].IsHidden = false;
                    task.Variables[EnumVarName.ASP_FROMGROUP].IsHidden = true;
                }
                if (task.Variables.Contains(EnumVarName.PIERCER_WASH))
                {
                    ToolData.EnumToolType tooltype = task.ToolType;
                    // If no tool class is found, hasLongNeedle is false and only the plastic test
                    // can hide the piercer settings.
                    DbToolClass dbToolClass = UofWork.ToolClasses.GetSingle(task.ToolClassID);
                    bool hasLongNeedle = dbToolClass != null && dbToolClass.HasLongNeedle();
                    // For example, a Metal tool with a long needle and the wash station on hides
                    // all piercer settings. The same tool without the wash station shows the
                    // switch, and the other three follow its value.
                    if (tooltype == ToolData.EnumToolType.Plastic || (hasLongNeedle && useWashStn))
                    {
                        task.Variables[EnumVarName.PIERCER_WASH].IsHidden = true;
                        task.Variables[EnumVarName.PIERCER_WASHVOL].IsHidden = true;
                        task.Variables[EnumVarName.PIERCER_WASHCYCLE].IsHidden = true;
                        task.Variables[EnumVarName.PIERCER_DRYVOL].IsHidden = true;
                    }
                    else
                    {
                        // Only the exact string "YES" shows the piercer volume, cycles and dry
                        // volume; "Yes" would hide them.
                        if (task.Variables[EnumVarName.PIERCER_WASH].Value == "YES")
                        {
                            task.Variables[EnumVarName.PIERCER_WASHVOL].IsHidden = false;
                            task.Variables[EnumVarName.PIERCER_WASHCYCLE].IsHidden = false;
                            task.Variables[EnumVarName.PIERCER_DRYVOL].IsHidden = false;
                        }
                        else
                        {
                            task.Variables[EnumVarName.PIERCER_WASHVOL].IsHidden = true;
                            task.Variables[EnumVarName.PIERCER_WASHCYCLE].IsHidden = true;
                            task.Variables[EnumVarName.PIERCER_DRYVOL].IsHidden = true;
                        }
                        // The switch itself is shown in every case not hidden above.
                        task.Variables[EnumVarName.PIERCER_WASH].IsHidden = false;
                    }
                }
            }
            catch (Exception ex)
            {
                task.Error(ex.Message);
            }
        }

        #endregion class

        #region Methods

        /// <summary>
        /// Runs the wash procedure as a validation when the task is in task processing mode
        /// </summary>
        /// <param name="task"> The task construct</param>
        /// <returns></returns>  
        public TaskCompletion Execute_Validation(wfTaskBase task)
        {
            // Outside task-processing mode, nothing is simulated, Good is returned and Completed
            // is left unchanged.
            if (task.ProcessMode != EnumProcessMode.TASKPROC) return TaskCompletion.Good;

            // Completed is set only when the simulation returns Good.
            TaskCompletion rtnStatus = Execute_WAProcedure(task);
            if (rtnStatus == TaskCompletion.Good)
                task.Completed = true;

            return rtnStatus;
        }

        /// <summary>
        /// Both validation and the real run use this method. runAsFunction skips the inherited-tool
        /// check and end-of-task handling; a non-empty liquidId replaces CommandBase.LiquidID.
        /// </summary>
        public TaskCompletion Execute_WAProcedure(wfTaskBase task, bool runAsFunction = false, string liquidId = "")
        {
            try
            {
                // An empty liquidId keeps whatever LiquidID the caller set beforehand.
                if (liquidId != string.Empty) CommandBase.LiquidID = liquidId;

                task.CheckTool();

                // Returns before reading any variable; the finally block still calls Exit.
                if (CommandBase.TaskTool == null) return TaskCompletion.NoTool;

                bool needleStop = task.Variables.Contains(EnumVarName.NEEDLE_RINSE_TIME) && task.Variables[EnumVarName.NEEDLE_RINSE_TIME].BoolValue;
                // These reads have no Contains check, so LoadTaskVariables must have added these
                // variables. The two pauses below fall back to 0 when missing.
                float toolWashVol = task.Variables[EnumVarName.WASH_VOL].SingleValue;
                int washCyclesOn = task.Variables[EnumVarName.WASH_CYCLES].IntegerValue;
                float tAspFlow = task.Variables[EnumVarName.WASH_ASPIRATE_FLOW].SingleValue;
                float tDispFlow = task.Variables[EnumVarName.WASH_DISPENSE_FLOW].SingleValue;
                float tAspPause = task.Variables.Contains(EnumVarName.WASH_ASPIRATE_PAUSE) ? task.Variables[EnumVarName.WASH_ASPIRATE_PAUSE].SingleValue : 0;
                float tDispPause = task.Variables.Contains(EnumVarName.WASH_DISPENSE_PAUSE) ? task.Variables[EnumVarName.WASH_DISPENSE_PAUSE].SingleValue : 0;

                // Make sure new wash container is already loaded....
                task.SetWashLiquids(true);
                // DISPENSE_POS is also read without a Contains check.
                float needleHeight = task.Variables[EnumVarName.DISPENSE_POS].SingleValue;

                // Publishes this task's variables to the shared CommandBase before either branch
                // runs.
                CommandBase.taskVariables = task.LoadTaskVariables();

                #region ProcessMode.TASKPROC
                // Validation Procedure: Check for aspirate volume in wash dispenser
                if (task.ProcessMode == EnumProcessMode.TASKPROC)
                {
                    try
                    {
                        // An incompatible tool is reported through Validate, yet Good is returned
                        // so the build goes on.
                        if (!ToolType_Options.Contains(ToolType))
                        {
                            task.Validate("<point>The tool to wash is not compatible with this task\\par");
                            return TaskCompletion.Good;
                        }
                        
                        // Volumes are simulated only when a wash source group is assigned
                        // (GroupIndex above -1); otherwise the method returns Good with no
                        // bookkeeping.
                        if (CommandBase.WashSource != null && CommandBase.WashSource.GroupIndex > -1)
                        {

                            #region Validation ...

                            float needVolume = toolWashVol;
                            int tubeIndex = 0;

                            // set the tube deadvolume for the operation entry depth
                            if (toolWashVol > 0)
                            {
                                // Must run before the search below, so that the search allows for
                                // the volume the current needle cannot reach.
                                TubeCommands.Instance.SetTubeDeadVolume(CommandBase.WashSource, -1000f, -1000f, CommandBase.CurrentNeedleLength("0000", true));

                                needVolume = toolWashVol;
                                // Searches from tubeIndex for a tube holding needVolume; -1 means
                                // none has enough.
                                int nextIndex = TubeCommands.Instance.ReturnNextTubeWithVolume(CommandBase.WashSource, tubeIndex, needVolume);
                                if (nextIndex == -1)
                                {
                                    // The message shows the liquid ID, the source group's
                                    // description and its index.
                                    string strMessage = string.Format("<point>Insufficient {0} in {1} (Group {2}) to complete this task\\par", CommandBase.LiquidID, task.AuxGroupDesc, task.AuxGroupIndex);
                                    task.Validate(strMessage);
                                    // Adds a note when the first tube holds less than dead volume
                                    // plus wash volume. With 2000 µL dead volume, a 500 µL wash
                                    // and 2300 µL in the tube, 2300 < 2500, so the note shows "2.0
                                    // mL".
                                    if (CommandBase.WashSource.DeckObjects[tubeIndex].InTubeVolume < CommandBase.WashSource.TubeDeadVolume + toolWashVol)
                                    {
                                        float deadVol = CommandBase.WashSource.TubeDeadVolume; string units = "µL";
                                        // Dead volumes above 1000 µL are shown in mL, so 2500
                                        // becomes 2.5 mL.
                                        if (deadVol > 1000f) { deadVol /= 1000f; units = "mL"; }
                                        string position = "Auto Position";
                                        strMessage = string.Format(@"\Line (NOTE: Due to Aspirate Needle Position [{3}] the minimum (unreachable) volume for the {0} is approximately {1:0.0} {2})", task.AuxGroupDesc, deadVol, units, position);
                                        task.Validate(strMessage);
                                    }
                                    tubeIndex = nextIndex;
                                    // After reporting, Good is returned with no volumes changed.
                                    return TaskCompletion.Good;
                                }
                                else
                                {
                                    // Books the wash volume out of the source tube so later tasks
                                    // in the same build see less liquid.
                                    CommandBase.WashSource.DeckObjects[tubeIndex].InTubeVolume -= needVolume;

                                    #region update output (waste) tube
                                    // Waste is booked only when the wash does not go to the wash
                                    // station and an output group is assigned.
                                    if (!CommandBase.WashInWashStation && task.OutputGroupIndex > -1)
                                    {
                                        // update output tube (**automatically increments current Output station to next empty tube if full)
                                        if (CommandBase.WashWaste.CurrentObjIndex < 0)
                                            CommandBase.WashWaste.CurrentObjIndex = 0;
                                        // Only tube racks are tracked; port outputs take the waste
                                        // without any volume bookkeeping.
                                        if (CommandBase.WashWaste.CurrentRack.IsType("TUBE"))
                                        {
                                            float fillVolume = CommandBase.WashWaste.MaxFillVolume();
                                            // For example, with a 10000 µL fill limit, 9800 µL
                                            // already in the tube and a 500 µL wash, 10300 exceeds
                                            // the limit, so the next tube is used.
                                            if (CommandBase.WashWaste.DeckObjects[CommandBase.WashWaste.CurrentObjIndex].InTubeVolume + needVolume > fillVolume)
                                            {
                                                // If no further waste tube exists, this is reported
                                                // and Good is returned without booking the waste.
                                                if (TubeCommands.Instance.GotoNextObject(CommandBase.WashWaste) != CompletionCode.Good)
                                                {
                                                    task.Validate("<point>Insufficient output tubes for solvent waste volume");
                                                    return TaskCompletion.Good;
                                                }
                                            }
                                            // Adds the waste to the current tube, which may be the
                                            // one just advanced to.
                                            CommandBase.WashWaste.DeckObjects[CommandBase.WashWaste.CurrentObjIndex].InTubeVolume += needVolume;
                                        }
                                    }
                                }
                                #endregion
                            }
                            #endregion
                        }
                        return TaskCompletion.Good;
                    }
                    catch
                    {
                        // Any exception during the simulation is swallowed and reported as Good.
                        return TaskCompletion.Good;
                    }
                }
                #endregion
                else
                {
                    // Previous build process to skip wash if following wash
                    if (task.BaseName == "Extra Tool Wash - Pre Task" && CommandBase.ActiveTool.PrevUsed_Group == 1000 + task.AuxGroupIndex) return EndOfTask.ProcessEndOfTask(task, CommandBase.WashSource);
                    // The post-task wash is skipped when the tool is DIRTY and last used a wash
                    // group. The pre-task check above skips when the tool was last washed in this
                    // same group. Both rely on the marker written below.
                    if (task.BaseName == "Extra Tool Wash - Post Task" && CommandBase.ActiveTool.WashState == EnumWashState.DIRTY && CommandBase.ActiveTool.PrevUsed_Group > 1000) return EndOfTask.ProcessEndOfTask(task, CommandBase.WashSource);

                    // Only a supplier-with-consumer tool that is not run as a function is checked.
                    // If completeNext is set, breakage is returned before any wash.
                    if (!runAsFunction && task.InheritedToolInfo.InheritedToolStatus == ToolData.EnumInheritToolData.SupplierWithConsumer)
                    {
                        if (task.InheritedToolInfo.completeNext) return TaskCompletion.InheritToolBreakage;
                    }

                    // Performs the wash through the WashCommands singleton; the marker below is
                    // written only if this returns without throwing.
                    WashCommands.Instance.WashDirector(false);

                    // Marks the tool with this wash group, offset by 1000; group 3 gives 1003, so
                    // any value above 1000 means a wash group.
                    CommandBase.ActiveTool.PrevUsed_Group = 1000 + task.AuxGroupIndex;

                    // As a function, the method returns Continue without counting a completion or
                    // running end-of-task processing.
                    if (!runAsFunction)
                    {
                        WFRunTimers.AddCompleted(1);
                        return EndOfTask.ProcessEndOfTask(task, CommandBase.WashSource);
                    }
                    else
                        return TaskCompletion.Continue;
                }
            }
            catch (Exception ex)
            {
                // Abort messages are rethrown with the text unchanged. Other errors get a prefix
                // of "[TASK:]", the task name and "|".
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message, ex);
                else
                    throw new Exception(string.Format("[TASK:] {0}|{1}", task.Name, ex.Message), ex);
            }
            finally
            {
                // Runs on every exit path, including the early returns, on the procedure object
                // that ran this method.
                Exit();
            }
        }
        #endregion Methods

    }
}
