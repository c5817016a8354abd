/*
 * Drives the gripper tool on the sampler head. It picks the gripper up from a numbered tool-rack
 * slot and parks it back, opens and closes its jaws through the P axis, and lifts a capped tube
 * out of a deck rack and sets it back down. Every motion goes through
 * MoveCommands.Instance.MultiMove, whose arguments are laid out as target/speed pairs in the order
 * X, Y, Z, F, G, R, P, with an integer after the F, G, R and P pairs; a call that moves only some
 * axes fills every other pair with -1000. PickupCommand and ParkCommand turn deck calibration off
 * while they run, turn it back on in their finally blocks, and update the ActiveTool,
 * park-position and deck-position state that the rest of the command layer reads. PickUpTube
 * stores its grip height in a static field, and ParkTube later descends to that height, so a tube
 * has to be picked up before it is parked. The synchronized Instance property hands out one shared
 * object of the class.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;
using static daltaRa.Common.AppGlobals;

using daltaRa.BusinessLayer.WorkflowReports;

using daltaRa.Common;

using daltaRa.Sampler;
using static daltaRa.Sampler.daltaRaSampler;
using daltaRa.Database;
using daltaRa.Data;

using TelroLix.Core;


namespace daltaRa.Commands
{
    /// <summary>
    /// Most of the state these methods read and write comes from CommandBase or the static imports
    /// rather than from this class: TaskTool, ActiveTool, the m_Tool_ and m_Foot_ positions,
    /// TheSampler and the Speed values. The class's own state is limited to its two static fields.
    /// </summary>
    public class TM_Gripper_Tool: CommandBase, IDisposable
    {

        //****************************************************************
        //This class performs the actual Commands related to the
        //Gripper Tool on the instrument.
        //****************************************************************
        // singleton pattern - but dispose means you can still get a new instance
        private static TM_Gripper_Tool m_instance = null;
        /// <summary>
        /// Z target at which PickUpTube closes the jaws on a cap; ParkTube descends back to this
        /// height before it releases. Because the field is static, every instance shares it and it
        /// survives Dispose and the creation of a new instance. It stays 0.0 until the first
        /// PickUpTube call in the process computes it.
        /// </summary>
        private static float tubePickupZPos = 0.0F;

        /// <summary>
        /// The constructor is public, so a caller can create an object outside Instance. Such an
        /// object is not the one held in m_instance, and creating it does not write
        /// AppGlobals.MyActiveCommand.
        /// </summary>
        public TM_Gripper_Tool()
        {

        }

        /// <summary>
        /// Creates the shared object on the first get. Every get, not only the first, writes this
        /// class's name into AppGlobals.MyActiveCommand. Reading Instance therefore also marks this
        /// class as the active command, and PickupCommand does exactly that when it asks for foot
        /// positions.
        /// </summary>
        public static TM_Gripper_Tool Instance
        {
            // MethodImplOptions.Synchronized on a static accessor locks on the type object. Two
            // threads therefore cannot both see null and each build an instance, and the getter
            // and setter share the same lock.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                if ((m_instance) == null)
                {
                    m_instance = new TM_Gripper_Tool();
                }
                // Set the command class instance as the active command class instance
                AppGlobals.MyActiveCommand = "TM_Gripper_Tool";
                return m_instance;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                // The assigned value is never stored. Any assignment, null or not, disposes the
                // current object and clears the field, and the next get builds a fresh object.
                // Assigning while nothing is held does nothing.
                if (m_instance != null)
                {
                    // First of all make sure that the existing object is disposed
                    m_instance.Dispose();
                    // Clearing the field after Dispose is what makes the getter's null check
                    // create a new object instead of handing back the disposed one.
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Picks the gripper TaskTool up from rack slot toolPosition. The return value is always
        /// Succeed; failures are reported only by throwing. Order of steps: Y to 0 if negative, Z
        /// to the pre-pickup height, X/Y/foot alignment over the slot, Y into the slot with P
        /// pre-engaged, coupling open, Z down, coupling closed, Z extract, plunger action, then a
        /// sensor check that selects either the success path or the operator-prompted recovery
        /// path. TaskTool must be set by the caller; toolPosition only selects the slot X.
        /// </summary>
        public CompletionCode PickupCommand(int toolPosition)
        {
            // Entry point of the command class instance. Pickup the Gripper from the tool rack slot specified
            CanPauseHere();
            // Nothing below reassigns this value, so both return points give Succeed.
            CompletionCode MyCompletionCode = CompletionCode.Succeed; //Success

            //Simulation script
            if (ProcessMode == EnumProcessMode.SIMULATION)
            {
                // In simulation the tool becomes active with zero volume and the method returns
                // before the try block. Calibration is not switched off, no motion is sent, and
                // neither the finally block nor OnExecuted runs.
                ActiveTool = TaskTool;
                ActiveTool.ToolVolume = 0.0F;
                return MyCompletionCode;
            }

            // Marks the tool with this serial number as "Engaging" on the graphic front end. The
            // success path later switches it to "Using"; the failure path sends no further
            // EngageTool update before it throws.
            Graphic(EnumGraphicCommandID.EngageTool, TaskTool.SerialNo, "Engaging");

            // --------------------------------------------------------
            // Mandatory. Because all moves are defined in the base deck coordinates
            Calibration.Instance.ApplyCalibration = false;
            // Runs after ApplyCalibration is set to false and before the first m_Tool_ or m_Foot_
            // position is read, so whatever it prepares is prepared with calibration off.
            InitCalibratedPositions();
            // Registers the ECFGenie_TOOL_PICKUPING mode with the pause mechanism before the first
            // motion. The CanPauseHere calls at the top of the method, after the tool record is
            // saved and in the finally block are the other pause points.
            CanPauseAfterThis(Status.Sys_Mode.ECFGenie_TOOL_PICKUPING);

            // Pickup the tool from the Tool Rack
            try
            {
                // Initialise
                Graphic(EnumGraphicCommandID.InitPots);
                // The status text reports TaskTool.ParkPosition, while the slot the head actually
                // approaches is computed from the toolPosition argument.
                GraphicStatus(string.Format("Engaging the {0} (gripper) from tool rack position {1}",
                                            TaskTool.Name_SafeGet(), TaskTool.ParkPosition));

                //let's move forward from the park first if needed
                if (TheSampler.mm_Y < 0)
                {
                    // Y is brought to 0 at Speed.Y only when the sampler reports a negative Y. The
                    // Z move and the X/foot move that follow are then made from Y 0 or greater.
                    MoveCommands.Instance.MultiMove(
                        -1000.0F, -1000.0F, 0.0F,
                        Speed.Y,
                        -1000.0F, -1000.0F,
                        -1000.0F, -1000.0F,
                        -1,
                        -1000.0F, -1000.0F,
                        -1,
                        -1000.0F, -1000.0F, //Foot and tube pick up risk of conanimation with other hindrances
                        -1,
                        -1000.0F, -1000.0F,
                        -1,
                        -1000.0F, 0.0F,
                        -1000.0F, 0.0F,
                        "All", FootMoveMode.ConstrainedHoriz);
                }

                //MOVE the TOOL AXIS to pickup Z
                MoveCommands.Instance.MultiMove(
                    -1000.0F, -1000.0F,
                    -1000.0F,
                    -1000.0F,
                    m_Tool_PrePickup_Z, Speed.Z,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, 0.0F,
                    -1000.0F, 0.0F,
                    "All", FootMoveMode.ConstrainedHoriz);

                // Move into position to engage the tool
                float my_X = m_Tool_First_X + (toolPosition * m_Tool_Spacing_X);

                // Fetches the Aligned positions for TaskTool rather than for ActiveTool, which is
                // not yet this tool. Only fPos and gPos from the result are used; the R target in
                // the next move is m_Foot_Disengaged_R, not the returned rPos. Because the call
                // goes through Instance, it also re-marks this class as the active command.
                ToolData.FootPositions fp = Instance.GetFootPositions(EnumFootPosition.Aligned, -1, TaskTool);
                // One combined move puts X over the slot, Y at 0 and the F and G axes at the
                // aligned foot positions, and sets R to m_Foot_Disengaged_R. Slot X is
                // m_Tool_First_X + toolPosition × m_Tool_Spacing_X: slot 0 sits at m_Tool_First_X,
                // and slot 3 sits three spacings further along. Any int is accepted here, and the
                // result is simply scaled by the spacing.
                MoveCommands.Instance.MultiMove(
                    my_X,
                    Speed.X,

                    0.0F,
                    Speed.Y,

                    -1000.0F,
                    -1000.0F,

                    fp.fPos,
                    Speed.F,

                    -1,
                    fp.gPos,
                    Speed.G,

                    -1,
                    m_Foot_Disengaged_R,
                    Speed.R,

                    -1, 
                    -1000.0F,
                    -1000.0F,

                    -1,
                    -1000.0F, 0.0F,
                    -1000.0F, 0.0F,
                    "All", FootMoveMode.ConstrainedHoriz);

                // MOVE the TOOL AXIS to pickup position
                MoveCommands.Instance.MultiMove(
                    -1000.0F, -1000.0F,
                    m_Tool_Pickup_Y,
                    200.0F,
                    -1000.0F,
                    -1000.0F,
                    -1000.0F,
                    -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    m_Plunger_PreEngage_P, Speed.P,
                    -1,
                    -1000.0F, 0.0F,
                    -1000.0F, 0.0F,
                    "All", FootMoveMode.ConstrainedHoriz);

                // Change the engagement status flag to engaging
                ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Engaging);

                // Just before this, Y moves to m_Tool_Pickup_Y at the fixed speed 200 together
                // with P moving to m_Plunger_PreEngage_P, and the state is set to Engaging. The
                // coupling opens only after those moves. The next move takes Z to m_Tool_Pickup_Z
                // + 1.5 with no Z speed given and the coupling still open.
                ToolCommands.Instance.OpenCoupling(TaskTool);

                // Move down to TOOL pickup Z
                MoveCommands.Instance.MultiMove(
                    -1000.0F, -1000.0F,
                    -1000.0F,
                    -1000.0F,
                    m_Tool_Pickup_Z + 1.5F, 
                    -1000.0F,
                    -1000.0F,
                    -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, -1000.0F,
                    -1,
                    -1000.0F, 0.0F,
                    -1000.0F, 0.0F,
                    "All", FootMoveMode.ConstrainedHoriz);

                // Engaged is recorded once the descent finishes and before the coupling closes,
                // and again after a passing sensor check. If the check fails, the state stays
                // Engaged unless the operator answers OK, in which case the recovery path
                // overwrites it with Disengaged.
                ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Engaged);

                // The coupling closes with the head at the pickup height. Only afterwards is Z
                // lifted to m_Tool_Extract_Z and PlungerAction(TaskTool, 15, 10, 1) run, and only
                // then is the pickup verified.
                ToolCommands.Instance.CloseCoupling(TaskTool);

                // Send Tool Information to Graphic
                Graphic(EnumGraphicCommandID.ToolCode, string.Format("{0},{1},{2}", toolPosition, TaskTool.SerialNo, TaskTool.PlungerHome));

                // Big Sample Tool has to go up so the Conical has room to extract
                MoveCommands.Instance.MultiMove(
                -1000.0F, -1000.0F,
                -1000.0F,
                -1000.0F,
                m_Tool_Extract_Z,
                -1000.0F,
                -1000.0F,
                -1000.0F,
                -1,
                -1000.0F, -1000.0F,
                -1,
                -1000.0F, -1000.0F,
                -1,
                -1000.0F, -1000.0F,
                -1,
                -1000.0F, 0.0F,
                -1000.0F, 0.0F,
                "All", FootMoveMode.ConstrainedHoriz);

                // Run the 'pickup' coupler action
                ToolCommands.Instance.PlungerAction(TaskTool, 15.0F, 10, 1);

                int TagId = 0;
                // Only the boolean result of CheckTool_Pickup decides between the success branch
                // and the failure branch below.
                if (TheSampler.CheckTool_Pickup(ref TagId))
                {
                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Engaged);
                    // The graphic state moves from "Engaging" to "Using" only once the check has
                    // passed.
                    Graphic(EnumGraphicCommandID.EngageTool, TaskTool.SerialNo, "Using");

                    // ActiveTool becomes TaskTool only after the check passes. PlungerHome, the
                    // foot move and the usage bookkeeping below all act on the tool as ActiveTool.
                    ActiveTool = TaskTool;
                    // Move the tool head home
                    ToolCommands.Instance.PlungerHome(TaskTool);

                    // Move 'Z' clear
                    MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                    0.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, 0.0F,
                                                    -1000.0F, 0.0F,
                                                    "All", FootMoveMode.ConstrainedHoriz);

                    // Sent after the clearing move, before the foot is moved to its safe aligned
                    // position.
                    Graphic(EnumGraphicCommandID.in_z);

                    // Move the foot to a safe R Position.
                    ToolCommands.Instance.MoveFootToSafety(EnumFootPosition.Aligned);

                    // -12 is the deck-position value for a tool held on the XYZ head. The recovery
                    // path assigns the same value, and ParkCommand assigns -100 when the head is
                    // left empty.
                    ActiveTool_DeckPos = -12; // The tool is engaged to the XYZ Head 

                    daltaRaDateTime now = new daltaRaDateTime();
                    // Stores the current time as UTC ticks. The standard date string is parsed
                    // back into a DateTime whose Kind is local or unspecified, and ToUniversalTime
                    // converts it as local time. The stored ticks therefore carry only the
                    // precision that the string format keeps.
                    ActiveTool.LastUsed = DateTime.Parse(now.GetStandardDateString(false)).ToUniversalTime().Ticks;
                    // The cycle increment and the new LastUsed value are both written to
                    // ActiveTool (which is TaskTool here) and persisted together by SaveChanges on
                    // SysData.UofW.
                    ActiveTool.ExchangeCyclesIncrement();
                    ActiveTool.SaveChanges(SysData.UofW);
                    // Pause point placed after the tool record is saved and before the workflow
                    // event is added.
                    CanPauseHere();

                    //Workflow report
                    string description = "ToolName: " + ActiveTool.Name + ", ToolSerialNumber: " + ActiveTool.SerialNo;
                    // The PickupTool event records the tool's name and serial number, with an
                    // empty third argument.
                    AddWFReportEvent(TaskProcedureAction.PickupTool, description, "");
                    // Success!
                }
                else
                {
                    // Written to the debug log before ActiveTool is cleared, using TaskTool's name
                    // and the slot that was tried.
                    SysDebug.WriteDebug(string.Format("Failed to correctly engage the {0} at tool position {1}",
                        TaskTool.Name, toolPosition));

                    // Failed!
                    ActiveTool = null;

                    // The trailing "Cancel|OK" sits in the same string as the prompt, directly
                    // after "remove tool,". The whole string goes to the router as one
                    // MessageBoxTransition command.
                    string Message = string.Format("Failed to correctly engage the {0} at tool position {1}{2}"
                                                   + "Press OK to remove tool,Cancel|OK",
                                                    TaskTool.Name_SafeGet(), toolPosition, System.Environment.NewLine);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxTransition, Message);

                    // The operator's reply is read from Msg.dialogReply after the message command
                    // fires. Only OK runs the recovery moves; any other reply goes straight to
                    // SetUnInit and the StoppedException, leaving ActiveTool null and the
                    // engagement state at Engaged.
                    if(Msg.dialogReply == DialogResult.OK)
                    {
                        // Rotate foot out of way
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F, -1000.0F,
                                                        90.0F,
                                                        Speed.F,
                                                        -1,
                                                        90.0F,
                                                        Speed.G,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, 0.0F,
                                                        -1000.0F, 0.0F,
                                                        "All", FootMoveMode.ConstrainedHoriz);

                        // The recovery first swings F and G to 90 at their normal speeds, then
                        // moves R alone to 65. No coupling or Z change is made until both moves
                        // are done.
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                        -1000.0F,
                                                         -1000.0F,
                                                         -1000.0F, -1000.0F,
                                                         -1000.0F,
                                                         -1000.0F,
                                                         -1,
                                                         -1000.0F, -1000.0F,
                                                         -1,
                                                         65.00F,
                                                         Speed.R,
                                                         -1,
                                                         -1000.0F, -1000.0F,
                                                         -1,
                                                         -1000.0F, 0.0F,
                                                         -1000.0F, 0.0F,
                                                         "All", FootMoveMode.ConstrainedHoriz);

                        //force a slow release of the coupling
                        daltaRaSampler.Instance.OpenCoupling(true); // We have to so that it moves

                        // Move to the correct Z axis position
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        m_Tool_Park_Z, Speed.Z,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, 0.0F,
                                                        -1000.0F, 0.0F,
                                                        "All", FootMoveMode.ConstrainedHoriz);

                        // Set the pots to the correct values and level
                        ToolCommands.Instance.ToolAction(TaskTool);

                        // Recovery order: the sampler opens the coupling with the slow-release
                        // flag, Z goes to m_Tool_Park_Z, ToolAction runs, and the coupling closes
                        // here. Only then does Z return to 0, followed by Y to 0.
                        ToolCommands.Instance.CloseCoupling(TaskTool);

                        // Move to 'Z' clear now tool is removed from deck
                        MoveCommands.Instance.MultiMove(
                                                        -1000.0F, -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        0.0F, Speed.Z,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, 0.0F,
                                                        -1000.0F, 0.0F,
                                                        "All", FootMoveMode.ConstrainedHoriz);

                        // Move to 'Y' home and foot pots
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                        0.0F,
                                                        Speed.Y,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, 0.0F,
                                                        -1000.0F, 0.0F,
                                                        "All", FootMoveMode.ConstrainedHoriz);

                        // Once the recovery moves finish, the state becomes Disengaged. The park
                        // position is then set to the slot that was tried, and the active-tool
                        // fields are filled in again below.
                        ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Disengaged);


                        // Reset the active tool position
                        ActiveTool_ParkPos = toolPosition;

                        // Set the gripper as engaged
                        ActiveTool = TaskTool;
                        ActiveTool_DeckPos = -12; // The tool is engaged to the XYZ Head 
                        // Both insert lengths are set to 0 whenever this method or ParkCommand
                        // changes the active tool, so values from any earlier tool are not kept.
                        ActiveInfo_PiercerInsertLength = 0 ;
                        ActiveInfo_NeedleInsertLength = 0 ;

                        // We don't know what the tool does when it can't be removed, so lock the system
                        LockCommands.Instance.LockSystem();
                    }
                    // Runs on every failed check, whether or not the operator chose OK, and marks
                    // the sampler uninitialised before the StoppedException is thrown.
                    daltaRaSampler.Instance.SetUnInit();
                    // So the operator is aware that the tool just lost it's position completely
                    throw new StoppedException(string.Format("STOPPED Failed to correctly engage the tool: {0}",
                        TaskTool.Name_SafeGet()));
                }
            }
            catch (StoppedException ex)
            {
                // This catch is listed before the general one so that a StoppedException keeps its
                // type instead of being wrapped as a CommandException. The rethrow builds a new
                // StoppedException from the message alone, so the original stack trace is not
                // passed on.
                throw new StoppedException(ex.Message);
            }
            catch (Exception ex)
            {
                // So the operator is aware that the tool just lost it's position completely
                throw new CommandException("LH Tool Pickup Command -" + ex.Message, ex);
            }
            finally
            {
                // The finally block runs on success and on both catch paths once the try block has
                // been entered. It adds a last pause point, switches calibration back on and calls
                // OnExecuted.
                CanPauseHere();
                Calibration.Instance.ApplyCalibration = true;
                OnExecuted();
            }
            return MyCompletionCode;
        }

        /// <summary>
        /// Parks the active tool into rack slot toolPosition. Unlike PickupCommand, it has no
        /// simulation branch, acts on ActiveTool for the coupling and tool actions, and runs its
        /// failure recovery without waiting for a dialog reply. Success returns Succeed. Every
        /// failure, including the deliberate park-failed exception, leaves as a plain Exception
        /// whose message is built by ExceptionHandler.AddException.
        /// </summary>
        public CompletionCode ParkCommand(int toolPosition)
        {
            // Entry point of the command class instance. Park the Gripper into the tool rack slot specified
            CompletionCode MyCompletionCode = CompletionCode.Succeed; //Success
            // Sent before the try block and keyed on TaskTool's serial number, while the later
            // steps act on ActiveTool.
            Graphic(EnumGraphicCommandID.EngageTool, TaskTool.SerialNo, "Parking");
            // --------------------------------------------------------
            // Mandatory. Because all moves are defined in the base deck coordinates
            Calibration.Instance.ApplyCalibration = false;
            // ---------------------------------------------------------            

            // Park the Gripper
            try
            {
                // ApplyCalibration is already false when the try block starts, so the finally
                // block restores it on every exit from this point on.
                CanPauseHere();
                // ActiveTool.ParkPosition is read here, so a tool must be active. With none
                // active, the resulting exception surfaces through the catch below.
                GraphicStatus(string.Format("Parking the {0} (gripper) at tool rack position {1}",
                                            ActiveTool.Name_SafeGet(), ActiveTool.ParkPosition));


                // MoveToolTo(ToolPark) runs first. The explicit move that follows then places X
                // over the slot, using the same First_X + toolPosition × Spacing_X formula as
                // pickup, with Y and Z both at 0.
                ToolCommands.Instance.MoveToolTo(EnumToolPosition.ToolPark);

                // Move to 'X' of gripper tool rack slot ready to schmooz the gripper into the slot
                float my_X = m_Tool_First_X + (toolPosition * m_Tool_Spacing_X);
                MoveCommands.Instance.MultiMove(my_X,
                                                                   Speed.X,
                                                                   0.0F,
                                                                   Speed.Y,
                                                                   0.0F,
                                                                   Speed.Z,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, 0.0F,
                                                                   -1000.0F, 0.0F,
                                                                   "All", FootMoveMode.ConstrainedHoriz);

                CanPauseHere();
                // Same pause mode as pickup, registered after the move over the slot and before
                // the foot and rack moves.
                CanPauseAfterThis(Status.Sys_Mode.ECFGenie_TOOL_PICKUPING);

                Graphic(EnumGraphicCommandID.InitPots);

                // move foot out of way
                if (Compare.IsLessThan(TheSampler.mm_R, m_Foot_Disengaged_R))
                {
                    // R is raised to m_Foot_Disengaged_R only when Compare.IsLessThan reports it
                    // is currently below that value; an R already at or past it is left alone. The
                    // next call moves P to 70 at speed 10 with 30 in the integer slot after P.
                    MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                     -1000.0F, -1000.0F,
                                                     -1000.0F, -1000.0F,
                                                     -1,
                                                     -1000.0F, -1000.0F,
                                                     -1,
                                                    m_Foot_Disengaged_R, Speed.R,
                                                     -1,
                                                     -1000.0F, -1000.0F,
                                                     -1,
                                                     -1000.0F, 0.0F,
                                                     -1000.0F, 0.0F,
                                                     "All", FootMoveMode.ConstrainedHoriz);
                }

                //move X pot away at half power
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                                   -1000.0F,
                                                                   -1000.0F,
                                                                   -1000.0F, -1000.0F,
                                                                   -1000.0F,
                                                                   -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   70.0F, 10.0F,
                                                                   30,
                                                                   -1000.0F, 0.0F,
                                                                   -1000.0F, 0.0F,
                                                                   "All", FootMoveMode.ConstrainedHoriz);

                // Move the TOOL forward into it's rack
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                                   m_Tool_Park_Y,
                                                                   Speed.Z,
                                                                   m_Tool_Park_Z, Speed.Z,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, -1000.0F,
                                                                   -1,
                                                                   -1000.0F, 0.0F,
                                                                   -1000.0F, 0.0F,
                                                                   "All", FootMoveMode.ConstrainedHoriz);

                // The coupling opens only after Y and Z have moved to m_Tool_Park_Y and
                // m_Tool_Park_Z. SetPots gets 30 before ToolAction and 20 after it, and the
                // coupling closes last, so ToolAction runs with the coupling open.
                ToolCommands.Instance.OpenCoupling(ActiveTool);
                MoveCommands.Instance.SetPots(-1, -1, -1, 30, true);

                // Disengage
                ToolCommands.Instance.ToolAction(ActiveTool);

                MoveCommands.Instance.SetPots(-1, -1, -1, 20, true); //so that we don't mix tools
                ToolCommands.Instance.CloseCoupling(ActiveTool);
                
                

                // Is gripper park done
                if (TheSampler.CheckTool_Park() || Mode.CrashRecovery)
                {

                    // Reached when the park check passes or when Mode.CrashRecovery is set.
                    // CheckTool_Park is evaluated first, so it still runs in crash recovery even
                    // though its result does not change the outcome there.
                    ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Disengaged);
                    // Move the tool head home
                    ToolCommands.Instance.PlungerHome(ActiveTool);
                    GraphicStatus("Gripper Park completed");
                    // ParkTool is sent with the slot number only; the EngageTool "NoTool" update
                    // follows after Z has risen to m_Tool_PrePickup_Z.
                    Graphic(EnumGraphicCommandID.ParkTool, string.Format("{0}", toolPosition));

                    // Move to above start position (the important one!!!)....
                    MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    m_Tool_PrePickup_Z, Speed.Z,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, 0.0F,
                                                    -1000.0F, 0.0F,
                                                    "All", FootMoveMode.ConstrainedHoriz);

                    // Send Information to Graphic
                    Graphic(EnumGraphicCommandID.EngageTool, "NoTool", "");

                    // Report the parked Tool
                    string description = "ToolName: " + ActiveTool.Name + ", ToolSerialNumber: " + ActiveTool.SerialNo;

                    // Reset the active tool position
                    ActiveTool_ParkPos = -1;

                    // Set the gripper park position as empty
                    ActiveTool = null;
                    // The report description was built from ActiveTool before it was cleared,
                    // because the event is only added at the end of this branch. -100 marks an
                    // empty head, against -12 for a held tool.
                    ActiveTool_DeckPos = -100;
                    ActiveInfo_PiercerInsertLength = 0;
                    ActiveInfo_NeedleInsertLength = 0;

                    // Move to the 'Y' home
                    MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                    0.0F,
                                                    Speed.Y,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, -1000.0F,
                                                    -1,
                                                    -1000.0F, 0.0F,
                                                    -1000.0F, 0.0F,
                                                    "All", FootMoveMode.ConstrainedHoriz);

                    // Once parked we need to move up so we don't damage removal
                    // Move to 'Z' clear
                    if (Mode.CrashRecovery == true)
                    {
                        // Only in crash recovery does Z move to 20 after Y has homed; a normal
                        // park leaves Z at m_Tool_PrePickup_Z from the earlier move.
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        20.0F,
                                                        Speed.Z,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, 0.0F,
                                                        -1000.0F, 0.0F,
                                                        "All", FootMoveMode.ConstrainedHoriz);
                    }
                    // Last pause point on the success path, just before the ParkTool workflow
                    // event is added.
                    CanPauseHere();
                    AddWFReportEvent(TaskProcedureAction.ParkTool, description, "");
                    // Success!!!

                }
                else
                {
                    // Failed!
                    SysDebug.WriteDebug(string.Format("Failed to correctly disengage the tool: {0} at tool position {1}",
                        TaskTool.Name, toolPosition));
                    // The failure prompt names the slot and the active tool. The moves below
                    // always follow, whatever the operator answers.
                    string ToolName = string.Format("Failed to correctly park the tool: {0} at tool position {1}{2}Press OK to retry removing the tool.",
                                                    ActiveTool.Name_SafeGet(), toolPosition, System.Environment.NewLine);
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.MessageBoxTransition, ToolName);

                        // As in pickup recovery, F and G go to 90 first, then R goes to 65 in its
                        // own move.
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                        -1000.0F,
                                                         -1000.0F,
                                                         -1000.0F, -1000.0F,
                                                          90.0F,
                                                          Speed.F,
                                                          -1,
                                                         90.0F,
                                                         Speed.G,
                                                         -1,
                                                         -1000.0F, -1000.0F,
                                                         -1,
                                                         -1000.0F, -1000.0F,
                                                         -1,
                                                         -1000.0F, 0.0F,
                                                         -1000.0F, 0.0F,
                                                     "All", FootMoveMode.ConstrainedHoriz);

                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                          -1000.0F,
                                                            -1000.0F,
                                                          -1000.0F, -1000.0F,
                                                          -1000.0F,
                                                          -1000.0F,
                                                          -1,
                                                          -1000.0F, -1000.0F,
                                                          -1,
                                                        65.0F,
                                                        Speed.R,
                                                          -1,
                                                         -1000.0F, -1000.0F,
                                                         -1,
                                                         -1000.0F, 0.0F,
                                                         -1000.0F, 0.0F,
                                                        "All", FootMoveMode.ConstrainedHoriz);

                        // Move to the correct Z axis position
                        ToolCommands.Instance.ToolAction(ActiveTool);
                        // In this recovery, ToolAction runs once before the slow coupling open and
                        // again after Z reaches m_Tool_Park_Z. The coupling closes after the
                        // second ToolAction, and then Z and Y return to 0.
                        daltaRaSampler.Instance.OpenCoupling(true); //force slow release if needed 
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                                           -1000.0F,
                                                                           -1000.0F,
                                                                           m_Tool_Park_Z, Speed.Z,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, 0.0F,
                                                                           -1000.0F, 0.0F,
                                                                           "All", FootMoveMode.ConstrainedHoriz);

                        // Set the pots to the correct values and level
                        ToolCommands.Instance.ToolAction(ActiveTool);

                        ToolCommands.Instance.CloseCoupling(ActiveTool);
    

                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                                           -1000.0F,
                                                                           -1000.0F,
                                                                           0.0F, Speed.Z,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, -1000.0F,
                                                                           -1,
                                                                           -1000.0F, 0.0F,
                                                                           -1000.0F, 0.0F,
                                                                           "All", FootMoveMode.ConstrainedHoriz);

                        // Move to 'Y' home and foot pots
                        MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                        0.0F,
                                                        Speed.Y,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, -1000.0F,
                                                        -1,
                                                        -1000.0F, 0.0F,
                                                        -1000.0F, 0.0F,
                                                        "All", FootMoveMode.ConstrainedHoriz);


                        // Reset tool engaged flag
                        ToolManager.SetToolEngagedState(SysSettings.TOOL_ENGAGEMENT_STATE.Engaged);

                        // Reset the active tool position
                        ActiveTool_ParkPos = -1;

                        // Set the active tool as empty
                        ActiveTool = null;
                        // After the recovery moves, the engagement state is set to Engaged, the
                        // park position becomes -1, ActiveTool is cleared with deck position -100,
                        // and both insert lengths are set to 0.
                        ActiveTool_DeckPos = -100;
                        ActiveInfo_PiercerInsertLength = 0;
                        ActiveInfo_NeedleInsertLength = 0;

                        CanPauseHere();
                        // The sampler is marked uninitialised before the status text is sent and
                        // the exception is thrown.
                        daltaRaSampler.Instance.SetUnInit();
                        GraphicStatus(string.Format("Failed to correctly disengage the Gripper: {0}",
                                                    ActiveTool.Name_SafeGet()));
                    // The catch below catches this exception like any other, so callers receive
                    // the wrapped message rather than this text alone.
                    throw new Exception("[SAMPLER:]Gripper Park Failed");
                }
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Gripper Park command failed - " + ex.Message);
                // ExceptionHandler.AddException merges the inner message with the command tag.
                // Only the resulting string becomes the new Exception's message; no inner
                // exception is attached.
                throw new Exception(ExceptionHandler.AddException((ex.Message), ("[COMMAND:]Gripper Park Command failed")));
            }
            finally
            {
                // Restores calibration and calls OnExecuted on success and on failure alike.
                Calibration.Instance.ApplyCalibration = true;
                OnExecuted();
            }
            return MyCompletionCode;
        }

        /// <summary>
        /// Looks up the rack at dg.CurrentObjIndex and passes its DefaultCapDiameter as the cap
        /// outside diameter and its ObjHeight as the tube height to the full overload.
        /// </summary>
        public CompletionCode PickUpTube(wfDeckGroup dg)
        {
            DbRack dbRack = TubeCommands.Instance.Get_DB_Rack(dg, dg.CurrentObjIndex);
            float tubeTipToRack = dbRack.ObjHeight;
            float capODInMM = dbRack.RackClass.DefaultCapDiameter;
            return PickUpTube(dg, capODInMM, tubeTipToRack);
        }
        /// <summary>
        /// Takes a capped tube at the group's current position. It clears the foot and needle,
        /// opens the jaws to capOD + 4 mm (at most 32), lowers to an approach height, and creeps
        /// down by 5 plus the cap purchase at speed 5 before closing. All heights are measured from
        /// ActiveBottomOfTool(). Returns Succeed, or throws an Exception built by
        /// ExceptionHandler.AddException.
        /// </summary>
        public CompletionCode PickUpTube(wfDeckGroup dg, float capOD, float tubeHeight)
        {
            try
            {
                // R is raised to 45 first only if it is below 45. The next call then sends F to
                // 13, G to 1 and R to 180 together, whatever R was before.
                if (TheSampler.mm_R < 45.0f)
                {   // Move the needle out of the way 
                    MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                -1000.0F,
                                                -1000.0F,
                                                -1000.0F, -1000.0F,
                                                -1000.0F,
                                                -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                45.0F, Speed.R,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, 0.0F,
                                                -1000.0F, 0.0F,
                                                "All", FootMoveMode.ConstrainedHoriz);
                }

                // Move the needle out of the way so not to conanimation with the capper
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                -1000.0F,
                                                -1000.0F,
                                                -1000.0F, -1000.0F,
                                                13.0F, Speed.F,
                                                -1,
                                                1.0F, Speed.G, //fully compress the Piercer
                                                -1,
                                                180.0F, Speed.R, //truns out 180 is the best Rposition for hitting the cap with the FOOT
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, 0.0F,
                                                -1000.0F, 0.0F,
                                                "All", FootMoveMode.ConstrainedHoriz);

                // Example: a 13 mm cap gives 17 mm; a 30 mm cap gives 34, clamped to 32.
                // OpenGripper sends no move for openings of 7.93 mm or less, which with this +4
                // margin means caps of 3.93 mm or smaller.
                float mm_Open=capOD + 4.0F;
                if(mm_Open>32.0F)
                {
                    mm_Open = 32.0F;
                }
                OpenGripper(mm_Open);

                //Find the tube to know the LH position
                TubePos tp = new TubePos();
                // Approach height = BasePos − tubeHeight − ActiveBottomOfTool() + Feet_Thickness −
                // 5. With BasePos 200, tube 75, tool bottom 60 and feet 3, this is 63. The
                // Feet_Thickness setting is read by name on every call.
                float zPosToGetTubeThroughTheRack = DeckInfo.BasePos - tubeHeight - CommandBase.ActiveBottomOfTool()+ SysData.UofW.Settings.GetSingle("Feet_Thickness").SingleValue - 5.0f;
                DbRack dbRack = TubeCommands.Instance.Get_DB_Rack(dg, dg.CurrentObjIndex);

                // The tube position comes from the group's current index, the same index used for
                // the rack lookup.
                tp = TubeCommands.Instance.GetTubePos(dg, dg.CurrentObjIndex);
                // Cal_X of the tube's X is compared with the sampler's current X. Only if they
                // differ does the move include X at Speed.X; otherwise only Z is sent. In both
                // cases MultiMove receives tp.Xpos itself, and Cal_X is used only for the
                // comparison.
                if(Compare.IsNotSame(Calibration.Instance.Cal_X(tp.Xpos, 1, false), daltaRaSampler.Instance.mm_X))
                {
                MoveCommands.Instance.MultiMove(tp.Xpos, Speed.X, -1000.0F, -1000.0F, zPosToGetTubeThroughTheRack , Speed.Z,
                                            -1000.0F, -1000.0F,
                                            -1,
                                            -1000.0F, -1000.0F,
                                            -1,
                                            -1000.0F, -1000.0F,
                                            -1,
                                            -1000.0F, -1000.0F,
                                            -1,
                                            -1000.0F, 0.0F,
                                            -1000.0F, 0.0F,
                                            "All", FootMoveMode.ConstrainedHoriz);
                }
                else
                {
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F, 
                                                -1000.0F, -1000.0F, 
                                                zPosToGetTubeThroughTheRack, Speed.Z,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, 0.0F,
                                                -1000.0F, 0.0F,
                                                "All", FootMoveMode.ConstrainedHoriz);
                }

                //Move in the Grip space
                tubePickupZPos = zPosToGetTubeThroughTheRack + 5.0f + GetCapPurchase(capOD);

                // Continuing the example with a 13 mm cap: the purchase is 10, so tubePickupZPos =
                // 63 + 5 + 10 = 78, reached at the slow speed 5 before the jaws close. The value
                // stays in the static field for ParkTube to use.
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                -1000.0F, -1000.0F,
                                                tubePickupZPos, 5.0f,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, 0.0F,
                                                -1000.0F, 0.0F,
                                                "All", FootMoveMode.ConstrainedHoriz);
                // Closes to the fixed lever value of CloseGripper() whatever the cap size; the
                // open width affects only the approach.
                CloseGripper();

                return CompletionCode.Succeed;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Pick Up Tube Command failed - " + ex.Message);
                // Same wrapping as the other commands: a new Exception carrying the combined
                // message and no inner exception.
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]Pick Up Tube Command failed"));
            }
        }
        /// <summary>
        /// Extra Z travel beyond approach + 5 before the jaws close: 7 for caps under 12 mm, and 10
        /// for 12 mm and above, so a cap of exactly 12 gets 10.
        /// </summary>
        public float GetCapPurchase(float capOD)
        {
            // len of cap and the space for physically closing the gripper
            if (capOD < 12.0f)
                return 7.0f;
            else
                return 10.0f;
        }

        public CompletionCode ParkTube(wfDeckGroup dg)
        {
            // Parks at the group's current object index.
            return ParkTube(dg, dg.CurrentObjIndex);
        }
        public CompletionCode ParkTube(wfDeckGroup dg, int index)
        {
            int fn;
            DbRack dbRack;
            // GetPhysicalTranslation fills dbRack for the given index, and that rack's
            // DefaultCapDiameter and ObjHeight are passed on as the cap diameter and tube height.
            GetPhysicalTranslation(dg, index,out dbRack,out fn);
            return ParkTube(dg, dbRack.RackClass.DefaultCapDiameter, dbRack.ObjHeight);
        }
        /// <summary>
        /// Sets a held tube back down. It moves to a pre-release height, descends at speed 30 to
        /// the stored tubePickupZPos, opens the jaws, and rises to the same approach height that
        /// PickUpTube uses. No X or Y move is sent, so the tube goes down wherever the head already
        /// is.
        /// </summary>
        public CompletionCode ParkTube(wfDeckGroup dg , float capOD, float tubeHeight)
        {
            try
            {
                // The rack class height comes from the rack at dg.CurrentObjIndex, whatever index
                // was given to the two-argument overload.
                DbRack dbRack = TubeCommands.Instance.Get_DB_Rack(dg, dg.CurrentObjIndex);
                // Pre-release height = BasePos − rack Height − tubeHeight − ActiveBottomOfTool() +
                // 10. With BasePos 200, rack 50, tube 75 and bottom 60, this is 15; PickUpTube's
                // approach height with the same numbers and feet 3 is 63.
                float zPosToGetTubeThroughTheRack = DeckInfo.BasePos - dbRack.RackClass.Height - tubeHeight - CommandBase.ActiveBottomOfTool()+10.0f;
                //move to before the cap and release
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                -1000.0F, -1000.0F,
                                                zPosToGetTubeThroughTheRack , Speed.Z,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, 0.0F,
                                                -1000.0F, 0.0F,
                                                "All", FootMoveMode.ConstrainedHoriz);

                // Descends at speed 30 to the height saved by PickUpTube. If no pickup has run in
                // this process, that height is still 0.0.
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                -1000.0F, -1000.0F,
                                                tubePickupZPos, 30.0f,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, 0.0F,
                                                -1000.0F, 0.0F,
                                                "All", FootMoveMode.ConstrainedHoriz);
                // Releases with 1 mm more clearance than pickup used: cap + 5 rather than cap + 4.
                // The opening is capped at 32 mm, as in pickup.
                float mm_Release = capOD + 5.0f;
                if (mm_Release > 32.0F)
                {
                    mm_Release = 32.0F;
                }
                OpenGripper(mm_Release);

                // Recomputed with PickUpTube's approach formula, so after release the head returns
                // to the same height it came down from during pickup.
                zPosToGetTubeThroughTheRack = DeckInfo.BasePos - tubeHeight - CommandBase.ActiveBottomOfTool() + SysData.UofW.Settings.GetSingle("Feet_Thickness").SingleValue - 5.0f;



                // Only Z moves, at Speed.Z; the jaws stay at the release opening when the method
                // returns.
                MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F, 
                                                -1000.0F, -1000.0F, 
                                                zPosToGetTubeThroughTheRack , Speed.Z,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, -1000.0F,
                                                -1,
                                                -1000.0F, 0.0F,
                                                -1000.0F, 0.0F,
                                                "All", FootMoveMode.ConstrainedHoriz);

                return CompletionCode.Succeed;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Park Up Tube Command failed - " + ex.Message);
                // The message text says "Park Up Tube"; that text is what appears in the log and
                // in the combined exception message.
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]Park Up Tube Command failed"));
            }
        }

        // ---------------------------------------------------------------------------
        // TECHNOTE - Don't call sample positions ! sounds like we are dealing with a sample
        // are we asking the gripper for it's foot positions ?
        public ToolData.FootPositions
                GetFootPositions(EnumFootPosition footMode,
                               float rotationPos = -1,
                               DbTool tool = null)
        {
            try
            {
                // Computes fPos, gPos and rPos targets for the given mode without sending any
                // motion. Any mode other than Aligned or NeedleStripAlign returns the new
                // FootPositions with its fields unset.
                ToolData.FootPositions fp = new ToolData.FootPositions();

                // A null tool falls back to ActiveTool. A caller such as PickupCommand that passes
                // TaskTool gets positions for the tool being fetched instead.
                if (tool == null)
                    tool = ActiveTool; // must of be exercising a rackless


                //--set the foot position and the foot alignment position--
                if (footMode == EnumFootPosition.Aligned)//engaged/align to ToolPosition 
                {
                    // -1 selects the mode's stored R. The comparison is exact, so any other value,
                    // including other negatives, is used as given.
                    if (rotationPos == -1)
                        rotationPos = m_Foot_Aligned_R;

                    // Example: a tool bottom of 60 and a protrusion of 15 give gPos 65 and fPos
                    // 80. In this mode fPos always sits one protrusion above gPos.
                    fp.gPos = ActiveBottomOfTool(tool) + 5.0f; //get foot off the deck
                    fp.fPos = fp.gPos + MaxPiercerProtrusion(); 
                    fp.rPos = rotationPos;
                }
                else if (footMode == EnumFootPosition.NeedleStripAlign)
                {
                    if (rotationPos == -1)
                        rotationPos = m_Foot_Tool_Clear_R;

                    // fPos starts at the needle-tip height minus the absolute value of the
                    // setting, so a negative setting lowers fPos exactly as much as a positive one
                    // of the same size.
                    fp.fPos = ActiveTipOfToolNeedle(tool) - Math.Abs( SysData.UofW.Settings.GetSingle("SPEed_Carry_&_Extract_F").SingleValue); // tend to hit the cap on strip if not
                    // If this would put gPos below 0, fPos is raised to the protrusion, which
                    // makes gPos exactly 0. Example: tip 20, setting 8 and protrusion 15 give fPos
                    // 12; 12 − 15 < 0, so fPos becomes 15 and gPos 0. With tip 40 the result is
                    // fPos 32, gPos 17.
                    if(fp.fPos - MaxPiercerProtrusion() <0.0F)
                    {
                        fp.fPos = MaxPiercerProtrusion();
                    }
                    fp.gPos = fp.fPos - MaxPiercerProtrusion();
                    fp.rPos = rotationPos;
                }

                return fp;
            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugInfo("Gripper Get Foot Position Command failed - " + ex.Message);
                // Any failure, for instance from the settings lookup or the tool height helpers,
                // is logged and rethrown as a new Exception with the combined message.
                throw new Exception(ExceptionHandler.AddException(ex.Message, "[COMMAND:]Gripper Get Foot Position Command failed"));
            }
        }

        // ---------------------------------------------------------------------------
        public CompletionCode ResetGripper()
        {
            // Sends only P to 65.11 at Speed.P and returns MultiMove's completion code unchanged.
            return MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                   -1000.0F,
                                                   -1000.0F,
                                                   -1000.0F, -1000.0F,
                                                   -1000.0F,
                                                   -1000.0F,
                                                   -1,
                                                   -1000.0F, -1000.0F,
                                                   -1,
                                                   -1000.0F, -1000.0F,
                                                   -1,
                                                   65.11F, Speed.P,
                                                   -1,
                                                   -1000.0F, 0.0F,
                                                   -1000.0F, 0.0F,
                                                   "All", FootMoveMode.ConstrainedHoriz);
        }

        /// <summary>
        ///  (1)7.93 open -> P=60.87 (2) 32mm Open -> P=69.48
        /// Using formula y = mx + c, we calculate offset to open the loading lever to the required position before gripping.
        /// mm_Open measures the separation between the parallel grippers.
        /// </summary>
        public CompletionCode OpenGripper(float mm_Open)
        {
            // Forwards with speed 10.
            return OpenGripper(mm_Open, 10);
        }
        public CompletionCode OpenGripper(float mm_Open, float speed)
        {
            CompletionCode myCompletionCode = CompletionCode.Succeed;

            // Only openings above 7.93 and up to 32 mm are mapped onto the lever. Anything
            // else, including exactly 7.93, sends no move and returns ReachingMaxLimit.
            if (mm_Open > 7.93F && mm_Open <= 32.0F)
            {

                // Worked values: 17 mm gives x = 9.07 and a P target of about 62.54; 32 mm gives x
                // = 24.07 and about 65.31. The P target rises linearly with the requested opening.
                mm_Open = mm_Open - 7.93F;
                //The calculated mathematical equation of the trendline:
                //y = 0.18446198x + 60.87084399;  mm_Open = x
                float calculatedTrendline = 60.87F + (0.18446198F * mm_Open);
                // If the position we want to move to is more open when our current position we need to ignore the cap
                // If the gripper is engaged be sure not to 'bang up' the plunger orm switch with 30 mA
                if (TheSampler.mm_P > 67.44F)
                {
                    // Both branches send the same target at speed 10. The integer slot after P is
                    // 30 when the current P reads above 67.44, and -1 otherwise.
                    myCompletionCode = MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                                      -1000.0F,
                                                                      -1000.0F,
                                                                      -1000.0F, -1000.0F,
                                                                      -1000.0F,
                                                                      -1000.0F,
                                                                      -1,
                                                                      -1000.0F, -1000.0F,
                                                                      -1,
                                                                      -1000.0F, -1000.0F,
                                                                      -1,
                                                                      calculatedTrendline, 10.0F,
                                                                      30,
                                                                      -1000.0F, 0.0F,
                                                                      -1000.0F, 0.0F,
                                                                      "All", FootMoveMode.ConstrainedHoriz);
                }
                else
                {
                    myCompletionCode = MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                                          -1000.0F,
                                                                          -1000.0F,
                                                                          -1000.0F, -1000.0F,
                                                                          -1000.0F,
                                                                          -1000.0F,
                                                                          -1,
                                                                          -1000.0F, -1000.0F,
                                                                          -1,
                                                                          -1000.0F, -1000.0F,
                                                                          -1,
                                                                          calculatedTrendline, 10.0F,
                                                                          -1,
                                                                          -1000.0F, 0.0F,
                                                                          -1000.0F, 0.0F,
                                                                          "All", FootMoveMode.ConstrainedHoriz);
                }
                return myCompletionCode;
            }
            // Returned for any opening outside the accepted range, with no move sent.
            return CompletionCode.ReachingMaxLimit;
        }
        private float ConvertToSteps(float mm_Open)
        {
            return mm_Open;
        }

        public CompletionCode Grip(int capOutsideDiameter)
        {
            CompletionCode myCompletionCode = CompletionCode.Succeed;

            return myCompletionCode;
        }


        /// <summary>
        /// P_BusyWait pauses left Plunger
        /// Using trendline  f(x) = 0.1843 (x-7.93) +60.87 ,              
        /// Gripper Tools retract fully close position is 59.22 lever value;
        /// configVals.car_check_X is last approximated value at 60.9
        /// </summary>
        public CompletionCode CloseGripper()
        {
            //for autoload explicite
            return CloseGripper(10.0F);
        }
        public CompletionCode CloseGripper(float speed)
        {
            // Drives P to the fixed value 59.22 at the given speed, whatever the current opening;
            // the parameterless overload passes speed 10. This target is below the 60.87 at which
            // OpenGripper's trendline starts.
            return MoveCommands.Instance.MultiMove(-1000.0F, -1000.0F,
                                                   -1000.0F,
                                                    -1000.0F,
                                                    -1000.0F, -1000.0F,
                                                   -1000.0F,
                                                   -1000.0F,
                                                   -1,
                                                   -1000.0F, -1000.0F,
                                                   -1,
                                                   -1000.0F, -1000.0F,
                                                   -1,
                                                   59.22F, speed,
                                                   -1,
                                                   -1000.0F, 0.0F,
                                                   -1000.0F, 0.0F,
                                                   "All", FootMoveMode.ConstrainedHoriz);
        }
    }
}
