/*
 * Aspirates liquid or air into the active tool and keeps the software's record of tool and tube
 * volumes in step with each draw. Aspirate is the main entry point. It builds the total draw from
 * the requested, residual, additional and over-aspirate volumes. Then, depending on the process
 * mode, it either only books volumes and estimated time (EMT) or drives the hardware through the
 * XT dispenser or through AspirateCommand. AspirateCommand moves the plunger and then calls
 * UpdateVolumes, which checks the tube's dead volume, debits the tube, credits ActiveTool and
 * writes log and workflow report entries. Air gaps take the separate AspirateAir path, which skips
 * tube accounting; outside Runtime and EMT the aspirate calls only print descriptions, and the
 * air-gap call does so in every mode but Runtime.
 */
using System;
using System.Linq;
using System.Data.Linq;
using System.Resources;
using System.Windows.Forms;

using daltaRa.Database;
using daltaRa.Common;
using static daltaRa.Common.DeckGroups;
using static daltaRa.Common.ToolData;
using daltaRa.Sampler;
using daltaRa.Data;
using daltaRa.BusinessLayer.WorkflowReports;


namespace daltaRa.Commands
{
    /// <summary>
    /// One shared instance is reached through Instance. The class keeps no per-call state of its
    /// own, so each aspirate works on shared members such as ActiveTool, ProcessMode and
    /// taskVariables.
    /// </summary>
    public class AspirateCommands : CommandBase, IDisposable
    {
        public ToolCommands ToolCommands_MULTI;
        public TubeCommands TubeCommands;

        /// <summary>
        /// Used only in Runtime mode by UpdateVolumes, which saves pending workflow report events
        /// before logging each aspirate.
        /// </summary>
        WorkflowReportsService _wfReportsService = new WorkflowReportsService();

        static AspirateCommands m_instance;
        /// <summary>
        /// Created lazily on first read; both accessors are Synchronized, so threads reading at the
        /// same time get the same instance.
        /// </summary>
        public static AspirateCommands Instance
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                    m_instance = new AspirateCommands();

