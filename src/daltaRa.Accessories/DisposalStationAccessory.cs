/*
 * Wraps the disposal station as a lazily created singleton. DiscardSubTool hands the work to
 * LH_Luer. ActiveToolHasVolume and FixPiercer read live axis positions from daltaRaSampler and,
 * when needed, issue corrective moves through MoveCommands.
 */
using System;
using System.Runtime.CompilerServices;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;

namespace daltaRa.Accessories
{
   public class DisposalStationAccessory : wfTaskBase, IDisposable
   {


      #region Singleton implementation

      private static DisposalStationAccessory m_instance;
      public static DisposalStationAccessory Instance
      {
         [MethodImpl(MethodImplOptions.Synchronized)]
         get
         {
            if (m_instance == null)
               m_instance = new DisposalStationAccessory();
            return m_instance;
         }
         // Any value assigned is ignored. Setting the property only disposes and clears the
         // current instance, so the next get builds a fresh one.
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
      public string DG_Description(wfDeckGroup dg = null, bool forManual = false)
      {

         if (forManual) return "";


         return "Disposal Station";
      }
      /// <summary>
      /// Drops off any sub tool. Like the filter in the filter docking station
      /// </summary>
      public CompletionCode DiscardSubTool(string subtoolClassID)
      {
          return LH_Luer.Instance.DiscardSubTool(subtoolClassID);
      }
      public bool ActiveToolHasVolume() //Will use the ToolVolume which is reset at dropoff of a tool
      {
          if (CommandBase.ActiveTool != null)
          {
              return CommandBase.ActiveTool.ToolVolume > 0;
          }
          // With no active tool, the check falls back to the sampler's mm_P reading being below
          // 69.99.
          return daltaRaSampler.Instance.mm_P < 69.99F;
      }
      public void FixPiercer(bool ignoreY = false)
      {
          // Corrective moves only run when mm_F minus mm_G is under 12. They go in this order: G,
          // then Z, then Y.
          if ((daltaRaSampler.Instance.mm_F - daltaRaSampler.Instance.mm_G) < 12)
          {
              // G is sent to mm_F − 11.99. For example, F 30 and G 25 gives a G target of 18.01.
              // When F is below 12 that target would be negative, so the move is skipped.
              if (daltaRaSampler.Instance.mm_F >= 12) //only if we are high enough to actually do the move
                  MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000, -1, daltaRaSampler.Instance.mm_F - 11.99F, Speed.G, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
              // Z is lowered to 60 only when it is above 60.
              if (daltaRaSampler.Instance.mm_Z > 60)
                  MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 60, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
              if (!ignoreY && daltaRaSampler.Instance.mm_Y != 0)
                  MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
          }
      }




   }
}
