using System;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using static daltaRa.Common.ToolData;
using static daltaRa.Common.WF_RUN_TIME;
using daltaRa.Sampler;
using daltaRa.Data;


namespace daltaRa.Commands
{
	/// <summary>
	/// Process-wide singleton reached through Instance; DispenseResidualVolume dispenses whatever
	/// the active tool still holds to the wash station.
	/// </summary>
	public class ResidualVolumeCommands : CommandBase, IDisposable
	{
		private static ResidualVolumeCommands m_instance = null;
		private const int comparisonDecimalPlaces = 4;
		private const float comparisonPrecision = 0.005f;

		/// <summary>
		/// Each get records this class as the active command, so reading Instance is not
		/// side-effect free.
		/// </summary>
		public static ResidualVolumeCommands Instance
		{
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			get
			{
				if (m_instance == null) { m_instance = new ResidualVolumeCommands(); }
				AppGlobals.MyActiveCommand = "ResidualVolumeCommands";
				return (m_instance);
			}
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			set
			{
				// Assigning any value, null included, disposes the current instance; the next get
				// builds a fresh one.
				if (m_instance != null) { m_instance.Dispose(); m_instance = null; }
			}
		}

        /// <summary>
        /// Dispenses the tool residual volume to tool wash and primes the tools to the Prime To station/group.
        /// </summary>
        /// <param name="dispenseExpectedResidualVol">When true, will check if the tool volume in the current active tool, is the same as the expected residual volume.</param>
        /// <param name="rinseSeconds">The amount of time to spend at the rinse </param>
        /// <param name="residualVolumeData">When null, will use the task variables to get the tool volume, WashWaste group and PrimeTo group. 
        /// - When not null, will use the custom properties/fields within to get the tool volume, WashWaste and PrimeTo group.</param>
		public void DispenseResidualVolume(bool dispenseExpectedResidualVol = false, float rinseSeconds = 5f, ResidualVolumeData residualVolumeData = null)
		{
			// The previous procedure name is held here and put back in the finally block, so
			// callers keep their own task label.
			string currTask = WorkflowRunTimeData.TaskProcedure;
			WorkflowRunTimeData.TaskProcedure = "Dispense Tool Residual Volume";

			try
			{
				// An empty tool is not an error: the method returns early, and the finally block
				// still restores the task label.
				if (ActiveTool.ToolVolume <= 0)
					return;

				var tskVars = taskVariables;
				var washW = WashWaste;
				var primToG = PrimeTo_DeckGroup;

				// A supplied ResidualVolumeData replaces all three sources together; single fields
				// cannot be overridden on their own.
				if (residualVolumeData != null)  //override the defaults, was supplied
				{
					tskVars = residualVolumeData.taskVariables;
					washW = residualVolumeData.washWasteGroup;
					primToG = residualVolumeData.primeToGroup;
				}

				//throw expection if we want to validate the expected residual volume with the active tool volume
				if (dispenseExpectedResidualVol)
					ExpectedResidualVolumeIsInTool(tskVars);

				// The waste group is resolved before any tool-type check, so an unsupported tool
				// type throws only after this lookup.
				var washWateDeckGroup = GetWasteDeckGroup(tskVars, washW, primToG);

				// SetTaskVariables writes to the shared taskVariables even when tskVars came from
				// residualVolumeData.
				SetTaskVariables(tskVars);

				var toolType = ActiveTool.ToolClass.ToolType;

				if ((toolType == EnumToolType.Fixed)
				   || (toolType == EnumToolType.Volume4_5mL)
				   || (toolType == EnumToolType.Volume9mL)
				   || (toolType == EnumToolType.DISPOSABLE_TIP) || (toolType == EnumToolType.DISPOSABLE_SAMPLE_TIP) || (toolType == EnumToolType.FINE_FIXED_TIP) || (toolType == EnumToolType.MC384_50ul) || (toolType == EnumToolType.MC384_150ul))
				{
					//nothing extra to do in this instance
				}
				else if (toolType == EnumToolType.LH_Luer)
				{
					LH_Luer.Instance.ManageWashAndPrimeSubTool(washWateDeckGroup);
				}
				else
				{
					// Any tool type not listed above stops the dispense before liquid is moved.
					throw new Exception("The syringe type is not compatible with the Residual Volume dispensing.");
				}
				//dispense the tool to the Tool Wash Station in the WASH_WASTE Deck Group. 
				DispenseCommands.Instance.DispenseToWasteGroup(washWateDeckGroup, ActiveTool.ToolVolume, rinseNeedleInsertLength: DEFAULT_NEEDLE_TIP_RINSE_INSERT, type: TaskData.AspDispType.Dispense_to_Empty, rinseSeconds: rinseSeconds);
			}
			catch (Exception ex)
			{
				// The task label is reread here, so the finally block leaves the procedure name
				// that was current when the failure happened, not the caller's.
				currTask = WorkflowRunTimeData.TaskProcedure;
				SysDebug.WriteDebugInfo("Residual Volume dispense failed - " + ex.Message);
				throw new Exception(ExceptionHandler.AddException(ex.Message, "Residual Volume failed"));
			}
			finally
			{
				WorkflowRunTimeData.TaskProcedure = currTask;
			}
		}