                return m_instance;
            }
            // The assigned value is ignored: any assignment, even of a new instance, disposes the
            // current singleton and clears it, so the next read builds a fresh one.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (m_instance != null)
                {
                    //
                    //  Dispose of the singleton instance
                    //
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        #region public methods

        /// <summary>
        /// Aspirate volume with factoring in residual volume and expulsion volume.
        /// For multi-dispense tubes, if the needle is valid, calculates the residual volume in the tube.
        /// Calls the Generic Aspirate Command.
        /// </summary>
        /// <param name="type">Type of the tubeGroup we are aspirating liquid from. (i.e. aspDispType_Sample, aspDispType_Reagent, aspDispType_Wash, etc.)</param>
        /// <param name="tubeGroup">Reference to deck group from to aspirate from</param>
        /// <param name="aspirateVolume">Aspirate volume in ul (requested). This should be the exact volume needed to aspirate from group/tube.</param>
        /// <param name="ResidualVolume">Residual Tube Volume in ul. This is the calculated residual volume aspirated per dilutant.</param>
        /// <param name="aspirateFlowrate">Flowrate to use when dispensing volume</param>
        /// <param name="aspiratePause">Pause time to wait after dispensing volume</param>
        /// <param name="overAspPercent">Over Aspirate volume percentage</param>
        /// <param name="showStatus">Turn status message on/off</param>
        /// <param name="additionalVol">Additionaly aspirate volume</param>
        /// <param name="aspiratePort">Needle port used to aspirate dense liquids (such as pellet)</param>
        /// <param name="waitForCompletion">Wait for the completion of the asipration ciommand before returning this function. used when calling from the gdr. Ideally would be used for all reagents</param>
        /// <returns></returns>
        public CompletionCode Aspirate(TaskData.AspDispType type, wfDeckGroup tubeGroup, float aspirateVolume, float ResidualVolume, float aspirateFlowrate, float aspiratePause,
            float overAspPercent = 0, bool showStatus = true, bool showDescription = true, float additionalVol = 0, int aspiratePort = -1, bool waitForCompletion = false)
        {
            // The stopwatch exists only in Runtime mode. m_extraInfo carries the total draw volume
            // to the finally block and starts at zero, so a failure before the volume is known is
            // timed as a zero-volume draw.
            WF_RUN_TIME.eStopWatch Runtimestop = null;
            double Runtimedurationms;
            float Runtimevol;
            if (ProcessMode == EnumProcessMode.Runtime)
            {
                Runtimestop = new WF_RUN_TIME.eStopWatch("Aspirate()-AspirateCommands.cs", false);
                Runtimestop.Start();
                Runtimestop.m_extraInfo = (float)0;
            }

            CompletionCode eCompletionCode = CompletionCode.NoError;
            // Reset on every call, including calls that return early below, so this flag never
            // carries over from an earlier command into this aspirate.
            AntiDripCommands.Instance.AspirateAntiDripVolume = false;

            try
            {
                // Paired with OnExecuted in the finally block, which also runs on the early
                // returns below.
                OnExecuting();

                //
                //  Print the command description for the aspirate function
                //
                if (tubeGroup != null)
                {
                    if (showDescription && ProcessMode != EnumProcessMode.EMT)  //INFO : For EMT show only Dispense message
                    {
                        Description($"Aspirate {aspirateVolume} µL of {LiquidID}");
                        Description($"/info/(Aspirate flowrate: {aspirateFlowrate} µL/sec, Pause: {aspiratePause} sec)");
                    }
                }

                // Any mode other than Runtime and EMT stops here after the description; no volumes
                // change and no time is added.
                if (ProcessMode != EnumProcessMode.Runtime && ProcessMode != EnumProcessMode.EMT)
                {
                    return eCompletionCode;
                }

                //
                //  Set the Over Aspirate Percent factor
                //
                float overAspirateVol = (overAspPercent / 100) * ActiveTool.ToolClass.MaxVolume;    // Total Tool over aspirate volume
                
                if (tubeGroup != null)   // Dont OverAsp on pick up
                {
                    // Over-aspirate is a share of the tool's maximum volume, not of the request: 5
                    // percent on a 1000 µL tool adds 50 µL. A null group keeps that amount, and
                    // only groups matching one of the SMPORT ports drop it to zero.
                    if (tubeGroup.IsType(SMPORT.GetAllPorts(), -1, true))   // For EthanolWashPort and WaterWashPort check
                    {
                        overAspirateVol = 0;
                    }
                }

                daltaRaSampler.Instance.GetPosition(true);
                // Residual volume gets special handling only for Sample or Reagent types, matched
                // by name regardless of case. When the residual, converted to mm, matches the
                // tool's current volume within the Compare.IsSame tolerance, it is zeroed and left
                // out of the draw.
                if ((type.ToString().ToUpper().Contains("SAMPLE") || type.ToString().ToUpper().Contains("REAGENT")) && ResidualVolume > 0)   //In C5, specific the Type as Sample or Reagent, the ResidualVolume will be calculated.
                {
                    if (Compare.IsSame(ActiveTool.ConvertVolumeTo_mm(ActiveTool.ToolVolume), ActiveTool.ConvertVolumeTo_mm(ResidualVolume), 2, 0.03f))
                    {
                        ResidualVolume = 0.0f;  //So that overshoot to MMPosition will consider tool volume
                    }
                }

                //  Calculate the full aspirate volume
                float aspVolume = (aspirateVolume + ResidualVolume) + additionalVol + overAspirateVol;
                // The total draw is, for example, 100 µL requested + 20 residual + 5 additional +
                // 50 over-aspirate = 175 µL. This total, not the request, is checked against the
                // syringe, booked to the tool and timed.
                if (ProcessMode == EnumProcessMode.Runtime)
                {
                    Runtimestop.m_extraInfo = (float)(aspVolume);
                }

                //  Check Syringe limit
                ActiveTool.SyringeCalibrationConformanceCheck(aspVolume, ActiveTool);

                // EMT performs no motion. It books the full volume, adds flow time plus pause to
                // the Etot total and, when over-aspirate applies, runs the over-aspirate dispense
                // and adds one unit to ESte.
                if (ProcessMode == EnumProcessMode.EMT)
                {
                    UpdateVolumes(type, tubeGroup, aspVolume);   // Update volumes
                    //
                    //   Accumulate time for EMT report.
                    //
                    float Tvmes = WF_RUN_TIME.FlowToTime(aspirateFlowrate, aspVolume);
                    // The time uses the unadjusted flow rate, because AspFlowrateAdjustment is
                    // applied only after this branch.
                    WF_RUN_TIME.AddTime(daltaRa.Common.EnumWFRunTime.Etot, Tvmes + aspiratePause);

                    if (overAspirateVol > 0)
                    {
                        DispenseOverAspirateVolume(tubeGroup, overAspirateVol, aspirateFlowrate);
                        WF_RUN_TIME.AddTime(daltaRa.Common.EnumWFRunTime.ESte, 1);
                    }

                    return eCompletionCode;
                }

                // Starts the aspirate animation tagged with the requested flow rate;
                // AspirateCommand sends the same command again with an empty payload once the
                // plunger has moved.
                Graphic(EnumGraphicCommandID.HighlightAspirateRingsStart, new string[] { string.Format("ASP,{0}", aspirateFlowrate) });

                if (tubeGroup != null)
                {
                    // Status text is skipped when no group is given and for pseudo-aspirates such
                    // as air gaps, lapses and anti-drip. When shown, it reports the total draw
                    // rather than the request.
                    if (showStatus && type != TaskData.AspDispType.None && type != TaskData.AspDispType.AirGap && type != TaskData.AspDispType.Lapse && type != TaskData.AspDispType.AntiDrip)
                    {
                        string strLiquid = "";
                        if (LiquidID != string.Empty)
                            strLiquid = string.Format(" of {0}", LiquidID);

                        GraphicStatus(string.Format("Aspirating {0}µL{1} from {2}", aspVolume,
                            strLiquid, tubeGroup.TubeID(-1, -1)));
                    }
                }

                //  Adjust flow rate
                aspirateFlowrate *= AspFlowrateAdjustment;

                // The flow rate passed on has already been multiplied by AspFlowrateAdjustment,
                // and the finally block times with that adjusted value. XT dispensers use their
                // own command, the listed syringe and tip types go through AspirateCommand, and
                // any other type aborts with an exception that the catch below wraps.
                if (ActiveTool.ToolClass.ToolType == EnumToolType.XT_Dispenser || ActiveTool.ToolClass.ToolType == EnumToolType.XT_Dispenser_24v)
                {
                    // Only this path receives aspiratePort and waitForCompletion. The
                    // over-aspirate volume reaches it only inside the total, because no return
                    // dispense is issued here.
                    eCompletionCode = XT_Dispenser.Instance.AspirateCommand(type, tubeGroup, aspVolume, aspirateFlowrate, aspiratePause, aspiratePort, waitForCompletion);
                }
                else if (ActiveTool.ToolClass.ToolType == EnumToolType.HighResSyringe || ActiveTool.ToolClass.ToolType == EnumToolType.NanoliterDispensePump || ActiveTool.ToolClass.ToolType == EnumToolType.LowResSyringeAuto
                    || ActiveTool.ToolClass.ToolType == EnumToolType.DISPOSABLE_TIP || ActiveTool.ToolClass.ToolType == EnumToolType.DISPOSABLE_SAMPLE_TIP || ActiveTool.ToolClass.ToolType == EnumToolType.FINE_FIXED_TIP || ActiveTool.ToolClass.ToolType == EnumToolType.MC384_50ul || ActiveTool.ToolClass.ToolType == EnumToolType.MC384_150ul)
                {
                    //  Call the aspirate command
                    eCompletionCode = AspirateCommand(tubeGroup, aspVolume, aspirateFlowrate, aspiratePause, overAspirateVol, type);
                }
                else
                {
                    throw new Exception("The syringe type used to aspirate is not compatible with the system.");
                }

                return eCompletionCode;

            }
            catch (Exception ex)
            {
                //
                //  If debug mode is on: log the exception info into the Debug file
                //
                if (ExceptionHandler.IsAbortedException(ex.Message)) { throw new Exception(ex.Message); }
                // Aborted exceptions were rethrown above with only their message. All others are
                // logged and rethrown wrapped with the command context, so callers see either kind
                // as a plain Exception.
                SysDebug.WriteDebugInfo("Aspirate Command - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:] Aspirate failed"));
            }
            finally
            {
                if (ProcessMode == EnumProcessMode.Runtime)
                {
                    // Runtimestop is null only outside Runtime. The real duration is compared with
                    // an estimate made of the flow time for the booked volume plus the pause.
                    if (Runtimestop != null)
                    {
                        Runtimedurationms = Runtimestop.ForceStopInternal();
                        Runtimevol = (float)Runtimestop.m_extraInfo;
                        float Tvmes = WF_RUN_TIME.FlowToTime(aspirateFlowrate, Runtimevol);
                        float estimatedMsTime = Tvmes + aspiratePause;
                        Runtimestop.Stop(Runtimestop.Make_RealVsEstimate_ComparisonString("Aspirate() in AspirateCommands.cs", estimatedMsTime, Runtimedurationms), 0);
                    }
                }
                OnExecuted();
            }
        }

