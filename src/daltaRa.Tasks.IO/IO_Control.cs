using System;
using System.Collections.Generic;
using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;

namespace daltaRa.Tasks.IO
{
	/// <summary>
	///   The IO Control Task class for Sample Prep Workflow Processing.
	/// </summary>
	[wfTask]
	public class IO_Control : wfTaskBase, daltaRa.Database.IDbXmlPersist
	{

		/// <summary>
		///   Constructor
		/// </summary>
		public IO_Control()
		{
			// Task Group Settings
			BitmapName = "IO_Control.bmp";
			TaskID = "TKD017";
			BaseName = "IO Control";
            SortOrder = gTaskSortOrder.IO_CONTROL;
			IsVisible = true;
			EditTaskType = EnumTaskType.OneOnly;

			// Supported Tools Settings
			CommonTool = false;
            ToolType_Options = new List<daltaRa.Common.ToolData.EnumToolType> { daltaRa.Common.ToolData.EnumToolType.Empty };
            // Supported Container Group Type Settings
            HasInputGroup = EnumHasGroup.NOTSUPPORTED;
			HasAuxGroup = EnumHasGroup.NOTSUPPORTED;
			HasOutputGroup = EnumHasGroup.NOTSUPPORTED;

            // Task Validation String - Must be a regular expression
            TaskQtyValidation = "";

			// The stored procedures will determine these values dynamically,
			// but these should remain here in case they're needed.
			TaskProcedure = BaseName;
		}
		
		/// <summary>
		///   Creates the task variables
		/// </summary>
		public override void LoadVariables()
		{
			try
			{
				Variables.Add(new wfTaskVariable("IO_Option", EnumDataType.List, "Select IO Type:", 
										IOControlOption.SendIOSignal + "|"
										+ IOControlOption.SendRelaySignal + "|"
										+  IOControlOption.ResetRelay + "|" 
										+  IOControlOption.ReceiveIOSignal , "*", "", 0.1M, true));

				Variables.Add(new wfTaskVariable("SendIOSignal", EnumDataType.Integer, "Send signal through Digital IO:", 
                                    1, 4, 0, "Digital IO 1-4", 
									0.1M, false, -1));
				Variables.Add(new wfTaskVariable("SendIOSignalTime",EnumDataType.Integer, "Time to hold IO signal:", 
									100, 10000, 500, "msec", 0.3M, false, -1));
				Variables.Add(new wfTaskVariable("SendRelaySignal", EnumDataType.Integer, "Send signal through Relay No: :", 
									1, 4, 0, "", 0.1M, false, -1));
				Variables.Add(new wfTaskVariable("SendRelaySignalTime",EnumDataType.Integer, "Time to reset Relay signal state [0=not reset]: ", 
									0, 10000, 100, "msec", 0.3M, false, -1));
				Variables.Add(new wfTaskVariable(EnumVarName.WAIT_DELAY, EnumDataType.IntegerDelayField, "Wait for Signal delay:", 0, 30000, 
										0, "msec", 0.3M, false));	
				Variables.Add(new wfTaskVariable("WaitSignal", EnumDataType.Integer, "Wait for signal on IO port:", 
									1, 4, 0, "", 0.4M, false, -1));
				Variables.Add(new wfTaskVariable("WaitSignalState", EnumDataType.List, "Expected signal state received:", 
									"High|Low", "High", "", 0.5M, false));						

				// Set the Items Label and Displayed Value during execution.
				DisplayVariableLabel = "IO option";
				DisplayVariableValue = "IO_Option";
			}
			catch (Database.DbException dbx)
			{
				Error(dbx.Message);
			}
			catch (wfException wfx)
			{
				Error(wfx.Message);
			}

		}
		
