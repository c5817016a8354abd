/*
 * Drives the MS interface accessory, held as a lazily created singleton. LoadAccSettings builds
 * the accessory's settings list in VarsTask. LoadAccVariables and RemoveAccVariables add and strip
 * its per-task variables. ConnectToMSInterface moves the needle into the interface.
 * DisConnectFromMSInterface reverses the last two moves using FZpos and SNR_Offset. Connect must
 * therefore run before disconnect, or the default or stale values are used.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing.Design;
using System.Linq;
using System.Runtime.CompilerServices;
using daltaRa.Accessories;
using daltaRa.BusinessLayer;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.PresentationLayer;
using daltaRa.Sampler;
using daltaRa.Data;
using daltaRa.Tasks.Common;

namespace daltaRa.Accessories
{
   public class MSInterfaceAccessory : AccessoryBase, IDisposable
   {


      #region Singleton implementation

      private static MSInterfaceAccessory m_instance;
      public static MSInterfaceAccessory Instance
      {
         [MethodImpl(MethodImplOptions.Synchronized)]
         get
         {
            if (m_instance == null)  
                m_instance = new MSInterfaceAccessory();
  
            return m_instance;
            }
         // Any value assigned is ignored. Setting the property only disposes and clears the
         // current instance.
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
      /// Set in ConnectToMSInterface and read back in DisConnectFromMSInterface. It is static, so
      /// it is shared by any instance.
      /// </summary>
      private static float SNR_Offset;
      /// <summary>
      /// The default of 15 is replaced in ConnectToMSInterface. DisConnectFromMSInterface uses
      /// whatever value is held at the time.
      /// </summary>
      private float FZpos = 15;
      /// <summary>
      /// ConnectToMSInterface overwrites this from rack class "7712" before using it.
      /// </summary>
      private float Xpos = 834; //relative to the origin - used to get the needle in the right location
      private float SNR_Target = 2; //the amount to move the needle down for insertion
      public wfTaskBase VarsTask = new wfTaskBase();
       public  string DG_Description(wfDeckGroup dg = null,bool forManual = false)
      {
          return "MS Interface";
      }

      public wfTaskVariables LoadAccSettings()
      {


          // Entries are added on every call, with no Contains check, unlike LoadAccVariables.
          VarsTask.Variables.Add(new wfTaskVariable("InputSignalConnection", EnumDataType.Enumerator, "Input Signal to start Injection", "Digital Input 1|Digital Input 2|Digital Input 3|Digital Input 4", "Digital Input 1", "", 0.1m, false));
          VarsTask.Variables.Add(new wfTaskVariable("OutputSignalConnection", EnumDataType.Enumerator, "Output Signal when Injection started", "Digital Output 1|Digital Output 2|Digital Output 3|Digital Output 4|Relay 1|Relay 2|Relay 3|Relay 4", "Digital Output 1", "", 0.2m, false));
          VarsTask.Variables.Add(new wfTaskVariable("SerialComms", EnumDataType.Category, "Serial Communications", "SerialComPort", 1));
          VarsTask.Variables.Add(new wfTaskVariable("SerialComPort", EnumDataType.Enumerator, "Communications Port", "COM 1|COM 2|COM 3", "COM 1", "", 1.2m, false));
          VarsTask.Variables.Add(new wfTaskVariable("BaudRate", EnumDataType.Enumerator, "Baud Rate", "9600|14400|19200|28800|28400|38400|57600|115200|230400", "9600", "", 1.2m, false));
          VarsTask.Variables.Add(new wfTaskVariable("DataBits", EnumDataType.Enumerator, "Data Bits", "5|6|7|8|9", "8", "", 1.2m, false));
          VarsTask.Variables.Add(new wfTaskVariable("Parity", EnumDataType.Enumerator, "Parity", "None|Odd|Even", "None", "", 1.2m, false));
          VarsTask.Variables.Add(new wfTaskVariable("StopBits", EnumDataType.Integer, "Stop Bits", "0-2", "0", "", 1.2m, false));

          return VarsTask.Variables;

      }
      public void LoadAccVariables(wfTaskBase task)
      {
          // The individual checks below only run when the category is absent. If the category
          // exists, nothing is added even when a single variable is missing, yet the lookups after
          // this block still index every one of them.
          if (!task.Variables.Contains("MSInterface Parameters"))
          {
              task.Variables.Add(new wfTaskVariable("MSInterface Parameters", EnumDataType.Category, "MS Interface Settings", EnumVarName.NONE, 20));

              if (!task.Variables.Contains("WaitForInjectSignal"))
              {
                  task.Variables.Add(new wfTaskVariable("WaitForInjectSignal", EnumDataType.Boolean, "Wait for inject signal on IO port: ", 0, 4, 0, "IO port 1-4 [0=off]", 20.2m, true));
              }
              if (!task.Variables.Contains("WaitSignalState"))
              {
                  task.Variables.Add(new wfTaskVariable("WaitSignalState", EnumDataType.Enumerator, "Inject Signal state received:", "High|Low", "High", "", 20.2m, false));
              }

              if (!task.Variables.Contains("SendInjectSignal"))
              {
                  task.Variables.Add(new wfTaskVariable("SendInjectSignal", EnumDataType.Boolean, "Send inject signal on IO port:", 0, 4, 0, "IO port 1-4 [0=off]", 20.2m, true));
              }
              if (!task.Variables.Contains("InjectSignalState"))
              {
                  task.Variables.Add(new wfTaskVariable("InjectSignalState", EnumDataType.Enumerator, "State to set inject IO signal:", "Set High|Set Low", "Set High", "", 20.2m, false));
              }
              if (!task.Variables.Contains("SignalToDispenseDelay"))
              {
                  task.Variables.Add(new wfTaskVariable("SignalToDispenseDelay", EnumDataType.Boolean, "Time to wait between sending signal and dispensing:", 0, 60, 0, "sec", 20.2m, false));
              }
              if (!task.Variables.Contains("MinimumWaitTime"))
              {
                  task.Variables.Add(new wfTaskVariable("MinimumWaitTime", EnumDataType.Boolean, "Minimum time between injections", 0, 30000, 0, "Sec", 20.2m, false));
              }
          }
          // A port value of 0 means off, so the signal-state choice is hidden.
          if (task.Variables["WaitForInjectSignal"].IntegerValue == 0)
              task.Variables["WaitSignalState"].IsHidden = true;
          else
              task.Variables["WaitSignalState"].IsHidden = false;


          // The send state and the dispense delay are both hidden while sending is off.
          if (task.Variables["SendInjectSignal"].IntegerValue == 0)
          {
              task.Variables["InjectSignalState"].IsHidden = true;
              task.Variables["SignalToDispenseDelay"].IsHidden = true;
          }
          else
          {
              task.Variables["InjectSignalState"].IsHidden = false;
              task.Variables["SignalToDispenseDelay"].IsHidden = false;
          }


      }
      /// <summary>
      /// Removed Variabled Added to Tasks in LoadVariables
      /// </summary>

      public void RemoveAccVariables(wfTaskBase task)
      {
          // Each variable is removed only if present, so calling this on a task that never loaded
          // them does nothing.
          if (task.Variables.Contains("MSInterface Parameters")) task.Variables.Remove("MSInterface Parameters");
          if (task.Variables.Contains("WaitForInjectSignal")) task.Variables.Remove("WaitForInjectSignal");
          if (task.Variables.Contains("WaitSignalState")) task.Variables.Remove("WaitSignalState");
          if (task.Variables.Contains("SendInjectSignal")) task.Variables.Remove("SendInjectSignal");
          if (task.Variables.Contains("InjectSignalState")) task.Variables.Remove("InjectSignalState");
          if (task.Variables.Contains("SignalToDispenseDelay")) task.Variables.Remove("SignalToDispenseDelay");
          if (task.Variables.Contains("MinimumWaitTime")) task.Variables.Remove("MinimumWaitTime");
      }
      /// <summary>
      /// Create and return an error log string of any issues found while validating this accessory
      /// </summary>
      public string ValidateAcc(wfTaskBase task, wfDeckGroup deckGroup, string groupType)
      {
          // No checks are made; an empty string means no issues.
          return "";
      }
      public void ConnectToMSInterface()
      {
          // The target is the first object of rack class "7712", offset by the class's OffsetX and
          // OffsetY.
          DbRackClass rc = SysData.UofW.RackClasses.GetSingle("7712");
          Xpos = rc.OffsetX + rc.Objects[0].X;
          float Ypos = rc.OffsetY + rc.Objects[0].Y;


          // Example: a SafeNeedleRecess of 10 with SNR_Target 2 gives an offset of 8. F is later
          // lowered by this amount and raised by it on disconnect.
          SNR_Offset = CommandBase.SafeNeedleRecess - SNR_Target;

          // Tlift is clamped at 0 so a negative clearance never becomes a Z target.
          float Tlift = (DeckInfo.BasePos - rc.DefaultObjectHeight - rc.DefaultNeedleOffset - daltaRaSampler.Instance.mm_F);
          if (Tlift < 0) Tlift = 0;
          MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, Tlift, Speed.Z, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");




          // X is reached with Y held at 0 first. Y and F are then moved together in the next step.
          MoveCommands.Instance.MultiMove(Xpos, Speed.X, 0, Speed.Y, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");

        
          MoveCommands.Instance.MultiMove(Xpos,Speed.X,Ypos,Speed.Y,-1000,-1000,daltaRaSampler.Instance.mm_F - SNR_Offset, Speed.F, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");

          // Foot rotation is disabled before the FZ move.
          daltaRaSampler.Instance.FootRotateEnable(false);
         

          // Example: needle offset 4, object height 20 and OffsetZ 5 give 2 + 4 + 15 + 3 = 24. The
          // move below passes −24, because the negated absolute value is always sent.
          FZpos = SNR_Target + rc.DefaultNeedleOffset + (rc.DefaultObjectHeight - rc.OffsetZ) + 3;
          MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1F * System.Math.Abs(FZpos), 0, Speed.FZ, 0, "All");

      }

      public void DisConnectFromMSInterface()
      {
    
          // FZ is sent to +FZpos, the opposite sign of the connect move. Y then returns to 0 while
          // F is raised by SNR_Offset.
          MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, FZpos, 0, Speed.FZ, 0, "All");
          MoveCommands.Instance.MultiMove(-1000, -1000, 0, Speed.Y, -1000, -1000, daltaRaSampler.Instance.mm_F + SNR_Offset, Speed.F, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All");
          
      }
   }
}
