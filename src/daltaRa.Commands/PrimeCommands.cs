using System;

using daltaRa.Common;
using static daltaRa.Common.Status;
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
	/// This class contains all commands pertaining to Priming.
	/// This class has a single instance,
	/// and the instance property (named 'Instance') provides access to the instance.
	/// </summary>
	public class PrimeCommands : CommandBase
	{
		private static PrimeCommands m_instance;

		/// <summary>
		/// Constructor
		/// </summary>
		public PrimeCommands()
		{

		}

		/// <summary>
		/// Class instance property. To access the class
		/// externally use: PrimeCommands.Instance
		/// </summary>
		public static PrimeCommands Instance
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				if (m_instance == null)
					m_instance = new PrimeCommands();
				AppGlobals.MyActiveCommand = "PrimeCommands";
				return m_instance;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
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
		/// With GetPrimingStatusOnly, the result is ToolPrimingNotRequired (also when no branch
		/// returned earlier) or Success (priming due), and nothing moves.
		/// </summary>
		public CompletionCode PrimeController(bool refillingSyringe, wfDeckGroup primeSourceGroup, wfDeckGroup primeToDeckGroup, bool GetPrimingStatusOnly = false, bool extractNeedle = false)
		{
			var code = CompletionCode.Success;

			var mySubRoutine = WorkflowRunTimeData.TaskProcedure;
			// TaskProcedure is restored in finally on every exit. The catch copies the current
			// value first, so after an exception the name set by this method stays in place.
			WorkflowRunTimeData.TaskProcedure = "Prime Tool";

			try
			{

				var preWashPerformed = false;
				// NoTransfer returns Success even in status-only mode.
				if (ProcessMode == EnumProcessMode.NoTransfer) return code;
				// 'Can't prime a tool with a prime volume of 0, return right away.
				if (taskVariables.PrimeVolume == 0)
				{
					if (GetPrimingStatusOnly) return CompletionCode.ToolPrimingNotRequired;

					return code;
				}
				// 'ARC-1084
				if (GetPrimingStatusOnly && (ActiveTool.ToolClass.ToolType == EnumToolType.XTPre || ActiveTool.ToolClass.ToolType == EnumToolType.XTPost))
				{
					return CompletionCode.ToolPrimingNotRequired;
				}

				switch (taskVariables.PrimeType.ToUpper())
				{
					case "NEVER":

						if (GetPrimingStatusOnly) return CompletionCode.ToolPrimingNotRequired;
						break;

					case "ALWAYS":


						if (GetPrimingStatusOnly) return CompletionCode.Success;
						// 'Gem 6592 We have to prime when the syringe refills, because sometimes that refill
						// 'may occur at a totally different location and be a longer distance than the one done
						// 'in the priming routine, leading to a much bigger gap between solvent and sample in the tip.
						if (ActiveTool.WashState == EnumWashState.NotWashed)
						{
							preWashPerformed = PrePrimeWash(primeSourceGroup);
						}
						// 'ARC 999 LuerConnect wash is only based on number of transfers. Resetting the prime flag may cause syringe to
						// 'overflow as the count is not in sync with actual refills.
						if (!ActiveTool.ToolInitPrimed || !refillingSyringe) ActiveTool.ToolInitPrimed = true;
						code = PrimeDirector(primeSourceGroup, primeToDeckGroup, refillingSyringe, preWashPerformed,
											 primeCyclesForRefills: taskVariables.PrimeCycles);

						break;
				case "AUTO":
					// 'The initial priming has to be done. Also we need to make sure we prime if we visit a new source position whose volume
					// 'may be have lower than the current group. Where possible - we do 2 cycles usually for the primingm , so we will need
					// 'to prime a few cycles to make up for this.
					// 'ARC 999 LuerConnect wash is based on number of transfers. Resetting the prime flag is okay as the count is
					// 'part of the extract needle 
					if ((!ActiveTool.ToolInitPrimed || !refillingSyringe) &&
						(primeSourceGroup.GroupIndex != ActiveTool.PrevUsed_Group || primeSourceGroup.PreviousObjIndex != primeSourceGroup.NextObjIndex))
					{
						if (GetPrimingStatusOnly) return CompletionCode.Success;
							if (ActiveTool.WashState != EnumWashState.Washed && taskVariables.WashType.ToUpper() != "NEVER")
							{
								// The wash runs twice, first with the last flag set to true, then
								// false. The needle is extracted between them only when
								// extractNeedle is set, and only that case counts as a pre-wash.
								if (WashCommands.Instance.WashController(EnumToolWash.Default, primeSourceGroup, false, false, true) == CompletionCode.Success)
								{
									if (extractNeedle) ToolCommands.Instance.ExtractNeedle(false, true, false, false);
									preWashPerformed = extractNeedle;
									WashCommands.Instance.WashController(EnumToolWash.Default, primeSourceGroup, false, false, false);
								}
							}

							// ARC 778
							// 'v1.0.0.0-2 ARC 999 LuerConnect wash is based on number of transfers, the prime flag does not matter any more.
							ActiveTool.ToolInitPrimed = true;

							// 'Prime during the init prime and dilutereagent transfers, where the source position changes.
							code = PrimeDirector(primeSourceGroup, primeToDeckGroup, refillingSyringe, preWashPerformed, InterPrimeCycles);
							// This break leaves the switch, so the extra InterPrimeCycles priming
							// below is skipped after an auto prime.
							break;
					}

					// If refilling is needed, we prime some more times.
					if (InterPrimeCycles > 0)
					{
						if (GetPrimingStatusOnly) return CompletionCode.Success;
						code = PrimeDirector(primeSourceGroup, primeToDeckGroup, refillingSyringe, preWashPerformed, InterPrimeCycles);
					}
					break;
				}

				// Status-only callers falling through here, AUTO without any priming due, get
				// ToolPrimingNotRequired.
				if (GetPrimingStatusOnly) return CompletionCode.ToolPrimingNotRequired;

				return code;
			}
			catch
			{
				mySubRoutine = WorkflowRunTimeData.TaskProcedure;
				throw;
			}
			finally
			{
				WorkflowRunTimeData.TaskProcedure = mySubRoutine;
			}
		}

		public bool SyringeIsRefilling(LHFunction taskFunction, int taskOutputObjIndex, int syringeFillsForCurrentOutputObject)
		{
			var result = false;
			var fillOnlyCountStep = taskFunction == LHFunction.AspirateMultipleDispenseSingle ||
									taskFunction == LHFunction.AspirateMultipleDispenseMultiple;

			// After a wash the output index is treated as 0, so only more than one fill counts as
			// a refill.
			if (ActiveTool.WashState == EnumWashState.Washed) taskOutputObjIndex = 0;

			// More than one fill is always a refill. Exactly one fill counts only for
			// multiple-aspirate functions past the first output object.
			if (syringeFillsForCurrentOutputObject > 1 || (syringeFillsForCurrentOutputObject == 1 && fillOnlyCountStep && taskOutputObjIndex > 0))
				result = true;

			return result;
		}

		private bool PrePrimeWash(wfDeckGroup dg)
		{
			// The comparison is case-sensitive, unlike the ToUpper checks in PrimeController.
			if (taskVariables.WashType == "AUTO" || taskVariables.WashType == "ALWAYS")
			{
				if (WashCommands.Instance.WashController(EnumToolWash.Default, dg, false, false, true) == CompletionCode.Success)
				{
					ToolCommands.Instance.ExtractNeedle(false, true, false, false);
					WashCommands.Instance.WashController(EnumToolWash.Default, dg, false, false, false);
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// This method directs the appropriate method to be used for the priming.
		/// The tools that use pressure to purge have a common Pressure Priming method
		/// which is defined in XT.cs and for the rest specific priming methods are defined.
		/// The tools that use pressure for priming are Pre-Injection tool, Post-Injection tool
		/// and the Luer tool.
		/// </summary>
		/// <param name="refillingSyringe">Whether the syringe is being refilled.</param>
		/// <param name="primeSourceGroup">Source deckGroup for priming.</param>
		/// <param name="primeDeckGroup">Destination deckGroup for priming</param>
		/// <param name="withmove">State of Movement when priming is specified.</param>
		/// <param name="primeCyclesForRefills">Number of priming cycles to perform.</param>
		/// <returns></returns>
		private CompletionCode PrimeDirector(wfDeckGroup primeSourceGroup, wfDeckGroup primeDeckGroup, bool refillingSyringe, bool withmove = false, int primeCyclesForRefills = -1)
		{
			var codeSuccess = CompletionCode.Success;
			// 'Start timer to Time syringe transfer, then execute after primeing is complete.
			WFRunTimers.SetPrimeTimerON(true);
			// 'Moves the tool directly above the selected source reagent tube.
			if (withmove)
			{
				TubeCommands.Instance.GotoCurrentObject(primeSourceGroup, true);
				ToolCommands.Instance.MoveToolTo(EnumToolPosition.Aspirate, primeSourceGroup, -1000f, -1000f);
			}

			switch (ActiveTool.ToolClass.ToolType)
			{
				case EnumToolType.Syringe:
				case EnumToolType.DISPOSABLE_TIP: case EnumToolType.DISPOSABLE_SAMPLE_TIP: case EnumToolType.FINE_FIXED_TIP: case EnumToolType.MC384_50ul: case EnumToolType.MC384_150ul:
					codeSuccess = LH_Syringe.Instance.PrimeCommand(primeSourceGroup, primeDeckGroup, taskVariables,
																   primeCyclesForRefills, refillingSyringe);
					break;
				case EnumToolType.SPEed:
					codeSuccess = LH_SPEed.Instance.PrimeCommand(primeSourceGroup, primeDeckGroup, taskVariables,
																 primeCyclesForRefills, refillingSyringe);
					break;
				case EnumToolType.Luer:
					codeSuccess = LH_Luer.Instance.PrimeCommand(primeSourceGroup, primeDeckGroup, taskVariables,
																primeCyclesForRefills, refillingSyringe);
					break;
				case EnumToolType.Luer_Connect:
					codeSuccess = LH_Luer.Connect.Instance.PrimeCommand(primeSourceGroup, primeDeckGroup, taskVariables,
																		primeCyclesForRefills, refillingSyringe);
					break;
				default:
					// Throws before the prime timer is switched off. IsPrimed is set only on
					// Success.
					throw new Exception("Priming is not allowed for the current tool type.");

			}
			WFRunTimers.SetPrimeTimerON(false);
			if (codeSuccess == CompletionCode.Success) ActiveTool.IsPrimed = true;
			return codeSuccess;
		}
		#region XT_Dispenser Purging

		/// <summary>
		/// This method is used to control the appearance of the tool's needle at the bottom of the needle well
		/// <br/>  This method inserts the tool's needle into the Dispenser's needle well and then follows the procedure 
		///	for priming the tool.
		/// </summary>
		/// <param name="currentStatus"></param>
		/// <param name="primeSourceGroup"></param>
		/// <param name="primeToDeckGroup"></param>
		/// <param name="GetPrimingStatusOnly"></param>
		/// <returns></returns>
		public CompletionCode PurgeController(daltaRa.Sampler.AccessoryRead.ProbeDispenser.StatusReply currentStatus, wfDeckGroup primeSourceGroup, wfDeckGroup primeToDeckGroup, bool GetPrimingStatusOnly = false)
		{
			var mySubRoutine = WorkflowRunTimeData.TaskProcedure;
			WorkflowRunTimeData.TaskProcedure = "Purge Dispenser";

			try
			{
				CompletionCode code;
				if (ProcessMode == EnumProcessMode.NoTransfer) return CompletionCode.Success;
				// 'Can't prime a tool with a prime volume of 0, return right away.
				if (taskVariables.PrimeVolume == 0) return CompletionCode.Success;
				// 'Prime during the init prime and dilute reagent transfers, where the source position changes.
				// 'Priming is no longer necessary here if we have adjusted the needle position before primings based on needle extension.
				ActiveTool.ToolInitPrimed = true;
				// A purge runs when the dispenser reports this error state, or when the source
				// group or start position has changed. Afterward both are recorded so that a
				// repeat call with the same source skips the purge.
				if (currentStatus.Error == daltaRa.Sampler.AccessoryRead.ProbeDispenser.enumError.Tool_needle_is_correctly_installed ||
					primeSourceGroup.GroupIndex != ActiveTool.PrevUsed_Group || primeSourceGroup.PreviousObjIndex != primeSourceGroup.StartPos)
				{
					if (GetPrimingStatusOnly) return CompletionCode.Success;
					code = PurgeDirector(currentStatus, primeSourceGroup, primeToDeckGroup);
					ActiveTool.PrevUsed_Group = primeSourceGroup.GroupIndex;
					primeSourceGroup.PreviousObjIndex = primeSourceGroup.StartPos;
				}
				else code = CompletionCode.Success;

				return code;

			}
			catch
			{
				mySubRoutine = WorkflowRunTimeData.TaskProcedure;
				throw;
			}
			finally
			{
				WorkflowRunTimeData.TaskProcedure = mySubRoutine;
			}
		}


		/// <summary>
		/// A purge is similar to a priming but it does not require dispensing into a destination tube
		/// and moving to and from the source tube. To sense proper needle inserton the needle will be purged into
		/// the purge chamber and the needle inclination and insertion will be set properly.
		/// </summary>
		/// <param name="currentStatus"></param>
		/// <param name="primeSourceGroup"></param>
		/// <param name="primeToDeckGroup"></param>
		private CompletionCode PurgeDirector(daltaRa.Sampler.AccessoryRead.ProbeDispenser.StatusReply currentStatus, wfDeckGroup primeSourceGroup, wfDeckGroup primeToDeckGroup)
		{
			var codeSuccess = CompletionCode.Success;
			// 'Start timer to Time syringe transfer, then execute after primeing is complete.
			WFRunTimers.SetPrimeTimerON(true);
			// Only XT tool types are purged. Any other type falls through and returns Success,
			// which also sets IsPrimed.
			switch (ActiveTool.ToolClass.ToolType)
			{
				case EnumToolType.XTPre:
				case EnumToolType.XTPost:
					codeSuccess = XT_Dispenser.Instance.PurgeCommand(currentStatus, primeSourceGroup, primeToDeckGroup, taskVariables, false);
					break;
			}

			WFRunTimers.SetPrimeTimerON(false);
			if (codeSuccess == CompletionCode.Success) ActiveTool.IsPrimed = true;
			return codeSuccess;
		}
		#endregion
	}
}
