/*
 * Mixes the liquid in each tube of an output tube group by aspirating and dispensing within the
 * same tube, using the current tool. The constructor fixes the task's identity and group layout:
 * there is no input or auxiliary group, only one output group of tubes. LoadVariables builds the
 * editable parameter list and adds wash or rinse settings according to the tool's wash type;
 * LoadMixOptionsVariables lets another task append a similar mix block to its own list.
 * ExecuteValidation calls Execute only in validate mode. Execute reads the variables by name, then
 * either checks tube volumes and returns early (validate mode) or moves to the next tube, empties
 * the tool, mixes, extracts the needle and hands off to end-of-task processing.
 */
using System;
using System.Collections.Generic;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using daltaRa.Data;
using daltaRa.Database;
using TelroLix.Core; 

namespace daltaRa.Tasks.LH
{ 
    #region TASK: Syringe Mix : Inherits wfTaskBase

    /// <summary>
    /// Task whose settings are all held in the inherited Variables collection, keyed either by
    /// EnumVarName or by a plain string; Execute reads them back under the same keys.
    /// </summary>
    [wfTask]
    public class SyringeMix : wfTaskBase
    {
        #region  SyringeMix()  : Constructor method 

        /// <summary>
        /// <para> MODULE NAME: SyringMix:()</para>
        /// <para> INVOCATION:  SyringMix()</para>
        /// <para> PARAMETERS:  NONE</para>
        /// <para> RETURN VALUE: NONE</para>
        /// <para> DESCRIPTION: This constructor method initializes SyringMix Variables to their
        /// default values.</para>
        /// </summary>
        public SyringeMix()
        {
            // Fixed identity, sort position and function values that the base class reads; none of
            // them change after construction.
            TaskID = "TKD005";
            IsVisible = true;
            BaseName = "Syringe Mix";
            SortOrder = gTaskSortOrder.SYRINGE_MIX;
            ResidualVolumeMode = TaskData.ResidualVolumeMode.NotApplicable;
            TaskFunction = TaskData.LHFunction.WashAddition;
            EditTaskType = EnumTaskType.Mix;

            // Only an output group is declared, so Execute's aspirate and dispense steps both act
            // on OutputDeckGroup, the tubes being mixed.
            HasInputGroup = EnumHasGroup.No;
            HasAuxGroup = EnumHasGroup.No;
            HasOutputGroup = EnumHasGroup.Yes;
            OutputGroupID = "Mixing Tube";
            OutputObjectType = "TUBE";
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.Initialized;

            // Luer and Siphron tools are offered; Execute later chooses a different subtool class
            // id for Siphron than for any other tool type.
            ToolType_Options = new List<ToolData.EnumToolType> { ToolData.EnumToolType.Luer, ToolData.EnumToolType.Siphron };
            CommonTool = false;
            EditControl_Options = new List<TaskData.EditControl> { TaskData.EditControl.Mix };
            SecPerSample = 30;
            // TaskProcedure copies BaseName, so this line must stay after BaseName is assigned.
            TaskProcedure = BaseName; 
        }
        #endregion

        #region  Dispose : Cleans up object memory on Dispose

        /// <summary>
        /// Adds no cleanup of its own and only forwards to the base class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }
        #endregion

        #region  LoadVariables