        /// <summary>
        /// Books an aspirate of aspirateVolume µL. It validates the inputs, adds the volume to
        /// ActiveTool, debits the tube selected by CurrentObjIndex, then logs and records a
        /// workflow report event. A null group is treated as the wash station, so only the tool
        /// changes. It throws before changing anything when the rack position is not an input type,
        /// the tool volume is negative or the request is negative.
        /// </summary>
        public void UpdateVolumes(TaskData.AspDispType type, wfDeckGroup tubeGroup, float aspirateVolume)
        {
            if (tubeGroup != null)
            {
                // The rack's current position is accepted only when it matches one of the input
                // object types or a DNI or DLI port, passed together as one joined type list.
                if (tubeGroup.CurrentRack.IsType(_STR.Cat(ObjectHelper.GetAllInputObjects(), "DNI_PORT", "DLI_PORT", "", "", "", "", "", "", "", "", "", "", ""), tubeGroup.CurrentPosIndex, true) == false)
                {
                    //
                    //  Non-input port type.
                    //
                    string MsgError = string.Format("{0}The Group {1} is not a valid input group for aspiration. Please select a valid deck group to aspirate.", Environment.NewLine, tubeGroup.GroupIndex);
                    SysDebug.WriteDebugInfo(MsgError);
                    throw new Exception(MsgError);
                }
            }

            if (ActiveTool.ToolVolume < 0)
            {
                //
                //  A negative tool volume is unexpected behaviour
                //
                string MsgError = string.Format("{0}Unexpected error. The Tool: \"{1}\" contains {2}uL.{3}", Environment.NewLine, ActiveTool.Name, ActiveTool.ToolVolume, Environment.NewLine) +
                    "The Tool Volume cannot be negative. Please contact Tech Support.";
                SysDebug.WriteDebugInfo(MsgError);
                throw new Exception(MsgError);
            }

            if (aspirateVolume < 0)
            {
                string MsgError = string.Format("{0}Unexpected error. The system is trying to aspirate a negative volume {1}uL.{2}", Environment.NewLine, aspirateVolume, Environment.NewLine) +
                    "The volume to aspirate cannot be negative. Please contact Tech Support.";
                SysDebug.WriteDebugInfo(MsgError);
                throw new Exception(MsgError);
            }

            //  Update tool volume
            ActiveTool.ToolVolume += aspirateVolume;
            // An air draw replaces ToolAirVolume instead of adding to it, unlike
            // AspirateAir_Command, which accumulates.
            if (type == TaskData.AspDispType.Air)
                ActiveTool.ToolAirVolume = aspirateVolume;

            string sToolVol = "AspiratedVolume: " + aspirateVolume.ToString() + "ul, ToolVolume: " + ActiveTool.ToolVolume.ToString() + "ul";

            string sLogMessage, sMessage;
            // The Function type is checked first and only builds messages; no tube volume is
            // changed.
            if (type == TaskData.AspDispType.Function)
            {
                sLogMessage = string.Format("Aspirated {0}µl. ToolVolume: {1}µl", aspirateVolume, ActiveTool.ToolVolume);

                string sIndex = GetDeckObjectStringIndex(tubeGroup);

                string sName = "";
                if (tubeGroup.Name != string.Empty)
                {
                    sName = ": " + tubeGroup.Name;
                }

                sMessage = string.Format("Rack {0}: {1}, Group {2}{3}, {4}", tubeGroup.CurrentRack.Position, tubeGroup.CurrentRack.RackClass.Name, tubeGroup.GroupIndex, sName, sIndex);
            }
            else if (tubeGroup == null)      //  Wash Station
            {
                // Any other call with a null group is recorded as drawn from the wash station.
                sLogMessage = string.Format("Aspirated {0}µl from Wash Station. ToolVolume: {1}µl", aspirateVolume, ActiveTool.ToolVolume);
                sMessage = "Wash Station";
            }
            else if (type == TaskData.AspDispType.LapseObjs)
            {
                //  Want to force the index to zero for Interval Tube Lapse Sampling as it has to Aspirate Multiple Times from different tubes on the same deck group
                if (tubeGroup.CurrentObjIndex < 0)
                {
                    // A negative index means no tube is selected yet; it is clamped to the first
                    // tube so DeckObjects can be indexed.
                    tubeGroup.CurrentObjIndex = 0;
                }

                int iTubeIndex = tubeGroup.CurrentObjIndex;
                wfObj dObj = tubeGroup.DeckObjects[iTubeIndex];

                //  Update In Tube Volume
                float InTubeVol = dObj.InTubeVolume;
                float NewInTubeVol = InTubeVol - aspirateVolume;

                // The tube is never booked below the desired sample volume. With 300 µL in the
                // tube, a 250 µL draw and a desired volume of 100 µL, the result is raised from 50
                // to 100 µL.
                if (NewInTubeVol < taskVariables.SetDesiredSampleVolume)
                {
                    NewInTubeVol = taskVariables.SetDesiredSampleVolume;
                }

                #region --- Warning
                // This branch checks against MinTubeDeadVolume, while the multiple-dispense branch
                // checks against TubeDeadVolume.
                if (NewInTubeVol < (tubeGroup.MinTubeDeadVolume))
                {
                    float SetTubeVolume = dObj.SetTubeVolume;
                    bool isInputGroup = false;
                    // A group counts as input when its index appears in WorkflowSampleDeckGroups.
                    for (int i = 0; i < WorkflowSampleDeckGroups.Count; i++)
                    {
                        if (WorkflowSampleDeckGroups[i].index == tubeGroup.GroupIndex)
                        {
                            isInputGroup = true;
                            break;
                        }
                    }

                    float tubeCapValue = tubeGroup.CurrentRack.MaxTubeVolume - tubeGroup.TubeDeadVolume;

                    // A shortfall is an error for non-input groups and for input groups with a
                    // positive set tube volume. An input group with a set volume of zero fails
                    // only once its accumulated draws exceed MaxTubeVolume minus TubeDeadVolume:
                    // with 2000 and 100 the limit is 1900, so 1800 drawn plus 150 fails but 1700
                    // plus 150 passes. A negative set volume never fails here.
                    if ((isInputGroup && SetTubeVolume > 0)
                        || (isInputGroup == false) //  Not an input group
                        || (isInputGroup && (SetTubeVolume == 0 && (dObj.AccumulatedAspiratedVolume + aspirateVolume > tubeCapValue))))
                    {
                        SysDebug.WriteDebugInfo(string.Format("{0}µl could not be aspirated from the Tube {1} in Group {2} " +
                            "as the tube volume at this point is {3}µl and the tube dead volume is {4}µl.", aspirateVolume, iTubeIndex + 1, tubeGroup.GroupIndex, InTubeVol, tubeGroup.TubeDeadVolume));

                        // Even when the condition holds, the shortfall is only logged unless
                        // volume validation is enabled for the group, and the booking below then
                        // goes ahead.
                        if (tubeGroup.EnableVolumeValidaion != EnumEnableVolumeValidation.None)
                            throw new Exception(GetInsufficientVolumeErrorMsg(tubeGroup));
                    }
                }
                #endregion

                sLogMessage = string.Format("Aspirated {0}µl from Tube. ToolVolume: {1}µl", aspirateVolume, ActiveTool.ToolVolume);
                sMessage = "Sample";

                dObj.InTubeVolume = NewInTubeVol;

                // The aspirated tally grows and the dispensed tally shrinks by the same amount, so
                // liquid drawn back out of a tube is taken off what was dispensed into it.
                dObj.AccumulatedAspiratedVolume += aspirateVolume;
                dObj.AccumulatedDispensedVolume -= aspirateVolume;

                // The log uses the zero-based tube index, while the display message below adds
                // one.
                sLogMessage = string.Format("Aspirated {0}µl from Group {1} Tube {2}. InTubeVolume: {3}µl, TubeDeadVolume: {4}µl, ToolVolume: {5}µl",
                    aspirateVolume, tubeGroup.GroupIndex, iTubeIndex, tubeGroup.DeckObjects[iTubeIndex].InTubeVolume, tubeGroup.TubeDeadVolume, ActiveTool.ToolVolume);

                sMessage = string.Format("Rack {0}: {1}, Group {2}: '{3}', Tube {4}", tubeGroup.CurrentRack.Position, tubeGroup.CurrentRack.RackClass.Name, tubeGroup.GroupIndex, tubeGroup.Name, iTubeIndex + 1);

                //  Only report lower limit in reporting
                sToolVol += string.Format(", InTubeVolume: {0}ul, TubeDeadVolume: {1}ul", dObj.InTubeVolume, tubeGroup.MinTubeDeadVolume > -1 ? tubeGroup.MinTubeDeadVolume : tubeGroup.TubeDeadVolume);

                // Wash draws leave the tube's used flag unchanged.
                if (type != TaskData.AspDispType.Wash)                        //  Setting obj used flag
                {
                    dObj.ObjUsed = EnumObjUsed.Used;
                }

                // Both indexes record this group as the source for later commands.
                ActiveTool.PrevUsed_Group = tubeGroup.GroupIndex;
                ActiveTool.AspiratedFromGroupIndex = tubeGroup.GroupIndex;
                HighlightTube(tubeGroup, enum_TubeStatus.AspiratedTo);
            }
            else
            {                               //  Multiple-dispense mode.
                // Uses the same bookkeeping as the lapse branch but without the desired-volume
                // floor. InTubeVolume is simply reduced, so it can fall below the dead volume, or
                // below zero, when the check passes or validation is off.
                if (tubeGroup.CurrentObjIndex < 0)
                {
                    tubeGroup.CurrentObjIndex = 0;
                }

                //  Update In Tube Volume
                wfObj dObj = tubeGroup.DeckObjects[tubeGroup.CurrentObjIndex];
                string sIndex = GetDeckObjectStringIndex(tubeGroup);

                float InTubeVol = dObj.InTubeVolume;
                float NewInTubeVol = InTubeVol - aspirateVolume;

                #region --- Warning
                // The conditions below match the lapse branch, but the threshold is
                // TubeDeadVolume.
                if (NewInTubeVol < tubeGroup.TubeDeadVolume)
                {
                    float SetTubeVolume = dObj.SetTubeVolume;
                    bool isInputGroup = false;
                    for (int i = 0; i < WorkflowSampleDeckGroups.Count; i++)
                    {
                        if (WorkflowSampleDeckGroups[i].index == tubeGroup.GroupIndex)
                        {
                            isInputGroup = true;
                            break;
                        }
                    }

                    float tubeCapValue = tubeGroup.CurrentRack.MaxTubeVolume - tubeGroup.TubeDeadVolume;

                    if ((isInputGroup && SetTubeVolume > 0)
                        || !isInputGroup //  Not an input group
                        || (isInputGroup && (SetTubeVolume == 0 && (dObj.AccumulatedAspiratedVolume + aspirateVolume > tubeCapValue))))
                    {
                        SysDebug.WriteDebugInfo(string.Format("{0}µl could not be aspirated from the {1} in Group {2} " +
                            "as the tube volume at this point is {3}µl and the tube dead volume is {4}µl.", aspirateVolume, sIndex, tubeGroup.GroupIndex, InTubeVol, tubeGroup.TubeDeadVolume));

                        if (tubeGroup.EnableVolumeValidaion != EnumEnableVolumeValidation.None)
                            throw new Exception(GetInsufficientVolumeErrorMsg(tubeGroup));
                    }
                }
                #endregion

                dObj.InTubeVolume = NewInTubeVol;
                dObj.AccumulatedAspiratedVolume += aspirateVolume;
                dObj.AccumulatedDispensedVolume -= aspirateVolume;

                sLogMessage = string.Format("Aspirated {0}µl from Group {1} {2}. InTubeVolume: {3}µl, TubeDeadVolume: {4}µl, ToolVolume: {5}µl",
                    aspirateVolume, tubeGroup.GroupIndex, sIndex, tubeGroup.DeckObjects[tubeGroup.CurrentObjIndex].InTubeVolume, tubeGroup.TubeDeadVolume, ActiveTool.ToolVolume);

                string sName = "";
                if (tubeGroup.Name != string.Empty)
                {
                    sName = ": " + tubeGroup.Name;
                }

                sMessage = string.Format("Rack {0}: {1}, Group {2}{3}, {4}", tubeGroup.CurrentRack.Position, tubeGroup.CurrentRack.RackClass.Name, tubeGroup.GroupIndex, sName, sIndex);

                //  Only report lower limit in reporting
                sToolVol += string.Format(", InTubeVolume: {0}ul, TubeDeadVolume: {1}ul", dObj.InTubeVolume, tubeGroup.TubeDeadVolume);


                if (type != TaskData.AspDispType.Wash)                        //  Setting obj used flag
                {
                    dObj.ObjUsed = EnumObjUsed.Used;
                }

                ActiveTool.PrevUsed_Group = tubeGroup.GroupIndex;
                ActiveTool.AspiratedFromGroupIndex = tubeGroup.GroupIndex;
                HighlightTube(tubeGroup, enum_TubeStatus.AspiratedTo);
            }

            //  Wash states are only set during quick wash operations
            // (when the wash volume is less than needle volume)
            WashCommands.Instance.SetWashedState(EnumWashState.NotWashed);
            // Every booking first marks the tool as not washed, in every mode. In EMT the log line
            // goes to the volume validation output; in Runtime, pending report events are saved
            // first and the line goes to the run output; other modes write no line.
            if (ProcessMode == EnumProcessMode.EMT)
            {
                SysOutput.volumeValidationMode.AddLine(sLogMessage);
            }
            else if (ProcessMode == EnumProcessMode.Runtime)
            {
                _wfReportsService.SaveWFReportEvents();
                SysOutput.runMode.AddLine(sLogMessage);
            }

            if (ProcessMode == EnumProcessMode.EMT || ProcessMode == EnumProcessMode.Runtime)
            {
                // The report event pairs the location message with the volume summary built above.
                AddWFReportEvent(TaskProcedureAction.Aspirate, sMessage, sToolVol);
            }
        }

