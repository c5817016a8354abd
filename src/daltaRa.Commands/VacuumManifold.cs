/*
 * Drives a vacuum manifold accessory through accessory commands and tracks the length of a timed
 * extraction. SetTimedExtraction loads the address and ports of unit 0 into the static fields,
 * then sends a mode command with a clipped duty cycle. If a positive duration is given, it passes
 * control to SetAccessoryTimer, which sends a timer command and starts a System.Timers.Timer. The
 * timer's elapsed handler stops the timer, discards it and resets timer_mSec to zero. In demo mode
 * no command is sent and both steps report success. SetAccessoryTimer reads the static port fields
 * without setting them, so until SetTimedExtraction has run they keep their -1 defaults.
 */
using System;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using static daltaRa.Common.AccData;
using daltaRa.Sampler;
using System.Timers;



namespace daltaRa.Commands
{
	public class VacuumManifold
	{
		/// <summary>
		/// These letters match the prefixes of the command strings that SetTimedExtraction and
		/// SetAccessoryTimer send.
		/// </summary>
		public struct CmdID
		{
			public const char VAC_MODE = 'M';
			public const char VAC_TIMER = 'T';
		}
		private static VacuumManifold m_instance = null;
		public Timer VacTimer;
		/// <summary>
		/// Holds the running countdown in milliseconds: 30 seconds becomes 30000, and it returns to
		/// 0 when the timer elapses.
		/// </summary>
		public int timer_mSec = 0;
		/// <summary>
		/// Overwritten with the current time each time SetAccessoryTimer starts a timer.
		/// </summary>
		public DateTime timeStamp = DateTime.Now;
		public string TimerDetails = "";

		public static VacuumManifold Instance
		{
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			get
			{
				if (m_instance == null) { m_instance = new VacuumManifold(); }
				return m_instance;
			}
			[MethodImplAttribute(MethodImplOptions.Synchronized)]
			set
			{
				if (m_instance != null) { m_instance.Dispose(); m_instance = null; }
			}
		}

		public void Dispose()
		{
		}

		/// <summary>
		/// These static fields are shared by every instance and stay at -1 until SetPorts runs.
		/// </summary>
		public static int accessoryAddress = -1;
		public static int digitalPortIn = -1;
		public static int digitalPortOut = -1;

		/// <summary>
		/// Enables the accessory address information for the vacuum manifold
		/// </summary>
		/// <param name="unit_ID"></param>
		private void SetPorts(int unit_ID)
		{
			accessoryAddress = VacManifold.AccComms[unit_ID].address;
			digitalPortIn = VacManifold.AccComms[unit_ID].portIn;
			digitalPortOut = VacManifold.AccComms[unit_ID].portOut;
		}

		public COMPLETION_CODE SetTimedExtraction(float dutyCycle = 0, int timer_sec = 0)
		{
			COMPLETION_CODE cc = COMPLETION_CODE.COMPLETION_NONE_INIT;
			// Always reads unit 0's entry, so calls that follow act on that unit.
			SetPorts(0);

			if (!Mode.IsDemo)
			{
				//clip duty cycle
				if (dutyCycle < 20)
					dutyCycle = 20;
				else if (dutyCycle > 100)
					dutyCycle = 100;

				//send command to manifold controller
				SamplerResponse r = null;
				// Builds "M1" followed by the clipped duty cycle: 50 gives "M150", and the default
				// 0 is raised to 20, giving "M120".
				r = AccessoryComms.SendAccessoryCommand(accessoryAddress,
													digitalPortOut,
													digitalPortIn,
													"M" + String.Format("1{0}", dutyCycle)); 
				// A missing or empty response is reported as such; a response with text counts as success.
				if (r == null)
					cc = COMPLETION_CODE.COMPLETION_UNKNOWN;
				else if (r.Message.Length == 0)
					cc = COMPLETION_CODE.COMPLETION_NO_ACCESSORY_RESPONSE;
				else if (r.Message.Length > 0)
					cc = COMPLETION_CODE.COMPLETION_SUCCESSFUL;
				else
					cc = COMPLETION_CODE.COMPLETION_INVALID_ACCESSORY_RESPONSE;

				r = null;
				// When the mode command fails, its code is returned and no timer command is sent.
				if (cc != COMPLETION_CODE.COMPLETION_SUCCESSFUL)
				{
					return cc;
				}
			}
			else
			{
				cc = COMPLETION_CODE.COMPLETION_SUCCESSFUL;
			}

			// A duration of zero or less sends no timer command and leaves any running timer as it
			// is.
			if (timer_sec <= 0)
			{
				return cc;
			}

			//send the timer command
			TimerDetails = "Timed Solvent Extraction";
			cc = SetAccessoryTimer(timer_sec);
			return cc;
		}

		public COMPLETION_CODE SetAccessoryTimer(int timer_sec)
		{
			COMPLETION_CODE cc = COMPLETION_CODE.COMPLETION_NONE_INIT;

			//send command to manifold controller
			if (!Mode.IsDemo)
			{
				// Sends "T" followed by the seconds, so 30 gives "T30".
				SamplerResponse r = AccessoryComms.SendAccessoryCommand(accessoryAddress,
													digitalPortOut,
													digitalPortIn,
													"T" + String.Format("{0}", timer_sec)); 
				// A response with text counts as success on real hardware.
				if (r == null)
				{
					return COMPLETION_CODE.COMPLETION_UNKNOWN;
				}
				else if (r.Message.Length == 0)
				{
					return COMPLETION_CODE.COMPLETION_NO_ACCESSORY_RESPONSE;
				}
				// Any reply with text counts as success; its content is not checked.
				cc = COMPLETION_CODE.COMPLETION_SUCCESSFUL;
			}else
			{
				cc = COMPLETION_CODE.COMPLETION_SUCCESSFUL;
			}

			//set this to instrument timer
			timer_mSec = timer_sec * 1000;

			//watch the time 
			if (VacTimer == null)
			{
				// A new timer is created only when none exists; the elapsed handler sets VacTimer
				// back to null, so the next call makes a fresh one.
				VacTimer = new System.Timers.Timer();
				VacTimer.Elapsed += new ElapsedEventHandler(VacTimer_Elapsed);
			}
			// System.Timers.Timer needs a positive interval, so timer_sec must be at least 1.
			// SetTimedExtraction only calls here with a positive value.
			VacTimer.Interval = timer_mSec;
			timeStamp = DateTime.Now;
			VacTimer.Enabled = true;
			VacTimer.Start();

			return cc;
		}

		/// <summary>
		/// Raised on a thread-pool thread. Setting timer_mSec to 0 here marks that no countdown is
		/// running.
		/// </summary>
		public void VacTimer_Elapsed(object sender, EventArgs e)
		{
			VacTimer.Enabled = false;
			VacTimer.Stop();
			VacTimer = null;
			timer_mSec = 0;
		}
	}
}
