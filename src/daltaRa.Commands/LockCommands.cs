/*
 * Drives the sampler head into and out of its locked rest state, with one shared object reached
 * through Instance. LockSystem and PausePark issue a chain of MultiMove calls. Each call moves
 * only the axes given real targets, while every other axis gets DontMove values. Both end at an X
 * computed from the lock slot and the tool spacing. LockSystem then opens the coupling, lowers Z,
 * records the locked flag and clears the active tool, and restores process mode, pause,
 * calibration and debug output in a finally block. UnLockSystem checks the stored locked flag, or
 * a forced request, and hands over to UnlockFromUninitState, which unlocks the hardware and marks
 * the sampler uninitialised.
 */
using System;
using System.Linq;

using System.Threading;

using TelroLix.Core;

using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Common;
using daltaRa.Sampler;

using daltaRa.BusinessLayer;


namespace daltaRa.Commands
{
  public class LockCommands : CommandBase, IDisposable
  {
    /// <summary>
    /// Shared instance, created lazily by the Instance getter and cleared by its setter; it is null
    /// before the first read and after any reset.
    /// </summary>
    private static LockCommands m_instance;

    public LockCommands()
    {

    }

    
    /// <summary>
    /// Singleton object, provides public access to a single instance of
    /// the LockCommands class
    /// </summary>
    public static LockCommands Instance
    {
      // Synchronized on a static accessor locks on the type, so two threads reading Instance
      // together cannot both create an object.
      [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]

      get
      {
        if (m_instance == null)
        {
          m_instance = new LockCommands();
        }
        // Every read of Instance, not only the first, records this class as the active command, so
        // merely fetching the object changes AppGlobals.MyActiveCommand.
        AppGlobals.MyActiveCommand = "LockCommands";
        return m_instance;
      }

      // The assigned value is ignored: any assignment, null or not, disposes the current object
      // and clears the field, so the next read builds a fresh one.
      [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set
      {
        if (m_instance != null)
        {
          m_instance.Dispose();
          m_instance = null;
        }
      }
    }

    #region Public methods

    /// <summary>
    /// Raises the head, moves it back to y = 0 and over to the lock position without engaging the tool.
    /// </summary>
    public void PausePark()
    {
      // A locked head is left where it is; nothing below runs, so process mode and calibration are
      // untouched.
      if (daltaRaSampler.Instance.Sys_Locked_Read(false))
      {
        //sampler is locked, cannot move
        return;
      }

      CommandBase.ProcessMode = EnumProcessMode.RFID_Scan;

      CommandBase.CanPauseAfterThis(Status.Sys_Mode.Stop); //dont allow pause while locking
      // Calibration is turned off before InitCalibratedPositions runs, the same order LockSystem
      // uses.
      Sampler.Calibration.Instance.ApplyCalibration = false;
      InitCalibratedPositions();

      // First only Z rises, to the Tool_PrePickup_Z setting; all other axes receive DontMove
      // values and stay put.
      MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                                Y: DontMove.Position, Yspeed: DontMove.Speed,
                                T: DontMove.Position, Tspeed: DontMove.Speed,
                                Z: SysData.UofW.Settings.GetSingle("Tool_PrePickup_Z").SingleValue, Zspeed: Speed.Z,
          W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
                                WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
          F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                                R: DontMove.Position, Rspeed: DontMove.Speed,
                                Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);

      // A negative Y is brought back to 0 as its own step, after Z is up and before any X travel.
      if (daltaRaSampler.Instance.mm_Y < 0)
      {
        MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                                  Y: 0, Yspeed: Speed.Y,
                                  T: DontMove.Position, Tspeed: DontMove.Speed,
                                  Z: DontMove.Position, Zspeed: DontMove.Speed,
            W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
                                  WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
            F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                                  R: DontMove.Position, Rspeed: DontMove.Speed,
                                  Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);

      }