        /// <summary>
        /// Dispense the over aspirate volume with the same dispense volume.
        /// </summary>
        /// <param name="tubeGroup"></param>
        /// <param name="overAspirateVolume"></param>
        /// <param name="aspirateFlowrate"></param>
        /// <returns></returns>
        public CompletionCode DispenseOverAspirateVolume(wfDeckGroup tubeGroup, float overAspirateVolume, float aspirateFlowrate)
        {
            // Swaps the workflow procedure name for the duration of the over-aspirate dispense and
            // restores it in the finally block, so anything reading TaskProcedure during the
            // dispense sees the over-aspirate label. The volume goes back into the same group at
            // the aspirate flow rate, using the OverAspirate type.
            string strProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
            WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "Dispense Tool Over Aspirate Volume";

            try
            {
                return DispenseCommands.Instance.Dispense(TaskData.AspDispType.OverAspirate, tubeGroup, overAspirateVolume, aspirateFlowrate, 0, 1, false, false, false, 0f, false, true);
            }
            catch
            {
                strProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure;
                throw;
            }
            finally
            {
                WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = strProcedure;
            }
        }

        #endregion

        #region private methods

        /// <summary>
        /// Aspirate command for NCS syringe
        /// </summary>
        /// <param name="tubeGroup"></param>
        /// <param name="aspirateVolume"></param>
        /// <param name="aspirateFlowrate"></param>
        /// <param name="aspiratePause"></param>
        /// <param name="overAspirateVolume"></param>
        /// <param name="type"></param>
        /// <returns>CompletionCode</returns>
        private CompletionCode AspirateCommand(wfDeckGroup tubeGroup, float aspirateVolume, float aspirateFlowrate, float aspiratePause, float overAspirateVolume, TaskData.AspDispType type)
        {
            //  Calculate the syringe position to withdraw the volume
            int iStepPosition = LH_Syringe.Instance.AbsoluteStepPosition(aspirateVolume);

            //  Animate the Sampler to low position so tube can be seen
            if (tubeGroup != null)
            {
                // The animation payload holds the current plunger steps, the target steps, a
                // graphic source (group index, auxiliary wash index or air index) and the plunger
                // length in steps. Other null-group types send no animation.
                Graphic(EnumGraphicCommandID.MoveNeedle, new string[] {
                    string.Format("{0},{1},{2},{3}", TheSampler.PositionPSteps, iStepPosition,
                                        tubeGroup.GroupIndex, ActiveTool.ToolClass.PlungerLength * SamplerData.mm_to_PSteps) });
            }
            else if (type == TaskData.AspDispType.Wash)
            {
                Graphic(EnumGraphicCommandID.MoveNeedle, new string[] {
                    string.Format("{0},{1},{2},{3}", TheSampler.PositionPSteps, iStepPosition,
                                        GraphicSource.Aux1Index, ActiveTool.ToolClass.PlungerLength * SamplerData.mm_to_PSteps) });
            }
            else if (type == TaskData.AspDispType.Air)
            {
                Graphic(EnumGraphicCommandID.MoveNeedle, new string[] {
                    string.Format("{0},{1},{2},{3}", TheSampler.PositionPSteps, iStepPosition,
                                        GraphicSource.AirIndex, ActiveTool.ToolClass.PlungerLength * SamplerData.mm_to_PSteps) });
            }

            daltaRaSampler.Instance.GetPosition(true);    // Check sampler position

            //  Save Flow rate
            float Speed = ActiveTool.ConvertFlowRate_to_Speed(aspirateFlowrate);

            //  Wait for microtiter plate reaction time to elapse, if specified
            if (tubeGroup != null)
            {
                // Blocks until the current deck object's reaction time has elapsed, before any
                // plunger motion.
                WaitUntil(tubeGroup.CurrentDeckObj, TaskData.React.Time);
            }

            // Move the syringe to aspirate the requested volume
            float over_Volume = 0;
            float begin_Speed = 0;
            float set_Flowrate = 0;
            // AspirateMode 1 passes extra profile values to Step_P. The over volume is one tenth
            // of the tool's maximum but at least 500 µL (a 1000 µL tool uses 500, a 10000 µL tool
            // uses 1000), converted to mm. The start speed is 100 converted to mm, and the flow
            // rate is the tool's top default dispense rate. Other modes pass zeros.
            if (taskVariables.AspirateMode == 1)
            {
                float init_Volume = 500;
                float init_Speed = 100;
                float over_Volume_perc = ((float)ActiveTool.ToolClass.MaxVolume / 10);

                over_Volume = ActiveTool.ConvertVolumeTo_mm(over_Volume_perc < init_Volume ? init_Volume : over_Volume_perc);
                begin_Speed = ActiveTool.ConvertVolumeTo_mm(init_Speed);
                set_Flowrate = Convert.ToSingle(ActiveTool.ToolClass.GetParameter(EnumDispenseParameter.DefaultDispenseFlowrate.ToString()).HighHigh);
            }

            // Moves the plunger to the absolute step position for the volume. The volume is booked
            // only after this returns and passes both checks below, so a failed move throws
            // without changing tool or tube volumes.
            CompletionCode eCompletionCode = MoveCommands.Instance.Step_P(iStepPosition, Speed, -1000, taskVariables.AspirateMode, over_Volume, begin_Speed, set_Flowrate);

            if (eCompletionCode == CompletionCode.PlungerSkipSteps)
            {
                throw new Exception("[SAMPLER:]Aspirate Failed - Possible needle blockage");
            }
            else if ((int)(Math.Truncate((double)daltaRaSampler.Instance.mm_P)) == 70)
            {
                // A plunger reading whose whole part is exactly 70, such as 70.4, is reported as
                // the plunger not having moved; 69.9 or 71 pass.
                throw new Exception("Aspirate method failed to move the plunger (Plunger did not move from the home position)");
            }

            //	If Set Reaction After Aspirate is selected set time for Ready for Aspirate
            if (tubeGroup != null && taskVariables.SetReactionAfter == TaskData.React.Time && taskVariables.ReactionTime > 0)
            {
                // ReactionTime is in minutes: 5 gives a 300-second span, and the tube becomes
                // ready for its next aspirate that long after now.
                TimeSpan TempSpan = new TimeSpan(0, 0, 0, taskVariables.ReactionTime * 60);
                tubeGroup.CurrentDeckObj.ReadyforAspirate = DateTime.Now.Add(TempSpan);
            }

            //  Update Volumes
            UpdateVolumes(type, tubeGroup, aspirateVolume);


            //  Update tool cycles
            ActiveTool.PlungerCyclesIncrement();
            // Persists the tool's new cycle count and volume through the shared unit of work.
            ActiveTool.SaveChanges(SysData.UofW);

            //  Set the graphic back to show liquid in syringe barrel
            Graphic(EnumGraphicCommandID.HighlightAspirateRingsStart, new string[] { string.Format(",") });

            //  Add aspirate pause
            if (aspiratePause > 0)
            {
                PlungerPause(aspiratePause, true);
            }

            // Check for over aspirate volume
            if (overAspirateVolume > 0)
            {
                // If no aspirate pause ran, one unit of pause is added before pushing back the
                // over-aspirate volume, and another unit follows the dispense.
                if (aspiratePause == 0)
                {
                    PlungerPause(1, true);
                }
                DispenseOverAspirateVolume(tubeGroup, overAspirateVolume, aspirateFlowrate);
                PlungerPause(1, false);
            }

            return eCompletionCode;
        }

