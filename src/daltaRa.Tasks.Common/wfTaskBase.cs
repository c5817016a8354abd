using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml;
using TelroLix.Helpers;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;

namespace daltaRa.Tasks.Common
{
    /// <summary>
    /// The base of every workflow task. A task knows its place in the workflow (group and task
    /// number), the deck groups it works on (input, auxiliary and output, chosen by index into
    /// the workflow's deck groups), its tool and its settings (Variables). The workflow keeps it
    /// in its XML through Load and Save, and the run calls LoadTaskVariables, Execute and
    /// SetToolInfo for each pass.
    /// </summary>
    public class wfTaskBase : Task_Interface.iTask, IDbXmlPersist, IDisposable
    {
        /// <summary>
        /// Which figure of a system setting DefaultSingle reads: its low limit, its high limit or
        /// its value.
        /// </summary>
        public enum DefaultValue
        {
            Value = 0,
            VALUE = Value,
            SingleValue = Value,
            Def = Value,
            Default = Value,
            Medium = Value,
            dvlVALUE = Value,
            UseDefaultValue = Value,

            Low,
            LowValue = Low,
            Min = Low,
            MIN = Low,
            MinValue = Low,
            dvlLOW = Low,
            UseSystemDefault = Low,

            High,
            HighValue = High,
            Max = High,
            MAX = High,
            MaxValue = High,
            dvlHIGH = High,
            UsePrevValue = High
        }

        public wfTaskBase()
        {
            Version = GetType().Assembly.GetName().Version.ToString();
        }

        #region Identity

