using System;
using System.Collections.Generic;

namespace daltaRa.Common 
{
	/// <summary>
	/// Holds the static vacuum manifold state shared by the demo simulation, the stability tracker
	/// and the reading display.
	/// </summary>
	public class SPEData
	{
		public SPEData(){ }

		//=====================
		#region CLASSES
		//=====================

		//=====================
		// VacManifold
		//=====================
		public static class VacManifold
		{
			public enum enumVacStatus { Off,On,Extraction,Venting,
				// Names the callers use
				ExtractionStarted, Stabilising,
				// Names the instrument's vacuum reading (013 AccessoryRead) uses for the same states
				Idle = Off,
				Running = On,
				Monitor = Stabilising,
				Manifold_Val_Open = Extraction,
				Manifold_Val_Closed = On,
				Manifold_Val_Bleed = Venting }

			// ---------------------
			// daltaRa XML Serial Port Configuration file
			// ---------------------
			public static int Port = 1;
			public static int Address = 1;
			public static int vacReadInterval_Sec = 1;
			
			// ---------------------
			// Vaccum Manifold Task parameters
			// ---------------------
			public static bool AsVaccumManifold;
			public static string Divert;
			public static int Vacuum;
			public static string VacStart;
			public static string VacManOn_Type;
			public static string WaitForStable;
			public static int WaitDelay;
			public static int VacTime;
			public static bool WaitForCompletion;

			// ---------------------
			// Vacuum Status and tracking
			// ---------------------
			public static enumVacStatus Vacuum_Status
			{
				get{ return m_Vacuum_Status; }
				set{ m_Vacuum_Status = value; }
			}
			
			static List<float> vacTrend = new List<float>();
			static int records = 3;
			public static float stableDiff = 1f;
			public static float stableDataPercent = 80f;
			public static bool vacIsStable = false;

			private static enumVacStatus m_Vacuum_Status = enumVacStatus.Off;
			
			// ---------------------
			// Demo Variables
			// ---------------------
			public static DateTime cycleTime;
			public static DateTime demoVacStart;
			public static float demoVacuum;
			public static float demoVacReading;
			public static float demoVacReadingIncrement;
			static Random _random = new Random();
			static float vac = 0;
			static float rand = 0;
			//-----------------------------------------------------------
			// This function is called each iteration;
			// It determines the simulated value of Vacuum
			// and passes it on to the vacuum tracking and display...
			//-----------------------------------------------------------
			public static void DemoReadVac()
			{
				// While On, the simulated reading rises toward Vacuum and falls once it has passed
				// it. While Venting it falls to zero and the status returns to Off. Off and
				// Extraction leave the reading unchanged.
				float incVacAmt = 2;

				if (Vacuum_Status == enumVacStatus.On)
				{
					if (demoVacReading <= Vacuum)
					{
						Console.WriteLine("**");
						incVacAmt = 2;
						// demoVacStart is reset after every On pass, so this is the time since the
						// previous call, not since the pump started.
						float timeDiff = DateTime.Now.Subtract(demoVacStart).Seconds;

						if (vac > Vacuum - 1)
						{
							rand = (float)(_random.Next(-500, 500) / 1000.0);
							vac = vac + Vacuum + rand;
						}
						else
						{
							rand = (float)(_random.Next(-1000, 1000) / 1000.0);
							vac = vac + (timeDiff * incVacAmt) + rand;
						}

						Console.WriteLine(rand.ToString());
					}
					else
					{
						// Past the target the reading drops 3 per elapsed second plus noise.
						// Anything below 0.1 snaps to zero.
						incVacAmt = 3;
						
						float timeDiff = DateTime.Now.Subtract(demoVacStart).Seconds;
						
						rand = (float)(_random.Next(-1000, 1000) / 1000.0);
						vac = vac - ((timeDiff * incVacAmt) + rand);

						if (vac < 0.1) 
						{
							vac = 0;
						}
					}

					demoVacReading = vac;
					demoVacStart = DateTime.Now;
					// The reading is scaled by 10 here and by 0.1 inside TrackVacuum, so the trend
					// and display see the reading itself: 12.3 is sent as 123 and shown as 12.3.
					TrackVacuum(true, demoVacReading * 10);
				}
				else if (Vacuum_Status == enumVacStatus.Venting)
				{
					// Venting drops 5 per elapsed second. Under 5 it snaps to zero and the status
					// goes to Off, which ends further venting updates.
					incVacAmt = 5;

					float timeDiff = DateTime.Now.Subtract(demoVacStart).Seconds;
					vac = vac - (timeDiff * incVacAmt);

					if (vac < 5)
					{
						vac = 0;
						Vacuum_Status = enumVacStatus.Off;
					}
					else
					{
						demoVacStart = DateTime.Now;
					}

					DisplayVacuum(vac * 10);
				}
			}

