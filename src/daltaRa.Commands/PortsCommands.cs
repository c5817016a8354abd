using System;
using daltaRa.Common;
using static daltaRa.Common.ToolData;
using static daltaRa.Common.TaskData;
using static daltaRa.Common.WF_RUN_TIME;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using static daltaRa.Sampler.AccessoryRead;

namespace daltaRa.Commands
{
	/// <summary>
	/// This class contains all commands pertaining to actions while using a solvent manifold.
	/// This class has a single instance,
	/// and the instance property (named 'Instance') provides access to the instance.
	/// </summary>
	public class PortsCommands : CommandBase 
	{
		private static PortsCommands m_instance;
		/// <summary>
		/// SNR_Target is subtracted from SafeNeedleRecess when a tool connects to a SPEed port; the
		/// result is kept in SNR_Offset for the later disconnect.
		/// </summary>
		private const float SNR_Target = 2f;
		/// <summary>
		/// Static and set only in ConnectToolTo_SPEed_Port, so DisconnectFromPort passes whatever
		/// the last SPEed connection stored, or 0 if none has happened yet.
		/// </summary>
		private static float SNR_Offset;

		/// <summary>
		/// Constructor
		/// </summary>
		public PortsCommands()
		{
		}

		/// <summary>
		/// Class instance property. To access the class
		/// externally use: PortsCommands.Instance
		/// </summary>
		public static PortsCommands Instance 
		{
			// Synchronized makes creation of the single instance and the replacement in the setter
			// mutually exclusive.
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get 
			{
				if ( m_instance == null )
					m_instance = new PortsCommands();
				// Every access marks the active command; this class writes "PrimeCommands" here,
				// the same value PrimeCommands writes.
				AppGlobals.MyActiveCommand = "PrimeCommands";
				return m_instance;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set 
			{
				// Any assigned value is ignored; the setter only disposes the current instance so
				// the next get builds a new one.
				if ( m_instance != null) 
				{
					m_instance.Dispose();
					m_instance = null;
				}
			}
		}

		/// <summary>
		/// This method overrides the base Dispose method to clean up commands
		/// </summary>
		/// <param name="disposing"></param>
		protected override void Dispose( bool disposing )
		{
			if ( disposing )
				ActiveTool = null;
			base.Dispose (disposing);
		}


		/// <summary>
		/// This method returns the height offset correction used when moving the 
		/// tool aspirate and dispense positions.  The original aspirate and dispense positions are 
		/// defined without any height offset.
		/// </summary>
		/// <param name="dg"></param>
		/// <param name="pos"></param>
		/// <returns></returns>
		public float GetHeightOffset(wfDeckGroup dg, int pos)
		{
			// Only racks whose class type contains "PORT" get a correction; Luer ports and every
			// other rack return 0.
			if (dg.CurrentRack.RackClass.Type.Contains("PORT"))
			{
				// For other port positions the offset is the rack's default object height minus
				// 150, e.g. a height of 170 gives an offset of 20.
				if (dg.CurrentRack.IsType(_STR.Cat("LIO_PORT", "LI_PORT", "LO_PORT"), pos, true))
					return 0f;

				else
					return dg.CurrentRack.DefaultObjectHeight - 150f;
			}
			return 0f;

		}

		public float GetHeightOffset(string portType)
		{
			// Every port type, known or unknown, currently returns 0. ToUpper throws on a null
			// portType.
			switch (portType.ToUpper())
			{
				case "LI_PORT":
					return 0;

				case "NI_PORT":
				case "NIO_PORT":
					return 0;

				case "SI_PORT":
				case "SO_PORT":
				case "SIO_PORT":
					return 0;

				case "NO_PORT":
					return 0;

				case "LO_PORT":
					return 0;

				default:
					return 0;
			}

		}

		public CompletionCode ConnectToPort(wfDeckGroup deckGroup)
		{
			// A rack height of 0 is treated as unset and is replaced by the rack class default
			// before any port checks run.
			if (deckGroup.CurrentRack.ObjHeight == 0)
			{
				deckGroup.CurrentRack.ObjHeight = deckGroup.CurrentRack.RackClass.DefaultObjectHeight;
			}

			// Both guards throw rather than return a code, so callers must handle exceptions as
			// well as CompletionCode results.
			if (!deckGroup.IsInstalledAccessory) throw new Exception("Error while trying to connect to the port. The required solvent manifold is not installed.");

			// The order of checks decides the port kind when a position matches more than one:
			// SPEed first, then Needle, then Luer. Each is taken only if the active tool can use
			// it.
			if (ActiveInfo_SubToolClassID != "0000") throw new Exception("Cannot connect to a Solvent Manifold port with a subtool engaged.");

			//The solvent manifold have 3 different types of ports NeedlePorts(N), SpeedPorts(S), LuerPorts(L).   
			if (deckGroup.CurrentRack.IsType(SMPORT.GetSPEedPorts(), deckGroup.CurrentPosIndex, true) && ActiveToolCanConnectTo_SPort())
				return ConnectToolTo_SPEed_Port(deckGroup);

			if (deckGroup.CurrentRack.IsType(SMPORT.GetNeedlePorts(), deckGroup.CurrentPosIndex, true) && ActiveToolHasNeedle())
				return ConnectToolTo_Needle_Port(deckGroup);

			if (deckGroup.CurrentRack.IsType(SMPORT.GetLuerPorts(), deckGroup.CurrentPosIndex, true) && ActiveToolIsTypeLuer())
				return ConnectToolTo_Luer_Port(deckGroup);

			// Reached when the position is no port type the active tool can use; no motion has
			// been made.
			return CompletionCode.SMConnectPortNotAvailable;
		}

		/// <summary>
		/// This method issues commands to perform all actions required to disconnect from a solvent port.
		/// </summary>
		/// <param name="reagentGroup">Reagent station deck group containing solvent manifold accessory</param>
		/// <returns>
		/// 	<seealso cref="CompletionCode"/>
		/// </returns>
		public CompletionCode DisconnectFromPort(wfDeckGroup reagentGroup)
		{
			var code = CompletionCode.Success;
			// Unlike ConnectToPort, no rack height default is set here, and a port the tool cannot
			// use still returns Success.
			if (!reagentGroup.IsInstalledAccessory) throw new Exception("Error while trying to disconnect from the port. The required solvent manifold is not installed.");

			var description = "Disconnect the current Tool from the specified solvent manifold port";
			//Status, TraceMessage, HmiMessage
			Description(description);
			GraphicStatus(description);
			
			if (reagentGroup.CurrentRack.IsType(SMPORT.GetSPEedPorts(), reagentGroup.CurrentPosIndex, true) && ActiveToolCanConnectTo_SPort())
			{
				// Uses the offset stored by the last SPEed connect. DisconnectFromSPEedPort
				// ignores its argument in the code shown.
				DisconnectFromSPEedPort(SNR_Offset);
				return code;
			}
			if (reagentGroup.CurrentRack.IsType(SMPORT.GetNeedlePorts(), reagentGroup.CurrentPosIndex, true) && ActiveToolHasNeedle())
			{
				// Needle and Luer ports are released the same way, by extracting the needle.
				ToolCommands.Instance.ExtractNeedle(false, true, false, false);
				return code;
			}

			if (reagentGroup.CurrentRack.IsType(SMPORT.GetLuerPorts(), reagentGroup.CurrentPosIndex, true) && ActiveToolIsTypeLuer())
			{
				ToolCommands.Instance.ExtractNeedle(false, true, false, false);
				return code;
			}

			return code;
		}

		/// <summary>
		/// This method tells the instrument to move the tool to the selected SPEed Port.
		/// </summary>
		/// <returns>
		/// 	<seealso cref="CompletionCode"/>
		/// </returns>
		public CompletionCode ConnectToolTo_SPEed_Port(wfDeckGroup reagentGroup)
		{
			// Set before the ProcessMode check, so the offset is refreshed even when no motion is
			// made.
			SNR_Offset = SafeNeedleRecess - SNR_Target;
			float reagentObjectHeight = SysData.UofW.RackClasses.GetSingle(reagentGroup.RackClassID).DefaultObjectHeight;

			// TraceMessage Description, Status and HMI Message
			Description("Connect the tool to the specified port of the reagent station accessory");
			GraphicStatus("Connecting the µSPEed Tool to specified reagent station port");

			// Outside Trajectory mode the method reports Success without moving, without recording
			// an insert length and without marking the group as connected.
			if (ProcessMode != EnumProcessMode.Trajectory) return CompletionCode.Success;

			float Gpos = 0;

			var ftPos = new FootPositions();
			ftPos = LH_SPEed.Instance.GetFootPositions(EnumFootPosition.TipCleanPos);

			float maxProtrusion = MaxPiercerProtrusion();
			float safeNeedleRecess = SafeNeedleRecess;

			// --------------------------------------
			// Determine a safe starting location for ActiveTool over needles
			MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000, -1, -1000,
																			-1000, -1, m_Foot_Tool_Clear_R, Speed.R,
																			-1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Optimized);
			CanPauseAfterThis();


			// This sequence of commands moves the tool over the desired SPEed port.
			const float speedPortOffset = 2f;
			// Positions the tool tip 2 mm above the port top, using the rack class default height
			// rather than the rack's ObjHeight.
			var zPosAboveDeck = Z_At_ToolTipAboveDeck(reagentObjectHeight + speedPortOffset, true);
			// Change the CTP for the G-Axis.
			MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zPosAboveDeck, Speed.Z, 0, Speed.F, -1, 0, Speed.G, -1, 
																			-1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Optimized);