        public string TaskID { get; set; } = string.Empty;
        public string BaseName { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
        public string Version { get; set; }
        public bool IsVisible { get; set; }
        public EnumTaskType EditTaskType { get; set; }
        public int SortOrder { get; set; }
        public string BitmapName { get; set; } = string.Empty;
        public string TaskProcedure { get; set; } = string.Empty;
        public TaskData.LHFunction TaskFunction { get; set; }
        public EnumTaskType TaskType { get; set; }
        public string BaseClass { get; set; } = string.Empty;
        public List<ToolData.EnumToolType> ToolType_Options { get; set; } = new List<ToolData.EnumToolType>();
        public List<TaskData.EditControl> EditControl_Options { get; set; } = new List<TaskData.EditControl>();
        public bool MultiVolumeMode { get; set; }
        public TaskData.ResidualVolumeMode ResidualVolumeMode { get; set; }
        public string TaskQtyValidation { get; set; } = string.Empty;
        public int SecPerSample { get; set; }
        public int WashTime { get; set; }
        public int PrimeTime { get; set; }
        public int ToolChangeTime { get; set; }
        public int TaskTime { get; set; }
        public string TaskMsg { get; set; } = string.Empty;
        public string TaskNote { get; set; } = string.Empty;
        public string Signature { get; set; } = string.Empty;
        public int TasknameIndex { get; set; }
        public bool TaskEnabled { get; set; } = true;
        public string AccessoryID { get; set; } = string.Empty;
        public bool HasChanges { get; set; }
        public ArrayList Undolist { get; set; } = new ArrayList();

        public string DisplayVariableLabel { get; set; } = string.Empty;
        public string DisplayVariableValue { get; set; } = string.Empty;
        public string DisplayVariableValue2 { get; set; } = string.Empty;
        public string DisplayVariableValue3 { get; set; } = string.Empty;

        #endregion

        #region Place in the workflow

        public int GroupNo { get; set; }
        public int TaskNo { get; set; }

        /// <summary>
        /// Index of the last task in this task's group, and of the last group in the workflow.
        /// </summary>
        public int TasksInGroup { get; set; }
        public int TaskGroupsInWf { get; set; }

        public bool IsFirstTaskInGroup { get { return TaskNo == 0; } }
        public bool IsFirstTaskInWorkflow { get { return GroupNo == 0 && TaskNo == 0; } }

        /// <summary>
        /// Faults found beside the validator's own (shown on the error list's Warnings tab).
        /// </summary>
        public List<string> ExtraErrorList = new List<string>();

        /// <summary>
        /// Takes the values of another task (its fields, shared references and all) into this one.
        /// </summary>
        public void ShallowClone(wfTaskBase source)
        {
            for (Type t = source.GetType(); t != null && t != typeof(object); t = t.BaseType)
            {
                if (!t.IsAssignableFrom(GetType())) continue;
                foreach (var field in t.GetFields(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.DeclaredOnly))
                    field.SetValue(this, field.GetValue(source));
            }
        }
        public bool IsLastTaskInGroup { get { return TaskNo >= TasksInGroup; } }
        public bool IsLastTaskInWorkflow { get { return IsLastTaskInGroup && GroupNo >= TaskGroupsInWf; } }

        /// <summary>
        /// A task in a group with other tasks runs sample by sample with them (sequential); a task
        /// alone in its group runs as a batch.
        /// </summary>
        public bool isSequentialTask { get { return TasksInGroup > 0 || TaskType == EnumTaskType.Group || TaskType == EnumTaskType.CommonSubTask; } }
        public bool isBatchTask { get { return !isSequentialTask; } }

        public EnumProcessMode ProcessMode { get { return CommandBase.ProcessMode; } }

        #endregion

        #region Deck groups

        public wfDeckGroups DeckGroups { get; set; }

        public EnumHasGroup HasInputGroup { get; set; }
        public EnumHasGroup HasAuxGroup { get; set; }
        public EnumHasGroup HasOutputGroup { get; set; }

        public int InputGroupIndex { get; set; } = -1;
        public int AuxGroupIndex { get; set; } = -1;
        public int OutputGroupIndex { get; set; } = -1;

        public string InputGroupID { get; set; } = string.Empty;
        public string AuxGroupID { get; set; } = string.Empty;
        public string OutputGroupID { get; set; } = string.Empty;
        public string InputGroupDesc { get; set; } = string.Empty;
        public string AuxGroupDesc { get; set; } = string.Empty;
        public string OutputGroupDesc { get; set; } = string.Empty;
        public string InputObjectType { get; set; } = string.Empty;
        public string AuxObjectType { get; set; } = string.Empty;
        public string OutputObjectType { get; set; } = string.Empty;
        public string InputRackFunction { get; set; } = string.Empty;
        public string AuxRackFunction { get; set; } = string.Empty;
        public string OutputRackFunction { get; set; } = string.Empty;
        public EnumGroupIs InputIsType { get; set; }
        public EnumGroupIs AuxIsType { get; set; }
        public EnumGroupIs OutputIsType { get; set; }
        public string InputAccessories { get; set; } = string.Empty;
        public string AuxAccessories { get; set; } = string.Empty;
        public string OutputAccessories { get; set; } = string.Empty;
        public string AuxLiquidType { get; set; } = string.Empty;
        public string InputValidation { get; set; } = string.Empty;
        public string AuxValidation { get; set; } = string.Empty;
        public string OutputValidation { get; set; } = string.Empty;

        public bool InGroupCanSkip { get; set; }
        public bool OutGroupCanSkip { get; set; }
        public EnumGroupType GroupSkipped { get; set; }
        public bool ForcedPreScanOutput { get; set; }
        public bool SingleSource { get; set; }

        /// <summary>
        /// Where the task washes and primes its tool from.
        /// </summary>
        public EnumGroupType WashGroup { get; set; }
        public EnumGroupType PrimeGroup { get; set; }
        public EnumGroupType CommonGroup { get; set; }

        public wfDeckGroup InputDeckGroup { get { return DeckGroupAt(InputGroupIndex); } }
        public wfDeckGroup AuxDeckGroup { get { return DeckGroupAt(AuxGroupIndex); } }
        public wfDeckGroup OutputDeckGroup { get { return DeckGroupAt(OutputGroupIndex); } }

        /// <summary>
        /// The workflow deck group at index, or null for an index that selects none (-1 and below).
        /// </summary>
        private wfDeckGroup DeckGroupAt(int index)
        {
            if (DeckGroups == null || index < 0 || index >= DeckGroups.Count)
                return null;
            return DeckGroups[index];
        }

        // Source and target of a liquid transfer, set by SetSourceAndTarget.
        public wfDeckGroup AdditionSource { get; set; }
        public int AdditionSourceIndex { get; set; } = -1;
        public EnumGroupType AdditionSourceType { get; set; }
        public string AdditionSourceID { get; set; } = string.Empty;
        public string AdditionSourceDesc { get; set; } = string.Empty;
        public wfDeckGroup OutputTarget { get; set; }
        public int OutputTargetIndex { get; set; } = -1;
        public EnumGroupType OutputTargetType { get; set; }
        public string OutputTargetID { get; set; } = string.Empty;
        public string OutputTargetDesc { get; set; } = string.Empty;

        private static bool IsAuxRole(EnumGroupType t)
        {
            return t == EnumGroupType.Aux || t == EnumGroupType.Auxillary || t == EnumGroupType.Auxiliary || t == EnumGroupType.AUXILIARY
                || t == EnumGroupType.AuxGroup || t == EnumGroupType.AuxDeckGroup || t == EnumGroupType.wfGroupAux || t == EnumGroupType.IsAux
                || t == EnumGroupType.Source_Aux || t == EnumGroupType.Aux_Cont;
        }

        private static bool IsInputRole(EnumGroupType t)
        {
            return t == EnumGroupType.Input || t == EnumGroupType.INPUT || t == EnumGroupType.InputGroup || t == EnumGroupType.LH_INPUT
                || t == EnumGroupType.wfGroupIn || t == EnumGroupType.IsInput || t == EnumGroupType.In_Cont || t == EnumGroupType.InputTubeType;
        }

        private static bool IsOutputRole(EnumGroupType t)
        {
            return t == EnumGroupType.Output || t == EnumGroupType.OUTPUT || t == EnumGroupType.OutputGroup || t == EnumGroupType.OutputDeckGroup
                || t == EnumGroupType.LH_OUTPUT || t == EnumGroupType.OUTPUTA_LIQUID_TYPE || t == EnumGroupType.wfGroupOut || t == EnumGroupType.IsOutput
                || t == EnumGroupType.Out_Cont || t == EnumGroupType.OutputTubeType || t == EnumGroupType.Destination || t == EnumGroupType.DESTINATION
                || t == EnumGroupType.DISPENSE || t == EnumGroupType.FillerGroup || t == EnumGroupType.OutputTargetGroup || t == EnumGroupType.SPE_Output;
        }

        private static bool IsSourceRole(EnumGroupType t)
        {
            return t == EnumGroupType.INPUT_LIQUID_TYPE || t == EnumGroupType.SOURCE || t == EnumGroupType.Source || t == EnumGroupType.Sources
                || t == EnumGroupType.ADDITION_SOURCE || t == EnumGroupType.AdditionSourceGroup || t == EnumGroupType.ReagentType || t == EnumGroupType.Reagent;
        }

        /// <summary>
        /// The index of the task's group with that role: auxiliary, input (the auxiliary group
        /// when the task has no input group), output, or for a liquid source the auxiliary group
        /// and else the input group. -1 when the task has no such group.
        /// </summary>
        private int GroupIndexOf(EnumGroupType t)
        {
            if (IsAuxRole(t))
                return AuxGroupIndex;
            if (IsInputRole(t))
                return InputGroupIndex > -1 ? InputGroupIndex : AuxGroupIndex;
            if (IsOutputRole(t))
                return OutputGroupIndex;
            if (IsSourceRole(t))
                return AuxGroupIndex > -1 ? AuxGroupIndex : InputGroupIndex;
            return -1;
        }

        /// <summary>
        /// Sets AdditionSource and OutputTarget, with their indexes, roles, names and
        /// descriptions, to the task's groups of the given roles.
        /// </summary>
        public void SetSourceAndTarget(EnumGroupType source, EnumGroupType target)
        {
            AdditionSourceIndex = GroupIndexOf(source);
            AdditionSource = DeckGroupAt(AdditionSourceIndex);
            AdditionSourceType = RoleOf(AdditionSourceIndex);
            AdditionSourceID = GroupIDOf(AdditionSourceIndex);
            AdditionSourceDesc = GroupDescOf(AdditionSourceIndex);

            OutputTargetIndex = GroupIndexOf(target);
            OutputTarget = DeckGroupAt(OutputTargetIndex);
            OutputTargetType = RoleOf(OutputTargetIndex);
            OutputTargetID = GroupIDOf(OutputTargetIndex);
            OutputTargetDesc = GroupDescOf(OutputTargetIndex);
        }

        private EnumGroupType RoleOf(int index)
        {
            if (index < 0) return EnumGroupType.None;
            if (index == AuxGroupIndex) return EnumGroupType.Auxillary;
            if (index == InputGroupIndex) return EnumGroupType.Input;
            return EnumGroupType.Output;
        }

        private string GroupIDOf(int index)
        {
            if (index < 0) return string.Empty;
            if (index == AuxGroupIndex) return AuxGroupID;
            if (index == InputGroupIndex) return InputGroupID;
            return OutputGroupID;
        }

        private string GroupDescOf(int index)
        {
            if (index < 0) return string.Empty;
            if (index == AuxGroupIndex) return AuxGroupDesc;
            if (index == InputGroupIndex) return InputGroupDesc;
            return OutputGroupDesc;
        }

        /// <summary>
        /// The index of the task's group with that role, or -1 when the task has none or the
        /// editor marked that group as skipped.
        /// </summary>
        public int UnSkippedGroupIndex(EnumGroupType groupType)
        {
            return UnSkippedGroupIndex(GroupIndexOf(groupType));
        }

        public int UnSkippedGroupIndex(int groupIndex)
        {
            if (groupIndex < 0)
                return -1;
            if (GroupSkipped == EnumGroupType.wfGroupIn && groupIndex == InputGroupIndex)
                return -1;
            if (GroupSkipped == EnumGroupType.wfGroupOut && groupIndex == OutputGroupIndex)
                return -1;
            if (GroupSkipped == EnumGroupType.wfGroupAux && groupIndex == AuxGroupIndex)
                return -1;
            return groupIndex;
        }

        public bool IsOutputSkipped { get { return OutputGroupIndex > -1 && UnSkippedGroupIndex(OutputGroupIndex) < 0; } }

        /// <summary>
        /// The group of the task that plays this part. INPUT_GROUP is the group the task takes
        /// liquid from, OUTPUT_GROUP the group it gives liquid to.
        /// </summary>
        public wfDeckGroup DeckGroupIsType(EnumGroupIs groupIs)
        {
            if (groupIs == EnumGroupIs.INPUT_GROUP)
                return InputDeckGroup ?? AuxDeckGroup;
            if (groupIs == EnumGroupIs.OUTPUT_GROUP)
                return OutputDeckGroup;
            if (InputIsType == groupIs && InputDeckGroup != null) return InputDeckGroup;
            if (AuxIsType == groupIs && AuxDeckGroup != null) return AuxDeckGroup;
            if (OutputIsType == groupIs && OutputDeckGroup != null) return OutputDeckGroup;
            return null;
        }

        /// <summary>
        /// The group whose count validation goes by when tasks share a tool: the common group
        /// already set for the run, or else this task's own group of that role.
        /// </summary>
        public wfDeckGroup GetCommonValidationGroup(EnumGroupType groupType)
        {
            if (IsOutputRole(groupType))
                return CommandBase.CommonOutputGroup ?? OutputDeckGroup;
            if (IsAuxRole(groupType))
                return CommandBase.CommonAuxGroup ?? AuxDeckGroup;
            return CommandBase.CommonInputGroup ?? InputDeckGroup ?? AuxDeckGroup;
        }

        /// <summary>
        /// Tasks that share a tool share their groups: the first one sets them for the others,
        /// and a task with its own tool clears them.
        /// </summary>
        public virtual void SetCommonGroups()
        {
            if (IsCommonToolTask)
            {
                if (IsFirstCommonToolTask || CommandBase.CommonInputGroup == null)
                {
                    CommandBase.CommonInputGroup = InputDeckGroup;
                    CommandBase.CommonAuxGroup = AuxDeckGroup;
                    CommandBase.CommonOutputGroup = OutputDeckGroup;
                }
            }
            else
            {
                CommandBase.CommonInputGroup = null;
                CommandBase.CommonAuxGroup = null;
                CommandBase.CommonOutputGroup = null;
            }
        }

        /// <summary>
        /// The deck group chosen in a deck-group setting of the task. Such a value reads
        /// "name:index:..." (see wfDeckGroup.ToShortString); any other value, such as
        /// "WASTE STATION", selects no group.
        /// </summary>
        public wfDeckGroup GetTaskDeckGroup(string variableName)
        {
            if (!Variables.Contains(variableName))
                return null;
            return DeckGroupFromValue(Variables[variableName].Value);
        }

        public wfDeckGroup GetTaskDeckGroup(EnumVarName variableName)
        {
            return GetTaskDeckGroup(variableName.ToString());
        }

        private wfDeckGroup DeckGroupFromValue(string value)
        {
            if (string.IsNullOrEmpty(value) || !value.Contains(":"))
                return null;
            int index;
            if (!int.TryParse(value.Split(':')[1], out index))
                return null;
            return DeckGroupAt(index);
        }

        /// <summary>
        /// The group that residual liquid is discarded to before mixing: the one chosen in the
        /// task's discard setting, or else the wash waste.
        /// </summary>
        public wfDeckGroup ReturnDiscardResidualVolGroup()
        {
            wfDeckGroup group = DeckGroupFromValue(CommandBase.DiscardResidualVolume());
            return group ?? CommandBase.WashWaste;
        }

        /// <summary>
        /// True when the group has no sample left for the task; the caller then ends the task.
        /// </summary>
        public bool SkipTaskForMissingSamples(wfDeckGroup sampleGroup, EnumGroupType groupType)
        {
            if (sampleGroup == null)
                return true;
            return sampleGroup.RemainingObjToProcess(sampleGroup.CurrentObjIndex + 1) == 0;
        }

        /// <summary>
        /// Before the next pass: SAMPLES_FOUND when the sample group has a sample left and, when
        /// asked, the output group has a tube for it; NO_SAMPLES_REMAIN when the samples are done;
        /// OutputDepleted when no output tube is left.
        /// </summary>
        public TaskCompletion ScanForNextSampleOutputTubes(wfDeckGroup sampleGroup, bool scanOutputTubes = true)
        {
            if (SkipTaskForMissingSamples(sampleGroup, EnumGroupType.Input))
                return TaskCompletion.NO_SAMPLES_REMAIN;
            if (scanOutputTubes && OutputDeckGroup != null)
            {
                if (TubeCommands.Instance.ScanRacksForNextTubes(OutputDeckGroup, EnumGroupType.Output, 1) < 1)
                    return TaskCompletion.OutputDepleted;
            }
            return TaskCompletion.SAMPLES_FOUND;
        }

        /// <summary>
        /// Whether the task still has work: a task that reported itself completed has none, a task
        /// without deck groups runs once, otherwise its output group (its input group when that is
        /// shared for filter loading) must have objects left.
        /// </summary>
        public bool RemainingObjInTask(bool isSharedFilterLoad)
        {
            if (Completed)
                return false;
            wfDeckGroup group = isSharedFilterLoad ? InputDeckGroup : (OutputDeckGroup ?? AuxDeckGroup ?? InputDeckGroup);
            if (group == null)
                return true;
            return group.CurrentObjIndex < 0 || !group.IsAtEndObj(true, group.CurrentObjIndex);
        }

        /// <summary>
        /// A filter-loading task in a group of tasks shares its input (filter) group with the
        /// auxiliary sample group; isSharedFilterLoad tells the run to count by the filters.
        /// </summary>
        public void UpdateSharedFilterGroup(EnumTaskType groupTaskType, wfDeckGroup inputGroup, wfDeckGroup auxGroup, ref bool isSharedFilterLoad)
        {
            isSharedFilterLoad = groupTaskType == EnumTaskType.Group && inputGroup != null && auxGroup != null
                && inputGroup.IsType("FILTER", -1, false);
        }

        /// <summary>
        /// Before a run: whether the object heights of the task's groups are known. Demo runs and
        /// runs with the height scan switched off keep the stored heights.
        /// </summary>
        public bool ResetObjectHeightsIfRequired()
        {
            if (Mode.IsDemo || !SysData.UofW.Settings.GetBool("EnableGetTubeHeights", false))
                return true;
            foreach (wfDeckGroup group in new[] { InputDeckGroup, AuxDeckGroup, OutputDeckGroup })
            {
                if (group != null && !TubeCommands.Instance.SetTubeTop(group))
                    return false;
            }
            return true;
        }

        #endregion

        #region Settings

        /// <summary>
        /// Field forms of Variables and ToolVariables, for passing by reference (see
        /// CloneTaskVariables).
        /// </summary>
        public wfTaskVariables VariablesRef = new wfTaskVariables();
        public wfTaskVariables ToolVariablesRef = new wfTaskVariables();

        public wfTaskVariables Variables
        {
            get { return VariablesRef; }
            set { VariablesRef = value; }
        }

        public wfTaskVariables ToolVariables
        {
            get { return ToolVariablesRef; }
            set { ToolVariablesRef = value; }
        }

        /// <summary>
        /// Set when the task must build its settings again (see LoadVariables).
        /// </summary>
        public bool Reloadvariables { get; set; } = true;
        public bool ReloadAccessories { get; set; }
        public bool VarValuesSet { get; set; }

        public bool isAirGapCompatible
        {
            get { return CommandBase.TaskTool != null && CommandBase.TaskTool.ToolClass.ToolType != ToolData.EnumToolType.XT_Dispenser; }
        }

        /// <summary>
        /// The named system setting read as a number: its value, or with which its low or high
        /// limit.
        /// </summary>
        public float DefaultSingle(string settingID, DefaultValue which = DefaultValue.Value)
        {
            DbSetting setting = SysData.UofW.Settings.GetSingle(settingID);
            string text;
            switch (which)
            {
                case DefaultValue.Low: text = setting.Low; break;
                case DefaultValue.High: text = setting.High; break;
                default: text = setting.Value; break;
            }
            float result;
            float.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out result);
            return result;
        }

