using System;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    /// <summary>
    /// Commands of the Luer tools: a syringe whose tip is a Luer fitting. It is picked up, parked,
    /// washed, primed and emptied as a syringe (LH_Syringe). What it adds is the fitting: it is
    /// pushed onto a port or the current object of a group instead of inserting a needle, and it
    /// carries a subtool (an SPE cartridge, a filter or a needle) taken from a rack.
    /// </summary>
    public class LH_Luer : CommandBase, IDisposable
    {
        /// <summary>Returned by MeasureSubToolLengthDelta when the probe saw no subtool tip.</summary>
        public const float K_NO_TOUCH = -200f;
        private const float K_TOUCH_RANGE = 3f;
        private const float K_TOUCH_STEP = 0.1f;
        /// <summary>Subtool class of an SPE cartridge on a Luer fitting.</summary>
        public const string K_SPE_CARTRIDGE = "0909";

        static LH_Luer m_instance = null;

        public static LH_Luer Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new LH_Luer();
                }
                AppGlobals.MyActiveCommand = "LH_Luer";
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
        /// The Luer-connect tool: it joins ports by its fitting and carries no subtool; otherwise it
        /// is the Luer tool.
        /// </summary>
        public class Connect : CommandBase, IDisposable
        {
            static Connect m_instance = null;

            public static Connect Instance
            {
                [MethodImpl(MethodImplOptions.Synchronized)]
                get
                {
                    if (m_instance == null)
                    {
                        m_instance = new Connect();
                    }
                    AppGlobals.MyActiveCommand = "LH_Luer.Connect";
                    return m_instance;
                }
            }

            public ToolData.FootPositions GetFootPositions(EnumFootPosition footMode, float rotationPos = -1, DbTool tool = null)
            {
                return LH_Luer.Instance.GetFootPositions(footMode, rotationPos, tool);
            }

            public CompletionCode WashCommand(float washVolume, float washAspirateFlowrate, float washDispenseFlowrate, int washCycles, float washPause)
            {
                return LH_Luer.Instance.WashCommand(washVolume, washAspirateFlowrate, washDispenseFlowrate, washCycles, washPause);
            }

            public CompletionCode PrimeCommand(wfDeckGroup primeSourceGroup, wfDeckGroup primeOutputGroup, TaskVariables tv, int primeCyclesForRefills, bool refillingSyringe)
            {
                return LH_Luer.Instance.PrimeCommand(primeSourceGroup, primeOutputGroup, tv, primeCyclesForRefills, refillingSyringe);
            }
        }

        #region Syringe commands

        public CompletionCode PickupCommand(int toolPosition)
        {
            return LH_Syringe.Instance.PickupCommand(toolPosition);
        }

        /// <summary>
        /// A subtool still on the fitting goes back to its rack first.
        /// </summary>
        public CompletionCode ParkCommand(int toolPosition, bool checkWash = true)
        {
            if (ActiveInfo_SubToolClassID != "0000")
            {
                ReplaceSPEInRack(ActiveSubToolGroup);
            }
            return LH_Syringe.Instance.ParkCommand(toolPosition, checkWash);
        }

        public CompletionCode WashCommand(float washVolume, float washAspirateFlowrate, float washDispenseFlowrate, int washCycles, float washPause)
        {
            return LH_Syringe.Instance.WashCommand(washVolume, washAspirateFlowrate, washDispenseFlowrate, washCycles, washPause);
        }

        public CompletionCode RinseCommand(float seconds, bool withMoveToWash)
        {
            return LH_Syringe.Instance.RinseCommand(seconds, withMoveToWash);
        }

        public CompletionCode PrimeCommand(wfDeckGroup primeSourceGroup, wfDeckGroup primeOutputGroup, TaskVariables tv, int primeCyclesForRefills, bool refillingSyringe)
        {
            return LH_Syringe.Instance.PrimeCommand(primeSourceGroup, primeOutputGroup, tv, primeCyclesForRefills, refillingSyringe);
        }

        /// <summary>
        /// The fitting has no needle to put into the waste, so needleWasteInsert is not used.
        /// </summary>
        public CompletionCode EmptyTool_Luer(bool andInsert, float needleWasteInsert = -1, float rinseSeconds = 0, float needleRinseInsert = -1,
            float volume = -1, TaskVariables.VarTypes varType = TaskVariables.VarTypes.ResidualVolume)
        {
            return LH_Syringe.Instance.EmptyTool_Syringe(andInsert, rinseSeconds, needleRinseInsert, volume, varType);
        }

        public ToolData.FootPositions GetFootPositions(EnumFootPosition footMode, float rotationPos = -1, DbTool tool = null)
        {
            return LH_Syringe.Instance.GetFootPositions(footMode, rotationPos, tool);
        }

        /// <summary>
        /// Throws when one syringe cycle cannot hold the volume.
        /// </summary>
        public void SingleCycleSyringeVolumeCheck(float volume)
        {
            if (ActiveTool != null && volume > ActiveTool.ToolClass.MaxVolume)
            {
                throw new StoppedException(string.Format("ABORT The volume of {0} µL does not fit one cycle of the {1} (maximum {2} µL)",
                    volume, ActiveTool.Name_SafeGet(), ActiveTool.ToolClass.MaxVolume));
            }
        }

        #endregion

        #region Fitting

        /// <summary>
        /// Pushes the fitting onto the current object of the group: a fast approach to 6 mm
        /// above it, a slow touch, then down by the engagement length plus the Luer compression.
        /// </summary>
        public CompletionCode Engage(wfDeckGroup dg)
        {
            if (ProcessMode != EnumProcessMode.Execute)
                return CompletionCode.Success;

            TheSampler.GetPosition(true);
            float top = dg.CurrentRack.ObjHeight;
            if (dg.CurrentObjIndex > -1)
                top = ((wfObj)dg.DeckObjects[dg.CurrentObjIndex]).ObjHeight;

            float engagement = ActiveTool.ToolClass.ToolEndToConnectionPointLength + ActiveTool.ToolClass.SubToolEngagementLengthDeviation;
            float compression = SysData.UofW.Settings.GetSingle("Default_Luer_Compression").SingleValue;
            CompletionCode cc = PushOn(top, engagement + compression);
            if (cc == CompletionCode.SUCCESS)
            {
                ActiveToolConnectedGroup = dg;
                ActiveInfo_NeedleInsertLength = engagement + compression;
                NeedleInserted = true;
            }
            return cc;
        }

        /// <summary>
        /// Lifts the fitting off what it is pushed onto, to the tool pre-pickup height.
        /// </summary>
        public CompletionCode Extract()
        {
            if (ProcessMode != EnumProcessMode.Execute)
                return CompletionCode.Success;

            CompletionCode cc = MoveCommands.Instance.MultiMove(Z: m_Tool_PrePickup_Z, Zspeed: Speed.Z * 0.5f);
            if (cc == CompletionCode.SUCCESS)
            {
                ActiveInfo_NeedleInsertLength = 0;
                ActiveInfo_PiercerInsertLength = 0;
                NeedleInserted = false;
            }
            return cc;
        }

        private CompletionCode PushOn(float topAboveDeck, float depth)
        {
            float z = Z_At_ToolTipAboveDeck(topAboveDeck + 6);
            CompletionCode cc = MoveCommands.Instance.MultiMove(Z: z, Zspeed: Speed.Z * 0.5f);
            if (cc == CompletionCode.SUCCESS)
                cc = MoveCommands.Instance.MultiMove(Z: Z_At_ToolTipAboveDeck(topAboveDeck), Zspeed: Speed.Z * 0.1f);
            if (cc == CompletionCode.SUCCESS)
                cc = MoveCommands.Instance.MultiMove(Z: Z_At_ToolTipAboveDeck(topAboveDeck - depth), Zspeed: Speed.Z * 0.1f);
            return cc;
        }

        #endregion

        #region Subtools

        private bool ActiveToolIsLuer()
        {
            if (ActiveTool == null)
                return false;
            ToolData.EnumToolType type = ActiveTool.ToolClass.ToolType;
            return type == ToolData.EnumToolType.LH_Luer || type == ToolData.EnumToolType.LH_LuerFilter;
        }

        /// <summary>
        /// Before an aspirate: the Luer tool carries the subtool the task names, taken from the
        /// group of subtools; any other subtool goes back first. Other tools carry none, so they
        /// are left as they are.
        /// </summary>
        public void ManageAspirateSubTool(wfDeckGroup sourceGroup, wfDeckGroup subToolGroup, string aspirateSubToolClassID)
        {
            if (!ActiveToolIsLuer())
                return;

            if (ActiveInfo_SubToolClassID != "0000" && ActiveInfo_SubToolClassID != aspirateSubToolClassID)
                ReplaceSPEInRack(ActiveSubToolGroup);

            if (ActiveInfo_SubToolClassID == "0000" && aspirateSubToolClassID != "0000" && subToolGroup != null)
            {
                if (PickupSPE(subToolGroup, aspirateSubToolClassID) != CompletionCode.SUCCESS)
                    throw new StoppedException(string.Format("STOPPED The subtool could not be picked up from the rack at position {0}", subToolGroup.StartPos));
            }
        }

        /// <summary>
        /// Wash and prime run through the bare fitting, so a Luer tool's subtool goes back first.
        /// </summary>
        public void ManageWashAndPrimeSubTool(wfDeckGroup outputGroup)
        {
            if (!ActiveToolIsLuer())
                return;

            if (ActiveInfo_SubToolClassID != "0000")
                ReplaceSPEInRack(ActiveSubToolGroup);
        }

        /// <summary>
        /// Pushes the fitting onto the next cartridge of the group, where it sits in the rack, and
        /// gives the height of the cartridge top.
        /// </summary>
        public void EngageSPECartridge(wfDeckGroup dg, ref float subtoolTop)
        {
            EngageSPECartridge(dg, ref subtoolTop, K_SPE_CARTRIDGE);
        }

        private CompletionCode EngageSPECartridge(wfDeckGroup dg, ref float subtoolTop, string subToolClassID)
        {
            Description(string.Format("Engage the next SPE cartridge from the SPE rack at position {0} to the tool", dg.StartPos));

            if (ProcessMode != EnumProcessMode.Execute)
                return CompletionCode.SUCCESS;

            if (WorkflowRunSubToolTouchOffEnabled == false || dg.CurrentObjIndex < 0)
            {
                dg.AllowSetNextObject = true;
                CompletionCode gc = TubeCommands.Instance.GotoNextObject(dg);
                if (gc != CompletionCode.Success)
                    return gc;
            }
            else
            {
                TubeCommands.Instance.GotoCurrentObject(dg, false);
            }

            int currentPos = 0;
            DbRack rackPos = null;
            GetPhysicalTranslation(dg, dg.CurrentObjIndex, out rackPos, out currentPos);
            dg.CurrentPosIndex = currentPos;

            TheSampler.GetPosition(true);
            subtoolTop = ((wfObj)dg.DeckObjects[dg.CurrentObjIndex]).ObjHeight;
            float engagement = SysData.UofW.SubToolClasses.GetSingle(subToolClassID).SubToolConnectorLength
                + ActiveTool.ToolClass.ToolEndToConnectionPointLength + ActiveTool.ToolClass.SubToolEngagementLengthDeviation;
            float compression = SysData.UofW.Settings.GetSingle("Default_Luer_Compression").SingleValue;
            CompletionCode cc = PushOn(subtoolTop, engagement + compression);
            if (cc == CompletionCode.SUCCESS)
                UpdateActiveSubToolData(subToolClassID, dg, rackPos.Position, SubToolStatus.EngagedInRack);
            return cc;
        }

        /// <summary>
        /// Engages the next cartridge of the group and lifts it out of the rack on the fitting.
        /// </summary>
        public CompletionCode PickupSPE(wfDeckGroup dg)
        {
            return PickupSPE(dg, K_SPE_CARTRIDGE);
        }

        private CompletionCode PickupSPE(wfDeckGroup dg, string subToolClassID)
        {
            float top = 0;
            CompletionCode cc = EngageSPECartridge(dg, ref top, subToolClassID);
            if (cc != CompletionCode.SUCCESS || ProcessMode != EnumProcessMode.Execute)
                return cc;

            cc = MoveCommands.Instance.MultiMove(Z: m_Tool_PrePickup_Z, Zspeed: Speed.Z * 0.5f);
            if (cc == CompletionCode.SUCCESS)
                dg.DeckObjects[dg.CurrentObjIndex].SubToolStatus = SubToolStatus.PickedUp;
            return cc;
        }

        /// <summary>
        /// Puts the subtool on the fitting back in its slot and leaves it there: over the slot,
        /// down until it sits, then the fitting is pulled off it.
        /// </summary>
        public CompletionCode ReplaceSPEInRack(wfDeckGroup dg)
        {
            if (dg == null || ActiveInfo_SubToolClassID == "0000")
                return CompletionCode.SUCCESS;

            if (ProcessMode == EnumProcessMode.Execute)
            {
                if (ActiveInfo_NeedleInsertLength != 0)
                    Extract();
                TubeCommands.Instance.GotoCurrentObject(dg, false);
                TheSampler.GetPosition(true);
                float top = ((wfObj)dg.DeckObjects[dg.CurrentObjIndex]).ObjHeight;
                CompletionCode cc = MoveCommands.Instance.MultiMove(Z: Z_At_ToolTipAboveDeck(top - ActiveSubToolClass.SubToolLength), Zspeed: Speed.Z * 0.1f);
                if (cc != CompletionCode.SUCCESS)
                    return cc;
                cc = MoveCommands.Instance.MultiMove(Z: m_Tool_PrePickup_Z, Zspeed: Speed.Z * 0.5f);
                if (cc != CompletionCode.SUCCESS)
                    return cc;
            }
            UpdateActiveSubToolData("0000", dg, -1, SubToolStatus.Disengaged);
            return CompletionCode.SUCCESS;
        }

        /// <summary>
        /// Drops the subtool on the fitting into the waste: the fitting goes down into the waste
        /// station and is lifted out without it.
        /// </summary>
        public CompletionCode DiscardSubTool(string subToolClassID)
        {
            if (ActiveInfo_SubToolClassID != subToolClassID)
                return CompletionCode.SUCCESS;

            if (ProcessMode == EnumProcessMode.Execute)
            {
                CompletionCode cc = ToolCommands.Instance.MoveToolToWaste(true);
                if (cc != CompletionCode.Success)
                    return cc;
                cc = Extract();
                if (cc != CompletionCode.SUCCESS)
                    return cc;
            }
            UpdateActiveSubToolData("0000", ActiveSubToolGroup, -1, SubToolStatus.Disengaged);
            return CompletionCode.SUCCESS;
        }

        #endregion

        #region Touch-off probe

        /// <summary>
        /// The digital input the installed touch-off probe accessory is configured on (its input
        /// port), None when there is none.
        /// </summary>
        public daltaRaSampler.EnumHardware GetTouchOffProbePortAsEnumHardwareConstant()
        {
            DbAccessory probe = Accessories.Instance.GetTouchOffProbe();
            return probe == null ? daltaRaSampler.EnumHardware.None : TheSampler.GetDigitalIOPort(probe.InputPort);
        }

        /// <summary>
        /// Lowers the subtool on the fitting onto the touch-off probe over the rack at rackPos, in
        /// 0.1 mm steps from 3 mm above where a subtool of its nominal length would touch to 3 mm
        /// below, until the probe reads a touch. Gives how much longer (positive) or shorter than
        /// nominal the subtool is, or K_NO_TOUCH when nothing touched. withRetract lifts the tool
        /// back to the pre-pickup height afterwards.
        /// </summary>
        public float MeasureSubToolLengthDelta(int rackPos, bool showStatus, bool withRetract)
        {
            if (showStatus)
                GraphicStatus("Measuring the subtool length on the touch-off probe");

            float delta = K_NO_TOUCH;
            float probeTop = DeckData.gWFRacks[rackPos].ObjHeight;
            float nominal = ActiveSubToolClass == null ? 0 : ActiveSubToolClass.SubToolLength;

            TheSampler.GetPosition(true);
            for (float d = K_TOUCH_RANGE; d >= -K_TOUCH_RANGE; d -= K_TOUCH_STEP)
            {
                if (MoveCommands.Instance.MultiMove(Z: Z_At_ToolTipAboveDeck(probeTop + nominal + d), Zspeed: Speed.Z * 0.1f) != CompletionCode.SUCCESS)
                    break;
                if (TheSampler.GetHardware(daltaRaSampler.EnumHardware.TouchOffProbe) == "1")
                {
                    delta = -d;
                    break;
                }
            }

            if (withRetract)
                MoveCommands.Instance.MultiMove(Z: m_Tool_PrePickup_Z, Zspeed: Speed.Z * 0.5f);
            return delta;
        }

        public void AddTouchOffDataToWorkflowOutputAndDebug(float nominalLength, float lengthDelta)
        {
            string data = lengthDelta == K_NO_TOUCH
                ? string.Format("Nominal subtool length {0} mm; no touch on the touch-off probe", nominalLength)
                : string.Format("Nominal subtool length {0} mm; measured {1} mm (delta {2} mm)", nominalLength, nominalLength + lengthDelta, lengthDelta);
            AddWFReportEvent("SubToolTouchOff", ActiveInfo_SubToolClassID, data);
            SysDebug.WriteDebug(data);
        }

        public void ShowSubtoolLengthFailureMsg(string msg, wfDeckGroup dg)
        {
            string text = string.Format("{0}\nSubtool at position {1} of the rack at deck position {2}.", msg, dg.CurrentObjIndex + 1, dg.CurrentRack.Position);
            Graphic(EnumGraphicCommandID.ModalMessageCommand, new string[] { string.Format("{0},Ok", text) });
        }

        /// <summary>
        /// Stops the run when a measured subtool length is outside the class's length tolerance.
        /// </summary>
        public void CheckSubToolLength(float measuredLength, wfDeckGroup dg)
        {
            if (ActiveSubToolClass == null)
                return;
            float tolerance = SysData.UofW.Settings.GetSingle("TouchOffProbe_TouchTolerance").SingleValue;
            if (Math.Abs(measuredLength - ActiveSubToolClass.SubToolLength) > tolerance)
            {
                string msg = string.Format("Subtool length {0} mm is outside {1} ± {2} mm", measuredLength, ActiveSubToolClass.SubToolLength, tolerance);
                ShowSubtoolLengthFailureMsg(msg, dg);
                throw new StoppedException("STOPPED " + msg);
            }
        }

        #endregion
    }
}