		/// <summary>
		///   Adjust any variables before loading.  This method is called when the 
		///   variables is loaded.
		/// </summary>
		public override void AdjustVariables()
		{			
			// These case labels must match the IOControlOption strings used to build the list; an
			// unmatched value falls through every case and leaves visibility unchanged.
			switch (Variables["IO_Option"].Value)
			{
				// "*" is the list default given in LoadVariables, so a fresh task hides every
				// setting until an option is picked.
				case "None": case "*":
					Variables["SendIOSignal"].IsHidden = true;
					Variables["SendIOSignalTime"].IsHidden = true;
					Variables["SendRelaySignal"].IsHidden = true;
					Variables["SendRelaySignalTime"].IsHidden = true;
					Variables[EnumVarName.WAIT_DELAY].IsHidden = true;
					Variables["WaitSignal"].IsHidden = true;
					Variables["WaitSignalState"].IsHidden = true;
					break;					
				case "Send via IO":
					Variables["SendIOSignal"].IsHidden = false;
					Variables["SendIOSignalTime"].IsHidden = false;
					Variables["SendRelaySignal"].IsHidden = true;
					Variables["SendRelaySignalTime"].IsHidden = true;
					Variables[EnumVarName.WAIT_DELAY].IsHidden = true;
					Variables["WaitSignal"].IsHidden = true;
					Variables["WaitSignalState"].IsHidden = true;
					break;
					
				case "Send via Relay":
					Variables["SendIOSignal"].IsHidden = true;
					Variables["SendIOSignalTime"].IsHidden = true;
					Variables["SendRelaySignal"].IsHidden = false;
					Variables["SendRelaySignalTime"].IsHidden = false;
					Variables[EnumVarName.WAIT_DELAY].IsHidden = true;
					Variables["WaitSignal"].IsHidden = true;
					Variables["WaitSignalState"].IsHidden = true;
					break;
				
				case "Reset Relay":
					Variables["SendIOSignal"].IsHidden = true;
					Variables["SendIOSignalTime"].IsHidden = true;
					Variables["SendRelaySignal"].IsHidden = false;
					Variables["SendRelaySignalTime"].IsHidden = true;
					Variables[EnumVarName.WAIT_DELAY].IsHidden = true;
					Variables["WaitSignal"].IsHidden = true;
					Variables["WaitSignalState"].IsHidden = true;
					break;
					
				case "Receive via IO":
					Variables["SendIOSignal"].IsHidden = true;
					Variables["SendIOSignalTime"].IsHidden = true;
					Variables["SendRelaySignal"].IsHidden = true;
					Variables["SendRelaySignalTime"].IsHidden = true;
					Variables[EnumVarName.WAIT_DELAY].IsHidden = false;
					Variables["WaitSignal"].IsHidden = false;
					Variables["WaitSignalState"].IsHidden = false;
					break;
			}	
		}
		
		
		/// <summary>
		///   ExecutePrevalidation Method.
		/// </summary>
		/// <returns>G_CONTINUE_RUN_PROCESS</returns>
		public override TaskCompletion ExecuteValidation()
		{
			// Added so that the commands will return as RESULT_OK, default reagent chosen
			daltaRa.Commands.CommandBase.LiquidID = "Diluent";
			
			MultiVolumeMode = false;
			
			// The task has no container groups (all NOTSUPPORTED), so Input is set for both source
			// and target only to fill the required pair.
			SetSourceAndTarget(EnumGroupType.Input, EnumGroupType.Input);
			
			// Completed is set only when Execute reports CONTINUE; an exception from Execute
			// propagates and leaves it unchanged.
			var completion = Execute();
			
			if (completion == TaskCompletion.CONTINUE)
			{
				Completed = true;
			}
			
			return completion;
		}