      // Lock X is the first tool X plus slot index times tool spacing, e.g. first X 10,
      // SystemLock_Pos 3 and spacing 20 give 10 + 3 × 20 = 70.
      float LockX = m_Tool_First_X + SysData.UofW.Settings.GetSingle("SystemLock_Pos").SingleValue * SysData.UofW.Settings.GetSingle("Tool_Spacing_X").SingleValue;
      // X and Y travel together to the lock column at Y 0; Z, the tool and the coupling are not
      // touched, so the head is parked there without locking.
      MoveCommands.Instance.MultiMove(X: LockX, Xspeed: Speed.X,
              Y: 0, Yspeed: Speed.Y,
              T: DontMove.Position, Tspeed: DontMove.Speed,
              Z: DontMove.Position, Zspeed: DontMove.Speed,
        W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
        WL_used: DontWait.Value, WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
        F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
              R: DontMove.Position, Rspeed: DontMove.Speed,
              Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);
    }

    /// <summary>
    /// Finishes off by locking the system
    /// </summary>
    public void LockSystem()
    {
      // while ex 5000, toolengaged is set to 1, but toollock is 0.
      //if not check on lock button, unlock needle calibration gives wrong values.
      Int32 toolLock_Daltara = Convert.ToInt32(SysData.UofW.Settings.GetSingle("ActiveInfo_ToolEngaged").Value);
      // A stored ToolEngaged value of 1 ends the call before any move or state change.
      if (toolLock_Daltara == 1) return;

      // An engaged tool or an already locked sampler also ends the call, with no move and no
      // message.
      if (ToolManager.Instance.CheckToolEngaged(false)) return;
      if (daltaRaSampler.Instance.Sys_Locked_Read(false))
      {
        //sampler is locked, cannot move
        return;
      }
      // Errors are checked before any state is saved and outside the try, so an exception here
      // leaves every setting as the caller had it.
      daltaRaSampler.Instance.Check_For_And_Handle_daltaRa_Errors(false);
      // The caller's process mode is saved here and restored in the finally, also when a move
      // throws.
      EnumProcessMode processMode = ProcessMode;
      CommandBase.ProcessMode = EnumProcessMode.RFID_Scan;

      // The debug flag is saved so the finally block can give the caller back its value after it
      // is switched off for the moves.
      Boolean demoModeState = SysDebugCommandsRaw.enabled;
      WF_RUN_TIME.eStopWatch sw = null;
      // The stopwatch exists only in RFID_Scan mode, and the finally block stops it only when it
      // was created.
      if (ProcessMode == EnumProcessMode.RFID_Scan)
      {
          sw = new WF_RUN_TIME.eStopWatch("LockSystem()");
          sw.Start();
      }
      // The caller's calibration setting is saved and restored in the finally, so an exception
      // does not leave calibration turned off.
      Boolean calApply = daltaRa.Sampler.Calibration.Instance.ApplyCalibration;
      // From here on everything is covered by the finally block, so a failing move still restores
      // process mode, pause, calibration and the debug flag.
      try
      {
          SysDebugCommandsRaw.enabled = false;
          CommandBase.CanPauseAfterThis(Status.Sys_Mode.Stop); //dont allow pause while locking
          daltaRa.Sampler.Calibration.Instance.ApplyCalibration = false;
          InitCalibratedPositions();

          // Here Y is zeroed before Z is raised, the reverse of PausePark's order.
          if (daltaRaSampler.Instance.mm_Y < 0)
          {
              MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                                        Y: 0, Yspeed: Speed.Y,
                                        T: DontMove.Position, Tspeed: DontMove.Speed,
                                        Z: DontMove.Position, Zspeed: DontMove.Speed,
                  W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
                                        WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
                  F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                                        R: DontMove.Position, Rspeed: DontMove.Speed,
                                        Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);

          }

          MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                                    Y: DontMove.Position, Yspeed: DontMove.Speed,
                                    T: DontMove.Position, Tspeed: DontMove.Speed,
                                    Z: SysData.UofW.Settings.GetSingle("Tool_PrePickup_Z").SingleValue, Zspeed: Speed.Z,
              W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
                                    WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
              F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                                    R: DontMove.Position, Rspeed: DontMove.Speed,
                                    Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);

