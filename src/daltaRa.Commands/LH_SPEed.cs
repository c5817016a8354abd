// System
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text.RegularExpressions;

// daltaRa 2K
using daltaRa.Common;
using static daltaRa.Common.TaskData;
using daltaRa.Sampler;
using daltaRa.Data;
using daltaRa.BusinessLayer;
using daltaRa.Database;
using daltaRa.CSPopup;
using TelroLix.Core;
using static daltaRa.Common.WF_RUN_TIME;
using daltaRa.BusinessLayer.WorkflowReports;

namespace daltaRa.Commands
{
    /// <summary>
    /// Command class for the solid-phase-extraction syringe. Most state is static or held on
    /// CommandBase, so every caller shares one set of active-subtool and status values.
    /// </summary>
    public class LH_SPEed : CommandBase, IDisposable
    {
        #region Members

        public TaskVariables tv = null;

        //μSPEed related variables
        public static wfDeckGroup SpeedGroup;
        public static wfDeckGroup ActiveSPEedGroup;
        public static wfDeckGroup ActiveSPEmxAspirationNeedleGroup;

        /// <summary>
        /// Backing field for Instance. It is created lazily and cleared only through the Instance
        /// setter.
        /// </summary>
        static LH_SPEed m_instance = null;

        static float disconnectPort_FZ;
        /// <summary>
        /// Status used by DoRecovery to choose a recovery move. MoveSPEedToolTo sets it to
        /// PressdSPEedRoller, Engaged or Parked.
        /// </summary>
        static eSpeedToolStatus SpeedToolStatus;

        /// <summary>
        /// If the value is true, it indicates that next time the syringe will be picked up, the the syringe pickup procedure 
        /// will be a SPE mX Aspiration Needle pickup maneouvre, until the switch to false again.
        /// </summary>
        public static bool pickingUpSPEmxAspNeedle = false;        

        /// <summary>
        /// The value "SPE_MX" makes EngageSPEed record subtool 0801 or 0702 instead of 0800.
        /// </summary>
        public static string SPEedmx_GroupType;

        /// <summary>
        /// Scratch foot/Z distance shared by MoveSPEedToolTo and Do_EngageSPE. It is overwritten on
        /// each use, so it carries no value between calls.
        /// </summary>
        private float FZMove;

        /// <summary>
        /// Fallback group for MoveSPEedToolTo when it is given a null group. It is updated whenever
        /// a non-null group is passed in.
        /// </summary>
        public wfDeckGroup CurrentSubToolGroup;

        #endregion

        #region Public Methods & Properties   
        /// <summary>
        /// Use this to overload this class with other commands
        /// </summary>
        public LH_SPEed()
        {
            // Declare any instances of other command classes that you will need here
        }

        /// <summary>
        /// Singleton to retrieve instance of Commands
        /// </summary>
        public static LH_SPEed Instance
        {
            get
            {
                // Locking on the type object serialises creation and disposal across threads.
                lock (typeof(LH_SPEed))
                {
                    if (m_instance == null)
                    {
                        // Create the instance of MyCommands
                        m_instance = new LH_SPEed();
                    }
                    // This is set on every read of Instance, not only on creation, so any access
                    // marks this as the active command.
                    AppGlobals.MyActiveCommand = "LH_SPEed";
                    // Return the instance of MyCommands
                    return m_instance;
                }
            }

            // Note: If you want to explicitly destroy the instance of MyCommands
            // object, it will respect the IDisposable pattern and call its Dispose method
            set
            {
                // Any assignment disposes and clears the current instance, whatever value is
                // assigned. The next read then creates a fresh one.
                lock (typeof(LH_SPEed))
                {
                    if (m_instance != null)
                    {
                        m_instance.Dispose();
                        m_instance = null;
                    }
                }
            }
        }
        #region SPEed Motion Commands
        
        public CompletionCode PickupCommand(int toolPosition)
        {
            // Uses the tool commands' default safety mode for the foot.
            return PickupCommand(toolPosition, ToolCommands.Instance.DefaultSafetyMode);
        }

        /// <summary>
        /// Pickup the tool from the tool rack;
        /// Feet will be lowered to safety
        /// </summary>
        /// <param name="toolPosition">Tool rack position</param>
        public CompletionCode PickupCommand(int toolPosition, EnumFootPosition footMode)
        {
            eStopWatch stpWatch = new eStopWatch("PickupCommand()-SPEed", false); stpWatch.Start();

            CompletionCode retval = CompletionCode.OK;

            // Fast simulation only books the estimated pickup time and marks the tool active. No
            // motion takes place.
            if (CommandBase.ProcessMode == EnumProcessMode.FAST_SIM)
            {
                WF_RUN_TIME.AddTime(EnumWFRunTime.SPEedToolPickup, -1000);
                ActiveTool = TaskTool;

                //We need to setup the tools volume to a negative value to avoid a bug in AutoFlowrate.
                //As we arrived to the tool pickup tip without performing any aspiration or dispense, the volume of the tool 
                //is the same as it has from the last usage and because of the way the calculations are made in tbAutoFlowrate 
                //the screen shows a wrong super high flowrate. By putting the tools volume to a negative value we assure that 
                //AutoFlowrate will use the default flowrate and not a superfast flowrate.
                ActiveTool.ToolVolume = 0;
                return retval;
            }
            // Calibration is switched off for the rack offsets. The finally block switches it back
            // on on every exit path, including exceptions.
            CommandBase.Graphic(EnumGraphicCommandID.ShowActiveTool, TaskTool.SerialNo, "Engaging");
            //Switch the calibration off for the pick up and park 
            //offsets for the tools
            Calibration.Instance.ApplyCalibration = false;

            //Setup the positions that the command will use
            InitCalibratedPositions();

            CommandBase.OnExecuting();
            // With cycle starting at 0 and the loop test "++cycle <= maxAttempts", the body runs
            // at most five times. On the fifth pass (cycle == 4) the failure branch only logs, and
            // then the loop ends in the failure cleanup below.
            int maxAttempts = 4;
            int cycle = 0;
            // A ToolPickupVersion setting of 2 lowers the engage Z by 1.5; any other value adds
            // nothing. For example, a pickup Z of 100 becomes 101.5 under version 2.
            float plungerHomeAdjustmentVersion = SysData.UofW.Settings.GetSingle("ToolPickupVersion").IntegerValue == 2 ? 1.5f : 0;


            try
            {
                do
                {
                    CommandBase.Graphic(EnumGraphicCommandID.ResetAutoFlowRateToDefault);
                    ToolCommands.Instance.SafeToMove_Optional = false;
                    GraphicStatus(string.Format("Engaging the '{0}' SPEed tool from tool rack position {1}", TaskTool.Name_SafeGet(), TaskTool.ParkPosition));

                    //Use ruler mirror for positioning to Z Tool_PrePickup_Z
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, m_Tool_PrePickup_Z, Speed.Z, -1000, -1000,
                                   -1, -1000, -1000, -1,
                                   -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
                    CommandBase.CanPauseHere();
                    //First rotate the foot around R to be parallel to the tool rack
                    //Since we have a penumatic flow jet that we want to get into the tool rule of the tool slightly offset to the X axis  
                    //the positional value is set so that the position can be reached in a single move
                    //One more consideration, we want to raise the liquid level sensor above the tips of the ruler before the X move, so that we do not break the notches!

                    float toolClass_Roller_X = m_Tool_First_X + toolPosition * m_Tool_Spacing_X;

                    ToolData.FootPositions footPos = new ToolData.FootPositions();
                    footPos = GetFootPositions(footMode, -1, TaskTool);

                    MoveCommands.Instance.MultiMove(toolClass_Roller_X, Speed.X, 0, Speed.Y, -1000, -1000, -1000, -1000,
                                                   -1, -1000, -1000, -1,
                                                   -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);


                    // F and G move at half speed, and R stops 40 past the computed foot rotation.
                    // The foot is brought parallel to the rack later, once the tool is held.
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, footPos.fPos, Speed.F/2,
                                   -1, footPos.gPos, Speed.G/2, -1,
                                   footPos.rPos + 40, Speed.R, -1, -1000, -1000, -1 , -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                    ToolCommands.Instance.ToolAction(TaskTool);

                    MoveCommands.Instance.MultiMove(-1000, -1000, m_Tool_Pickup_Y, (Speed.Y) / 2, -1000, -1000, -1000, -1000,
                                                       -1, -1000, -1000, -1,
                                                       -1000, -1000, -1, m_Plunger_PreEngage_P, Speed.P / 2, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);


                    // The state goes to partially engaged before the coupling opens, and to fully
                    // engaged only after the Z engage move below.
                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.TOOL_PARTIALLY_ENGAGED);

                    ToolCommands.Instance.OpenCoupling(TaskTool);

                    // Z engage depth includes the version adjustment computed before the loop.
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, m_Tool_Pickup_Z + plungerHomeAdjustmentVersion, Speed.Z, -1000, -1000,
                                                   -1, -1000, -1000, -1,
                                   -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                    CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);

                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.TOOL_FULLY_ENGAGED);
                    ToolCommands.Instance.CloseCoupling(TaskTool);

                    //Update records in DB
                    Graphic(EnumGraphicCommandID.ActiveToolUsed, string.Format("{0},{1},{2}", toolPosition, TaskTool.SerialNo, TaskTool.PlungerHome));

                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, m_Tool_Extract_Z, Speed.Z, -1000, -1000,
                                                   -1, -1000, -1000, -1,
                                   -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);


                    ToolCommands.Instance.ToolAction(TaskTool);

                    //Save the plunger position
                    TheSampler.GetPosition(true);
                    // The plunger position is read and logged after extraction so it reflects the
                    // engaged tool.
                    SysDebug.WriteDebug(String.Format("Plunger position at SPEed tool pickup: {0}", TheSampler.mm_P));
                    int checkToolGo = 0;
                    // CheckTool_Pickup also returns a code in checkToolGo. The retry branch below
                    // uses that code to decide between aborting and retrying.
                    if (TheSampler.CheckTool_Pickup( ref checkToolGo))
                    {
                        ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.TOOL_FULLY_ENGAGED);

                        Graphic(EnumGraphicCommandID.ShowActiveTool, TaskTool.SerialNo, "Using");
                        ActiveTool = TaskTool;

                        // Only tools whose class maximum volume is above 5000 get this plunger
                        // action before homing.
                        if (TaskTool.ToolClass.MaxVolume > 5000) //Only come on
                        {
                            ToolCommands.Instance.PlungerAction(TaskTool, 5, 30, 1);
                        }
                        ToolCommands.Instance.PlungerHome(TaskTool);
                        ActiveTool_ParkPos = toolPosition;
                        ActiveTool = TaskTool;
                        //We need to setup the tools volume to a negative value to avoid a bug in AutoFlowrate.
                        //As we arrive to the tool pickup tip without performing any aspiration or dispense, the volume of the tool 
                        //is the same as has from the last usage and because of the way the calculations are made in tbAutoFlowrate 
                        //the screen shows a wrong super high flowrate. By putting the tools volume to a negative value we assure that 
                        //AutoFlowrate will use the default flowrate and not a superfast flowrate.
                        ActiveTool.ToolVolume = 0;

                        daltaRaDateTime ptime = new daltaRaDateTime();
                        // LastUsed is stored as UTC ticks, parsed back from the formatted standard
                        // date string.
                        ActiveTool.LastUsed = DateTime.Parse(ptime.GetStandardDateString(false)).ToUniversalTime().Ticks;
                        ActiveTool.ExchangeCyclesIncrement();
                        ActiveTool.SaveChanges(SysData.UofW);
                        //This ensures that the robot movesto the correct XY position for any Goto or Wash command that is encorporated in the tasks.
                        //This has been moved here from above because on 8/8tips the foot is too close to the rules to be left after cloeing the fingers
                        //Put the foot parallel to the tool rule and get it out of the way
                        MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000, -1000, -1000,
                                                       -1, -1000, -1000, -1,
                                                       footPos.rPos, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                        ActiveTool_DeckPos = -100;
                        ActiveInfo_PiercerInsertLength = 0;
                        ActiveInfo_NeedleInsertLength = 0;

                        daltaRaSampler.Instance.GetPosition(false);
                        ToolCommands.Instance.MoveFootToSafety(footMode, daltaRaSampler.Instance.mm_R, null);
                        CommandBase.CanPauseHere();
                        Graphic(EnumGraphicCommandID.UpdateActiveToolInfo);
                        ActiveTool_DeckPos = -12;

                        //We need to setup the tools volume to a negative value to avoid a bug in AutoFlowrate.
                        //As we arived to the tool pickup tip without performing any aspiration or dispense, the volume of the tool 
                        //is the same as it has from the last usage and because of the way the calculations are made in tbAutoFlowrate 
                        //the screen shows a wrong super high flowrate. By putting the tools volume to a negative value we assure that 
                        //AutoFlowrate will use the default flowrate and not a superfast flowrate.
                        //It is possible that we do not need this doubled operation.
                        ActiveTool.ToolVolume = 0;


                        ActiveTool.LastUsed = DateTime.Parse(ptime.GetStandardDateString(false)).ToUniversalTime().Ticks;
                        ActiveTool.SaveChanges(SysData.UofW);

                        ActiveTool_DeckPos = -12;
                        CommandBase.CanPauseHere();


                        //Generate event for report
                        string eventDetails = "ToolName: " + ActiveTool.Name + ", ToolSerialNumber: " + ActiveTool.SerialNo;
                        AddWFReportEvent(TaskProcedureAction.PickupTool, eventDetails, "");