        public float DefaultSingle(EnumVarName settingID, DefaultValue which = DefaultValue.Value)
        {
            return DefaultSingle(settingID.ToString(), which);
        }

        public int DefaultInt(string settingID)
        {
            return SysData.UofW.Settings.GetSingle(settingID).IntegerValue;
        }

        public int DefaultInt(EnumVarName settingID)
        {
            return DefaultInt(settingID.ToString());
        }

        /// <summary>
        /// Shows or hides the named setting when the task has it.
        /// </summary>
        public void ShowVariable(string name, wfTaskVariables variables, bool show)
        {
            if (variables.Contains(name))
                variables[name].IsHidden = !show;
        }

        /// <summary>
        /// Builds ToolVariables from the parameters of the tool class of the task's tool.
        /// </summary>
        public void LoadToolVariables()
        {
            ToolVariables = new wfTaskVariables();
            DbTool tool = CommandBase.TaskTool;
            if (tool == null)
                return;
            foreach (DbToolParameter parameter in SysData.UofW.ToolParameters.SelectByToolClass(tool.ToolClassID).ToList())
            {
                EnumDataType dataType;
                if (!Enum.TryParse(parameter.DataType, true, out dataType))
                    dataType = EnumDataType.None;
                wfTaskVariable variable = new wfTaskVariable(parameter.Name, dataType, parameter.DisplayName, parameter.Low, parameter.High, parameter.Value, parameter.Units, parameter.Priority);
                variable.IsHidden = parameter.IsHidden;
                ToolVariables.Add(variable);
            }
        }