          // Same lock X as in PausePark; it is computed now but used only in the X move further
          // down.
          float LockX = m_Tool_First_X + SysData.UofW.Settings.GetSingle("SystemLock_Pos").SingleValue * SysData.UofW.Settings.GetSingle("Tool_Spacing_X").SingleValue;
          float MultiMoveSpeedX = Speed.X;
          
          // A piercer position F beyond MaxPiercerProtrusion() is first moved to its current value
          // minus that limit, e.g. F 12 with a limit of 5 goes to 7, before the next call drives F
          // to its fixed target.
          if (daltaRaSampler.Instance.mm_F > MaxPiercerProtrusion()) { 
              MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                                        Y: DontMove.Position, Yspeed: DontMove.Speed,
                                        T: DontMove.Position, Tspeed: DontMove.Speed,
                                        Z: DontMove.Position, Zspeed: DontMove.Speed,
                  W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
                                        WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
                  F_used: DontWait.Value, F: daltaRaSampler.Instance.mm_F - MaxPiercerProtrusion(), Fspeed: Speed.G, F_stopAt: DontMove.StopLocation,
                                        R: DontMove.Position, Rspeed: DontMove.Speed,
                                        Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);
          }

          // One call lowers Z to 0 and sends W and F to fixed targets, while WL stays in place.
          MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                  Y: DontMove.Position, Yspeed: DontMove.Speed,
                  T: DontMove.Position, Tspeed: DontMove.Speed,
                  Z: 0, Zspeed: Speed.Z,
            W_used: DontWait.Value, W: 21, Wspeed: Speed.F, W_stopAt: DontMove.StopLocation,
            WL_used: DontWait.Value, WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
            F_used: DontWait.Value, F: 9, Fspeed: Speed.G, F_stopAt: DontMove.StopLocation,
                  R: DontMove.Position, Rspeed: DontMove.Speed,
                  Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);

          // R rotates alone to a fixed target before any X travel.
          MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                  Y: DontMove.Position, Yspeed: DontMove.Speed,
                  T: DontMove.Position, Tspeed: DontMove.Speed,
                  Z: DontMove.Position, Zspeed: DontMove.Speed,
            W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
            WL_used: DontWait.Value, WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
            F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                  R: 180, Rspeed: Speed.R,
                  Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);

          // X and Y travel together to the lock column at Y 0; MultiMoveSpeedX holds the same
          // value as Speed.X.
          MoveCommands.Instance.MultiMove(  X: LockX, Xspeed: MultiMoveSpeedX,
                  Y: 0, Yspeed: Speed.Y,
                  T: DontMove.Position, Tspeed: DontMove.Speed,
                  Z: DontMove.Position, Zspeed: DontMove.Speed,
            W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
            WL_used: DontWait.Value, WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
            F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                  R: DontMove.Position, Rspeed: DontMove.Speed,
                  Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);

          // Y then moves alone to the tool pickup row, so it only starts after X has arrived.
          MoveCommands.Instance.MultiMove(X: DontMove.Position, Xspeed: DontMove.Speed,
                    Y: m_Tool_Pickup_Y, Yspeed: Speed.Y,
                    T: DontMove.Position, Tspeed: DontMove.Speed,
                    Z: DontMove.Position, Zspeed: DontMove.Speed,
            W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
            WL_used: DontWait.Value, WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
            F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                  R: DontMove.Position, Rspeed: DontMove.Speed,
                  Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);


          // The coupling is open only while Z descends to m_Tool_Pickup_Z and is closed again
          // right after that move.
          daltaRaSampler.Instance.OpenCoupling(true);
          MoveCommands.Instance.MultiMove(  X: DontMove.Position, Xspeed: DontMove.Speed,
                  Y: DontMove.Position, Yspeed: DontMove.Speed,
                  T: DontMove.Position, Tspeed: DontMove.Speed,
                  Z: m_Tool_Pickup_Z, Zspeed: Speed.Z,
            W_used: DontWait.Value, W: DontMove.Position, Wspeed: DontMove.Speed, W_stopAt: DontMove.StopLocation,
            WL_used: DontWait.Value, WL: DontMove.Position, WLspeed: DontMove.Speed, WL_stopAt: DontMove.StopLocation,
            F_used: DontWait.Value, F: DontMove.Position, Fspeed: DontMove.Speed, F_stopAt: DontMove.StopLocation,
                  R: DontMove.Position, Rspeed: DontMove.Speed,
                  Tube_Foot: DontMove.Position, Tube_Foot_Speed: DontMove.Speed, Tube_Foot_StopLocatoin: DontMove.StopLocation);
          daltaRaSampler.Instance.OpenCoupling(false);

          // A failed write of the locked flag is only logged: the active tool is still cleared and
          // the moves are not undone.
          if (!daltaRaSampler.Instance.Sys_Locked_Write(true))
          {
              SysDebug.WriteDebugError("Write System Locked to EEPROM Failed");
          }
          CommandBase.ActiveTool = null;
          // Leaves deck position -13, a different value from the -100 stored after unlocking.
          CommandBase.ActiveTool_DeckPos = -13;
      }
      finally
      {
        // Restores the mode captured before it was switched to RFID_Scan; pause and calibration
        // return to their earlier setting whether or not the moves succeeded.
        CommandBase.ProcessMode = processMode;
        CommandBase.CanPauseHere();
        Sampler.Calibration.Instance.ApplyCalibration = calApply;
        if (ProcessMode == EnumProcessMode.RFID_Scan && sw != null)
        {
            // The measured time is compared with the stored estimate for LockSystem and reported
            // as the stopwatch stops.
            double ProcessTime = sw.ForceStopInternal();
            sw.Stop(sw.Make_RealVsEstimate_ComparisonString("LockSystem() in LockCommands.cs", WF_RUN_TIME.GetProcessTime(EnumWFRunTime.LockCommands_LockSystem), ProcessTime));
        }
        // The debug flag is put back last, to the value saved before the try.
        SysDebugCommandsRaw.enabled = demoModeState;
      }
    }

    /// <summary>
    /// Lock/Unlock function for the Sampler, resets coupling in Y
    /// to always be 0mm, and sets instance variables to UnInit.
    /// 
    /// </summary>
    /// <remarks>
    /// This assumes that whatever is up on the platform has already been parked.
    /// This only changes the y mode! Along with the needle calibration! Not rack/object calibration!
    /// </remarks>
    public void UnLockSystem(bool forced = false)
    {
      // In demo mode only the needle-calibrated graphic is reset to 0; there is no locked check
      // and no hardware call.
      if (Mode.IsDemo)
      {
        CommandBase.Graphic(EnumGraphicCommandID.NeedleCalibrated, "0");
        return;
      }
      //Alway clears needle calibration, need to uncalibrate both.
      if (daltaRaSampler.Instance.Sys_Locked_Read(false) || forced)
      {
          // Runs when the stored locked flag is set or forced is true; otherwise the call does
          // nothing.
          UnlockFromUninitState();
      }
    }

    /// <summary>
    /// Performs the actual unlock and is called in this class only from UnLockSystem.
    /// </summary>
    private void UnlockFromUninitState()
    {
      if (Mode.IsDemo) { return; }
      daltaRaSampler.Instance.Check_For_And_Handle_daltaRa_Errors(false);
      // A failure while preparing the calibrated positions is swallowed so that the unlock still
      // goes ahead.
      try { InitCalibratedPositions(); }
      catch { }
      try
      {

        SysDebug.WriteDebugInfo("Unlocking from Un-initialised state");

        CommandBase.CanPauseAfterThis(Status.Sys_Mode.Stop); //dont allow pause while locking
        // The graphic and console message follow only a successful hardware unlock, but SetUnInit
        // and the active-tool reset below run either way.
        if (daltaRaSampler.Instance.UnLockSystem())
        {
          CommandBase.Graphic(EnumGraphicCommandID.NeedleCalibrated, "0");
          if (CommonSettings.Write_To_Console) { Console.WriteLine("Unlocked........"); }
        }
        daltaRaSampler.Instance.SetUnInit();
        CommandBase.ActiveTool = null;
        CommandBase.ActiveTool_DeckPos = -100;
        CommandBase.CanPauseHere();
      }
      catch { }
    }

    #endregion

    #region Private methods
    #endregion
  }
}