        /// <summary>
        /// Aspirate air
        /// </summary>
        /// <param name="tool"></param>
        /// <param name="aspirateVolume"></param>
        /// <param name="aspirateFlowrate"></param>
        /// <param name="aspiratePause"></param>
        public void AspirateAir(DbTool tool, float aspirateVolume, float aspirateFlowrate = -1, int aspiratePause = -1)
        {
            //  Initialize aspirate flow rate and aspirate pause if not specified
            if (aspirateFlowrate == -1)
                aspirateFlowrate = SysData.UofW.Settings.GetSingle(EnumVarName.SafeHeightAspFlowrate.ToString()).SingleValue;

            // Arguments of -1 are replaced by the safe-height aspirate flow rate and pause from
            // settings, so -1 itself can never reach the command.
            if (aspiratePause == -1)
                aspiratePause = SysData.UofW.Settings.GetSingle(EnumVarName.SafeHeightAspPause.ToString()).IntegerValue;

            AspirateAir_Command(tool, aspirateVolume, aspirateFlowrate, aspiratePause);
        }

        /// <summary>
        /// Aspirate Air_Command
        /// </summary>
        /// <param name="tool"></param>
        /// <param name="aspirateAirGap"></param>
        /// <param name="aspirateFlowrate"></param>
        /// <param name="aspiratePause"></param>
        public void AspirateAir_Command(DbTool tool, float aspirateAirGap, float aspirateFlowrate, float aspiratePause)
        {
            // Draws an air gap into the given tool without touching any tube. Outside Runtime it
            // only prints the description. Otherwise it withdraws an inserted needle, moves the
            // plunger and adds the gap to both the tool volume and the air volume before saving.
            try
            {
                OnExecuting();

                //
                //  Print the command description for the aspirate air function
                //
                Description($"Aspirate a {aspirateAirGap} µL air gap");

                AntiDripCommands.Instance.AspirateAntiDripVolume = false;

                if (ProcessMode != EnumProcessMode.Runtime)
                {
                    return;
                }

                // A positive insert length means the needle is still in a well, so it is extracted
                // first and the gap is drawn with the needle out of the well.
                if (ActiveInfo_NeedleInsertLength > 0)   // Had been needle inserted into a well
                {
                    ToolCommands.Instance.ExtractNeedle(false, true, false, false);
                }

                //  Calculate the syringe position to withdraw the volume
                int iStepPosition = LH_Syringe.Instance.AbsoluteStepPosition(aspirateAirGap);

                //  Animate the Sampler
                Graphic(EnumGraphicCommandID.MoveNeedle, new string[] { string.Format("{0}, {1}, Air,{2}", TheSampler.PositionPSteps, iStepPosition, tool.ToolClass.PlungerLength * SamplerData.mm_to_PSteps) });

                //  Save Flow rate
                float Speed = ActiveTool.ConvertFlowRate_to_Speed(aspirateFlowrate);

                //  [NEW#2012071066] Move the syringe to add the air gap
                MoveCommands.Instance.Step_P(iStepPosition, Speed, -1000, 0, 0, 0, 0);

                //  Redo graphic
                Graphic(EnumGraphicCommandID.None);

                //  Update tool info
                tool.ToolVolume = tool.ToolVolume + aspirateAirGap;

                // Unlike UpdateVolumes, the air volume accumulates here. The step position and
                // speed were computed through LH_Syringe and ActiveTool, while the volumes are
                // booked to tool.
                tool.ToolAirVolume += aspirateAirGap;
                tool.PlungerCyclesIncrement();
                tool.SaveChanges(SysData.UofW);
            }
            catch (Exception ex)
            {
                // Errors are logged and wrapped; unlike Aspirate, there is no special case for
                // aborted exceptions.
                SysDebug.WriteDebugInfo("Aspirate air gap - " + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]Aspirate AirGap Command failed"));
            }
            finally
            {
                OnExecuted();
            }
        }

        /// <summary>
        /// The rack position is shown one higher, so position 0 appears as 1. The stated
        /// inaccessible volume is TubeDeadVolume, even when the lapse branch checked against
        /// MinTubeDeadVolume.
        /// </summary>
        public string GetInsufficientVolumeErrorMsg(wfDeckGroup tubeGroup)
        {
            return string.Format("{0}{0}Insufficient Volume in Input Vial.{0}There is insufficient volume in Group {1} " +
                "located in {2} at deck position {3}.{0}{0}Please increase the volume in the tube(s) or add additional tubes to the group." +
                "{0}Note: The volume not accessible by the needle in this tube is {4}µL.",
                Environment.NewLine, tubeGroup.GroupIndex, tubeGroup.CurrentRack.RackClass.Name, tubeGroup.CurrentRack.Position + 1, tubeGroup.TubeDeadVolume);
        }

        #endregion

    }
}
