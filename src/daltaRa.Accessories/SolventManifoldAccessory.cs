using System;
using System.Drawing.Design;
using System.Runtime.CompilerServices;
using daltaRa.Accessories;
using daltaRa.BusinessLayer;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;

namespace daltaRa.Accessories
{
   /// <summary>
   /// Accessory for the solvent manifold ports; reagent and port moves are passed straight to the
   /// command singletons.
   /// </summary>
   public class SolventManifoldAccessory : wfTaskBase, IDisposable
   {


      #region Singleton implementation

      private static SolventManifoldAccessory m_instance;
      public static SolventManifoldAccessory Instance
      {
         [MethodImpl(MethodImplOptions.Synchronized)]
         get
         {
            if (m_instance == null)
               m_instance = new SolventManifoldAccessory();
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
      /// Arbitrary amount to go above the solvents
      /// </summary>
      public float HoverSpace
      {
         // Fixed 5, not read from any rack settings.
         get { return 5F; }
      }

      public void LoadAccVariables(wfTaskBase task)
      {
      }

      public void RemoveAccVariables(wfTaskBase task)
      {
      }

      public void LoadvariablesFromTask(wfTaskBase task)
      {
      }

      public string DG_Description(wfDeckGroup dg = null, bool forManual = false)
      {
         // dg is dereferenced below, so a null group throws unless forManual is true.
         if (forManual) return "";


         string allPorts = "";
         // Positions are stored from 0 and shown from 1, so StartPos 0 and EndPos 3 show "[Ports
         // 1-4]".
         if (dg.StartPos == dg.EndPos) allPorts = "[Port " + (dg.StartPos + 1) + "]";
         else allPorts = "[Ports " + (dg.StartPos + 1) + "-" + (dg.EndPos + 1) + "]";
         return "Solvent Manifold " + allPorts;
      }
      /// <summary>
      /// Moves the actuator to the reagent tube. Also tracks the amount of reagent used and score the port so wash knows it on the next aspirate. Returns the amount of volume really needed depending if it was aspirated. (could be less)
      /// </summary>
      /// <param name="needleInsert">Needle insert to get down to</param>
      /// <param name="pv">The prime volumes so we can check on variables increasing time</param>
      public VolData GotoReagentPort_VolArray(EnumTaskType taskType,int targetAliquots,wfDeckGroup reagentGroup, wfDeckGroup dispenseToGroup, float[] reagentVolume, float needleInsert, PrimeVolumes pv, int cycle,int startIndex = -1,bool SingleSource = false)
      {
         VolData vd = new VolData();

        // The final true is the only argument not taken from the caller.
        return TubeCommands.Instance.GotoReagentTube(taskType, targetAliquots, reagentGroup, dispenseToGroup, reagentVolume, needleInsert, pv, cycle, startIndex,SingleSource,true);

      }
      /// <summary>
      /// Moves the actuator to the reagent tube. Also tracks the amount of reagent used and score the port so wash knows it on the next aspirate. Returns the amount of volume really needed depending if it was aspirated. (could be less)
      /// </summary>
      /// <param name="needleInsert">Needle insert to get down to</param>
      /// <param name="pv">The prime volumes so we can check on variables increasing time</param>
      public VolData GotoReagentPort(EnumTaskType taskType, int targetAliquots, wfDeckGroup reagentGroup, wfDeckGroup dispenseToGroup, float reagentVolume, float needleInsert, PrimeVolumes pv, int cycle, int startIndex = -1, bool SingleSource = false)
      {
          // The overload taking a single volume instead of an array; otherwise identical.
          VolData vd = new VolData();

          return TubeCommands.Instance.GotoReagentTube(taskType, targetAliquots, reagentGroup, dispenseToGroup, reagentVolume, needleInsert, pv, cycle, startIndex, SingleSource, true);

      }
      public string ValidateAcc(wfTaskBase task, wfDeckGroup deckGroup, string groupType)
      {
          return "";
      }
      public CompletionCode ConnectToPort(wfDeckGroup reagentGroup)
      {
          return PortsCommands.Instance.ConnectToPort(reagentGroup);
      }
      public CompletionCode DisConnectFromPort(wfDeckGroup reagentGroup)
      {
          return PortsCommands.Instance.DisconnectFromPort(reagentGroup);
      }
            

 


   }
}
