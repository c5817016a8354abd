using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;

using TelroLix.Core;

using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    /// <summary>
    /// Process-wide command object reached through Instance: it is built on first read and lives
    /// until Instance is assigned, which disposes it. Besides the instance, the only field declared
    /// here is the static forcedTubeScan, which ScanRackForTubes sets true just around its
    /// GotoSetup call so that GotoSetup probes even when tube detection is switched off in
    /// settings.
    /// </summary>
    public class TubeCommands : CommandBase, IDisposable
    {
        #region Intrinsic Methods

        /// <summary>
        /// Result of a tube-height probe, returned by Detect_TubeHeight and ScanRacksForTubeTop.
        /// </summary>
        public class TubeHeight
        {
            /// <summary>
            /// Starts as SUCCESS in a probe and becomes TUBE_HEIGHT_ERROR when errCode is non-zero,
            /// TUBE_NOT_DETECTED when nothing was touched, or MISSING_TUBE when the tube index lies
            /// past the group.
            /// </summary>
            public CompletionCode completionCode;
            /// <summary>
            /// Written only when the probed height falls inside the low..high window; on a height
            /// error or a missed tube it keeps the float default of 0.
            /// </summary>
            public float height;
            /// <summary>
            /// 0 means in range, 3 above the high bound, 1 below the low bound, and 2 below the low
            /// bound on an uncapped rack where the reading matches the default height minus the cap
            /// thickness within Compare.IsSame's tolerance, which the dialog reports as possibly
            /// uncapped.
            /// </summary>
            public int errCode;
        }

        public enum enumAliquot
        {
            Single = 0,
            Multi = 1
        }

        #endregion Intrinsic Methods

        #region TubeCommands Intrinsic Properties

// ReSharper disable once InconsistentNaming
        private static bool forcedTubeScan;

        /// <summary>
        /// The TubeCommands is a singleton class.
        /// </summary>
        private static TubeCommands m_instance;

        /// <summary>
        /// Access point of all tube methods within this class. It ensures only a single instance
        /// of this class is created. This method is thread protected.
        /// </summary>
        public static TubeCommands Instance
        {
            // MethodImplOptions.Synchronized on a static accessor locks on the type, so two
            // threads making the first read cannot both construct an instance; the setter takes
            // the same lock.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new TubeCommands();
                }
                // Every read, not only the first, marks TubeCommands as
                // AppGlobals.MyActiveCommand, so merely fetching Instance changes that global.
                AppGlobals.MyActiveCommand = "TubeCommands";
                return m_instance;
            }
            // The assigned value is ignored: any assignment, including null, disposes the current
            // instance and clears it, and the next read of Instance builds a new one.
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

        #endregion TubeCommands Intrinsic Properties

        #region TubeCommands Intrinsic Methods

        /// <summary>
        /// Walks forward from currentTube and returns the first index whose AvailableInTubeVolume
        /// is at least requiredVolume, or -1 at the end of the group; with singleSource only the
        /// starting tube is checked. Example: CurrentObjIndex 1, currentTube -1, required 100, tube
        /// 1 holding 50 and tube 2 holding 200 gives 2; with singleSource the same call gives -1.
        /// </summary>
        public int ReturnNextTubeWithVolume(wfDeckGroup dg, int currentTube, float requiredVolume, bool singleSource = false)
        {
            // For an accessory rack of class "7712" the method returns 1 before any volume is read
            // or the index is looked at.
            if (dg.IsAccessory && dg.RackClassID == "7712")
            {
                return 1;   // -- one source supports multiple dispense tubes
            }
            // -1 asks for the group's current object as the starting point; any other value is
            // used as given.
            if (currentTube == -1)
            {
                currentTube = dg.CurrentObjIndex;
            }
            while (true)
            {
                // The bound is tested before the volume is read, so AvailableInTubeVolume is never
                // called with an index past ObjectCount - 1.
                if (currentTube > dg.ObjectCount - 1)
                {
                    return -1;    // ? index of tube not found
                }
                if (dg.AvailableInTubeVolume(currentTube) >= requiredVolume)
                {
                    return currentTube;
                }
                if (singleSource)
                {
                    return -1;  //? index of tube not found
                }
                currentTube += 1;
            }
        }

        /// <summary>
        /// A negative CurrentObjIndex is clamped to 0 on the group itself, then a preselect move
        /// goes to that object with position reset on, so CurrentPosIndex follows the physical
        /// slot.
        /// </summary>
        public CompletionCode GotoCurrentObject(wfDeckGroup dg, bool showDescription = true)
        {
            CompletionCode objResults;
            if (dg.CurrentObjIndex < 0)
            {
                dg.CurrentObjIndex = 0;
            }
            objResults = GotoSetup(dg, dg.CurrentObjIndex, daltaRaSampler.MoveMode.Preselect, false, showDescription, true, false);
            return objResults;
        }

        /// <summary>
        /// Shortest form: preselect mode, description shown, and the index advanced only when the
        /// group allows it.
        /// </summary>
        public CompletionCode GotoNextObject(wfDeckGroup dg)
        {
            return GotoNextObject(dg, daltaRaSampler.MoveMode.Preselect);
        }

        /// <summary>
        /// forceIncrement is passed on as forceMove, so true advances to the next object even when
        /// AllowSetNextObject is false; updateIndex goes to NextDeckObj and index is forwarded as
        /// moveToIndex.
        /// </summary>
        public CompletionCode GotoNextObject(wfDeckGroup dg, bool updateIndex = true, int index = -1, bool forceIncrement = false, bool optionalSafetyMove = false)
        {
            return GotoNextObject(dg, daltaRaSampler.MoveMode.Preselect, false, forceIncrement, optionalSafetyMove, true, updateIndex, index);
        }

        /// <summary>
        /// Chosen mode with description shown, no forced advance, no optional safety move and
        /// moveToTube true.
        /// </summary>
        public CompletionCode GotoNextObject(wfDeckGroup dg, daltaRaSampler.MoveMode moveMode)
        {
            return GotoNextObject(dg, moveMode, false, false, false, true);
        }

        /// <summary>
        /// Steps the group to a usable object and moves there, looping until a move succeeds. Each
        /// pass may advance the index and then picks a path: a non-preselect mode moves with that
        /// mode, while preselect trusts objects already marked Found, full-scans objects never
        /// checked (NaN) and skips those marked NotFound. Any pass that neither breaks nor returns
        /// sets forceMove, so the next pass advances; the loop leaves on a successful move, on
        /// moveToTube false with a Found object, or with INTERNAL_ERROR when NextDeckObj returns
        /// -1.
        /// </summary>
        public CompletionCode GotoNextObject(wfDeckGroup dg, daltaRaSampler.MoveMode moveMode, bool hideDescription, bool forceMove = false, bool optionalSafetyMove = false, bool moveToTube = true, bool updateIndex = true, int moveToIndex = -1)
        {
            if (!hideDescription)
            {
                Description($"Move the tool to the next {dg.GroupObjType.ToLower()} in rack at position {dg.CurrentRack.Position + 1}");
            }
            CompletionCode objResults = 0;
            // Outside the two production modes nothing moves: CurrentObjIndex is reset to 0 and
            // the enum's zero value is returned.
            if (ProcessMode != EnumProcessMode.PRODUCTIONReal && ProcessMode != EnumProcessMode.PRODUCTIONDemo)
            {
                dg.CurrentObjIndex = 0;
                return (objResults);
            }
            CanPauseHere();
            do
            {
                // On the first pass the index advances only if the group allows it or the caller
                // forced it; otherwise the current object is retried. A -1 from NextDeckObj means
                // no object is left and ends the call with INTERNAL_ERROR.
                if (dg.AllowSetNextObject || forceMove)
                {
                    if (dg.NextDeckObj(updateIndex) == -1)
                    {
                        return (CompletionCode.INTERNAL_ERROR);
                    }
                }
                int tubeIndex = dg.CurrentObjIndex;

                // Cleared once the index is taken, so inside this loop later advances come only
                // from forceMove.
                dg.AllowSetNextObject = false;

                // A negative index is read as object 0 for this pass but is not written back to
                // the group.
                if (tubeIndex < 0)
                {
                    tubeIndex = 0;
                }

                // With matched dispense into a group that was dispensed to before, objects not
                // dispensed to are skipped: forceMove is set and continue re-enters the loop,
                // which then advances past them.
                if (MatchedDispense)
                {
                    if (dg.GroupPrevDispensed && !dg.DeckObjects[tubeIndex].ObjDispensed)
                    {
                        //-- the tubes have changed with the dispense, re-detect the current tube
                        dg.CurrentObjIndex = tubeIndex;
                        forceMove = true;
                        continue; //--> sync of tube
                    }
                }
                // Any mode other than Preselect goes straight to GotoSetup with that mode; a
                // failure drops to the bottom of the loop and moves on to the next object.
                if (moveMode != daltaRaSampler.MoveMode.Preselect)
                {
                    objResults = GotoSetup(dg, tubeIndex, moveMode, optionalSafetyMove, hideDescription, true, false);
                    if (objResults == CompletionCode.SUCCESS)
                    {
                        break; // -- tube has been located
                    }
                }
                else
                { //-- pre-select: see if the tube has been previously detected.
                    //-- if it has been selected, move to the position
                    if (dg.DeckObjects[tubeIndex].ObjFound != wfObj.EnumObjFound.Found)
                    {
                        // An object not yet Found in a capped or septum group, and not already
                        // marked NotFound, is taken as present without a scan and highlighted as
                        // found, so the next block moves to it.
                        if (dg.ObjCapped == EnumCapped.Capped || dg.ObjCapped == EnumCapped.Cap_Septum)
                        {
                            if (dg.DeckObjects[tubeIndex].ObjFound != wfObj.EnumObjFound.NotFound)
                            {
                                dg.DeckObjects[tubeIndex].ObjFound = wfObj.EnumObjFound.Found;  // -- pre-select exists, so do not do a tube scan.
                                HighlightTube(dg, enum_TubeStatus.Found, tubeIndex);
                            }
                        }
                    }

                    // A Found object either ends the call at once when moveToTube is false, or
                    // gets a preselect move; a failed preselect move falls through so the next
                    // object is tried.
                    if (dg.DeckObjects[tubeIndex].ObjFound == wfObj.EnumObjFound.Found)
                    {
                        if (!moveToTube)
                        {
                            return CompletionCode.SUCCESS;
                        }

                        objResults = GotoSetup(dg, tubeIndex, daltaRaSampler.MoveMode.Preselect, optionalSafetyMove, hideDescription, true, false);
                        if (objResults == CompletionCode.SUCCESS)
                        {
                            break; // -- tube has been located (or a multi-aspirate multi-tube move)
                        }
                    }

                    // An object never checked (NaN) is full-scanned during the move and, on
                    // success, marked Found and highlighted. On a miss GotoSetup has already
                    // marked it NotFound, so later passes skip it.
                    if (dg.DeckObjects[tubeIndex].ObjFound == wfObj.EnumObjFound.NaN)
                    {
                        objResults = GotoSetup(dg, tubeIndex, daltaRaSampler.MoveMode.FullScan, optionalSafetyMove, hideDescription, true, false);
                        if (objResults == CompletionCode.SUCCESS)
                        {
                            dg.DeckObjects[tubeIndex].ObjFound = wfObj.EnumObjFound.Found; // -- a single tube(not multi-tube) was detected during the move
                            HighlightTube(dg, enum_TubeStatus.Found, tubeIndex);
                            break; // -- tube has been located
                        }

                        // Audible signal that the scan missed, before the loop advances to the
                        // next object.
                        Sound.Beep(16000, 75);
                    }
                }
                // Reached by every pass that neither broke nor returned, so the following pass
                // moves past this object.
                forceMove = true;
            }   while (true);
            return (objResults);
        }


        /// <summary>
        /// Move to tube at index, optionally detecting the tube during the move.
        /// </summary>
        /// <param name="dg"></param>
        /// <param name="logicalTubeNumber"></param>
        /// <param name="moveMode"></param>
        /// <param name="optionalSafetyMove"></param>
        /// <param name="showDescription"></param>
        /// <param name="resetPosisiton"></param>
        /// <param name="doRescan"></param>
        /// <returns></returns>
        public CompletionCode GotoSetup(wfDeckGroup dg, int logicalTubeNumber, daltaRaSampler.MoveMode moveMode, bool optionalSafetyMove = false, bool showDescription = true , bool resetPosisiton = true, bool doRescan = false)
        {
            // Short form: outside the production modes it returns SUCCESS without moving;
            // otherwise it forwards with hideDescription false and fixedPos false, so the logical
            // index is translated to a rack and slot.
            if (ProcessMode != EnumProcessMode.PRODUCTIONReal && ProcessMode != EnumProcessMode.PRODUCTIONDemo)
            {
                return CompletionCode.SUCCESS; //-- no Pre-select in syringe test
            }

            return GotoSetup(dg, logicalTubeNumber, moveMode, false, optionalSafetyMove, showDescription, resetPosisiton, false, doRescan);
        }

        /// <summary>
        /// Moves the tool to one object of the group. The logical index becomes a rack and physical
        /// slot (or a slot on CurrentRack when fixedPos is set), a travel Z is chosen from the
        /// mode, the rack and what is already known about the tube, and GotoCommand makes the move.
        /// In FullScan mode the tube is then sensed and ObjFound set to Found or NotFound, with a
        /// workflow exception recorded for a missing tube. Returns SUCCESS, MISSING_TUBE, or
        /// COMMAND_FAILED for a null group.
        /// </summary>
        public CompletionCode GotoSetup(wfDeckGroup dg, int logicalTubeNumber, daltaRaSampler.MoveMode moveMode, bool hideDescription, bool optionalSafetyMove, bool showDescription = true, bool resetPosisiton = true, bool fixedPos = false, bool doRescan = false)
        {   // logical tube number is the tube, in a group of tubes, that will be used based on volume calculations.  It is the "sub-index" of i.

            if (ProcessMode != EnumProcessMode.PRODUCTIONReal && ProcessMode != EnumProcessMode.PRODUCTIONDemo)
            {
                return CompletionCode.SUCCESS; //-- no Pre-select in syringe test
            }
            CanPauseHere();
            if (dg == null)
            {
                Error("Invalid Deck Group");
                return CompletionCode.COMMAND_FAILED;
            }

            try
            {
                TheSampler.SetDetectTube(0);
                int physicalTubeNumber = 0;
                DbRack rack = null;
                // GetPhysicalTranslation maps the group-wide index into the rack that holds it and
                // the slot within that rack, since a group can run over several racks from
                // StartRack to EndRack.
                if (!fixedPos)
                {
                    GetPhysicalTranslation(dg, logicalTubeNumber, out rack, out physicalTubeNumber);
                }
                else
                {
                    physicalTubeNumber = logicalTubeNumber;
                    rack = dg.CurrentRack;
                }

                // With resetPosisiton the group's CurrentPosIndex follows the physical slot; the
                // demo branch below reads CurrentPosIndex into DemoRackFill.
                if (resetPosisiton)
                {
                    dg.CurrentPosIndex = physicalTubeNumber;
                }

                // Travel Z; it stays 0 for modes other than Preselect and FullScan.
                var zDistToGoUpToMove = 0f;
                float tubeHeight = rack.ObjHeight;
                // The caller's optional-safety choice is handed to ToolCommands for the move and
                // cleared after it; the skim branch below overrides it to true.
                ToolCommands.Instance.SafeToMove_Optional = optionalSafetyMove;
                bool objFound = false;
                // For other modes the tool first goes to the slot at Z 0 with NoPreSelect;
                // zDistToGoUpToMove stays 0, so the later GotoCommand repeats the move at Z 0 with
                // the caller's mode.
                if (moveMode != daltaRaSampler.MoveMode.Preselect && moveMode != daltaRaSampler.MoveMode.FullScan)
                {
                    GotoCommand(rack, physicalTubeNumber, 0, false, daltaRaSampler.MoveMode.NoPreSelect); // -- move up to safe spot
                }
                else if (moveMode == daltaRaSampler.MoveMode.Preselect || moveMode == daltaRaSampler.MoveMode.FullScan)
                {   //-- probe with alignment or just to a safety
                    // A septum cap or an installed accessory counts as holding a tube; otherwise
                    // any earlier result, Found or NotFound, counts as known, and only NaN leaves
                    // objFound false.
                    if (dg.ObjCapped == EnumCapped.Cap_Septum ||
                        dg.IsInstalledAccessory)
                    {
                        objFound = true; // -- a certain tube must be in the chute
                    }
                    else
                    {
                        objFound = dg.DeckObjects[logicalTubeNumber].ObjFound != wfObj.EnumObjFound.NaN;
                    }

                    // Moving to another rack lets Optimized_Zpos choose the travel height; staying
                    // on the active rack derives it from the tube height and turns on synchronised
                    // Z, which nothing here turns off again.
                    if (rack.Position != ActiveTool_DeckPos)
                    {
                        zDistToGoUpToMove = Optimized_Zpos(rack.Position, objFound, true, -1f);
                    }
                    else if (rack.Position == ActiveTool_DeckPos)
                    {
                        MoveCommands.UseSynchronisedZ = true;
                        // && binds tighter than ||, so this reads (FullScan and
                        // EnableTubeDetection, default true) or forcedTubeScan; forcedTubeScan
                        // alone selects the detect-offset height even in Preselect.
                        if (moveMode == daltaRaSampler.MoveMode.FullScan && SysData.UofW.Settings.GetBool("EnableTubeDetection", true) || forcedTubeScan)
                        {
                            // Base position minus tube height, minus the size of the rack class
                            // detect offset, minus the current foot position mm_F. Example:
                            // BasePos 200, tubeHeight 80, TubeDetectOffset -5, mm_F 20 gives 200 -
                            // 80 - 5 - 20 = 95; Math.Abs makes the offset's sign irrelevant.
                            zDistToGoUpToMove = DeckInfo.BasePos - tubeHeight
                                                                 - Math.Abs(rack.RackClass.TubeDetectOffset)
                                                                 - TheSampler.mm_F;
                        }
                        else
                        {
                            // Travel over tubes on the same rack is done with the optional safety
                            // move on, whatever the caller passed.
                            ToolCommands.Instance.SafeToMove_Optional = true;
                            // Only the local tubeHeight changes, not rack.ObjHeight. Example: a
                            // rack at position 17 with ObjHeight 40 is treated as 150 tall,
                            // raising the travel height by 110.
                            if (rack.Position > 15 && rack.ObjHeight < 150)
                            {
                                tubeHeight = 150; // -- chutes, stirrer need an estimate
                            }

                            // Skimming (capped tubes, a tube already known, or detection disabled)
                            // uses the rack's needle offset; an uncapped unknown tube with
                            // detection on uses the larger-margin detect offset formula instead.
                            if (CanSkimTubes(dg, objFound))
                            {
                                zDistToGoUpToMove = DeckInfo.BasePos - tubeHeight
                                                                     - Math.Abs(rack.RackClass.DefaultNeedleOffset)
                                                                     - TheSampler.mm_F;
                            }
                            else
                            {
                                zDistToGoUpToMove = DeckInfo.BasePos - tubeHeight
                                                                     - Math.Abs(rack.RackClass.TubeDetectOffset)
                                                                     - TheSampler.mm_F;
                            }
                        }
                    }
                }

                // Smaller Z is higher here, as GotoCommand lifts Z first whenever the target is
                // below mm_ZSet; taking the smaller of the two keeps the move from lowering the
                // tool before X and Y travel. Example: mm_ZSet 60 and a computed 95 gives 60.
                if (TheSampler.mm_ZSet < zDistToGoUpToMove)
                {
                    zDistToGoUpToMove = TheSampler.mm_ZSet;
                }
                // objFound is passed as forTubeDetect and moveMode as given, so GotoCommand can
                // apply its FullScan X shift.
                GotoCommand(rack, physicalTubeNumber, zDistToGoUpToMove, objFound, moveMode);
                // Cleared as soon as the move returns so later moves do not inherit the optional
                // safety setting.
                ToolCommands.Instance.SafeToMove_Optional = false;
                if (moveMode == daltaRaSampler.MoveMode.FullScan)
                {
                    // With detection disabled in settings and no forced scan, FullScan marks the
                    // tube Found without sensing and returns SUCCESS.
                    if (!SysData.UofW.Settings.GetBool("EnableTubeDetection", true) && !forcedTubeScan)
                    {
                        dg.DeckObjects[logicalTubeNumber].ObjFound = wfObj.EnumObjFound.Found; // -- nothing to pre-select, full scan disabled
                        HighlightTube(dg, enum_TubeStatus.Found, logicalTubeNumber);
                        return CompletionCode.SUCCESS;
                    }
                    //-- check to see if the tube was detected
                    if (Mode.IsDemo)
                    {
                        DemoRackFill.m_rackIndex = rack.Position;
                        DemoRackFill.m_posIndex = dg.CurrentPosIndex;
                    }
                    // A detected tube is marked Found and highlighted; on a rescan the workflow
                    // exception for this tube is removed, matched by the identical text
                    // CreateObjectMissingMsg builds for the same index and group.
                    if (ToolCommands.Instance.DetectTube(rack, 30, forcedTubeScan))
                    {
                        dg.DeckObjects[logicalTubeNumber].ObjFound = wfObj.EnumObjFound.Found; // -- a single tube(not multi-tube) was detected during the move
                        HighlightTube(dg, enum_TubeStatus.Found, logicalTubeNumber);
                        if (doRescan)
                        {
                            RemoveWorkflowException(CreateObjectMissingMsg(logicalTubeNumber, dg));
                        }
                        return CompletionCode.SUCCESS;
                    }
                    //-- tube not detected
                    dg.DeckObjects[logicalTubeNumber].ObjFound = wfObj.EnumObjFound.NotFound;
                    // The NotFound mark keeps GotoNextObject and the scanners from probing this
                    // tube again; the missing highlight and workflow exception are raised for it
                    // before MISSING_TUBE is returned.
                    HighlightTube(dg, enum_TubeStatus.Missing, logicalTubeNumber);
                    SetWorkflowException(CreateObjectMissingMsg(logicalTubeNumber, dg));
                    return CompletionCode.MISSING_TUBE;
                }
                return CompletionCode.SUCCESS;

            }
            catch (Exception ex)
            {
                // Rethrown as a plain Exception with the message only, so the original exception
                // type and stack are not carried to the caller.
                throw new Exception(ex.Message);
            }
            finally
            {
                // Runs for every exit inside the try, including the early returns; the mode check
                // and null check above return before the try and skip it.
                OnExecuted();
            }
        }

        /// <summary>
        /// Builds the 1-based missing-object text. Example: index 4 on a rack at Position 2 gives
        /// "The tube #5 is missing or not detected in &lt;class name&gt; at position 3". GotoSetup
        /// uses the same text both to set and to remove the workflow exception, so the two must
        /// stay identical for a given tube.
        /// </summary>
        public string CreateObjectMissingMsg(int objectIndex, wfDeckGroup dg, string objectName = "tube")
        {
            return $"The {objectName} #{objectIndex + 1} is missing or not detected in {dg.CurrentRack.RackClass.Name} at position {dg.CurrentRack.Position + 1}";
        }

        /// <summary>
        /// Decides whether a same-rack preselect move may travel at the needle-offset height. True
        /// for any group not uncapped, for a tube already known, or when EnableTubeDetection is
        /// off; false only for an uncapped group with detection on and the tube still NaN.
        /// </summary>
        private bool CanSkimTubes(wfDeckGroup tg, bool objFound)
        {
            if (tg.ObjCapped != EnumCapped.Uncap)
            {
                return true;
            }
            if (objFound)
            {
                return true;
            }
            if (!SysData.UofW.Settings.GetBool("EnableTubeDetection", true))
            {
                // Side effect: with detection disabled the group's current object, which may
                // differ from the tube GotoSetup is moving to, is marked Found.
                tg.DeckObjects[tg.CurrentObjIndex].ObjFound = wfObj.EnumObjFound.Found; // -- pre-select disabled

                HighlightTube(tg, enum_TubeStatus.Found, -1); //-- CurrentObj = -1 so uses a temp var.
                return true;
            }
            return false; // -- uncapped ports, tube detection is enabled.
        }

        /// <summary>
        /// Wraps a single volume in a one-element array, which later code reuses for every aliquot,
        /// and supplies empty PrimeVolumes when none are given; the move mode is Preselect.
        /// </summary>
        public VolData GotoReagentTube(EnumTaskType taskType, int targetAliquots, wfDeckGroup reagentGroup, wfDeckGroup dispenseToGroup, float reagentVolume, double needleInsert, PrimeVolumes pv = null, int cycle = 1, int startIndex = -1, bool SingleTube = false, bool showStatus = true)
        {
            float[] vols = {reagentVolume};
            if (pv == null)
            {
                pv = new PrimeVolumes();
            }
            return GotoReagentTube(taskType, targetAliquots, reagentGroup, dispenseToGroup, vols, needleInsert, daltaRaSampler.MoveMode.Preselect, pv, cycle, startIndex, SingleTube, showStatus);
        }

        /// <summary>
        /// Array form: one entry per destination tube, or one entry reused for all; pv is passed on
        /// as given, including null.
        /// </summary>
        public VolData GotoReagentTube(EnumTaskType taskType, int targetAliquots, wfDeckGroup reagentGroup, wfDeckGroup dispenseToGroup, float[] reagentVolume, double needleInsert, PrimeVolumes pv, int cycle = 1, int startIndex = -1, bool SingleTube = false, bool showStatus = true)
        {
            return GotoReagentTube(taskType, targetAliquots, reagentGroup, dispenseToGroup, reagentVolume, needleInsert, daltaRaSampler.MoveMode.Preselect, pv, cycle, startIndex, SingleTube, showStatus);
        }

        /// <summary>
        /// Finds a source tube in reagentGroup with enough volume for the next aliquots and moves
        /// to it. The loop calls CalculateReagentAliquots, classifies the result, and either
        /// finishes, steps to the next source tube, or throws an insufficient-volume exception. The
        /// chosen index becomes CurrentObjIndex and LastUsedObjIndex, and the returned VolData
        /// carries the aliquot count and total volume for the aspirate.
        /// </summary>
        private VolData GotoReagentTube(EnumTaskType taskType, int targetAliquots, wfDeckGroup reagentGroup, wfDeckGroup dispenseToGroup, float[] reagentVolume, double needleInsert, daltaRaSampler.MoveMode moveMode, PrimeVolumes pv, int cycle, int startIndex, bool SingleTube, bool showStatus = true)
        {
            VolData objVolData = new VolData();

            CanPauseHere();
            // Set before any mode check, so ToolCommands sees this group as its deck group even
            // when nothing moves.
            ToolCommands.Instance.m_DeckGroup = reagentGroup;
            // Outside production no source is searched; tube 0's volume decides between one and
            // two aliquots. Example: volumes {100}, ResidualVolume 20, InTubeVolume 250: two
            // aliquots need 220, which fits, giving 2 aliquots totalling 220; with 200 in the tube
            // it is 1 aliquot totalling 120.
            if (ProcessMode != EnumProcessMode.PRODUCTIONReal && ProcessMode != EnumProcessMode.PRODUCTIONDemo)
            {
                if (cycle == 0)
                {
                    Description($"Move to the next tube in Group {reagentGroup.GroupIndex} that contains {LiquidID}");
                }

                if (reagentGroup.DeckObjects[0].InTubeVolume >
                    NextVolumes(startIndex, 2, reagentVolume).totalVolume_Aliquots + ResidualVolume)
                {
                    objVolData.aliquots = 2;
                }
                else
                {
                    objVolData.aliquots = 1;
                }
                objVolData.totalVolume_Aliquots = NextVolumes(startIndex, objVolData.aliquots, reagentVolume).totalVolume_Aliquots + ResidualVolume;
                return objVolData;
            }
            if (showStatus && ProcessMode != EnumProcessMode.PRODUCTIONDemo)
            {
                GraphicStatus($"Moving to the next tube in rack at position {reagentGroup.CurrentRack.Position + 1} that contains {LiquidID}");
            }
            if (reagentGroup == null)
            {
                Error("Invalid reagent deck group");
                objVolData.completionCode = CompletionCode.COMMAND_FAILED;
                objVolData.errMsg = "Invalid reagent deck group";
                return objVolData;
            }

            int objResult = 0;	// -- -1 unexpected, 0 adjust source, 1 insufficient, 2 done
            bool keepCurrentIndex = false;
            do
            {
                // With volume validation off nothing is checked: the current object (negative read
                // as 0) supplies targetAliquots aliquots totalling the sum of all entries in
                // reagentVolume, and keepCurrentIndex stops the later overwrite of
                // CurrentObjIndex.
                if (reagentGroup.EnableVolumeValidaion == EnumEnableVolumeValidation.False)
                {
                    if (reagentGroup.CurrentObjIndex < 0)
                    {
                        reagentGroup.CurrentObjIndex = 0;
                    }
                    objVolData.sourceIndex = reagentGroup.CurrentObjIndex;
                    objVolData.aliquots = targetAliquots;
                    objVolData.totalVolume_Aliquots = reagentVolume.Sum();
                    keepCurrentIndex = true;
                    break;
                }

                // sourceTube -1 starts at CurrentObjIndex; in multi-tube mode
                // CalculateReagentAliquots may move on to later tubes by itself.
                objVolData = CalculateReagentAliquots(taskType, targetAliquots, reagentGroup, -1, !SingleTube, dispenseToGroup, reagentVolume, pv, startIndex);

                objResult = 0;
                // Single tube: fewer aliquots than the target, or none, is insufficient (1);
                // exactly the target is done (2); more than the target is unexpected (-1) and
                // throws below.
                if (SingleTube)
                {
                    if (objVolData.aliquots > 0)
                    {
                        if (objVolData.aliquots < targetAliquots)
                        {
                            objResult = 1;
                        }
                        else if (objVolData.aliquots == targetAliquots)
                        {
                            objResult = 2;
                        }
                        else
                        {
                            objResult = -1;
                        }
                    }
                    else
                    {
                        objResult = 1;
                    }
                }
                else
                {
                    // Multi tube: any aliquots finish the search. With none, a sourceIndex past
                    // the last object is insufficient; otherwise CurrentObjIndex steps by one and
                    // the loop retries, and stepping past the last object is insufficient.
                    if (objVolData.aliquots > 0)
                    {
                        objResult = 2;
                    }
                    else if (objVolData.sourceIndex > reagentGroup.DeckObjects.Count() - 1)
                    {
                        objResult = 1;
                    }
                    else
                    {
                        reagentGroup.CurrentObjIndex += 1;
                        if (reagentGroup.CurrentObjIndex > reagentGroup.DeckObjects.Count - 1)
                        {
                            objResult = 1;
                        }
                    }
                }

                if (objResult == -1)
                {
                    throw new Exception("Unexpected result during volume tracking.");
                }

                if (objResult == 1)
                {
                    // The detailed text, naming source and destination groups, rack classes,
                    // 1-based positions and the tube dead volume, goes only to the debug log; the
                    // thrown exception carries the shorter text from AspirateCommands.
                    string objErrorMsg = string.Format("{1}{0} Insufficient volume in: {0}deck group {2} (Group {3}) on {4} at deck position {5} (each tube as a dead volume of: {6}µl), {0} to dispense into: ",
                        Environment.NewLine, AppGlobals.INSUFFICIENT_REAGENT_FOR_ALIQUOTS, reagentGroup.Name, reagentGroup.GroupIndex,
                        reagentGroup.CurrentRack.RackClass.Name, reagentGroup.CurrentRack.Position + 1, reagentGroup.TubeDeadVolume);
                    if (dispenseToGroup != null)
                    {
                        objErrorMsg += $"{Environment.NewLine}deck group {dispenseToGroup.Name} (Group {dispenseToGroup.GroupIndex}) on {dispenseToGroup.CurrentRack.RackClass.Name} at deck position {dispenseToGroup.CurrentRack.Position + 1}.";
                    }
                    else
                    {
                        // A null destination group is written as the wash station in the log text.
                        objErrorMsg += "Wash Station";
                    }
                    SysDebug.WriteDebugInfo(objErrorMsg);
                    throw new Exception(AspirateCommands.Instance.GetInsufficientVolumeErrorMsg(reagentGroup));
                }
            }   while (objResult != 2);

            // In the validated path the group now points at the tube CalculateReagentAliquots
            // chose.
            if (!keepCurrentIndex)
            {
                reagentGroup.CurrentObjIndex = objVolData.sourceIndex;
            }

            // Moves with the mode passed down from the public overloads, Preselect; a failed move
            // is reported through Error with the 1-based tube number.
            if (GotoSetup(reagentGroup, reagentGroup.CurrentObjIndex, moveMode) != CompletionCode.SUCCESS)
            {
                Error(string.Format("Error moving to tube {0} of {1}", (reagentGroup.CurrentObjIndex) + 1, reagentGroup.Name));
                objVolData.completionCode = CompletionCode.COMMAND_FAILED;
            }
            // Recorded after the move attempt, with the tube index the group now points at.
            reagentGroup.LastUsedObjIndex = reagentGroup.CurrentObjIndex;
            objVolData.completionCode = CompletionCode.SUCCESS;
            return objVolData;
        }

        /// <summary>
        /// Sum of the next count volumes starting at startIndex
        /// </summary>
        /// <param name="startIndex"></param>
        /// <param name="count"></param>
        /// <param name="vols"></param>
        /// <returns></returns>
        public VolData NextVolumes(int startIndex, int count, float[] vols)
        {
            // Sums count volumes starting at startIndex, a negative start read as 0. A one-entry
            // array repeats vols[0] count times; a longer array reads vols[startIndex] to
            // vols[startIndex + count - 1], which must all exist. Example: {10, 20, 30} from 1
            // with count 2 gives 50 over 2 aliquots; {25} with count 3 gives 75 over 3.
            VolData objVolData = new VolData();

            if (startIndex < 0)
            {
                startIndex = 0;
            }
            for (int i = startIndex; i < startIndex + count; i++)
            {
                if(vols.Count() == 1)
                {
                    objVolData.totalVolume_Aliquots = objVolData.totalVolume_Aliquots + vols[0];
                    objVolData.aliquots += 1;
                }
                else
                {
                    //-- 0 means not to aliquot otherwise wizard will lose position
                    objVolData.totalVolume_Aliquots = objVolData.totalVolume_Aliquots + vols[i];
                    objVolData.aliquots += 1;
                }
            }

            return objVolData;
        }

        /// <summary>
        /// Acts on the CloseEppendorfLid setting text: "AFTER DISPENSE" closes the current tube's
        /// lid each call; "AT TASK COMPLETION" closes every tube's lid once the group is at its end
        /// object; any other value, or not yet at the end, returns the zero code without moving.
        /// </summary>
        public CompletionCode CLoseEppendorfTube(wfDeckGroup og)
        {
            if (CloseEppendorfLid == "AFTER DISPENSE")
            {
                return (Instance.CloseEppTubeLid(og));
            }
            else if (CloseEppendorfLid == "AT TASK COMPLETION")
            {
                if (og.IsAtEndObj(true))
                {
                    return (Instance.CloseEppTubeLid(og, true));
                }
            }
            return 0;
        }

        /// <summary>
        /// Picks the destination tube that can take dispenseVolume and sets CurrentObjIndex. From
        /// the current object it moves forward while InTubeVolume + dispenseVolume exceeds the
        /// maximum, and throws once the group runs out. Example: maximum 1500, tubes holding 1400
        /// and 200, dispense 300 from index 0: tube 0 would reach 1700, so tube 1 (500) is taken;
        /// with needReturnValue CurrentObjIndex is left at 0 and "Next" returned, otherwise it
        /// becomes 1 and "" is returned.
        /// </summary>
        public string TrackVolumeInDispense(wfDeckGroup outputGroup, float dispenseVolume, bool needReturnValue = false)
        {
            // if needReturnValue returns 'next' or 'current' else returns blank

            if (outputGroup.CurrentRack.RackClass.isOfPortType())
            {
                // Port-type racks have no fill limit to track, so volume tracking into one is
                // refused with a logged exception.
                string exceptionMessage = "Can't calculate max fill volume for rack " + outputGroup.CurrentRack.RackClass.Description + ".";
                SysDebug.WriteException(exceptionMessage);
                throw new Exception(exceptionMessage);
            }
            int tubeIndex = outputGroup.CurrentObjIndex;

            if (tubeIndex < 0)
            {
                tubeIndex = 0;
            }

            // Only the upper end is checked here, since a negative index was already lifted to 0.
            if (tubeIndex > outputGroup.ObjectCount - 1)
            {
                throw new Exception(string.Format("The current tube index is out of range. Index = {0}.", tubeIndex));
            }

            // A rack with no positive MaxTubeVolume cannot be tracked and throws before any tube
            // is examined.
            if (outputGroup.CurrentRack.MaxTubeVolume <= 0.0)
            {
                throw new Exception(string.Format("The {0} does not have a valid maximum tube volume value.",
                    outputGroup.CurrentRack.RackClass.Name));
            }

            int offset = 0;
            float newTubeMaxVol;

            // Dispensing back into the group the tool aspirated from uses the rack's full
            // MaxTubeVolume; any other destination, or an AspiratedFromGroupIndex below 0, uses
            // the group's MaxFillVolume.
            if (ActiveTool.AspiratedFromGroupIndex >= 0 && ActiveTool.AspiratedFromGroupIndex == outputGroup.GroupIndex)
            {
                newTubeMaxVol = outputGroup.CurrentRack.MaxTubeVolume;
            }
            else
            {
                newTubeMaxVol = outputGroup.MaxFillVolume();
            }

            while (true)
            {
                // With volume validation off the first check passes, so the current tube is used
                // whatever it holds.
                if (outputGroup.DeckObjects[tubeIndex].InTubeVolume + dispenseVolume > newTubeMaxVol
                && outputGroup.EnableVolumeValidaion != EnumEnableVolumeValidation.False)
                {
                    tubeIndex += 1;
                    if (tubeIndex > outputGroup.ObjectCount - 1)
                    {
                        SysDebug.WriteDebugInfo($"Insufficient tubes to dispense {dispenseVolume}µl in deck group {outputGroup.Name} (Group {outputGroup.GroupIndex}) on {outputGroup.CurrentRack.RackClass.Name} at deck position {outputGroup.CurrentRack.Position + 1}. Maximum tube volume = {newTubeMaxVol}");
                        throw new Exception(DispenseCommands.Instance.GetExcessiveVolumeErrorMsg(outputGroup));
                    }
                    // offset counts the tubes skipped; only whether it is zero affects the result.
                    offset++;
                }
                else
                {
                    // "Current" means no tube was skipped; "Next" leaves CurrentObjIndex one
                    // before the tube that fits.
                    if (needReturnValue)
                    {
                        if (offset == 0)
                        {
                            outputGroup.CurrentObjIndex = tubeIndex;
                            return "Current";
                        }
                        outputGroup.CurrentObjIndex = tubeIndex - 1;
                        return "Next";
                    }
                    outputGroup.CurrentObjIndex = tubeIndex;
                    return "";
                }
            }
        }

        /// <summary>
        /// Do tube top measurement and Tube Dead Volume of the deckGroup
        /// </summary>
        /// <param name="dg"></param>
        /// <param name="piercerPos"></param>
        /// <param name="needleInsert"></param>
        /// <param name="needleLength"></param>
        /// <param name="forceReset"></param>
        /// <returns></returns>
        public float SetTubeDeadVolume(wfDeckGroup dg, float piercerPos = -1000, float needleInsert = -1000, float needleLength = 80, bool forceReset = false)
        {
            // Computes and stores the group's tube dead volume with the needle geometry it was
            // computed for. INVALID mode only fills a zero rack height with the default and
            // returns -1; a null group gives -1; a rack whose MaxTubeVolume is -1 gets a dead
            // volume of 0. Otherwise MeasureCalcs computes the value, and the piercer, insert and
            // length (including the -1000 defaults) are stored with it before
            // currentNeedleToBaseOffset is refreshed.
            if (ProcessMode == EnumProcessMode.INVALID)
            {
                DbRack objRack = DeckData.gWFRacks[dg.StartRack];
                if (objRack.ObjHeight == 0)
                {
                    objRack.ObjHeight = objRack.DefaultObjectHeight;
                }
                return -1;
            }

            if (dg == null)
            {
                return -1;
            }

            if (dg.CurrentRack.MaxTubeVolume == -1)
            {
                dg.TubeDeadVolume = 0;
                return 0;
            }

            dg.TubeDeadVolume = MeasureCalcs.TubeDeadVolume(dg, piercerPos, needleInsert, needleLength);

            dg.TubeDeadVolumeNeedleInsert = needleInsert;
            dg.TubeDeadVolumeNeedleLength = needleLength;
            dg.PiercerPos = piercerPos;

            dg.currentNeedleToBaseOffset = dg.GetNeedleToBaseOffset(null);

            return dg.TubeDeadVolume;
        }

        /// <summary>
        /// Convenience form that travels at Z 0.
        /// </summary>
        public CompletionCode GotoCommand(DbRack rack, int physicalTubeNumber, bool forTubeDetect, daltaRaSampler.MoveMode moveMode = daltaRaSampler.MoveMode.NoPreSelect)
        {
            return GotoCommand(rack, physicalTubeNumber, 0, forTubeDetect, moveMode);
        }

        /// <summary>
        /// Moves the tool over one physical slot of a rack at travel height zPos. Outside
        /// production nothing moves, and demo only books a time estimate and updates
        /// ActiveTool_DeckPos. In real mode it may first set Y and Z, then raise Z alone if zPos is
        /// higher than the current setpoint, then makes one combined X, Y, Z move with YTouchOffset
        /// added to Y. ActiveTool_DeckPos is updated after that move, which is how GotoSetup and
        /// ConnectToObject tell same-rack from cross-rack work.
        /// </summary>
        public CompletionCode GotoCommand(DbRack rack, int physicalTubeNumber, float zPos, bool forTubeDetect = false, daltaRaSampler.MoveMode moveMode = daltaRaSampler.MoveMode.NoPreSelect)
        {   // -- zPos is the safety Z position of Z.  Z pos plus size of the structure should be
            // -- longer than or equal of the depth of the tube for X/Y movement to work properly.

            WF_RUN_TIME.eStopWatch sw_m = null;
            CompletionCode objResults = 0;

            #region WF_RUN TIME

            // A stopwatch exists only in PRODUCTIONReal, and finally tests for it before use.
            if (ProcessMode == EnumProcessMode.PRODUCTIONReal)
            {
                sw_m = new WF_RUN_TIME.eStopWatch("GotoCommand() - From RackPos:" + CommandBase.ActiveRack?.Position + " To RackPos:" + rack.Position, false);
                sw_m.Start();
                sw_m.m_extraInfo = false;
            }

            #endregion WF_RUN TIME

            try
            {
                CanPauseHere();

                if ((ProcessMode != EnumProcessMode.PRODUCTIONReal) && (ProcessMode != EnumProcessMode.PRODUCTIONDemo))
                {
                    return objResults; //-- no tube move
                }

                TubePos tubepos = new TubePos();

                // object moves to the expected position
                tubepos = GetTubePos(rack, physicalTubeNumber);
                float xPos = tubepos.Xpos;
                float yPos = tubepos.Ypos;

                ActiveRack = rack;
                if(ProcessMode == EnumProcessMode.PRODUCTIONDemo)
                {
                    // Demo books the estimated time for a same-rack or a different-rack move, then
                    // records the rack as the tool's position without moving.
                    if(ActiveTool_DeckPos == rack.Position)
                    {
                        WF_RUN_TIME.AddTime(EnumWFRunTime.GotoCommand_Same_Rack, -1000);
                    }
                    else
                    {
                        WF_RUN_TIME.AddTime(EnumWFRunTime.GotoCommand_DIFF_Rack, -1000);
                    }
                    ActiveTool_DeckPos = rack.Position;
                    return objResults;  // -- no tube move
                }

                // A full scan with detection or scanning enabled shifts the target 0.75 in X;
                // these settings are read through GetSingle(...).BoolValue rather than GetBool
                // with a default.
                if (moveMode == daltaRaSampler.MoveMode.FullScan)
                {
                    if (SysData.UofW.Settings.GetSingle("EnableTubeDetection").BoolValue || SysData.UofW.Settings.GetSingle("EnableTubeScan").BoolValue)
                    {
                        xPos += 0.75f;
                    }
                }
                // When the Y setpoint is negative and the target Y is not, Y first goes to 0
                // together with Z to zPos, unless Z is already at zPos.
                if (TheSampler.mm_YSet < 0 && yPos >= 0&& zPos !=TheSampler.mm_ZSet)
                {
                    objResults = MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, 0, Speed.Y, zPos, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                }

                // Smaller Z is higher: if the travel height is above the current Z setpoint, Z
                // rises alone first so X and Y never travel at the lower height.
                if (zPos < TheSampler.mm_ZSet)
                {
                    objResults = MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, zPos, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                }

                // Final move on all three axes; Detect_TubeHeight sets YTouchOffset to -1 around
                // its probing move and back to 0 after it.
                objResults = MoveCommands.Instance.MultiMove(xPos, Speed.X, yPos + YTouchOffset, Speed.Y, zPos, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);

                #region WF_RUN_TIME

                if(ProcessMode == EnumProcessMode.PRODUCTIONReal)
                {
                    // Captured before ActiveTool_DeckPos is overwritten, so finally can pick the
                    // same-rack or different-rack estimate.
                    sw_m.m_extraInfo = (ActiveTool_DeckPos == rack.Position) ? true : false;
                }

                #endregion WF_RUN_TIME
                ActiveTool_DeckPos = rack.Position;
                return objResults;
            }
            catch (Exception ex)
            {
                // Abort exceptions keep their exact message so abort detection upstream still
                // recognises them; other errors are logged and wrapped with the 1-based slot and
                // the rack class name.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                {
                    throw new Exception(ex.Message);
                }

                string objMsg = String.Format("Failed to move to physical position #{0} in rack {1}",
                    physicalTubeNumber + 1, rack.RackClass.Name); SysDebug.WriteDebugInfo("GotoCommand failed - " + objMsg + ex.Message);
                throw new Exception(ExceptionHandler.AddException(ex.Message, objMsg));
            }
            finally
            {
                #region WF_RUN_TIME

                // Stops the stopwatch and logs real time against the stored process time for the
                // same-rack or different-rack category.
                if (ProcessMode == EnumProcessMode.PRODUCTIONReal && sw_m != null)
                {
                    double estimate = sw_m.ForceStopInternal();
                    EnumWFRunTime enumType = (Boolean)(sw_m.m_extraInfo) ?
                        EnumWFRunTime.GotoCommand_Same_Rack : EnumWFRunTime.GotoCommand_DIFF_Rack;
                    string prefix = (enumType == EnumWFRunTime.GotoCommand_Same_Rack) ? "[Same Rack]" : "[Diff Rack]";
                    sw_m.Stop(sw_m.Make_RealVsEstimate_ComparisonString("GotoCommand() in TubeCommands.cs " + prefix, WF_RUN_TIME.GetProcessTime(enumType), estimate));
                }

                #endregion WF_RUN_TIME

                // Runs on every path through the try, including the early returns for
                // non-production and demo.
                OnExecuted();
            }
        }

        /// <summary>
        /// Group-index form: translates the index to its rack and slot first, so tubes past the
        /// group's first rack resolve to the right rack.
        /// </summary>
        public TubePos GetTubePos(wfDeckGroup dg, int tubeIndex)
        {
            int physicalTubeNumber = 0;
            DbRack rack = null;
            GetPhysicalTranslation(dg, tubeIndex, out rack, out physicalTubeNumber);
            return GetTubePos(rack, physicalTubeNumber);
        }

        /// <summary>
        /// X is the mat location of the rack position plus the rack class offset plus the object's
        /// own offset, and Y likewise. Example: mat X 100, OffsetX 5, tube X 12.5 gives 117.5. An
        /// index at or past the rack's object count throws CommandException.
        /// </summary>
        public TubePos GetTubePos(DbRack rack, int RackTubePos)
        {
            var tubepos = new TubePos();
            DbRackClass rackClass = rack.RackClass;
            if (RackTubePos >= rack.Objects.Count)
            {
                throw new CommandException($"Invalid tube number {RackTubePos} in rack {rackClass.Name}");
            }
            DbObject tube = rack.Objects[RackTubePos];

            tubepos.Xpos = GetMatLocationX(rack.Position) + rack.RackClass.OffsetX + tube.X;
            tubepos.Ypos = GetMatLocationY(rack.Position) + rack.RackClass.OffsetY + tube.Y;
            tubepos.rack = rack;
            tubepos.RackTubePos = RackTubePos;

            return tubepos;
        }

		/// <summary>
		/// Works out how many aliquots to aspirate and from which source tube. The tool's capacity
		/// in aliquots comes from MaxToolAliquots; then source tubes from sourceTube on are tried
		/// until MaxAliquots finds at least one aliquot in a tube's available volume. The count is
		/// one for samples, for a first aliquot at or over the tool maximum, or when tube or tool
		/// allow only one; otherwise the smaller of what tube and tool allow. MISSING_TUBE means no
		/// tube within ValidationCount had enough.
		/// </summary>
		public VolData CalculateReagentAliquots(EnumTaskType taskType, int targetAliquots, wfDeckGroup sourceGroup, int sourceTube, bool canIncrementSource, wfDeckGroup dispenseToGroup, float[] reagentVolume, PrimeVolumes pv,int startIndex = 0)
        {
            if (sourceTube == -1)
            {
				sourceTube = sourceGroup.CurrentObjIndex;
			}
			if (sourceTube < 0)
            {
				sourceTube = 0;
			}
			if (startIndex < 0)
			{
				startIndex = 0;
			}

			VolData objReturn;
            VolData objReagent = new VolData();

			// The tool's capacity ignores the source and is limited to targetAliquots; it becomes
			// the ceiling for each tube below.
			VolData objMaxAliquots = MaxToolAliquots(TaskTool.ToolClass.MaxVolume, reagentVolume, startIndex, dispenseToGroup, targetAliquots);

            float VInTube = 0.0f;
            int vIndex = 0;

			objReagent.primevolumes = new PrimeVolumes();
			objReagent.primevolumes = pv;

			while(true)
			{
                // Running past ValidationCount returns MISSING_TUBE at once.
                if (sourceTube > sourceGroup.ValidationCount - 1)
                {
                    objReagent.completionCode = CompletionCode.MISSING_TUBE;
                    return objReagent;
                }

				objReagent.sourceIndex = sourceTube;

				VInTube = sourceGroup.AvailableInTubeVolume(sourceTube);
				vIndex = startIndex;
				// With per-tube volumes the volume index moves to the next destination tube found
				// from startIndex on, so volumes of skipped destinations are not counted;
				// GetNextFoundIndex may scan tubes and throws when the destination group runs out.
				// When that group may not advance, it hands back vIndex - 1 unchanged, and -1
				// becomes 0 here.
				if (reagentVolume.Count() > 1)
				{
					vIndex = GetNextFoundIndex(dispenseToGroup, vIndex - 1, EnumGroupType.StartRack, false, false);
					if (vIndex < 0)
					{
						vIndex = 0;
					}
				}
				// Tube-volume path: prime waste, residual and over-aspirate volumes are deducted,
				// and the tool's aliquot count caps the result.
				objReturn = MaxAliquots(VInTube, reagentVolume, vIndex, pv, dispenseToGroup, false, objMaxAliquots.aliquots);
				if (objReturn.aliquots != 0)
				{
                    break; // -- found enough volume in source tube
                }
                // A single-source search, or reaching the last validated tube, ends the loop even
                // with zero aliquots.
                if (!canIncrementSource)
				{
					break;
				}
				if (sourceTube >= sourceGroup.ValidationCount - 1)
				{
					break;
				}
				sourceTube++;
				objReagent.aliquots = 0;
				objReagent.sourceIndex = sourceTube;
			}

            // No tube in the search could give an aliquot.
            if (objReturn.aliquots == 0)
			{
                objReagent.aliquots = 0;
                objReagent.completionCode = CompletionCode.MISSING_TUBE;
                return objReagent;
            }

			int aliquotCount = 0;
			// Per-tube volumes set aliquotVolume to -1 and read the first aliquot at vIndex; a
			// single volume is stored as aliquotVolume and read at index 0.
			if (reagentVolume.Count() > 1)
			{
				objReagent.aliquotVolume = -1f;
				aliquotCount = vIndex;
			}
			else
			{
                objReagent.aliquotVolume = reagentVolume[0];
			}

            // The first aliquot must fit in the raw available volume; if it does not, the result
            // keeps no aliquot count.
            if (VInTube >= reagentVolume[aliquotCount])
            {
				// -- found enough volume in tube for first aliquot
				if (reagentVolume[aliquotCount] >= TaskTool.ToolClass.MaxVolume)
				{
					// -- only do a maximum of one aliquot.
					objReagent.totalVolume_Aliquots += reagentVolume[aliquotCount];
					objReagent.aliquots = 1;
					return objReagent;
				}
				if (objReturn.aliquots > 0)
                {
                    // Sample tasks take one aliquot per trip whatever the tube and tool would
                    // allow.
                    if(taskType == EnumTaskType.Sample)
                    {
                        objReagent.totalVolume_Aliquots += reagentVolume[aliquotCount];
                        objReagent.aliquots = 1;
                    }
					else if (objReturn.aliquots == 1 || objMaxAliquots.aliquots == 1)
                    {
						objReagent.totalVolume_Aliquots += reagentVolume[aliquotCount];
						objReagent.aliquots = 1;
					}
					else if (objReturn.aliquots >= objMaxAliquots.aliquots)
					{
						objReagent.aliquots += objMaxAliquots.aliquots;
						objReagent.totalVolume_Aliquots = objMaxAliquots.totalVolume_Aliquots;
					}
                    else
                    {
						//-- subsequent aliquots fit, not maxing out tool
						objReagent.totalVolume_Aliquots += objReturn.totalVolume_Aliquots;
						// Otherwise the tube is the limit. Example: only 3 aliquots of 200 fit
						// after deductions, giving 3 totalling 600.
						objReagent.aliquots = objReturn.aliquots;
                    }
                }
                else
                {
                    objReagent.completionCode = CompletionCode.MISSING_TUBE;
                }
            }

            return objReagent;
        }

        /// <summary>
        /// Tool-volume form of MaxAliquots with no prime volumes: the result is at least one
        /// aliquot, and a first volume above the tool maximum comes back as one aliquot split into
        /// fractions.
        /// </summary>
        public VolData MaxToolAliquots(int maxToolVolume, float[] reagentVolumes, int startIndex, wfDeckGroup dispenseToGroup, int targetAliquots = -1, int remainingCycles = -1)
        {
            return MaxAliquots(maxToolVolume, reagentVolumes, startIndex, null, dispenseToGroup, true, targetAliquots, remainingCycles);
        }

        /// <summary>
        /// Counts how many aliquots from variableVolume fit in maxVolume. For a source tube
        /// (usingToolVolume false) prime waste, residual and over-aspirate volumes come off first,
        /// and a tube below PrimeVolume gives none. For the tool, a first aliquot larger than the
        /// tool returns one aliquot split by SampleFractions. A single volume gives the whole
        /// number that fits; a list is walked from startIndex, skipping unusable or non-matched
        /// tubes, until a volume no longer fits or targetAliquots is reached.
        /// </summary>
        public VolData MaxAliquots(float maxVolume, float[] variableVolume, int startIndex, PrimeVolumes pv = null, wfDeckGroup dg = null, bool usingToolVolume = true, int targetAliquots = -1, int remainingCycles = -1)
        {   //-- targetAliquots limits the aliquot count, useful for partially filled tool for last volume
            // -- if targetAliquots == -1, it produces the max aliquots possible
            if (pv == null)
            {
                pv = new PrimeVolumes();
            }
            VolData objReturn = new VolData();

            bool writeDebugInfo = false;
            if (startIndex < 0)
            {
                startIndex = 0;
            }
            if (!usingToolVolume && pv != null)
            {
                if (pv.PrimeVolume > 0.0f)
                {
                    if (maxVolume < pv.PrimeVolume)
                    {
                        objReturn.totalVolume_Aliquots = 0.0f;
                        objReturn.aliquots = 0;
                        return objReturn; // -- because it is more volume than the tool can handle
                    }
                    maxVolume -= pv.PrimeWaste;
                }
                if (pv.ResidualVolume > 0.0f)
                {
                    maxVolume -= pv.ResidualVolume;
                }
                if (pv.OverASpirateVolume > 0.0f)
                {
                    maxVolume -= pv.OverASpirateVolume;
                }
            }

            // -- volumes over the max tool volume are split into fractions
            try
            {
                // Any exception while reading the first volume, such as startIndex past the array,
                // is swallowed by the empty catch and the count continues.
                float nextAliquot = 0;

                if (variableVolume.Count() == 1)
                {
                    nextAliquot = variableVolume[0];
                }
                else
                {
                    nextAliquot = variableVolume[startIndex];
                }
                // Fraction splitting applies only with the tool volume and remainingCycles -1.
                if (remainingCycles == -1 & usingToolVolume && nextAliquot > maxVolume)
                {
                    objReturn.aliquots = 1;
                    objReturn.fractions = new AliquotFractions();
                    objReturn.fractions = SampleFractions(nextAliquot);
                    objReturn.completionCode = CompletionCode.SUCCESS;
                    return objReturn;
                }
            }
            catch
            {
            }

            if (writeDebugInfo)
            {
                Console.WriteLine(string.Format("Start Index[ {0} ]", startIndex));
            }

            // Multi-volume walk, each accepted volume taken from maxVolume. Example: maxVolume 500
            // with {100, 250, 200} from 0 accepts 100 (400 left) and 250 (150 left), then 200 does
            // not fit, giving 2 aliquots totalling 350.
            if (variableVolume.Count() > 1)
            {
                int i = startIndex - 1;

                while (true)
                {
                    i++;

                    if (i < 0)
                    {
                        i = 0;
                    }
                    if (i >= variableVolume.Count())
                    {
                        break;
                    }
                    if (ProcessMode != EnumProcessMode.FILTERTEST && ProcessMode != EnumProcessMode.PRODUCTIONDemo)
                    {
                        // Outside FILTERTEST and demo, only uncapped tubes not marked NotFound and
                        // all tubes of capped or septum groups are usable; skipped tubes use no
                        // volume and do not end the walk. dg is dereferenced here, so it must not
                        // be null.
                        bool usableTube = (dg.ObjCapped == EnumCapped.Uncap && dg.DeckObjects[i].ObjFound != wfObj.EnumObjFound.NotFound)
                                          || dg.ObjCapped == EnumCapped.Capped
                                          || dg.ObjCapped == EnumCapped.Cap_Septum;
                        if (!usableTube)
                        {
                            continue;
                        }
                    }
                    // Matched dispense into a group dispensed to before counts only tubes that
                    // already got a dispense.
                    if (MatchedDispense && dg.GroupPrevDispensed)
                    {
                        if (!dg.DeckObjects[i].ObjDispensed)
                        {
                            continue; // -- dispense only into tubes that were dispensed to before
                        }
                    }
                    // The first volume that does not fit ends the walk, even if later ones would
                    // fit.
                    if (maxVolume > 0.0f && variableVolume[i] <= maxVolume)
                    {
                        // -- add volume to aliquots until exceeding available volume or exceed remaining labware
                        objReturn.totalVolume_Aliquots += variableVolume[i];
                        objReturn.aliquots += 1;
                        maxVolume -= variableVolume[i];

                        if (writeDebugInfo)
                        {
                            Console.WriteLine(variableVolume[i]);
                        }
						// targetAliquots of 0 or -1 means no limit.
						if(targetAliquots > 0 && objReturn.aliquots >= targetAliquots )
						{
							break;	//-- already accumulated the number of target aliquots
						}
					}
					else
					{
						break;
                    }
                }
            }
            else
            {
                // Truncating division. Example: maxVolume 1000 with {300} gives 3 aliquots
                // totalling 900, and targetAliquots 2 gives 2 totalling 600; a volume above
                // maxVolume leaves 0.
                if (variableVolume[0] <= maxVolume)
                {
                    objReturn.aliquots = (int)(maxVolume / variableVolume[0]);
					if(targetAliquots > 0 )
					{
						if(targetAliquots < objReturn.aliquots)
						{
							objReturn.aliquots = targetAliquots;
						}
					}
                    objReturn.totalVolume_Aliquots = objReturn.aliquots * variableVolume[0];
                }
            }

            // The tool form never returns fewer than one aliquot.
            if (usingToolVolume && objReturn.aliquots < 1)
            {
                objReturn.aliquots = 1;
            }

            if (writeDebugInfo)
            {
                Console.WriteLine("-------------------------");
            }
            return objReturn;
        }

        /// <summary>
        /// Splits volume into tool-sized parts: count is the ceiling of volume over the tool
        /// maximum, at least 1, and each part is the tool maximum until less remains. Example:
        /// maximum 1000 and volume 2500 give parts 1000, 1000, 500; volume 0 gives one part of 0.
        /// aliquots is 1 in every result.
        /// </summary>
        public AliquotFractions SampleFractions(float volume, DbTool tool = null)
        {
            AliquotFractions objReturn = new AliquotFractions();

            if (tool == null)
            {
                tool = TaskTool;
            }
            objReturn.aliquots = 1;
            int count = (int)Math.Ceiling(Convert.ToSingle(volume) / tool.ToolClass.MaxVolume);

            if (count == 0)
            {
                count = 1;
            }

            objReturn.fractions = count;
            for (int i = 1; i <= count; i++)
            {
                if (volume >= tool.ToolClass.MaxVolume)
                {
                    objReturn.Volumes.Add((float)tool.ToolClass.MaxVolume);
                    volume -= (float)tool.ToolClass.MaxVolume;
                }
                else
                {
                    objReturn.Volumes.Add(volume);
                    volume = 0;
                }
            }
            return objReturn;
        }

		/// <summary>
		/// Closes the lid of the current tube, or of every tube in the group when doAllTubes is
		/// set. For each tube the tool goes beside it, offset in Y by the pitch between the rack's
		/// first two objects, the bumper is turned off, Z lowers near the tube top, Y and Z sweep
		/// back over the tube, and the tool rises above the rack and lowers to skim height before
		/// the bumper is turned back on. The rack needs at least two objects for the pitch; the
		/// zero code is returned.
		/// </summary>
		public CompletionCode CloseEppTubeLid(wfDeckGroup dg, bool doAllTubes=false)
		{
			float tubeYPos = GetTubePos(dg, dg.CurrentObjIndex).Ypos;
			// Y distance between objects 0 and 1 of the current rack, used as the sideways offset
			// of the first approach.
			float cap_Radius = dg.CurrentRack.Objects[1].Y - dg.CurrentRack.Objects[0].Y;
			int index1 = dg.CurrentObjIndex;
			int index2 = index1;

			if (doAllTubes)
			{
				index1 = 0;
				index2 = dg.ObjectCount - 1;
			}

            for (int i = index1; i <= index2; i++)
            {
                TubePos tp = new TubePos();
                tp = GetTubePos(dg, i);
				// Smaller Z is higher, so mm_Z - 4 lifts Z by 4 from where it is, while the F axis
				// goes 3 past its current position.
				MoveCommands.Instance.MultiMove(tp.Xpos, Speed.X, tp.Ypos + cap_Radius, Speed.Y, daltaRaSampler.Instance.mm_Z - 4, Speed.Z, daltaRaSampler.Instance.mm_F + 3, Speed.F, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);

				// The bumper is off for the moves that work the lid and comes back on at the end
				// of each tube.
				daltaRaSampler.Instance.Active_Bumper(false);
                // Z 4 lower than the needle-offset height above the tube top.
                float zto = DeckInfo.BasePos - tp.rack.ObjHeight - dg.CurrentRack.RackClass.DefaultNeedleOffset
                    - daltaRaSampler.Instance.mm_F + 4;

				MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, zto, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
				// Y moves back to the tube's Y plus 5 while Z rises by 7 at a third of the
				// Z speed, which swings the lid over; the Y target is the Y of the tube being
				// closed.
				MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, tp.Ypos + 5, Speed.Z, zto + 7, Speed.Z / 3f, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);

				// -- move syringe above tube while holding cap
				zto = DeckInfo.BasePos - tp.rack.RackClass.Height - daltaRaSampler.Instance.mm_F + 2.5f;

                // Holds Y at the tube's Y plus 5 while Z goes 2.5 lower than the rack class top,
                // as computed just above.
                MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, tp.Ypos + 5, Speed.Z, zto, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
				// Ends at the skim height, MinSkimOffset above the tube top.
				zto = DeckInfo.BasePos - (tp.rack.ObjHeight + MinSkimOffset) - daltaRaSampler.Instance.mm_F;

				MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, zto, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);

				daltaRaSampler.Instance.Active_Bumper(true);
			}
			return 0;
		}

        #region Detect tubes in deckgroup methods

        /// <summary>
        /// find the tube-top
        /// </summary>
        /// <param name="deckGroup"></param>
        /// <param name="forceDetect"></param>
        /// <param name="tubeIndexOverride"></param>
        /// <param name="heightCorrection"></param>
        /// <returns></returns>
        public CompletionCode Detect_Rack_TubeTop(wfDeckGroup deckGroup, bool forceDetect = false, int tubeIndexOverride = -1, float heightCorrection = -1)
        {
            // Probes tube height for the group's current rack only when no height is stored (below
            // 1) or forceDetect is set; otherwise SUCCESS is returned without moving.
            // heightCorrection -1 means use the group's TubeHeightCorrection.
            var objResults = CompletionCode.SUCCESS;	// -- no errors
            if (heightCorrection == -1)
            {
                heightCorrection = deckGroup.TubeHeightCorrection;
            }

            DbRack objRack = Get_Current_Rack(deckGroup);

            if (objRack.ObjHeight < 1 || forceDetect)
            {
                objResults = Detect_TubeHeight(objRack, deckGroup, -1, tubeIndexOverride, heightCorrection).completionCode;
            }
            return objResults;
        }

        /// <summary>
        /// Returns the stored tube height of the group's current rack, probing first when it is -1
        /// or forceDetect is set; a failed probe gives -1. ScanRacksForTubeTop skips probing when a
        /// positive height is stored, so forcing with a known height returns that height.
        /// </summary>
        public float ReturnTubeTop(wfDeckGroup dg, bool forceDetect = false)
        {
            DbRack objRack = Get_Current_Rack(dg);
            if (objRack.ObjHeight == -1 || forceDetect)
            {
                if (ScanRacksForTubeTop(dg).completionCode != CompletionCode.SUCCESS)
                {
                    return -1;
                }
            }
            return objRack.ObjHeight;
        }


        /// <summary>
        /// Installed height of the sub-tool class used for a rack class: "0909" for class "0056"
        /// and "0710" for all others, converted to float.
        /// </summary>
        private float SubToolHeightAdj(string classID)
        {
            float thisAdj = 0;

            if (classID == "0056")
                thisAdj = Convert.ToSingle(SysData.UofW.SubToolClasses.GetSingle("0909").InstalledHeight);
            else
                thisAdj = Convert.ToSingle(SysData.UofW.SubToolClasses.GetSingle("0710").InstalledHeight);

            return thisAdj;
        }

        /// <summary>
        /// Detect actual height of tubes in a rack and write to the database
        /// </summary>
        /// <param name="rack"></param>
        /// <param name="dg"></param>
        /// <param name="targetHeight"></param>
        /// <param name="tubeIndexOverride"></param>
        /// <param name="heightCorrection"></param>
        /// <param name="workflowRunFilterTouchOff"></param>
        /// <returns></returns>
        public TubeHeight Detect_TubeHeight(DbRack rack, wfDeckGroup dg, float targetHeight, int tubeIndexOverride = -1, float heightCorrection = -1, bool workflowRunFilterTouchOff = false)
        {
            // Probes the tube top with the bumper, checks it against an expected window and, for a
            // group, saves it as the height of every rack in the group. It lifts Z, moves over the
            // tube with a Y touch offset, lowers until contact (or takes a demo or computed
            // value), lifts again, and classifies the reading into TubeHeight. Some out-of-window
            // readings raise a dialog that blocks until the operator answers OK. A missed tube
            // returns TUBE_NOT_DETECTED, or throws for rack class "7718".
            WF_RUN_TIME.eStopWatch sw_m = null;
            StackTrace sTrace = new StackTrace();
            string frameName = "";

            #region WF_RUN_TIME

            if (ProcessMode == EnumProcessMode.PRODUCTIONReal)
            {
                try
                {
                    // The caller's frame name labels the timing entry; a failure getting it is
                    // ignored.
                    frameName = String.Format("{0,-20}", sTrace.GetFrame(1).ToString().Split(' ')[0]);
                }
                catch { }
                sw_m = new WF_RUN_TIME.eStopWatch("Detect_TubeHeight()-TubeCommands.cs " + frameName, false);
                sw_m.Start();
            }

            #endregion WF_RUN_TIME

            TubeHeight objTubeHeightRet = new TubeHeight();
            objTubeHeightRet.completionCode = CompletionCode.SUCCESS;
            CanPauseHere();
            // Only PRODUCTIONReal probes; other modes return SUCCESS with height 0 without moving.
            if (ProcessMode != EnumProcessMode.PRODUCTIONReal)
            {
                return objTubeHeightRet;
            }
            if (heightCorrection == -1)
            {
                heightCorrection = dg.TubeHeightCorrection;
            }
            OnExecuting();

            // A rack class with no detect offset and no stored height takes its default height,
            // saved to the database, without probing.
            if (rack.RackClass.TubeDetectOffset == 0 && rack.ObjHeight <= 0)
            {
                rack.ObjHeight = rack.DefaultObjectHeight;
                SysData.UofW.Racks.SaveChanges();
                return objTubeHeightRet;
            }
            // With a sub tool installed on the rack, the caller's targetHeight is replaced by 5
            // below the default object height.
            if (rack.InstalledSubTool != string.Empty)
            {
                // for a subtool on a rack, the target height is often needing a subtool.
                targetHeight = rack.DefaultObjectHeight - 5;
            }
            float objHeightMargin = 10;
            float cap = 0;
            // Cap thickness comes off the expected window only for capped groups.
            if (dg != null)
            {
                if (dg.ObjCapped == EnumCapped.Capped)
                {
                    cap = rack.RackClass.DefaultCapThickness;
                }
            }
            int RackSafeDistance = 3;

            // The distance above the rack class top takes the sign of the detect offset.
            if (rack.RackClass.TubeDetectOffset < 0)
            {
                RackSafeDistance = -3;
            }

            float detectedHeightOfTopSide = 0;
            // With no target given, the target becomes 3 above the rack class top, and
            // objHeightMargin the distance from there to the expected tube top plus margin.
            // Example: default height 100, top offset 0, correction 0 and margin 10 give 110; rack
            // class height 80 gives target 83 and margin 27.
            if (targetHeight < 1)
            {
                detectedHeightOfTopSide = Accessories.Instance.GetHeightOffsetForRack(rack);

                float targetTubeHeight = rack.DefaultObjectHeight + detectedHeightOfTopSide + objHeightMargin + heightCorrection;
                targetHeight = rack.RackClass.Height + detectedHeightOfTopSide + RackSafeDistance;
                objHeightMargin = targetTubeHeight - targetHeight;
            }
            // -- move to probing position
            if (!workflowRunFilterTouchOff && daltaRaSampler.Instance.mm_Z > 1)
            {
                // Z goes to 0 before any X/Y travel, unless a filter touch-off is in progress or Z
                // is already near the top.
                MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, 0, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
            }
            if (!workflowRunFilterTouchOff)
            {
                // The foot is moved to safety for the find position before the probe.
                ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Find);
            }
            try
            {
                DbRack objRackChange;
                int objTubeIndex = tubeIndexOverride;
                int groupSize;
                int curPos = -1;
                bool gotWholeRackHeight = false;
                bool ry = false;
                if (dg != null)
                {
                    // With a group, -1 picks the current object (negative read as 0) and the index
                    // is translated to rack and slot; ry notes that this tube sits on a different
                    // rack from CurrentRack.
                    if (objTubeIndex == -1)
                    {
                        objTubeIndex = dg.CurrentObjIndex;
                        if (objTubeIndex < 0)
                        {
                            objTubeIndex = 0;
                        }
                    }
                    int currentRack = dg.CurrentRack.Position;
                    groupSize = dg.DeckObjects.Count;
                    objRackChange = dg.CurrentRack;
                    GetPhysicalTranslation(dg, objTubeIndex, out objRackChange, out curPos);
                    if (currentRack != objRackChange.Position)
                    {
                        ry = true;
                    }
                    heightDetecting_dg = dg;
                }
                else
                {
                    // Without a group the rack passed in is probed at slot 0 and the group size
                    // counts as 1.
                    if (objTubeIndex == -1)
                    {
                        objTubeIndex = 0;
                    }
                    groupSize = 1;
                    curPos = 0;
                    objRackChange = rack;
                }
                // -- sub tools use the same height as tubes, adjusted by the installed sub tool height
                bool isSubTool = (objRackChange.ClassID == "0021" || objRackChange.ClassID == "0020" ||
                                  objRackChange.ClassID == "0056");
                // Sub-tool rack classes "0021", "0020" and "0056" add the installed sub-tool
                // height to the target for this probe only, except in demo.
                if (!Mode.IsDemo)
                {
                    // the adjust is not a permanent adjust to the rack height
                    if (isSubTool)
                        targetHeight += SubToolHeightAdj(objRackChange.ClassID);
                }

                while (true)
                {
                    // With a negative detect offset the rack is measured as a whole, at the group
                    // index itself unless the tube lies on another rack, where the translated slot
                    // is kept; otherwise an index past the group ends with MISSING_TUBE.
                    if (objRackChange.RackClass.TubeDetectOffset < 0)
                    {
                        if (!ry)
                        {
                            curPos = objTubeIndex;
                        }
                        gotWholeRackHeight = true;
                    }
                    else
                    {
                        if (objTubeIndex > groupSize - 1)
                        {
                            // -- invalid tube index
                            objTubeHeightRet.completionCode = CompletionCode.MISSING_TUBE;
                            return objTubeHeightRet;
                        }
                    }

                    ActiveRack = objRackChange;

                    if (!workflowRunFilterTouchOff)
                    {
                        // The tool lifts to Z 0, then GotoCommand runs with YTouchOffset -1,
                        // shifting the probe position 1 in Y, and in FullScan mode so its X shift
                        // applies; YTouchOffset returns to 0 right after.
                        MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, 0, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                        GraphicStatus($"Detecting the height of tubes in the {objRackChange.RackClass.Name} rack in deck position {objRackChange.Position + 1} ...");
                        YTouchOffset = -1;
                        GotoCommand(objRackChange, curPos, true, daltaRaSampler.MoveMode.FullScan);
                        YTouchOffset = 0;
                        ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Find, m_Foot_Aligned_R);
                        // -- test for pause
                        CanPauseAfterThis();
                    }
                    else
                    {
                        GraphicStatus($"Detecting filter in the {objRackChange.RackClass.Name} rack in deck position {objRackChange.Position + 1} ...");
                    }

                    // Second-layer objects lower the window by 7 in AdjustBoundary and, when the
                    // call stack contains DoWorkflowPrologCommands, skip probing in favour of a
                    // computed height.
                    bool processObjIsOnSecondLayerOfRack = AreProcessingObjectsOnRacksSecondLayer(dg, objRackChange);

                    bool doingTouchOffToTipTubes = processObjIsOnSecondLayerOfRack && new StackTrace(true).ToString().Contains("DoWorkflowPrologCommands");
                    float objTubeHeight = 0; // -- How tall the tube is from the rack bottom
                    // The acceptance window is 4 either side of the expected top: default height
                    // minus cap thickness plus top offset plus correction. Example: 100 - 2 + 0 +
                    // 0 gives 94 to 102 before AdjustBoundary.
                    float low = objRackChange.DefaultObjectHeight - cap + detectedHeightOfTopSide + heightCorrection - 4;
                    float high = objRackChange.DefaultObjectHeight - cap + detectedHeightOfTopSide + heightCorrection + 4;
                    int speedHighLimit = 40;
                    int speedLowLimit = 8;
                    float expectedLowSubHeight = 7.0f;

                    AdjustBoundary(objRackChange.ClassID, processObjIsOnSecondLayerOfRack, isSubTool, ref low, ref high);

                    // Demo lowers to 5 above the expected top and takes the simulated height from
                    // DemoRackFill.
                    if (Mode.IsDemo)
                    {
                        MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, DeckInfo.BasePos - (objRackChange.DefaultObjectHeight) - (detectedHeightOfTopSide) - TheSampler.mm_F - 5, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                        objTubeHeight = DemoRackFill.ReturnTubeHeight(objRackChange.Position, objTubeIndex, objRackChange.DefaultObjectHeight + detectedHeightOfTopSide + heightCorrection, processObjIsOnSecondLayerOfRack);
                    }
                    else if (doingTouchOffToTipTubes)
                    {
                        // Touch-off on a second layer computes the height as the expected top
                        // minus 7 plus the "0710" sub-tool's installed height, without probing.
                        objTubeHeight = (objRackChange.DefaultObjectHeight + detectedHeightOfTopSide + heightCorrection) - expectedLowSubHeight + Convert.ToSingle(SysData.UofW.SubToolClasses.GetSingle("0710").InstalledHeight);
                    }
                    else
                    {
                        // A capped, second-layer tube probes toward a target 7 lower.
                        if (!(objRackChange.CappedObjects == EnumCapped.Uncap) && processObjIsOnSecondLayerOfRack)
                        {
                            targetHeight -= expectedLowSubHeight;
                        }
                        // high becomes the sampler's upper height limit for this probe; a result
                        // of -1 means no contact.
                        objTubeHeight = DetectTubeHeight(targetHeight, speedHighLimit, speedLowLimit, objHeightMargin, high);
                    }

                    // Reads the reached position, then lifts 5, or 12 for rack classes "0021" and
                    // "0020", before the bumper is re-armed; the computed touch-off path does not
                    // lift.
                    TheSampler.GetPosition(true);
                    if (!doingTouchOffToTipTubes)
                    {
                        if (objRackChange.ClassID == "0021" || objRackChange.ClassID == "0020")
                        {
                            MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, TheSampler.mm_Z - 5 - expectedLowSubHeight, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                        }
                        else
                        {
                            MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, TheSampler.mm_Z - 5, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                        }
                    }
                    TheSampler.Active_Bumper(true);

                    // CheckBumperCleared(100) follows re-arming; too many abnormal triggers record
                    // a workflow exception but do not stop the measurement.
                    daltaRaSampler.Instance.CheckBumperCleared(100);

                    if (daltaRaSampler.Instance.ExceededMaxAbnormalBumperTriggerLimit)
                    {
                        SetWorkflowException($"Abnormal bumper signal has been detected. Please Contact Tech Support.");
                    }

                    CanPauseHere();
                    // -- If objTubeHeight > 0, the tube has been detected.
                    // -- if objTubeHeight<0 then tube was not detected

                    List<DbRack> objRacks = SysData.UofW.Racks.GetAll().ToList();
                    // The full rack list is fetched so heights can be written by rack index below.
                    objTubeHeightRet.errCode = 0;
                    if (objTubeHeight > 0)
                    {
                        objTubeHeightRet.completionCode = CompletionCode.SUCCESS;
                        // Above high is errCode 3; below low is 2 when an uncapped rack reads
                        // close to the default height without cap thickness, else 1; in range
                        // stores the height on the rack passed in. Example with window 94..102:
                        // 103 gives 3, 90 gives 1 (or 2 for an uncapped rack whose default minus
                        // cap is 90), and 98 is stored.
                        if (objTubeHeight > high)
                        {
                            objTubeHeightRet.errCode = 3;
                            objTubeHeightRet.completionCode = CompletionCode.TUBE_HEIGHT_ERROR;
                        }
                        else if (objTubeHeight < low)
                        {
                            float defaultHeightOfSimpleTube = objRackChange.DefaultObjectHeight - objRackChange.RackClass.DefaultCapThickness;

                            if (objRackChange.CappedObjects != EnumCapped.Capped &&
                                objRackChange.CappedObjects != EnumCapped.Cap_Septum &&
                                Compare.IsSame(objTubeHeight, defaultHeightOfSimpleTube, 2, 1f))
                            {
                                objTubeHeightRet.errCode = 2;
                            }
                            else
                            {
                                objTubeHeightRet.errCode = 1;
                            }
                            objTubeHeightRet.completionCode = CompletionCode.TUBE_HEIGHT_ERROR;
                        }
                        else
                        {
                            objTubeHeightRet.errCode = 0;
                            rack.ObjHeight = objTubeHeight;
                            objTubeHeightRet.height = objTubeHeight;
                        }

                        if (rack != null)
                        {
                            // Height errors return without a dialog when the group is past its
                            // first object outside the touch-off path, or at the first object of a
                            // sub-tool rack.
                            if (dg != null && dg.CurrentObjIndex > 0 && !doingTouchOffToTipTubes && objTubeHeightRet.errCode != 0)
                            {
                                return objTubeHeightRet;
                            }
                            if (dg != null && dg.CurrentObjIndex < 1 && isSubTool && objTubeHeightRet.errCode != 0)
                            {
                                return objTubeHeightRet;
                            }
                            // Other height errors block on a dialog, polling every 20 until the
                            // reply is OK, then return the error with no height saved.
                            if (objTubeHeightRet.errCode == 1 || objTubeHeightRet.errCode == 3)
                            {
                                Msg.dialogReply = DialogResult.None;
                                Graphic(EnumGraphicCommandID.ShowMessage, string.Format("The detected height of tube in the {0} at position {1}{2}is not consistent with the expected tube height.{2}This needs to be corrected before running the workflow",
                                    objRackChange.RackClass.Name.Replace(",", ""), objRackChange.Position + 1, Environment.NewLine));
                                do
                                {
                                    Thread.Sleep(20);
                                } while (Msg.GetStringReply() != "OK");
                                return objTubeHeightRet;
                            }
                            if (objTubeHeightRet.errCode == 2)
                            {
                                Msg.dialogReply = DialogResult.None;
                                Graphic(EnumGraphicCommandID.ShowMessage, string.Format("The detected height of tube in the {0} at position {1}{2}is not consistent with the expected height or the tube is uncapped.{2}This needs to be corrected before running the workflow",
                                    objRackChange.RackClass.Name.Replace(",", ""), objRackChange.Position + 1, Environment.NewLine));
                                do
                                {
                                    Sleep(20);
                                } while (Msg.GetStringReply() != "OK");
                                return objTubeHeightRet;
                            }
                        }
                        // Without a group the height already stored on rack ends the loop.
                        if (dg == null)
                        {
                            break;
                        }
                        // A good reading becomes the height of every rack from StartRack to
                        // EndRack, both in the saved rack list and in DeckData.gWFRacks, which are
                        // indexed by the same rack number.
                        for (int i = dg.StartRack; i <= dg.EndRack; i++)
                        {
                            //-- save actual height to the database
                            objRacks[i].ObjHeight = objTubeHeight;
                            DeckData.gWFRacks[i].ObjHeight = objTubeHeight;
                        }
                        SysData.UofW.Racks.SaveChanges();
                        objTubeHeightRet.completionCode = CompletionCode.SUCCESS;
                        // The object's own height is set and, when the rack class detect offset is
                        // not negative, the touch also counts as detecting the tube, so it is
                        // marked Found and highlighted.
                        dg.DeckObjects[objTubeIndex].ObjHeight = objTubeHeight;
                        if ((objTubeHeightRet.completionCode == CompletionCode.SUCCESS) & objRackChange.RackClass.TubeDetectOffset > -1)
                        {
                            //-- we are scanning for tubes too
                            dg.DeckObjects[objTubeIndex].ObjFound = wfObj.EnumObjFound.Found;
                            HighlightTube(dg, objRackChange, curPos, enum_TubeStatus.Found);
                        }
                        break;
                    }
                    else if (objTubeHeight <= 0)
                    {   // -- no tube found
                        // No contact; for rack class "7718" this is fatal: IsCancelledMsg gets the
                        // aspiration-needle text and an exception with that text is thrown.
                        objTubeHeightRet.completionCode = CompletionCode.TUBE_NOT_DETECTED;
                        if (objRackChange.ClassID != "7718")
                        {
                            break;
                        }
                        IsCancelledMsg = $"{AppGlobals.ASPIRATION_NEEDLE_NOTFOUND}\nPlease ensure the Needle is correctly located and restart the Workflow";
                        throw (new Exception(AppGlobals.ASPIRATION_NEEDLE_NOTFOUND));
                    }
                    if (gotWholeRackHeight)
                    {   // -- we have detected the whole rack height
                        break;
                    }
                    objTubeIndex += 1;
                }
                // The bumper is re-armed on leaving the loop.
                TheSampler.Active_Bumper(true);

                if (objTubeHeightRet.completionCode == CompletionCode.INTERNAL_ERROR)
                {
                    objTubeHeightRet.completionCode = CompletionCode.MISSING_TUBE;
                    return objTubeHeightRet;
                }

                return objTubeHeightRet;
            }
            catch (Exception ex)
            {
                // Abort exceptions keep their message unchanged; others get a sampler
                // height-detection context added.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                {
                    throw new Exception(ex.Message);
                }
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[SAMPLER:] Error Detecting Tube Height"));
            }
            finally
            {
                if (ProcessMode == EnumProcessMode.PRODUCTIONReal && sw_m != null)
                {
                    sw_m.ForceStopInternal();
                    try
                    {
                        frameName = String.Format("{0}", sTrace.GetFrame(1).ToString().Split(' ')[0]);
                        sw_m.Stop(sw_m.Make_SpecialInfo_ComparisonString("[FROM: " + frameName + "()]"));
                    }
                    catch (Exception)
                    {
                        sw_m.Stop("");
                    }
                }

                // IgnoreBumperFault, which DetectTubeHeight sets, is cleared on every exit, and
                // OnExecuted runs on every exit.
                daltaRaSampler.Instance.IgnoreBumperFault = false;
                OnExecuted();
            }
        }

        /// <summary>
        /// Shifts the acceptance window: outside demo, filter-type racks raise both bounds by the
        /// installed sub-tool height for that class, and a second-layer object lowers both by 7.
        /// Example: 94..102 with a sub tool of 12 becomes 106..114, and on a second layer 99..107.
        /// </summary>
        private void AdjustBoundary(string classID,bool isOnSecondLayerOfFilterRack, bool isFilterTypeRack, ref float low, ref float high)
        {
            if (!Mode.IsDemo)
            {
                // filter heights are defined the same as tubes, so when the tool touches off a basket or filter
                // the boundaries are raised by the sub tool height
                if (isFilterTypeRack)
                {
                    low += SubToolHeightAdj(classID);
                    high += SubToolHeightAdj(classID);
                }
            }

            // the second layer sits 7mm into the layer below
            if (isOnSecondLayerOfFilterRack)
            {
                low = low - 7 ;
                high = high - 7;
            }
        }

        /// <summary>
        /// Tells whether the object being processed lies in section "2" of a multi-layered rack,
        /// the first section "2" object marking the boundary. A group starting at or past it counts
        /// as second layer; one starting before and ending at or past it counts once
        /// CurrentObjIndex reaches the boundary minus StartPos. Example: boundary 24, StartPos 20,
        /// EndPos 40: CurrentObjIndex 4 gives true, 3 false. Single-layer racks give false; with no
        /// section "2" object the boundary stays -1, so any StartPos of -1 or more gives true.
        /// </summary>
        public bool AreProcessingObjectsOnRacksSecondLayer(wfDeckGroup dg, DbRack activeRack)
        {
            bool brc = false;
            int tubeIndexStartTwoLayer = -1;

            if (activeRack.IsMultiLayered())
            {
                // tubes are assumed to start from every rack's index 0
                for (int i = 0; i < activeRack.Objects.Count; i++)
                {
                    if (activeRack.Objects[i].Section == "2")
                    {
                        tubeIndexStartTwoLayer = i;
                        break;
                    }
                }

                bool startIndexOrStartRackOnFirstLayer = dg.StartPos >= tubeIndexStartTwoLayer;
                bool startIndexOrStartRackOnSecondLayer = (dg.StartPos < tubeIndexStartTwoLayer && !(dg.EndPos < tubeIndexStartTwoLayer));

                if (startIndexOrStartRackOnFirstLayer)
                {
                    return true;
                }
                if (startIndexOrStartRackOnSecondLayer)
                {
                    int passIndex = tubeIndexStartTwoLayer - dg.StartPos;

                    if (dg.CurrentObjIndex >= passIndex)
                    {
                        return true;
                    }
                }
            }

            return brc;
        }

        /// <summary>
        /// Runs one bumper probe down toward targetHeight and returns the height above base where
        /// the tube top was touched, or -1 with no contact. On contact the tool backs off 5 and
        /// probes again at speed 3 to 1 past the first contact; if that touches, the height is
        /// recomputed from its position with bumperCorrectionZ removed, otherwise the first
        /// contact's height is returned. The first contact, the second probe and a second contact
        /// each add one to the BUMPER_FAULT usage count.
        /// </summary>
        public float DetectTubeHeight(float targetHeight, int fastSpeed, int slowSpeed, float preCollisionPos, float highBoundary)
        {
            WF_RUN_TIME.eStopWatch sw_m = null;

            #region WF_RUN_TIME

            if (ProcessMode == EnumProcessMode.PRODUCTIONReal)
            {
                sw_m = new WF_RUN_TIME.eStopWatch(string.Format("DetectTubeHeight() - RackPos:{0}", CommandBase.ActiveRack.Position), false);
                sw_m.Start();
            }

            #endregion WF_RUN_TIME

            try
            {
                daltaRaSampler.Instance.DetectingTube = true;
                daltaRaSampler.Instance.Active_Bumper(true);
                daltaRaSampler.Instance.IgnoreBumperFault = true;
                daltaRaSampler.Instance.GetPosition(true);

                // Height above base becomes a Z as (BasePos - mm_F) - height, then calibrated.
                // Example: BasePos 200, mm_F 20 and height 83 give 97 before calibration.
                targetHeight = Calibration.Instance.Cal_Z((DeckInfo.BasePos - daltaRaSampler.Instance.mm_F) - targetHeight, 1, false);

                // The high boundary is handed to the sampler for this probe and reset to 0 in
                // finally.
                daltaRaSampler.Instance.ObjectHeightHighLimit = highBoundary;
                daltaRaSampler.Instance.FaultChecking(4);

                // A probe command that does not return SUCCESS gives -1 at once.
                if (daltaRaSampler.Instance.GetTubeHeight(targetHeight, fastSpeed, slowSpeed, preCollisionPos).CompletionCode != CompletionCode.SUCCESS)
                {
                    return -1.0f;
                }

                daltaRaSampler.Instance.WaitForCompletion(60000);

                #region HANDLING Your BUMPER FAULT

				// BumperFaultBypassed means the probe touched something; the flag and the sampler
				// fault are cleared and the position is read back.
				if (daltaRaSampler.Instance.BumperFaultBypassed)
                {
					daltaRaSampler.Instance.BumperFaultBypassed = false;
                    Usage.Instance.AddValue(Usage.Data.BUMPER_FAULT, 1);
					TheSampler.Active_Bumper(false);
					TheSampler.ForceClearCurrentFault(20);
                    TheSampler.GetPosition(true);
                    daltaRaSampler.Instance.GetPosition(true);

					// The reached Z is converted back with calibration direction -1, and the
					// height above base is BasePos minus that Z minus mm_F.
					float reachedPos_z = Calibration.Instance.Cal_Z(daltaRaSampler.Instance.mm_Z, -1, false);
                    float reachedPosition = DeckInfo.BasePos - reachedPos_z - daltaRaSampler.Instance.mm_F;

                    // Backs off 5 at the fast speed, then re-arms the bumper and checks it cleared
                    // before the slow probe.
                    MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, reachedPos_z -5, fastSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);

                    TheSampler.Active_Bumper(true);

                    daltaRaSampler.Instance.CheckBumperCleared(100);

					if(daltaRaSampler.Instance.ExceededMaxAbnormalBumperTriggerLimit)
                    {
                        SetWorkflowException($"Abnormal bumper signal has been detected. Please Contact Tech Support.");
                    }

                    // -- probe again slowly
                    daltaRaSampler.Instance.IgnoreBumperFault = true;
                    daltaRaSampler.Instance.DetectingTube = true;
                    daltaRaSampler.Instance.FaultChecking(4);
                    // Slow second probe at speed 3 to 1 past the first contact.
                    MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, reachedPos_z + 1, 3, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                    Usage.Instance.AddValue(Usage.Data.BUMPER_FAULT, 1);

                    if (daltaRaSampler.Instance.BumperFaultBypassed)
                    {
                        daltaRaSampler.Instance.BumperFaultBypassed = false;
                        daltaRaSampler.Instance.DetectingTube = true;
                        daltaRaSampler.Instance.Active_Bumper(false);
                        daltaRaSampler.Instance.ClearCurrentFault(true);
                        daltaRaSampler.Instance.GetPosition(false);

                        // Second contact: height from the raw Z minus bumperCorrectionZ,
                        // calibrated back and converted to height above base.
                        reachedPosition = DeckInfo.BasePos - Calibration.Instance.Cal_Z(daltaRaSampler.Instance.mm_Z - SamplerData.bumperCorrectionZ, -1, false) - daltaRaSampler.Instance.mm_F;

                        if (CommonSettings.Write_To_Console)
                        {
                            Console.WriteLine(" #######   Raw Z: {0}, Real Z: {1},  CalTubeHeight: {2}",
                                              daltaRaSampler.Instance.mm_Z, Calibration.Instance.Cal_Z(daltaRaSampler.Instance.mm_Z, -1, false), reachedPosition);
                        }
						daltaRaSampler.Instance.DetectingTube = false;

                        Usage.Instance.AddValue(Usage.Data.BUMPER_FAULT, 1);
                    }

                    return reachedPosition;
                }

                #endregion

                // No contact: detection ends and -1 reports no tube.
                daltaRaSampler.Instance.DetectingTube = false;

                return -1.0f;
            }
            catch (Exception ex)
            {
                // Rethrown with the message only.
                throw new Exception(ex.Message);
            }
            finally
            {
                #region WF_RUN_TIME

                if (ProcessMode == EnumProcessMode.PRODUCTIONReal && sw_m != null)
                {
                    double estimate = sw_m.ForceStopInternal();
                    double realTime = WF_RUN_TIME.GetProcessTime(EnumWFRunTime.DetectTubeHeight_SingleScan);
                    sw_m.Stop(sw_m.Make_RealVsEstimate_ComparisonString("DetectTubeHeight() in TubeCommands.cs", realTime, estimate));
                }

                #endregion WF_RUN_TIME

                // The high limit and the bypass flag are reset on every exit so the next probe
                // does not inherit them.
                daltaRaSampler.Instance.ObjectHeightHighLimit = 0;

                #region HANDLING Your BUMPER FAULT

				daltaRaSampler.Instance.BumperFaultBypassed = false;

                #endregion
            }
        }

        /// <summary>
        /// Probes tube height for the group's current rack when none is stored, or regardless for a
        /// filter touch-off. SPEED and SPE_MX groups are not probed, and outside PRODUCTIONReal a
        /// default TubeHeight is returned after the description. No target, index or correction is
        /// given, so Detect_TubeHeight falls back to the group's current object and
        /// TubeHeightCorrection.
        /// </summary>
        public TubeHeight ScanRacksForTubeTop(wfDeckGroup dg, bool workflowRunFilterTouchOff = false)
        {
            DbRack objRack = Get_Current_Rack(dg);
            var objTubeTopReturn = new TubeHeight();
            if (!workflowRunFilterTouchOff && objRack.ObjHeight > 0)
            {
                return objTubeTopReturn;
            }
            if (dg.GroupObjType == "SPEED" || dg.GroupObjType == "SPE_MX")
            {
                return objTubeTopReturn;
            }
            Description(string.Format("Detect height of tubes in racks for {0}", dg.Name));

			if (ProcessMode != EnumProcessMode.PRODUCTIONReal)
			{
				return objTubeTopReturn;
			}

            return Detect_TubeHeight(objRack, dg, -1, -1, -1, workflowRunFilterTouchOff);
        }

        /// <summary>
        /// Search and set TubeTop value into the database for all tubes of the deck group's rack
        /// </summary>
        /// <param name="dg"></param>
        /// <param name="forced"></param>
        /// <param name="heightMargin"></param>
        /// <returns></returns>
        public bool SetTubeTop(wfDeckGroup dg, bool forced = false, int heightMargin = 0)
        {
            // Gives the rack Get_DB_Rack returns for the group a tube height. A rack with no
            // detect offset takes its default; a missing height, or forced, is filled from the
            // default in demo or when EnableGetTubeHeights (default false) is off, and is probed
            // otherwise. heightMargin goes to Detect_TubeHeight as heightCorrection; its default 0
            // is not -1, so the group's TubeHeightCorrection is not substituted. Returns true in
            // PRODUCTIONReal whatever the probe result, false otherwise; exceptions are wrapped
            // with the inner one kept.
            try
            {
                if (ProcessMode != EnumProcessMode.PRODUCTIONReal)
                {
                    return false;
                }
                DbRack objRack = Get_DB_Rack(dg, 1);

                if (objRack.RackClass.TubeDetectOffset == 0 && objRack.ObjHeight <= 0)
                {
                    objRack.ObjHeight = objRack.DefaultObjectHeight;
                    SysData.UofW.Racks.SaveChanges();
                }

                if (((objRack.ObjHeight <= 0)) | forced)
                {
                    if (Mode.IsDemo || !SysData.UofW.Settings.GetBool("EnableGetTubeHeights", false))
                    {
                        objRack.ObjHeight = objRack.DefaultObjectHeight;
                        SysData.UofW.Racks.SaveChanges();
                    }
                    else
                    {
                        CompletionCode objResults = Detect_TubeHeight(objRack, dg, -1, -1, heightMargin).completionCode;
                    }
                }

                bool objRetrun = true;
                objRack = null;

                return objRetrun;
            }
            catch (Exception ex)
            {
                throw new Exception("Error while setting the tube height. " + ex.Message, ex);
            }
        }

		/// <summary>
		/// Finds the next index after startIndex whose object is Found, scanning with
		/// DetectTubeInRack as it goes. When the group may not advance and forcedNext is false,
		/// startIndex (anything below -1 raised to -1) comes back unchanged. Some rack classes,
		/// FILTERTEST and INVALID modes, and matched dispense into an already dispensed tube accept
		/// the index without it being Found. Running past ObjectCount throws an
		/// insufficient-objects exception naming the rack.
		/// </summary>
		public int GetNextFoundIndex(wfDeckGroup dg, int startIndex, EnumGroupType groupType = EnumGroupType.StartRack, bool forcedNext = false, bool doingHandling = true)
		{
			if (startIndex < -1)
			{
				startIndex = -1;
			}
			if (!dg.AllowSetNextObject && !forcedNext)
			{
				// object is not found so far, but not allowed to change to an undetected object
				return startIndex;
			}
			int i = startIndex;
			int val = -1;
			do
			{
				++i;
				if (i >= dg.ObjectCount)
				{
					// The word "rack" is left out when the class name already ends with that word
					// in any case. Example: "Tube Rack" gives "Tube Rack  at deck position 3" and
					// "Vial Holder" gives "Vial Holder rack at deck position 3"; an empty class
					// name becomes "The".
					string rackClassName=dg.CurrentRack.RackData.ClassName.Trim();
				    string suffix = "rack";
				    if (rackClassName.Contains(" "))
				    {
				        string[] split1 = rackClassName.Split(' ');
				        if (split1[split1.Length - 1].ToUpper() == "RACK")
				        {
				            suffix = "";
				        }
				    }
					throw new Exception(string.Format("{0} {4} at deck position {1} has insufficient {2} in group {3}",
                        dg.CurrentRack.RackData.ClassName=="" ? "The" : dg.CurrentRack.RackData.ClassName.Trim(), dg.CurrentRack.Position + 1, dg.CurrentRack.GetTypeDescription(true), dg.GroupIndex, suffix));
				}

				// && binds tighter than ||, so classes "0050", "0051" and "0052" are accepted
				// without detection whether or not sub-tool touch-off is enabled, while "0021",
				// "0020" and "0056" need it enabled.
				if (WorkflowRunSubToolTouchOffEnabled && (dg.CurrentRack.ClassID == "0021" || dg.CurrentRack.ClassID == "0020"
					|| dg.CurrentRack.ClassID == "0056") || dg.CurrentRack.ClassID == "0050" || dg.CurrentRack.ClassID == "0051" || dg.CurrentRack.ClassID == "0052")
				{
					// disabled tube detect for collection, basket and filter during touch off.
					val = i;
					break;
				}

				// Scans this object if it has no result yet; the loop condition then reads that
				// result.
				DetectTubeInRack(dg, Get_Current_Rack(dg), i);
				if (ProcessMode == EnumProcessMode.FILTERTEST || ProcessMode == EnumProcessMode.INVALID)
				{
					// -- always return the first valid source index
					val = i;
					break;
				}
				// matched dispense only goes to the destination tube that has been dispensed to
				if (MatchedDispense && dg.GroupPrevDispensed && dg.DeckObjects[i].ObjDispensed)
				{
					val = i;
					break;
				}
			} while (dg.DeckObjects[i].ObjFound !=
			          wfObj.EnumObjFound.Found);

            val = i;
			return val;
		}

		/// <summary>
		/// Like GetNextFoundIndex but with no start index or exception: from CurrentObjIndex it
		/// scans forward and stores the first Found index in NextObjIndex. Running past
		/// ValidationCount, or a group that may not advance, returns with NextObjIndex unchanged.
		/// </summary>
		public void SetNextInputIndex(wfDeckGroup dg)
        {
            if (!dg.AllowSetNextObject)
            {
                // object is not found so far, but not allowed to change to an undetected object
                return;
            }

            int i = dg.CurrentObjIndex;

            if (i < -1)
            {
                i = -1;
            }

            do
            {
                ++i;
                if (i >= dg.ValidationCount) return;
                DetectTubeInRack(dg, Get_Current_Rack(dg), i);

                // -- continue until found
            } while (dg.DeckObjects[i].ObjFound != wfObj.EnumObjFound.Found);

            dg.NextObjIndex = i;
        }

        /// <summary>
        /// Full-scans every not-yet-checked object of the group for presence, probing tube height
        /// first where none is stored. CurrentObjIndex is set to -1 so SetNextObjIndex starts at
        /// the first object, and the saved index is restored on every exit. Racks without a cap
        /// thickness, SPEED and SPE_MX groups, capped groups and non-real modes return at once.
        /// MISSING_TUBE comes back at once when a height probe fails, or after the loop when any
        /// scan missed; otherwise SUCCESS.
        /// </summary>
        public CompletionCode ScanRackForTubes(wfDeckGroup dg, bool doRescan = false)
        {
            int objTubeIndex = dg.CurrentObjIndex;
            int objDetected = 0;
            int curDGIndex = -1;
            dg.CurrentObjIndex = -1;

            bool Rescan = false;
            DbRack objRack = Get_Current_Rack(dg);
            CompletionCode chkResults = 0;

            if (objRack.RackClass.DefaultCapThickness <= 0)
            {
				// -- if there is no cap then there is no need to do tube detect on the rack
                dg.CurrentObjIndex = objTubeIndex;
                return chkResults;
            }

            if (dg.GroupObjType == "SPEED" || dg.GroupObjType == "SPE_MX" || dg.ObjCapped == EnumCapped.Capped)
            {
                dg.CurrentObjIndex = objTubeIndex;
                return CompletionCode.SUCCESS;
            }

            if (ProcessMode != EnumProcessMode.PRODUCTIONReal)
            {
                dg.CurrentObjIndex = objTubeIndex;
                return CompletionCode.SUCCESS;
            }

            try
            {
                do
                {
                    curDGIndex++;
                    // The loop ends after ValidationCount steps, once ValidationCount objects were
                    // detected, or when SetNextObjIndex has no next object.
                    if (curDGIndex >= dg.ValidationCount || objDetected >= dg.ValidationCount || dg.SetNextObjIndex(true) == -1)
                    {
                        break; //-- no more tubes
                    }

                    objRack = Get_Current_Rack(dg);

                    // No stored height: probe it, and any non-zero result ends the scan with
                    // MISSING_TUBE; the probe may also mark the tube Found.
                    if (objRack.ObjHeight == 0)
                    {
                        chkResults = Detect_TubeHeight(objRack, dg, -1).completionCode;
                        if (!(chkResults == 0))
                        {
                            return CompletionCode.MISSING_TUBE;
                        }
                        objDetected += 1;
                    }
                    else
                    {
                        // -- only do tubes which have not been detected yet
                        if (dg.DeckObjects[dg.CurrentObjIndex].ObjFound == wfObj.EnumObjFound.NaN)
                        {
                            // forcedTubeScan makes GotoSetup full-scan even with tube detection
                            // disabled in settings, and is reset right after the call; a miss sets
                            // Rescan but the scan goes on to the remaining objects.
                            forcedTubeScan = true;
                            chkResults = GotoSetup(dg, dg.CurrentObjIndex, daltaRaSampler.MoveMode.FullScan, false, true, true, doRescan);
                            forcedTubeScan = false;
                            if (chkResults != 0)
                            {
                                Rescan = true;
                            }
                            if (dg.DeckObjects[dg.CurrentObjIndex].ObjFound.Equals(wfObj.EnumObjFound.Found))
                            {
							    objDetected += 1; //-- the full scan detected the tube -so do not detect it again
						    }

						    // After each scan Z goes to the detect height above the stored tube
						    // top before moving on.
						    float zPos = DeckInfo.BasePos - TheSampler.mm_F - objRack.ObjHeight - Math.Abs(objRack.RackClass.TubeDetectOffset);

						    MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, zPos, Speed.Z, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                        }

                        // Stops at the group's last object; this check is made only for racks with
                        // a stored height.
                        if (dg.IsAtEndObj(true, dg.CurrentObjIndex)) break;
                    }
                } while (true);
                if (Rescan)
                {
                    return CompletionCode.MISSING_TUBE;
                }

                return CompletionCode.SUCCESS;
            }
            finally
            {
                //-- restore objIndex
                dg.CurrentObjIndex = objTubeIndex;
            }
        }

        /// <summary>
        /// Counts how many of the next tubesToScan objects of targetGroup are present, scanning
        /// them if needed, and restores CurrentObjIndex afterwards. Besides counts it returns -1
        /// when a matched-sequential search with matched tubes runs out, 1 as soon as source and
        /// target objects at the source's next index are both Found, -3 when they are not and the
        /// group may advance, and -2 when a matched-sequential task group stops short, in which
        /// case the group is left at MatchTubeIndex.
        /// </summary>
        public int ScanRacksForNextTubes(wfDeckGroup targetGroup, EnumGroupType groupType = EnumGroupType.StartRack,
                                          int tubesToScan = 1, bool doingHandling = true, bool forceScan = false, bool checkTubes = false, bool MatchedSequential = false, wfDeckGroup sourceGroup = null)
        {
            // if counts >1 then its the group of aliquots

            if (targetGroup == null)
            {
                return 0;
            }
            int objSavedIndex = targetGroup.CurrentObjIndex;
            try
            {
                // Non-production reports one tube.
                if (ProcessMode != EnumProcessMode.PRODUCTIONReal && ProcessMode != EnumProcessMode.PRODUCTIONDemo)
                {
                    return (1);
                }
                CanPauseHere();
                if (targetGroup.StartRack > 15)
                {
                    return tubesToScan;	//-- Chips never have lids
                }
                DbRack objRack = Get_Current_Rack(targetGroup);

                // With no cap to sense, the count comes from positions left. Example:
                // ValidationCount 10, CurrentObjIndex 3 gives 6 when the group may advance and 7
                // when it may not; a negative index with no advance gives 10; each result is
                // capped at tubesToScan.
                if (objRack.RackClass.DefaultCapThickness <= 0 || targetGroup.ObjCapped == EnumCapped.Capped)
                {
					// -- no need to do tube detect, there's no way to detect
					int objReturn = 0;
					if (targetGroup.AllowSetNextObject)
					{
						objReturn = targetGroup.ValidationCount - (targetGroup.CurrentObjIndex + 1);
					}
					else if (targetGroup.CurrentObjIndex < 0)
					{
						objReturn = targetGroup.ValidationCount;
					}
                    else
                    {
                        objReturn = targetGroup.ValidationCount - targetGroup.CurrentObjIndex;
                    }

                    if (objReturn > tubesToScan)
                    {
                        objReturn = tubesToScan;
                    }
                    return objReturn;
                }

                // With detection and scanning off and nothing pre-scanned or requested, or in
                // demo, the count comes from objects already used by the task rather than from
                // sensing, counted from the current object when the group may not advance and from
                // -1 when it may; the result is capped at tubesToScan.
                if ((!targetGroup.PreScanned && !SysData.UofW.Settings.GetSingle("EnableTubeDetection").BoolValue
                    && !SysData.UofW.Settings.GetSingle("EnableTubeScan").BoolValue
                    && !checkTubes)
                    || ProcessMode == EnumProcessMode.PRODUCTIONDemo)
                {
					int remainder = -1;
					int cObjIndex = targetGroup.CurrentObjIndex;
					if (cObjIndex < 0)
					{
						cObjIndex = 0;
					}
                    if (!targetGroup.AllowSetNextObject)
                    {
						remainder = targetGroup.ValidationCount - targetGroup.TotalObjUsedInTask(cObjIndex) + 1;
                    }
					else
                    {
						remainder = targetGroup.ValidationCount - targetGroup.TotalObjUsedInTask(-1);
                    }

					if (remainder > tubesToScan)
					{
						remainder = tubesToScan;
					}

					return (remainder);
                }

                Description(string.Format("Scan the presence of {0} tubes", targetGroup.StrGroupIndex));

                int tubesDetected = 0;
                // checkTubes restarts the scan from the first object; the saved index is restored
                // afterwards.
                if (checkTubes)
                {
                    targetGroup.CurrentObjIndex = -1;
					// force scan to start at the beginning
                }
                int scanIndex = targetGroup.CurrentObjIndex;

				while(true)
				{
				    // GetNextObjIndex returns -1 at the end of the group; forceScan is passed
				    // through to it.
				    scanIndex = targetGroup.GetNextObjIndex(forceScan, scanIndex);
                    if (scanIndex == -1)
                    {
                        if (MatchedSequential)
                        {
							// matched to sequentials reached the end of the tubes trying to find an index where
							// task tubes match vial tubes. return -1 immediately
							if(MatchedTaskGroup && MatchedTubes)
							{
								targetGroup.CurrentObjIndex = objSavedIndex;
								return -1;
							}
                        }
                        break;
                    }

                    int sourceScanIndex = 0;
                    if (sourceGroup != null)
                    {
                        sourceScanIndex = sourceGroup.CurrentObjIndex;
                        sourceScanIndex = sourceGroup.GetNextObjIndex(false, sourceScanIndex);
                    }

                    objRack = Get_Current_Rack(targetGroup);

                    // Matched-sequential task groups with matched tubes compare target and source
                    // objects at the source's next index; matched dispense counts every object, or
                    // only dispensed-to ones when the group was dispensed to before; other cases
                    // count Found objects.
                    if (MatchedSequential && MatchedTaskGroup)
                    {
                        if (MatchedTubes && sourceGroup != null)
                        {
                            DetectTubeInRack(targetGroup, objRack, scanIndex);

                            bool tubeFound = sourceGroup.DeckObjects[sourceScanIndex].ObjFound ==
                                wfObj.EnumObjFound.Found;
                            bool primedTubes = targetGroup.DeckObjects[sourceScanIndex].ObjFound ==
                                wfObj.EnumObjFound.Found;

                            if (tubeFound && primedTubes)
                            {
                                return 1;
                            }

							if(targetGroup.AllowSetNextObject)
							{
								return -3; // -- sequential and target not full; trying to find a match
							}
                        }
                        else if (MatchedDispense)
                        {
                            if (targetGroup.GroupPrevDispensed)
                            {
                                if (targetGroup.DeckObjects[scanIndex].ObjDispensed)
                                {
                                    tubesDetected += 1;
                                }
                            } else
                            {
                                tubesDetected += 1;
                            }
                        }
                        else if (targetGroup.DeckObjects[scanIndex].ObjFound == wfObj.EnumObjFound.Found)
                        {
                            tubesDetected += 1;
                        }
                    }
                    else if (targetGroup.DeckObjects[scanIndex].ObjFound == wfObj.EnumObjFound.Found)
                    {
                        tubesDetected += 1;
                    }

                    // Stops once tubesToScan tubes are counted; otherwise scanning continues while
                    // CurrentObjIndex plus the count is below ValidationCount, except that
                    // matched-sequential task groups stop there with -2 after switching the saved
                    // index to MatchTubeIndex.
                    if (tubesDetected == tubesToScan)
                    {
                        break; //-- enough tubes found
                    }
                    if (targetGroup.CurrentObjIndex + tubesDetected < targetGroup.ValidationCount)
                    {
						if(!(MatchedTaskGroup && MatchedSequential))
						{
							continue;
						}
                        objSavedIndex = MatchTubeIndex;

                        tubesDetected = -2;
                    }
                    break;
                }
                targetGroup.CurrentObjIndex = objSavedIndex;

                return tubesDetected;
            }
            finally
            {
                // Restores the saved index on every exit, including the -1, 1 and -3 returns.
                targetGroup.CurrentObjIndex = objSavedIndex;
            }
        }

        /// <summary>
        /// Settles ObjFound for one object that has no result yet. Racks without a cap thickness
        /// and capped groups are marked Found without moving, as is any object when detection is
        /// disabled or in demo. Otherwise the foot goes to its find position at the detect height
        /// over the stored tube top, GotoSetup full-scans the object and marks it Found or
        /// NotFound, and Z and foot return to that height. -1 and null select the group's current
        /// object and rack.
        /// </summary>
        public void DetectTubeInRack(wfDeckGroup targetGroup, DbRack rack = null, int tubeIndex = -1)
        {
            if (tubeIndex == -1)
            {
                tubeIndex = targetGroup.CurrentObjIndex;
            }

            if (rack == null)
            {
                rack = Get_Current_Rack(targetGroup);
            }

            if (targetGroup.DeckObjects[tubeIndex].ObjFound != wfObj.EnumObjFound.NaN)
            {
                return;	// -- already detected as missing or found.
            }
            if (rack.RackClass.DefaultCapThickness <= 0 || targetGroup.ObjCapped == EnumCapped.Capped)
            {
                targetGroup.DeckObjects[tubeIndex].ObjFound = wfObj.EnumObjFound.Found;
                return;
            }

            if (SysData.UofW.Settings.GetSingle("EnableTubeDetection").BoolValue
                && ProcessMode != EnumProcessMode.PRODUCTIONDemo
                && targetGroup.DeckObjects[tubeIndex].ObjFound == wfObj.EnumObjFound.NaN)
            {
                Graphic(EnumGraphicCommandID.HighLightDeckTube,
                    "Scanning tube " + (tubeIndex + 1) + " in rack at position " + (rack.Position + 1));
                var strFootPositions = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.Find, 0f, null);
                float zPos = DeckInfo.BasePos - strFootPositions.fPos - rack.ObjHeight - Math.Abs(rack.RackClass.TubeDetectOffset);
                // Smaller Z is higher: if the tool is below the detect height it rises together
                // with the foot; otherwise only the foot moves and Z stays where it is.
                if (TheSampler.mm_Z > zPos)
                {
					MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, zPos, Speed.Z, strFootPositions.fPos, Speed.Z, MoveCommands.NoPort, strFootPositions.gPos, Speed.Z, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
				}
				else
				{   //-- higher than the expected height
					MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, strFootPositions.fPos, Speed.F, MoveCommands.NoPort, strFootPositions.gPos, Speed.F, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
				}
                ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Find);
                // The full scan sets the result and, on a miss, records the missing-tube workflow
                // exception.
                GotoSetup(targetGroup, tubeIndex, daltaRaSampler.MoveMode.FullScan);
                // Foot positions are read again after the scan, and the tool returns to the detect
                // height with them.
                strFootPositions = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.Find, 0f, null);
                MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, zPos, Speed.Z, strFootPositions.fPos, Speed.Z, MoveCommands.NoPort, strFootPositions.gPos, Speed.Z, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort, MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.SetPos);
                ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Find);
            }
            else
            {
                targetGroup.DeckObjects[tubeIndex].ObjFound = wfObj.EnumObjFound.Found;
            }
        }


        /// <summary>
        /// Prepares the tool to draw from the source group's current object. Nothing happens when
        /// the tool is already on that rack with a needle insert recorded. An installed accessory
        /// at an input port is connected through PortsCommands, a tube group moves the tool with
        /// MoveToolTo using the piercer and needle positions, and other object types are left
        /// alone.
        /// </summary>
        public void ConnectToObject(EnumToolPosition toolPosition, wfDeckGroup sourceGroup, float piercerPosition = -1000, float needlePosition = -1001)
        {
			if (ActiveTool_DeckPos == sourceGroup.CurrentRack.Position && ActiveInfo_NeedleInsertLength != 0)
            {
                //-- already inserted; state tracked.
                return;
            }

            if (sourceGroup.IsInstalledAccessory && sourceGroup.CurrentRack.IsType(SMPORT.GetAllInputPorts(),sourceGroup.CurrentPosIndex,true))
            {
                PortsCommands.Instance.ConnectToPort(sourceGroup);
            }
            else if (sourceGroup.IsType("TUBE"))
            {
				GraphicStatus("Preparing to aspirate from a tube");
				ToolCommands.Instance.MoveToolTo(toolPosition, sourceGroup, piercerPosition, needlePosition);
            }
        }

        /// <summary>
        /// Undoes ConnectToObject: with no needle inserted it returns, except in demo; an installed
        /// accessory at any port is disconnected through PortsCommands, and anything else gets its
        /// needle extracted.
        /// </summary>
        public void DisconnectFromObject(wfDeckGroup dg)
        {
            if (ActiveInfo_NeedleInsertLength == 0&&ProcessMode != EnumProcessMode.PRODUCTIONDemo)
            {
                return;
            }
            if(dg.IsInstalledAccessory && dg.CurrentRack.IsType(SMPORT.GetAllPorts(), dg.CurrentPosIndex, true))
            {
                PortsCommands.Instance.DisconnectFromPort(dg);
            }
            else
            {
                ToolCommands.Instance.ExtractNeedle(false, true, false, false);
            }
        }
        #endregion Detect tubes in deckgroup methods
        #endregion TubeCommands Intrinsic Methods
    }
}
