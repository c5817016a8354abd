using System;
using System.Linq;
using TelroLix;
using TelroLix.Core;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.BusinessLayer;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Commands;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Accessories;

namespace daltaRa.Tasks.Filtering
{
    public class LH_Filtering : CommandBase
    {
        private const string SUBTOOL_ID = "0710";

        public CompletionCode PickupFilter(wfDeckGroup dg)
        {
            Description(String.Format("Install the next filter from the filter rack at position {0} onto the tool", dg.StartPos));
            if (ProcessMode != EnumProcessMode.NormalProcessing &&
                ProcessMode != EnumProcessMode.FullSimulation)
                return CompletionCode.Success;

            var ftPositions = new ToolData.FootPositions();
            LH_Luer.Instance.GetFootPositions(EnumFootPosition.NeedleFilterSheetPull, -1f, ActiveTool);

            dg.AllowSetNextObject = true;

            // The rack only moves on to the next object when sub-tool touch-off is disabled or no
            // object has been selected yet (index < 0). Otherwise the current object is kept.
            if (!WorkflowRunSubToolTouchOffEnabled || dg.CurrentObjIndex < 0)
                TubeCommands.Instance.GotoNextObject(dg);
            DbRack r = Get_Current_Rack(dg);
            if (ProcessMode == EnumProcessMode.FullSimulation)
            {
                // Full simulation makes no moves. It only adds run-time entries with the -1000
                // value and marks the sub-tool as occupied, so the UI and run-time logs stay
                // consistent.
                WF_RUN_TIME.AddTime(EnumWFRunTime.Pickup_Filter, -1000);
                WF_RUN_TIME.AddTime(EnumWFRunTime.Pickup_Filter_MultiMoves, -1000);
                UpdateActiveSubToolData(SUBTOOL_ID, dg, r.Position, SubToolStatus.Occupied);
                return CompletionCode.Success ;
            }
            else
            {
                WF_RUN_TIME.eStopWatch sw1 = new WF_RUN_TIME.eStopWatch("PickupFilter()-1");
                sw1.Start();
                sw1.m_extraInfo = 0d;

                float h = r.ObjHeight;
                if (!WorkflowRunSubToolTouchOffEnabled)
                {
                    // If we are dealing with objects on the second layers don't let the LowerAndNeedleEngagement() method take them too
                    // close to the decks
                    if (TubeCommands.Instance.AreProcessingObjectsOnRacksSecondLayer(dg, r))
                    {
                        // A second-layer rack takes 7 off the height used for the tool moves, so
                        // the tool stays further above the deck.
                        h -= 7f;
                    }
                }
                float x=0,y=0,f=0,g=0,z=0;
                float z_by_feet = 0;

                // The pickup height is the connector length plus the connection-point length plus
                // the engagement deviation. The z targets below are offset by this amount.
                float PickupHeight = SysData.UofW.SubToolClasses.GetSingle(SUBTOOL_ID).SubToolConnectorLength +
                                    ActiveTool.ToolClass.ToolEndToConnectionPointLength  + 
                                         ActiveTool.ToolClass.SubToolEngagementLengthDeviation ;

                float LuerLockCompressionInMM = SysData.UofW.Settings.GetSingle("Default_Luer_Compression").SingleValue;

                //-- Move all feet to lowest position (on the bottom of the filter cartrdige).
                //--  Then we will lift the tool in order to allow the DECK needle to
                //--  push the feet up and therefore lead to the fine adjustment to the feet.
                float FootToSafetyMovingGap = -6;
                // The -6 gap puts the feet target 6 below the object height. The first move goes
                // to this target minus the pickup height, with feet f and g at 0 and r at 59. The
                // second move then comes back to the feet-based z at one tenth speed.
                z_by_feet = Z_At_ToolTipAboveDeck(h + FootToSafetyMovingGap);

                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f,
                                           z_by_feet - PickupHeight, Speed.Z * .5F,
                                           f, Speed.F, -1,
                                           g, Speed.G, -1,
                                           59f, Speed.R, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, 0f, -1000f, 0f, "All",
                                           daltaRaSampler.FootMoveMode.Absolute);

                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f,
                                           z_by_feet, Speed.Z * .1F,
                                           -1000f, -1000f, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, 0f, -1000f, 0f, "All",
                                           daltaRaSampler.FootMoveMode.Absolute);


                // The luer compression is subtracted as well, so the tool rises only as far as
                // needed to press the cartridge onto the connector against the deck needle.
                z_by_feet = Z_At_ToolTipAboveDeck(h - PickupHeight - LuerLockCompressionInMM);

                //-- Move the tool up, it will be touching off with the deck needle in following step
                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f,
                                           z_by_feet, Speed.Z * .1F,
                                           -1000f, -1000f, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, 0f, -1000f, 0f, "All",
                                           daltaRaSampler.FootMoveMode.Absolute);