		/// <summary>
		/// Validates if what is set in the tool volume, is the same as the expected resdiual volume computed
		/// using the residual percentage.
		/// </summary>
		/// <param name="tv"></param>
        /// <param name="throwException">Throws an exception if the active tool volume is not the same as the expected residual volume, when true.</param>
		/// <returns></returns>
		public bool ExpectedResidualVolumeIsInTool(TaskVariables tv, bool throwException = true)
		{
			// A tool with MaxVolume 10 and a residual percentage of 5 gives an expected 0.5.
			var expectedResVol = GetExpectedResidualVolume(tv);

			// The tolerance values come from comparisonDecimalPlaces and comparisonPrecision, so
			// small float rounding does not cause a mismatch.
			if (!Compare.IsSame(ActiveTool.ToolVolume, expectedResVol, comparisonDecimalPlaces, comparisonPrecision))
			{
				if (throwException)
					throw new Exception("The tool volume to dispense does not match with the expected residual volume.");

				return false;
			}

			return true;
		}

		/// <summary>
		/// Returns the expected residual volume using the tool volume and the residual percentage
		/// </summary>
		/// <param name="tv"></param>
		/// <returns></returns>
		private float GetExpectedResidualVolume(TaskVariables tv)
		{
			float perc;
			// A percentage of zero or below falls back to the Tool_BufferPercent setting.
			if (tv.ResidualVolumePercentage > 0)
			{
				perc = tv.ResidualVolumePercentage / 100;
			}
			else
			{
				//used in the workflow config
				perc = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue / 100;
			}

			// The percent is divided by 100 in float, so 2.5 gives 0.025 and is not truncated.
			return ActiveTool.ToolClass.MaxVolume * perc;
		}

		/// <summary>
		/// Setting the needle postion and piercer position on the task variables.
		/// </summary>
		/// <param name="tv"></param>
		private void SetTaskVariables(TaskVariables tv)
		{
			//default
			float hardCodedPostion = -1001f;
			var primeNeedle = SysData.UofW.Settings.GetSingle("Prime_ToTube_NeedleInsert").Value.ToUpper();
			// Any value other than the AUTO options keeps the -1001 default, the same as AUTO LOW.
			if (primeNeedle == "AUTO LOW")
				hardCodedPostion = -1001f;
			else if (primeNeedle == "AUTO HIGH" || primeNeedle == "AUTO")
				hardCodedPostion = -1002f;


			//Aspirate_dispense_flowrate_mL_sec
			if (tv.PrimeDispenseFlowrate > 0)
			{
				// Prime settings take precedence over wash settings, which take precedence over
				// plain dispense settings; only a flowrate above zero counts, and each pause is
				// taken from the same source as its flowrate.
				taskVariables.CustomFlowrate = tv.PrimeDispenseFlowrate;
				taskVariables.CustomPause = tv.PrimeDispensePause;
			}
			else if (tv.WashDispenseFlowrate > 0)
			{
				taskVariables.CustomFlowrate = tv.WashDispenseFlowrate;
				taskVariables.CustomPause = tv.WashDispensePause;
			}
			else if (tv.DispenseFlowrate > 0)
			{
				taskVariables.CustomFlowrate = tv.DispenseFlowrate;
				taskVariables.CustomPause = tv.DispensePause;
			}
			else
				throw new Exception("The dispense flowrate to dispense the residual volume needs to be greater than zero.");


			taskVariables.CustomPiercerPos = -1000f;
			taskVariables.CustomNeedlePos = hardCodedPostion;
		}
	}
}