        /// <summary>
        /// Builds the parameter list for the task's tool. If CheckTool leaves no TaskTool, it
        /// returns without adding any variable. LoadToolVariables must run before the adds, because
        /// default volumes come from ToolVariables. DbException and wfException are reported
        /// through Error rather than thrown; any other exception propagates to the caller.
        /// </summary>
        public override void LoadVariables()
        {
            // Fallback limits. nMaxVolume is replaced by the tool class MaxVolume before it is
            // first used. fMaxPosition caps both needle positions at 150 mm below the cap.
            int nMaxVolume = 10; float fMaxPosition = 150;

            try
            { 
                CheckTool();
                if (CommandBase.TaskTool == null) return;

                LoadToolVariables();
                nMaxVolume = CommandBase.TaskTool.ToolClass.MaxVolume;
                BaseClass = "SyringeMix";

                // Mix volume ranges from 0 to the tool's MaxVolume in µL, and its default is the
                // tool's configured volume. The trailing decimal(n,0,0,false,1) evaluates to n/10
                // (for example 12 gives 1.2), and the entries under each heading share one such
                // value.
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeVolume, EnumDataType.Single, "Syringe Mix Volume", 0, nMaxVolume, ToolVariables[EnumVarName.ToolVolume].IntegerValue, "µL", new decimal(0, 0, 0, false, 1), false));
                Variables.Add(new wfTaskVariable(EnumVarName.WashMaterial, EnumDataType.Text, "Requires Serial No. Tool", "Yes|No", "No", "", new decimal(0, 0, 0, false, 1), true));
                // Cycles are limited to 0 to 50, with the default taken from the tool's cycle
                // setting.
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeCycles, EnumDataType.Integer, "Syringe Mix Cycles", 0, 50, DefaultInt(EnumVarName.ToolCycles), "", new decimal(0, 0, 0, false, 1), false));

                // Heading row with value 1.0; the mix settings that follow all carry 1.2.
                Variables.Add(new wfTaskVariable("SyringeMixParameters", EnumDataType.Heading, "Syringe Mix Settings", EnumVarName.NoVariable, new decimal(10, 0, 0, false, 1)));
                // The low and high limits and the medium default come from the stored
                // PrimeAspirateFlowrate defaults, so the allowed range follows those settings and
                // not fixed numbers.
                Variables.Add(new wfTaskVariable(EnumVarName.PrimeFlowrate, EnumDataType.Single, "Aspirate Flowrate", DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Low), DefaultSingle("PrimeAspirateFlowrate", DefaultValue.High), DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Medium), "µL/sec", new decimal(12, 0, 0, false, 1), false));
                // Range is 1 to fMaxPosition mm below the cap, with text default "Auto Low".
                // Execute treats a stored value of 0 as -1000.
                Variables.Add(new wfTaskVariable(EnumVarName.NeedlePosition_Prime, EnumDataType.Single, 2, "Aspirate Needle Position <AutoL>", 1, fMaxPosition, "Auto Low", "mm below cap", new decimal(12, 0, 0, false, 1), false));
                Variables.Add(new wfTaskVariable(EnumVarName.PrimePause, EnumDataType.Single, "Aspirate Pause", 0, 360, 0, "Sec", new decimal(12, 0, 0, false, 1), false));
                Variables.Add(new wfTaskVariable(EnumVarName.DispenseFlowrate, EnumDataType.Single, "Dispense Flowrate", DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Low), DefaultSingle("PrimeDispenseFlowrate", DefaultValue.High), DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Medium), "µL/sec", new decimal(12, 0, 0, false, 1), false));
                Variables.Add(new wfTaskVariable(EnumVarName.DispensePause, EnumDataType.Single, "Dispense Pause", 0, 360, 0, "Sec", new decimal(12, 0, 0, false, 1), false));
                // The default dispense position is read from the system setting
                // Default_AutoDispensePos, not from the tool.
                Variables.Add(new wfTaskVariable(EnumVarName.NeedlePosition_Dispense, EnumDataType.Single, 2, "Dispense Needle Position <AutoB>", 1, fMaxPosition, SysData.UofW.Settings.GetSingle("Default_AutoDispensePos").Value, "mm below cap", new decimal(12, 0, 0, false, 1), false));

                // The wash block depends on the tool's wash type. ToolWash adds the full wash
                // settings, NeedleRinse adds only a rinse method, and any type other than None
                // also gets a rinse time. A tool with wash type None therefore gets no wash
                // variables at all.
                if (CommandBase.TaskTool.WashType == EnumWashType.ToolWash)
                {
                    Variables.Add(new wfTaskVariable(EnumVarName.ToolWashSettings, EnumDataType.Heading, "Tool Wash Settings", EnumVarName.WashType, new decimal(20, 0, 0, false, 1)));
                    Variables.Add(new wfTaskVariable("WashType", EnumDataType.Text, "Tool Wash Method", "ALWAYS|NEVER", "ALWAYS", "", new decimal(21, 0, 0, false, 1), false));
                    // If either accessory is installed and the tool is a Syringe, the user chooses
                    // a wash type from a fixed list. Otherwise the user chooses the wash source:
                    // the wash station, the rinse needle, or a deck group from
                    // GetDeckGroupListByObjectType.
                    if ((SysData.UofW.Accessories.IsInstalled("7713") || SysData.UofW.Accessories.IsInstalled("7725")) && CommandBase.TaskTool.ToolClass.ToolType == ToolData.EnumToolType.Syringe)
                    {
                        Variables.Add(new wfTaskVariable("WashMethod", EnumDataType.Text, "Wash Type", "WASH|REAGENT PORT WASH|RINSE NEEDLE", "WASH", "", new decimal(21, 0, 0, false, 1), false));
                    }
                    else
                    {
                        Variables.Add(new wfTaskVariable(EnumVarName.WashToolUsing, EnumDataType.TextList, "Wash tool using", string.Format("WASH STATION|RINSE NEEDLE|{0}", CommandBase.GetDeckGroupListByObjectType("", null, false)), "WASH STATION", "", new decimal(21, 0, 0, false, 1), true));
                    }
                    // The waste target list begins with WASTE STATION, followed by the same deck
                    // group list in pipe-separated form.
                    Variables.Add(new wfTaskVariable(EnumVarName.WashWasteTo, EnumDataType.TextList, "Wash waste to", string.Format("WASTE STATION|{0}", CommandBase.GetDeckGroupListByObjectType("", null, false)), "WASTE STATION", "", new decimal(21, 0, 0, false, 1), false));
                    // Wash volume shares the mix volume's upper limit, which is the tool's
                    // MaxVolume.
                    Variables.Add(new wfTaskVariable(EnumVarName.WashVolume, EnumDataType.Single, "Tool Wash Volume", 0, nMaxVolume, ToolVariables[EnumVarName.ToolWashVolume].IntegerValue, "µL", new decimal(22, 0, 0, false, 1), false));
                    Variables.Add(new wfTaskVariable(EnumVarName.WashAspirateFlowrate, EnumDataType.Single, "Tool Wash Aspirate Flowrate", DefaultSingle("WashAspirateFlowrate", DefaultValue.Low), DefaultSingle("WashAspirateFlowrate", DefaultValue.High), DefaultSingle("WashAspirateFlowrate", DefaultValue.Medium), "µL/sec", new decimal(22, 0, 0, false, 1), false));
                    Variables.Add(new wfTaskVariable(EnumVarName.WashAspiratePause, EnumDataType.Single, "Wash Aspirate Pause", DefaultSingle("WashAspiratePause", DefaultValue.Low), DefaultSingle("WashAspiratePause", DefaultValue.High), DefaultSingle("WashAspiratePause", DefaultValue.Medium), "Sec", new decimal(22, 0, 0, false, 1), false));
                    Variables.Add(new wfTaskVariable(EnumVarName.WashDispenseFlowrate, EnumDataType.Single, "Tool Wash Dispense Flowrate", DefaultSingle("WashDispenseFlowrate", DefaultValue.Low), DefaultSingle("WashDispenseFlowrate", DefaultValue.High), DefaultSingle("WashDispenseFlowrate", DefaultValue.Medium), "µL/sec", new decimal(22, 0, 0, false, 1), false));
                    Variables.Add(new wfTaskVariable(EnumVarName.WashDispensePause, EnumDataType.Single, "Wash Dispense Pause", DefaultSingle("WashDispensePause", DefaultValue.Low), DefaultSingle("WashDispensePause", DefaultValue.High), DefaultSingle("WashDispensePause", DefaultValue.Medium), "Sec", new decimal(22, 0, 0, false, 1), false));
                    Variables.Add(new wfTaskVariable(EnumVarName.WashCycles, EnumDataType.Integer, "Tool Wash Cycles", 0, 50, DefaultInt(EnumVarName.ToolWashCycles), "", new decimal(22, 0, 0, false, 1), true));
                }
                else if (CommandBase.TaskTool.WashType == EnumWashType.NeedleRinse)
                {
                    Variables.Add(new wfTaskVariable(EnumVarName.RinseSettings, EnumDataType.Heading, "Rinse settings", EnumVarName.NeedleRinseMethod, new decimal(20, 0, 0, false, 1)));
                    Variables.Add(new wfTaskVariable(EnumVarName.NeedleRinseMethod, EnumDataType.Text, "Needle Rinse Method", "AUTO|ALWAYS|NEVER", "AUTO", "", new decimal(21, 0, 0, false, 1), false));
                }
                if (CommandBase.TaskTool.WashType != EnumWashType.None)
                {
                    // Rinse time runs from 1 to 360 seconds with a default of 5, and is shared by
                    // both the ToolWash and NeedleRinse branches.
                    Variables.Add(new wfTaskVariable(EnumVarName.NeedleRinseTime, EnumDataType.Single, "Needle Rinse Time", 1, 360, 5, "Sec", new decimal(22, 0, 0, false, 1), false));
                }
                 
                // The summary shows the mix volume. DisplayVariableValue stores the variable's
                // name as text ("PrimeVolume"), not its value.
                DisplayVariableLabel = "Mix Volume";
                DisplayVariableValue = EnumVarName.PrimeVolume.ToString();
            }
            catch (DbException ex) { Error(ex.Message); }
            catch (wfException ex) { Error(ex.Message); }
        }
        #endregion

        #region  LoadMixOptionsVariables

        /// <summary>
        /// Appends a syringe mix block to another task's Variables, keyed by the same names this
        /// class uses. maxVolume bounds the volume and tubeHeight bounds the needle position.
        /// Defaults come from the task's ToolVariables, DefaultSingle and DefaultInt, so that
        /// task's tool variables must be loaded first. Every entry carries 6.2. One
        /// NeedlePosition_Mix value is used instead of the separate aspirate and dispense
        /// positions.
        /// </summary>
        public static void LoadMixOptionsVariables(wfTaskBase task, float maxVolume, float tubeHeight)
        {
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeVolume, EnumDataType.Single, "Syringe Mix Volume", 0, maxVolume, task.ToolVariables[EnumVarName.ToolVolume].IntegerValue, "µL", new decimal(62, 0, 0, false, 1), false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.NeedlePosition_Mix, EnumDataType.Single, 2, string.Format("Mixing Needle Position <AutoL>", Environment.NewLine), 1, tubeHeight, "Auto Low", "mm below cap", new decimal(62, 0, 0, false, 1), false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeFlowrate, EnumDataType.Single, "Syringe Mix Aspirate Flowrate", task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Low), task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.High), task.DefaultSingle("PrimeAspirateFlowrate", DefaultValue.Medium), "µL/sec", new decimal(62, 0, 0, false, 1), false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimePause, EnumDataType.Single, "Syringe Mix Aspirate Pause", 0, 360, 0, "Sec", new decimal(62, 0, 0, false, 1), false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.DispenseFlowrate, EnumDataType.Single, "Syringe Mix Dispense Flowrate", task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Low), task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.High), task.DefaultSingle("PrimeDispenseFlowrate", DefaultValue.Medium), "µL/sec", new decimal(62, 0, 0, false, 1), false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.DispensePause, EnumDataType.Single, "Syringe Mix Dispense Pause", 0, 360, 0, "Sec", new decimal(62, 0, 0, false, 1), false));
            task.Variables.Add(new wfTaskVariable(EnumVarName.PrimeCycles, EnumDataType.Integer, "Syringe Mix Cycles", 0, 50, task.DefaultInt(EnumVarName.ToolCycles), "", new decimal(62, 0, 0, false, 1), false));
        }
        #endregion

        #region AdjustVariables
        /// <summary>
        /// <para> INVOCATION:  wfSyringMix().AdjustVariables()</para>
        /// <para> PARAMETERS:  </para>
        /// <para> RETURN VALUE: </para>
        /// <para> DESCRIPTION: This method initializes variables.</para>
        /// </summary>
        public override void AdjustVariables()
        {
            // All variable adjustment is delegated to LH_Addition_BaseProcedure. Any exception is
            // reported through Error and is not rethrown.
            try
            {
                LH_Addition_BaseProcedure.AdjustVariables(this);
            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }
        }
        #endregion

        #region EditControl (override)
        /// <summary>
        /// <para>INVOCATION:  t.EditControl(object obj)  where t is an object of type SyringMix</para>
        /// <para>PARAMETERS:  obj - Syringe Loaded Indicator</para>
        /// <para>RETURN VALUE: NONE</para>
        /// <para>METHOD DESCRIPTION:  This method Changes some of its variables to GRAY 
        /// according to the states of other task variables</para>
        /// </summary>
        public override void EditControl(object obj)
        {
            // obj is unboxed to bool: a null obj throws NullReferenceException, and a non-bool obj
            // throws InvalidCastException.
            LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj);
        }
        #endregion

        #region ExecuteValidation (override)
        /// <summary>
        /// <para>INVOCATION:  t.ExecuteValidation();  where t is an object of type SyringMix</para>
        /// <para>PARAMETERS:  NONE</para>
        /// <para>RETURN VALUE: NONE</para>
        /// <para>METHOD DESCRIPTION:  This method Executes the SyringMix task</para>
        /// </summary>
        public override TaskCompletion ExecuteValidation()
        {
            // Outside Validate mode, this method does nothing and returns Normal. In Validate
            // mode, the output group needs a non-negative index and an unskipped output group;
            // Execute then runs, Completed is set and Normal is returned whatever Execute itself
            // returned. Without such a group the result is RackEmpty.
            if (ProcessMode == EnumProcessMode.Validate)
            {
                if (OutputDeckGroup.GroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.Output) > -1)
                {
                    Execute();
                    Completed = true;
                    return TaskCompletion.Normal;
                }
                else
                {
                    return TaskCompletion.RackEmpty;
                }
            }
            return TaskCompletion.Normal;
        }
        #endregion

        #region Execute (override)
        /// <summary>
        /// <para>INVOCATION:  Execute();  (object of type SyringMix)</para>
        /// <para>PARAMETERS:  NONE</para>
        /// <para>RETURN VALUE: NONE</para>
        /// <para>METHOD DESCRIPTION:  This method Executes the SyringMix task method.</para>
        /// </summary>
        public override TaskCompletion Execute()
        {
            // Serves both validation and a real run. The tool and output group are checked,
            // positions and volumes are read from Variables, and then either the validate branch
            // returns early or the mix sequence runs. The finally block calls Exit on every path,
            // including early returns and exceptions.
            SetSourceAndTarget(EnumGroupType.Input, EnumGroupType.Output);
            // Set on the shared CommandBase before the tube, tool and wash commands below are
            // called.
            CommandBase.LiquidID = "Mix Tube";
            TaskCompletion ret = TaskCompletion.Normal;

            try
            {
                // If there is no tool or no output group, the method ends with Normal and does no
                // work; Exit still runs.
                CheckTool();
                if (CommandBase.TaskTool == null) return ret;
                if (OutputDeckGroup == null) return ret;

                // Get and Set gTaskFunction
                CommandBase.TaskFunction = TaskFunction;

                // One subtool class id is used for both aspirate and dispense, chosen only by the
                // active tool's type.
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.Siphron)
                {
                    SubtoolClassID_Aspirate = "0701";
                    SubtoolClassID_Dispense = "0701";
                }
                else
                {
                    SubtoolClassID_Aspirate = "0000";
                    SubtoolClassID_Dispense = "0000";
                }
                // A position of -1000 is used when the variable is absent or stored as 0. For
                // example, a stored 0 becomes -1000, while 25.5 is kept. The value is passed to
                // SetTubeDeadVolume, MoveToolTo and SyringeMix.
                float fAspPistonPos = -1000;
                if (Variables.Contains(EnumVarName.NeedlePosition_Prime))
                {
                    fAspPistonPos = Variables[EnumVarName.NeedlePosition_Prime].SingleValue;
                    if (fAspPistonPos == 0) fAspPistonPos = -1000;
                }
                float fDispPistonPos = -1000;
                if (Variables.Contains(EnumVarName.NeedlePosition_Dispense))
                {
                    fDispPistonPos = Variables[EnumVarName.NeedlePosition_Dispense].SingleValue;
                    if (fDispPistonPos == 0) fDispPistonPos = -1000;
                }

                SetPiercerMode();
                SetFlowRateAdjustments();

                // Mix volume is added to the tube dead volume in the validation check below.
                float fSyringMixVol = Variables[EnumVarName.PrimeVolume].SingleValue;
                int nSyringMixCycles = Variables[EnumVarName.PrimeCycles].IntegerValue;

                #region SET WASH VARIABLES
                // Trimmed and upper-cased before use: " always" becomes "ALWAYS". It is passed to
                // ProcessEndOfTask at the end.
                string sWashType = Variables[EnumVarName.WashType].Value.Trim().ToUpper();
                string sWashMethod = Variables["WashMethod"].Value.Trim().ToUpper();
                float fWashVolume = Variables[EnumVarName.WashVolume].SingleValue;
                int nWashCycles = Variables[EnumVarName.WashCycles].IntegerValue;
                float fWashAspFlowrate = Variables[EnumVarName.WashAspirateFlowrate].SingleValue;
                float fWashDispFlowrate = Variables[EnumVarName.WashDispenseFlowrate].SingleValue;
                #endregion

                #region SET LIQUIDS AND DESCRIPTIONS

                SetWashLiquids(false);
                #endregion

                #region COMPLETE FILL

                // Validation moves no liquid. It computes dead volume, checks every validated
                // tube, writes messages and returns ValidateTaskEnd. Any exception inside this
                // block yields ToolInaccessible.
                if (ProcessMode == EnumProcessMode.Validate)
                {
                    try
                    {
                        // Treat TubeDeadVolume as minimum control ... set it
                        TubeCommands.Instance.SetTubeDeadVolume(OutputDeckGroup, PiercerPos.Aspirate, fAspPistonPos, CommandBase.CurrentNeedleLength("0000", true));

                        int nValid = 0;
                        int nInvalid = 0;
                        string sVolNeeded = string.Empty;
                        string sComma = "";
                        // Required volume per tube, for example a 50 µL dead volume plus a 200 µL
                        // mix gives 250 µL.
                        float fReq = OutputDeckGroup.TubeDeadVolume + fSyringMixVol;

                        // Test Volume requirements for ALL tubes in group
                        for (int i = 0; i < OutputDeckGroup.ValidationCount; i++)              // cycle through tube in deck group
                        {
                            // A tube at index 2 holding 180 µL against 250 needed counts as
                            // invalid and adds "3: 70" (one-based position and shortfall). Entries
                            // are joined with ", ".
                            if (OutputDeckGroup.DeckObjects[i].InTubeVolume < fReq)               // test for missing liquid
                            {
                                nInvalid++;
                                sVolNeeded += string.Format("{0}{1}: {2}", sComma, i + 1, fReq - OutputDeckGroup.DeckObjects[i].InTubeVolume);
                                sComma = ", ";
                            }
                            else nValid++;
                        }
                        // If no tube is sufficient, the message gives the first tube's shortfall.
                        // If some tubes fail, it lists each shortfall. If all tubes pass, no
                        // insufficiency message is written.
                        if (nValid == 0)
                            Validate(string.Format("<point>Insufficient volume in 'Tube Group {0}' to complete this task - minimum volume required is {1} *", OutputDeckGroup.GroupIndex, fReq - OutputDeckGroup.DeckObjects[0].InTubeVolume));
                        else if (nInvalid > 0)
                            Validate(string.Format("<point>Insufficient volume in the tubes in 'Tube Group {0}' to complete this task - minimum volumes required are {1} *", OutputDeckGroup.GroupIndex, sVolNeeded));

                        // Note danger of dead volume to insufficient needle immersion
                        float fDeadVolume = OutputDeckGroup.TubeDeadVolume;
                        string sUnit = "µL";
                        // Volumes over 1000 µL are shown in mL, so 2500 µL is reported as 2.5 mL.
                        if (fDeadVolume > 1000)
                        {
                            fDeadVolume /= 1000;
                            sUnit = "mL";
                        }

                        string sOhm = FormatNeedlePos(fAspPistonPos);
                        string sMsg = "";
                        if (OutputDeckGroup.HasVolumeRange)
                        {
                            sMsg = string.Format("\\Line (NOTE: * Due to Aspirate Needle Position [{3}] the minimum (unreachable) volume for the {0} is approximately {1:0.0} {2})", OutputGroupDesc, fDeadVolume, sUnit, sOhm);

                        }
                        else
                            sMsg = string.Format("\\Line (NOTE: * Due to Aspirate Needle Position [{3}] the minimum (unreachable) volume for the {0} is approximately {1:0.0} {2})", OutputGroupDesc, fDeadVolume, sUnit, sOhm);


                        // This dead volume note is written on every validation, even when all
                        // tubes pass.
                        Validate(sMsg);

                        // Leaves the group positioned at its last validated object; for example, a
                        // ValidationCount of 8 gives index 7.
                        OutputDeckGroup.CurrentObjIndex = OutputDeckGroup.ValidationCount - 1;
                        if (ProcessMode == EnumProcessMode.Validate) return TaskCompletion.ValidateTaskEnd; //Don't need to Complete Fills 
                    }
                    catch
                    {
                        return TaskCompletion.ToolInaccessible;
                    }

                }
                #endregion

                // The real run needs an output group index; without one the method returns
                // RackEmpty.
                if (OutputGroupIndex > -1)                    // do true mix
                {
                    #region SETUP TO MIX TUBE
                    // Tube top and dead volume are recomputed using the needle length of the
                    // chosen subtool, whereas validation used the "0000" length.
                    TubeCommands.Instance.SetTubeTop(OutputDeckGroup, false, 0);
                    TubeCommands.Instance.SetTubeDeadVolume(OutputDeckGroup, PiercerPos.Aspirate, fAspPistonPos, CommandBase.CurrentNeedleLength(SubtoolClassID_Aspirate));
                    Summary(string.Format("Syringe Mix each tube in <[OutputGroupIndex],{0},{1}>", GroupNo, TaskNo));
                    // If no next tube is found in the racks, the task ends with DeckEmpty before
                    // any washing or tool movement.
                    if (TubeCommands.Instance.ScanRacksForNextTubes(OutputDeckGroup, EnumGroupType.Output) < 1)
                        return TaskCompletion.DeckEmpty;
                    #endregion 

                    #region WASH TOOL                    
                    // Washing happens before the tool is emptied and before mixing.
                    WashCommands.Instance.WashController(ToolData.EnumToolWash.Controller, OutputDeckGroup); // Wash in or by controller is a task parameter
                    #endregion 

                    #region EMPTY TOOL                    
                    // Any liquid left in the tool is dispensed to the group from
                    // ReturnDiscardResidualVolGroup, so mixing starts with an empty tool.
                    if (CommandBase.ActiveTool.ToolVolume > 0)
                    {
                        Description("Empty tool before mixing");
                        wfDeckGroup discardGroup = ReturnDiscardResidualVolGroup();
                        LH_Syringe.Instance.ResidualVolume_Dispense(CommandBase.taskVariables, discardGroup, null, -1001, -1001);
                    }
                    #endregion

                    #region MIX TUBE
                    // Order matters: the subtool is managed, the group steps to the next tube, the
                    // tool moves home at the aspirate position, the mix runs, and the needle is
                    // extracted. A failed GotoNextObject returns ret, which is Normal, while a
                    // failed extraction returns ToolInaccessible.
                    LH_Luer.Instance.ManageAspirateSubTool(OutputDeckGroup, CommandBase.ActiveSubToolGroup, SubtoolClassID_Aspirate);     // manage subtool for operation                     
                    if (TubeCommands.Instance.GotoNextObject(OutputDeckGroup) != CompletionCode.Normal) return ret;
                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.Home, OutputDeckGroup, -1000, fAspPistonPos);
                    // The mix itself is done by LH_BaseProcedure.SyringeMix, which takes volume
                    // and cycles from taskVariables and receives both needle positions.
                    LH_BaseProcedure.Instance.SyringeMix(this, OutputDeckGroup, CommandBase.taskVariables, PiercerPos.Dispense, fAspPistonPos, fDispPistonPos);
                    if (ToolCommands.Instance.ExtractNeedle(false, true, false, false) != CompletionCode.Normal) return TaskCompletion.ToolInaccessible;
                    #endregion 

                    #region RECYCLE for next Group
                    // A serial task writes one repeat line. Otherwise only the last task in the
                    // group writes a range, with its letter computed from TaskNo: GroupNo 0 and
                    // TaskNo 2 produce "Repeat task 1A to 1C".
                    if (TaskType == EnumTaskType.Serial)
                        Description(string.Format("/endtask/[Repeat task {0} for all the selected/used {1}s in Group {2}]", GroupNo + 1, OutputGroupID, OutputGroupIndex));
                    else
                        if (IsLastTaskInGroup)
                        Description(string.Format("/endtask/[Repeat task {0}A to {0}{1} for all the selected/used {2}s in Group {3}]", GroupNo + 1, (char)(TaskNo + 1 + 64), OutputGroupID, OutputGroupIndex)); // Mix  
                    #endregion

                    // The end-of-task outcome, which receives the wash type, becomes this task's
                    // result.
                    return EndOfTask.ProcessEndOfTask(this, OutputDeckGroup, null, sWashType, false, false);
                }
                return TaskCompletion.RackEmpty;
            }
            catch (Exception ex)
            {
                // The message is prefixed with the task name, as in "[TASK:] name|message", and
                // the original exception is kept as the inner exception.
                throw new Exception(string.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
            }
            finally
            {
                // Runs after every return and throw in the try block.
                Exit();
            }
        }
        #endregion

    }
    #endregion
}