		/// <summary>
		///   Execute Method.  YOU MUST CATCH ABORTED EXCEPTIONS
		///   AND THROW THEM BACK IF FOUND, ELSE THE SYSTEM WILL
		///   NOT BE ABLE TO ABORT THE ROUTINE.
		/// </summary>
		public override TaskCompletion Execute()
		{

			try
			{ 
				base.Execute();

				//Restating Values for convenience
				var iO_Option = "None";
				if (Variables.Contains("IO_Option"))
					iO_Option = Variables["IO_Option"].Value;

				var waitDelay = 0;
				if (Variables.Contains(EnumVarName.WAIT_DELAY))
					waitDelay = Variables[EnumVarName.WAIT_DELAY].IntegerValue;

				var waitForSignalNum = 0;
				if (Variables.Contains("WaitSignal"))
					waitForSignalNum = Variables["WaitSignal"].IntegerValue;

				var waitForSignalState = 0;
				if (Variables.Contains("WaitSignalState"))
				{
					// Any value other than "High" maps to 0, so only the exact text "High" selects
					// the high state.
					if (Variables["WaitSignalState"].Value == "High")
						waitForSignalState = 1;
					else
						waitForSignalState = 0;
				}

				// Defaults to -1 when the variable is absent, so the execution branches (which
				// test > 0) skip it; validation tests only == 0, so an absent variable is not
				// reported there.
				var sendIOSignalNum = -1;	
				if (Variables.Contains("SendIOSignal"))
					sendIOSignalNum = Variables["SendIOSignal"].IntegerValue;

				var sendIOSignalTime = 0;
				if (Variables.Contains("SendIOSignalTime"))
					sendIOSignalTime = Variables["SendIOSignalTime"].IntegerValue;

				var sendRelaySignalNum = -1;	
				if (Variables.Contains("SendRelaySignal"))
					sendRelaySignalNum = Variables["SendRelaySignal"].IntegerValue;

				var sendRelaySignalTime = 0;
				if (Variables.Contains("SendRelaySignalTime"))
					sendRelaySignalTime = Variables["SendRelaySignalTime"].IntegerValue;
  				


				// Added to new branched commands for integration ...
				AppGlobals.WorkflowRunTimeData.TaskProcedure = base.TaskProcedure;

				// 1. Validation ----------------------------------------------------
				if (ProcessMode == EnumProcessMode.VALIDATE_ALL)
				{
                    // Unlike the guarded reads above, this indexer assumes IO_Option exists. The
                    // default "*" matches no case, so it passes validation without a message.
                    switch (Variables["IO_Option"].Value)
                    {
                        case "None":
                            {
                                Validate("<pont>Select an IO_Option from the list");
                                break;
                            }
                        case "Send via IO":
                            if (sendIOSignalNum == 0)
                            {
                                Validate(
									"<point>Enter a valid Digital IO number for for sending the signal (1-4)");
                            }
                            break;
                        case "Receive via IO":
							// Zero is the variable default, meaning "not chosen"; the editor keeps
							// entered values within 1-4.
							if (waitForSignalNum == 0)
                            {
                                Validate(
									"<point>Enter a valid Digital IO number for receiving the signal (1-4)");
                            }
                            break;
                        case "Send via Relay":                           
                        case "Reset Relay":                           
							if (sendRelaySignalNum == 0)
                            {
                                Validate(
									"<point>Enter a valid Relay number (1-4)");
                            }
                            break;
                    }
					
					// Validation returns before any hardware call, so VALIDATE_ALL never moves a
					// line or relay.
					return TaskCompletion.CONTINUE;
				}
				//-------------------------------------------------------------------

				var waitPortSrt = string.Empty;
				var waitPortNum = string.Empty;
							
				//Real Execution Section 		
				if (ProcessMode == EnumProcessMode.EXECUTE)
				{
					// Only one action runs per execution, checked in this order: wait, then IO
					// send, then relay. The wait and IO send branches also require the matching
					// IO_Option, so a stale IO number left over from an earlier option does not
					// win over the relay settings.
					if (waitForSignalNum > 0 && iO_Option == IOControlOption.ReceiveIOSignal)
					{
						//Wait might be needed if the signal was not already turned high by the previous step
						new eTimer().eSleep(waitDelay);
						
						Commands.CommandBase.WaitForIOPort = waitForSignalNum;
						Commands.CommandBase.WaitForIOState = waitForSignalState;
						// WaitForIOPort and WaitForIOState are static and must be set before this
						// call, which pauses the system until the port reaches that state.
						Commands.CommandBase.PauseSystem_IO(Status.Sys_Mode.PausedWait,"",false);
						waitPortSrt = TaskProcedureAction.ReceiveIOSignal;
						waitPortNum = "Digital IO " + waitForSignalNum.ToString();
					}	
					else if (sendIOSignalNum > 0 && iO_Option == IOControlOption.SendIOSignal)
					{
						var sendSignalConst = HardwareConst.ReturnIOConstant(sendIOSignalNum);
						// The line is driven to 0 first, so the timed pulse below always starts
						// from a known low state; with a time of 0 the line is just left low.
						daltaRaSampler.Instance.SetHardware(sendSignalConst,0);
						
						if (sendIOSignalTime > 0)
						{
							//Time to hold the switch at 1
			                //----------------------------
							daltaRaSampler.Instance.TimedSwitch(sendSignalConst,1,sendIOSignalTime);
						}
						waitPortSrt = TaskProcedureAction.SendIOSignal;
						// The report shows the hardware constant, not the user's 1-4 number, so
						// the logged number may differ from the one entered.
						waitPortNum = "Digital IO " + sendSignalConst.ToString();
					}
					else if (sendRelaySignalNum > 0) 
					{
						var sendRelayConst = HardwareConst.ReturnRelayConstant(sendRelaySignalNum);
						
						// Reset Relay and Send via Relay share the SendRelaySignal number; only
						// IO_Option tells them apart, so this string comparison must match the
						// list text in IOControlOption exactly.
						if (iO_Option == IOControlOption.ResetRelay)
						{
							daltaRaSampler.Instance.SetHardware(sendRelayConst,0);
							waitPortSrt = TaskProcedureAction.ResetRelay;
						}
						else
						{
							// The relay is set to 1 and then TimedSwitch takes it back to 0 after
							// the delay; with a time of 0 it stays closed until a later Reset
							// Relay step.
							daltaRaSampler.Instance.SetHardware(sendRelayConst,1);
							if (sendRelaySignalTime > 0)
							{
								//Time to hold the relay at 1
			                    //----------------------------
								daltaRaSampler.Instance.TimedSwitch(sendRelayConst,0,sendRelaySignalTime);
							}
							waitPortSrt = TaskProcedureAction.SendRelaySignal;
						}
						waitPortNum = "Relay " + sendRelayConst.ToString();
					}
				}
				
				// 3. End Main ------------------------------------------------------
								
				//Adding some events to the report is almost free (20 microSeconds per event)
				Commands.CommandBase.AddWFReportEvent(waitPortSrt, waitPortNum, "");
				
				return TaskCompletion.CONTINUE;
			}
			catch (Exception ex)
			{
				// Aborts must be rethrown unchanged so the system can stop the routine; wrapping
				// them would hide the abort marker in the message.
				if (ExceptionHandler.IsAbortedException(ex.Message))
				{
					throw;
				}
				
				// Other errors are wrapped with the task name prefix "[TASK:] Name|message" and
				// the original kept as InnerException.
				throw new Exception(
					string.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
			}
			finally
			{
				// Exit runs on every path, including the early validation return and rethrown
				// aborts.
				Exit();
			}
		}
	}

	/// <summary>
	/// These strings are both the list items shown to the user and the stored values compared in
	/// AdjustVariables and Execute; changing one breaks saved workflows and the switch cases.
	/// </summary>
	public class IOControlOption
	{
		public IOControlOption()
		{
		}
		
		public static string SendIOSignal = "Send via IO";
		public static string SendRelaySignal = "Send via Relay";
		public static string ResetRelay = "Reset Relay";
		public static string ReceiveIOSignal = "Receive via IO";
	}	
	
}