                //-- Set tool status in UI
                UpdateActiveSubToolData(SUBTOOL_ID, dg, r.Position, SubToolStatus.Occupied);

                if (AppGlobals.useManualFilterEntry && dg.CurrentDeckObj.ObjLength > 0)
                {
                    ActiveSubToolClass = SysData.UofW.SubToolClasses.GetSingle(SUBTOOL_ID);
                    ActiveSubToolClass.Length = dg.CurrentDeckObj.ObjLength;  // Update current filter cartridge length
                }

                z = Optimized_Zpos(-11, true);

                // The feet are set 10 above the needle tip less the foot thickness. x is the foot
                // travel from the current F position, and y is the Z travel remaining after that.
                f = ActiveTipOfNeedle(ActiveTool, false) - ActualFeetThickness() - 10;
                x = f - daltaRaSampler.Instance.mm_F;
                y = daltaRaSampler.Instance.mm_Z - z - x;
                
                ToolCommands.Instance.MoveFeet(Set_feet.All, x, Speed.FZ, y);

                int deckPos = dg.CurrentRack.Position;
                int objIndex = dg.CurrentObjIndex;
                float objLength = DeckData.gWFRacks[deckPos].Objects[objIndex].Length;

                WF_RUN_TIME.eStopWatch sw2;
                // Index 0 means the first filter since the tool was selected, so any lengths
                // stored from an earlier run of this deck group are thrown away and the filter is
                // measured again.
                if (dg.CurrentObjIndex == 0)  // First filter since the tool was selected, measure it and save its length
                {
                    //Reset the object length to default for any remaining subtools of the same class 
                    //  starting at the first position for the deck group to the end 
                    for (int n = 0; n <= dg.EndPos; n++)
                        DeckData.gWFRacks[deckPos].Objects[n].Length = -1;

                    objLength = -1;
                }

                //-- Set new length from current filter cartridge.
                //-- If not the first filters, length is already calculated & stored
                if (objLength == -1)  // First filter since the tool was selected, measure it and save its length
                {
                    float nomFilterLen;
                    if (AppGlobals.useManualFilterEntry)
                    {
                        if ((dg.CurrentDeckObj.ObjLength > 0))
                            nomFilterLen = dg.CurrentDeckObj.ObjLength;
                        else // use default length stored in subtool database
                            nomFilterLen = ActiveSubToolClass.SubToolLength;
                    }
                    else 
                        nomFilterLen = ActiveSubToolClass.SubToolLength;

                    // On the first filter the class default length is used unless a manual
                    // entry is available. That manual value can still replace the stored length on later
                    // filters, through the else-if branch below.
                    if (dg.CurrentObjIndex == 0 && !(AppGlobals.useManualFilterEntry && dg.CurrentDeckObj.ObjLength > 0))
                        nomFilterLen = SysData.UofW.SubToolClasses.GetSingle(SUBTOOL_ID).SubToolLength;

                    // The time spent so far is stored in sw1's m_extraInfo before any touch-off,
                    // so that touch-off time is kept apart from the time accumulated up to this
                    // point.
                    sw1.m_extraInfo = sw1.ForceStopInternal();  // Mark what's been accumulated till now

                    //-- no need to do tip deck needle touch off if fume hood has no needle 
                    if (!AppGlobals.useNeedleTipTouchSensor)
                    {
                        objLength = nomFilterLen;

                    }
                    else
                    {
                        // If maxCartridgeTouchOffCount > 0, limit surface find to only the first N analytes; for rest use the max value
                        if (AppGlobals.maxCartridgeTouchOffCount > 0)
                        {
                            // Index 0 resets the running maximum, so a longest length left over
                            // from an earlier pass is not carried into this pass.
                            if(dg.CurrentObjIndex==0)
                                dg.m_longestCartridge = 0;

                            if (dg.CurrentObjIndex < AppGlobals.maxCartridgeTouchOffCount)
                            { // find unknown cartridge length
                                float cartLengthDelta = LH_Luer.Instance.MeasureSubToolLengthDelta(dg.CurrentRack.Position, false, true);
                                LH_Luer.Instance.AddTouchOffDataToWorkflowOutputAndDebug(nomFilterLen, cartLengthDelta);
                                // -200 is the value returned when no needle was detected. The
                                // pickup stops here with NeedleTouchOffFailed, and no length is
                                // stored for this slot.
                                if (cartLengthDelta == -200f)  // needle length not found in MeasureSubToolLengthDelta()
                                {
                                    LH_Luer.Instance.ShowSubtoolLengthFailureMsg("Needle Length Not Detected!", dg);
                                    return CompletionCode.NeedleTouchOffFailed;
                                }
                                LH_Luer.Instance.CheckSubToolLength(nomFilterLen + cartLengthDelta, dg);
                                // The measured length is the nominal length plus the signed
                                // touch-off delta. For example, 40 + (-0.8) gives 39.2.
                                objLength = nomFilterLen + cartLengthDelta;
 
                                if (objLength  > dg.m_longestCartridge)
                                    dg.m_longestCartridge  = objLength ;
                            }
                            else
                            { // use longest cartridge length of those already measured
                                objLength = dg.m_longestCartridge;
                            }
                        }
                        else
                        { // use unknown cartridge length for all measurements
                            float cartLengthDelta = LH_Luer.Instance.MeasureSubToolLengthDelta(dg.CurrentRack.Position, false, true);
                            LH_Luer.Instance.AddTouchOffDataToWorkflowOutputAndDebug(nomFilterLen, cartLengthDelta);
                            if (cartLengthDelta == -200f)  // needle length not found in MeasureSubToolLengthDelta()
                            {
                                LH_Luer.Instance.ShowSubtoolLengthFailureMsg("Needle Length Not Detected!", dg);
                                return CompletionCode.NeedleTouchOffFailed;
                            }
                            LH_Luer.Instance.CheckSubToolLength(nomFilterLen + cartLengthDelta, dg);
                            objLength = nomFilterLen + cartLengthDelta;
                        }

                    }
                    // Storing the length here lets later pickups of this slot skip the
                    // measurement, because their stored value is no longer -1.
                    DeckData.gWFRacks[deckPos].Objects[objIndex].Length = objLength;
                }
                else if (AppGlobals.useManualFilterEntry && dg.CurrentDeckObj.ObjLength > 0 && objLength != dg.CurrentDeckObj.ObjLength)
                { // additional filters & manual entry values available & do not match what was already measured w/no touch off
                    // A manual entry that differs from the stored length replaces it, both in the
                    // rack data and in the length used for this pickup.
                    objLength = DeckData.gWFRacks[deckPos].Objects[objIndex].Length = dg.CurrentDeckObj.ObjLength;
                }