        /// <summary>
        /// The task's settings in the form the commands read them: each property of TaskVariables
        /// takes the value of the setting of the same name, and the deck group roles and piercer
        /// positions come from the task.
        /// </summary>
        public TaskVariables LoadTaskVariables()
        {
            TaskVariables taskVariables = new TaskVariables();
            foreach (PropertyInfo property in typeof(TaskVariables).GetProperties())
            {
                if (!property.CanWrite || !Variables.Contains(property.Name))
                    continue;
                wfTaskVariable variable = Variables[property.Name];
                if (property.PropertyType == typeof(string))
                    property.SetValue(taskVariables, variable.Value, null);
                else if (property.PropertyType == typeof(float))
                    property.SetValue(taskVariables, variable.SingleValue, null);
                else if (property.PropertyType == typeof(int))
                    property.SetValue(taskVariables, variable.IntegerValue, null);
                else if (property.PropertyType == typeof(bool))
                    property.SetValue(taskVariables, variable.BoolValue, null);
                else if (property.PropertyType.IsEnum && Enum.IsDefined(property.PropertyType, variable.Value))
                    property.SetValue(taskVariables, Enum.Parse(property.PropertyType, variable.Value), null);
            }
            taskVariables.InputType = InputIsType;
            taskVariables.AuxType = AuxIsType;
            taskVariables.OutputType = OutputIsType;
            taskVariables.PiercerMode = PiercerPos;
            return taskVariables;
        }