			// Insert depth is the manifold engagement setting plus the tool's connection-point
			// length and its engagement deviation; the settings lookup expects that key to exist.
			var insertLength = SysData.UofW.Settings.GetSingle("SolventManifoldSPEedPortEngagement").SingleValue + ActiveTool.ToolClass.ToolEndToConnectionPointLength + ActiveTool.ToolClass.SubToolEngagementLengthDeviation;

			// Descends to the port height minus the insert depth at one tenth of the normal Z
			// speed.
			Gpos = Z_At_ToolTipAboveDeck(reagentObjectHeight - insertLength, false);
			MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, Gpos, (Speed.Z*0.1f), -1000, -1000, -1,
																			-1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Optimized);

			// Recorded so the disconnect and later moves know how deep the tool sits in the port.
			ActiveInfo_NeedleInsertLength = insertLength;
			ToolCommands.Instance.SetToolConnectedGroup(reagentGroup);
			CanPauseHere();

			return CompletionCode.Success;
		} // ConnectToolTo_SPEed_Port

		/// <summary>
		/// This method tells the instrument to insert the tool's
		/// needle into a Needle port of one of the accessories (e.g. solvent manifold).
		/// </summary>
		/// <param name="reagentGroup"></param>
		/// <returns>
		/// 	<seealso cref="CompletionCode"/>
		/// </returns>
		public CompletionCode ConnectToolTo_Needle_Port(wfDeckGroup reagentGroup)
		{
			// The Status, TraceMessage, and HMI messages.
			// ---------------------------------
			Description("Connect the tool's needle to the specified port of the reagent station accessory");
			GraphicStatus("Connecting the tool's needle to specified reagent station port");

			var portObject = TubeCommands.Instance.Get_Current_Rack(reagentGroup, -1).RackClass;

			var ftPos = new FootPositions();
			ftPos = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.AspirateDispense);

			// Z target is the deck base minus 150, the current F position and a 5 mm margin.
			// Values down to -3 are clamped to 0; anything lower is treated as a mispositioned
			// tool.
			var piercerTipAtCleanPosition = DeckInfo.BasePos - 150f - daltaRaSampler.Instance.mm_F - 5f;
			if (piercerTipAtCleanPosition < 0)
			{
				if (piercerTipAtCleanPosition < -3)
					return CompletionCode.ToolConnectMispositionedOnMachine;
				piercerTipAtCleanPosition = 0;
			}
			MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, piercerTipAtCleanPosition, Speed.Z,
																			-1000, -1000, -1, daltaRaSampler.Instance.mm_F - ftPos.gOffset, Speed.G, -1,
																			-1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Optimized);

			var portHt = (float)portObject.DefaultObjectHeight;
			var t1 = SysData.UofW.Settings.GetSingle("PortInsert_Offset").SingleValue;
			var needlePortDepth = SysData.UofW.Settings.GetSingle("SolventManifoldNeedlePortInsert").SingleValue;

			// Ideal needle tip height is the port height minus the insert depth and the
			// PortInsert_Offset setting.
			var noToIdeal = portHt - needlePortDepth - t1;
			var needleTipPosAboveDeck = NeedleTipPosAboveDeck();

			// Both settings are read and the Z pre-move has already run before the Trajectory
			// check, so non-Trajectory modes still move here.
			if (ProcessMode != EnumProcessMode.Trajectory) return CompletionCode.Success;

			ActiveInfo_PiercerInsertLength = 0;
			float m = 0;
			var noToNeedleZpos = 0f;
			// Check to see if the needle can be inserted into the port without moving the G-axis.
			noToNeedleZpos = Math.Abs(needleTipPosAboveDeck - noToIdeal);
			var gError = Math.Abs(daltaRaSampler.Instance.mm_G - ActiveTopOfNeedle(ActiveTool, false));
			// The needle travel is capped at the measured G error. The excess m is passed to
			// DoAspirateDispenseMove separately from the remaining travel. For example, travel 10
			// with G error 4 gives m = 6 and a travel of 4.
			if (noToNeedleZpos > gError)
			{
				m = noToNeedleZpos - gError;
				noToNeedleZpos -= m;
			}
			// Position is refreshed before and after the move so the recorded insert length
			// matches the actual axis state.
			daltaRaSampler.Instance.GetPosition(true);
			ToolCommands.Instance.DoAspirateDispenseMove(m, (-1) * noToNeedleZpos, reagentGroup);
			ActiveInfo_NeedleInsertLength = noToNeedleZpos;
			daltaRaSampler.Instance.GetPosition(true);
			return CompletionCode.Success;
		} // ConnectToolTo_Needle_Port

		/// <summary>
		/// This method tells the instrument to move to the selected Luer Port and insert the luer.
		/// </summary>
		/// <returns>
		/// 	<seealso cref="CompletionCode"/>
		/// </returns>
		public CompletionCode ConnectToolTo_Luer_Port(wfDeckGroup reagentGroup)
		{
			// TraceMessage, Status, and HMI Message
			// ---------------------------------
			Description("Connect the tool's Luer to the specified port of a Solvent Manifold accessory");
			GraphicStatus("Connecting the tool's Luer to specified Solvent Manifold port");

			var _Source = TubeCommands.Instance.Get_Current_Rack(reagentGroup, -1).RackClass;

			// The Luer engage call does the whole motion. There is no Trajectory check here,
			// unlike the SPEed and Needle paths.
			LH_Luer.Instance.Engage(reagentGroup);
			daltaRaSampler.Instance.GetPosition(true);

			return CompletionCode.Success;
		} // ConnectToolTo_Luer_Port


		/// <summary>
		/// This method raises the tool's Z-axis via the instrument's Z-axis.
		/// </summary>
		public void DisconnectFromSPEedPort(float fAdjustment)
		{
			if (ProcessMode != EnumProcessMode.Trajectory) return;

			// SPEed ports are accepted only between deck positions 16 and 21. Any other position
			// aborts the workflow with a StoppedException.
			if ((ActiveTool_DeckPos > 15) && (ActiveTool_DeckPos < 22))
			{
				var ftPos = new FootPositions();
				ftPos = LH_SPEed.Instance.GetFootPositions(EnumFootPosition.TipCleanPos);

				// Move the tool up to the safe height
				var safeHeight = Optimized_Zpos(-15, true, false, ftPos.fPos);
				MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, safeHeight, Speed.Z, -1000, -1000, -1,
																				-1000, -1000, -1, -1000, -1000, -1, -1000, -1000, -1, -1000, 0, -1000, 0, "All", daltaRaSampler.FootMoveMode.Optimized);

			}
			else
				throw new StoppedException(String.Format("ABORT {0}", "Workflow stopped due to incorrect tool extract position"));

			// Runs only after a successful lift. It is skipped when the mode check returns early
			// or when the deck position aborts.
			ActiveInfo_NeedleInsertLength = 0;
			CanPauseHere();

		}
	} // Class
} // Namespace
