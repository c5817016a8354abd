using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    /// <summary>
    /// Axis moves of the sampler head: X, Y, Z, the front foot F, the guide foot G, the rotate R,
    /// the plunger P and the combined foot/Z move FZ. Positions are in mm (R in degrees) and speeds
    /// in mm/s, as the other commands hold them; a position or speed of NoMove leaves that axis
    /// where it is, and a pot of NoPort leaves that motor's current setting as it is.
    ///
    /// Frames sent through daltaRaSampler (one reply each, STX,letter,cc ETX):
    ///   D,F,G,R,P,keep                     motor pots (SETMOTORPOT); -1 keeps a pot
    ///   G,X,Y,Z,F,G,R,P                    default speeds (SET_SPEED_ALL); -1000 keeps a speed
    ///   F,mode,X,Xs,Y,Ys,Z,Zs,F,Fs,G,Gs,R,Rs,P,Ps   move (MOVE_ALL); -1000 keeps an axis
    ///   t,mode,FZ,FZG,FZs,skim             foot/Z move (MOVE_FZ); FZ below 0 moves up
    /// X, Y and Z in the F frame are axis positions (calibrated from deck positions while
    /// Calibration.ApplyCalibration is on).
    ///   L,0,steps,speed,pmode,aspInc,dispDist,dispSpeed   plunger to an absolute step (MOVE_P)
    /// mode is the FootMoveMode as its number. A move is then waited for as the waitFor text asks
    /// ("All" until the instrument is IDLE, "None" not at all; see WaitForCompletion_Multi).
    /// </summary>
    public class MoveCommands : CommandBase, IDisposable
    {
        public const float NoMove = SamplerData.K_CURRENTSETTING;
        public const float NoSpeed = SamplerData.K_CURRENTSETTING;
        public const int NoPort = -1;
        public const float PositionIgnore = NoMove;
        public const int GripperIgnore = NoPort;

        /// <summary>
        /// On (the default), Z travels together with the other axes of a move. Off, Z moves on its
        /// own: first when it rises, last when it descends.
        /// </summary>
        public static bool UseSynchronisedZ = true;

        private const int K_MOVE_TIMEOUT = SamplerData.K_WAIT_FOR_COMPLETION_TIMEOUT;

        static MoveCommands m_instance = null;

        public static MoveCommands Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new MoveCommands();
                }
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
        /// Moves any of the axes. Each of F, G, R and P takes a position, a speed and a pot (motor
        /// current) that is set before the move. FZ moves the foot and Z together by FZ mm, with
        /// the guide foot offset by FZG and Z by the skim height; it runs after the other axes.
        /// </summary>
        public CompletionCode MultiMove(float X = NoMove, float Xspeed = NoSpeed, float Y = NoMove, float Yspeed = NoSpeed,
            float Z = NoMove, float Zspeed = NoSpeed,
            float F = NoMove, float Fspeed = NoSpeed, int Fport = NoPort,
            float G = NoMove, float Gspeed = NoSpeed, int Gport = NoPort,
            float R = NoMove, float Rspeed = NoSpeed, int Rport = NoPort,
            float P = NoMove, float Pspeed = NoSpeed, int Pport = NoPort,
            float FZ = NoMove, float FZG = 0, float FZspeed = NoSpeed, float Skim = 0,
            string waitFor = "All", daltaRaSampler.FootMoveMode FootMode = daltaRaSampler.FootMoveMode.None)
        {
            CompletionCode cc = CompletionCode.SUCCESS;

            if (Fport != NoPort || Gport != NoPort || Rport != NoPort || Pport != NoPort)
            {
                cc = SetPots(Fport, Gport, Rport, Pport);
                if (cc != CompletionCode.SUCCESS)
                    return cc;
            }

            bool others = X != NoMove || Y != NoMove || F != NoMove || G != NoMove || R != NoMove || P != NoMove;
            if (Z != NoMove && others && !UseSynchronisedZ)
            {
                // Unsynchronised Z: the head rises before the other axes travel and descends after.
                bool rising = Z < TheSampler.mm_ZSet;
                cc = rising ? Move(NoMove, NoSpeed, NoMove, NoSpeed, Z, Zspeed, NoMove, NoSpeed, NoMove, NoSpeed, NoMove, NoSpeed, NoMove, NoSpeed, "All", FootMode)
                            : Move(X, Xspeed, Y, Yspeed, NoMove, NoSpeed, F, Fspeed, G, Gspeed, R, Rspeed, P, Pspeed, "All", FootMode);
                if (cc != CompletionCode.SUCCESS)
                    return cc;
                if (rising) { Z = NoMove; } else { X = NoMove; Y = NoMove; F = NoMove; G = NoMove; R = NoMove; P = NoMove; }
                others = rising;
            }

            if (Z != NoMove || others)
            {
                cc = Move(X, Xspeed, Y, Yspeed, Z, Zspeed, F, Fspeed, G, Gspeed, R, Rspeed, P, Pspeed, FZ != NoMove ? "All" : waitFor, FootMode);
                if (cc != CompletionCode.SUCCESS)
                    return cc;
            }

            if (FZ != NoMove)
            {
                cc = MoveFZ(FZ, FZG, FZspeed, Skim, waitFor, FootMode);
            }
            return cc;
        }

        /// <summary>
        /// The same move named by head (sm), foot (fc) and piercer (pc) axes: fc is the front foot
        /// F, pc the guide foot G, and storage the rotate R. ignorerack_and_barcode is what the
        /// move waits for.
        /// </summary>
        public CompletionCode MultiMove(float smNewX = NoMove, float smSpeedX = NoSpeed, float smNewY = NoMove, float smSpeedY = NoSpeed,
            float smNewZ = NoMove, float smSpeedZ = NoSpeed, float fcNewZ = NoMove, float fcSpeedZ = NoSpeed,
            float pcNewZ = NoMove, float pcSpeedZ = NoSpeed, float storageZ = NoMove, float storageRotate = NoSpeed,
            daltaRaSampler.FootMoveMode Foot = daltaRaSampler.FootMoveMode.None, string ignorerack_and_barcode = "All")
        {
            return MultiMove(smNewX, smSpeedX, smNewY, smSpeedY, smNewZ, smSpeedZ, fcNewZ, fcSpeedZ, NoPort, pcNewZ, pcSpeedZ, NoPort,
                storageZ, storageRotate, NoPort, NoMove, NoSpeed, NoPort, NoMove, 0, NoSpeed, 0, ignorerack_and_barcode, Foot);
        }

        /// <summary>
        /// The same move named with foot W (the front foot F) and foot F (the guide foot G), R, and
        /// the tube foot (the FZ move). T and WL name axes this instrument does not have, and the
        /// stop locations and *_used flags are not taken by its firmware: the move waits for all.
        /// </summary>
        public CompletionCode MultiMove(float X, float Xspeed, float Y, float Yspeed, float T, float Tspeed, float Z, float Zspeed,
            bool W_used, float W, float Wspeed, float W_stopAt,
            bool WL_used = false, float WL = NoMove, float WLspeed = NoSpeed, float WL_stopAt = NoMove,
            bool F_used = false, float F = NoMove, float Fspeed = NoSpeed, float F_stopAt = NoMove,
            float R = NoMove, float Rspeed = NoSpeed,
            float Tube_Foot = NoMove, float Tube_Foot_Speed = NoSpeed, float Tube_Foot_StopLocatoin = NoMove)
        {
            return MultiMove(X, Xspeed, Y, Yspeed, Z, Zspeed, W, Wspeed, NoPort, F, Fspeed, NoPort, R, Rspeed, NoPort,
                NoMove, NoSpeed, NoPort, Tube_Foot, 0, Tube_Foot_Speed, 0, "All", daltaRaSampler.FootMoveMode.None);
        }

        /// <summary>
        /// Drives the plunger to an absolute step position. plungerMode -1000 leaves the firmware's
        /// plunger mode as it is; otherwise 0 is normal and 1 pecking, with the aspirate increment,
        /// dispense distance and dispense speed that go with it. A P step loss during the move
        /// gives PlungerSkipSteps, and no reply gives ModuleNotResponding. The position is read
        /// back afterwards.
        /// </summary>
        public CompletionCode Step_P(int stepPosition, float speed, float pot = NoMove, int plungerMode = -1000,
            float aspIncDist = 0, float dispDist = 0, float dispSpeed = 0)
        {
            if (pot >= 0)
            {
                CompletionCode pc = SetPots(NoPort, NoPort, NoPort, (int)pot);
                if (pc != CompletionCode.SUCCESS)
                    return pc;
            }

            SamplerResponse response = Send(CMDID.MOVE_P, 0, stepPosition, speed, plungerMode, aspIncDist, dispDist, dispSpeed);
            if (response == null)
                return CompletionCode.ModuleNotResponding;
            if (response.CompletionCode != CompletionCode.SUCCESS)
                return response.CompletionCode;

            CompletionCode cc = TheSampler.WaitForCompletion(K_MOVE_TIMEOUT);
            TheSampler.GetPosition(true);
            if (TheSampler.FailureFault == EnumFailureFault.FF_STEPLOSS_P)
                return CompletionCode.PlungerSkipSteps;
            return CheckDone(cc);
        }

        /// <summary>
        /// Sets the motor pots of F, G, R and P (-1 keeps one). keep asks the firmware to hold them
        /// for the following moves rather than for the next move only.
        /// </summary>
        public CompletionCode SetPots(int F, int G, int R, int P, bool keep = false)
        {
            SamplerResponse response = Send(CMDID.SETMOTORPOT, F, G, R, P, keep ? 1 : 0);
            return response == null ? CompletionCode.ModuleNotResponding : response.CompletionCode;
        }

        /// <summary>
        /// Sets the default speed of each axis; NoSpeed keeps one.
        /// </summary>
        public CompletionCode SetSpeeds(float X, float Y, float Z, float F, float G, float R, float P)
        {
            SamplerResponse response = Send(CMDID.SET_SPEED_ALL, X, Y, Z, F, G, R, P);
            return response == null ? CompletionCode.ModuleNotResponding : response.CompletionCode;
        }

        /// <summary>
        /// After a tool is parked, pushes the plunger back to its home at the end of its travel.
        /// </summary>
        public CompletionCode ParkPlungerPushMove()
        {
            return MultiMove(P: SamplerData.K_MAX_P_MM, Pspeed: Speed.P);
        }

        /// <summary>
        /// Sets the guide foot on the object top (gTarget), then lowers the foot to fDestination
        /// while the tube detect input is watched. True when a tube was detected.
        /// </summary>
        public bool MoveZWithTubeDetection(float fDestination, float speed, float gTarget)
        {
            MultiMove(G: gTarget, Gspeed: speed);
            TheSampler.SetDetectTube(0);
            TheSampler.DetectingTube = true;
            try
            {
                MultiMove(F: fDestination, Fspeed: speed);
                return TheSampler.ObjDetected();
            }
            finally
            {
                TheSampler.DetectingTube = false;
            }
        }

        /// <summary>
        /// X, Y and Z are deck positions: while calibration applies they are turned into axis
        /// positions first (an axis left where it is counts at its current deck position).
        /// </summary>
        private CompletionCode Move(float X, float Xspeed, float Y, float Yspeed, float Z, float Zspeed, float F, float Fspeed,
            float G, float Gspeed, float R, float Rspeed, float P, float Pspeed, string waitFor, daltaRaSampler.FootMoveMode FootMode)
        {
            if (X != NoMove || Y != NoMove || Z != NoMove)
            {
                List<float> axis = Calibration.Instance.Cal_XYZ(X != NoMove ? X : TheSampler.mm_XSet, Y != NoMove ? Y : TheSampler.mm_YSet,
                    Z != NoMove ? Z : TheSampler.mm_ZSet, F != NoMove ? F : TheSampler.mm_F, 1, false, true);
                if (X != NoMove) X = axis[0];
                if (Y != NoMove) Y = axis[1];
                if (Z != NoMove) Z = axis[2];
            }

            SamplerResponse response = Send(CMDID.MOVE_ALL, (int)FootMode, X, Xspeed, Y, Yspeed, Z, Zspeed, F, Fspeed, G, Gspeed, R, Rspeed, P, Pspeed);
            if (response == null)
                return CompletionCode.ModuleNotResponding;
            if (response.CompletionCode != CompletionCode.SUCCESS)
                return response.CompletionCode;

            CompletionCode cc = CheckDone(TheSampler.WaitForCompletion_Multi(waitFor, K_MOVE_TIMEOUT));
            // A move not waited for ("None", e.g. a scan's sweep) is still under way: where the axes
            // are is read from the instrument.
            if (cc == CompletionCode.SUCCESS && waitFor.ToUpper() != "NONE")
                TheSampler.SetPositions(X, Y, Z, F, G, R, P, NoMove, 0, 0, FootMode);
            return cc;
        }

        private CompletionCode MoveFZ(float FZ, float FZG, float FZspeed, float Skim, string waitFor, daltaRaSampler.FootMoveMode FootMode)
        {
            // F and G step losses are expected while the foot is pressed against the object.
            TheSampler.DoingFZMove = true;
            try
            {
                SamplerResponse response = Send(CMDID.MOVE_FZ, (int)FootMode, FZ, FZG, FZspeed, Skim);
                if (response == null)
                    return CompletionCode.ModuleNotResponding;
                if (response.CompletionCode != CompletionCode.SUCCESS)
                    return response.CompletionCode;

                CompletionCode cc = CheckDone(TheSampler.WaitForCompletion_Multi(waitFor, K_MOVE_TIMEOUT));
                if (cc == CompletionCode.SUCCESS)
                    TheSampler.SetPositions(NoMove, NoMove, NoMove, NoMove, NoMove, NoMove, NoMove, FZ, FZG, Skim, FootMode);
                return cc;
            }
            finally
            {
                TheSampler.DoingFZMove = false;
            }
        }

        /// <summary>
        /// A move that does not finish in time throws the move timeout, and one that ends in a
        /// fault throws it too, so the caller can read the fault; a bumper touch that tube
        /// detection has let through is left to the caller.
        /// </summary>
        private CompletionCode CheckDone(CompletionCode cc)
        {
            if (cc == CompletionCode.TIMEOUT)
                throw new Exception(string.Format("[SAMPLER:]{0}", AppGlobals.MOVE_TIMEOUT));
            if (cc == CompletionCode.FAILED && !TheSampler.BumperFaultBypassed)
                throw new Exception(string.Format("[SAMPLER:]Move failed - {0}", TheSampler.MakeEasyToUnderstandErrorStatusString(TheSampler.FailureFault)));
            return cc;
        }

        /// <summary>
        /// A failing completion code is handed back to the move rather than retried.
        /// </summary>
        private SamplerResponse Send(string cmdid, params float[] args)
        {
            string cmd = cmdid;
            foreach (float arg in args)
            {
                cmd += "," + arg.ToString(CultureInfo.InvariantCulture);
            }
            return TheSampler.SendCommand_Command(cmd, false);
        }
    }

    /// <summary>
    /// MoveCommands.NoMove under the names the lock moves use.
    /// </summary>
    public static class DontMove
    {
        public const float Position = MoveCommands.NoMove;
        public const float Speed = MoveCommands.NoSpeed;
        public const float StopLocation = MoveCommands.NoMove;
    }

    public static class DontWait
    {
        public const bool Value = false;
    }
}
