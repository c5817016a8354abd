using System;
using System.Runtime.CompilerServices;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;

namespace daltaRa.Accessories
{
    /// <summary>
    /// Station where the aspiration needle is picked up and parked, plus recovery of the needle and
    /// any sub-tool after an interrupted run.
    /// </summary>
    public class AspirationNeedleStation : wfTaskBase, IDisposable
    {


        #region Singleton implementation
        private static AspirationNeedleStation m_instance = null;
        public static AspirationNeedleStation Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                    m_instance = new AspirationNeedleStation();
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

        #endregion
        /// <summary>
        /// These statics read rack class 7718 once, when the type is first used; a rack edited
        /// later is not seen.
        /// </summary>
        public static float NEEDLE_Y = Data.SysData.UofW.RackClasses.GetSingle("7718").Objects[0].Y;
        //needle culet center relative to the 0,0 coordinate. Same as tip if no stylet offset.
        public static float NEEDLE_X = Data.SysData.UofW.RackClasses.GetSingle("7718").Objects[0].X;
        public static float ACC_HEIGHT = Data.SysData.UofW.RackClasses.GetSingle("7718").Height;
        public static float HEIGHTOFFSET = 7;
        public static float NEEDLEOFFSET_X = NEEDLE_X + 15;//Just an estimate at first to get it out of the rack
        public static float PREFOOTROTATION = 90; //Degrees to rotate before unscrewing the water needle
        /// <summary>
        /// Set while a pickup or park is under way so DoRecovery knows which move was interrupted;
        /// DoRecovery clears both.
        /// </summary>
        public static bool pickingUpAspNeedle = false;
        public static bool parkingAspNeedle = false;
        public string DG_Description(wfDeckGroup dg = null, bool forManual = false)
        {

            if (forManual) return "";

            return "Aspiration Needle Station";
        }
        /// <summary>
        /// Pickup the needle at the active position
        /// </summary>
        public CompletionCode PickupAspirationNeedle()
        {
            return LH_Luer.Instance.PickupAspirationNeedle();
        }

        /// <summary>
        /// Park the needle at the active position
        /// </summary>
        public CompletionCode ParkAspirationNeedle()
        {
            return LH_Luer.Instance.ParkAspirationNeedle();
        }
        /// <summary>
        /// Drops off if there was a sub tool Drops off any volume and retracts the piercer.
        /// 
        /// </summary>
        public CompletionCode DoRecovery()
        {
            CompletionCode cc = CompletionCode.OK;

            string acc = Rack_Info.AccBin;
            var tachRack = Rack_Info.AccNeedleStation;
            LH_Luer res = new LH_Luer();

            //Drop off any subTool and Aspiration Needle
            if (cc == CompletionCode.OK && CommandBase.ActiveSubToolClass != null)
            {
                // The needle or piercer is pulled out first, since it is still inserted when
                // either length is non-zero.
                if (CommandBase.ActiveInfo_PiercerInsertLength != 0 || CommandBase.ActiveInfo_NeedleInsertLength !=0)
                    ToolCommands.Instance.ExtractNeedle(false,true);
                if (CommandBase.ActiveSubToolClass.Description == "Filter")
                    AccessoryBase.AccCommand(null,"DiscardSubTool",Rack_Info.AccBin.Split(':')[0]);
                bool havePicked = false;
                // havePicked stops the needle being parked a second time further down.
                if (parkingAspNeedle)
                {
                    cc = ParkAspirationNeedle();
                    havePicked = true;
                }

                if (ActiveToolHasVolume())
                {
                    FixPiercer();
                    // The volume is sent to waste before Z goes to 0.
                    WashCommands.Instance.DoWasteToWaste(5);


                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
                }
                if (!havePicked) cc = ParkAspirationNeedle();
                if (cc != CompletionCode.OK) return CompletionCode.Res_3;
            }
            else
            {
                // An interrupted pickup is undone by parking; otherwise the piercer is fixed and
                // any volume is emptied.
                if (pickingUpAspNeedle)
                    cc = ParkAspirationNeedle();

                else
                {
                    FixPiercer();
                    if (ActiveToolHasVolume())
                    {
                        WashCommands.Instance.DoWasteToWaste(5);
                        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
                    }
                }
            }
            pickingUpAspNeedle = false;
            parkingAspNeedle = false;

            //Recovery is no longer needed, so park it completely (most importantly if going into the Washer)
            if (cc == CompletionCode.OK && CommandBase.ActiveTool != null)
                cc = LH_Luer.Instance.ParkCommand(CommandBase.ActiveTool.ParkPosition, true);
            return cc;
        }
        /// <summary>
        /// With no active tool, the P axis below 69.99 is taken to mean liquid is held.
        /// </summary>
        public bool ActiveToolHasVolume() //Will use the ToolVolume which is reset at dropoff of a tool
        {
            if(CommandBase.ActiveTool != null)
            {
                return CommandBase.ActiveTool.ToolVolume > 0;
            }
            return daltaRaSampler.Instance.mm_P < 69.99F;
        }
        /// <summary>
        /// Acts only when F and G are less than 12 apart: G goes to just under 12 below F, Z drops
        /// to 60 if above it, and Y returns to 0 unless ignoreY.
        /// </summary>
        public void FixPiercer(bool ignoreY = false)
        {
            if ((daltaRaSampler.Instance.mm_F - daltaRaSampler.Instance.mm_G) < 12)
            {
                // For example F at 30 moves G to 18.01; below F 12 the G move is skipped.
                if (daltaRaSampler.Instance.mm_F >= 12) //only if we are high enough to actually do the move
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000, -1, daltaRaSampler.Instance.mm_F - 11.99F, Speed.G, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
                if(daltaRaSampler.Instance.mm_Z > 60)
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 60, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
                if (!ignoreY && daltaRaSampler.Instance.mm_Y != 0)
                    MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0,"All");
            }
        }



    }
}