        /// <summary>
        /// The prime methods a task offers; a probe dispenser can only prime to waste.
        /// </summary>
        public static string GetDefaultPrimeMethodOptions(string baseClass)
        {
            if (baseClass == "XT_Dispenser_BaseProcedure")
                return "TO WASTE";
            return "TO TUBE|TO TUBE (First to Waste)|TO WASTE";
        }

        public static string GetDefaultPrimeMethodOptions()
        {
            return GetDefaultPrimeMethodOptions(string.Empty);
        }

        /// <summary>
        /// Where primed liquid may go: the waste station or a tube group.
        /// </summary>
        public static string GetDefaultPrimeWasteGroupCompatibleList(string baseClass)
        {
            string groups = CommandBase.GetDeckGroupListByObjectType("TUBE");
            return groups.Length > 0 ? "WASTE STATION|" + groups : "WASTE STATION";
        }

        public string GetPrimeMethod()
        {
            if (Variables.Contains(EnumVarName.PrimeMethod))
                return Variables[EnumVarName.PrimeMethod].Value;
            if (Variables.Contains(EnumVarName.Prime_Method))
                return Variables[EnumVarName.Prime_Method].Value;
            return string.Empty;
        }

        /// <summary>
        /// Adds the mix settings: whether and how the output tubes are mixed (MixType) and when
        /// (MixMethod, after each dispense or at the end of the task).
        /// </summary>
        public static void CreateMixModeList(wfTaskBase task, decimal index, bool withMagneticStirrer)
        {
            string mixTypes = "OFF|Syringe Mix|Vortex Mix" + (withMagneticStirrer ? "|Magnetic Stirrer" : string.Empty);
            task.Variables.Add(new wfTaskVariable(EnumVarName.MixType, EnumDataType.List, "Mix Type", mixTypes, "OFF", "", index, true));
            task.Variables.Add(new wfTaskVariable(EnumVarName.MixMethod, EnumDataType.List, "Mix after", "Each Dispense|End Of Task", "Each Dispense", "", index, false));
        }

