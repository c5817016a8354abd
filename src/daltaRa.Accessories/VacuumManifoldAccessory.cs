/*
 * Drives a vacuum manifold accessory by sending short letter-prefixed command strings through
 * AccessoryBase and turning each reply into a completion code or a text value. SetPorts has to run
 * before any hardware command, because it stores the address and port numbers in static fields
 * that every later call reads and records them in the shared AccData.VacManifold.AccComms list. In
 * demo mode most methods return success without sending anything. The regulator read and setpoint
 * methods instead simulate a climbing reading through SPEData.VacManifold demo fields. A Windows
 * Forms timer armed by SetTimer ends a run by calling StopVacuum, which switches the pump off and
 * resets the shared vacuum state.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Windows.Forms;

using daltaRa.Common;
using static daltaRa.Common.AccData;
using static daltaRa.Common.BackgroundProcesses;
using static daltaRa.Common.SPEData;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.PresentationLayer.Debug;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;

using AccData = daltaRa.Common.AccData;
using SPEData = daltaRa.Common.SPEData;

#endregion


namespace daltaRa.Accessories
{
	/// <summary>
	/// Reached through the Instance property. The address and port fields are static, so every
	/// instance talks to whichever accessory the last successful SetPorts call chose.
	/// </summary>
	public class VacuumManifoldAccessory	: AccessoryBase, IDisposable
	{
		/// <summary>
		/// Filled from the first comma field of the status reply. Casting any other number leaves
		/// an unnamed enum value rather than failing.
		/// </summary>
		public enum STATE
		{
			DIVERT						= 10,
			UNKNOWN						= 99
		}
		public enum VAC_PUMP
		{
			NOT_RUNNING					= 0,
			RUNNING						= 1
		}
		public enum PRESSURE_REGULATOR_MODE
		{
			READ						= 0,
			SET							= 1,
			CURRENT_SET					= 2
		}
		/// <summary>
		/// Filled from the second comma field of the status reply.
		/// </summary>
		public enum DIVERT_MODE
		{
			DIVERT_MODE					= 0,
			COLLECT_MODE				= 1,
			UNKNOWN						= 2
		}

		/// <summary>
		/// Command letters. The methods below build their commands from matching literal letters
		/// rather than from these constants.
		/// </summary>
		public struct CmdID
		{
			public const char GET_STATUS								= 'Q';
			public const char DIVERT_MODE								= 'D';
			public const char PRESSURE_REG								= 'S';
			public const char VAC_PUMP_ON								= 'V';
			public const char VAC_BLEED_MODE							= 'B';
			public const char VAC_MODE									= 'M';
			public const char EXTRACT_TIME								= 'T';
		}
		/// <summary>
		/// Result of GetStatus. Its defaults are success and UNKNOWN, which is what demo mode
		/// returns unchanged.
		/// </summary>
		public class eStatus
		{
			public COMPLETION_CODE compCode						= COMPLETION_CODE.CC_SUCCESS;
			public STATE status									= STATE.UNKNOWN;
			public DIVERT_MODE divertMode						= DIVERT_MODE.UNKNOWN;

		}


		/// <summary>
		/// Replaced, not reused, by SetTimer, so only one stop timer can be pending at a time.
		/// </summary>
		Timer timer = new Timer();

		public VacuumManifoldAccessory()
		{
		}

		private static VacuumManifoldAccessory m_instance			= null;


		/// <summary>
		/// These stay -1 until SetPorts succeeds. Every command uses them.
		/// </summary>
		private static int accessoryAddress		= -1;
		private static int digitalPortOut		= -1;
		private static int digitalPortIn		= -1;

		public static VacuumManifoldAccessory Instance
		{
			// Synchronized on a static accessor locks on the type, so two threads cannot both
			// create an instance.
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				if (m_instance == null)
				{
					m_instance			= new VacuumManifoldAccessory();
				}
				return m_instance;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				// The assigned value is ignored. Any set disposes the current instance and clears
				// it, so the next get builds a fresh one.
				if (m_instance != null)
				{
					m_instance.Dispose();
					m_instance		= null;
				}
			}
		}



		#region Accessory Members

		public string DG_Description(wfDeckGroup dg				= null, bool forManual = false)
		{
			return "Vacuum Controller";
		}

		/// <summary>
		/// Sets the status to Stabilising before either wait. Without waitforStable, it sleeps in
		/// 100 ms steps until sec seconds pass, and sec of 0 or less returns at once. With
		/// waitforStable, it waits only on the vacIsStable flag and sec plays no part.
		/// </summary>
		public void WaitFor(bool waitforStable, string themsg, int sec = 0)
		{
			DateTime endTime		= new DateTime();
			SPEData.VacManifold.Vacuum_Status = SPEData.VacManifold.enumVacStatus.Stabilising;

			TimeSpan waitTimespan = new TimeSpan(0, 0, 0, sec);
			// For example, sec = 5 gives an end time five seconds from now, which is about fifty
			// 100 ms sleeps.
			endTime = DateTime.Now.Add(waitTimespan);

			if (!waitforStable)
			{
				if (DateTime.Now < endTime)
				{
					while (DateTime.Now < endTime)
					{
						System.Threading.Thread.Sleep(100);
					}
					return;
				}
			}
			else
			{
				if (waitforStable && (!SPEData.VacManifold.vacIsStable))
				{
					// Blocks the calling thread with no time limit until something else sets
					// vacIsStable.
					while (!SPEData.VacManifold.vacIsStable)
					{
						System.Threading.Thread.Sleep(100);
					}
				}
			}

		}

		public List<wfTaskVariable> SetupVariables()
		{
			return new List<wfTaskVariable>();
		}
	
		public void LoadAccVariables(wfTaskBase task)
		{
		}

		public string Description()
		{
			return "SPE Manifold";
		}

		public string ThisClassName()
		{
			return ToString();
		}

		public string ValidateAcc(wfTaskBase task, wfDeckGroup deckGroup, string groupType)
		{
			return "";
		}
		#endregion


		#region Accessory Specific

		/// <summary>
		/// Finds the accessory record by a fixed class code and UnitID, and returns -1 if there is
		/// none. It only builds comms when the slot at the record's index is missing, null, or has
		/// portOut -1. If a slot is already set up, it returns -1 and leaves the static fields
		/// unchanged.
		/// </summary>
		public int SetPorts(string UnitID = "0", int address = -1, int portOut = -1, int portIn = -1)
		{

			DbAccessory acc				= SysData.UofW.Accessories.GetSingleByClassAndID("7717", UnitID);
			if (acc == null)
			{
				return -1;
			}
			int index					= acc.Acc_Index;

			if (AccData.VacManifold.AccComms.Count<=index || AccData.VacManifold.AccComms[index]==null || AccData.VacManifold.AccComms[index].portOut==-1)
			{
				if (acc != null)
				{
					AccData.VacManifold.Comms accIO				= new AccData.VacManifold.Comms();

					// An argument of -1 means the database value is used. For example, portOut -1
					// with OutputPort 3 gives 3, while portOut 5 gives 5.
					if (portOut==-1)
					{
						accIO.portOut			= acc.OutputPort;
					}
					else
					{
						accIO.portOut			= portOut;
					}

					if (portIn==-1)
					{
						accIO.portIn			= acc.InputPort;
					}
					else
					{
						accIO.portIn			= portIn;
					}

					if (address==-1)
					{
						accIO.address			= acc.Address;
					}
					else
					{
						accIO.address			= address;
					}

					// Pads the list with nulls so the index can be assigned. For example, Count 1
					// and index 3 add three nulls, and then slot 3 is filled.
					while (AccData.VacManifold.AccComms.Count <= index)
					{
						AccData.VacManifold.AccComms.Add(null);
					}
					AccData.VacManifold.AccComms[index] = accIO;

					digitalPortOut			= accIO.portOut;
					digitalPortIn			= accIO.portIn;
					accessoryAddress		= accIO.address;

					return index;
				}
			}
			return -1;
		}
		/// <summary>
		/// Compares the class ID the accessory reports on the stored ports with the expected one.
		/// Demo mode always passes.
		/// </summary>
		public bool Check(string classID)
		{
			if (Mode.IsDemo)
			{
				return true;
			}

			if (GetClassID(accessoryAddress, digitalPortOut, digitalPortIn, "") == classID)
			{
				return true;

			}
			return false;
		}
		/// <summary>
		/// Returns false only when the status read after base initialisation reports
		/// ACC_STATE.ERROR.
		/// </summary>
		public bool Initialise()
		{
			if (Mode.IsDemo)
			{
				return true;
			}

			AccessoryBase.Initialise(accessoryAddress, digitalPortOut, digitalPortIn);
			if (GetAccessoryStatus(accessoryAddress, digitalPortOut, digitalPortIn).status == ACC_STATE.ERROR)
			{
				return false;
			}

			return true;

		}


		public eStatus GetStatus()
		{
			eStatus s					= new eStatus();

			if (!Mode.IsDemo)
			{
				s.status				= STATE.UNKNOWN;
				s.divertMode			= DIVERT_MODE.UNKNOWN;

				SamplerResponse response	= AccessoryBase.GetStatus(
					accessoryAddress,
					digitalPortOut,
					digitalPortIn);

				if (response == null)
				{
					s.compCode		= daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
					return s;
				}

				if (response.Message.Length > 0)
				{
					// Expects the reply to hold 'Q' followed by comma-separated numbers. For
					// example, "Q10,1" gives status DIVERT and divertMode COLLECT_MODE. A message
					// with no 'Q' or no comma makes the indexing throw, and non-numeric text makes
					// Convert.ToInt32 throw.
					s.status		= (STATE)(Convert.ToInt32(response.Message.Split('Q')[1].Split(',')[0]));
					s.divertMode	= (DIVERT_MODE)(Convert.ToInt32(response.Message.Split('Q')[1].Split(',')[1]));
					s.compCode		= daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
					return s;
				}
				else
				{
					// A non-null but empty message falls through to here and is returned with the
					// UNKNOWN fields set above.
					s.compCode		= daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;

				}

			}
			else
			{
				s.compCode				= daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			}

			return s;
		}


		/// <summary>
		/// Sends "D" plus the mode, for example "D1", and resends for as long as the accessory
		/// answers METHOD_IN_USE.
		/// </summary>
		public daltaRa.Common.AccData.COMPLETION_CODE SetDivertTrayPosition(int mode)
		{
			daltaRa.Common.AccData.COMPLETION_CODE scc			= COMPLETION_CODE.CC_SUCCESS;

			if (!Mode.IsDemo)
			{

				// A null response is compared as a one-space string, so the METHOD_IN_USE test
				// cannot dereference null.
				char[] cBuffer									= new char[1] { ' ' };
				SamplerResponse samplerResponse = SendAccessoryCommand(
					accessoryAddress,
					digitalPortOut,
					digitalPortIn,
					"D" + mode.ToString());

				string command									= new string((samplerResponse == null ? cBuffer : samplerResponse.Buffer));

				if (command == METHOD_IN_USE)
				{
					// Repeats with no retry limit and no delay until the reply buffer changes.
					do
					{
						samplerResponse = SendAccessoryCommand(
						accessoryAddress,
						digitalPortOut,
						digitalPortIn,
						"D" + mode.ToString());
						command			= new string((samplerResponse == null ? cBuffer : samplerResponse.Buffer));
					}
					while (command == METHOD_IN_USE);
				}

				// Any non-null response counts as success, and a null response counts as a failed
				// command.
				if (samplerResponse != null)
					scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
				else if (samplerResponse == null)
					scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
				else if (samplerResponse.Message.Length == 0)
					scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;
				else
					scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNKNOWN_RESPONSE_FROM_ACC;
			}

			// The graphic command fires in demo mode too, and whatever the result code is.
			wfGraphicRouter.FireCommand(EnumGraphicCommandID.divert, mode.ToString());
			return scc;
		}

		/// <summary>
		/// Clamps the value according to the mode, then sends "M", the mode and the value. Modes
		/// other than 0, 1 and 2 pass the value through unchanged.
		/// </summary>
		public daltaRa.Common.AccData.COMPLETION_CODE SetMode(int mode, float value = 0.0f)
		{
			switch (mode)
			{
				case 0: // << vacuum OFF
	
					// Mode 0 always sends "M00".
					value = 0.0f;
					break;

				case 1: // << EXTRACTION
	
					// Mode 1 is held to 30–100. For example, 25 becomes 30 and is sent as "M130".
					if (value < 30.0)
					{
						value = 30.0f;
					}
					else
					{
						if (value > 100.0)
						{
							value = 100.0f;
						}

					}
					break;
				case 2: // << pre-vent, late, stay

					if (value < 0.0)
					{
						value = 0.0f;
					}
					else
					{
						if (value > 70.0)
						{
							value = 70.0f;
						}
					}
					// Mode 2 is held to 0–70 and then scaled by ten. For example, 45.5 becomes 455
					// and is sent as "M2455".
					value = value * 10.0f;
					break;
			}

			SamplerResponse response = null;
			// Demo mode returns success after clamping but before anything is sent.
			if (!Mode.IsDemo)
			{
				response = SendAccessoryCommand(
					accessoryAddress,
					digitalPortOut,
					digitalPortIn,
					"M" + String.Format("{0}{1}", mode, value));
			}
			else
			{
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			}

			//== only if the response is valid!
			if (response == null)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
			else if (response.Message.Length == 0)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;
			else if (response.Message.Length > 0)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			else
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNEXPECTED_RESPONSE_FROM_ACC;
		}


		/// <summary>
		/// Sends "M1" with the value held to 20–100. If that succeeds and timer_sec is positive, it
		/// also sends "T" and the seconds. For example, value 10 with timer_sec 60 sends "M120" and
		/// then "T60".
		/// </summary>
		public daltaRa.Common.AccData.COMPLETION_CODE SetTimedExtraction(float value = 0.0f, int timer_sec = 0)
		{


			if(value < 20.0)
			{
				value = 20.0f;
			}
			else
			{
				if (value > 100.0)
				{
					value = 100.0f;
				}

			}

			if (Mode.IsDemo)
			{
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			}

			daltaRa.Common.AccData.COMPLETION_CODE scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNKNOWN_RESPONSE_FROM_ACC;
			SamplerResponse response = null;

			response = SendAccessoryCommand(
				accessoryAddress,
				digitalPortOut,
				digitalPortIn,
				"M" + String.Format("1{0}", value));

			//== only if the response is valid!
			if (response == null)
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
			else if (response.Message.Length == 0)
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;
			else if (response.Message.Length > 0)
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			else
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNEXPECTED_RESPONSE_FROM_ACC;

			response = null;

			// The timer command is not sent unless the mode command succeeded.
			if (scc != daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS)
				return scc;

			if (timer_sec <= 0)
				return scc;

			// Reset before the second exchange. Here only a null reply is treated as failure.
			scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNKNOWN_RESPONSE_FROM_ACC;

			response = SendAccessoryCommand(
				accessoryAddress,
				digitalPortOut,
				digitalPortIn,
				"T" + String.Format("{0}", timer_sec));

			//== only if the response is valid!
			if (response != null)
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			else if (response == null)
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
			else if (response.Message.Length == 0)
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;
			else
				scc = daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNEXPECTED_RESPONSE_FROM_ACC;

			return scc;
		}



		////** ++++++++++++++++++++++++++++++ ++++++++++++++++++++++++++++++ ++++++++++++++++++++++++++++++ **////
		////** ++++++++++++++++++++++++++++++ ++++++++++++++++++++++++++++++ ++++++++++++++++++++++++++++++ **////

		public string ReadVacuumPressureRegulator()
		{
			// Demo mode ramps the reading. Each call adds the increment until the reading reaches
			// the target. For example, target 50 with increment 5 climbs by 5 per call and then
			// holds.
			if (Mode.IsDemo)
			{
				if (SPEData.VacManifold.demoVacReading < SPEData.VacManifold.demoVacuum)
					SPEData.VacManifold.demoVacReading += SPEData.VacManifold.demoVacReadingIncrement;
				return SPEData.VacManifold.demoVacReading.ToString();
			}

			SamplerResponse response			= null;
			response							= SendAccessoryCommand(
				accessoryAddress,
				digitalPortOut,
				digitalPortIn,
				"S" + (int)PRESSURE_REGULATOR_MODE.READ);
			//== only if the response is valid!
			if (response != null && response.Message.IndexOf('S') >= 0)
			{
				// Returns the text between the first 'S' and the next 0x04 byte. For example,
				// "S45.2" followed by 0x04 gives "45.2".
				return response.Message.Split('S')[1].Split('\x04')[0];
			}
			else if (response == null)
			{
				// Errors come back as strings starting with '~', which sets them apart from
				// numeric readings.
				return "~ERROR - RESPONSE FROM SAMPLER WAS NULL";
			}
			else if (response.Message.Length == 0)
			{
				return "~ERROR - THE SAMPLER RESPONSE OBJECT CONTAINED INVALID OR INCOMPLETE RETURN DATA";
			}
			else
			{
				return "~ERROR - UNKNOWN";
			}

		}

		/// <summary>
		/// Only 0.1–70 kPa is accepted. Anything else, including the default -1, returns
		/// out-of-range without sending. The value is sent times ten, so 25 is sent as "S1250".
		/// </summary>
		public daltaRa.Common.AccData.COMPLETION_CODE SetVacuumPressureRegulator(float vacuumLevel_kpa = -1.0f)
		{
			if (vacuumLevel_kpa >= 0.1f && vacuumLevel_kpa <= 70.0f)
			{

				if (Mode.IsDemo)
				{
					SPEData.VacManifold.demoVacuum				= vacuumLevel_kpa;
					// The demo increment is one tenth of the target, so about ten reads reach it
					// from zero.
					SPEData.VacManifold.demoVacReadingIncrement = SPEData.VacManifold.demoVacuum/10;
					return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
				}

				else
				{
					SamplerResponse response;
					response = SendAccessoryCommand(
						accessoryAddress,
						digitalPortOut,
						digitalPortIn,
						"S" +  ((int)PRESSURE_REGULATOR_MODE.SET) + (vacuumLevel_kpa * 10.0f));


					//== only if the response is valid!
					if (response != null)
					{
						return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
					}
					else if (response == null)
					{
						return daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
					}
					else if (response.Message.Length == 0)
					{
						return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;
					}
				}
			}
			return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_RESPONSE_DATA_OUT_OF_RANGE;
		}

		/// <summary>
		/// Asks for the stored setpoint with "S2". Unlike the read method, it returns everything
		/// after the first 'S' up to any next 'S', without trimming at 0x04.
		/// </summary>
		public string GetCurrentVacuumSetpoint()
		{
			if (Mode.IsDemo)
			{
				return SPEData.VacManifold.demoVacuum.ToString();
			}

			SamplerResponse response = null;
			response = SendAccessoryCommand(
				accessoryAddress,
				digitalPortOut,
				digitalPortIn,
				"S" + (int)PRESSURE_REGULATOR_MODE.CURRENT_SET);

			//== only if the response is valid!
			if (response != null &&
				response.Message.IndexOf('S') >= 0)
			{
				return response.Message.Split('S')[1];
			}
			else if(response == null)
			{
				return "~ERROR - RESPONSE FROM SAMPLER WAS NULL";
			}
			else if (response.Message.Length == 0)
			{
				return "~ERROR - THE SAMPLER RESPONSE OBJECT CONTAINED INVALID OR INCOMPLETE RETURN DATA";
			}
			else
			{
				return "~ERROR - UNKNOWN";
			}
		}





		/// <summary>
		/// Stops, unhooks and disposes the old timer before arming a new one, so an earlier
		/// countdown cannot also fire. The interval is in milliseconds, so sec 30 gives 30000. A
		/// sec of 0 or less sets an interval the Forms Timer rejects with
		/// ArgumentOutOfRangeException.
		/// </summary>
		public void SetTimer(int sec)
		{
			timer.Stop();
			timer.Tick						-= new EventHandler(StopVacuumEvent);
			timer.Dispose();
			Timer t							= new Timer();
			timer							= t;
			t.Tick							+= new EventHandler(StopVacuumEvent);
			t.Interval						= sec * 1000;
			t.Enabled						= true;
			t.Start();

		}

		/// <summary>
		/// Disables and unhooks the timer first, so the stop runs once rather than on every tick.
		/// </summary>
		public void StopVacuumEvent(Object sender, EventArgs e)
		{
			// Turn Off Time System...
			timer.Stop();
			timer.Enabled					= false;
			timer.Tick						-= new EventHandler(StopVacuumEvent);

			StopVacuum();
		}
		/// <summary>
		/// Resets the cycle time and sets a 1-second read interval, then sends "V0". The status is
		/// set to Off and tracking stops whatever the pump reply was. The background process is
		/// removed only when the pump command succeeded.
		/// </summary>
		public void StopVacuum()
		{

			SPEData.VacManifold.cycleTime = DateTime.Now;
			SPEData.VacManifold.vacReadInterval_Sec = 1;

			//== stop pump
			daltaRa.Common.AccData.COMPLETION_CODE scc	= SetPumpVacuum(0, -1);
			//== don't force the graph!!!
			SPEData.VacManifold.Vacuum_Status			= SPEData.VacManifold.enumVacStatus.Off;
			SPEData.VacManifold.TrackVacuum(false, 0);

			if(scc == daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS)
			{
				BackGroundProcesses.Remove((ActiveProcess.THREAD_7717_TIMER_STOP_VAC));
			}

		}

		//== 0	= OFF
		//== 1	= ON
		public daltaRa.Common.AccData.COMPLETION_CODE SetPumpVacuum(int mode, int value= -1)
		{
			if (Mode.IsDemo)
			{
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			}
			SamplerResponse response = null;
			// A value above -1 is appended to the command. For example, mode 1 with value 50 sends
			// "V150", while the default sends "V1".
			if(value> -1)
			{
				response = SendAccessoryCommand(
						accessoryAddress,
						digitalPortOut,
						digitalPortIn,
						"V" + mode.ToString() + value.ToString());
			}
			else{
					response = SendAccessoryCommand(
						accessoryAddress,
						digitalPortOut,
						digitalPortIn,
						"V" + mode.ToString());				
			}
			//== only if the response is valid!
			if (response != null)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			else if (response == null)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
			else if (response.Message.Length == 0)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;
			else
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNEXPECTED_RESPONSE_FROM_ACC;

		}

		public daltaRa.Common.AccData.COMPLETION_CODE VentVacuumManifold(bool status)
		{
			if (Mode.IsDemo)
			{
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			}

			SamplerResponse response = null;

			// True sends "B1" and false sends "B0". As with the other commands, any non-null reply
			// is reported as success.
			if (status)
			{
				response = SendAccessoryCommand(
					accessoryAddress,
					digitalPortOut,
					digitalPortIn,
					"B" + "1");
			}
			else{
				response = SendAccessoryCommand(
					accessoryAddress,
					digitalPortOut,
					digitalPortIn,
					"B" + "0");
			}

			//== only if the response is valid!
			if (response != null)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_SUCCESS;
			else if (response == null)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_COMMAND_FAILED;
			else if (response.Message.Length == 0)
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_INVALID_RESPONSE_FROM_ACC;
			else
				return daltaRa.Common.AccData.COMPLETION_CODE.CC_ACC_UNEXPECTED_RESPONSE_FROM_ACC;

		}

		/// <summary>
		/// Logs a message naming this accessory and the given code, for example "Error: Write to
		/// SPE Manifold failed! RetVal=CC_COMMAND_FAILED". It also writes to the console when that
		/// setting is on, and it always returns CC_ERR_INVALID_CMD whatever code it was given.
		/// </summary>
		CompletionCode HandleWriteError(daltaRa.Common.AccData.COMPLETION_CODE scc)
		{
			string				sWrite2TraceMessage = string.Format("Error: Write to {1} failed!   RetVal={0}", scc.ToString(), Description());
			DebugHelper.WriteDebugError(sWrite2TraceMessage);
			if (CommonSettings.Write_To_Console == true)
			{
				Console.WriteLine(sWrite2TraceMessage);
			}
			return CompletionCode.CC_ERR_INVALID_CMD;

		}
		#endregion

	}
}