                        return retval;
                    }
                    else if (cycle < maxAttempts)
                    {
                        // A code above -150 leaves the loop at once, with no further attempts, and
                        // goes straight to the failure cleanup and exception.
                        if (checkToolGo > -150)
                        {
                            SysDebug.WriteDebug(String.Format("Tool Pickup failed attempt number:{0} CheckTool:{1}  [TOOL:{2} POSITION:{3}]",
                                                              cycle + 1, checkToolGo, TaskTool.Name, toolPosition));
                            //If another tool has been picked-up, exit-out
                            break;
                        }
                        else
                        {
                            // Retry path: release the tool, back the feet out, open the coupling,
                            // lower to park Z, close the coupling and clear the rack. The next
                            // loop pass then starts the full approach again.
                            ToolCommands.Instance.ToolAction(TaskTool);
                            SysDebug.WriteDebug(String.Format("Tool Pickup failed attempt number:{0}  [TOOL:{1} POSITION:{2}]",
                                                              cycle + 1, TaskTool.Name, toolPosition));
                            ActiveTool = null;
                            //Get out of Park Zero

                            
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, 90, Speed.F,
                                                -1, 90, Speed.G, -1,
                                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);      

                            //Move foot around R quickly
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                                -1, -1000, -1000, -1,
                                                65, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            // turn vacuum off
                            daltaRaSampler.Instance.OpenCoupling(true);


                            //Move out of the way and lower the syringe
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, m_Tool_Park_Z, Speed.Z, -1000, -1000,    // Max Z out of way
                                                           -1, -1000, -1000, -1, // X move removed here
                                                           -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            ToolCommands.Instance.ToolAction(TaskTool);
                            ToolCommands.Instance.CloseCoupling(TaskTool);

                            // Move to roller height.
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                                            0, Speed.Z, -1000, -1000,
                                                            -1, -1000, -1000, -1,
                                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            //Move Y forward - this will clear the rack
                            MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000, -1000, -1000,  //YF
                                                            -1, -1000, -1000, -1,              // Max F out of way
                                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            // Engagement state is reset so the next pass starts from not engaged.
                            ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.TOOL_NOT_ENGAGED);
                            ActiveTool_DeckPos = -12;
                        }
                    }
                    else
                    {
                        SysDebug.WriteDebug(String.Format("Tool Pickup failed attempt number:{0} Final Failure!  [TOOL:{1} POSITION:{2}]",
                                                              cycle + 1, TaskTool.Name, toolPosition));
                    }

                } while (++cycle <= maxAttempts);

                //Reaches here if could not pickup the tool after all the attempts
                ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.TOOL_NOT_ENGAGED);
                SysDebug.WriteDebug(String.Format("Failed to correctly engage the tool: {0} at tool position {1}",
                                                              TaskTool.Name, toolPosition));
                ActiveTool = null;
                //Get out of Park Zero

                string errorMsg = string.Format("Failed to correctly engage the tool: {0} at tool position {1}{2}Press OK to remove tool.", TaskTool.Name_SafeGet(), toolPosition, Environment.NewLine);

                CommandBase.GraphicStatus(errorMsg);

               

                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, 90, Speed.F,
                                            -1, 90, Speed.G, -1,
                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                //Move foot around R quickly
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                    -1, -1000, -1000, -1,
                                    65, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                // turn vacuum off
                daltaRaSampler.Instance.OpenCoupling(true);

                //Move out of the way and lower the syringe
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, m_Tool_Park_Z, Speed.Z, -1000, -1000,    // Max Z out of way
                                               -1, -1000, -1000, -1, // X move removed here
                                               -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                ToolCommands.Instance.ToolAction(TaskTool);
                ToolCommands.Instance.CloseCoupling(TaskTool);

                // Move to roller height.
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                                0, Speed.Z, -1000, -1000,
                                                -1, -1000, -1000, -1,
                                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                //Move Y forward - this will clear the rack
                MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000, -1000, -1000,  //YF
                                                -1, -1000, -1000, -1,              // Max F out of way
                                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                ActiveTool_DeckPos = -12;

                throw new CommandException(string.Format("Failed to correctly engage the tool: {0}", TaskTool.Name_SafeGet()));
            }
            catch (StoppedException ex)
            {
                // Stops are re-raised as a new StoppedException that carries only the message.
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                // Abort exceptions propagate unchanged. Anything else is wrapped with a µSPEed
                // pickup prefix and the original kept as inner exception.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw; //On abort, just throw the exception
                else
                    throw new CommandException("µSPEed Tool Pickup Command - " + ex.Message, ex);
            }

            finally
            {
                // Real-versus-estimate timing is logged only in PROCEDURES mode.
                if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES)
                    stpWatch.Manage_RealVsEstimate_Comparison("PickupCommand() in LH_SPEed.cs", EnumWFRunTime.SPEedToolPickup);
                //On completion of the command switch be sure calibration values are on
                Calibration.Instance.ApplyCalibration = true;
                CommandBase.OnExecuted();
            }
        }

        #region Park μSPEed Method

        /// <summary>
        /// Replace the sdk tool into a specific rack position
        /// </summary>
        /// <param name="toolPosition">the physical parking position of the rack</param>
        public CompletionCode ParkCommand(int toolPosition)
        {
            // Stop watch logic for the current piece of code :: Park() of μSPEed
            eStopWatch stpWatch = new eStopWatch("ParkCommand()-SPEed", false); stpWatch.Start();
            try
            {

                // Holds the wash result. A non-zero value stops the park outside fast simulation.
                CompletionCode retval = CompletionCode.OK;

                CommandBase.Graphic(EnumGraphicCommandID.ShowActiveTool, TaskTool.SerialNo, "Parking");

                //Setup the positions that the command will use
                InitCalibratedPositions();
                

                //WASH Command
                retval = WashCommands.Instance.WashController(ToolData.EnumToolWash.WASH_TO_PARK, null);

                //Discard the attached subtool
                if (ActiveInfo_SubToolClassID != "0000" || ActiveSubToolClass != null)
                {
                    if (ActiveInfo_SubToolClassID == "0800" ||
                        ActiveInfo_SubToolClassID == "0801")
                    {
                        //Discard SPEed
                        DiscardSPEedToRack();
                    }
                    else if (ActiveInfo_SubToolClassID == "0702")
                    {
                        //Discard SPEmx Asppiration Needle
                        ParkSPEmxAspirationNeedle(ActiveSPEmxAspirationNeedleGroup);
                    }
                    else
                    {
                        // Only 0800, 0801 and 0702 can be discarded here. Any other attached ID
                        // aborts the park before the syringe moves.
                        throw new Exception(String.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtool ID is: {1}", ActiveInfo_SubToolClassID, "0800"));
                    }
                }


                // Fast simulation books park time and clears ActiveTool without moving.
                if (CommandBase.ProcessMode == EnumProcessMode.FAST_SIM)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.SPEedPark, -1000);
                    ActiveTool = null;
                    return retval;
                }

                Calibration.Instance.ApplyCalibration = false;


                // A failed wash throws before any park motion.
                if (retval != 0)
                {
                    Calibration.Instance.ApplyCalibration = true;
                    throw new Exception(String.Format("Failed to wash SPEed tool {0} before parking", ActiveTool));
                }
                try
                {
                    CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);

                    GraphicStatus(string.Format("Parking the '{0}' SPEed tool at tool rack position {1}", ActiveTool.Name_SafeGet(), ActiveTool.ParkPosition));

                    //Use ruler mirror for positioning to Z = 0.
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, -1000, -1000,
                                                   -1, -1000, -1000, -1,
                                                   -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);



                    //First rotate the foot around R to be parallel to the tool rack

                    float toolClass_Roller_X = m_Tool_First_X + toolPosition * m_Tool_Spacing_X;


                    CommandBase.Graphic(EnumGraphicCommandID.ResetAutoFlowRateToDefault);

                    // Move the foot to park, then move in x ,and move Z then move Y back. will not hit the rule.
                    float FootRetract = (CommandBase.ActualFeetThickness() + SafeNeedleRecess);

                    MoveCommands.Instance.MultiMove(toolClass_Roller_X, 600, 0, Speed.Y, -1000, -1000, m_Foot_ParkPos_F, Speed.F,
                                                    -1, (m_Foot_ParkPos_F - FootRetract), Speed.G, -1,
                                              -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                    //Make sure we are out of way and parrallel to the tool rule (rack)
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                                   -1, -1000, -1000, -1,
                                                   m_Foot_Disengaged_R + 15, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                    // Lower the syringe
                    MoveCommands.Instance.MultiMove(-1000, -1000, m_Tool_Park_Y + m_Tool_Park_Y_Backoff, Speed.Y, m_Tool_Park_Z, Speed.Z / 2, -1000, -1000,
                                 -1, -1000, -1000, -1,
                                 -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                    // Move the Plunger up
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                                   -1, -1000, -1000, -1,
                                                   -1000, -1000, -1, 70, 30, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);


                    //////////////////Begin hack to overcome serial number write issues on the tools////////////////////
                    ToolCommands.Instance.OpenCoupling(ActiveTool);
                    ToolCommands.Instance.ToolAction(ActiveTool);

                    // On a confirmed release the tool is marked not engaged. Otherwise it stays
                    // fully engaged and the command throws.
                    if (TheSampler.CheckTool_Park())
                    {
                        /////////////////End hack to overcome serial number write issues on the tools////////////////////
                        ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.TOOL_NOT_ENGAGED);
                        ToolCommands.Instance.CloseCoupling(ActiveTool);

                        // Move back  
                        MoveCommands.Instance.MultiMove(-1000, -1000, m_Tool_Park_Y, Speed.Y, -1000, -1000, -1000, -1000,
                                                        -1, -1000, -1000, -1,
                                       -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
                        GraphicStatus("µSPEed Tool Park completed");

                        CommandBase.Graphic(EnumGraphicCommandID.PlungerHomeAndVaporTrapEject, string.Format("{0}", toolPosition));

                        MoveCommands.Instance.ParkPlungerPushMove();

                        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, m_Tool_PrePickup_Z, Speed.Z, -1000, -1000,
                                                       -1, -1000, -1000, -1,
                                                       -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);


                        Graphic(EnumGraphicCommandID.ShowActiveTool, "NoTool", "");

                        //Move back to initial Y
                        MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000, -1000, -1000,
                                                        -1, -1000, -1000, -1,
                                                        -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                        //Generate event for report
                        string eventDetails = "ToolName: " + ActiveTool.Name + ", ToolSerialNumber: " + ActiveTool.SerialNo;
                        //Reset the several variable that were using the SPEDdTOol
                        ActiveTool_ParkPos = -1;
                        ActiveTool = null;
                        ActiveTool_DeckPos = -100;
                        ActiveInfo_PiercerInsertLength = 0;
                        ActiveInfo_NeedleInsertLength = 0;
                        CommandBase.CanPauseHere();
                        AddWFReportEvent(TaskProcedureAction.ParkTool, eventDetails, "");

                        return retval;
                    }
                    else
                    {
                        // Failure leaves the tool recorded as fully engaged and shows the retry
                        // prompt before throwing.
                        ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.TOOL_FULLY_ENGAGED);
                        SysDebug.WriteDebug(String.Format("Failed to correctly disengage the tool: {0} at tool position {1}", TaskTool.Name, toolPosition));

                        string errorMsg = String.Format("Failed to correctly park the tool: {0} at tool position {1}{2}Press OK to retry removing the tool.", ActiveTool.Name_SafeGet(), toolPosition, Environment.NewLine);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.Browse, errorMsg);
                        throw new CommandException(String.Format("Failed to correctly park µSPEed the tool: {0}", TaskTool.Name_SafeGet()));

                    }
                }
                catch (Exception e)
                {
                    // Abort passes through unchanged. Other errors are logged and rethrown as a
                    // plain Exception with a command tag.
                    if (ExceptionHandler.IsAbortedException(e.Message))
                        throw; //On abort, just throw the exception   
                    else
                    {
                        SysDebug.WriteDebugInfo("Park command failed - " + e.Message);
                        throw new Exception(ExceptionHandler.AddException(e.Message, "[COMMAND:]SPEed Tool Park Command failed"));
                    }
                }
                finally
                {
                    // Calibration is restored even if parking fails. The outer finally then logs
                    // the timing.
                    Calibration.Instance.ApplyCalibration = true;
                    //On completion of the command switch be sure calibration values are on 
                    CommandBase.OnExecuted();
                }
            }
            finally
            {
                if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES)
                    stpWatch.Manage_RealVsEstimate_Comparison("ParkCommand() in LH_SPEed.cs", EnumWFRunTime.SPEedPark);                
            }
        }

        #endregion

        #endregion

        #region SPEed Positions

        /// <summary>
        /// Returns the a tool poisition struct record given the foot friting mode and tool selected
        /// if/where no rotation is supplied the system defaults are used
        /// </summary>
        /// <returns></returns>
        public ToolData.FootPositions GetFootPositions(EnumFootPosition footMode, float rotationPos = -1, DbTool tool = null)
        {
            // Fields stay at their defaults when footMode is neither safe-for-move nor
            // safe-for-carry-extract. In that case every position and gOffset come out as 0.
            ToolData.FootPositions retPos = new ToolData.FootPositions();

            // A null tool falls back to ActiveTool. With no active tool either, this throws.
            if (tool == null)
            {
                if (ActiveTool != null)
                    tool = ActiveTool;
                else
                    throw new CommandException("Can not set feet positions - No Active Tool");
            }


            //Set the Foot Position values for either free or engaged on the -SPEedTool
            if (footMode == EnumFootPosition.SAFE_FOR_MOVE)
            {

                // A rotation of -1 means "use the default rotation for this mode".
                if (rotationPos == -1)
                    rotationPos = m_Foot_Aligned_R;

                // G sits 2 above the needle tip, and F sits the piercer protrusion plus recess
                // above G. For example, a tip of 40, protrusion of 3 and recess of 1 give G 42 and
                // F 46.
                retPos.gPos = ActiveTipOfToolNeedle(tool) + 2; //We need to raise the tips out of the way
                retPos.fPos = retPos.gPos + MaxPiercerProtrusion() +SafeNeedleRecess;
                retPos.rPos = rotationPos;
                
            }

            if (footMode == EnumFootPosition.SAFE_FOR_CARRY_EXTRACT)
            {
                if (rotationPos == -1)
                    rotationPos = m_Foot_Tool_Clear_R;

                //Keep the tips a certain safety distance above the deck
                retPos.fPos = ActiveTipOfToolNeedle(tool) - Math.Abs(SysData.UofW.Settings.GetSingle("SPEed_Carry_&_Extract_F").SingleValue);
                if (retPos.fPos - MaxPiercerProtrusion() < 0)
                {
                    retPos.fPos = MaxPiercerProtrusion();
                }
                // G lies the protrusion plus recess below F. After the clamp this can be zero or
                // negative, for example 3 - 3 - 1 = -1.
                retPos.gPos = retPos.fPos - MaxPiercerProtrusion() - SafeNeedleRecess;
                retPos.rPos = rotationPos;
            }

            //Finally calculate the Gap between the F and G
            retPos.gOffset = retPos.fPos - retPos.gPos;

            return retPos;
        }
       
        /// <summary>
        /// The EmptyTool command will wash the tool to waste if there is an active tool
        /// </summary>
        public CompletionCode EmptyTool_SPEed(bool andConnect,
                                        float needleWasteInsert = -1, float rinseSeconds = 0, float needleRinseInsert = -1, float volume = -1,
                                        TaskVariables.VarTypes varType = TaskVariables.VarTypes.Default)
        {
            // Stays OK when the tool is empty or no dispense branch below matches.
            CompletionCode retval = CompletionCode.OK;

            TaskVariables junk_tv = taskVariables;
            wfDeckGroup junk_source = WashSource;
            wfDeckGroup dg = WashWaste;

            // Nothing is emptied unless the tool holds volume.
            if (ActiveTool.ToolVolume > 0)
            {
                // The wash station is used when either the task wash method is "WASH STATION"
                // (case-insensitive) or the WashInWashStation flag is set.
                if (junk_tv.WashMethod.ToUpper() == "WASH STATION" || WashInWashStation)
                {
                    //This means "wash to waste"
                    retval = WashCommands.Instance.DoWasteToWaste(rinseSeconds, needleRinseInsert, volume, false, varType);
                    ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true);
                }
                else
                {
                    // For SPEed or needle ports the dispense goes to the port; for tubes it goes
                    // to the tube. Any other group type leaves the volume in the tool and still
                    // returns OK.
                    if (dg != null) //For taskless wash commands the disposal is "",meaning no action should be performed here - the enzyme IUs are added as part of the next wash
                    {
                        if (dg.IsType(_STR.Cat(SMPORT.GetNeedlePorts(), SMPORT.GetSPEedPorts()), -1, true))
                        {
                            retval = WashCommands.Instance.GotoPortAndDispenseWash(andConnect);
                        }
                        else if (dg.IsType("TUBE", -1, true))
                        {
                            retval = WashCommands.Instance.GotoTubeAndDispenseWash(andConnect, needleWasteInsert);
                        }
                    }
                }
            }

            return retval;
        }

        #region WASH Procedures - User Side

        public CompletionCode WashCommand(float washVolume, float washAspirateFlowrate, float washDispenseFlowrate, int washCycles, float washPause)
        {
            //With the SPE mX aspiration needle the wash is performed as for a regular syringe
            if (SubToolClassID_ASPIRATE == "0702")
            {
                ManageWashAndPrimeSubTool(WashWaste);
                return LH_Syringe.Instance.WashCommand(washVolume, washAspirateFlowrate, washDispenseFlowrate, washCycles, washPause);
            }

            CommandBase.Description(String.Format("Wash the tool {0} times with {1} µL of wash solution", washCycles, washVolume));
            CommandBase.Description(String.Format("/info/(Wash aspirate flowrate: {0} µL/sec, Wash dispense flowrate {1} µL/sec, Wash dispense pause {2} sec)", washAspirateFlowrate, washDispenseFlowrate, washPause));

            // Outside PROCEDURES and FAST_SIM only the description is produced.
            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
                return 0;


            CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);

            // The needle is extracted before emptying, so the empty starts from a retracted
            // needle.
            ToolCommands.Instance.ExtractNeedle(false);
            CommandBase.CanPauseAfterThis(Status.Sys_Mode.Off);

            if (ActiveTool.ToolVolume > 0)
            {
                EmptyTool_SPEed(true);
            }

            return Execute_WashProcedure(taskVariables, WashSource, WashWaste);            
        }

        public CompletionCode Execute_WashProcedure(TaskVariables tv, wfDeckGroup washSource, wfDeckGroup washWaste)
        {
            try
            {
                //Change the top of the tube and dead volume according the group settings
                WashCommands.Instance.SetWashTubeTopAndDeadVolume(washSource);

                //volume it is only because the function GotoPortAndAspirateWash needs a value for the parameter primePortVolume
                int volumeToAspirateFromSourcePort = 1; 

                ToolData.FootPositions footPos = new ToolData.FootPositions();                
                //To determine the safety mode we will take the generic tool safety mode, since the default safety mode for SPEed is spusind and not viable in all the occasions
                footPos = GetFootPositions(ToolCommands.Instance.DefaultSafetyMode, -1, ActiveTool);

                ToolCommands.Instance.MoveFootToSafety(ToolCommands.Instance.DefaultSafetyMode, footPos.rPos);

                //If using the wash station, then wash the tool in that now
                if (tv.WashMethod.ToUpper() == "WASH STATION")
                {
                    ToolCommands.Instance.MoveToolToWash(true);
                    WashCommands.Instance.DoWashCycles(tv, true, "");

                    //Then extract the needle (if any) after wash
                    ToolCommands.Instance.ExtractNeedle(false);

                    // Move up to safety after the wash... to avoid hit to the rules...
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, daltaRaSampler.Instance.mm_Z - 15, Speed.Z, -1000, -1000,
                                                               -1, -1000, -1000, -1,
                                                               -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
   
                    //Finally position the tool at the front of the wash station
                    ToolCommands.Instance.MoveToolToFrontOfWash(true, false, true);                    
                }
                else
                {
                    //If the source and output group type are the same it means that we can wash the tool using a split
                    if (washSource.CurrentDeckObj == washWaste.CurrentDeckObj)
                    {
                        if (washSource.IsType(SMPORT.GetSPEedPorts(), -1, true))
                        {
                            WashCommands.Instance.ConnectToWashPort(volumeToAspirateFromSourcePort);
                        }
                        WashCommands.Instance.DoWashCycles(tv, false, "");
                    }

                    //If the source and output group are not the same see if we can use a real source and output to wash
                    else
                    {
                        //Perform washes cycles while g_WashSource group contains sufficient volume for washing tool
                        for (var i = 0; i < tv.WashCycles; i++)
                        {
                            CommandBase.Graphic(EnumGraphicCommandID.OverrideProcedureStatus, String.Format("Washing tool with {0} µL of wash solution ({1} of {2} washes)", tv.WashVolume, i + 1, tv.WashCycles));     
                            if (washSource.IsType(SMPORT.GetSPEedPorts(), -1, true))
                            {
                                WashCommands.Instance.GotoPortAndAspirateWash(volumeToAspirateFromSourcePort, true); //true - validated for each group type reagent tube, sample tube and SPEed port
                            }
                            else
                            {
                                throw new Exception("The Wash Source group type is not compatible with the Wash Procedure.");
                            }

                            if (washWaste.IsType(SMPORT.GetSPEedPorts(), -1, true))
                            {
                                WashCommands.Instance.GotoPortAndDispenseWash(true); //true - validated for each group type reagent tube, sample tube and SPEed port
                            }
                            else
                            {
                                throw new Exception("The Wash Output (Waste) group type is not compatible with the Wash Procedure.");
                            }
                        }
                    }

                    // PrevUsed_Group is recorded only for non-wash-station washes.
                    ActiveTool.PrevUsed_Group = washSource.GroupIndex;
                }

                // The tool is marked washed only when every step above succeeded.
                WashCommands.Instance.SetWashedState(EnumWashState.ActiveTool);

                ToolCommands.Instance.ExtractNeedle(false);

                return 0;
            }
            catch (Exception ex)
            {
                // Both branches rethrow a new Exception. Abort keeps the bare message so it can
                // still be recognised as an abort.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message, ex); //On abort, just throw the exception   
                else
                    throw new Exception(String.Format("[TASK:] {0}|{1}", "Execute Wash", ex.Message), ex); //Wraps a new exception 
                // around an existing one - oldEx             
            }

        }

        #endregion WASH Procedures - User Side

        #region PRIME Procedures - User Side

        /// <summary>
        /// Verifies if the active tool is a µSPEed syringe
        /// </summary>
        /// <returns>True if the active tool is µSPEed and false otherwise</returns>
        private bool ActiveToolIsSPEedSyringe()
        {
            // True only for tool type SPEED.
            if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.SPEED)
                return true;
            return false;        
        }

        /// <summary>
        /// Manage the Subtools before executing a wash or prime, depending on the deck group used to dispense
        /// </summary>
        /// <param name="outputGroup">The group in use</param>       
        public void ManageWashAndPrimeSubTool(wfDeckGroup outputGroup)
        {
            //Verify if the tool attached is a µSPEed, if not then exit without doing anything
            if (!ActiveToolIsSPEedSyringe())
                return;
            
            //If the output group is a TUBE or null (TASKLESS)
            if (outputGroup == null || outputGroup.IsType(_STR.Cat("TUBE", "INTERFACE"), -1, true))
            {                
                ManageWashAndPrimeSubToolForTubes();
            }
            //To the ports : sampling port (spe mx), small volume spe sampling port, spe dispense port, and spe waste port
            else if (outputGroup.IsType(SMPORT.GetAllPorts(), -1, true))
            {
                ManageWashAndPrimeSubToolForPorts(outputGroup);
            }
            else
            {
                throw new Exception("The deck group selected to dispense is not compatible with the syringe type.");
            }
            
        }

        private void ManageWashAndPrimeSubToolForTubes()
        {
            //Verify if there's no subtool attached
            if (ActiveInfo_SubToolClassID == "0000")
            {
                //Verify if the syringe global group is empty, meaning for SPEed the aspiration needle is not attached if any
                if (ActiveSPEmxAspirationNeedleGroup == null)
                {
                    PickUpSPEed(ActiveSPEedGroup, true);
                }
                else
                {
                    PickupAspirationNeedle(ActiveSPEmxAspirationNeedleGroup);
                }
                
            }
            //If the aspiration needle is attached then that needle must be used for the wash or prime
            else if (ActiveInfo_SubToolClassID == "0702")
            {
                //Nothing is needed here
            }
            //If none of the posibilities above happend then throw an exception, that was an unexpected result
            else
            {
                throw new Exception(String.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtool ID is: {1}", ActiveInfo_SubToolClassID, "0702"));
            }

        }

        private void ManageWashAndPrimeSubToolForPorts(wfDeckGroup outputGroup)
        {
            //If the port selected is the dispense or the dispense/waste port then park the attached subtool back in the rack
            if (outputGroup.IsType("SO_PORT", -1, true) || outputGroup.IsType("SIO_PORT", -1, true))
            {
                //Park the SPEed without aspiration needle or SPEmx aspiration needle, depending on what was attached at the time
                ParkSubTools(ActiveSPEedGroup, ActiveInfo_SubToolClassID);
            }
            else
            {
                throw new Exception("The port selected to dispense is not compatible with the syringe type.");
            }
        }

        public CompletionCode PrimeCommand(wfDeckGroup tg, wfDeckGroup primeDeckGroup, TaskVariables tv, int primeCyclesForRefills, bool refillingSyringe)
        {
            OnExecuting();
            try
            {
                // Priming needs aspiration subtool 0702. It either has 0702 attached or has no
                // subtool class object at all; then the regular syringe prime is used.
                if (ActiveSubToolClass != null)
                {
                    if (SubToolClassID_ASPIRATE == "0702" && ActiveSubToolClass.SubToolClassID == "0702")
                    {
                        return LH_Syringe.Instance.PrimeCommand(tg, primeDeckGroup, tv, primeCyclesForRefills, refillingSyringe);
                    }
                    else if (ActiveSubToolClass.SubToolClassID == "0000")
                    {
                        throw new Exception("Error while priming. Subtool not attached. Required Subtool ID: 0702");
                    }
                    else
                    {
                        throw new Exception("Error while priming. Incorrect subtool attached (Subtool ID: " + ActiveSubToolClass.SubToolClassID + ").Required Subtool ID: 0702");
                    }
                }
                else
                {
                    if (SubToolClassID_ASPIRATE == "0702")
                    {
                        return LH_Syringe.Instance.PrimeCommand(tg, primeDeckGroup, tv, primeCyclesForRefills, refillingSyringe);
                    }
                    else
                    {
                        throw new Exception("Error while priming from ports. Incorrect Subtool. Required Subtool ID: 0702");
                    }
                }
            }
            catch (Exception ex)
            {
                // Abort keeps the bare message so callers still see it as an abort. Other failures
                // are logged and tagged as a Prime procedure.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message); //On abort, just throw the exception   
                else
                {
                    SysDebug.WriteDebugInfo("Prime procedure failed - " + ex.Message);
                    throw new Exception(String.Format("[PROCEDURE:] {0}|{1}", "Prime", ex.Message)); //Wraps a new exception 
                }
                // around an existing one - oldEx     
            }
            finally
            {
                OnExecuted();
            }
        }

        /// <summary>
        /// Primes the µSPEed tool from an accessory or a SPEed port
        /// </summary>
        /// <returns>It's the Prime procedure</returns>
        public CompletionCode PrimeCommand_SPEed(wfDeckGroup tg, TaskVariables tv)
        {


            //We get the prime parameters needed for the movements
            float primeVolume = tv.PrimeVolume;
            float primeAspirateFlowrate = tv.PrimeAspirateFlowrate;
            int primeAspiratePause = tv.PrimeAspiratePause;
            float primeDispenseFlowrate = tv.PrimeDispenseFlowrate;
            int primeDispensePause = tv.PrimeDispensePause;
            int primeCycles = tv.PrimeCycles;
            
            //The return value
            CompletionCode retval = 0;
            
            //We add description for the prime process
            Description(String.Format("Prime the uSPEed tool {0} times with {1} µL of {2} from Group {3})", primeCycles, primeVolume, LiquidID, tg.GroupIndex));
            Description(String.Format("/info/(Prime Aspirate flowrate: {0} µL/sec, Prime Dispense flowrate: {1} µL/sec, Prime Aspirate Pause: {2} sec, Prime Dispense Pause {3} sec)", primeAspirateFlowrate, primeDispenseFlowrate, primeAspiratePause, primeDispensePause));


            // Outside PROCEDURES and FAST_SIM only the description is produced.
            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                return retval;
            }

            //Set the graphic status as descriptive as possible
            CommandBase.GraphicStatus(String.Format("Priming the uSPEed tool {0} times with {1} µL of {2} from Group {3})", primeCycles, primeVolume, LiquidID, tg.GroupIndex));

            //Setup on the Overriden status bar the green arrows
            CommandBase.OnExecuting();

            try
            {
                // Accessories prime in place. A rack of SPEed port type primes by aspirating,
                // lifting, dispensing at the SO port and lifting again. Any other group does
                // nothing and still returns OK.
                if (tg.IsAccessory)
                {
                    for (int i = 0; i < primeCycles; i++)
                    {
                        AspirateCommands.Instance.Aspirate(AspDispType.AspirateFromFlowwcell, tg, primeVolume, 0, primeAspirateFlowrate, primeAspiratePause, 0, true, true, 0);

                        DispenseCommands.Instance.Dispense(AspDispType.DispenseToFlowWCell, tg, primeVolume, primeDispenseFlowrate, primeDispensePause, 1, true, true);

                        CommandBase.CanPauseHere();
                    }
                }
                else if (tg.CurrentRack.IsType(SMPORT.GetSPEedPorts(), -1, true))
                {
                    for (var i = 0; i < primeCycles; i++)
                    {
                        AspirateCommands.Instance.Aspirate(AspDispType.AspirateFromFlowwcell, tg, primeVolume, 0, primeAspirateFlowrate, primeAspiratePause, 0, true, true, 0);

                        Instance.MoveSPEedToolTo(EnumSPEedToolPosition.SPEedFromTubeToSafeHeight, tg);

                        //Move Tool into position above port
                        ToolCommands.Instance.MoveToolTo(EnumToolPosition.SOPort);

                        DispenseCommands.Instance.Dispense(AspDispType.DispenseToFlowWCell, tg, primeVolume, primeDispenseFlowrate, primeDispensePause, 1, true, true);

                        //Make sure that the foot will not break any the rule
                        ToolData.FootPositions fPosition = new ToolData.FootPositions(); 
                        fPosition = GetFootPositions(EnumFootPosition.SAFE_FOR_CARRY_EXTRACT);
                            
                        //Calculate the value between current F and the safe carry and extract height
                        float deltaToSafeCarryExtractHeight = fPosition.fPos - daltaRaSampler.Instance.mm_F;

                        ToolCommands.Instance.DoMoveFeet(Set_feet.FOnly, deltaToSafeCarryExtractHeight, Speed.FZ); 

                        CommandBase.CanPauseHere();

                        float zPos = CommandBase.Optimized_Zpos(tg.CurrentRack.Position, true, false);
                        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zPos, Speed.Z, -1000, -1000,
                                                       -1, -1000, -1000, -1,
                                                       -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                        CommandBase.CanPauseHere();
                    }
                }
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw; //On abort, just throw the exception
                else
                    throw new CommandException("µSPEed Tool Prime Command - " + ex.Message, ex);
            }
            finally
            {
                CommandBase.OnExecuted();
            }

            //If we arrived here, mean that the prime was executed properly
            return retval;
        }
        
        #endregion PRIME Procedures - User Side

        /// <summary>
        /// Discards the active SPEed cartridge to the rack
        /// </summary>
        /// <returns>True if everything went well, false otherwise</returns>
        public bool DiscardSPEedToRack()
        {

            // Outside PROCEDURES and FAST_SIM this reports success without moving.
            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                return true;
            }            

            //We go the position the SPEed is attached            
            TubeCommands.Instance.GotoCurrentObject(CommandBase.ActiveSubToolGroup, true);       

            //Then we replace the SPEed in the rack
            return MoveSPEedToolTo(EnumSPEedToolPosition.ReplaceInRack, CommandBase.ActiveSubToolGroup);
        }


        #region SPEed Recovery

        public bool DoRecovery()
        {

            wfDeckGroup sg = CurrentSubToolGroup;

            // Only the PressdSPEedRoller and Engaged states need motion: extract the cartridge, or
            // put it back in the rack. Unknown states return false.
            switch (SpeedToolStatus)
            {
                case eSpeedToolStatus.Stopped:
                    return true;
                case eSpeedToolStatus.SPEedRoller:
                    return true;
                case eSpeedToolStatus.Replacing:
                    return true;
                case eSpeedToolStatus.PressdSPEedRoller:
                    return MoveSPEedToolTo(EnumSPEedToolPosition.SPEedFromRackToSafeCarryExtractHeight, sg, -1, -1, EnumFootPosition.SPEED_SAFE);
                case eSpeedToolStatus.Engaged:
                    return MoveSPEedToolTo(EnumSPEedToolPosition.ReplaceInRack, sg, -1, -1, EnumFootPosition.SPEED_SAFE);
                case eSpeedToolStatus.Parked:
                    return true;
                default:
                    return false;
            }
        }
        #endregion SPEed Recovery

        #endregion SPEed Positions

        #region SPEed

        public bool MoveSPEedToolTo(EnumSPEedToolPosition toolPosition, wfDeckGroup tg)
        {
            return MoveSPEedToolTo(toolPosition, tg, -1, -1, EnumFootPosition.SPEED_SAFE);
        }

        public static float Speed_Engage_Z;

        public bool MoveSPEedToolTo(EnumSPEedToolPosition toolPosition, wfDeckGroup sg, float piercerInsert, float needleInsert, EnumFootPosition footMode = EnumFootPosition.SPEED_SAFE)
        {
            // Outside PROCEDURES and FAST_SIM this reports success without moving.
            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                return true;
            }
            double AuxMoveSPEedToolTo_PICKUP_Time = 0;
            double AuxMoveSPEedToolTo_DISENGAGE_Time = 0;
            double AuxMoveSPEedToolTo_REPLACE_Time = 0;

            //Stop watches objects creation
            eStopWatch stpWatchPickup = null;
            eStopWatch stpWatchDisengage = null;
            eStopWatch stpWatchReplace = null;

            // Begin of Real Vs Estimated Time-Report
            if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
            {
                stpWatchPickup = new eStopWatch("MoveSPEedToolTo() PICKUP    in LH_SPEed.cs", false);
                stpWatchDisengage = new eStopWatch("MoveSPEedToolTo() DISENGAGE in LH_SPEed.cs", false);
                stpWatchReplace = new eStopWatch("MoveSPEedToolTo() REPLACE   in LH_SPEed.cs", false);

                // Each flag is set true only when its case finishes. The finally block then uses
                // the real estimate for that case and 0 for the others.
                stpWatchPickup.m_extraInfo = false; // Pickup flag
                stpWatchDisengage.m_extraInfo = false; // Disengage flag
                stpWatchReplace.m_extraInfo = false; // Replace flag
            }
            // End of Real Vs Estimated Time-Report

            try
            {
                //If it is a recovery then use the default safety mode to get the foot position.
                if (footMode == EnumFootPosition.SPEED_SAFE)
                {
                    // SPEED_SAFE is mapped to the default safety mode before any foot position is
                    // computed.
                    footMode = ToolCommands.Instance.DefaultSafetyMode;
                }


                //global to tg
                SpeedGroup = sg;

                //tube depth of SPEed - there's no variables, for SPEed exists only tube and rack, as such no clearance needed to deal with it
                float rackHeight = 0;

                if (sg == null)
                {
                    sg = CurrentSubToolGroup;
                }

                DbRack rack = null;
                if (sg != null)
                {
                    // rack is needed later by EngageSPEed. When both sg and CurrentSubToolGroup
                    // are null, it stays null.
                    rack = TubeCommands.Instance.Get_DB_Rack(sg, sg.CurrentObjIndex);
                    DbRackClass rc = rack.RackClass; //Not used in this function.

                    rackHeight = sg.CurrentRack.ObjHeight;
                    CurrentSubToolGroup = sg;
                }

                float safetyFscarry_extractFzHeight = SysData.UofW.Settings.GetSingle("SPEed_Carry_&_Extract_F").SingleValue;
                float zMove = 0;
                bool retValBoolean = false;

                ToolData.FootPositions footPos = new ToolData.FootPositions();
                
                switch (toolPosition)
                {
                    #region Disconnect SPEed - Having Tested
                    case EnumSPEedToolPosition.SPEedFromTubeToSafeHeight:
                        CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);

                        CommandBase.Description("Disengage the µSPEed Tool from the reagent tube port");
                        CommandBase.GraphicStatus("Disconnecting the µSPEed Tool from the reagent tube port");

                        // In FAST_SIM the disconnect is only described.
                        if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES)
                            return true;

                        footPos = GetFootPositions(footMode);

                        // Absolute F distance from the current F to the safe foot position, used
                        // as a relative F move.
                        disconnectPort_FZ = Math.Abs(TheSampler.mm_F - footPos.fPos);

                        ToolCommands.Instance.DoMoveFeet(Set_feet.FOnly, disconnectPort_FZ, 30);

                        // Target Z is the deck base minus rack height minus minimum skim offset
                        // minus current F. For example, 200 - 50 - 2 - 10 gives 138.
                        zMove = DeckInfo.BasePos - rackHeight - CommandBase.MinSkimOffset - TheSampler.mm_F;

                        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zMove, Speed.Z, -1000, -1000,
                                                       -1, -1000, -1000, -1,
                                                       -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                        ToolCommands.Instance.MoveFootToSafety(footMode);

                        CommandBase.CanPauseHere();

                        return true;

                    #endregion Disconnect SPEed
                    #region Engage SPEed - Having Tested

                    case EnumSPEedToolPosition.SPEedReadyToPickupWithoutExtraction:

                        CommandBase.CanPauseHere();
                        CommandBase.Description("Engage the next µSPEed cartridge in the rack");
                        
                        // While replacing, no engage is attempted and false is returned. The
                        // status still becomes PressdSPEedRoller.
                        if (SpeedToolStatus != eSpeedToolStatus.Replacing)
                        {
                            retValBoolean = EngageSPEed(sg, rack);
                        }

                        SpeedToolStatus = eSpeedToolStatus.PressdSPEedRoller;

                        CommandBase.CanPauseHere();

                        return retValBoolean;

                    #endregion Engage SPEed
                    #region Remove SPEed without extraction - Having Tested
                    case EnumSPEedToolPosition.SPEedToMidPortHeight:
                        
                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            stpWatchPickup.Start();
                        }
                        
                        CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);
                        CommandBase.Description("Remove the µSPEed cartridge from the rack");
                        CommandBase.GraphicStatus("Removing the µSPEed cartridge from the rack");

                         
                        retValBoolean = EngageSPEed(sg, rack);
                        
                        // Demo mode continues with the removal even when the engage reported
                        // failure.
                        if (retValBoolean || daltaRa.Common.Mode.IsDemo)
                        {
                            // An object already marked Removed skips the lift and the status
                            // update.
                            if (((wfObj)sg.DeckObjects[sg.CurrentObjIndex]).SubToolStatus != SubToolStatus.Removed)
                            {
                                // Skip pickup moves if fast simulation mode is on
                                if (CommandBase.ProcessMode != EnumProcessMode.FAST_SIM) 
                                {                               
                                    //Uses the position of the z after the pickup
                                    zMove = daltaRaSampler.Instance.mm_ZSet - Speed_Engage_Z;

                                    if (MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zMove, Speed.Z/2, -1000, -1000,
                                                    -1, -1000, -1000, -1,
                                                    -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear) != CompletionCode.OK)
                                        throw new CommandException("Failed while removing SPEed from rack - (S_1)");

                                    //Get the current values for the XY coordinate and z coordinate - we need to calculate the deltaF needed for this values
                                    //and after that we can rise the Feet calculating the Z translation
                                    daltaRaSampler.Instance.GetPosition(true);

                                    //Rise the foot the needed value
                                    var deltaFToEngageMax = Math.Abs(daltaRaSampler.Instance.mm_F - daltaRaSampler.Instance.mm_G);
                                    
                                    if (ToolCommands.Instance.DoMoveFeet(Set_feet.FAndZLinear, deltaFToEngageMax, Speed.FZ) != CompletionCode.OK)
                                        throw new CommandException("Failed while removing SPEed from rack - (S_2)");

                                    //Rise the foot the needed value
                                    var deltaFToEngage = CommandBase.ActiveTipOfNeedle(null, false) - daltaRaSampler.Instance.mm_G - (m_Foot_NeedleEngage - CommandBase.SafeNeedleRecess);
                                    if (ToolCommands.Instance.DoMoveFeet(Set_feet.FOnly, deltaFToEngage, Speed.FZ) != CompletionCode.OK)
                                        throw new CommandException("Failed while removing SPEed from rack - (S_3)");

                                    //Rotate to the needle pickup position
                                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                                                    -1000, -1000, -1000, -1000,
                                                                    -1, -1000, -1000, -1,
                                                                    SysData.UofW.Settings.GetSingle("SPEed_Needle_Pickup_R").SingleValue, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                                    //Disable the Foot Rotate - this will freeze the X, Y and F encoder position on the interrupter, so we will not have 
                                    //database mismatch with the position where we actually are and where the interrupter thinks we are
                                    daltaRaSampler.Instance.FootRotateEnable(false);

                                    ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.SAFE_FOR_CARRY_EXTRACT);

                                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                                                    -1, -1000, -1000, -1,
                                                                    0, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
                                }
                                else
                                {
                                    WF_RUN_TIME.AddTime(EnumWFRunTime.SPEedPickup, -1000);
                                }

                                ((wfObj)sg.DeckObjects[sg.CurrentObjIndex]).SubToolStatus = SubToolStatus.Removed;
                                // Marked Removed and Engaged only when the object was not already
                                // Removed.
                                SpeedToolStatus = eSpeedToolStatus.Engaged;

                                //Generate event for report - in case of SPE different Tips
                                if (sg.GroupTypesAre != null && sg.GroupTypesAre[0].GroupTypeIs == EnumGroupIs.SPE_MX_NEEDLE)
                                {
                                    AddWFReportEvent(TaskProcedureAction.PickupSubTool, "SPEmx Aspiration Needle", $"Pickp from '{sg.CurrentRack.RackClass.Name}' at position {sg.CurrentRack.Position}");
                                }
                                else
                                {
                                    AddWFReportEvent(TaskProcedureAction.PickupSubTool, "SPE Cartridge #" + (sg.CurrentObjIndex + 1).ToString(), "");
                                }
                            }
                        }
                        CommandBase.CanPauseHere();

                        // Calculation of Real Time for MoveSPEedToolTo(EnumSPEedToolPosition.SPEedToMidPortHeight => PICKUP :: in seconds
                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            AuxMoveSPEedToolTo_PICKUP_Time = stpWatchPickup.ForceStopInternal();
                            stpWatchPickup.m_extraInfo = true; // Pickup flag
                        }
                        return retValBoolean;

                #endregion Remove SPEed without extraction
                    #region Remove SPEed and Extract - Having Tested
                    case EnumSPEedToolPosition.SPEedFromRackToSafeCarryExtractHeight:

                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            stpWatchDisengage.Start();
                        }
                        
                        CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);
                                                
                        CommandBase.Description("Disengage the µSPEed cartridge");
                        
                        CommandBase.GraphicStatus("Disconnecting the µSPEed cartridge");

                         
                        // Motion runs only in PROCEDURES. FAST_SIM books the unload time. Both
                        // update the subtool data below.
                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            //Move the F foot to the G foot position
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, daltaRaSampler.Instance.mm_G, Speed.F,
                                                            -1, -1000, -1000, -1,
                                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            //Raise the tool above the rack keeping the tips at the carry and extract height
                            zMove = DeckInfo.BasePos - CommandBase.ActiveRack.RackClass.Height - SysData.UofW.Settings.GetSingle("SPEed_Rack_Clearance").SingleValue
                                    - ActiveTipOfToolNeedle(null) - Math.Abs(SysData.UofW.Settings.GetSingle("SPEed_Carry_&_Extract_F").SingleValue);

                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zMove, Speed.Z, -1000, -1000,
                                                            -1, -1000, -1000, -1,
                                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            FZMove = ActiveTipOfToolNeedle(null) - Math.Abs(SysData.UofW.Settings.GetSingle("SPEed_Carry_&_Extract_F").SingleValue);
                            ToolCommands.Instance.DoMoveFeet(Set_feet.FAndG, FZMove, 30);

                            //Move the Rotate until feet is safe for extracting the SPEed
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                                            -1000, -1000, -1000, -1000,
                                                            -1, -1000, -1000, -1,
                                                            SysData.UofW.Settings.GetSingle("SPEed_Foot_Extract_R").SingleValue, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            // Recomputed from the current F after the foot moves. It is not used
                            // by the F-only extract move that follows.
                            zMove = DeckInfo.BasePos - CommandBase.ActiveRack.RackClass.Height - SysData.UofW.Settings.GetSingle("SPEed_Rack_Clearance").SingleValue - TheSampler.mm_F;
                            float extractFZ = SysData.UofW.Settings.GetSingle("SPEed_Extract_FZ").SingleValue;

                            //Set the extraction pots
                            MoveCommands.Instance.SetPots(20, 20, -1, -1, true);

                            //One move only required for the extract
                            ToolCommands.Instance.MoveFeet(Set_feet.FOnly, extractFZ, SysData.UofW.Settings.GetSingle("SPEed_Extract_Speed").SingleValue);

                            CommandBase.Graphic(EnumGraphicCommandID.FeetExtractReplaceORde);
                        }
                        else 
                        {                            
                            WF_RUN_TIME.AddTime(EnumWFRunTime.SPEedUnload, -1000);
                        }
                        
                        // After extraction the syringe has no subtool ("0000") and the status is
                        // Parked.
                        CommandBase.UpdateActiveSubToolData("0000", sg, -1, SubToolStatus.None);
                        SpeedToolStatus = eSpeedToolStatus.Parked;
                        ToolCommands.Instance.MoveFootToSafety();
                        CommandBase.CanPauseHere();

                        // Calculation of Real Time for MoveSPEedToolTo(EnumSPEedToolPosition.SPEedFromRackToSafeCarryExtractHeight => DISENGAGE :: in seconds
                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            AuxMoveSPEedToolTo_DISENGAGE_Time = stpWatchDisengage.ForceStopInternal();
                            stpWatchDisengage.m_extraInfo = true; // Disengage flag
                        }

                        break;


                    #endregion Remove SPEed and Extract
                    #region Replace SPEed back into the rack - Having Tested
                    case EnumSPEedToolPosition.ReplaceInRack:                        

                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            stpWatchReplace.Start();
                        }
                        
                        CommandBase.CanPauseHere();
                        
                        CommandBase.Description("Replace the µSPEed cartridge in the rack");
                        
                        CommandBase.GraphicStatus("Replacing the µSPEed cartridge in the rack");


                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            //If there's a recovery then the system must travel in Z in the first phase,
                            //since it can be expected that the foot is too low to start moving the Feet in X and Y
                            if (daltaRa.Common.Mode.Recovery) 
                            {                                
                                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, -1000, -1000,
                                                                -1, -1000, -1000, -1,
                                                                -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
                                
                                //And then go to a sefe zone                                
                                Goto_ActiveSPEedPos();
                            }
                        
                            //Go to the safe height above the rack
                            zMove = DeckInfo.BasePos - CommandBase.ActiveRack.RackClass.Height - CommandBase.ActiveTipOfNeedle(null, false) - 5 - 25;

                            //Only move if the tool is currently lower than the safe height
                            if (TheSampler.mm_ZSet > zMove)
                            {
                                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zMove, Speed.Z, -1000, -1000,
                                                                   -1, -1000, -1000, -1,
                                                                   -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
                            }
                
                            //Move feet to be parallel with rule
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                                               -1, daltaRaSampler.Instance.mm_F, Speed.G, -1,
                                                               -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);
                                                       
                            // Raises F and G to the needle tip plus 5.
                            var deltaToolToResAfterRecovery = CommandBase.ActiveTipOfNeedle(null, false) + 5;

                            ToolCommands.Instance.DoMoveFeet(Set_feet.FAndG, deltaToolToResAfterRecovery, 30);

                            //Rotate the foot to the tool clear position
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, Speed.Z, -1000, -1000,
                                                            -1, -1000, -1000, -1,
                                                            m_Foot_Tool_Clear_R, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            //Lower the tool to the rack
                            zMove = DeckInfo.BasePos - CommandBase.ActiveRack.RackClass.Height - SysData.UofW.Settings.GetSingle("SPEed_Rack_Clearance").SingleValue
                                    - TheSampler.mm_G - CommandBase.MaxPiercerProtrusion();

                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zMove, Speed.Z, -1000, -1000,
                                                            -1, -1000, -1000, -1,
                                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            //Foot to carry needle position
                            FZMove = TheSampler.mm_F - (ActiveTipOfToolNeedle(null) - Math.Abs(SysData.UofW.Settings.GetSingle("SPEed_Carry_&_Extract_F").SingleValue));
                            ToolCommands.Instance.MoveFeet(Set_feet.FAndZ, FZMove, Speed.FZ);
                            
                            //Move the Rotate until feet is safe for retracting the SPEed
                            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000,
                                                            -1000, -1000, -1000, -1000,
                                                            -1, -1000, -1000, -1,
                                                            SysData.UofW.Settings.GetSingle("SPEed_Foot_Extract_R").SingleValue, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                            //Set pots
                            MoveCommands.Instance.SetPots(20, 20, -1, -1, true);
                            
                            //Move the feet to release the SPEed into the rack
                            ToolCommands.Instance.MoveFeet(Set_feet.FOnly, SysData.UofW.Settings.GetSingle("SPEed_Extract_FZ").SingleValue, SysData.UofW.Settings.GetSingle("SPEed_Extract_Speed").SingleValue);

                               
                            CommandBase.Graphic(EnumGraphicCommandID.FeetExtractReplaceORde);
                        }
                        else 
                        {                            
                            WF_RUN_TIME.AddTime(EnumWFRunTime.SPEedReplaceRack, -1000);
                        }



                        // Same post-state as extraction: no subtool and status Parked.
                        CommandBase.UpdateActiveSubToolData("0000", sg, -1, SubToolStatus.None);
                        SpeedToolStatus = eSpeedToolStatus.Parked;
                        ToolCommands.Instance.MoveFootToSafety();
                        CommandBase.CanPauseHere();

                        //Generate event for report - in case of SPE different Tips
                        if (sg.GroupTypesAre != null && sg.GroupTypesAre[0].GroupTypeIs == EnumGroupIs.SPE_MX_NEEDLE)
                        {
                            AddWFReportEvent(TaskProcedureAction.ParkSubTool, "SPEmx Aspiration Needle", $"Park into '{sg.CurrentRack.RackClass.Name}' at position {sg.CurrentRack.Position}");
                        }
                        else
                        {
                            AddWFReportEvent(TaskProcedureAction.ParkSubTool, "SPE Cartridge #" + (sg.CurrentObjIndex + 1).ToString(), "");
                        }


                        // Calculation of Real Time for MoveSPEedToolTo(EnumSPEedToolPosition.ReplaceInRack => REPLACE :: in seconds

                        if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
                        {
                            AuxMoveSPEedToolTo_REPLACE_Time = stpWatchReplace.ForceStopInternal();
                            stpWatchReplace.m_extraInfo = true; // Replace flag
                        }
                        break;

                        #endregion Replace SPEed back into the rack
                }//end of swith enumeration

                // Reached by the extract and replace cases, and by any position without a case,
                // which therefore also returns true.
                return true;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                // Abort passes through unchanged. Other errors are wrapped with the position name.
                if (ExceptionHandler.IsAbortedException(ex.Message)) 
                    throw; //On abort, just throw the exception   
                else 
                    throw new CommandException(string.Format("µSPEed {0} Command - {1}", toolPosition.ToString(), ex.Message), ex);
            }
            finally
            {
                //POST timed-report

                if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES)
                {
                    // Stopwatches exist only in PROCEDURES mode, where all three are created
                    // together.
                    if (!(stpWatchPickup == null || stpWatchDisengage == null || stpWatchReplace == null))
                    {
                        double estimatedPickupTime = ((bool)stpWatchPickup.m_extraInfo ? WF_RUN_TIME.GetProcessTime(EnumWFRunTime.SPEedPickup) : 0.000000);
                        double estimatedDisengageTime = ((bool)stpWatchDisengage.m_extraInfo ? WF_RUN_TIME.GetProcessTime(EnumWFRunTime.SPEedUnload) : 0.000000);
                        double estimatedReplaceTime = ((bool)stpWatchReplace.m_extraInfo ? WF_RUN_TIME.GetProcessTime(EnumWFRunTime.SPEedReplaceRack) : 0.000000);

                        stpWatchPickup.Stop(stpWatchPickup.Make_RealVsEstimate_ComparisonString("MoveSPEedToolTo() 1-PICKUP in DispenseCommands.cs", estimatedPickupTime, AuxMoveSPEedToolTo_PICKUP_Time), 0);
                        stpWatchDisengage.Stop(stpWatchDisengage.Make_RealVsEstimate_ComparisonString("MoveSPEedToolTo() 2-DISENGAGE in DispenseCommands.cs", estimatedDisengageTime, AuxMoveSPEedToolTo_DISENGAGE_Time), 0);
                        stpWatchReplace.Stop(stpWatchReplace.Make_RealVsEstimate_ComparisonString("MoveSPEedToolTo() 3-REPLACE in DispenseCommands.cs", estimatedReplaceTime, AuxMoveSPEedToolTo_REPLACE_Time), 0);
                    }
                }
                //End of POST timed-report
                CommandBase.OnExecuted();
            }
        }

        /// <summary>
        /// Engages the SPEed cartridge or the SPE mX Aspiration Needle
        /// </summary>
        /// <param name="sg"></param>
        /// <param name="rack"></param>
        /// <returns></returns>
        private bool EngageSPEed(wfDeckGroup sg, DbRack rack)
        {
            string subToolClassID;

            // Cartridges record 0800, while SPE_MX groups record 0801. They record 0702 only while
            // pickingUpSPEmxAspNeedle is set.
            if (SPEedmx_GroupType == "SPE_MX")
            {
                if (pickingUpSPEmxAspNeedle)
                    subToolClassID = "0702";
                else
                    subToolClassID = "0801";
            }
            else
            {
                subToolClassID = "0800";
            }

            CommandBase.CanPauseHere();

            // Outside PROCEDURES the subtool is recorded as engaged with no motion, so rack must
            // not be null here.
            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES)
            {
                CommandBase.UpdateActiveSubToolData(subToolClassID, sg, rack.Position, SubToolStatus.Engaged);
                return true;
            }

            SubToolStatus stat = ((wfObj)sg.DeckObjects[sg.CurrentObjIndex]).SubToolStatus;

            // An object already engaged or removed is treated as engaged without moving again.
            if (stat == SubToolStatus.Engaged || stat == SubToolStatus.Removed)
            {
                return true;
            }

            bool returnvalue = Do_EngageSPE();

            if (returnvalue)
            {
                // The aspiration needle group is never highlighted as an in-use tube.
                if (sg.TaskGroupName != "SPEmx Aspiration Needle")
                {
                    CommandBase.HighlightTube(sg, sg.CurrentRack, sg.CurrentPosIndex, enum_TubeStatus.InUse);
                }
                CommandBase.UpdateActiveSubToolData(subToolClassID, sg, rack.Position, SubToolStatus.Engaged);

                CommandBase.Graphic(EnumGraphicCommandID.RefreshTipsStatus, subToolClassID);
            }
            else
            {
                // On failure the tool is lifted clear by the engage depth and the object is marked
                // Fail, so GotoNextSPEed skips it. The syringe is recorded as having no subtool.
                ExtractToolFromRack(Speed_Engage_Z);
                CommandBase.HighlightTube(sg, sg.CurrentRack, sg.CurrentPosIndex, enum_TubeStatus.FoundNotInUse);
                ((wfObj)sg.DeckObjects[sg.CurrentObjIndex]).ObjFound = wfObj.EnumObjFound.Fail;
                CommandBase.UpdateActiveSubToolData("0000", sg, -1, SubToolStatus.None);
            }

            return returnvalue;
        }

        public bool Do_EngageSPE()
        {
            //1. rotate the feet to be on tool clear position to go to the rack
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                                        -1, -1000, -1000, -1,
                                                        SysData.UofW.Settings.GetSingle("Foot_Tool_Clear_R").SingleValue, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
            ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.SAFE_FOR_CARRY_EXTRACT);

            //2. Move to the SPEd rack above the engage zone but with no tips
            var rackHeightZ = DeckInfo.BasePos - CommandBase.ActiveRack.RackClass.Height;
            var safeClearZ = SysData.UofW.Settings.GetSingle("SPEed_Rack_Clearance").SingleValue;
            var safeNeedleZ = TheSampler.mm_G;
          
            var safeToIngDisToZ = CommandBase.MaxPiercerProtrusion();        
            
            // Approach Z is the rack top minus clearance minus current G minus piercer protrusion.
            // For example, 150 - 5 - 10 - 3 gives 132.
            var zPosToApproachRack = rackHeightZ - safeClearZ - safeNeedleZ - safeToIngDisToZ;

            CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zPosToApproachRack, Speed.Z, -1000, -1000,
                                            -1, -1000, -1000, -1,
                                            -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

            //3. Lower the tips into the rack
            float tipDepthBelowRackTop = 12;
            var tipHeightAboveDeck = CommandBase.ActiveRack.RackClass.Height - tipDepthBelowRackTop;
            
            FZMove = CommandBase.Z_At_ToolTipAboveDeck(tipHeightAboveDeck, false) - zPosToApproachRack;

            //We can't allow to feet to MoveZ rise the feet more than it currently is, so let's check it and then rise the feet
            if (FZMove > daltaRaSampler.Instance.mm_G)
            {
                FZMove = daltaRaSampler.Instance.mm_G;
            }

            ToolCommands.Instance.MoveFeet(Set_feet.FAndZ, FZMove, Speed.FZ);

            //One more clearance calc.
            daltaRaSampler.Instance.GetPosition(false);
            float safeNeedle2RackZ;
            // Leaves the needle 2 below the current G, never below 0.
            if (daltaRaSampler.Instance.mm_G > 2)
            {
                safeNeedle2RackZ = daltaRaSampler.Instance.mm_G - 2;
            }
            else
            {
                safeNeedle2RackZ = 0;
            }

            float safetoingdistofromdectDeltaF = safeNeedle2RackZ + CommandBase.MaxPiercerProtrusion();

            // Fixed engage depth of 7, stored statically. The mid-port removal lifts by it, and
            // ExtractToolFromRack receives it on failure.
            Speed_Engage_Z = 7; //Speed_Engage_Z is global

            // Final engage Z is the approach Z plus the F and Z shift plus the engage depth. For
            // example, 132 + 10 + 7 gives 149.
            zPosToApproachRack += FZMove + Speed_Engage_Z;

            try
            {
                //Disable the bumper, so that the system doens't trip and abort the run
                daltaRaSampler.Instance.Active_Bumper(false);

                //Go to safe tips
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, safetoingdistofromdectDeltaF, Speed.F,
                                                            -1, safeNeedle2RackZ, Speed.G, -1,
                                                             -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

                //Engage the SPEed
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zPosToApproachRack, Speed.Z * 0.5f, -1000, -1000,
                                                            -1, -1000, -1000, -1,
                                                             -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
            }
            catch (Exception ex)
            {
                throw new CommandException(ex.Message);
            }
            finally //Always, enable the sensor
            {
                daltaRaSampler.Instance.Active_Bumper(true);
            }

            return true;
        }

        private bool ExtractToolFromRack(float Speed_Engage_Z)
        {

            CommandBase.CanPauseAfterThis(Status.Sys_Mode.Pause);

            // FAST_SIM skips the extraction moves.
            if (CommandBase.ProcessMode == EnumProcessMode.FAST_SIM)
                return true;

            ToolData.FootPositions footPos = new ToolData.FootPositions();

            //Rotate F to perpendicular to G to extract SPEd straight
            //To determine the safety mode we will take the generic tool safety mode, since the default safety mode for SPEed is spusind and not viable in all the occasions
            footPos = GetFootPositions(ToolCommands.Instance.DefaultSafetyMode, -1, ActiveTool);
            // Absolute F distance to the default-safety F, used as a relative F move.
            var deltaFToClearF = Math.Abs(footPos.fPos - daltaRaSampler.Instance.mm_F);
            //Rotate the F50 up so it won't obstacle rotating.
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000,
                                           -1, -1000, -1000, -1,
                                           SysData.UofW.Settings.GetSingle("Foot_Tool_Clear_R").SingleValue, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

            //Rotate the F50 up to clear before rotating
            ToolCommands.Instance.MoveFeet(Set_feet.FOnly, deltaFToClearF, Speed.FZ);

            //Retracting the SPEed by moving the rack down
            
            var rackHeightZ = DeckInfo.BasePos - CommandBase.ActiveRack.RackClass.Height;
    
            var safeClearZ  = SysData.UofW.Settings.GetSingle("SPEed_Rack_Clearance").SingleValue;
            var safeNeedleZ = TheSampler.mm_F;

            // Z is set so the rack top clears by the clearance value plus the current F.
            var zPosToMoveZ = rackHeightZ - safeClearZ - safeNeedleZ;

            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zPosToMoveZ, Speed.Z, -1000, -1000,
                                           -1, -1000, -1000, -1,
                                           -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);

            return true;
        }

        /// <summary>
        /// Goes to a specific SPEed port  or DISP NEEDLE and make it ready to pickup
        /// </summary>
        /// <param name="sg"></param>
        /// <param name="moveMode"></param>
        /// <param name="hideDescription"></param>
        /// <param name="forceMove"></param>
        /// <returns></returns>
        public CompletionCode GotoNextSPEed(wfDeckGroup sg, daltaRaSampler.MoveMode moveMode, bool hideDescription, bool forceMove)
        {
            if (!hideDescription)
            {
                CommandBase.Description("Move the tool to the next µSPEed cartridge");
            }

            CompletionCode retval = CompletionCode.OK;

            // Outside PROCEDURES and FAST_SIM the group is reset to its first object and nothing
            // moves.
            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                sg.CurrentObjIndex = 0;
                return retval;
            }

            try
            {
                while (true)
                {
                    if (sg.AllowSetNextObject || forceMove)
                    {
                        //Changes the TOP of the tip - must observe if neede
                        if (sg.NextDeckObj() == -1)
                        {
                            return CompletionCode.Empty_DeckGroup;
                        }
                        sg.AllowSetNextObject = false;
                    }
                    forceMove = true;

                    // Objects marked Fail by a failed engage are skipped.
                    if (((wfObj)sg.DeckObjects[sg.CurrentObjIndex]).ObjFound == wfObj.EnumObjFound.Fail)
                    {
                        continue;//NO IU in here - try next tube
                    }

                    // A real move returns on the first object reached and retries on failure.
                    // Ignore mode leaves the loop on success.
                    if (moveMode != daltaRaSampler.MoveMode.ignore)
                    {
                        retval = GotoCommand_SPEed(sg, sg.CurrentObjIndex, moveMode);
                        if (retval != 0) continue;
                        return retval;
                    }
                    else //ignore
                    {
                        retval = GotoCommand_SPEed(sg, sg.CurrentObjIndex, daltaRaSampler.MoveMode.ignore);
                        if (retval == 0) break;//No SPEed in here - try next tube
                    }
                }

                return retval;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw; //On abort, just throw the exception   
                else
                    throw new CommandException("Goto next Speed - " + ex.Message, ex);
            }
            finally
            {
                CommandBase.OnExecuted();
            }
        }

        /// <summary>
        /// Goes to a specific µSPEed Tube - it calculates the Z based on the move-mode
        /// </summary>
        /// <param name="sg"></param>
        /// <param name="logicalTubeNumber">Logical tube index</param>
        /// <param name="moveMode"></param>
        /// <returns></returns>
        public CompletionCode GotoCommand_SPEed(wfDeckGroup sg, int logicalTubeNumber, daltaRaSampler.MoveMode moveMode)
        {
            //Exit if in editmode only
            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                return 0;
            }

            // A null group is reported and returns a Goto_TubeIndex code instead of throwing.
            if (sg == null)
            {
                CommandBase.Error($"Invalid deck group");
                return CompletionCode.Goto_TubeIndex;
            }

            try
            {
                //Get the physical translation of the required logical position
                int tubeIndex = 0;
                bool previous_CappedStatus = false;
                DbRack rack = null;
                CommandBase.GetPhysicalTranslation(sg, logicalTubeNumber, out rack, out tubeIndex);
                // The physical index is stored on the group so later moves use the same cartridge.
                sg.CurrentPosIndex = tubeIndex;

                daltaRa.Common.Mode.m_index = logicalTubeNumber;

                float zPos = 0;

                ToolCommands.Instance.SafeToMove_Optional = false;
                if (moveMode != daltaRaSampler.MoveMode.ignore)
                {
                    Goto_SPEed(rack, tubeIndex, previous_CappedStatus);
                }
                else if (moveMode == daltaRaSampler.MoveMode.ignore)
                {
                    
                    //SPEDs have no height - so this is really just a random and irelevent value
                    var SPEHeight = rack.ObjHeight;

                    bool CapStatus = false;
                    if (sg.ObjCapped == EnumCapped.Capped)
                    {
                        CapStatus = true;
                    }
                    else
                    {
                        CapStatus = ((((wfObj)sg.DeckObjects[sg.CurrentObjIndex]).ObjFound == wfObj.EnumObjFound.Pass) ? false : true);
                    }

                    if (rack.Position != ActiveTool_DeckPos)
                    {
                        zPos = Optimized_Zpos(rack.Position, CapStatus, true);
                    }
                    else if (rack.Position == ActiveTool_DeckPos)
                    {
                        previous_CappedStatus = true;
                        ToolCommands.Instance.SafeToMove_Optional = true;

                        zPos =
                        DeckInfo.BasePos - SPEHeight
                        -
                        Math.Abs(rack.RackClass.TubeDetectOffset)
                        -
                        daltaRaSampler.Instance.mm_F;

                        //If sample is not capped, move down further. Detection can not be done
                        //within safety zone above tip. Require goto the mat directly.

                        if (sg.ObjCapped != EnumCapped.NotCapped || CapStatus)
                        {
                            zPos =
                            DeckInfo.BasePos - SPEHeight
                            - Math.Abs(m_Foot_Object_Offset)
                            -
                            daltaRaSampler.Instance.mm_F;
                        }
                    }
                }

                // zPos is capped at the current set Z.
                if (TheSampler.mm_ZSet < zPos)
                {
                    zPos = TheSampler.mm_ZSet;
                }

                Goto_SPEed(rack, tubeIndex, previous_CappedStatus);

                ToolCommands.Instance.SafeToMove_Optional = false;
                return 0;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw; //On abort, just throw the exception   
                else
                    throw new CommandException("Goto Command µSPEed - " + ex.Message, ex);
            }
            finally
            {
                CommandBase.OnExecuted();
            }
        }

        /// <summary>
        /// Goes to the actual µSPEed position, not to be used inside loops
        /// </summary>
        /// <returns></returns>
        public CompletionCode Goto_ActiveSPEedPos()
        {
            int tubeIndex = 0;
            DbRack rack1 = null;
            CommandBase.GetPhysicalTranslation(CommandBase.ActiveSubToolGroup, CommandBase.ActiveSubToolGroup.CurrentObjIndex, out rack1, out tubeIndex);

            return Goto_SPEed(CommandBase.ActiveSubToolGroup.CurrentRack, CommandBase.ActiveSubToolGroup.CurrentPosIndex, true);
        }

        /// <summary>
        /// Goto the current position of an SPE mX Needle. This function is similar to Goto_ActiveSubToolPos, but instead of
        /// using SubToolClass, it's given a group parameter to use the xy positions of the group instead of the active subtool group.
        /// </summary>
        /// <param name="aspirationNeedleGroup">The group of the SPE mX Aspiration Needle.</param>
        /// <returns>False if the application is stopped of the geoto was done propperly.</returns>
        public CompletionCode Goto_ActiveSPEmxAspirationNeedlePos(wfDeckGroup aspirationNeedleGroup)
        {
            return Goto_SPEed(aspirationNeedleGroup.CurrentRack, aspirationNeedleGroup.CurrentPosIndex, true);
        }

        public CompletionCode Goto_SPEed(DbRack rack, int physicalTubeNumber, bool moveIntraRack)
        {
            CompletionCode retval = CompletionCode.OK;

            eStopWatch stpWatch = null;
            double auxStpWatch = 0; // used to restart the watch and to Stop, manage extrainfo and resstart it

            if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) // Part of Time-Report speed
            {
                stpWatch = new eStopWatch("Goto_SPEed()-LH_SPEed.cs", false);
                stpWatch.Start();
            }


            //We must rise the needle of the SPEed before moving towards it to avoid risk of hitting the graduation line
            var footPos = GetFootPositions(EnumFootPosition.SAFE_FOR_CARRY_EXTRACT);
            // The SPEed needle is raised before travelling toward the cartridge, but only when the
            // recovery Z is not above the current Z.
            var zRecovery = CommandBase.Optimized_Zpos(rack.Position, true, true, footPos.fPos);

            if (zRecovery <= TheSampler.mm_Z)
            {
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zRecovery, Speed.Z, -1000, -1000,
                                               -1, -1000, -1000, -1,
                                               -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
            }
            // End of Time-Report speed

            if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) 
            {                
                // Timing is split in two parts, before and after the foot-safety move. The two are
                // summed in the finally block.
                auxStpWatch = stpWatch.ForceStopInternal();                
            }


            ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.SAFE_FOR_CARRY_EXTRACT);


            //Restarts the watch since we want to count also the XY move of the Rob with the SPEed - as before we need to stop and manage
            //the real vs estimated time difference
            if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES)                
            {
                stpWatch = null;
                stpWatch = new eStopWatch("Goto_SPEed()-LH_SPEed.cs", false);
                stpWatch.Start();
            }

            // Part of Fast simulation
            if (CommandBase.ProcessMode == EnumProcessMode.FAST_SIM)
            {
                // Same or different rack is judged against the previous deck position, before it
                // is updated below.
                if (ActiveTool_DeckPos == rack.Position)
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.Goto_SPEedSameRack, -1000);
                }
                else
                {
                    WF_RUN_TIME.AddTime(EnumWFRunTime.Goto_SPEedDiffRack, -1000);
                }

                ActiveTool_DeckPos = rack.Position;
                CommandBase.ActiveRack = rack;

                return retval;
            }// End of Fast Simulation

            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES)
            {
                return retval;
            }

            DbRackClass rc = rack.RackClass;

            // A physical index past the rack's object count throws before any XY move.
            if (physicalTubeNumber >= rack.Objects.Count)
            {
                throw new CommandException(String.Format("Invalid µSPEed cartridge index: {0} in rack {1}",
                                    physicalTubeNumber, rc.Name));
            }

            DbObject rti = rack.Objects[physicalTubeNumber];

            // X adds the mat location, rack offset and object offset. Y has no mat term.
            float X = GetMatLocationX(rack.Position) + rack.RackClass.OffsetX + rti.X;

            float Y = rack.RackClass.OffsetY + rti.Y;


            try
            {
                //Move to above pickup tip...


                if (ActiveSubToolClass != null)
                {
                    retval = MoveCommands.Instance.MultiMove(X, Speed.X, Y, Speed.Y, -1000, -1000, -1000, -1000,
                                                          -1, -1000, -1000, -1,
                                                          -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
                }
                else
                {
                    retval = MoveCommands.Instance.MultiMove(X, Speed.X, Y, Speed.Y, -1000, -1000, -1000, -1000,
                                                       -1, -1000, -1000, -1,
                                                       SysData.UofW.Settings.GetSingle("Foot_Tool_Clear_R").SingleValue, Speed.R, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.nonlinear);
                }

                if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES) // Part of Time-Report Speed
                {
                    // Must run before ActiveTool_DeckPos is updated. It decides which same-rack or
                    // different-rack estimate is compared.
                    stpWatch.m_extraInfo = ((ActiveTool_DeckPos == rack.Position) ? (object)true : (object)false);
                }

                // Set the tool deck positions from the TUBE
                ActiveTool_DeckPos = rack.Position;
                CommandBase.ActiveRack = rack;

                return retval;
            }
            catch (StoppedException ex)
            {
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                throw new CommandException("Goto Speed Command - " + ex.Message, ex);
            }
            finally
            {
                // Part of the real vs estimated time comparison for goto SPEed :: on seconds
                if (CommandBase.ProcessMode == EnumProcessMode.PROCEDURES && stpWatch != null)  //it's possible to have stpWatch as null and try to use it
                {
                    auxStpWatch += stpWatch.ForceStopInternal();

                    EnumWFRunTime enumGotoSPEed_Time = ((bool)stpWatch.m_extraInfo ? EnumWFRunTime.Goto_SPEedSameRack : EnumWFRunTime.Goto_SPEedDiffRack);
                    string stringGotoSPEed_Time = (enumGotoSPEed_Time == EnumWFRunTime.Goto_SPEedSameRack ? "[Same Rack]" : "[Diff Rack]");

                    // GotoCommand comparison with real time is logged in the next line
                    stpWatch.Stop(stpWatch.Make_RealVsEstimate_ComparisonString("Goto_SPEed() in LH_SPEed.cs " + stringGotoSPEed_Time, ((double)WF_RUN_TIME.GetProcessTime(enumGotoSPEed_Time)), auxStpWatch), 0);
                    // End of Time-Report speed
                }


                CommandBase.OnExecuted();
            }
        }

        #endregion SPEed

        public void ResetAutoFlowRateToDefault()
        {
            //Reset the pots value so that they reflect the ActiveRack/Tube
            daltaRaSampler.Instance.ResetAutoFlowRateToDefault();
        }

        #region Procedures

        public CompletionCode PickUpSPEed(wfDeckGroup dg, bool pickUpSPEFromRack)
        {
            CompletionCode retval = CompletionCode.GenericFailure;

            // A null group returns OK without doing anything.
            if (dg == null) { return 0; }

            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM) { return 0; }

            // The group is advanced here. GotoNextSPEed then does not advance again on the first
            // pass, because AllowSetNextObject is cleared.
            if (dg.AllowSetNextObject)
            {
                if (dg.NextDeckObj() == -1)
                {
                    return CompletionCode.Empty_DeckGroup;
                }
                dg.AllowSetNextObject = false;
            }

            //Move to next object in the loaded objects list
            bool forceMove = false;
            while (true) //THIS LOOP LOOKS FOR A TIP AND STAYS AT THAT TUBE POSITION
            {
                retval = GotoNextSPEed(dg, daltaRaSampler.MoveMode.ignore, true, forceMove);

                // Any goto failure, including an empty group, becomes GenericFailure.
                if (retval != 0)
                {
                    return CompletionCode.GenericFailure;
                }

                if (pickUpSPEFromRack)
                {
                    //Engage the SPEed in the rack and remove it from the rack
                    if (MoveSPEedToolTo(EnumSPEedToolPosition.SPEedToMidPortHeight, dg))
                        retval = 0;
                    else
                        retval = CompletionCode.GenericFailure;
                }

                else
                {
                    //Engage the SPEed in the rack without removing it
                    if (MoveSPEedToolTo(EnumSPEedToolPosition.SPEedReadyToPickupWithoutExtraction, dg))
                        retval = 0;
                    else
                        retval = CompletionCode.GenericFailure;
                }

                if (retval == 0)
                {
                    break;
                }
                //If we arrived here mean that was no tip engaged so we can search further in the group for the tip
                forceMove = true;
            }

            return retval;
        }
        #endregion Procedures
        public CompletionCode ReplaceSPEedInRack(wfDeckGroup ag)
        {
            CompletionCode retval = CompletionCode.OK;

            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                return 0;
            }

            // A needle still inserted in an object is disconnected first.
            if (ActiveInfo_NeedleInsertLength != 0)
            {
                TubeCommands.Instance.DisconnectFromObject(ag);
            }

            int index = ag.CurrentObjIndex;

            // An unset index (-1) is treated as the first object.
            if (index == -1)
            {
                index = 0;
            }

            // A Removed cartridge is carried back and replaced. One still Engaged in the rack is
            // extracted in place. Any other status does nothing and returns OK.
            if (((wfObj)ag.DeckObjects[index]).SubToolStatus == SubToolStatus.Removed)//Replace SPEed in Rack
            {
                retval = Goto_ActiveSPEedPos();
                if (retval != 0)
                {
                    return retval;
                }

                if (!MoveSPEedToolTo(EnumSPEedToolPosition.ReplaceInRack, ag))
                    retval = CompletionCode.GenericFailure;
            }
            else if (((wfObj)ag.DeckObjects[index]).SubToolStatus == SubToolStatus.Engaged)//Extract SPEed from Rack
            {
                if (!MoveSPEedToolTo(EnumSPEedToolPosition.SPEedFromRackToSafeCarryExtractHeight, ag))
                    retval = CompletionCode.GenericFailure;
            }//else - nothing to do

            return retval;

        }

        public CompletionCode ParkSPEmxAspirationNeedle(wfDeckGroup ag)
        {
            CompletionCode retval = CompletionCode.OK;

            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                return 0;
            }

            if (ActiveInfo_NeedleInsertLength != 0)
            {
                TubeCommands.Instance.DisconnectFromObject(ag);
            }

            int index = ag.CurrentObjIndex;

            if (index == -1)
            {
                index = 0;
            }

            // Same status handling as ReplaceSPEedInRack. The group is rebuilt first so the needle
            // goes back to the first position.
            if (((wfObj)ag.DeckObjects[index]).SubToolStatus == SubToolStatus.Removed)//Replace SPEed in Rack
            {
                // Recreate aspiration needle group to make sure tube position is correct. Use the first tube
                ag = AdjustSPEmxAspirationNeedleGroup(ag);
                retval = Goto_ActiveSPEmxAspirationNeedlePos(ag);
                if (retval != 0)
                {
                    return retval;
                }

                if (!MoveSPEedToolTo(EnumSPEedToolPosition.ReplaceInRack, ag))
                    retval = CompletionCode.GenericFailure;
            }
            else if (((wfObj)ag.DeckObjects[index]).SubToolStatus == SubToolStatus.Engaged)//Extract SPEed from Rack
            {
                if (!MoveSPEedToolTo(EnumSPEedToolPosition.SPEedFromRackToSafeCarryExtractHeight, ag))
                    retval = CompletionCode.GenericFailure;
            }//else - nothing to do

            // The needle-pickup flag is cleared only when parking succeeded.
            if (retval == CompletionCode.OK)
            {
                pickingUpSPEmxAspNeedle = false;
            }

            return retval;
        }

        private wfDeckGroup AdjustSPEmxAspirationNeedleGroup(wfDeckGroup ag)
        {
            // Returns null when the group or its first rack object or deck object is missing, and
            // callers then receive null.
            if (ag == null || ag.CurrentRack.Objects[0] == null || ag.DeckObjects[0] == null)
            {
                return null;
            }

            // The start rack is cloned so that zeroing the position below does not change the
            // shared rack list.
            ag.CurrentRack = DeckData.gWFRacks[ag.StartRack].Clone(); // Problem 3862            
            DbObject fisrtObject = new DbObject();
            fisrtObject.Class = ag.CurrentRack.RackClass;
            fisrtObject.ClassID = ag.RackClassID;            
            // Correct the xy positions of the tube - start
            ag.CurrentRack.Objects[0].X = 0;
            ag.CurrentRack.Objects[0].Y = 0;

            ((wfObj)ag.DeckObjects[0]).ObjIndex = 0;
            ((wfObj)ag.DeckObjects[0]).Obj_X = 0;
            ((wfObj)ag.DeckObjects[0]).Obj_Y = 0;
            // Correct the xy positions of the tube - end

            return ag;
        }

        /// <summary>
        /// Manage residual volume subtools: if it's necesary dispose the current subtool in the rack (SPEd, SPEtex Normal or SPEmx Aspiration Needle) or 
        /// attaches a new subtool (SPEtex Normal or SPEmx Aspiration Needle). 
        /// This procedure is called only when the tool is a SPEd.
        /// </summary>
        /// <param name="outputGroup">Group were the tool will dispense the residual volume.</param>
        /// <param name="SPECartridgeGroup">Group of the SPE cartridges.</param>
        /// <param name="aspirateSubToolClassID">Aspirate subtool class ID.</param>
        public void ManageResidualVolumeSubTool(wfDeckGroup outputGroup, wfDeckGroup SPECartridgeGroup, string aspirateSubToolClassID)
        {
            //If the output group is a TUBE or null (TASKLESS)
            if (outputGroup == null || outputGroup.IsType("TUBE", -1, true))
            {
                ManageResidualVolumeSubToolForTubes(SPECartridgeGroup, aspirateSubToolClassID);
            }
            //To the ports : sampling port (spe mx), small volume spe sampling port, spe dispense port, and spe waste port
            else if (outputGroup.IsType(SMPORT.GetAllPorts(), -1, true))
            {
                ManageResidualVolumeSubToolForPorts(outputGroup, SPECartridgeGroup, aspirateSubToolClassID);
            }
            else
            {
                throw new Exception("The deck group selected to dispense the residual volume is not compatible with the syringe type.");
            }

        }

        private void ManageResidualVolumeSubToolForTubes(wfDeckGroup SPECartridgeGroup, string aspirateSubToolClassID)
        {
            // With nothing attached, the required subtool is picked up. An already attached 0800,
            // 0801 or 0702 is kept; any other ID throws.
            if (ActiveInfo_SubToolClassID == "0000")
            {
                if (aspirateSubToolClassID == "0800" ||
                    aspirateSubToolClassID == "0801")
                {
                    //Perform pickup of SPEd or SPExmod
                    PickUpSPEed(SPECartridgeGroup, true);
                }
                else if (aspirateSubToolClassID == "0702")
                {
                    //Perform pickup of SPE mX Aspiration Needle
                    PickupAspirationNeedle(ActiveSPEmxAspirationNeedleGroup);
                }
            }
            else if (ActiveInfo_SubToolClassID != "0800" &&
                     ActiveInfo_SubToolClassID != "0801" &&
                     ActiveInfo_SubToolClassID != "0702")
            {
                throw new Exception($"Unexpected subtool attached (subtool ID: {ActiveInfo_SubToolClassID}). The expected subtool IDs are: {"0800"}, {"0801"} or {"0702"}");
            }
        }

        private void ManageResidualVolumeSubToolForPorts(wfDeckGroup outputGroup, wfDeckGroup SPECartridgeGroup, string aspirateSubToolClassID)
        {
            //If the port selected as a residual volume disposal is the dispense or the dispense/waste port
            //then park the attached subtool back in the rack
            if (outputGroup.IsType(_STR.Cat("SO_PORT", "SIO_PORT"), -1, true))
            {
                if (ActiveInfo_SubToolClassID != "0000")
                {
                    if (aspirateSubToolClassID == "0800" ||
                        aspirateSubToolClassID == "0801" ||
                        aspirateSubToolClassID == "0702")
                    {
                        ParkSubTools(SPECartridgeGroup, ActiveInfo_SubToolClassID);
                    }
                    else
                    {
                        throw new Exception($"Unexpected subtool attached (subtool ID: {ActiveInfo_SubToolClassID}). The expected subtool IDs are: {"0800"}, {"0801"} or {"0702"}");
                    }
                }
            }
            else
            {
                throw new Exception("The port selected to dispense the residual volume is not compatible with the syringe type.");
            }
        }

        private void ParkSubTools(wfDeckGroup SPECartridgeGroup, string aspirateSubToolClassID)
        {
            // With nothing attached, there is nothing to park.
            if (ActiveInfo_SubToolClassID != "0000")
            {                
                if (ActiveInfo_SubToolClassID == "0702")
                {
                    ParkSPEmxAspirationNeedle(ActiveSPEmxAspirationNeedleGroup);
                }
                else if (ActiveInfo_SubToolClassID == "0801" ||
                        ActiveInfo_SubToolClassID == "0800")
                {
                    ReplaceSPEedInRack(SPECartridgeGroup);
                }
                else
                {
                    throw new Exception($"Unexpected subtool attached (subtool ID: {ActiveInfo_SubToolClassID}). The expected subtools ID are: {aspirateSubToolClassID}, {"0801"} or {"0702"}");
                }
            }
        }

        /// <summary>
        /// Verifies if the active tool is a µSPEed syringe
        /// </summary>
        private bool ActiveToolIsSPEed()
        {
            if (ActiveTool.ToolClass.ToolType == ToolData.EnumToolType.SPEED)
                return true;
            return false;
        }

        /// <summary>
        /// Manage aspirate subtools: if it's necesary attach of dispose the current subtool (SPEd, SPEtex Normal or SPEmx Aspiration Needle)
        /// This procedure is called only when the tool is a SPEd
        /// </summary>
        /// <param name="sourceGroup">Group where the tool will aspirate the volume.</param>
        /// <param name="SPECartridgeGroup">Group of the SPE cartridges.</param>
        /// <param name="aspirateSubToolClassID">Aspirate subtool class ID.</param>
        public void ManageAspirateSubTool(wfDeckGroup sourceGroup, wfDeckGroup SPECartridgeGroup, string aspirateSubToolClassID)
        {
            //First verify if the tool attached is a SPEed since it doesn't make sense for any other
            if (!ActiveToolIsSPEed())
            {
                throw new Exception("The current tool type is not compatible with the task.");
            }

            //If the source group type is null (means from TASKLESS to a port)
            if (sourceGroup == null)
            {
                // Taskless with no subtool needed: park whatever is attached.
                if (aspirateSubToolClassID == "0000") //no SPEed subtool is needed for the aspiration
                {
                    ParkSubTools(SPECartridgeGroup, aspirateSubToolClassID);
                    return;
                }
                else //a SPEed subtool is needed
                {
                    ManageAspirateSubToolForTubes(SPECartridgeGroup, aspirateSubToolClassID); //As in tasks the to = null, then it will behave as the from = null 
                }                
            }
            //If the source group is not null (situation when the source deck group is a TUBE or a port (not taskless port)
            else 
            {
                //If the source group is a TUBE
                if (sourceGroup.IsType("TUBE", -1, true))
                {
                    ManageAspirateSubToolForTubes(SPECartridgeGroup, aspirateSubToolClassID);
                }
                //To all the ports : sampling port (spe mx), small volume spe sampling port, spe dispense port, and spe waste port
                else if (sourceGroup.IsType(SMPORT.GetAllPorts(), -1, true))
                {
                    ManageAspirateSubToolForPorts(sourceGroup, SPECartridgeGroup, aspirateSubToolClassID);
                }
                else
                {
                    throw new Exception("The deck group selected to aspirate is not compatible with the syringe type.");
                }
            }
        }

        private void ManageAspirateSubToolForTubes(wfDeckGroup SPECartridgeGroup, string aspirateSubToolClassID)
        {
            //If any SPEed subtool is attached to the syringe
            if (ActiveInfo_SubToolClassID != "0000")
            {
                //And that subtool is different from the one needed, or the current cartridge of the group is still engaged in the rack,
                //then the subtool must be dumped into the rack and then the needed one picked up
                if (ActiveInfo_SubToolClassID != aspirateSubToolClassID ||
                    (SPECartridgeGroup.CurrentObjIndex > -1 && ((wfObj)SPECartridgeGroup.DeckObjects[SPECartridgeGroup.CurrentObjIndex]).SubToolStatus == SubToolStatus.Engaged))
                {
                    ParkSubTools(SPECartridgeGroup, aspirateSubToolClassID);
                }
            }

            //If there's no subtool attached.
            if (ActiveInfo_SubToolClassID == "0000")
            {
                //Pickup the subtool needed
                PickupSubtool(aspirateSubToolClassID, SPECartridgeGroup);
            }
        }

        private void PickupSubtool(string aspirateSubToolClassID, wfDeckGroup SPECartridgeGroup)
        {
            if (aspirateSubToolClassID == "0800" || aspirateSubToolClassID == "0801")
            {
                //Perform pickup of SPEd or SPExmod
                PickUpSPEed(SPECartridgeGroup, true);
            }
            else if (aspirateSubToolClassID == "0702")
            {
                //Perform pickup of SPE mX Aspiration Needle
                PickupAspirationNeedle(ActiveSPEmxAspirationNeedleGroup);
            }
            else
            {
                throw new Exception(string.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtool ID is: {1}", ActiveInfo_SubToolClassID, aspirateSubToolClassID));
            }
        }

        private void ManageAspirateSubToolForPorts(wfDeckGroup sourceGroup, wfDeckGroup SPECartridgeGroup, string aspirateSubToolClassID)
        {
            //If the port selected as a source is the sampling port (for SPEmx) or the dispense/waste port then 
            //the attached subtool is parked in the rack
            if ( sourceGroup.IsType(_STR.Cat("SI_PORT", "SIO_PORT"), -1, true))
            {
                //There's any subtool attached
                if (ActiveInfo_SubToolClassID != "0000")
                {
                    //There's attached the same subtool that we need for this port
                    if (ActiveInfo_SubToolClassID == aspirateSubToolClassID)
                    {
                        ParkSubTools(SPECartridgeGroup, aspirateSubToolClassID);
                    }
                    else if (ActiveInfo_SubToolClassID == "0800" ||
                             ActiveInfo_SubToolClassID == "0801")
                    {
                        ReplaceSPEedInRack(SPECartridgeGroup);
                    }
                    else if (ActiveInfo_SubToolClassID == "0702")
                    {
                        ParkSPEmxAspirationNeedle(ActiveSPEmxAspirationNeedleGroup);
                    }
                    else
                    {
                        throw new Exception(string.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtool ID is: {1}", ActiveInfo_SubToolClassID, aspirateSubToolClassID));
                    }
                }
            }
            else
            {
                throw new Exception("The port selected as a source is not compatible with the syringe type.");
            }
        }

        /// <summary>
        /// Manage dispense subtools: if it's necesary attach of dispose the current subtool (SPEd, SPEtex Normal or SPEmx Aspiration Needle)
        /// This procedure is called only when the tool is a SPEd and a dispense to a tube is performed
        /// </summary>        
        /// <param name="SPECartridgeGroup">Group of the SPE cartridges.</param>
        /// <param name="dispenseSubtoolClassID">Dispense subtool class ID.</param>
        /// <param name="dispenseOption">Dispense option used - IN RACK or TUBE</param>
        public void ManageDispenseSubTool(wfDeckGroup SPECartridgeGroup, string dispenseSubtoolClassID, string dispenseOption)
        {
            // With the needed subtool already attached, it is kept unless the group may advance or
            // an in-rack dispense needs an engaged cartridge. In those two cases it goes back
            // first.
            if (ActiveInfo_SubToolClassID != "0000")
            {
                if (ActiveInfo_SubToolClassID == dispenseSubtoolClassID)
                {                    
                    if (SPECartridgeGroup.AllowSetNextObject)
                    {
                        Instance.ReplaceSPEedInRack(SPECartridgeGroup);
                    }
                    else if (dispenseOption == "IN RACK" && ((wfObj)SPECartridgeGroup.DeckObjects[SPECartridgeGroup.CurrentObjIndex]).SubToolStatus != SubToolStatus.Engaged)
                    {
                        Instance.ReplaceSPEedInRack(SPECartridgeGroup);
                    }
                    else
                    {
                        return; //exit without pickup a subtool
                    }
                }
                else if (ActiveInfo_SubToolClassID == "0702")
                {
                    Instance.ParkSPEmxAspirationNeedle(ActiveSPEmxAspirationNeedleGroup);
                }
                else
                {
                    throw new Exception(string.Format("Unexpected subtool attached (subtool ID: {0}). The expected subtool ID is: {1}", ActiveInfo_SubToolClassID, dispenseSubtoolClassID));
                }
            }
            
            //Removes the SPEed from the rack unless the dispense is performed in the rack
            Instance.PickUpSPEed(SPECartridgeGroup, dispenseOption != "IN RACK"); 
        }

        /// <summary>
        /// Returns the subtool class ID of the SPE mX Aspiration Needle.
        /// </summary>
        /// <param name="classID">Dispense subtool class ID.</param>
        /// <returns></returns>
        private string GetAspNeedleID(string classID)
        {
            return "0702";
        }

        private static void SPEmxAspirationNeedle_Exception()
        {
            CommandBase.StopWorkflow("Aspiration Needle Station is not installed in the system. Contact Tech Support.");
        }

        public daltaRa.Sampler.wfDeckGroup CreateSPEmxAspirationNeedleDeckGroup(daltaRa.Sampler.wfDeckGroup spemxDeckGroup )
        {
            // Builds a single-object group for the needle. Start and end positions are 0, and its
            // length comes from subtool class 0702.
            wfDeckGroup ret_wfDeckGroup = new wfDeckGroup();
            GroupTypeList groupTypeList = new GroupTypeList();
            groupTypeList.GroupTypeIs = EnumGroupIs.SPE_MX_NEEDLE;
            groupTypeList.GroupType = EnumGroupType.SPEED;


            ret_wfDeckGroup.AllowSetNextObject = false;
            ret_wfDeckGroup.StartRack = spemxDeckGroup.StartRack;
            ret_wfDeckGroup.StartPos = 0;
            ret_wfDeckGroup.EndRack = spemxDeckGroup.EndRack;
            ret_wfDeckGroup.EndPos = 0;
            ret_wfDeckGroup.Racks = spemxDeckGroup.Racks;
            ret_wfDeckGroup.GroupStartRack = spemxDeckGroup.GroupStartRack;
            ret_wfDeckGroup.GroupStartPos = 0;
            ret_wfDeckGroup.GroupEndRack = spemxDeckGroup.GroupEndRack;
            ret_wfDeckGroup.GroupEndPos = 0;
            ret_wfDeckGroup.Color = spemxDeckGroup.Color;
            ret_wfDeckGroup.GroupIndex = spemxDeckGroup.GroupIndex;
            ret_wfDeckGroup.TaskGroupName = "SPEmx Aspiration Needle";
            ret_wfDeckGroup.RecordBarCodes = spemxDeckGroup.RecordBarCodes;
            ret_wfDeckGroup.ObjCapped = spemxDeckGroup.ObjCapped;
            ret_wfDeckGroup.EnableVolumeValidaion = spemxDeckGroup.EnableVolumeValidaion;
            ret_wfDeckGroup.Name = spemxDeckGroup.Name;
            ret_wfDeckGroup.CurrentObjIndex = 0;
            ret_wfDeckGroup.CurrentPosIndex = 0;
            ret_wfDeckGroup.IsUsed = spemxDeckGroup.IsUsed;
            ret_wfDeckGroup.TargetCapacityData = spemxDeckGroup.TargetCapacityData;
            ret_wfDeckGroup.GroupObjType = spemxDeckGroup.GroupObjType;
            ret_wfDeckGroup.GroupTypesAre = new List<GroupTypeList>() {
                    groupTypeList
                };

            ret_wfDeckGroup.DeckObjects.Clear();
            ret_wfDeckGroup.DeckObjects.Add(new wfObj());
            ret_wfDeckGroup.DeckObjects[0].SetTubeVolume = 0;
            ret_wfDeckGroup.DeckObjects[0].InTubeVolume = 0;
            ret_wfDeckGroup.DeckObjects[0].ObjLength = SysData.UofW.SubToolClasses.GetSingle("0702").SubToolLength;
            ret_wfDeckGroup.DeckObjects[0].CartridgeTypeId = 0;

            // This can return null if the rack has no first object.
            ret_wfDeckGroup = AdjustSPEmxAspirationNeedleGroup(ret_wfDeckGroup);

            return ret_wfDeckGroup;
        }

        public CompletionCode PickupAspirationNeedle(wfDeckGroup dg, bool removeFromRack = true, bool forceMove = false)
        {
            CompletionCode retval = CompletionCode.GenericFailure;

            // A null group stops the workflow with an installation message.
            if (dg == null) SPEmxAspirationNeedle_Exception();

            if (CommandBase.ProcessMode != EnumProcessMode.PROCEDURES && CommandBase.ProcessMode != EnumProcessMode.FAST_SIM)
            {
                return CompletionCode.OK;
            }

            dg = AdjustSPEmxAspirationNeedleGroup(dg);

            if (this.Goto_ActiveSPEmxAspirationNeedlePos(dg) != 0)
            {
                return CompletionCode.GenericFailure;
            }

            // Must be set before MoveSPEedToolTo so EngageSPEed records the subtool as 0702. It
            // stays set until a successful needle park.
            pickingUpSPEmxAspNeedle = true;

            //Engage the aspiration needle in the rack and remove it from the rack
            if (MoveSPEedToolTo(EnumSPEedToolPosition.SPEedToMidPortHeight, dg))
                retval = 0;
            else
                retval = CompletionCode.GenericFailure;

            return retval;
        }

        #endregion SPEed
    }

}