        public string FormatNeedlePos(float position)
        {
            if (position == SysSettings.K_DefaultSetting) return "Auto";
            if (position == SysSettings.K_DefaultSetting_L) return "Auto Low";
            if (position == SysSettings.K_DefaultSetting_H) return "Auto High";
            return position.ToString("0.0", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Gives target a copy of these settings.
        /// </summary>
        public void CloneTaskVariables(ref wfTaskVariables target)
        {
            target = Variables.Clone();
        }

        public void CloneToolVariables(ref wfTaskVariables target)
        {
            target = ToolVariables.Clone();
        }

        #endregion

        #region Tool

        public string ToolSerialNo { get; set; } = string.Empty;
        public string ToolClassID { get; set; } = string.Empty;
        public string ToolName { get; set; } = string.Empty;
        public ToolData.EnumToolType ToolType { get; set; }
        public ToolData.EnumSubToolType SubToolType { get; set; }
        public string SubtoolClassID_Aspirate { get; set; } = "0000";
        public string SubtoolClassID_Dispense { get; set; } = "0000";
        public bool CommonTool { get; set; }
        public ToolData.EnumCommonToolStatus CommonToolStatus { get; set; }
        public ToolData.EnumInheritToolData InheritTool { get; set; }
        public ToolData.InheritedToolInfo InheritedToolInfo { get; set; } = new ToolData.InheritedToolInfo();
        public bool SameToolAsNextTask { get; set; }
        public bool ToolLocked { get; set; }
        public ToolData.LockStatus ToolCanLock { get; set; }
        public bool Tool_IsRegistered { get; set; }
        public string wf_ToolSNo { get; set; } = string.Empty;
        public bool ReplacementFound { get; set; }

        /// <summary>
        /// A task needs a tool when one has been chosen for it (tasks such as Prompt, IO Control or
        /// Vortex Mix have none).
        /// </summary>
        public bool Tool_IsRequired
        {
            get { return !string.IsNullOrEmpty(ToolSerialNo); }
        }

        public bool IsNormalTask { get { return CommonToolStatus == ToolData.EnumCommonToolStatus.Normal; } }
        public bool IsFirstCommonToolTask { get { return CommonToolStatus == ToolData.EnumCommonToolStatus.StartCommonTool; } }
        public bool IsLastCommonToolTask { get { return CommonToolStatus == ToolData.EnumCommonToolStatus.EndCommonTool; } }
        public bool IsStartOutputSkipped { get { return CommonToolStatus == ToolData.EnumCommonToolStatus.StartOutputSkipped; } }
        public bool IsCommonToolTask
        {
            get
            {
                return CommonToolStatus == ToolData.EnumCommonToolStatus.StartCommonTool || CommonToolStatus == ToolData.EnumCommonToolStatus.CommonTool
                    || CommonToolStatus == ToolData.EnumCommonToolStatus.EndCommonTool || CommonToolStatus == ToolData.EnumCommonToolStatus.SingleTaskCommonTool;
            }
        }

        private bool m_loading;

        /// <summary>
        /// Makes the task's tool the TaskTool. A tool that is not registered on this system is
        /// replaced by a generic tool of the same class; while a workflow loads, each such tool is
        /// listed in AppGlobals.missingRegisteredTools ("name|class|serial", with "not found:"
        /// in front when no replacement exists).
        /// </summary>
        public void CheckTool()
        {
            CommandBase.TaskTool = null;
            if (string.IsNullOrEmpty(ToolSerialNo) && string.IsNullOrEmpty(ToolClassID))
                return;

            DbTool tool = string.IsNullOrEmpty(ToolSerialNo) ? null : SysData.UofW.Tools.GetSingle(ToolSerialNo, false);
            if (tool == null && !string.IsNullOrEmpty(ToolClassID))
            {
                DbTool replacement = SysData.UofW.Tools.SelectByExp(t => t.ToolClassID == ToolClassID).ToList().FirstOrDefault(t => t.isGeneric);
                string entry = string.Format("{0}|{1}|{2}", ToolName, ToolClassID, ToolSerialNo);
                if (m_loading && !string.IsNullOrEmpty(ToolSerialNo))
                {
                    TaskData.ToolLoad.ChangeRequired = true;
                    if (replacement == null)
                    {
                        TaskData.ToolLoad.AllToolsFound = false;
                        entry = "not found:" + entry;
                    }
                    if (!AppGlobals.missingRegisteredTools.Contains(entry))
                        AppGlobals.missingRegisteredTools.Add(entry);
                    if (Variables.LoadFromVariablesBank(EnumVarName.REQUIRE_SERIAL_NO_TOOL.ToString()) == "Yes")
                        AppGlobals.tasksWithRequiredRegisteredToolSetToYes.Add(Name);
                }
                ReplacementFound = replacement != null;
                if (replacement != null)
                {
                    tool = replacement;
                    ToolSerialNo = replacement.SerialNo;
                    ToolName = replacement.Name;
                }
            }
            if (tool != null)
            {
                ToolClassID = tool.ToolClassID;
                Tool_IsRegistered = tool.IsRegistered;
            }
            CommandBase.TaskTool = tool;
        }

        /// <summary>
        /// After each pass: a task that uses a tool keeps the tool it ran with (its TaskTool; the
        /// held tool is another task's while a Validate moves no tools), and that tool has served
        /// this task's groups.
        /// </summary>
        public void SetToolInfo()
        {
            DbTool tool = Tool_IsRequired ? CommandBase.TaskTool : null;
            if (tool == null)
                return;
            if (ToolSerialNo != tool.SerialNo)
            {
                ToolSerialNo = tool.SerialNo;
                ToolName = tool.Name;
                ToolClassID = tool.ToolClassID;
            }
            wfDeckGroup lastGroup = OutputDeckGroup ?? AuxDeckGroup ?? InputDeckGroup;
            if (lastGroup != null)
                tool.PrevUsed_Group = lastGroup.GroupIndex;
        }

        /// <summary>
        /// Points the wash at the deck groups chosen in the task's wash settings (the wash tool
        /// source and the wash waste); a source that is no deck group falls back to the task's
        /// own group for washing (WashGroup).
        /// </summary>
        public void SetWashLiquids(bool showDescription = true)
        {
            CommandBase.WashSource = FirstTaskDeckGroup(EnumVarName.WashSource, EnumVarName.WashMethod, EnumVarName.ToolWash_DeckGroupID)
                ?? DeckGroupFromValue(CommandBase.taskVariables.WashMethod) ?? DeckGroupAt(GroupIndexOf(WashGroup));
            CommandBase.WashWaste = FirstTaskDeckGroup(EnumVarName.WashWasteLocation, EnumVarName.WashWaste, EnumVarName.ToolWash_TargetDeckGroupID)
                ?? DeckGroupFromValue(CommandBase.taskVariables.WashWaste);
            if (showDescription && CommandBase.WashSource != null)
                Description(string.Format("Wash the tool with liquid from Group {0}", CommandBase.WashSource.StrGroupIndex));
        }

        private wfDeckGroup FirstTaskDeckGroup(params EnumVarName[] variableNames)
        {
            foreach (EnumVarName name in variableNames)
            {
                wfDeckGroup group = GetTaskDeckGroup(name);
                if (group != null)
                    return group;
            }
            return null;
        }

        public void ResetWashLiquids()
        {
            CommandBase.WashSource = null;
            CommandBase.WashWaste = null;
        }

        /// <summary>
        /// Piercer positions for aspirate and dispense from the task's piercer mode setting: a
        /// piercer-free step gets SysSettings.K_PiercerFree, any other the automatic position.
        /// </summary>
        public TaskData.PiercerPositions SetPiercerMode()
        {
            string mode = TaskVariables.Piercer_Modes[(int)TaskData.PiercerMode.Auto];
            string free = TaskVariables.Piercer_Modes[(int)TaskData.PiercerMode.Free];
            wfTaskVariable modeVariable = Variables.FirstOrDefault(v => v.Data.Contains(free));
            if (modeVariable != null)
                mode = modeVariable.Value;

            bool aspirateFree = mode == free || mode == TaskVariables.Piercer_Modes[(int)TaskData.PiercerMode.Aspirate];
            bool dispenseFree = mode == free || mode == TaskVariables.Piercer_Modes[(int)TaskData.PiercerMode.Dispense];
            PiercerPos.Aspirate = aspirateFree ? SysSettings.K_PiercerFree : SysSettings.K_DefaultSetting;
            PiercerPos.Dispense = dispenseFree ? SysSettings.K_PiercerFree : SysSettings.K_DefaultSetting;
            return PiercerPos;
        }

        public float AspFlowrateAdjustment { get; set; } = 1f;
        public float DispFlowrateAdjustment { get; set; } = 1f;

        /// <summary>
        /// The commands scale their flow rates by the task's adjustments.
        /// </summary>
        public void SetFlowRateAdjustments()
        {
            CommandBase.AspFlowrateAdjustment = AspFlowrateAdjustment;
            CommandBase.DispFlowrateAdjustment = DispFlowrateAdjustment;
        }

        public float CurrentNeedleLength(string subtoolClassID, bool isProgammable = true)
        {
            return CommandBase.CurrentNeedleLength(subtoolClassID, isProgammable);
        }

        /// <summary>
        /// Touches off the cartridges of the group before use when the run asks for it.
        /// </summary>
        public void PerformWorkflowRunCartridgeTouchOff(wfDeckGroup cartridgeGroup)
        {
            if (cartridgeGroup == null || !CommandBase.WorkflowRunSubToolTouchOffEnabled)
                return;
            TubeCommands.Instance.SetTubeTop(cartridgeGroup, true);
        }

        #endregion

        #region Run state

        public bool Completed { get; set; }
        public int ObjCompleted { get; set; }
        public int LastUsedObject { get; set; } = -1;
        public int LastUsedSample { get; set; } = -1;
        public int UsedProbeDispenserIndex { get; set; } = -1;
        public bool ZeroVolumeAllowed { get; set; }
        public int SweepCycles { get; set; }
        public float SweepVolume { get; set; }

        public float[] AspirateVolumes { get; set; } = new float[0];
        public float AspDeadVolume { get; set; }
        public float WashDeadVolume { get; set; } = -1f;

        public CommandBase.NPPos Asp_Positions { get; set; } = new CommandBase.NPPos();
        public CommandBase.NPPos Disp_Positions { get; set; } = new CommandBase.NPPos();
        public TaskData.PiercerPositions PiercerPos { get; set; } = new TaskData.PiercerPositions();

        public CommandBase.NPPos CloneAspiratePositions() { return CopyPositions(Asp_Positions); }
        public CommandBase.NPPos CloneDispensePositions() { return CopyPositions(Disp_Positions); }

        private static CommandBase.NPPos CopyPositions(CommandBase.NPPos from)
        {
            return new CommandBase.NPPos
            {
                NeedleInsertLengthBelowCap = from.NeedleInsertLengthBelowCap,
                NeedleTipToTubeBase = from.NeedleTipToTubeBase,
                FZGMoveToInsertPiercer = from.FZGMoveToInsertPiercer,
                FZMoveToInsertNeedle = from.FZMoveToInsertNeedle
            };
        }

        public TaskData.PiercerPositions ClonePiercerPositions()
        {
            return new TaskData.PiercerPositions { Aspirate = PiercerPos.Aspirate, Dispense = PiercerPos.Dispense };
        }

        // The run's shared state that tasks set and read as their own.
        public DbTool TaskTool { get { return CommandBase.TaskTool; } set { CommandBase.TaskTool = value; } }
        public DbTool ActiveTool { get { return CommandBase.ActiveTool; } set { CommandBase.ActiveTool = value; } }
        public DbSubToolClass TaskSubToolClass { get { return CommandBase.TaskSubToolClass; } set { CommandBase.TaskSubToolClass = value; } }
        public string LiquidID { get { return CommandBase.LiquidID; } set { CommandBase.LiquidID = value; } }
        public TaskVariables taskVariables { get { return CommandBase.taskVariables; } set { CommandBase.taskVariables = value; } }
        public wfDeckGroup PrimeTo_DeckGroup { get { return CommandBase.PrimeTo_DeckGroup; } set { CommandBase.PrimeTo_DeckGroup = value; } }
        public int InterPrimeCycles { get { return CommandBase.InterPrimeCycles; } set { CommandBase.InterPrimeCycles = value; } }
        public string CloseEppendorfLid { get { return CommandBase.CloseEppendorfLid; } set { CommandBase.CloseEppendorfLid = value; } }

        #endregion

        #region Vortex mixer

        public string vortexMix_CurrentlySelectedRackClass { get; set; } = string.Empty;
        public string magStirrer_CurrentlySelectedRackClass { get; set; } = string.Empty;

        private VortexEditData m_vortexEditData;

        public void Setup_VortexEditData()
        {
            m_vortexEditData = new VortexEditData();
            m_vortexEditData.Clear();
        }

        public VortexEditData VortexEditData()
        {
            if (m_vortexEditData == null)
                Setup_VortexEditData();
            return m_vortexEditData;
        }

        public bool IsVortexTask()
        {
            return BaseName == "Vortex Mix" || (Variables.Contains(EnumVarName.MixType) && Variables[EnumVarName.MixType].Value == "Vortex Mix");
        }

        private string ShakerType()
        {
            return Variables.Contains(EnumVarName.gShakerType) && Variables[EnumVarName.gShakerType].Value == "4 Pin" ? "4 Pin" : "2 Pin";
        }

        /// <summary>
        /// The speeds the rack class allows on a vortex mixer of that type ("2 Pin" or "4 Pin"), as
        /// the editor shows them; "0" when the rack class is unknown.
        /// </summary>
        public string GetRecommendedRPM(string shakerType, string rackClassID)
        {
            DbRackClass rackClass = SysData.UofW.RackClasses.GetSingle(rackClassID);
            if (rackClass == null) return "0";
            return (shakerType == "4 Pin" ? rackClass.RecommendedRpm_7506 : rackClass.RecommendedRpm).ToString(CultureInfo.InvariantCulture);
        }

        public string GetRecommendedRPM(wfDeckGroup group)
        {
            return group == null ? "0" : GetRecommendedRPM(ShakerType(), group.RackClassID);
        }

        public string GetMinimumRPM(wfDeckGroup group)
        {
            DbRackClass rackClass = group == null ? null : SysData.UofW.RackClasses.GetSingle(group.RackClassID);
            if (rackClass == null) return "0";
            return (ShakerType() == "4 Pin" ? rackClass.MinimumRpm_7506 : rackClass.MinimumRpm).ToString(CultureInfo.InvariantCulture);
        }

        public string GetMechanicalMaxRPM(wfDeckGroup group)
        {
            DbRackClass rackClass = group == null ? null : SysData.UofW.RackClasses.GetSingle(group.RackClassID);
            if (rackClass == null) return "0";
            return (ShakerType() == "4 Pin" ? rackClass.MechanicalMaxRpm_7506 : rackClass.MechanicalMaxRpm).ToString(CultureInfo.InvariantCulture);
        }

        #endregion

        #region Messages

        public void Description(string msg)
        {
            if (!Mode.Recovery)
                wfMessageRouter.Description(GroupNo, TaskNo, msg);
        }

        public void Summary(string msg)
        {
            wfMessageRouter.Summary(GroupNo, TaskNo, msg);
        }

        public void Error(string msg)
        {
            wfMessageRouter.Error(GroupNo, TaskNo, msg);
        }

        /// <summary>
        /// Reports a setting or deck state that stops the workflow from running; nothing is
        /// reported during a real run.
        /// </summary>
        public void Validate(string msg)
        {
            if (ProcessMode != EnumProcessMode.Run)
                wfMessageRouter.Validation(GroupNo, TaskNo, msg);
        }

        public void Graphic(EnumGraphicCommandID id, params string[] args)
        {
            CommandBase.Graphic(id, args);
        }

        public void GraphicStatus(string msg)
        {
            CommandBase.GraphicStatus(msg);
        }

        /// <summary>
        /// Traces the task's end. Information is the run's "Starting task" message, which heads a
        /// task in the description's PDF.
        /// </summary>
        public void Exit()
        {
            wfMessageRouter.Trace(GroupNo, TaskID, string.Format("Exiting task '{0}'", Name));
        }

        #endregion

        #region iTask

        public virtual void LoadVariables() { }
        public virtual void AdjustVariables() { }
        public virtual void AdjustVariables2(bool flag = false) { }
        public virtual void LoadAccessory() { }
        public virtual void EditControl(object obj) { }
        public virtual int GetTaskTime() { return TaskTime; }

        public virtual object Construct(string type, object index)
        {
            return string.Empty;
        }

        public virtual object Construct(string type, object index, DbTool taskTool = null)
        {
            return Construct(type, index);
        }

        public virtual TaskCompletion ExecuteValidation()
        {
            return TaskCompletion.Success;
        }

        /// <summary>
        /// The tasks call this first. A task with no deck group has no objects to work through, so
        /// its first pass completes it (RemainingObjInTask then ends its group's run).
        /// </summary>
        public virtual TaskCompletion Execute()
        {
            if (InputDeckGroup == null && AuxDeckGroup == null && OutputDeckGroup == null)
                Completed = true;
            return TaskCompletion.Success;
        }

        #endregion

        #region IDbXmlPersist

        /// <summary>
        /// Reads the task from its Task element of the workflow XML. The saved setting values go
        /// to the variables bank; LoadVariables then builds the settings for the task's tool and
        /// each takes its saved value.
        /// </summary>
        public void Load(XmlElement element, wfLoadOptions options)
        {
            Name = T4XmlTextReader.GetString(element, wfConstants.XML_NAME, Name);
            GroupNo = T4XmlTextReader.GetInt(element, wfConstants.XML_GROUP_NO, GroupNo);
            TaskNo = T4XmlTextReader.GetInt(element, wfConstants.XML_TASK_NO, TaskNo);
            TaskNote = T4XmlTextReader.GetString(element, wfConstants.XML_TASK_NOTES, TaskNote);
            TasknameIndex = T4XmlTextReader.GetInt(element, "TasknameIndex", TasknameIndex);
            ToolSerialNo = T4XmlTextReader.GetString(element, wfConstants.XML_TOOL_SERIAL_NO, ToolSerialNo);
            ToolClassID = T4XmlTextReader.GetString(element, wfConstants.XML_TOOL_CLASS, ToolClassID);
            ToolName = T4XmlTextReader.GetString(element, "ToolName", ToolName);
            ToolType = (ToolData.EnumToolType)T4XmlTextReader.GetEnum(element, "ToolType", ToolType);
            ToolLocked = T4XmlTextReader.GetBoolean(element, wfConstants.XML_TOOL_LOCKED, ToolLocked);
            CommonTool = T4XmlTextReader.GetBoolean(element, "CommonTool", CommonTool);
            CommonToolStatus = (ToolData.EnumCommonToolStatus)T4XmlTextReader.GetEnum(element, wfConstants.XML_CommonToolStatus, CommonToolStatus);
            InheritTool = (ToolData.EnumInheritToolData)T4XmlTextReader.GetEnum(element, "InheritTool", InheritTool);
            InputGroupIndex = T4XmlTextReader.GetInt(element, wfConstants.XML_INPUT_GROUP_INDEX, InputGroupIndex);
            AuxGroupIndex = T4XmlTextReader.GetInt(element, wfConstants.XML_AUX_GROUP_INDEX, AuxGroupIndex);
            OutputGroupIndex = T4XmlTextReader.GetInt(element, wfConstants.XML_OUTPUT_GROUP_INDEX, OutputGroupIndex);

            if (options == wfLoadOptions.HeaderOnly)
                return;

            Variables.ClearVariablesBank();
            XmlElement variables = (XmlElement)element.SelectSingleNode("Variables");
            if (variables != null)
            {
                foreach (XmlNode node in variables.ChildNodes)
                {
                    XmlElement variable = node as XmlElement;
                    if (variable != null)
                        Variables.AddToVariablesBank(T4XmlTextReader.GetString(variable, "Name"), T4XmlTextReader.GetString(variable, "Value", string.Empty));
                }
            }

            m_loading = true;
            try
            {
                Reloadvariables = true;
                LoadVariables();
            }
            finally
            {
                m_loading = false;
            }
            Variables.ReLoadFromVariablesBank(this);
            foreach (wfTaskVariable variable in Variables)
                variable.UndoValue = variable.Value;
        }

        /// <summary>
        /// Writes the task inside its Task element: its identity, tool, deck group indexes and the
        /// name and value of each setting.
        /// </summary>
        public void Save(T4XmlTextWriter writer)
        {
            writer.Write("TaskID", TaskID);
            writer.Write(wfConstants.XML_NAME, Name);
            writer.Write(wfConstants.XML_GROUP_NO, GroupNo);
            writer.Write(wfConstants.XML_TASK_NO, TaskNo);
            writer.Write(wfConstants.XML_TASK_NOTES, TaskNote);
            writer.Write("TasknameIndex", TasknameIndex);
            writer.Write(wfConstants.XML_TOOL_SERIAL_NO, ToolSerialNo);
            writer.Write(wfConstants.XML_TOOL_CLASS, ToolClassID);
            writer.Write("ToolName", ToolName);
            writer.Write("ToolType", ToolType.ToString());
            writer.Write(wfConstants.XML_TOOL_LOCKED, ToolLocked);
            writer.Write("CommonTool", CommonTool);
            writer.Write(wfConstants.XML_CommonToolStatus, CommonToolStatus.ToString());
            writer.Write("InheritTool", InheritTool.ToString());
            writer.Write(wfConstants.XML_INPUT_GROUP_INDEX, InputGroupIndex);
            writer.Write(wfConstants.XML_AUX_GROUP_INDEX, AuxGroupIndex);
            writer.Write(wfConstants.XML_OUTPUT_GROUP_INDEX, OutputGroupIndex);

            writer.WriteStartElement("Variables");
            foreach (wfTaskVariable variable in Variables)
            {
                writer.WriteStartElement("Variable");
                writer.Write(wfConstants.XML_NAME, variable.Name);
                writer.Write("Value", variable.Value);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        #endregion

        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                Variables.Clear();
                ToolVariables.Clear();
            }
        }

        #endregion
    }
}