                sw2 = new WF_RUN_TIME.eStopWatch("PickupFilter()-2");
                sw2.Start();
                sw2.m_extraInfo = 0d;
                // ActiveSubToolClass is assigned only inside the manual-entry branch of this
                // method. In any other case the instance already held by the base class is updated
                // here.
                ActiveSubToolClass.Length = objLength;  // Gets updated in above, based on touch off or manual entry
                float backAwayDistance = 2f;

                //-- first, use fastest move to the height where filter process will engage with a bit of retraction
                x = ActiveTipOfNeedle(ActiveTool, false) - 
                    SysData.UofW.Settings.GetSingle("Foot_NeedleEngage").SingleValue + backAwayDistance;
                // Both feet go to the needle-engage height plus a 2 back-away distance at half
                // speed, so the filter does not engage fully during this fast move.
                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, -1000f, -1000f,
                                           x, Speed.F * .5F, -1,
                                           x, Speed.F * .5F, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, -1000f, -1,
                                           -1000f, 0f, -1000f, 0f, "All",
                                           daltaRaSampler.FootMoveMode.Absolute);

                //-- Move d-axis to the filter needle pickup position
                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, -1000f, -1000f,
                 -1000f, -1000f, -1, -1000f, -1000f, -1,
                 SysData.UofW.Settings.GetSingle("Filter_Needle_Pickup_R").SingleValue, Speed.R, -1,
                 -1000f, -1000f, -1,
                 -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.Absolute);

                //-- Stop the foot rotate
                daltaRaSampler.Instance.FootRotateEnable(false);

                //-- Move feet parking position to the safety, so as to prevent it hitting the deck on the way to filter chuck
                ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.TipFilterSheetPull);

                ActiveTool_DeckPos = dg.CurrentRack.Position;
                // The report uses a 1-based filter number, so index 0 is reported as "Filter #1".
                CommandBase.AddWFReportEvent(TaskProcedureAction.PickupSubTool, "Filter #" + (dg.CurrentObjIndex + 1).ToString(), string.Empty);
                sw2.m_extraInfo = sw2.ForceStopInternal();

                sw1.Stop(sw1.Make_RealVsEstimate_ComparisonString("PickupFilter() in LH_Luer.cs [1]",
                                    WF_RUN_TIME.GetProcessTime(EnumWFRunTime.Pickup_Filter), (double)sw1.m_extraInfo), 0);
                sw2.Stop(sw2.Make_RealVsEstimate_ComparisonString("PickupFilter() in LH_Luer.cs [2]",
                                    WF_RUN_TIME.GetProcessTime(EnumWFRunTime.Pickup_Filter_MultiMoves), (double)sw2.m_extraInfo), 0);

                return CompletionCode.Success;


            }


		 }
	 }
}
