/*
 * Runs liquid dispenses from the active tool and keeps the tool, tube and report records in step
 * with them. Dispense is the entry point: it writes descriptions, then in rule-check mode
 * simulates the dispense by calling UpdateVolumes and adding estimated times, or in run mode sends
 * it to XT_Dispenser or, for syringe-type tools, to DispenseCommand. DispenseCommand moves the
 * plunger with Step_P and calls UpdateVolumes and saves the tool only after the move succeeds. The
 * tube, port, waste and hold-up helpers position the needle and then call Dispense. State is
 * shared through static CommandBase members such as ActiveTool, ProcessMode and taskVariables, and
 * through the lazily created Instance.
 */
using System;
using System.Runtime.CompilerServices;
using daltaRa.Sampler;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Data;
using static daltaRa.Common.BackgroundProcesses;
using static daltaRa.Common.DeckGroups;
using System.Linq;
using static daltaRa.Sampler.AccessoryRead;
using daltaRa.BusinessLayer.WorkflowReports;

namespace daltaRa.Commands
{
    public class DispenseCommands : CommandBase, IDisposable
    {
        private const string K_NOT_PROBE_OR_SYRINGE = "Command '{0}': Tool '{1}' is not a probe or syringe";
        /// <summary>
        /// Plunger target in steps, recomputed by each DispenseCommand call before the move.
        /// </summary>
        private static int absoluteStepPosition;
        /// <summary>
        /// Volume actually sent to the hardware; set in Dispense and read again by its finally
        /// block for the time estimate, and shared by all callers because it is static.
        /// </summary>
        static float setVolume;
        private static DispenseCommands m_instance;