			//-----------------------------------------------------------
			public static void TrackVacuum_Init()
			{			
				// This must run before TrackVacuum, which removes the entry at records-1 and so
				// needs at least records entries. It fills or resets the list to records zeros.
				if (vacTrend == null || vacTrend.Count == 0)
				{
					for(int i = 0; i < records; i++)
					{
						vacTrend.Add(0);
					}
				}
				else
				{
					for (int i = 0; i < records; i++)
					{
						vacTrend[i] = 0;
					}
				}
			}
			//-----------------------------------------------------------
			// This function builds an array to track a specified number
			// of vacuum gage readings prior to instrument turn off to 
			// determine when the vacuum gage value is stabilized.
			// This function defines how long the specified vacuum range needs
			// to be maintained prior to turning off the vacuum pump.
			//
			// Ex:  % of Data Points = 20%
			//		Data Points = 15
			//		Stable Size Diff = 1
			//
			//		System tracks vacuum for 15 seconds (1 point / second).
			//		System looks at the first 3 points (20% of 15) to determine if 
			//		vacuum is +1 or -1 and returns TRUE or FALSE depending on whether 
			//		readings fall within tracking criteria.														
			//-----------------------------------------------------------
			public static void TrackVacuum(bool displayVacReading, float value=0)
			{  				
				float tSum = 0;
				int tCount = 0;
				float maxIncrease = 0;
				float maxDecrease = 10000;

				// With records 3 and stableDataPercent 80, (int)(3 * 0.8) = 2, so indices 1 and 2
				// are checked, each against the entry before it.
				int dataPointsForStableReading = (int)(records * (stableDataPercent/100));

				//drop the last value
                vacTrend.RemoveAt(records-1);
                //add the new value at index 1 of the array
				vacTrend.Insert(1, value * 0.1f);

                // The list keeps a fixed length. The last entry is dropped, the newest reading
                // goes in at index 1, older readings shift toward the end, and index 0 is never
                // replaced here. Readings of zero or less are skipped and not counted.
                for (int vCount = 1; vCount <= dataPointsForStableReading; vCount++)
				{
					if (vacTrend[vCount] > 0)
					{
						tSum = tSum + vacTrend[vCount];
						tCount ++;

						if (vacTrend[vCount] - vacTrend[vCount-1] > maxIncrease)
						{
							maxIncrease = vacTrend[vCount] - vacTrend[vCount - 1];
						}
						else if (vacTrend[vCount] - vacTrend[vCount - 1] < maxDecrease)
						{
							maxDecrease = vacTrend[vCount] - vacTrend[vCount - 1];
						}
					}
				}

				// At least dataPoints-1 positive readings are needed. Both the largest rise and
				// the largest fall must be under stableDiff. Since maxDecrease starts at 10000,
				// some step must land in the decrease branch before stability can be reported.
				if (tCount >= dataPointsForStableReading - 1)
				{
					// absolute diff, so if something jumps up or down greater than the stableDiff value,
					// system not reading VAC is considered not stable
					if (Math.Abs(maxIncrease) < stableDiff && Math.Abs(maxDecrease) < stableDiff )
                    {
                        vacIsStable = true;
                    }
					else
                    {
                        vacIsStable = false;
                    }
				}
				else
				{
					vacIsStable = false;
				}

                // The first field of the display command follows displayVacReading. When not
                // displaying, a fixed "0,0" is sent instead of the reading.
                if (displayVacReading)
                {
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.DisplayVacReading, string.Format("1,{0}", value * 0.1));
                }
                else
                {
                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.DisplayVacReading, "0,0");
                }
			}

			/// <summary>
			/// Shows a reading without touching the trend or vacIsStable. Venting readings go
			/// through here, so they never enter the trend.
			/// </summary>
			public static void DisplayVacuum(float value=0)
			{
				wfGraphicRouter.FireCommand(EnumGraphicCommandID.DisplayVacReading, string.Format("1,{0}", value * 0.1));
			}

		}
		#endregion CLASSES
		
	}
}