        /// <summary>
        /// Get creates the shared instance on first use under a lock. Assigning any value, null
        /// included, disposes and drops the current instance, so the next get builds a fresh one;
        /// the assigned value itself is ignored.
        /// </summary>
        public static DispenseCommands Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                    m_instance = new DispenseCommands();
                return m_instance;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Returns the completion code of the tool-specific dispense, or Success when nothing is
        /// sent to hardware. A negative volume means dispense everything in the tool.
        /// </summary>
        public CompletionCode Dispense(TaskData.AspDispType type, wfDeckGroup tubeGroup, float volume, float dispFlowrate,
                                    float pause, int aliquot = 1, bool showStatus = true, bool showDescription = true,
                                     bool multiDispenseMode = false, float additionalVol = 0, bool forceTubeUsed = false, bool waitForCompletion = true)
        {
            // The timer exists only in RUN mode, and finally checks it for null before reporting.
            WF_RUN_TIME.eStopWatch testWatch = null;
            if (CommandBase.ProcessMode == EnumProcessMode.RUN)
            {
                testWatch = new WF_RUN_TIME.eStopWatch("Dispense()-DispenseCommands.cs");
                testWatch.Start();
            }

            CompletionCode code = CompletionCode.Success;
            // forceTubeUsed marks the current object before any mode check, so it applies even in
            // modes that return early; needle-clean dispenses only get the highlight.
            if (forceTubeUsed)
            {
                CommandBase.HighlightTube(tubeGroup, enum_TubeStatus.Dispensed);
                if (type != TaskData.AspDispType.Dispense_Needle_Clean)
                {
                    tubeGroup.DeckObjects[tubeGroup.CurrentObjIndex].ObjUsed = EnumObjUsed.Yes;
                    tubeGroup.ObjDispensedInTask(tubeGroup.CurrentObjIndex, false);
                }
            }

            // The flow rate is scaled once here, so the description, the graphic command, the
            // hardware call and the time estimate all use the adjusted value; for example 100 µL/s
            // with an adjustment of 1.2 becomes 120.
            dispFlowrate = dispFlowrate * DispFlowrateAdjustment;

            if (tubeGroup == null)
            {
                if (showDescription && CommandBase.ProcessMode != EnumProcessMode.RULE_CHECK)
                    CommandBase.Description(String.Format("Dispense {0} µL", volume));
            }
            else
            {
                if (showDescription && CommandBase.ProcessMode != EnumProcessMode.RULE_CHECK)
                {
                    CommandBase.Description(string.Format("Dispense {0} µL of {1}", volume, CommandBase.LiquidID));
                    CommandBase.Description(String.Format("/info/(Dispense flowrate: {0} µL/sec, Pause: {1} sec)", dispFlowrate, pause));
                }
            }

            // Modes other than RUN and RULE_CHECK stop after the description; this return comes
            // before the try, so neither OnExecuting nor OnExecuted is called.
            if (CommandBase.ProcessMode != EnumProcessMode.RUN && CommandBase.ProcessMode != EnumProcessMode.RULE_CHECK)
                return code;

            try
            {
                // Example: volume 100 with additionalVol 20 sends 120; volume -1 ignores
                // additionalVol and sends the whole ToolVolume.
                if (volume >= 0)
                    setVolume = volume + additionalVol;
                else
                    setVolume = CommandBase.ActiveTool.ToolVolume;

                CommandBase.OnExecuting();
               
                // Rule check moves no hardware. It runs the same volume records as a real
                // dispense, so over-capacity or empty-tool errors show up before a run, and it
                // adds dispense, pause and reaction times to the run-time estimate.
                if (CommandBase.ProcessMode == EnumProcessMode.RULE_CHECK)
                {
                    UpdateVolumes(type, tubeGroup, CommandBase.ActiveTool, setVolume);
                    WF_RUN_TIME.AddTime(EnumWFRunTime.Dispense, WF_RUN_TIME.FlowToTime(dispFlowrate, setVolume));
                    WF_RUN_TIME.AddTime(EnumWFRunTime.Pause, pause);

                    if (CommandBase.taskVariables.ReactionTime > 0 )
                    {
                        WF_RUN_TIME.AddTime(EnumWFRunTime.Mix, CommandBase.taskVariables.ReactionTime);
                    }

                    // Sets the same anti-drip flag as the run path below, so a rule check leaves
                    // the same state for the next step.
                    if (type == TaskData.AspDispType.Dispense || type == TaskData.AspDispType.Dispense_Push_Aspirate)
                        AntiDripCommands.Instance.AspirateAntiDripVolume = true;
                    return code;
                }

                if (tubeGroup != null)
                {
                    if (showStatus)
                    {
                        // Touch and reset variants do not post the Dispensing status line.
                        if (type != TaskData.AspDispType.Touch_Discharge &&
                            type != TaskData.AspDispType.Touch_Eject &&
                            type != TaskData.AspDispType.Dispense_Touch_Discharge &&
                            type != TaskData.AspDispType.Dispense_and_LH_RESET)
                        {
                            CommandBase.GraphicStatus(string.Format("Dispensing {0} µL of {1} to {2}",volume, CommandBase.LiquidID, tubeGroup.TubeID()));
                        }
                    }
                }
                CommandBase.Graphic(EnumGraphicCommandID.DISP_LH, new string[] { string.Format("DISP,{0}", dispFlowrate) });
                // The hardware always receives a non-negative volume.
                setVolume = Math.Abs(setVolume);
                switch (CommandBase.ActiveTool.ToolClass.ToolType)
                {
                    // XT tools use their own dispenser, which is the only path that receives
                    // waitForCompletion.
                    case ToolData.EnumToolType.XyzTipSampler_XT:
                    case ToolData.EnumToolType.XyzTipSampler_XT_Wash:
                        code = XT_Dispenser.Instance.DispenseCommand(type, tubeGroup, setVolume, dispFlowrate, pause, waitForCompletion);
                        break;
                    case ToolData.EnumToolType.Probe:
                    case ToolData.EnumToolType.Syringe:
                    case ToolData.EnumToolType.LuerSyringe:
                    case ToolData.EnumToolType.DISPOSABLE_TIP: case ToolData.EnumToolType.DISPOSABLE_SAMPLE_TIP: case ToolData.EnumToolType.FINE_FIXED_TIP: case ToolData.EnumToolType.MC384_50ul: case ToolData.EnumToolType.MC384_150ul:
                        // A zero volume skips the plunger move and leaves code as Success; the
                        // graphic is still reset.
                        if (setVolume != 0)
                            code = DispenseCommand(type, tubeGroup, CommandBase.ActiveTool, setVolume, dispFlowrate, pause, aliquot, multiDispenseMode);
                        CommandBase.Graphic(EnumGraphicCommandID.DISP_LH, new string[] { string.Format(",", "") });
                        // ModuleNotResponding, which DispenseCommand also returns for sampler
                        // exceptions, becomes this message so the catch below rethrows it
                        // unchanged.
                        if (code == CompletionCode.ModuleNotResponding)
                            throw new Exception("[SAMPLER:]Dispense Failed - Possible needle blockage");
                        break;
                    default:
                        throw new Exception("The syringe type used to dispense is not compatible with the system.");
                }

                if (type == TaskData.AspDispType.Dispense || type == TaskData.AspDispType.Dispense_Push_Aspirate)
                    AntiDripCommands.Instance.AspirateAntiDripVolume = true;
                return code;
            }
            catch (Exception ex)
            {
                // Timeouts and blockage errors keep their original exception; aborts are rethrown
                // as a new exception with the same text; anything else is logged and wrapped with
                // the Dispense failed prefix through AddException.
                if (ex.Message.Contains(AppGlobals.MOVE_TIMEOUT))
                    throw;

                if (ex.Message.Contains("Possible needle blockage"))
                    throw;

                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message);

                SysDebug.WriteDebugInfo("Dispense Command failed - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:] Dispense failed"));
            }
            finally
            {
                // In RUN mode, compares the measured time with an estimate of flow time plus
                // pause, plus pause again as mix time, plus reaction time. Example: flow time 10
                // s, pause 2 s and reaction 0 give 14 s.
                if (CommandBase.ProcessMode == EnumProcessMode.RUN && testWatch != null)
                {
                    //After executing the function above. Save the running time without any logging overhead since this timewatch will log the overhead as well
                    double diff = testWatch.ForceStopInternal();

                    //Calculate the estimated time needed
                    double estimate = WF_RUN_TIME.FlowToTime(dispFlowrate, setVolume) + pause;
                    double mixTime = pause;
                    double reactTimeInSec = (double)(CommandBase.taskVariables.ReactionTime > 0 ? CommandBase.taskVariables.ReactionTime : 0);
                    double allEstimate = estimate + mixTime + reactTimeInSec;


                    string reportDetail = testWatch.Make_RealVsEstimate_ComparisonString("Dispense() in DispenseCommands.cs", allEstimate, diff);

                    testWatch.Stop(reportDetail);
                }

                // Pairs with OnExecuting on every exit from the try, including the rule-check
                // return and exceptions; for syringe tools DispenseCommand's own finally has
                // already called it once.
                CommandBase.OnExecuted();
            }
        }

        /// <summary>
        /// Records a dispense: checks the target and the volumes, subtracts from the tool, credits
        /// the tube, marks the object used or dispensed, then logs and adds a report event. Rule
        /// check calls it directly and DispenseCommand calls it after a successful plunger move, so
        /// both modes enforce the same limits. Throws on an invalid output group, a negative
        /// volume, more volume than the tool holds, a push that does not match the anti-drip
        /// volume, or an over-full tube unless validation is ignored.
        /// </summary>
        public void UpdateVolumes(TaskData.AspDispType type, wfDeckGroup tubeGroup, DbTool tool, float dispVolume)
        {
            if (tubeGroup != null)
            {
                // The target must be an output object at the current position or a port without
                // volume records; a null group, meaning the wash station, skips this check.
                if (!tubeGroup.CurrentRack.IsType(ObjectHelper.GetAllOutputObjects(), tubeGroup.CurrentPosIndex)
                    && !tubeGroup.IsType(ObjectHelper.GetAllOutputPortsWithoutVolume()))
                {
                    string errMsg = Environment.NewLine + "The Group " + tubeGroup.GroupIndex + " is not a valid output group for dispensing. Please select a valid deck group to dispense.";
                    SysDebug.WriteDebugInfo(errMsg);
                    throw new Exception(errMsg);
                }
            }
            if (dispVolume < 0)
            {
                string errMsg = Environment.NewLine + "Unexpected error. The system is trying to dispense a negative volume " + dispVolume + "uL." + Environment.NewLine +
                                "The volume to dispense cannot be negative. Please contact Tech Support.";
                SysDebug.WriteDebugInfo(errMsg);
                throw new Exception(errMsg);
            }
            // The starting volume is read from CommandBase.ActiveTool while the result is written
            // to tool. Example: 500 µL in the tool with 200 dispensed leaves 300; dispensing 600
            // gives -100 and throws.
            float toolVolume = CommandBase.ActiveTool.ToolVolume;
            tool.ToolVolume = toolVolume - dispVolume;
            if (tool.ToolVolume < 0)
            {
                string errMsg = Environment.NewLine + @"Unexpected error. The system is trying to dispense " +
                               ((dispVolume>0)?(dispVolume.ToString() + "uL") : "") +
                               @" using the Tool: """ + tool.Name + @""" which contains " + toolVolume + "uL." + Environment.NewLine +
                               "The system cannot dispense more volume than what is in the syringe. Please contact Tech Support.";
                SysDebug.WriteDebugInfo(errMsg);
                throw new Exception(errMsg);
            }
            // A push must release exactly the recorded anti-drip volume, compared as exact floats:
            // 5 against 5 clears it, 4 against 5 throws. Any other type clears the anti-drip
            // volume once the tool is empty.
            if (type == TaskData.AspDispType.Dispense_Push)
            {
                if (tool.AntiDripVolume == dispVolume)
                    tool.AntiDripVolume = 0;
                else
                {
                    string errMsg = Environment.NewLine + @"Unexpected error. The system is trying to dispense " + dispVolume + "uL of Anti-Drip volume " +
                                    @"using the Tool: """ + tool.Name + @""" which contains " + tool.AntiDripVolume.ToString() + "uL of Anti-Drip volume." + Environment.NewLine +
                                    "The system should be dispensing the expected amount of Anti-Drip volume. Please contact Tech Support.";
                    SysDebug.WriteDebugInfo(errMsg);
                    throw new Exception(errMsg);
                }
            }
            else if (tool.ToolVolume == 0)
                tool.AntiDripVolume = 0;

            // Tolerance above MaxTubeVolume: with a 1500 µL tube, 1510 passes and anything higher
            // fails the check.
            float gDispensePrecision = 10; //uL
            string tagList = @"DispensedVolume: " + (dispVolume).ToString() + "ul, ToolVolume: " + tool.ToolVolume.ToString() + "ul";//tag

            string msg;
            string message;

            // No group means the liquid went to the wash station, and no tube volumes change.
            if (tubeGroup == null)
            {
                msg = string.Format(@"Dispensed {0}µl into Wash Station. ToolVolume: {1}µl", dispVolume, tool.ToolVolume);
                message = @"Wash Station";
            }
            else
            {
                // Output ports without volume are logged as SPE cartridges and get no tube
                // records; the log line shows the zero-based index, while the report message adds
                // one.
                if (tubeGroup.IsType(ObjectHelper.GetAllOutputPortsWithoutVolume()))
                {
                    int portIndex = tubeGroup.CurrentPosIndex;
                    msg = string.Format(@"Dispensed {0}µl into SPE cartridge {1}. ToolVolume: {2}µl", dispVolume, portIndex, tool.ToolVolume);
                    message = string.Format("Rack {0}: '{1}', Group {2}: '{3}', SPE Cartridge {4}", tubeGroup.CurrentRack.Position, tubeGroup.CurrentRack.RackClass.Name, tubeGroup.GroupIndex, tubeGroup.Name, portIndex + 1);

                }
                else
                {
                    // A negative current index is reset to 0 before it is used to index
                    // DeckObjects.
                    if (tubeGroup.CurrentObjIndex < 0)
                        tubeGroup.CurrentObjIndex = 0;

                    wfObj rackObj = tubeGroup.DeckObjects[tubeGroup.CurrentObjIndex];

                    string objStr = GetDeckObjectStringIndex(tubeGroup);
                    // Example: 520 µL dispensed with a 20 µL airgap leaves the tool empty, so the
                    // tube is credited with 500.
                    if (tool.ToolVolume == 0)
                        dispVolume = dispVolume - tool.ToolAirVolume; //subtract airgap because syringe is empty (and all the volume has been dispensed to tube)

                    // Touch dispenses and pushes change no tube volumes. Other types add to the
                    // tube's current volume and its accumulated dispensed volume, and subtract the
                    // same amount from its accumulated aspirated volume.
                    switch (type)
                    {
                        case TaskData.AspDispType.Touch_Dispense:
                            break;
                        case TaskData.AspDispType.Dispense_Push:
                            break;
                        default:
                            rackObj.InTubeVolume = rackObj.InTubeVolume + dispVolume;
                            rackObj.AccumulatedDispensedVolume += dispVolume;

                            //wash volume must get subtracted when dispensing is done to wastetube type objects
                            rackObj.AccumulatedAspiratedVolume = rackObj.AccumulatedAspiratedVolume - dispVolume;
                            break;

                    }

                    // Capacity is checked only on TUBE racks, against both the current and the
                    // accumulated dispensed volume; the volume logged as the tube's starting point
                    // is InTubeVolume minus this dispense.
                    if (tubeGroup.CurrentRack.IsType("TUBE"))
                    {
                        if (rackObj.InTubeVolume > tubeGroup.CurrentRack.MaxTubeVolume + gDispensePrecision ||
                            rackObj.AccumulatedDispensedVolume > tubeGroup.CurrentRack.MaxTubeVolume + gDispensePrecision)
                        {
                            SysDebug.WriteDebugInfo(string.Format("The {0} in Group {1} will exceed its maximum volume of {2}µl as {3}µl are trying to be dispensed. The tube volume at this point is {4}µl.",
                                                                 objStr, tubeGroup.GroupIndex, tubeGroup.CurrentRack.MaxTubeVolume, dispVolume, (rackObj.InTubeVolume - dispVolume)));

                            if (tubeGroup.EnableVolumeValidaion != EnumEnableVolumeValidation.IgnoreValidation)
                                throw new Exception(GetExcessiveVolumeErrorMsg(tubeGroup));
                        }
                    }
                    msg = string.Format("Dispensed {0}µl into Group {1} {2}. InTubeVolume: {3}µl, MaxTubeVolume: {4}µl, ToolVolume: {5}µl",
                                            dispVolume, tubeGroup.GroupIndex, objStr, rackObj.InTubeVolume, tubeGroup.CurrentRack.MaxTubeVolume, tool.ToolVolume);
                    // The group name is appended only when one is set.
                    string grpName = "";
                    if (tubeGroup.Name != String.Empty)
                        grpName = ": " + tubeGroup.Name;

                    message = string.Format("Rack {0}: {1}, Group {2}{3}, {4}", tubeGroup.CurrentRack.Position,
                                                                                tubeGroup.CurrentRack.RackClass.Name,
                                                                                tubeGroup.GroupIndex, grpName,
                                                                                objStr);//Tag
                    tagList += @", InTubeVolume: " + rackObj.InTubeVolume + "ul" + ", MaxTubeVolume: " + tubeGroup.CurrentRack.MaxTubeVolume + "ul";//tag

                }
                if (tubeGroup != null)
                {
                    int currObjIndex = tubeGroup.CurrentObjIndex;
                    if (type != TaskData.AspDispType.Dispense_Needle_Clean)//don't mark object as Used if we dispense to clean
                    {
                        tubeGroup.DeckObjects[currObjIndex].ObjUsed = EnumObjUsed.Yes;
                        // Objects are marked used for every type except needle clean, but are
                        // recorded as dispensed in the task only for the types FlagAsDispensed
                        // accepts.
                        if (FlagAsDispensed(type))
                        {
                            tubeGroup.ObjDispensedInTask(currObjIndex, true);
                            tubeGroup.DeckObjects[currObjIndex].ObjDispensed = true;
                        }
                    }
                    CommandBase.HighlightTube(tubeGroup, enum_TubeStatus.Dispensed);
                }
            }

            // Every dispense, to the wash station or to a tube, leaves the wash state at
            // NeedleDryAwaitTool.
            WashCommands.Instance.SetWashedState(EnumWashState.NeedleDryAwaitTool);

            // An empty tool carries no airgap, which matches the airgap subtraction above.
            if (tool.ToolVolume == 0)
                tool.ToolAirVolume = 0;

            // RUN mode saves pending report events before writing its log line; the report event
            // is added in both RULE_CHECK and RUN.
            if (CommandBase.ProcessMode == EnumProcessMode.RULE_CHECK)
                SysOutput.volumeValidationMode.AddLine(msg);
            else if (CommandBase.ProcessMode == EnumProcessMode.RUN)
            {
                _wfReportsService.SaveWFReportEvents();
                SysOutput.runMode.AddLine(msg);
            }

            if (CommandBase.ProcessMode == EnumProcessMode.RULE_CHECK || CommandBase.ProcessMode == EnumProcessMode.RUN)
                AddWFReportEvent(TaskProcedureAction.Dispense, message, tagList);
        }

        WorkflowReportsService _wfReportsService = new WorkflowReportsService();
        /// <summary>
        /// Runs the plunger move for syringe-type tools and, only if it succeeds, updates volumes,
        /// counts a plunger cycle and saves the tool. Sampler exceptions come back as
        /// ModuleNotResponding rather than being thrown; other errors are wrapped with a Dispense
        /// Command failed prefix.
        /// </summary>
        public CompletionCode DispenseCommand(TaskData.AspDispType type, wfDeckGroup tubeGroup, DbTool tool, float dispVolume,
            float dispFlowrate, float dispensePause, int aliquot, bool multiDispenseMode = false)
        {
            try
            {
                // a little extra precaution in case the syringe tries to dive into its bottom
                if (((int)Math.Truncate(daltaRaSampler.Instance.mm_P)) == 70)
                    throw new Exception("Internal Dispense method failed to move plunger from home position");

                // Only the first aliquot converts the flow rate; later aliquots pass -1000 to
                // Step_P.
                float flowratePSteps_SEC = -1000;

                if (aliquot == 1) // we need to convert the flowrate only in the first aliquot
                    flowratePSteps_SEC = CommandBase.ActiveTool.ConvertFlowRate_to_Speed(dispFlowrate);

                // Dispensing the whole tool outside multi-dispense sends the plunger to the fixed
                // 70 mm position converted to steps; otherwise the target comes from the negated
                // volume plus any anti-drip volume.
                if ((dispVolume == CommandBase.ActiveTool.ToolVolume) && !multiDispenseMode)
                    absoluteStepPosition = (int)((float)(70) * SamplerData.mm_to_PSteps);
                else
                    absoluteStepPosition = LH_Syringe.Instance.AbsoluteStepPosition(-1 * (dispVolume + tool.AntiDripVolume));

                CommandBase.Graphic(EnumGraphicCommandID.POSITION_P, new string[] { string.Format("{0}", absoluteStepPosition) });

                var dispenseType = CommandBase.ActiveTool.ToolClass.ToolType;
                // Luer tools set the plunger pot value before moving. For a MaxVolume of 10000 or
                // more, the setting plus 10 is capped at 20, so 8 gives 18 and 15 gives 20;
                // smaller Luer tools use the setting as it is.
                if (dispenseType == ToolData.EnumToolType.LuerSyringe || dispenseType == ToolData.EnumToolType.LuerProbe)
                {
                    if (CommandBase.ActiveTool.ToolClass.MaxVolume >= 10000)
                    {
                        int plungerPause = SysData.UofW.Settings.GetSingle("LuerToolPotSetting").IntegerValue + 10;
                        if (plungerPause > 20)
                        {
                            plungerPause = 20;
                        }
                        MoveCommands.Instance.SetPots(-1, -1, -1, plungerPause);
                    }
                    else
                    {
                        int plungerPause = SysData.UofW.Settings.GetSingle("LuerToolPotSetting").IntegerValue;
                        MoveCommands.Instance.SetPots(-1, -1, -1, plungerPause);
                    }
                }


                // GetPosition refreshes the sampler position after the move, whatever the move
                // returned.
                var dispensePcode = MoveCommands.Instance.Step_P(absoluteStepPosition, flowratePSteps_SEC);
                daltaRaSampler.Instance.GetPosition();
                // The move may have failed for all sorts of reasons. we don't want to update volumes then
                if (dispensePcode == CompletionCode.ModuleNotResponding)
                    return dispensePcode;
                if (IsLHFunction(type))
                {
                    // With reaction set to Before, the object becomes ready ReactionTime minutes
                    // from now; for example 5 gives 300 seconds.
                    if (tubeGroup != null && CommandBase.taskVariables.SetReactionAfter == TaskData.React.Before &&  CommandBase.taskVariables.ReactionTime > 0 )
                    {
                        TimeSpan ts = new TimeSpan(0, 0, 0, CommandBase.taskVariables.ReactionTime * 60);
                        tubeGroup.CurrentDeckObj.ReadyforDispense = System.DateTime.Now.Add(ts);
                    }
                }

                // The records follow the move, so a failed move leaves tool and tube volumes
                // unchanged; the plunger cycle count and the saved tool state follow the volume
                // update.
                UpdateVolumes(type, tubeGroup, tool, dispVolume);
                tool.PlungerCyclesIncrement();
                tool.SaveChanges(SysData.UofW);

                // The pause runs after the tool has been saved.
                if (dispensePause > 0)
                {
                    CommandBase.PlungerPause(dispensePause);
                }

                return dispensePcode;
            }
            catch (Exception e)
            {
                // Sampler errors become a completion code, which Dispense turns into a needle
                // blockage exception.
                if (ExceptionHandler.IsSamplerException(e.Message))
                    return CompletionCode.ModuleNotResponding;

                throw new Exception(ExceptionHandler.AddException(e.Message, "[COMMAND:] Dispense Command failed"));
            }
            finally
            {
                // Also runs on the early ModuleNotResponding return.
                CommandBase.OnExecuted();
            }
        }

        /// <summary>
        /// Decides which dispense types record the object as dispensed in the task; touch, push and
        /// needle-clean variants are not among them.
        /// </summary>
        private bool FlagAsDispensed(TaskData.AspDispType type)
        {
            if ((type == TaskData.AspDispType.Dispense_and_Airgap) ||
                (type == TaskData.AspDispType.Dispense) ||
                // The tasks' dispenses into a group's tubes: Aliquot's Volume, the additions' Script, TubeDisp.
                (type == TaskData.AspDispType.Volume) || (type == TaskData.AspDispType.Script) || (type == TaskData.AspDispType.TubeDisp) ||
                (type == TaskData.AspDispType.Dispense_Push_Aspirate) ||
                (type == TaskData.AspDispType.Dispense_Aspirate_and_Airgap))
                return true;
            return false;
        }

        /// <summary>
        /// Sends leftover liquid to a waste target. A null group goes to the wash station through
        /// DoWasteToWaste: XT tools use needle position 5, and XT wash tools use no rinse time and
        /// no insertion. Tube and output-port groups go through the matching helper, and any other
        /// group type throws. The group's current object index is then restored to its value before
        /// the helper ran.
        /// </summary>
        public void DispenseToWasteGroup(wfDeckGroup outputGroup, float volume, float rinseNeedleInsertLength,
            TaskData.AspDispType type = TaskData.AspDispType.Dispense_Touch_Discharge, float rinseSeconds = 5)
        {
            if (outputGroup == null)
            {
                if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XyzTipSampler_XT)
                    CommandBase.taskVariables.CustomNeedlePos = 5;
                else if (CommandBase.ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.XyzTipSampler_XT_Wash)
                {
                    rinseSeconds = 0;
                    rinseNeedleInsertLength = 0;
                    CommandBase.taskVariables.CustomNeedlePos = 0;
                }
                WashCommands.Instance.DoWasteToWaste(rinseSeconds, rinseNeedleInsertLength, volume, false, TaskVariables.VarTypes.Custom);
                return;
            }

            int currObjIndex = outputGroup.CurrentObjIndex;
            if (outputGroup.IsType("TUBE"))
                GoToTubeAndDispense(outputGroup, volume, TaskVariables.VarTypes.Custom, type);
            else if (outputGroup.IsType(SMPORT.GetAllOutputPorts()))
                GoToPortAndDispense(outputGroup, volume, TaskVariables.VarTypes.Custom, type);
            else
                throw new Exception("The deck group selected to dispense the residual volume is not compatible with the syringe type.");

            outputGroup.CurrentObjIndex = currObjIndex;
        }

        /// <summary>
        /// Extracts the needle first, then returns Success without moving if the tool is empty.
        /// Otherwise it records the volume, moves to the current object, lowers the tool to the
        /// dispense position taken from the varType task variables, dispenses and extracts again; a
        /// failed move to the object throws.
        /// </summary>
        public CompletionCode GoToTubeAndDispense(wfDeckGroup outputGroup, float dispenseVolume, TaskVariables.VarTypes varType, TaskData.AspDispType aspDispType)
        {
            CompletionCode code = CompletionCode.Success;
            ToolCommands.Instance.ExtractNeedle(false, true, false, false);
            if (CommandBase.ActiveTool.ToolVolume == 0)
                return CompletionCode.Success;

            TaskVariables.VarData varData = CommandBase.taskVariables.CreateVarCollection(varType);
            TubeCommands.Instance.TrackVolumeInDispense(outputGroup, dispenseVolume, false);
            if (TubeCommands.Instance.GotoCurrentObject(outputGroup, true) != CompletionCode.Success)
                throw new Exception("Error while trying to move to the object.");

            ToolCommands.Instance.MoveToolTo(EnumToolPosition.Dispense, outputGroup, varData.PiercerPos, varData.NeedlePos);
            code = Dispense(aspDispType, outputGroup, dispenseVolume, varData.Flowrate, varData.Pause);
            ToolCommands.Instance.ExtractNeedle(false, true, false, false);
            return code;
        }

        /// <summary>
        /// Same flow for ports: the group must be a port rack, the sampler moves to the current
        /// position in safe mode and connects to the port, then dispenses without status or
        /// description. A failed move or dispense returns its code without extracting the needle.
        /// </summary>
        public CompletionCode GoToPortAndDispense(wfDeckGroup outputGroup, float dispenseVolume, TaskVariables.VarTypes varType, TaskData.AspDispType aspDispType)
        {
            ToolCommands.Instance.ExtractNeedle(false, true, false, false);
            if (CommandBase.ActiveTool.ToolVolume == 0)
                return CompletionCode.Success;

            CompletionCode code;
            TaskVariables.VarData varData = CommandBase.taskVariables.CreateVarCollection(varType);
            if (!outputGroup.CurrentRack.isPortType("", true))
                throw new Exception(string.Format("The deck group {0} where trying to dispense is not a valid PORT.", outputGroup.Name));

            code = TubeCommands.Instance.GotoSetup(outputGroup, outputGroup.CurrentPosIndex, daltaRaSampler.MoveMode.Safe, false, true, true, false);
            if (code != CompletionCode.Success)
            {
                CommandBase.Error(string.Format("Error moving to port {0} of {1}", outputGroup.StartPos + 1, outputGroup.Name));
                return code;
            }

            PortsCommands.Instance.ConnectToPort(outputGroup);
            code = Dispense(aspDispType, outputGroup, dispenseVolume, varData.Flowrate, varData.Pause, 1, false, false);
            if (code != CompletionCode.Success)
                return code;

            ToolCommands.Instance.ExtractNeedle(false, true, false, false);
            return code;
        }

        /// <summary>
        /// Gets rid of a filter hold-up volume by the route named in holdUpMethod, using custom
        /// task variables for volume, flow rate, pause and positions. On success it lowers
        /// aspirateAndPrimeVolume by the hold-up volume; a zero or negative volume does nothing.
        /// </summary>
        public void DispenseHoldUpVolume(float holdUpVolume, ref wfDeckGroup holdUpDeckGroupSelected, wfDeckGroup auxDeckGroup, wfDeckGroup outputDeckGroup,
            ref float aspirateAndPrimeVolume, float dispensePiercerPos, float dispenseFlowrate, float dispensePause, float dispensePos, string holdUpMethod)
        {
            if (holdUpVolume <= 0)
                return;

            // The run-time task label is swapped for this step and set back in finally.
            string previousTaskProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "Dispense Filter Holdup Volume";
            try
            {
                wfDeckGroup targetGroup = null;
                bool dispenseToTube = false;
                CommandBase.taskVariables.CustomVolume = holdUpVolume;
                CommandBase.taskVariables.CustomFlowrate = dispenseFlowrate;
                CommandBase.taskVariables.CustomPause = dispensePause;
                CommandBase.taskVariables.CustomNeedlePos = dispensePos;
                CommandBase.taskVariables.CustomPiercerPos = dispensePiercerPos;

                // The sample-tube routes need the named group to be a TUBE group, or the check
                // falls through to the later branches. A separately selected group must be a TUBE
                // group other than the aux and output groups, compared by GroupIndex, so both of
                // those groups must be non-null when that branch is reached.
                if (holdUpMethod == "TO SAMPLE TUBE" && auxDeckGroup.IsType("TUBE"))
                {
                    targetGroup = auxDeckGroup;
                    dispenseToTube = true;
                }
                else if (holdUpMethod == "TO FILTERED SAMPLE TUBE" && outputDeckGroup.IsType("TUBE"))
                {
                    targetGroup = outputDeckGroup;
                    dispenseToTube = true;
                }
                else if (holdUpMethod == "TO WASH STATION")
                {
                    // The wash-station route leaves targetGroup null, so DispenseToWasteGroup
                    // sends the volume to the wash station.
                    CommandBase.taskVariables.CustomPiercerPos = -1001;
                }
                else if (holdUpDeckGroupSelected != null && holdUpDeckGroupSelected.IsType("TUBE")
                    && holdUpDeckGroupSelected.GroupIndex != auxDeckGroup.GroupIndex
                    && holdUpDeckGroupSelected.GroupIndex != outputDeckGroup.GroupIndex)
                {
                    targetGroup = holdUpDeckGroupSelected;
                }
                else
                    throw new Exception("The deck group selected to dispense the Filter Hold Up volume is not compatible. Please re-select it.");

                if (dispenseToTube)
                {
                    ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                    // Tube routes move on to the next object in the group before lowering the
                    // tool.
                    TubeCommands.Instance.GotoNextObject(targetGroup);
                    ToolCommands.Instance.MoveToolTo(EnumToolPosition.Dispense, targetGroup, CommandBase.taskVariables.CustomPiercerPos, -1000);
                    Dispense(TaskData.AspDispType.Dispense_Touch_Discharge, targetGroup, holdUpVolume, CommandBase.taskVariables.CustomFlowrate, CommandBase.taskVariables.CustomPause);
                    // Only the sample-tube route extracts the needle afterwards; the
                    // filtered-sample-tube route leaves it in place.
                    if (holdUpMethod == "TO SAMPLE TUBE")
                        ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                }
                else
                    DispenseToWasteGroup(targetGroup, holdUpVolume, 0, TaskData.AspDispType.Dispense_Touch_Discharge, 5);

                // Example: 1000 µL to aspirate and prime with a 150 µL hold-up leaves 850; this
                // step is skipped when anything above throws.
                aspirateAndPrimeVolume = aspirateAndPrimeVolume - holdUpVolume;
            }
            catch (Exception ex)
            {
                // On failure the saved label is overwritten with the current one, so finally keeps
                // Dispense Filter Holdup Volume as the task label.
                previousTaskProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
                throw new Exception(string.Format("Error while trying to dispense the filter holdup volume: {0}", ex.Message), ex);
            }
            finally
            {
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = previousTaskProcedure;
            }
        }

        /// <summary>
        /// The deck position is shown one-based by adding 1 to the rack's Position.
        /// </summary>
        public string GetExcessiveVolumeErrorMsg(wfDeckGroup tubeGroup)
        {
            return string.Format("{0}{0}Excessive Volume in Output vial.{0}The capacity of the tube(s) in Group {1} located in {2} at deck position {3} will be exceeded with the current workflow. {0}{0}Please reduce the volume dispensed into these tubes or add additional tubes to the Group.",
                Environment.NewLine, tubeGroup.GroupIndex, tubeGroup.CurrentRack.RackClass.Name, tubeGroup.CurrentRack.Position + 1);
        }
    }
}
